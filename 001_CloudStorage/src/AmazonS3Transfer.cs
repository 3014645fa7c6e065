using System;
using System.Configuration;
using System.IO;
using System.Text;

namespace CloudStorage {
	/// <summary>A local file name kept as text.</summary>
	internal sealed class LocalPath {
		private string value = "";
		public string getValue() { return value; }
		public void setValue(string text) { value = text ?? ""; }
		public int getLength() { return value.Length; }
		public void clear() { value = ""; }
		public void copyFrom(LocalPath other) { value = other == null ? "" : other.value; }
	}

	/// <summary>The Amazon S3 back end of CloudTransferClient and of the Amazons3 component: path-style REST
	/// calls on buckets and objects, signed by RequestSigner (Signature V4, service "s3"), XML answers read
	/// by MarkupReader. The endpoint is the setting CloudStorageS3URL (environment variable, else the
	/// appSettings key), else https://s3.amazonaws.com.</summary>
	internal sealed class AmazonS3Transfer : GlacierRequestBase {
		private readonly AmazonS3TransferEvents events;
		private readonly RequestSigner signer;
		private readonly MarkupReader xml;
		private string accessKey = "", secretKey = "", region = "us-east-1", url = "";
		private string extraHeaders = "";
		private bool overwrite;
		private long startByte;
		private Stream2 localStream;

		public AmazonS3Transfer(AmazonS3TransferEvents events, object context) : base(events, context) {
			this.events = events;
			signer = new RequestSigner(context);
			xml = new MarkupReader(null, this);
			url = Setting("CloudStorageS3URL") ?? "https://s3.amazonaws.com";
		}

		internal static string Setting(string key) {
			string v = Environment.GetEnvironmentVariable(key);
#pragma warning disable 618
			return string.IsNullOrEmpty(v) ? ConfigurationSettings.AppSettings[key] : v;
#pragma warning restore 618
		}

		public void setClientId(string value) { accessKey = value ?? ""; }
		public void setClientSecret(string value) { secretKey = value ?? ""; }
		public void setRegion(string value) { region = string.IsNullOrEmpty(value) ? "us-east-1" : value; }
		public string GetUrl() { return url; }
		public void SetUrl(string value) { url = (value ?? "").TrimEnd('/'); }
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
		/// <summary>Runs the CRLF-separated "name=value" config lines in turn.</summary>
		public void applyConfigSettings(string settings) {
			foreach (string line in (settings ?? "").Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)) GetOrSetConfig(new ConfigLine(line));
		}

		protected internal override string GetHeaderValue(ConfigLine setting) {
			if (setting.Is("URL")) {
				if (setting.IsGet()) return url;
				SetUrl(setting.GetValue());
				return "";
			} else if (setting.Is("Region")) {
				if (setting.IsGet()) return region;
				setRegion(setting.GetValue());
				return "";
			} else if (setting.Is("LastCanonicalRequest") && setting.IsGet()) {
				return signer.GetCanonicalRequest();
			}
			return base.GetHeaderValue(setting);
		}

		// ---- S3 calls ----

		/// <summary>Lists the account's buckets and hands each name to onBucket.</summary>
		public void ListBuckets(Action<string> onBucket) {
			Request("GET", "", "", null, false);
			for (int i = 1; xml.HasXPathMatch("/ListAllMyBucketsResult/Buckets/Bucket[" + i + "]/Name"); i++) {
				xml.ValidateXPath("/ListAllMyBucketsResult/Buckets/Bucket[" + i + "]/Name");
				onBucket(xml.GetAccumulatedText());
			}
		}

		public void CreateBucket(string bucket) { Request("PUT", bucket, "", null, false); }

		/// <summary>Puts an object: the upload stream when set, else the local file, else data. With an
		/// encryption password or key the data is encrypted first.</summary>
		public void PutObject(string bucket, string key, byte[] data) {
			byte[] body = data ?? StringUtil.pkc;
			Stream2 stream = uploadStream;
			if (IsEncryptionEnabled()) {
				TextBuffer temp = new TextBuffer();
				CreateTempFile(temp);
				ByteBuffer plain = new ByteBuffer();
				plain.Set(body);
				try {
					ProcessEncryption(temp.GetText(), true, plain, stream);
					body = File.ReadAllBytes(temp.GetText());
				} finally { DeleteTempFile(temp.GetText()); }
				stream = null;
			} else if (stream == null && localFile.GetLength() > 0) {
				body = File.ReadAllBytes(localFile.GetText());
			} else if (stream != null) {
				MemoryStream m = new MemoryStream();
				stream.H.CopyTo(m);
				body = m.ToArray();
			}
			Stream2 saved = uploadStream;
			SetUploadStream(null);
			try { Request("PUT", bucket, key, body, false); } finally { SetUploadStream(saved); }
		}

		/// <summary>Gets an object into the local stream, else the local file, else memory (returned).
		/// StartByte above 0 asks for the rest of the object and appends it to the local file.</summary>
		public byte[] GetObject(string bucket, string key) {
			if (startByte > 0) AddRequestHeader("Range", "bytes=" + startByte + "-");
			Request("GET", bucket, key, null, false);
			byte[] body = GetResponseBody();
			if (IsEncryptionEnabled()) {
				TextBuffer temp = new TextBuffer();
				CreateTempFile(temp);
				ByteBuffer plain = new ByteBuffer();
				try {
					File.WriteAllBytes(temp.GetText(), body);
					Stream2 saved = downloadStream;
					SetDownloadStream(localStream);
					try { ProcessEncryption(temp.GetText(), false, plain, null); } finally { SetDownloadStream(saved); }
				} finally { DeleteTempFile(temp.GetText()); }
				return plain.ToArray();
			}
			if (localStream != null) localStream.H.Write(body, 0, body.Length);
			else if (localFile.GetLength() > 0) {
				using (FileStream f = new FileStream(localFile.GetText(), startByte > 0 ? FileMode.Append : FileMode.Create)) f.Write(body, 0, body.Length);
			}
			return body;
		}

		/// <summary>Throws ServiceException (404) when the object is missing.</summary>
		public void GetObjectInfo(string bucket, string key) { Request("HEAD", bucket, key, null, false); }
		public void DeleteObject(string bucket, string key) { Request("DELETE", bucket, key, null, false); }

		/// <summary>Lists the objects under prefix (one level when delimiter is "/"), page by page; each key
		/// and common prefix goes to onItem(name, isFolder, size, modified).</summary>
		public void ListObjects(string bucket, string prefix, string delimiter, Action<string, bool, long, string> onItem) {
			string token = "";
			do {
				AddQueryParam("list-type", "2");
				AddQueryParamIfSet("prefix", prefix);
				AddQueryParamIfSet("delimiter", delimiter);
				AddQueryParamIfSet("continuation-token", token);
				Request("GET", bucket, "", null, true);
				for (int i = 1; xml.HasXPathMatch("/ListBucketResult/Contents[" + i + "]"); i++) {
					string item = "/ListBucketResult/Contents[" + i + "]/";
					onItem(Text(item + "Key"), false, ByteArrayHelper.pK(Text(item + "Size")), Text(item + "LastModified"));
				}
				for (int i = 1; xml.HasXPathMatch("/ListBucketResult/CommonPrefixes[" + i + "]"); i++)
					onItem(Text("/ListBucketResult/CommonPrefixes[" + i + "]/Prefix"), true, 0, "");
				token = Text("/ListBucketResult/IsTruncated") == "true" ? Text("/ListBucketResult/NextContinuationToken") : "";
			} while (token.Length > 0);
		}

		private string Text(string path) {
			if (!xml.HasXPathMatch(path)) return "";
			xml.ValidateXPath(path);
			return xml.GetAccumulatedText();
		}

		/// <summary>Sends one signed request on /bucket/key (query parameters already added when keepQuery).</summary>
		private void Request(string method, string bucket, string key, byte[] body, bool keepQuery) {
			if (!keepQuery) queryParams.Clear();
			StringBuilder path = new StringBuilder(url.TrimEnd('/')).Append('/');
			if (!string.IsNullOrEmpty(bucket)) path.Append(Uri.EscapeDataString(bucket));
			if (!string.IsNullOrEmpty(key)) {
				path.Append('/');
				string[] parts = key.Split('/');
				for (int i = 0; i < parts.Length; i++) { if (i > 0) path.Append('/'); path.Append(TextFormat.UrlEncode(parts[i])); }
			}
			for (int i = 0; i < queryParams.Count; i++) {
				NameValuePair q = (NameValuePair)queryParams[i];
				path.Append(i == 0 ? '?' : '&').Append(TextFormat.UrlEncode(q.GetName())).Append('=').Append(TextFormat.UrlEncode(q.GetValue()));
			}
			foreach (string line in extraHeaders.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)) {
				int colon = line.IndexOf(':');
				if (colon > 0) AddRequestHeader(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim());
			}
			byte[] data = body ?? StringUtil.pkc;
			TextBuffer authorization = new TextBuffer();
			signer.Reset();
			signer.SetCredentials(accessKey, secretKey, "s3");
			signer.Sign(false, method, region, path.ToString(), queryParams, requestHeaders, RequestSigner.Hex(System.Security.Cryptography.SHA256.Create().ComputeHash(data)), authorization);
			SetAuthorization(authorization.GetText());
			PublishRequestHeaders();
			SetRequestData(data);
			xml.ResetParser();
			xml.SetBuildTree(true);
			try {
				Send(method, path.ToString());
			} catch (ServiceException ex) {
				string message = ReadError();
				if (message.Length == 0) throw;
				throw new ServiceException(ex, ex.getCode(), message);
			} finally {
				ResetRequest();
				FinishRequest();
			}
			if (GetResponseHeader("Content-Type").Contains("xml") && GetResponseBody().Length > 0)
				xml.AppendText(ByteArrayHelper.ToText(GetResponseBody()));
		}

		/// <summary>"Code: Message" of an S3 error document, or "".</summary>
		private string ReadError() {
			byte[] body = GetResponseBody();
			if (body.Length == 0) return "";
			try { xml.AppendText(ByteArrayHelper.ToText(body)); } catch (ServiceException) { return ""; }
			string code = Text("/Error/Code");
			return code.Length == 0 ? "" : code + ": " + Text("/Error/Message");
		}

		// ---- the CloudTransferClient back end: paths are /bucket/key ----

		private void Split(string path, TextBuffer bucket, TextBuffer key) {
			ParseBucketPath(path, bucket, key, true);
			if (bucket.GetLength() == 0) throw new ServiceException(604, "RemotePath must be specified.");
		}

		public void uploadFile(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			if (!overwrite && Exists(bucket.GetText(), key.GetText())) throw new ServiceException(608, "Item with the same name already exists.");
			if (events != null) events.FireStartTransfer(0);
			PutObject(bucket.GetText(), key.GetText(), null);
			if (events != null) events.FireEndTransfer(0);
		}

		public void downloadFile(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			if (events != null) events.FireStartTransfer(1);
			byte[] data = GetObject(bucket.GetText(), key.GetText());
			if (events != null) { events.FireTransfer(1, data.Length, 100, data); events.FireEndTransfer(1); }
		}

		public void deleteFile(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			DeleteObject(bucket.GetText(), key.GetText());
		}

		/// <summary>A folder is the empty object "key/".</summary>
		public void createFolder(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			if (key.GetLength() == 0) { CreateBucket(bucket.GetText()); return; }
			PutObject(bucket.GetText(), key.GetText().TrimEnd('/') + "/", StringUtil.pkc);
		}

		/// <summary>Deletes every object under the folder, then its marker.</summary>
		public void removeDirectory(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			string prefix = key.GetText().TrimEnd('/') + "/";
			System.Collections.Generic.List<string> keys = new System.Collections.Generic.List<string>();
			ListObjects(bucket.GetText(), prefix, "", (name, isDir, size, modified) => keys.Add(name));
			foreach (string k in keys) DeleteObject(bucket.GetText(), k);
			if (!keys.Contains(prefix)) DeleteObject(bucket.GetText(), prefix);
		}

		/// <summary>Lists the buckets at the root, else the folder's items (all levels when recursive).</summary>
		public void listDirectory(string path, bool recursive) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			ParseBucketPath(path, bucket, key, true);
			if (bucket.GetLength() == 0) {
				ListBuckets(name => { if (events != null) events.FireDirList(name, true, 0, "", ""); });
				return;
			}
			string prefix = key.GetLength() == 0 ? "" : key.GetText().TrimEnd('/') + "/";
			ListObjects(bucket.GetText(), prefix, recursive ? "" : "/", (name, isDir, size, modified) => {
				if (name == prefix) return;
				string shown = name.Substring(prefix.Length).TrimEnd('/');
				if (events != null) events.FireDirList(shown, isDir || name.EndsWith("/"), size, modified, name);
			});
		}

		private bool Exists(string bucket, string key) {
			try { GetObjectInfo(bucket, key); return true; } catch (ServiceException e) when (e.getCode() == 404) { return false; }
		}
	}
}
