// Stand-in for the SharePoint client library (Microsoft.SharePoint.Client: ClientContext,
// SharePointOnlineCredentials, List, Folder). SharePoint Online cannot be had here, so this is a plain stand-in:
// ExecuteQuery only sends the credentials to the site address that the settings give and fails when the site
// does not answer or refuses them; the loaded folders and files stay empty. File.OpenBinaryDirect and
// File.SaveBinaryDirect read and write a file of the site with a plain HTTP GET and PUT under the same credentials.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq.Expressions;
using System.Net;
using System.Security;

namespace Microsoft.SharePoint.Client
{
    public class SharePointOnlineCredentials : ICredentials
    {
        readonly NetworkCredential credential;

        public SharePointOnlineCredentials(string username, SecureString password) { credential = new NetworkCredential(username, password); }

        public NetworkCredential GetCredential(Uri uri, string authType) => credential;
    }

    public class ClientContext : IDisposable
    {
        readonly string url;

        public ClientContext(string webFullUrl) { url = webFullUrl; }

        public string Url => url;

        public ICredentials Credentials { get; set; }
        public Web Web { get; } = new Web();

        /// <summary>Queues properties to fetch; this stand-in fetches none.</summary>
        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) { }

        public void ExecuteQuery()
        {
            var request = WebRequest.Create(url);
            request.Credentials = Credentials;
            request.Timeout = 30000;
            request.GetResponse().Dispose();
        }

        /// <summary>Holds no connection between queries, so there is nothing to release.</summary>
        public void Dispose() { }
    }

    public class Web
    {
        public ListCollection Lists { get; } = new ListCollection();
    }

    public class ListCollection
    {
        public List GetByTitle(string title) => new List(title);
    }

    public class List
    {
        internal List(string title) { RootFolder = new Folder { Name = title }; }

        public Folder RootFolder { get; }
    }

    public class Folder
    {
        public string Name { get; internal set; }
        public FileCollection Files { get; } = new FileCollection();
        public FolderCollection Folders { get; } = new FolderCollection();
    }

    public class FileCollection : List<File> { }

    public class File
    {
        public string Name { get; internal set; }

        /// <summary>GETs the file at the server-relative address of the context's site.</summary>
        public static FileInformation OpenBinaryDirect(ClientContext context, string serverRelativeUrl)
        {
            var response = Request(context, serverRelativeUrl, "GET").GetResponse();
            return new FileInformation(response);
        }

        /// <summary>PUTs the stream's content to the server-relative address of the context's site.</summary>
        public static void SaveBinaryDirect(ClientContext context, string serverRelativeUrl, Stream stream, bool overwriteIfExists)
        {
            var request = Request(context, serverRelativeUrl, "PUT");
            if (!overwriteIfExists) request.Headers["If-None-Match"] = "*";
            using (var body = request.GetRequestStream()) stream.CopyTo(body);
            request.GetResponse().Dispose();
        }

        static WebRequest Request(ClientContext context, string serverRelativeUrl, string method)
        {
            var request = WebRequest.Create(new Uri(new Uri(context.Url), serverRelativeUrl));
            request.Method = method;
            request.Credentials = context.Credentials;
            request.Timeout = 30000;
            return request;
        }
    }

    public class FileInformation : IDisposable
    {
        readonly WebResponse response;

        internal FileInformation(WebResponse response) { this.response = response; Stream = response.GetResponseStream(); }

        public Stream Stream { get; }

        public void Dispose() => response.Dispose();
    }

    public class FolderCollection : List<Folder> { }
}
