using System;
using System.IO;

namespace CloudStorage {
	/// <summary>A remote item's name, size and date, as the last file query of a back end found it.</summary>
	internal sealed class RemoteFileInfo {
		public string Name = "", Modified = "";
		public long Size = -1;
		public bool Exists;
		public void reset() { Name = ""; Modified = ""; Size = -1; Exists = false; }
	}

	/// <summary>The settings and local side that every CloudTransferClient back end shares: credentials, the
	/// local file or stream, StartByte, Overwrite and encryption, applied by CloudTransferClient before each action.</summary>
	internal abstract class TransferProvider : GlacierRequestBase {
		protected readonly TransferEventsBase events;
		protected string clientId = "", clientSecret = "", realm = "", password = "", authorization = "", extraHeaders = "";
		protected bool overwrite;
		protected long startByte;
		protected Stream2 localStream;
		protected int connectionMode;
		protected Certificate2 clientCertificate, connectionSettings;
		protected readonly RemoteFileInfo fileInfo = new RemoteFileInfo();
		protected string baseUrl = "", user = "";

		protected TransferProvider(TransferEventsBase events, object context) : base(events, context) { this.events = events; }

		public void setClientId(string value) { clientId = value ?? ""; }
		public void setClientSecret(string value) { clientSecret = value ?? ""; }
		public void setRealm(string value) { realm = value ?? ""; }
		public void setPassword(string value) { password = value ?? ""; }
		public void setAuthorization(string value) { authorization = value ?? ""; }
		public void setExtraHeaders(string value) { extraHeaders = value ?? ""; }
		public void setOverwrite(bool value) { overwrite = value; }
		public void setStartByte(long value) { startByte = value; }
		public void setTimeout(int seconds) { SetTimeoutSeconds(seconds); }
		public void setLocalFile(LocalPath value) { SetLocalFile(value == null ? "" : value.getValue()); }
		public void setLocalStream(Stream2 value) { localStream = value; }
		public void setUploadStream(Stream2 value) { SetUploadStream(value); }
		public void setEncryptionPassword(string value) { encryptionPassword.SetText(value); }
		public void setEncryptionKey(string value) { encryptionKey.SetText(value); }
		public void setEncryptionIV(string value) { encryptionIV.SetText(value); }
		public void setConnectionMode(int value) { connectionMode = value; }
		public void setClientCertificate(Certificate2 value) { clientCertificate = value; }
		public void setConnectionSettings(Certificate2 value) { connectionSettings = value; }
		public RemoteFileInfo getFileInfo() { return fileInfo; }

		/// <summary>The service's address and sign-in, where the client's own settings do not carry them.</summary>
		protected internal override string GetHeaderValue(ConfigLine setting) {
			if (setting.Is("URL")) { if (setting.IsGet()) return baseUrl; baseUrl = setting.GetValue().TrimEnd('/'); return ""; }
			if (setting.Is("User")) { if (setting.IsGet()) return user; user = setting.GetValue(); return ""; }
			if (setting.Is("Password")) { if (setting.IsGet()) return password; password = setting.GetValue(); return ""; }
			return base.GetHeaderValue(setting);
		}

		/// <summary>Sends one request with the given header lines and body; the response stays for the caller.</summary>
		protected void Call(string method, string url, string headers, byte[] body) {
			SetRequestHeaderText(headers ?? "");
			SetRequestData(body ?? StringUtil.EmptyBytes);
			Send(method, url);
		}

		/// <summary>The path's segments URL-encoded, "/" kept.</summary>
		protected static string EncodePath(string path) {
			string[] parts = (path ?? "").Split('/');
			for (int i = 0; i < parts.Length; i++) parts[i] = TextFormat.UrlEncode(parts[i]);
			return string.Join("/", parts);
		}

		/// <summary>Runs the CRLF-separated "name=value" lines; names this back end does not know are skipped
		/// (the lines are all of the client's settings, not only this back end's).</summary>
		public void applyConfigSettings(string settings) {
			foreach (string line in (settings ?? "").Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)) {
				try { GetOrSetConfig(new ConfigLine(line)); } catch (ServiceException e) when (e.getCode() == 202) { }
			}
		}

		/// <summary>The bytes to upload: the upload stream, else the local file; encrypted when a password or key is set.</summary>
		protected byte[] ReadUpload() {
			byte[] data;
			if (uploadStream != null) { MemoryStream m = new MemoryStream(); uploadStream.BaseStream.CopyTo(m); data = m.ToArray(); }
			else if (localFile.GetLength() > 0) {
				if (!new FileMaskMatcher(localFile.GetText()).CanRead()) throw new ServiceException(611, "Cannot open file \"" + localFile.GetText() + "\" for reading.");
				data = File.ReadAllBytes(localFile.GetText());
			} else data = StringUtil.EmptyBytes;
			if (!IsEncryptionEnabled()) return data;
			TextBuffer temp = new TextBuffer();
			CreateTempFile(temp);
			ByteBuffer plain = new ByteBuffer();
			plain.Set(data);
			Stream2 savedStream = uploadStream;
			string savedFile = localFile.GetText();
			try {
				uploadStream = null; localFile.Clear();
				ProcessEncryption(temp.GetText(), true, plain, null);
				return File.ReadAllBytes(temp.GetText());
			} finally { uploadStream = savedStream; localFile.SetText(savedFile); DeleteTempFile(temp.GetText()); }
		}

		/// <summary>Hands downloaded bytes on: decrypted when a password or key is set, then to the local stream,
		/// else the local file (appended from StartByte), and to the Transfer event.</summary>
		protected void WriteDownload(byte[] data) {
			if (IsEncryptionEnabled()) {
				TextBuffer temp = new TextBuffer();
				CreateTempFile(temp);
				ByteBuffer plain = new ByteBuffer();
				Stream2 savedStream = downloadStream;
				string savedFile = localFile.GetText();
				try {
					File.WriteAllBytes(temp.GetText(), data);
					downloadStream = null; localFile.Clear();
					ProcessEncryption(temp.GetText(), false, plain, null);
					data = plain.ToArray();
				} finally { downloadStream = savedStream; localFile.SetText(savedFile); DeleteTempFile(temp.GetText()); }
			}
			if (localStream != null) localStream.BaseStream.Write(data, 0, data.Length);
			else if (localFile.GetLength() > 0)
				using (FileStream f = new FileStream(localFile.GetText(), startByte > 0 ? FileMode.Append : FileMode.Create)) f.Write(data, 0, data.Length);
			if (events != null) events.FireTransfer(1, data.Length, 100, data);
		}

		protected void Start(int direction) { if (events != null) events.FireStartTransfer(direction); }
		protected void End(int direction) { if (events != null) events.FireEndTransfer(direction); }
		protected void Item(string name, bool isDir, long size, string modified, string extra) { if (events != null) events.FireDirList(name, isDir, size, modified, extra); }
		public override void FireLog(int level, string message, string logType) { if (events != null) events.FireLog(level, message, logType); }

		/// <summary>newName in the folder of path, or newName itself when it is absolute.</summary>
		protected static string Sibling(string path, string newName) {
			if ((newName ?? "").StartsWith("/")) return newName;
			int slash = (path ?? "").TrimEnd('/').LastIndexOf('/');
			return (slash < 0 ? "" : path.Substring(0, slash)) + "/" + newName;
		}
	}
}
