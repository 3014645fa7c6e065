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
		public int v() { return value.Length; }
		public string a() { return value; }
		/// <summary>Appends text to the name.</summary>
		public void U(string text) { value += text ?? ""; }
	}

	/// <summary>The Amazon S3 back end of CloudTransferClient and of the Amazons3 component: path-style REST
	/// calls on buckets and objects, signed by RequestSigner (Signature V4, service "s3"), XML answers read
	/// by MarkupReader. The endpoint is the setting CloudStorageS3URL (environment variable, else the
	/// appSettings key), else https://s3.amazonaws.com. ClientId and ClientSecret are the access key pair.</summary>
	internal class AmazonS3Transfer : TransferProvider {
		private readonly RequestSigner signer;
		private readonly MarkupReader xml;
		private string region = "us-east-1", url = "";

		public AmazonS3Transfer(TransferEventsBase events, object context) : base(events, context) {
			signer = new RequestSigner(context);
			xml = new MarkupReader(null, this);
			url = (Setting("CloudStorageS3URL") ?? "https://s3.amazonaws.com").TrimEnd('/');
		}

		internal static string Setting(string key) {
			string v = Environment.GetEnvironmentVariable(key);
#pragma warning disable 618
			return string.IsNullOrEmpty(v) ? ConfigurationSettings.AppSettings[key] : v;
#pragma warning restore 618
		}

		public void setRegion(string value) { region = string.IsNullOrEmpty(value) ? "us-east-1" : value; }
		public string GetUrl() { return url; }
		public void SetUrl(string value) { url = (value ?? "").TrimEnd('/'); }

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

		/// <summary>Puts an object with the given bytes.</summary>
		public void PutObject(string bucket, string key, byte[] data) {
			Stream2 saved = uploadStream;
			uploadStream = null;
			try { Request("PUT", bucket, key, data ?? StringUtil.EmptyBytes, false); } finally { uploadStream = saved; }
		}

		/// <summary>Gets an object's bytes (from StartByte on when it is above 0).</summary>
		public byte[] GetObject(string bucket, string key) {
			if (startByte > 0) AddRequestHeader("Range", "bytes=" + startByte + "-");
			Request("GET", bucket, key, null, false);
			return GetResponseBody();
		}

		public void DeleteBucket(string bucket) { Request("DELETE", bucket, "", null, false); }
		public void CopyObject(string bucket, string key, string toBucket, string toKey) {
			AddRequestHeader("x-amz-copy-source", "/" + bucket + "/" + TextFormat.UrlEncode(key).Replace("%2F", "/"));
			Request("PUT", toBucket, toKey, null, false);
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
				System.Collections.Generic.List<string[]> page = new System.Collections.Generic.List<string[]>();
				token = ListPage(bucket, page);
				foreach (string[] item in page) onItem(item[0], item[1] == "dir", ByteArrayHelper.ParseLong(item[2]), item[3]);
			} while (token.Length > 0);
		}

		/// <summary>One page (query parameters already added): {key, "file"|"dir", size, modified} items;
		/// returns the continuation token, "" on the last page.</summary>
		protected string ListPage(string bucket, System.Collections.Generic.List<string[]> page) {
			Request("GET", bucket, "", null, true);
			for (int i = 1; xml.HasXPathMatch("/ListBucketResult/Contents[" + i + "]"); i++) {
				string item = "/ListBucketResult/Contents[" + i + "]/";
				page.Add(new[] { Text(item + "Key"), "file", Text(item + "Size"), Text(item + "LastModified") });
			}
			for (int i = 1; xml.HasXPathMatch("/ListBucketResult/CommonPrefixes[" + i + "]"); i++)
				page.Add(new[] { Text("/ListBucketResult/CommonPrefixes[" + i + "]/Prefix"), "dir", "0", "" });
			return Text("/ListBucketResult/IsTruncated") == "true" ? Text("/ListBucketResult/NextContinuationToken") : "";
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
			byte[] data = body ?? StringUtil.EmptyBytes;
			TextBuffer authorization = new TextBuffer();
			signer.Reset();
			signer.SetCredentials(clientId, clientSecret, "s3");
			signer.Sign(false, method, realm.Length > 0 ? realm : region, path.ToString(), queryParams, requestHeaders, RequestSigner.Hex(System.Security.Cryptography.SHA256.Create().ComputeHash(data)), authorization);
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
			Start(0);
			PutObject(bucket.GetText(), key.GetText(), ReadUpload());
			End(0);
		}
		public void uploadFile(string folder, string name) { uploadFile(folder.TrimEnd('/') + "/" + name); }
		/// <summary>S3 keeps every version when the bucket is versioned: a new version is a plain put.</summary>
		public void uploadNewVersion(string path) { bool o = overwrite; overwrite = true; try { uploadFile(path); } finally { overwrite = o; } }

		public void downloadFile(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			Start(1);
			WriteDownload(GetObject(bucket.GetText(), key.GetText()));
			End(1);
		}

		public void deleteFile(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			DeleteObject(bucket.GetText(), key.GetText());
		}

		/// <summary>A folder is the empty object "key/"; a path naming only a bucket creates the bucket.</summary>
		public void createFolder(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			if (key.GetLength() == 0) { CreateBucket(bucket.GetText()); return; }
			PutObject(bucket.GetText(), key.GetText().TrimEnd('/') + "/", StringUtil.EmptyBytes);
		}
		public void createFolder(string parent, string name) { createFolder(parent.TrimEnd('/') + "/" + name); }

		/// <summary>Deletes every object under the folder, then its marker (a bare bucket: the bucket).</summary>
		public void removeDirectory(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			string prefix = key.GetLength() == 0 ? "" : key.GetText().TrimEnd('/') + "/";
			System.Collections.Generic.List<string> keys = new System.Collections.Generic.List<string>();
			ListObjects(bucket.GetText(), prefix, "", (name, isDir, size, modified) => keys.Add(name));
			foreach (string k in keys) DeleteObject(bucket.GetText(), k);
			if (prefix.Length == 0) DeleteBucket(bucket.GetText());
			else if (!keys.Contains(prefix)) DeleteObject(bucket.GetText(), prefix);
		}

		public void listDirectory(string path) { listDirectory(path, false); }
		/// <summary>Lists the buckets at the root, else the folder's items (all levels when recursive).</summary>
		public void listDirectory(string path, bool recursive) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			ParseBucketPath(path, bucket, key, true);
			if (bucket.GetLength() == 0) {
				ListBuckets(name => Item(name, true, 0, "", ""));
				return;
			}
			string prefix = key.GetLength() == 0 ? "" : key.GetText().TrimEnd('/') + "/";
			ListObjects(bucket.GetText(), prefix, recursive ? "" : "/", (name, isDir, size, modified) => {
				if (name == prefix) return;
				Item(name.Substring(prefix.Length).TrimEnd('/'), isDir || name.EndsWith("/"), size, modified, name);
			});
		}

		/// <summary>True when the object exists; its size and date go to getFileInfo().</summary>
		public bool fileExists(string path) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer();
			Split(path, bucket, key);
			fileInfo.reset();
			fileInfo.Name = key.GetText();
			fileInfo.Exists = Exists(bucket.GetText(), key.GetText());
			if (fileInfo.Exists) {
				fileInfo.Size = ByteArrayHelper.ParseLong(GetResponseHeader("Content-Length"));
				fileInfo.Modified = GetResponseHeader("Last-Modified");
			}
			return fileInfo.Exists;
		}

		/// <summary>S3 has no rename: the object is copied to the new name, then deleted.</summary>
		public void renameFile(string path, string newName) {
			TextBuffer bucket = new TextBuffer(), key = new TextBuffer(), toBucket = new TextBuffer(), toKey = new TextBuffer();
			Split(path, bucket, key);
			Split(Sibling(path, newName), toBucket, toKey);
			CopyObject(bucket.GetText(), key.GetText(), toBucket.GetText(), toKey.GetText());
			DeleteObject(bucket.GetText(), key.GetText());
		}

		private bool Exists(string bucket, string key) {
			try { GetObjectInfo(bucket, key); return true; } catch (ServiceException e) when (e.getCode() == 404) { return false; }
		}
	}
}
