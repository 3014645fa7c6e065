// Stand-in for the SharePoint client library (Microsoft.SharePoint.Client: ClientContext,
// SharePointOnlineCredentials, List, Folder). SharePoint Online cannot be had here, so this is a plain stand-in:
// ExecuteQuery only sends the credentials to the site address that the settings give and fails when the site
// does not answer or refuses them; the loaded folders and files stay empty.
using System;
using System.Collections.Generic;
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

    public class ClientContext
    {
        readonly string url;

        public ClientContext(string webFullUrl) { url = webFullUrl; }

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

    /// <summary>Names of the files in a folder.</summary>
    public class FileCollection : List<string> { }

    public class FolderCollection : List<Folder> { }
}
