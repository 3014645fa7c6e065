/*
 * Two transfer providers share the TransferProvider base: one for WebDAV and one for WebHDFS. Each
 * builds a request URL from its configured base, sets the Authorization value, and sends the
 * request through the base's Call. Uploads read the whole body with ReadUpload first. Downloads
 * are wrapped in Start(1)/End(1), hand the whole response body to WriteDownload, and resume from
 * startByte when it is set. Listings parse the response, XML for WebDAV and JSON for WebHDFS, and
 * report each entry through Item; a 404 ServiceException becomes false in the existence checks.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace CloudStorage {
	/// <summary>WebDAV (RFC 4918): PUT, GET, DELETE, MKCOL, MOVE and PROPFIND under the server URL (config URL,
	/// else Realm), with Basic sign-in (ClientId or config User, config Password).</summary>
	internal sealed class WebDavTransfer : TransferProvider {
		private readonly MarkupReader xml;
		public WebDavTransfer(TransferEventsBase events, object context, object client) : base(events, context) { xml = new MarkupReader(null, this); }

		/// <summary>
		/// The base is the config URL, else the realm without its trailing slash; error 601 is
		/// raised when neither is set. The path gets exactly one leading slash before encoding, so
		/// "a/b" and "/a/b" give the same URL.
		/// </summary>
		private string Url(string path) {
			string b = baseUrl.Length > 0 ? baseUrl : realm.TrimEnd('/');
			if (b.Length == 0) throw new ServiceException(601, "The WebDAV server URL (config URL) must be set.");
			return b + EncodePath("/" + (path ?? "").TrimStart('/'));
		}
		/// <summary>
		/// A preset authorization value wins. Otherwise Basic is built from user (clientId when
		/// user is empty) and the password; the result is empty when no name is known.
		/// </summary>
		private string Auth() {
			string name = user.Length > 0 ? user : clientId;
			if (authorization.Length > 0) return authorization;
			return name.Length == 0 ? "" : "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(name + ":" + password));
		}
		/// <summary>
		/// The authorization is set again before every request, so each WebDAV call carries the
		/// current credentials.
		/// </summary>
		private void Dav(string method, string path, string headers, byte[] body) { SetAuthorization(Auth()); Call(method, Url(path), headers, body); }

		private bool Exists(string path) {
			// Only a 404 means the item is absent; every other error still propagates.
			try { Dav("HEAD", path, "", null); return true; } catch (ServiceException e) when (e.getCode() == 404) { return false; }
		}
		public void uploadFile(string path, bool overwriteFile) {
			// Without overwrite, an existing item raises 608 before any bytes are sent.
			if (!overwriteFile && Exists(path)) throw new ServiceException(608, "Item with the same name already exists.");
			Start(0); Dav("PUT", path, "Content-Type: application/octet-stream\r\n", ReadUpload()); End(0);
		}
		public void downloadFile(string path) {
			Start(1);
			// When resuming, startByte 100 sends "Range: bytes=100-".
			Dav("GET", path, startByte > 0 ? "Range: bytes=" + startByte + "-\r\n" : "", null);
			WriteDownload(GetResponseBody());
			End(1);
		}
		public void deleteFile(string path) { Dav("DELETE", path, "", null); }
		/// <summary>
		/// Collection URLs end in exactly one slash, so "docs//" becomes "docs/".
		/// </summary>
		public void createFolder(string path) { Dav("MKCOL", path.TrimEnd('/') + "/", "", null); }
		public void removeDirectory(string path) { Dav("DELETE", path.TrimEnd('/') + "/", "", null); }
		public void renameFile(string path, string newName) {
			// Destination must be a full URL, so the sibling path goes through Url; Overwrite is T
			// or F from the overwrite flag.
			Dav("MOVE", path, "Destination: " + Url(Sibling(path, newName)) + "\r\nOverwrite: " + (overwrite ? "T" : "F") + "\r\n", null);
		}

		/// <summary>PROPFIND with depth 1 (infinity when recursive); every member but the folder itself is listed.</summary>
		public void listDirectory(string path, bool recursive) {
			// Normalizes the folder, so "a/b/" becomes "/a/b" and an empty path becomes "/"; the
			// request below then ends in a single slash.
			string folder = "/" + (path ?? "").Trim('/');
			Dav("PROPFIND", folder.TrimEnd('/') + "/", "Depth: " + (recursive ? "infinity" : "1") + "\r\nContent-Type: application/xml\r\n",
				Encoding.UTF8.GetBytes("<?xml version=\"1.0\"?><propfind xmlns=\"DAV:\"><allprop/></propfind>"));
			// The reader is reset so no tree from an earlier response remains when the new body is
			// parsed.
			xml.ResetParser();
			xml.SetBuildTree(true);
			xml.AppendText(ByteArrayHelper.ToText(GetResponseBody()));
			// The folder's absolute path on the server, including any path in the base URL,
			// without its trailing slash. It is used to skip the folder's own response and to make
			// member names relative.
			string self = new Uri(Url(folder)).AbsolutePath.TrimEnd('/');
			for (int i = 1; xml.HasXPathMatch("/multistatus/response[" + i + "]"); i++) {
				string r = "/multistatus/response[" + i + "]/";
				string href = Uri.UnescapeDataString(Text(r + "href"));
				// Some servers answer with full URLs in href; only the path part is compared.
				if (href.StartsWith("http")) href = new Uri(href).AbsolutePath;
				if (Uri.UnescapeDataString(href.TrimEnd('/')) == Uri.UnescapeDataString(self)) continue;
				bool isDir = xml.HasXPathMatch(r + "propstat/prop/resourcetype/collection");
				// Names are relative to the listed folder: with self "/dav/a", href
				// "/dav/a/b/c.txt" gives "b/c.txt" in a recursive listing. An href outside the
				// folder keeps its whole path.
				string name = href.TrimEnd('/').StartsWith(Uri.UnescapeDataString(self) + "/") ? href.TrimEnd('/').Substring(Uri.UnescapeDataString(self).Length + 1) : href.TrimEnd('/');
				Item(name, isDir, ByteArrayHelper.ParseLong(Text(r + "propstat/prop/getcontentlength")), Text(r + "propstat/prop/getlastmodified"), href);
			}
		}
		/// <summary>
		/// Returns "" when the element is missing, so absent properties do not throw.
		/// </summary>
		private string Text(string path) { if (!xml.HasXPathMatch(path)) return ""; xml.ValidateXPath(path); return xml.GetAccumulatedText(); }
	}

	/// <summary>Hadoop WebHDFS REST (/webhdfs/v1 under the base path): CREATE and its data-node redirect, OPEN,
	/// DELETE, MKDIRS, RENAME, LISTSTATUS and GETFILESTATUS. Sign-in: a delegation token, else user.name, and
	/// Basic with the password when AuthMechanism is 1.</summary>
	internal sealed class B2Transfer : TransferProvider {
		private int authMechanism;
		private string basePath = "", delegationToken = "", userName = "", hdfsPassword = "";
		public B2Transfer(TransferEventsBase events, object context, object client) : base(events, context) { }

		public void SetAuthMechanism(int value) { authMechanism = value; }
		public void SetDelegationToken(string value) { delegationToken = value ?? ""; }
		public void SetBasePath(string value) { basePath = (value ?? "").TrimEnd('/'); }
		public void SetUserName(string value) { userName = value ?? ""; }
		public void SetPassword(string value) { hdfsPassword = value ?? ""; }

		/// <summary>
		/// The base path, else the base URL, gets "/webhdfs/v1" unless it already ends with it. A
		/// delegation token takes precedence over user.name, and `more` is appended last, so it
		/// must begin with '&amp;'.
		/// </summary>
		private string Url(string path, string op, string more) {
			string b = basePath.Length > 0 ? basePath : baseUrl;
			if (b.Length == 0) throw new ServiceException(601, "The WebHDFS base path must be set.");
			if (!b.EndsWith("/webhdfs/v1")) b += "/webhdfs/v1";
			StringBuilder u = new StringBuilder(b).Append(EncodePath("/" + (path ?? "").Trim('/'))).Append("?op=").Append(op);
			if (delegationToken.Length > 0) u.Append("&delegation=").Append(TextFormat.UrlEncode(delegationToken));
			else if (userName.Length > 0) u.Append("&user.name=").Append(TextFormat.UrlEncode(userName));
			return u.Append(more).ToString();
		}
		private void Hdfs(string method, string url, byte[] body) {
			// Basic is sent only when AuthMechanism is 1; otherwise the authorization is set to
			// empty on every call.
			SetAuthorization(authMechanism == 1 ? "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(userName + ":" + hdfsPassword)) : "");
			Call(method, url, body == null ? "" : "Content-Type: application/octet-stream\r\n", body);
		}
		private JsonResponseReader Json() { JsonResponseReader j = new JsonResponseReader(null, this); j.Parse(ByteArrayHelper.ToText(GetResponseBody())); return j; }
		/// <summary>
		/// Strips the quotes of string values; returns "" when the path is absent.
		/// </summary>
		private static string Field(JsonResponseReader j, string path) { if (!j.HasPath(path)) return ""; j.SelectPath(path); return j.GetValue().Trim('"'); }

		public bool fileExists(string path) {
			// Reset first, so a missing file leaves no values from an earlier check.
			fileInfo.reset();
			try { Hdfs("GET", Url(path, "GETFILESTATUS", ""), null); } catch (ServiceException e) when (e.getCode() == 404) { return false; }
			JsonResponseReader j = Json();
			fileInfo.Exists = true;
			fileInfo.Name = path;
			fileInfo.Size = ByteArrayHelper.ParseLong(Field(j, "/json/FileStatus/length"));
			fileInfo.Modified = Field(j, "/json/FileStatus/modificationTime");
			return true;
		}
		/// <summary>CREATE answers with the data node's address (307); the data goes there.</summary>
		public void uploadFile(string path) {
			byte[] data = ReadUpload();
			Start(0);
			// Redirects are turned off so the 307/302 to the data node surfaces as an exception
			// whose Location can be read. The first PUT carries no body, and only the second sends
			// the data. The finally block turns redirects back on even when a call fails.
			SetFollowRedirects(0);
			try {
				Hdfs("PUT", Url(path, "CREATE", "&overwrite=" + (overwrite ? "true" : "false")), null);
			} catch (ServiceException e) when (e.getCode() == 307 || e.getCode() == 302) {
				string location = GetResponseHeader("Location");
				SetFollowRedirects(1);
				Hdfs("PUT", location, data);
			} finally { SetFollowRedirects(1); }
			End(0);
		}
		public void downloadFile(string path) {
			Start(1);
			// WebHDFS resumes with the offset parameter instead of a Range header.
			Hdfs("GET", Url(path, "OPEN", startByte > 0 ? "&offset=" + startByte : ""), null);
			WriteDownload(GetResponseBody());
			End(1);
		}
		public void deleteFile(string path) { Hdfs("DELETE", Url(path, "DELETE", ""), null); }
		/// <summary>
		/// recursive=true removes the folder's contents as well.
		/// </summary>
		public void removeDirectory(string path) { Hdfs("DELETE", Url(path, "DELETE", "&recursive=true"), null); }
		public void createFolder(string path) { Hdfs("PUT", Url(path, "MKDIRS", ""), null); }
		public void renameFile(string path, string newName) { Hdfs("PUT", Url(path, "RENAME", "&destination=" + TextFormat.UrlEncode(Sibling(path, newName))), null); }
		public void listDirectory(string path) {
			Hdfs("GET", Url(path, "LISTSTATUS", ""), null);
			JsonResponseReader j = Json();
			// The array elements are read from index 1 until a path no longer exists.
			for (int i = 1; j.HasPath("/json/FileStatuses/FileStatus/[" + i + "]"); i++) {
				string item = "/json/FileStatuses/FileStatus/[" + i + "]/";
				long ms = ByteArrayHelper.ParseLong(Field(j, item + "modificationTime"));
				// modificationTime is in milliseconds since 1970 and is written as UTC text in the
				// form yyyy-MM-ddTHH:mm:ssZ.
				string modified = DateTimeOffset.FromUnixTimeMilliseconds(ms).UtcDateTime.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture);
				// Only the type DIRECTORY counts as a folder, so symlinks are reported as files.
				Item(Field(j, item + "pathSuffix"), Field(j, item + "type") == "DIRECTORY", ByteArrayHelper.ParseLong(Field(j, item + "length")), modified, "");
			}
		}
	}
}
