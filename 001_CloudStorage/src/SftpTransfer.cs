/*
 * Performs file operations on an SFTP server through SSH.NET, opening and disposing a separate
 * connection for each call. Each public action passes a lambda to Run, which resolves the host,
 * port and credentials, connects, and maps SSH.NET exceptions to ServiceException codes. Uploads
 * and downloads are wrapped in Start and End with 0 or 1, and listings report each entry through
 * Item.
 */
using System;
using System.IO;
using Renci.SshNet;
using Renci.SshNet.Common;
using Renci.SshNet.Sftp;

namespace CloudStorage {
	/// <summary>SFTP through SSH.NET: the host is Realm or config URL ("host" or "host:port"), the user ClientId
	/// or config User, the password config Password. One connection per action.</summary>
	internal sealed class SftpTransfer : TransferProvider {
		public SftpTransfer(TransferEventsBase events, object context, object client) : base(events, context) { }

		private T Run<T>(Func<SftpClient, T> action) {
			string host = baseUrl.Length > 0 ? baseUrl : realm;
			if (host.Length == 0) throw new ServiceException(601, "The SFTP host (Realm or config URL) must be set.");
			if (host.StartsWith("sftp://")) host = host.Substring(7);
			int port = 22;
			int colon = host.LastIndexOf(':');
			// Only a colon after the first character splits off a port: "files.example:2222" gives
			// host "files.example" and port 2222. Otherwise the port stays 22.
			if (colon > 0) { port = int.Parse(host.Substring(colon + 1)); host = host.Substring(0, colon); }
			try {
				using (SftpClient client = new SftpClient(host, port, user.Length > 0 ? user : clientId, password)) {
					if (C() > 0) client.ConnectionInfo.Timeout = TimeSpan.FromSeconds(C());
					client.Connect();
					return action(client);
				}
			} catch (SftpPathNotFoundException ex) {
				// A missing remote path becomes error 404. This catch must stay before the
				// SshException one, because the path exception derives from it. Any other SSH
				// failure becomes 301.
				throw new ServiceException(ex, 404, ex.Message);
			} catch (SshException ex) {
				throw new ServiceException(ex, 301, ex.Message);
			}
		}
		/// <summary>
		/// Gives every remote path exactly one leading slash: null becomes "/" and "//a/b" becomes
		/// "/a/b".
		/// </summary>
		private static string Remote(string path) { return "/" + (path ?? "").TrimStart('/'); }

		public void uploadFile(string path, bool overwriteFile) {
			byte[] data = ReadUpload();
			Start(0);
			Run(c => {
				if (!overwriteFile && c.Exists(Remote(path))) throw new ServiceException(608, "Item with the same name already exists.");
				c.UploadFile(new MemoryStream(data), Remote(path), true);
				return 0;
			});
			End(0);
		}
		public void downloadFile(string path) {
			Start(1);
			byte[] data = Run(c => {
				MemoryStream m = new MemoryStream();
				// Reading starts at startByte and copies to the end of the file into memory, so
				// the download is written out only after the connection is closed.
				using (SftpFileStream f = c.OpenRead(Remote(path))) { f.Seek(startByte, SeekOrigin.Begin); f.CopyTo(m); }
				return m.ToArray();
			});
			WriteDownload(data);
			End(1);
		}
		public void deleteFile(string path) { Run(c => { c.DeleteFile(Remote(path)); return 0; }); }
		public void createFolder(string path) { Run(c => { c.CreateDirectory(Remote(path)); return 0; }); }
		public void removeDirectory(string path) { Run(c => { c.DeleteDirectory(Remote(path)); return 0; }); }
		public void renameFile(string path, string newName) { Run(c => { c.RenameFile(Remote(path), Remote(Sibling(path, newName))); return 0; }); }
		public void listDirectory(string path, bool recursive) { Run(c => { List(c, Remote(path), "", recursive); return 0; }); }
		private void List(SftpClient c, string dir, string prefix, bool recursive) {
			foreach (ISftpFile f in c.ListDirectory(dir)) {
				if (f.Name == "." || f.Name == "..") continue;
				Item(prefix + f.Name, f.IsDirectory, f.Length, f.LastWriteTimeUtc.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"), f.FullName);
				// Nested entries are reported with their parent's relative prefix, such as
				// "docs/a.txt", while recursion follows the server's full path.
				if (f.IsDirectory && recursive) List(c, f.FullName, prefix + f.Name + "/", true);
			}
		}
	}
}
