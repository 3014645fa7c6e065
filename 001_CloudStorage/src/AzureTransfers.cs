/*
 * Moves files to and from Azure Blob storage and Azure Files. Every operation ends in Azure, which
 * builds the URL with Url, adds the query pairs and headers, signs with AuthSigner when an account
 * key is held, and sends through the TransferProvider base. Azure clears the shared query and
 * header lists at its start and resets the request afterwards, so each call stands alone. Listings
 * parse the answer into the shared MarkupReader with ReadXml and report each entry through Item,
 * and uploads and downloads are bracketed by Start and End.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace CloudStorage {
	/// <summary>Azure Storage REST under https://ACCOUNT.SERVICE.core.windows.net (config URL for another host, such
	/// as a local emulator): requests signed with Shared Key by AuthSigner from the account name and key, else
	/// sent with the Authorization the client holds (a SAS query or a bearer token).</summary>
	internal abstract class AzureTransferBase : TransferProvider {
		private readonly AuthSigner signer;
		protected readonly MarkupReader xml;
		protected string account = "", accountKey = "";

		protected AzureTransferBase(TransferEventsBase events, object context) : base(events, context) {
			signer = new AuthSigner(this);
			xml = new MarkupReader(null, this);
		}
		protected abstract string Service();

		protected string Url(string path) {
			string b = baseUrl.Length > 0 ? baseUrl : "https://" + account + "." + Service() + ".core.windows.net";
			return b + EncodePath("/" + (path ?? "").TrimStart('/'));
		}

		/// <summary>Sends one request: query (name, value pairs), extra headers, body.</summary>
		protected void Azure(string method, string path, string[] query, string[] headers, byte[] body) {
			queryParams.Clear(); requestHeaders.Clear();
			StringBuilder url = new StringBuilder(Url(path));
			// Each pair is recorded for signing and also written to the URL, where only the value
			// is URL-encoded and the first pair opens the query with '?'.
			for (int i = 0; query != null && i < query.Length; i += 2) {
				AddQueryParam(query[i], query[i + 1]);
				url.Append(i == 0 ? '?' : '&').Append(query[i]).Append('=').Append(TextFormat.UrlEncode(query[i + 1]));
			}
			// Authorization counts as a SAS when it starts with '?', which is dropped, or with
			// "sv="; any other value is later sent as the header.
			string sas = authorization.StartsWith("?") ? authorization.Substring(1) : authorization.StartsWith("sv=") ? authorization : "";
			if (sas.Length > 0) url.Append(url.ToString().IndexOf('?') < 0 ? '?' : '&').Append(sas);
			AddRequestHeader("x-ms-version", "2020-10-02");
			for (int i = 0; headers != null && i < headers.Length; i += 2) AddRequestHeader(headers[i], headers[i + 1]);
			byte[] data = body ?? StringUtil.EmptyBytes;
			// When a client secret is set, the client ID and secret replace the account name and
			// key, so they become the Shared Key credentials.
			if (clientSecret.Length > 0) { account = clientId; accountKey = clientSecret; }
			if (accountKey.Length > 0) {
				TextBuffer signature = new TextBuffer();
				signer.Reset();
				signer.SetCredentials(account, accountKey);
				// Content length enters the signature only for a body or a PUT or POST, so an
				// empty GET, HEAD or DELETE is signed without it.
				if (data.Length > 0 || method == "PUT" || method == "POST") signer.SetContentLength(data.Length);
				signer.SignRequest(method, url.ToString(), queryParams, requestHeaders, signature);
				SetAuthorization(signature.GetText());
			} else SetAuthorization(sas.Length > 0 ? "" : authorization);
			PublishRequestHeaders();
			SetRequestData(data);
			// The finally resets request state even when Send throws, so a failed call leaves no
			// headers or data for the next one.
			try { Send(method, url.ToString()); } finally { ResetRequest(); }
		}

		protected void ReadXml() { xml.ResetParser(); xml.SetBuildTree(true); xml.AppendText(ByteArrayHelper.ToText(GetResponseBody())); }
		/// <summary>
		/// A missing node gives an empty string; ListBlobs relies on this to stop paging when
		/// NextMarker is absent.
		/// </summary>
		protected string Text(string path) { if (!xml.HasXPathMatch(path)) return ""; xml.ValidateXPath(path); return xml.GetAccumulatedText(); }
		/// <summary>
		/// "/c/a/b" gives container "c" and name "a/b"; "/c/" gives "c" and an empty name; an empty
		/// path throws 604.
		/// </summary>
		protected static void Split(string path, out string container, out string name) {
			string p = (path ?? "").Trim('/');
			int slash = p.IndexOf('/');
			container = slash < 0 ? p : p.Substring(0, slash);
			name = slash < 0 ? "" : p.Substring(slash + 1);
			if (container.Length == 0) throw new ServiceException(604, "RemotePath must be specified.");
		}
	}

	/// <summary>Azure Blob storage: /container/blob; a folder is the empty blob "name/".</summary>
	internal class AzureBlobTransfer : AzureTransferBase {
		public AzureBlobTransfer(TransferEventsBase events, object context, object client) : base(events, context) { }
		public AzureBlobTransfer(TransferEventsBase events, object context) : base(events, context) { }
		protected override string Service() { return "blob"; }

		public bool fileExists(string path) {
			fileInfo.reset();
			// Only a 404 means absent; any other service error propagates.
			try { Azure("HEAD", path, null, null, null); } catch (ServiceException e) when (e.getCode() == 404) { return false; }
			fileInfo.Exists = true; fileInfo.Name = path;
			fileInfo.Size = ByteArrayHelper.ParseLong(GetResponseHeader("Content-Length"));
			fileInfo.Modified = GetResponseHeader("Last-Modified");
			return true;
		}
		public void uploadFile(string path) {
			byte[] data = ReadUpload();
			Start(0); Azure("PUT", path, null, new[] { "x-ms-blob-type", "BlockBlob", "Content-Type", "application/octet-stream" }, data); End(0);
		}
		public void uploadFile(string folder, string name) { uploadFile(folder.TrimEnd('/') + "/" + name); }
		public void downloadFile(string path) {
			Start(1);
			// A nonzero startByte resumes the download: 100 sends "bytes=100-" for the rest of the
			// blob.
			Azure("GET", path, null, startByte > 0 ? new[] { "x-ms-range", "bytes=" + startByte + "-" } : null, null);
			WriteDownload(GetResponseBody());
			End(1);
		}
		public void deleteFile(string path) { Azure("DELETE", path, null, null, null); }
		public void createFolder(string path) {
			string container, name;
			Split(path, out container, out name);
			// A path naming only a container creates the container; "c/docs" instead writes the
			// zero-byte blob "c/docs/" that stands for the folder.
			if (name.Length == 0) Azure("PUT", container, new[] { "restype", "container" }, null, null);
			else Azure("PUT", path.TrimEnd('/') + "/", null, new[] { "x-ms-blob-type", "BlockBlob" }, StringUtil.EmptyBytes);
		}
		public void createFolder(string parent, string name) { createFolder(parent.TrimEnd('/') + "/" + name); }
		public void removeDirectory(string path) {
			string container, name;
			Split(path, out container, out name);
			if (name.Length == 0) { Azure("DELETE", container, new[] { "restype", "container" }, null, null); return; }
			List<string> blobs = new List<string>();
			// Without a delimiter, every blob under the prefix at any depth is collected, the
			// folder's own "name/" blob included; names are gathered first so no DELETE is sent
			// while listing pages are still being read.
			ListBlobs(container, name.TrimEnd('/') + "/", "", (n, isDir, size, modified) => blobs.Add(n));
			foreach (string b in blobs) Azure("DELETE", container + "/" + b, null, null, null);
		}
		public void renameFile(string path, string newName) {
			string target = Sibling(path, newName);
			// The rename is a copy from the source URL to the new name, then a delete of the
			// source.
			Azure("PUT", target, null, new[] { "x-ms-copy-source", Url(path) }, null);
			Azure("DELETE", path, null, null, null);
		}
		public void listDirectory(string path) {
			string p = (path ?? "").Trim('/');
			if (p.Length == 0) {
				Azure("GET", "", new[] { "comp", "list" }, null, null);
				ReadXml();
				for (int i = 1; xml.HasXPathMatch("/EnumerationResults/Containers/Container[" + i + "]"); i++)
					Item(Text("/EnumerationResults/Containers/Container[" + i + "]/Name"), true, 0, Text("/EnumerationResults/Containers/Container[" + i + "]/Properties/Last-Modified"), "");
				return;
			}
			string container, name;
			Split(p, out container, out name);
			string prefix = name.Length == 0 ? "" : name + "/";
			// With prefix "a/", blob "a/x.txt" is reported as "x.txt" and prefix "a/sub/" as
			// directory "sub"; the folder's own "a/" blob is skipped.
			ListBlobs(container, prefix, "/", (n, isDir, size, modified) => { if (n != prefix) Item(n.Substring(prefix.Length).TrimEnd('/'), isDir, size, modified, n); });
		}
		private void ListBlobs(string container, string prefix, string delimiter, Action<string, bool, long, string> onItem) {
			string marker = "";
			// Pages follow NextMarker until none comes back; on each page, blobs are reported
			// before BlobPrefix entries, and XPath indexes count from 1.
			do {
				List<string> q = new List<string> { "restype", "container", "comp", "list" };
				if (prefix.Length > 0) { q.Add("prefix"); q.Add(prefix); }
				if (delimiter.Length > 0) { q.Add("delimiter"); q.Add(delimiter); }
				if (marker.Length > 0) { q.Add("marker"); q.Add(marker); }
				Azure("GET", container, q.ToArray(), null, null);
				ReadXml();
				for (int i = 1; xml.HasXPathMatch("/EnumerationResults/Blobs/Blob[" + i + "]"); i++) {
					string b = "/EnumerationResults/Blobs/Blob[" + i + "]/";
					onItem(Text(b + "Name"), false, ByteArrayHelper.ParseLong(Text(b + "Properties/Content-Length")), Text(b + "Properties/Last-Modified"));
				}
				for (int i = 1; xml.HasXPathMatch("/EnumerationResults/Blobs/BlobPrefix[" + i + "]"); i++)
					onItem(Text("/EnumerationResults/Blobs/BlobPrefix[" + i + "]/Name"), true, 0, "");
				marker = Text("/EnumerationResults/NextMarker");
			} while (marker.Length > 0);
		}
	}

	/// <summary>Azure Blob storage signed with the account name (ClientId) and key (ClientSecret).</summary>
	internal sealed class AzureBlobTransferV2 : AzureBlobTransfer {
		/// <summary>
		/// Adds no members: when ClientSecret is set, Azure signs with ClientId and ClientSecret as
		/// the account name and key.
		/// </summary>
		public AzureBlobTransferV2(TransferEventsBase events, object context) : base(events, context) { }
	}

	/// <summary>Azure Files: /share/dir/file; files are created at their size and written as one range.</summary>
	internal sealed class AzureFileTransfer : AzureTransferBase {
		public AzureFileTransfer(TransferEventsBase events, object context) : base(events, context) { }
		protected override string Service() { return "file"; }
		public void SetApplicationKeyId(string value) { account = value ?? ""; }
		public void SetApplicationKey(string value) { accountKey = value ?? ""; }

		public void uploadFile(string path, bool overwriteFile) {
			// Unless overwriting, a HEAD decides: a 404 lets the upload go on, a success throws
			// 608, and any other error propagates.
			if (!overwriteFile) {
				bool exists = true;
				try { Azure("HEAD", path, null, null, null); } catch (ServiceException e) when (e.getCode() == 404) { exists = false; }
				if (exists) throw new ServiceException(608, "Item with the same name already exists.");
			}
			byte[] data = ReadUpload();
			Start(0);
			Azure("PUT", path, null, new[] { "x-ms-type", "file", "x-ms-content-length", data.Length.ToString() }, null);
			// The file is first created at its full size; a 10-byte file then writes "bytes=0-9",
			// and an empty file skips this write.
			if (data.Length > 0) Azure("PUT", path, new[] { "comp", "range" }, new[] { "x-ms-range", "bytes=0-" + (data.Length - 1), "x-ms-write", "update" }, data);
			End(0);
		}
		public void downloadFile(string path) {
			Start(1);
			Azure("GET", path, null, startByte > 0 ? new[] { "x-ms-range", "bytes=" + startByte + "-" } : null, null);
			WriteDownload(GetResponseBody());
			End(1);
		}
		public void deleteFile(string path) { Azure("DELETE", path, null, null, null); }
		public void createFolder(string path) { Azure("PUT", path, new[] { "restype", "directory" }, null, null); }
		public void removeDirectory(string path) { Azure("DELETE", path, new[] { "restype", "directory" }, null, null); }
		public void listDirectory(string path, bool recursive) { List((path ?? "").Trim('/'), "", recursive); }
		/// <summary>
		/// Files are reported before subdirectories, and recursion starts only after the whole
		/// level is reported; the prefix grows each level, so file f in d1/d2 comes out as
		/// "d1/d2/f".
		/// </summary>
		private void List(string path, string prefix, bool recursive) {
			Azure("GET", path, new[] { "restype", "directory", "comp", "list" }, null, null);
			ReadXml();
			List<string> dirs = new List<string>();
			for (int i = 1; xml.HasXPathMatch("/EnumerationResults/Entries/File[" + i + "]"); i++)
				Item(prefix + Text("/EnumerationResults/Entries/File[" + i + "]/Name"), false, ByteArrayHelper.ParseLong(Text("/EnumerationResults/Entries/File[" + i + "]/Properties/Content-Length")), "", "");
			for (int i = 1; xml.HasXPathMatch("/EnumerationResults/Entries/Directory[" + i + "]"); i++) {
				string name = Text("/EnumerationResults/Entries/Directory[" + i + "]/Name");
				Item(prefix + name, true, 0, "", "");
				dirs.Add(name);
			}
			if (recursive) foreach (string d in dirs) List(path + "/" + d, prefix + d + "/", true);
		}
	}
}
