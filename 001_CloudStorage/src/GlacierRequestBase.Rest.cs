using System;
using System.IO;
using System.Net;
using System.Text;

namespace CloudStorage {
	/// <summary>The request half that the JSON service clients (TreeNodeBase and below) call by these
	/// names: query parameters gathered for the next request (AddParam, AddParamIfSet, AddParamInt, AddParamLong), the sign-in scheme (SetAuthScheme: 0 Basic,
	/// 3 none, 4 Digest, 5 NTLM/Negotiate, 6 Bearer), SendTextRequest(url, method, body) with the method codes 1 GET, 2 POST,
	/// 3 HEAD, 4 OPTIONS, 5 PUT, 6 DELETE, 7 PATCH, the upload source (buffered data, temp file, upload stream
	/// or local file) and the download target.</summary>
	internal abstract partial class GlacierRequestBase {
		private static readonly string[] Methods = { "", "GET", "POST", "HEAD", "OPTIONS", "PUT", "DELETE", "PATCH" };
		protected internal ObjectList pendingParams = new ObjectList();
		protected internal TextBuffer scratchText = new TextBuffer();
		protected internal long transferOffset;
		protected internal bool overwriteAllowed;
		/// <summary>An upload is running (the next request keeps its parameters).</summary>
		protected internal new bool N;
		private string nextUrl = "", uploadFile = "";
		private byte[] postData = StringUtil.EmptyBytes;
		private int authScheme = 3, responseMode;
		private string authUser = "", authPassword = "", authToken = "";
		private bool encodeUrl = true;
		private string otherHeaders = "", accessToken = "";
		/// <summary>The byte range asked of a download ("first-last"), set by the client.</summary>
		protected internal TextBuffer byteRange = new TextBuffer();
		/// <summary>Uploads go in fragments (resumable sessions).</summary>
		protected internal bool resumable;
		/// <summary>The fragment size of a fragmented upload.</summary>
		protected internal int ChunkSize = 10 * 327680;
		/// <summary>The fragment size a client keeps itself (-1: not known yet).</summary>
		protected internal int E = -1;
		protected internal bool rde;
		/// <summary>Request headers of the next request (name, value).</summary>
		protected internal ObjectList pendingHeaders = new ObjectList();
		public void AddHeader(string name, string value) { pendingHeaders.Add(new NameValuePair(name, value)); }
		public void AddHeaderIfSet(string name, string value) { if (!string.IsNullOrEmpty(value)) AddHeader(name, value); }
		public void AddHeaderInt(string name, int value) { AddHeader(name, value.ToString()); }
		public void AddParamIntIf(bool send, string name, int value) { if (send) AddParamInt(name, value); }
		public void AddParamIf(bool send, string name, string value) { if (send) AddParam(name, value); }
		/// <summary>The explicit Authorization value ("" clears it).</summary>
		public void SetAuthorizationValue(string value) { SetAuthorization(value); }
		/// <summary>The digest (algorithm "sha1", "md5", "sha256") of the file at path, else of data, else of
		/// the body; hex (upper-case when upper) or base64.</summary>
		public void ComputeDigest(string algorithm, string path, ByteBuffer data, ByteBuffer body, bool base64, bool upper, TextBuffer result) {
			byte[] bytes = !string.IsNullOrEmpty(path) ? File.ReadAllBytes(path) : data != null && data.Length() > 0 ? data.ToArray() : body == null ? StringUtil.EmptyBytes : body.ToArray();
			using (System.Security.Cryptography.HashAlgorithm h = algorithm == "md5" ? System.Security.Cryptography.MD5.Create()
				: algorithm == "sha256" ? System.Security.Cryptography.SHA256.Create() : System.Security.Cryptography.SHA1.Create()) {
				byte[] digest = h.ComputeHash(bytes);
				string hex = RequestSigner.Hex(digest);
				result.SetText(base64 ? Convert.ToBase64String(digest) : upper ? hex.ToUpperInvariant() : hex);
			}
		}
		public virtual int GetFragmentSize() { return ChunkSize; }
		public virtual void SetFragmentSize(int size) { if (size <= 0) throw new ServiceException(202, "FragmentSize must be greater than 0."); ChunkSize = size; }
		/// <summary>Pages of a listing accumulate.</summary>
		protected internal bool AccumulatePages { get { return accumulateResults; } set { accumulateResults = value; } }

		/// <summary>Extra request header lines ("Name: value\r\n...").</summary>
		public void SetOtherHeaders(string headers) { otherHeaders = headers ?? ""; }
		public string GetOtherHeaders() { return otherHeaders; }
		public void SetRequestContentType(string type) { SetContentType(type); }
		public string GetRequestContentType() { return GetContentType(); }
		public int GetResponseMode() { return responseMode; }
		/// <summary>The status code of the last response, as text.</summary>
		public string GetStatusCodeText() { return GetStatusCode().ToString(); }
		public int CompareLeading(string a, string b, int count) { return CompareStart(a, b, count); }
		/// <summary>The Range value of a download: the client's range, else from StartByte on.</summary>
		public void FormatRangeHeader(TextBuffer range) { range.SetText("bytes=" + (byteRange.GetLength() > 0 ? byteRange.GetText() : transferOffset + "-")); }
		/// <summary>Before a plain request: no download, no expected length, no fragments.</summary>
		public void PrepareRequest(bool download, long length, bool fragments) { SetDownloadMode(download); SetContentLength(length); }
		/// <summary>Before a download of a known size.</summary>
		public void PrepareDownload(bool download, long size) { SetDownloadMode(download); }
		private string requestBody = "";
		/// <summary>The body text of the next request.</summary>
		public virtual void SetRequestBody(string body) { requestBody = body ?? ""; }
		public virtual string GetRequestBody() { return requestBody; }
		public virtual string GetAccessToken() { return accessToken; }
		public virtual void SetAccessToken(string token) { accessToken = token ?? ""; }

		/// <summary>Sends the upload source (temp file, upload stream, local file, else data) from StartByte on
		/// in fragments of ChunkSize: OnFragmentSent sends each and moves StartByte; FireFragmentComplete may cancel.</summary>
		public void UploadInFragments(long length, ByteBuffer data, string tempPath) {
			Stream source;
			if (!string.IsNullOrEmpty(tempPath)) source = File.OpenRead(tempPath);
			else if (uploadStream != null) source = uploadStream.BaseStream;
			else if (localFile.GetLength() > 0) source = File.OpenRead(localFile.GetText());
			else source = new MemoryStream(data.ToArray());
			bool owned = source != (uploadStream == null ? null : uploadStream.BaseStream);
			try {
				int chunk = GetFragmentSize() > 0 ? GetFragmentSize() : ChunkSize;
				int count = (int)((length + chunk - 1) / chunk);
				byte[] buffer = new byte[chunk];
				for (int index = 1; transferOffset < length; index++) {
					if (source.CanSeek) source.Seek(transferOffset, SeekOrigin.Begin);
					int n = 0, r;
					while (n < buffer.Length && (r = source.Read(buffer, n, (int)Math.Min(buffer.Length - n, length - transferOffset - n))) > 0) n += r;
					if (n == 0) break;
					ByteBuffer fragment = new ByteBuffer();
					fragment.SetBytes(buffer, n);
					long before = transferOffset;
					OnFragmentSent(fragment, length);
					if (transferOffset <= before) transferOffset = before + n;
					bool[] cancel = { false };
					FireFragmentComplete(index, count, cancel);
					if (cancel[0]) throw new ServiceException(610, "The upload was canceled.");
				}
			} finally {
				if (owned) source.Close();
			}
		}
		/// <summary>Sends one fragment (the name some clients override; UploadSessionChunk is the other).</summary>
		protected internal virtual void OnFragmentSent(ByteBuffer fragment, long total) { UploadSessionChunk(fragment, total); }
		/// <summary>Sends one fragment: a PUT of its bytes with their Content-Range.</summary>
		protected internal virtual void UploadSessionChunk(ByteBuffer fragment, long total) { UploadPartWithRetry(fragment, total); }
		protected internal virtual void UploadPartWithRetry(ByteBuffer fragment, long total) { OnChunkReceived(fragment, total); }
		protected internal virtual void OnChunkReceived(ByteBuffer fragment, long total) { SendBufferedContent(fragment, total); }
		protected internal virtual void SendBufferedContent(ByteBuffer fragment, long total) {
			SetOtherHeaders("Content-Range: bytes " + transferOffset + "-" + (transferOffset + fragment.Length() - 1) + "/" + total + "\r\n");
			SendRequestBody(nextUrl, 5, fragment.ToArray(), fragment.Length(), true);
		}
		public virtual void FireFragmentComplete(int fragment, int count, bool[] cancel) {
			FireLog(2, "Fragment " + fragment + " of " + count + " sent.", "Info");
		}

		/// <summary>Adds name=value to a parameter list (replacing an entry of that name when replace).</summary>
		public void SetNameValue(ObjectList list, string name, string value, bool replace) {
			if (replace) for (int i = 0; i < list.Count; i++) if (((NameValuePair)list[i]).GetName() == name) { ((NameValuePair)list[i]).SetValue(value); return; }
			list.Add(new NameValuePair(name, value));
		}
		/// <summary>EncodeURL: whether chars that may not stand in a URL are percent-encoded before sending.</summary>
		protected internal bool RestSetting(ConfigLine setting, out string result) {
			result = "";
			if (!setting.Is("EncodeURL")) return false;
			if (setting.IsGet()) result = encodeUrl ? "True" : "False"; else encodeUrl = setting.BoolValue();
			return true;
		}

		protected internal Stream2 CurrentUploadStream { get { return uploadStream; } set { uploadStream = value; } }
		/// <summary>The download stream.</summary>
		protected internal Stream2 CurrentDownloadStream { get { return downloadStream; } set { downloadStream = value; } }
		private readonly LocalPath localName = new LocalPath();
		/// <summary>The local file's name, to be changed in place and set back with SetLocalFileName.</summary>
		protected internal LocalPath LocalFileName { get { if (localName.getValue() != localFile.GetText()) localName.setValue(localFile.GetText()); return localName; } }
		public void SetLocalFileName(LocalPath name) { localFile.SetText(name.getValue()); }
		/// <summary>The timeout in seconds.</summary>
		public void SetTimeout(int seconds) { SetTimeoutSeconds(seconds); }

		// ---- parameters of the next request ----
		public void AddParam(string name, string value) { pendingParams.Add(new NameValuePair(name, value)); }
		public void AddParamIfSet(string name, string value) { if (!string.IsNullOrEmpty(value)) AddParam(name, value); }
		public void AddParamInt(string name, int value) { AddParam(name, value.ToString()); }
		public void AddParamLong(string name, long value) { AddParam(name, value.ToString()); }
		public bool HasParam(ObjectList list, string name) {
			for (int i = 0; i < list.Count; i++) if (((NameValuePair)list[i]).GetName() == name) return true;
			return false;
		}
		public void ClearParams() { pendingParams.Clear(); }
		public void ClearPostData() { postData = StringUtil.EmptyBytes; }

		// ---- checks and text helpers ----
		/// <summary>Refuses an empty (or, with trim, blank) value with the message.</summary>
		public void RequireValue(string value, string message, bool trim) {
			if (value == null || (trim ? value.Trim() : value).Length == 0) throw new ServiceException(202, message);
		}
		public void RequireValue(string value, string message) { RequireValue(value, message, true); }
		/// <summary>The method code of a method name (def when unknown).</summary>
		public int GetMethodCode(string method, int def) {
			int i = Array.IndexOf(Methods, (method ?? "").ToUpperInvariant());
			return i > 0 ? i : def;
		}
		/// <summary>Compares the first count chars of a and b (0 when equal).</summary>
		public int CompareStart(string a, string b, int count) { return string.CompareOrdinal(a ?? "", 0, b ?? "", 0, count); }
		public void SplitText(string text, string separator, StringList result, bool trim, bool keepEmpty, bool clear) {
			if (clear) result.Clear();
			foreach (string part in (text ?? "").Split(new[] { separator }, StringSplitOptions.None)) {
				string p = trim ? part.Trim() : part;
				if (p.Length > 0 || keepEmpty) result.Add(p);
			}
		}
		public void J(string text, string separator, StringList result) { SplitList(text, separator, result); }
		public void T(StringList items, string separator, TextBuffer result) { JoinList(items, separator, result); }
		/// <summary>The response body as text.</summary>
		public void ReadBodyText(TextBuffer result) { result.SetBytes(GetResponseBody()); }

		// ---- sign-in ----
		public void SetAuthScheme(int scheme) { authScheme = scheme; }
		public virtual int GetAuthMechanism() { return authScheme; }
		public void SetAuthUser(string user) { authUser = user ?? ""; }
		public void SetAuthPassword(string password) { authPassword = password ?? ""; }
		/// <summary>The Authorization value of the next requests: sent as it is (a SharedKey signature, a B2 token,
		/// "Bearer ..."), a bare token as Bearer under scheme 6.</summary>
		public void SetAuthToken(string token) { authToken = token ?? ""; }

		// ---- downloads ----
		public void SetFollowRedirects(bool value) { SetFollowRedirects(value ? 1 : 0); }
		/// <summary>1: the body is data for the caller, not a document to parse.</summary>
		public void SetResponseMode(int mode) { responseMode = mode; }
		/// <summary>Keeps the downloaded body in data and, with toLocal, writes it to the local file.</summary>
		public void StoreResponseBody(ByteBuffer data, bool toLocal) {
			data.Set(GetResponseBody());
			if (toLocal && downloadStream == null && localFile.GetLength() > 0) File.WriteAllBytes(localFile.GetText(), GetResponseBody());
		}

		// ---- uploads ----
		public void ForgetUploadFile() { uploadFile = ""; }
		/// <summary>The size of what will be uploaded: the local file, else the buffered data.</summary>
		public long GetUploadSize(ByteBuffer data) {
			if (uploadStream != null) return -1;
			if (localFile.GetLength() > 0) return new FileInfo2(localFile.GetText()).Length;
			return data.Length();
		}
		public bool EncryptionEnabled() { return IsEncryptionEnabled(); }
		public void MakeTempFile(TextBuffer path) { CreateTempFile(path); }
		public void ApplyEncryption(string path, bool encrypt, ByteBuffer data, Stream2 stream) { ProcessEncryption(path, encrypt, data, stream); }
		public long GetFileSize(string path) { return new FileInfo2(path).Length; }
		/// <summary>Whether the buffered data is the body: false when a temp file, the upload stream or the local
		/// file is to be sent instead (the temp file path is kept for that).</summary>
		public bool SendsBufferedData(string tempPath) {
			if (!string.IsNullOrEmpty(tempPath)) { uploadFile = tempPath; return false; }
			return uploadStream == null && localFile.GetLength() == 0;
		}
		public void SetUploadLength(long length) { SetContentLength(length); }
		public void ClearUploadFile() { uploadFile = ""; }
		public void RemoveTempFile(string path) { DeleteTempFile(path); }
		public void mq() { uploadFile = ""; }

		// ---- the request ----
		public void SetRequestUrl(string url) { nextUrl = url ?? ""; }
		public void SetPostData(byte[] data, int offset, int length) {
			if (data == null || length <= 0) { postData = StringUtil.EmptyBytes; return; }
			postData = new byte[length];
			Array.Copy(data, offset, postData, 0, length);
		}

		/// <summary>Sends a request with body text (the upload source when body is "" on PUT or POST) and parses a
		/// JSON answer into the content tree.</summary>
		public void SendTextRequest(string url, int method, string body) { SendTextRequest(url, method, body, true); }
		public void SendTextRequest(string url, int method, string body, bool parse) {
			byte[] data = Encoding.UTF8.GetBytes(body ?? "");
			SendRequestBody(url, method, data, data.Length, true);
			if (parse && responseMode == 0 && GetResponseBody().Length > 0 && GetResponseHeader("Content-Type").Contains("json")) {
				TextBuffer text = new TextBuffer();
				ReadBodyText(text);
				OnResponseText(text);
			}
		}

		/// <summary>Sends a request body (the name some clients override; WriteBody is the other).</summary>
		protected internal virtual void SendRequestBody(string url, int method, byte[] data, int length, bool finish) { SendRequestContent(url, method, data, length, finish); }
		protected internal virtual void SendRequestContent(string url, int method, byte[] data, int length, bool finish) { WriteBody(url, method, data, length, finish); }

		/// <summary>Adds the gathered parameters to url and sends.</summary>
		protected internal virtual void WriteBody(string url, int method, byte[] data, int length, bool finish) {
			StringBuilder full = new StringBuilder(url);
			for (int i = 0; i < pendingParams.Count; i++) {
				NameValuePair p = (NameValuePair)pendingParams[i];
				full.Append(i == 0 && url.IndexOf('?') < 0 ? '?' : '&').Append(TextFormat.UrlEncode(p.GetName())).Append('=').Append(TextFormat.UrlEncode(p.GetValue()));
			}
			try {
				SetRequestUrl(full.ToString());
				SetPostData(data, 0, length);
				PerformRequest(method, finish);
			} finally {
				if (!N) ClearParams();
				ClearPostData();
				ResetFlags();
			}
		}

		/// <summary>Performs the request set by SetRequestUrl and SetPostData; an error answer with a body goes to ThrowRemoteException.</summary>
		public void PerformRequest(int method, bool finish) {
			string name = method > 0 && method < Methods.Length ? Methods[method] : "GET";
			string auth = "";
			if (authScheme == 0 && authUser.Length > 0) auth = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(authUser + ":" + authPassword));
			else if (authToken.Length > 0) auth = authScheme == 6 && authToken.IndexOf(' ') < 0 ? "Bearer " + authToken : authToken;
			else if (accessToken.Length > 0) auth = accessToken.StartsWith("Bearer ") || accessToken.StartsWith("Basic ") ? accessToken : "Bearer " + accessToken;
			else if (GetAuthorization().Length > 0) auth = GetAuthorization();
			SetCredentials(authScheme == 4 || authScheme == 5 ? new NetworkCredential(authUser, authPassword) : null);
			PublishRequestHeaders();
			if (otherHeaders.Length > 0) AddHeaderLine(otherHeaders);
			string savedAuth = GetAuthorization();
			SetAuthorization(auth);
			Stream2 savedStream = uploadStream;
			FileStream temp = null;
			try {
				if ((name == "PUT" || name == "POST" || name == "PATCH") && postData.Length == 0) {
					if (uploadFile.Length > 0) { temp = File.OpenRead(uploadFile); uploadStream = new Stream2(temp); SetContentLength(temp.Length); }
					else if (uploadStream == null && localFile.GetLength() > 0) { temp = File.OpenRead(localFile.GetText()); uploadStream = new Stream2(temp); SetContentLength(temp.Length); }
					if (uploadStream == null) SetRequestData(postData);
				} else {
					uploadStream = null;
					SetRequestData(postData);
				}
				Send(name, encodeUrl ? EncodeUrl(nextUrl) : nextUrl);
			} catch (ServiceException ex) {
				if (GetResponseBody().Length > 0) {
					TextBuffer text = new TextBuffer();
					ReadBodyText(text);
					ThrowServerError(text);
				} else OnEmptyError();
				throw new ServiceException(ex, ex.getCode(), ex.Message);
			} finally {
				uploadStream = savedStream;
				if (temp != null) temp.Close();
				SetAuthorization(savedAuth);
			}
		}

		private void AddHeaderLine(string lines) {
			string text = GetRequestHeaderText();
			if (text.Length > 0 && !text.EndsWith("\n")) text += "\r\n";
			SetRequestHeaderText(text + lines.TrimEnd('\r', '\n') + "\r\n");
		}

		/// <summary>Percent-encodes the chars that may not stand in a URL (spaces, controls, non-ASCII); the rest,
		/// escapes already made included, stays.</summary>
		private static string EncodeUrl(string url) {
			StringBuilder sb = new StringBuilder();
			foreach (byte b in Encoding.UTF8.GetBytes(url))
				if (b > 0x20 && b < 0x7F && b != (byte)'"' && b != (byte)'<' && b != (byte)'>' && b != (byte)'\\' && b != (byte)'^' && b != (byte)'`' && b != (byte)'{' && b != (byte)'|' && b != (byte)'}') sb.Append((char)b);
				else sb.Append('%').Append(b.ToString("X2"));
			return sb.ToString();
		}

		/// <summary>An error answer's body (the name some clients override; ThrowRemoteException is the other).</summary>
		protected internal virtual void ThrowServerError(TextBuffer response) { HandleServerError(response); }
		protected internal virtual void HandleServerError(TextBuffer response) { ParseErrorResponse(response); }
		protected internal virtual void ParseErrorResponse(TextBuffer response) { ThrowRemoteException(response); }
		/// <summary>An error answer without a body (the XML clients read the error header); the status stands.</summary>
		protected internal virtual void OnEmptyError() { FireLog(2, "Error answer without a body: " + GetStatusLine(), "Info"); }
		/// <summary>Ends a request (the name some clients override; EndWrite is the other).</summary>
		protected internal virtual void ResetFlags() { ResetRequestFlags(); }
		protected internal virtual void ResetRequestFlags() { ResetRequestState(); }
		protected internal virtual void ResetRequestState() { pendingHeaders.Clear(); EndWrite(); }

		/// <summary>An error answer's body: the service's own message when it gave one.</summary>
		protected internal virtual void ThrowRemoteException(TextBuffer response) { ThrowXmlError(response); }
		protected internal virtual void ThrowXmlError(TextBuffer response) {
			throw new ServiceException(600, response.GetLength() > 0 ? response.GetText() : GetStatusLine());
		}
		/// <summary>Ends a request's upload: the content length is forgotten.</summary>
		protected internal virtual void EndWrite() { SetContentLength(-1); }
	}

	/// <summary>The same request half under the readable names SharingClient calls.</summary>
	internal abstract partial class GlacierRequestBase {
		private readonly TextBuffer valueHolder = new TextBuffer();
		/// <summary>A scratch text.</summary>
		protected internal TextBuffer JsonValueHolder { get { return valueHolder; } }
		protected internal bool Resumable { get { return resumable; } set { resumable = value; } }
		protected internal long UploadOffset { get { return transferOffset; } set { transferOffset = value; } }
		protected internal bool IsTransferring { get { return N; } set { N = value; } }
		protected internal bool Overwrite { get { return overwriteAllowed; } set { overwriteAllowed = value; } }
		protected internal Stream2 UploadSource { get { return uploadStream; } set { uploadStream = value; } }
		protected internal ObjectList QueryParams { get { return queryParams; } }
		public void SplitString(string text, string separator, StringList result) { SplitList(text, separator, result); }
		public void ReadResponseText(TextBuffer result) { ReadBodyText(result); }
		public void ParseResponse(TextBuffer text) { OnResponseText(text); }
		public string GetResponseContentType() { return ResponseContentType(); }
		public void AddQueryParamLong(string name, long value) { AddQueryParam(name, value.ToString()); }
		public void AddOptionalQueryParam(string name, string value) { AddQueryParamIfSet(name, value); }
		public void DeliverResponse(ByteBuffer data, bool toLocal) { StoreResponseBody(data, toLocal); }
		public void WriteTempFile(string path, bool encrypt, ByteBuffer data, Stream2 stream) { ApplyEncryption(path, encrypt, data, stream); }
		public void SetRequestMode(int mode) { SetResponseMode(mode); }
		public void PrepareUploadData(long length) { SetUploadLength(length); }
		public bool LoadUploadData(string tempPath) { return SendsBufferedData(tempPath); }
		public bool UsesLocalFile() { return EncryptionEnabled(); }
		public void UploadInChunks(long length, ByteBuffer data, string tempPath) { UploadInFragments(length, data, tempPath); }
		public void EndUpload() { ClearUploadFile(); }
		/// <summary>Ends a request: the upload source of the operation is kept, the content length forgotten.</summary>
		public void CompleteRequest() { FinishRequest(); }
		public void EndOperation() { ClearUploadFile(); ResetFlags(); }
		public void BeginDownload(bool download, long size) { PrepareDownload(download, size); }
		public void PrepareTransfer(bool download, long length, bool fragments) { PrepareRequest(download, length, fragments); }
		/// <summary>A transfer starts afresh: no abort pending, no expected length.</summary>
		public void ResetTransfer() { disconnect(); SetContentLength(-1); }
		public void AddNameValue(ObjectList list, string name, string value, bool replace) { SetNameValue(list, name, value, replace); }
		public long GetUploadLength(ByteBuffer data) { return GetUploadSize(data); }
		public long GetFileLength(string path) { return GetFileSize(path); }
		public void HashData(string algorithm, string path, ByteBuffer data, ByteBuffer body, bool base64, bool upper, TextBuffer result) { ComputeDigest(algorithm, path, data, body, base64, upper, result); }
		public void SetRequestBody(byte[] body) { SetRequestData(body); }
	}

	/// <summary>A local file's length (System.IO's FileInfo; the name FileInfo is the library's own).</summary>
	internal sealed class FileInfo2 {
		private readonly System.IO.FileInfo info;
		public FileInfo2(string path) { info = new System.IO.FileInfo(path); }
		public long Length { get { return info.Exists ? info.Length : 0; } }
	}
}
