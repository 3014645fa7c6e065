using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>The sync family's REST request base (Glacier, the S3 transfer and the JSON service clients):
	/// query parameters and request headers kept as lists, the local file and temp file of a transfer,
	/// paged results that may accumulate, and the encryption of uploaded and downloaded data.</summary>
	internal abstract partial class GlacierRequestBase : IAuthorizer {
		protected internal bool accumulateResults;
		protected internal TextBuffer tempFile = new TextBuffer();
		protected internal TextBuffer encodeBuffer = new TextBuffer();
		protected internal ObjectList queryParams = new ObjectList();
		protected internal ObjectList requestHeaders = new ObjectList();
		protected internal TextBuffer encryptionPassword = new TextBuffer();
		protected internal TextBuffer encryptionKey = new TextBuffer();
		protected internal TextBuffer encryptionIV = new TextBuffer();

		protected GlacierRequestBase(object owner, object context) : base(context ?? owner) { }

		/// <summary>Splits "/bucket/dir/f.txt": with bucketFirst, into the first segment and the rest
		/// ("b", "dir/f.txt"); otherwise into the parent folder and the last segment ("/bucket/dir", "f.txt").</summary>
		public static void ParseBucketPath(string path, TextBuffer first, TextBuffer rest, bool bucketFirst) {
			string p = (path ?? "").Replace('\\', '/');
			first.Clear(); rest.Clear();
			if (bucketFirst) {
				p = p.TrimStart('/');
				int slash = p.IndexOf('/');
				if (slash < 0) first.SetText(p);
				else { first.SetText(p.Substring(0, slash)); rest.SetText(p.Substring(slash + 1)); }
			} else {
				string trimmed = p.TrimEnd('/');
				int slash = trimmed.LastIndexOf('/');
				if (slash < 0) rest.SetText(trimmed);
				else { first.SetText(trimmed.Substring(0, slash)); rest.SetText(trimmed.Substring(slash + 1)); }
			}
		}

		public override void Reset() {
			base.Reset();
			accumulateResults = false;
			tempFile.Clear();
			localFile.Clear();
			uploadStream = null;
			downloadStream = null;
			encryptionPassword.Clear(); encryptionKey.Clear(); encryptionIV.Clear();
			ResetRequest();
		}

		/// <summary>Forgets the lists of the last request.</summary>
		public virtual void ResetRequest() { ResetRequestLists(); }
		protected internal void ResetRequestLists() {
			queryParams.Clear();
			requestHeaders.Clear();
			SetRequestHeaderText("");
			SetAuthorization("");
		}

		protected internal override string GetOrSetConfig(ConfigLine setting) { return GetHeaderValue(setting); }
		/// <summary>The request settings common to the REST clients.</summary>
		protected internal virtual string GetHeaderValue(ConfigLine setting) { return GetOrSetProperty(setting); }
		protected internal virtual string GetOrSetProperty(ConfigLine setting) {
			if (setting.Is("AccumulatePages")) {
				if (setting.IsGet()) return accumulateResults ? "True" : "False";
				accumulateResults = setting.BoolValue();
				return "";
			} else if (setting.Is("EncryptionPassword")) {
				if (setting.IsGet()) return encryptionPassword.GetText();
				encryptionPassword.SetText(setting.GetValue());
				return "";
			} else if (RestSetting(setting, out string rest)) {
				return rest;
			} else if (setting.Is("TransferredRequest")) {
				if (setting.IsGet()) return GetTransferredRequest() ? "True" : "False";
				SetTransferredRequest(setting.BoolValue());
				return "";
			}
			return VX(setting);
		}
		/// <summary>The status, header and transfer callbacks of the client (some clients override these names).</summary>
		protected internal override void OnStatus(TextBuffer status) { OnStatusMessage(status); }
		protected internal virtual void OnStatusMessage(TextBuffer status) { base.OnStatus(status); }
		protected internal override void OnTransfer(string name, int length, byte[] data, int offset, bool last) { OnDataFragment(name, length, data, offset, last); }
		protected internal virtual void OnDataFragment(string name, int length, byte[] data, int offset, bool last) { base.OnTransfer(name, length, data, offset, last); }

		/// <summary>Called with each block of a body as it is read (the JSON clients parse it as it comes).</summary>
		protected internal virtual void OnResponseText(TextBuffer data) { FireLog(3, data.GetLength() + " chars read", "Info"); }

		/// <summary>The Content-Type of the last response.</summary>
		public string ResponseContentType() { return GetResponseHeader("Content-Type"); }

		public void AddQueryParam(string name, string value) { queryParams.Add(new NameValuePair(name, value)); }
		public void AddQueryParamIfSet(string name, string value) { if (!string.IsNullOrEmpty(value)) AddQueryParam(name, value); }
		public void AddQueryParamInt(string name, int value) { AddQueryParam(name, value.ToString()); }
		public void AddRequestHeader(string name, string value) {
			for (int i = 0; i < requestHeaders.Count; i++) {
				NameValuePair h = (NameValuePair)requestHeaders[i];
				if (string.Equals(h.GetName(), name, StringComparison.OrdinalIgnoreCase)) { h.SetValue(value); return; }
			}
			requestHeaders.Add(new NameValuePair(name, value));
		}
		/// <summary>The lists' header text, as sent.</summary>
		public void PublishRequestHeaders() {
			StringBuilder text = new StringBuilder();
			for (int i = 0; i < requestHeaders.Count; i++) {
				NameValuePair h = (NameValuePair)requestHeaders[i];
				text.Append(h.GetName()).Append(": ").Append(h.GetValue()).Append("\r\n");
			}
			SetRequestHeaderText(text.ToString());
		}

		public void SplitList(string text, string separator, StringList result) {
			result.Clear();
			foreach (string part in (text ?? "").Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries)) result.Add(part);
		}
		public void JoinList(StringList items, string separator, TextBuffer result) {
			result.Clear();
			for (int i = 0; i < items.GetCount(); i++) { if (i > 0) result.Append(separator); result.Append(items.GetItem(i)); }
		}

		public void CreateTempFile(TextBuffer path) { path.SetText(Path.GetTempFileName()); }
		public void DeleteTempFile(string path) { try { if (!string.IsNullOrEmpty(path)) File.Delete(path); } catch (IOException) { } }
		/// <summary>After a download into memory, writes the body to the local file.</summary>
		public void FinishLocalFile() { if (localFile.GetLength() > 0) File.WriteAllBytes(localFile.GetText(), GetResponseBody()); }
		/// <summary>Ends a request: a caller's streams are left open, the upload position is forgotten.</summary>
		public void FinishRequest() { SetContentLength(-1); }

		public bool IsEncryptionEnabled() { return encryptionPassword.GetLength() > 0 || encryptionKey.GetLength() > 0; }

		/// <summary>AES-256-CBC with PKCS7 padding. The key is EncryptionKey (base64) or the SHA-256 of the
		/// password; the IV is EncryptionIV (base64) or the first 16 bytes of the SHA-256 of the key.
		/// Encrypting reads the stream, else the local file, else data, and writes the temp file at path;
		/// decrypting reads the file at path into data (and the download stream or local file when set).</summary>
		public void ProcessEncryption(string path, bool encrypt, ByteBuffer data, Stream2 stream) {
			using (Aes aes = Aes.Create()) {
				aes.Key = encryptionKey.GetLength() > 0 ? Convert.FromBase64String(encryptionKey.GetText())
					: SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(encryptionPassword.GetText()));
				aes.IV = encryptionIV.GetLength() > 0 ? Convert.FromBase64String(encryptionIV.GetText())
					: CopyOf(SHA256.Create().ComputeHash(aes.Key), 16);
				if (encrypt) {
					byte[] plain;
					if (stream != null) { MemoryStream m = new MemoryStream(); stream.BaseStream.CopyTo(m); plain = m.ToArray(); }
					else if (localFile.GetLength() > 0) plain = File.ReadAllBytes(localFile.GetText());
					else plain = data.ToArray();
					using (ICryptoTransform t = aes.CreateEncryptor()) File.WriteAllBytes(path, t.TransformFinalBlock(plain, 0, plain.Length));
				} else {
					byte[] cipher = File.ReadAllBytes(path);
					byte[] plain;
					try {
						using (ICryptoTransform t = aes.CreateDecryptor()) plain = t.TransformFinalBlock(cipher, 0, cipher.Length);
					} catch (CryptographicException) {
						throw new ServiceException(2802, "Error decrypting object.");
					}
					data.Set(plain);
					if (downloadStream != null) downloadStream.BaseStream.Write(plain, 0, plain.Length);
					else if (localFile.GetLength() > 0) File.WriteAllBytes(localFile.GetText(), plain);
				}
			}
		}

		private static byte[] CopyOf(byte[] data, int count) { byte[] r = new byte[count]; Array.Copy(data, r, count); return r; }
	}

	/// <summary>A local file opened for reading.</summary>
	internal sealed class FileInputStream : Stream2 {
		public FileInputStream(string path) : base(File.OpenRead(path)) { }
	}

	/// <summary>A local file name, which may hold the wildcards * and ?.</summary>
	internal sealed class FileMaskMatcher {
		private readonly string path;
		public FileMaskMatcher(string path) { this.path = path ?? ""; }
		private bool HasMask() { return path.IndexOf('*') >= 0 || path.IndexOf('?') >= 0; }
		/// <summary>True when the file, or a file matching the mask, exists.</summary>
		public bool exists() {
			if (!HasMask()) return File.Exists(path);
			string dir = Path.GetDirectoryName(path);
			if (string.IsNullOrEmpty(dir)) dir = ".";
			return Directory.Exists(dir) && Directory.GetFiles(dir, Path.GetFileName(path)).Length > 0;
		}
		public bool q() { return exists(); }
		public bool CanRead() {
			try { using (File.OpenRead(path)) return true; } catch (Exception) { return false; }
		}
		/// <summary>Creates the file empty (and its folder) so that it can be opened.</summary>
		public void p() {
			string dir = Path.GetDirectoryName(Path.GetFullPath(path));
			if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
			if (!File.Exists(path)) File.Create(path).Close();
		}
	}
}
