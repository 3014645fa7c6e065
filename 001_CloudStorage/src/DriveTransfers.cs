/*
 * Carries out the TransferProvider file operations against the Drive REST API with hand-built JSON
 * bodies. Every request goes through Drive(), which demands a token, adds the Bearer prefix, sends
 * the call and parses the reply only when it looks like a JSON object. Paths turn into ids by
 * walking from "root" with one children query per segment, and Need turns a miss into a 404.
 * Uploads create the metadata only when no item exists yet and then PATCH the content to that id,
 * while listings recurse into folders.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace CloudStorage {
	/// <summary>Google Drive REST v3 with the bearer Authorization: paths are resolved name by name from "root";
	/// uploads create the file's metadata then send its content (uploadType=media).</summary>
	internal sealed class GoogleDriveTransfer : TransferProvider {
		private const string FolderType = "application/vnd.google-apps.folder";
		public GoogleDriveTransfer(TransferEventsBase events, object context, object client) : base(events, context) { }

		/// <summary>
		/// A non-empty baseUrl replaces the default host.
		/// </summary>
		private string Api() { return baseUrl.Length > 0 ? baseUrl : "https://www.googleapis.com"; }
		private JsonResponseReader Drive(string method, string url, string contentType, byte[] body, string more = "") {
			if (authorization.Length == 0) throw new ServiceException(701, "Access token is not set or expired.");
			// The token works with or without its prefix; for example, "abc" is sent as "Bearer
			// abc".
			SetAuthorization(authorization.StartsWith("Bearer ") ? authorization : "Bearer " + authorization);
			// Extra header text in more is appended after the Content-Type line as given, so it
			// must end with its own CRLF.
			Call(method, Api() + url, (contentType.Length > 0 ? "Content-Type: " + contentType + "\r\n" : "") + more, body);
			JsonResponseReader j = new JsonResponseReader(null, this);
			string text = ByteArrayHelper.ToText(GetResponseBody());
			// A non-JSON reply, such as alt=media file content, leaves the reader empty, so Field
			// returns "" for it.
			if (text.TrimStart().StartsWith("{")) j.Parse(text);
			return j;
		}
		/// <summary>
		/// A missing path gives "", and surrounding double quotes are removed from the raw value.
		/// </summary>
		private static string Field(JsonResponseReader j, string path) { if (!j.HasPath(path)) return ""; j.SelectPath(path); return j.GetValue().Trim('"'); }
		/// <summary>
		/// Backslashes are escaped before quotes so the escape is not doubled; for example, it's
		/// becomes 'it\'s'.
		/// </summary>
		private static string Quote(string s) { return "'" + s.Replace("\\", "\\\\").Replace("'", "\\'") + "'"; }
		private static byte[] Json(string text) { return Encoding.UTF8.GetBytes(text); }
		private static string Str(string s) { return "\"" + s.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\""; }

		/// <summary>The children of a folder: {id, name, mimeType, size, modifiedTime}.</summary>
		private List<string[]> Children(string folderId, string name) {
			List<string[]> items = new List<string[]>();
			string token = "";
			// Pages are fetched until the reply carries no nextPageToken.
			do {
				// A null name lists every child that is not in the trash, while a name matches
				// only exact names.
				string q = Quote(folderId) + " in parents and trashed=false" + (name == null ? "" : " and name=" + Quote(name));
				JsonResponseReader j = Drive("GET", "/drive/v3/files?q=" + TextFormat.UrlEncode(q) + "&fields=" + TextFormat.UrlEncode("nextPageToken,files(id,name,mimeType,size,modifiedTime)")
					+ (token.Length > 0 ? "&pageToken=" + TextFormat.UrlEncode(token) : ""), "", null);
				// The reader numbers array entries from 1.
				for (int i = 1; j.HasPath("/json/files/[" + i + "]"); i++) {
					string f = "/json/files/[" + i + "]/";
					items.Add(new[] { Field(j, f + "id"), Field(j, f + "name"), Field(j, f + "mimeType"), Field(j, f + "size"), Field(j, f + "modifiedTime") });
				}
				token = Field(j, "/json/nextPageToken");
			} while (token.Length > 0);
			return items;
		}
		/// <summary>The id of the item at path ("" when missing); the root is "root".</summary>
		private string Find(string path) {
			string id = "root";
			// A null path means the root, and empty segments are skipped, so "/a//b/" walks a then
			// b.
			foreach (string part in (path ?? "").Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)) {
				List<string[]> found = Children(id, part);
				if (found.Count == 0) return "";
				// When several children share a name, the first one returned is used.
				id = found[0][0];
			}
			return id;
		}
		private string Need(string path) {
			string id = Find(path);
			if (id.Length == 0) throw new ServiceException(404, "\"" + path + "\" was not found.");
			return id;
		}
		private static void SplitPath(string path, out string parent, out string name) {
			// For example, "a/b/c.txt" gives parent "/a/b" and name "c.txt", and "x" gives parent
			// "", which Find resolves to "root".
			string p = "/" + (path ?? "").Trim('/');
			int slash = p.LastIndexOf('/');
			parent = p.Substring(0, slash); name = p.Substring(slash + 1);
		}

		public void uploadFile(string path, bool overwriteFile) {
			string parent, name;
			SplitPath(path, out parent, out name);
			string parentId = Need(parent), id = Find(path);
			// An existing item is reused only when overwriteFile is set; otherwise the call fails
			// with 608.
			if (id.Length > 0 && !overwriteFile) throw new ServiceException(608, "Item with the same name already exists.");
			byte[] data = ReadUpload();
			Start(0);
			// A new file gets its metadata (name and parent) first, and the id in the reply
			// receives the content.
			if (id.Length == 0) id = Field(Drive("POST", "/drive/v3/files", "application/json", Json("{\"name\":" + Str(name) + ",\"parents\":[" + Str(parentId) + "]}")), "/json/id");
			Drive("PATCH", "/upload/drive/v3/files/" + id + "?uploadType=media", "application/octet-stream", data);
			End(0);
		}
		public void downloadFile(string path) {
			string id = Need(path);
			Start(1);
			// A positive startByte asks for the rest of the file; for example, 2048 sends "Range:
			// bytes=2048-".
			Drive("GET", "/drive/v3/files/" + id + "?alt=media", "", null, startByte > 0 ? "Range: bytes=" + startByte + "-\r\n" : "");
			WriteDownload(GetResponseBody());
			End(1);
		}
		public void deleteFile(string path) { Drive("DELETE", "/drive/v3/files/" + Need(path), "", null); }
		public void removeDirectory(string path) { deleteFile(path); }
		public void createFolder(string path) {
			string parent, name;
			SplitPath(path, out parent, out name);
			Drive("POST", "/drive/v3/files", "application/json", Json("{\"name\":" + Str(name) + ",\"mimeType\":\"" + FolderType + "\",\"parents\":[" + Str(Need(parent)) + "]}"));
		}
		public void renameFile(string path, string newName) {
			string id = Need(path);
			string parent, name;
			// Only the final name is taken, and the PATCH sends just that name, so this call
			// leaves the parent unchanged.
			SplitPath(Sibling(path, newName), out parent, out name);
			Drive("PATCH", "/drive/v3/files/" + id, "application/json", Json("{\"name\":" + Str(name) + "}"));
		}
		public void listDirectory(string path, bool recursive) { List(Need(path), "", recursive); }
		private void List(string folderId, string prefix, bool recursive) {
			foreach (string[] f in Children(folderId, null)) {
				// Folders are told apart from files only by their mimeType.
				bool isDir = f[2] == FolderType;
				// The prefix builds relative names; for example, "docs/" plus "a.txt" gives
				// "docs/a.txt".
				Item(prefix + f[1], isDir, ByteArrayHelper.ParseLong(f[3]), f[4], f[0]);
				if (isDir && recursive) List(f[0], prefix + f[1] + "/", true);
			}
		}
	}
}
