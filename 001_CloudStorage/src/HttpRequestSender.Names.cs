using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The half of HttpRequestSender that its files call but do not hold. Most names are a second name of a
	/// field or method the readable half holds (the status line is ResponseStatusLine and ResponseStatus, the response framing is
	/// bodyFraming and BodyFraming ...): they read and write the same state. The rest is the state that only the
	/// short names reach: request headers, the body sink, the transfer counters and the config flags.
	/// </summary>
	internal partial class HttpRequestSender {
		/// <summary>Progress of one direction (0 upload, 1 download): the total size, and the percentage done.</summary>
		internal sealed class TransferCounter {
			public long total;
			public long TotalBytes { get { return total; } set { total = value; } }
			/// <summary>Percent of J that done is (0 when the total is not known).</summary>
			public int C(long done) { return total <= 0 ? 0 : (int)Math.Min(100L, done * 100L / total); }
		}

		// State that only the short names reach.
		private int ggt;
		/// <summary>Response phase: 0 status line, 1 headers, 2 body, 3 body read, 4 response complete.</summary>
		private int foj;
		private string fph = "";
		private string fpj = "";
		private string fpk = "";
		private string fpl = "";
		private string fpm = "";
		private string h = "";
		private string eI = "";
		private string frm = "";
		private byte[] postData = new byte[0];
		private bool fov;
		private bool frb;
		private int frc = 20;
		private bool fri = true;
		private bool frj;
		private bool frk;
		private bool fpq;
		private bool m;
		protected internal bool A;
		private bool L;
		private bool calculateAuthorization = true;
		private bool fpr;
		private int fpt;
		private int fol;
		private int fro;
		private byte[] fqu = new byte[2];
		private bool frg;
		private bool uploadStreaming;
		private IAuthMethod uploadStream;
		private IAuthMethod ggs;
		private long ggu;
		protected internal readonly TransferCounter[] transferCounters = { new TransferCounter(), new TransferCounter() };
		private long lastTransferred;
		private IAuthMethod ownedTarget;
		private string authorizationString = "";

		// Second names of the readable half's fields.
		private int ActiveAction { get { return activeAction; } set { activeAction = value; } }
		private int BodyFraming { get { return bodyFraming; } set { bodyFraming = value; } }
		private long BodyBytesLeft { get { return contentLength; } set { contentLength = value; } }
		private long fon { get { return totalBytes; } set { totalBytes = value; } }
		private long Q { get { return byteCounter; } set { byteCounter = value; } }
		private bool foo { get { return keepAlive; } set { keepAlive = value; } }
		private bool fop { get { return uploadStreaming; } }
		private bool foq { get { return allowCompression; } set { allowCompression = value; } }
		private bool ChunkedTransfer { get { return isChunked; } set { isChunked = value; } }
		private bool fot { get { return encodeHostName; } set { encodeHostName = value; } }
		private bool AlwaysFireTransferEvents { get { return trackProgress; } set { trackProgress = value; } }
		private bool fpc { get { return isSending; } set { isSending = value; } }
		private bool fpd { get { return isChunkedEncoding; } set { isChunkedEncoding = value; } }
		private string RedirectLocation { get { return redirectLocation; } set { redirectLocation = value; } }
		private string AuthUser { get { return authUser; } set { authUser = value; } }
		private string Authorization { get { return authorization; } set { authorization = value; } }
		private string fpi { get { return acceptEncoding; } set { acceptEncoding = value ?? ""; } }
		private string ResponseStatus { get { return ResponseStatusLine; } set { ResponseStatusLine = value; } }
		private string HttpVersion { get { return httpVersion; } }
		private string fpp { get { return userAgentHeader; } }
		private bool fps { get { return isResuming; } set { isResuming = value; } }
		private string fpu { get { return boundary; } set { boundary = value; } }
		private string fpv { get { return proxyAuthenticate; } set { proxyAuthenticate = value; } }
		private string fpw { get { return authScheme; } }
		private string fpx { get { return certificatePassword; } }
		private bool fpy { get { return isProxyRequest; } set { isProxyRequest = value; } }
		private bool fpz { get { return bodyExpected; } set { bodyExpected = value; } }
		private bool fqa { get { return cookiesDisabled; } set { cookiesDisabled = value; } }
		private bool fqb { get { return keepConnection; } set { keepConnection = value; } }
		private bool fqc { get { return keepDigestState; } set { keepDigestState = value; } }
		private DigestAuth fqd { get { return digestAuth; } }
		private Http2ClientSession Http2Session { get { return http2Session; } }
		private Http3Connection Http3Session { get { return http3Session; } }
		private int fqh { get { return port; } }
		private string fql { get { return contentType2; } }
		private string fqn { get { return requestMethod; } }
		private string fqo { get { return cacheKey; } set { cacheKey = value; } }
		private long MaxResponseSize { get { return maxResponseSize; } set { maxResponseSize = value < 0 ? 0 : value; } }
		private ObjectList2 fqr { get { return cookieJar; } }
		private ByteBuffer3 fqs { get { return responseHeaderBytes; } }
		private ByteBuffer3 fqt { get { return outputBuffer; } }
		private ProxyData ProxyInfo { get { return ProxySettings; } }
		private int fqx { get { return cookieIndex; } set { cookieIndex = value; } }
		private int fqy { get { return lastCookieIndex; } set { lastCookieIndex = value; } }
		private ObjectList2 fqz { get { return ExtraHeaders; } }
		private ContentDecoder ContentCodec { get { return contentCodec; } }
		private int frd { get { return chunkSize; } set { chunkSize = value; } }
		private bool frf { get { return allowSameUrl; } set { allowSameUrl = value; } }
		private bool frh { get { return isHeadRequest; } set { isHeadRequest = value; } }
		private ConnectionPool frl { get { return connectionPool2; } }
		private int LogLevel { get { return httpLogLevel; } }
		private string fow { get { return proxyUrl; } }
		private string fox { get { return urlScheme; } }
		private string ServerHost { get { return serverHost; } }
		private string foz { get { return urlPath; } }
		private string el { get { return HttpsScheme; } }
		private string eM { get { return cookieHeader; } set { cookieHeader = value ?? ""; } }
		private string ev { get { return lastResponseLine; } set { lastResponseLine = value; } }
		private string w { get { return rangeHeader; } }
		protected internal byte[] c { get { return RequestBody; } set { RequestBody = value; } }
		private new string X { get { return activeHttpVersion; } set { activeHttpVersion = value ?? ""; } }
		private bool B { get { return closeAfterRequest; } set { closeAfterRequest = value; } }
		private bool pd { get { return sendProxyInfo; } set { sendProxyInfo = value; } }
		private int ggw { get { return defaultPort; } set { defaultPort = value; } }

		// The readable names of the platform (HttpWebRequest) path in HttpRequestSender.Dispatch.cs.
		private const int TimeoutScale = 1000;
		private string UrlScheme { get { return urlScheme; } }
		private string UrlHost { get { return serverHost; } }
		private int UrlPort { get { return port; } }
		private string UrlPath { get { return urlPath; } }
		private int AuthScheme { get { return ggt; } }
		private string AuthorizationValue { get { return authorization; } }
		private string UserName { get { return StripDomain(authUser); } }
		private string Password { get { return authPassword; } }
		/// <summary>The domain of a "DOMAIN\user" user name.</summary>
		private string Domain { get { int slash = authUser.IndexOf('\\'); return slash < 0 ? "" : authUser.Substring(0, slash); } }
		private int FollowRedirects { get { return maxRedirects; } }
		private bool UseChunkedTransfer { get { return isChunked; } }
		private bool UseKeepAlive { get { return keepAlive; } }
		private bool UsePreAuthentication { get { return isProxyRequest; } }
		private bool AllowCompression { get { return allowCompression; } }
		private string RequestContentType { get { return contentType2; } }
		private byte[] RequestHeaderBytes { get { return RequestBody; } set { RequestBody = value; } }
		private FirewallData Firewall { get { if (firewallData == null) firewallData = new FirewallData(); return firewallData; } }
		private ContentDecoder PostDataCompression { get { return contentCodec; } }
		private IAuthMethod UploadStream { get { return uploadStream; } }
		private bool CloseStreamAfterTransfer { get { return this.AutoCloseStreams; } }
		private string AttachedFile { get { return base.k; } }
		private long BytesUploaded { get { return ggu; } set { ggu = value; } }
		private TransferCounter[] TransferStats { get { return transferCounters; } }
		private byte[] PostData { get { return postData; } }
		private ByteBuffer3 UploadSink { get { return RequestStream; } }
		private bool FireEmptyTransfers { get { return trackProgress; } }
		private string StatusLine { get { return ResponseStatusLine; } set { ResponseStatusLine = value; } }
		private ByteBuffer3 ResponseHeaderBuffer { get { return responseHeaderBytes; } }
		private TextDecoder ResponseCharset { get { return awn; } }
		private ByteBuffer3 ResponseSink { get { return outputBuffer; } }
		private int ResponseMode { get { return fol; } set { fol = value; } }
		private string ResponseFile { get { return base.j; } }
		private long BytesDownloaded { get { return totalBytes; } set { totalBytes = value; } }
		private long TotalBytesReceived { get { return byteCounter; } set { byteCounter = value; } }
		private long ContentLimit { get { return maxResponseSize; } }
		private string RequestHttpVersion { get { return httpVersion; } }
		private string ActiveHttpVersion { get { return activeHttpVersion; } set { activeHttpVersion = value ?? ""; } }
		private bool UsePlatformHttpClient { get { return fpq; } }

		private static string StripDomain(string user) {
			int slash = user.IndexOf('\\');
			return slash < 0 ? user : user.Substring(slash + 1);
		}

		// Second names of the readable half's methods.
		private string ew() { return GetRequestUrl(); }
		private string LM(string statusLine) { return ParseStatusCode(statusLine); }
		protected internal string LO(string statusLine) { return ParseStatusMessage(statusLine); }
		private void K(string name, string value) { ProcessHeader(name, value); }
		private void K(string url, string[] hostResult, string[] serverHostResult, string[] pathResult, string[] refererResult, string[] acceptResult, int[] portResult, bool redirect) {
			ApplyRedirect(url, hostResult, serverHostResult, pathResult, refererResult, acceptResult, portResult, redirect);
		}
		private void pC(string name, string value) { AddHeader(name, value); }
		private long S(string text, int radix) { return ParseNumber(text, radix); }
		private Task r() { return RequestNextChunk(); }
		private void Lq(string method) { BeginRequest(method); }
		private string dL(string text) { return MaskSensitiveHeaders(text, eI); }
		private string C(string text, string patterns) { return MaskSensitiveHeaders(text, patterns); }
		private void R(string version, int code, string reason) { WriteLog(version, code, reason); }
		private void OnStatus(string version, int code, string reason) { WriteLog(version, code, reason); }
		private string tQ() { return GetHttpVersion(); }
		private void ia(string version) { SetHttpVersion(version); }
		private void Lg(TextBuilder headers) { OnRequestHeaders(headers); }
		private Task<string> LE(string method) { return p(method); }
		private Task<string> BuildHeadersAsync(string method, bool includeRequestLine) { return p(method, includeRequestLine); }
		private Task<byte[]> BuildHeaderBytesAsync(string method) { return Ln(method); }
		private Task<byte[]> DownloadBytesAsync(string method) { return Ln(method); }
		private Task<ObjectList2> Lr(string method) { return I(method); }
		private bool LK(bool[] closeConnection) { return HandleAuthChallenge(closeConnection); }
		private Task LC(int method) { return ExecuteRequestAsync(method); }
		private Task iq(bool trace) { return BuildAuthorizationAsync(trace); }
		private Task iz(bool trace) { return BuildAuthorizationAsync(trace); }
		private Task La(Exception pendingError) { return ReceiveResponseAsync(pendingError); }
		private Task HandleErrorAsync(Exception pendingError) { return ReceiveResponseAsync(pendingError); }
		private Task D(IAuthMethod stream, string name, bool dispose) { return WriteChunkedBodyAsync(stream, name, dispose); }
		private Task W(IAuthMethod stream, string name, bool dispose) { return WriteStreamBodyAsync(stream, name, dispose); }
		private Task<IAuthMethod> et() { return CompressPostDataAsync(); }
		private Task<int> eQ() { return GetResponseLengthAsync(); }
		protected internal Task V(byte[] data, bool isLine) { return ProcessReceivedData(data, isLine); }
		private Task i(int direction, long bytes, byte[] data) { return NotifyTransferAsync(direction, bytes, data); }
		private Task FireTransferAsync(int direction, long bytes, byte[] data) { return NotifyTransferAsync(direction, bytes, data); }
		private Task FireTransferChunkAsync(int direction, long bytes, byte[] buffer, int offset, int count) {
			return NotifyTransferAsync(direction, bytes, StringUtil2.Copy(buffer, offset, count));
		}
		private Task WriteChunkAsync(int count, byte[] buffer) { return NotifyTransferAsync(1, byteCounter, buffer); }
		protected internal void t(string location, bool[] accept) { NotifyRedirect(location, accept); }
		private void g(string url, bool redirect) { SetUrlInternal(url, redirect); }
		private int ef() { return GetAuthScheme(); }
		private string eh() { return GetUrlPath(); }
		private byte[] eS() { return GetResponseBody(); }
		protected internal string ek() { return GetContentType(); }
		private Cookie iK(int index) { return GetCookie(index); }
		protected internal void SelectAuthScheme(int scheme) { SetAuthScheme(scheme); }
		protected internal void SetAuthorizationValue(string value) { SetAuthorization(value); }
		protected internal string GetAuthorizationValue() { return GetAuthorization(); }
		protected internal string er() { return GetUserAgent(); }
		protected internal void id(string value) { SetUserAgent(value); }
		private bool AQ() { return GetKeepAlive(); }
		private void AA(bool value) { SetKeepAlive(value); }
		protected internal int GetRedirectLimit() { return GetMaxRedirects(); }
		protected internal void SetRedirectLimit(int value) { SetMaxRedirects(value); }
		protected internal int y() { return GetLogLevel(); }
		protected internal void y(int level) { SetLogLevel(level); }
		protected internal string ReadStatusLine() { return GetStatusLine(); }
		protected internal string tL() { return GetResponseHeaderText(); }
		protected internal byte[] GetResponseBytes() { return GetRawBody(); }
		protected internal string em() { return GetCookieHeader(); }
		protected internal void Lz(bool enabled) { EnableCookies(enabled); }
		protected internal void WriteInfo(string message) { LogInfo(message); }
		protected internal void WriteVerbose(string message, string category) { LogVerbose(message, category); }
		protected internal void WriteDebug(string message, string category) { LogAt(3, message, category); }
		private void LogDetail(string message, string category) { LogAt(3, message, category); }
		private void ConfigureRequest(System.Net.HttpWebRequest request) { ConfigureCertCallback(request); }
		private void CheckRequestState(System.Net.HttpWebRequest request) { AbortIfRequested(request); }
		private void OnRequestCallback(IAsyncResult result) { OnAsyncComplete(result); }
		private Task YieldAsync() { return DelayAsync(); }
		private void OnHeader(string name, string value) { ProcessHeader(name, value); }
		private Task SendInternalRequestAsync(string method, bool hasBody) { return SendHttp3Async(method, hasBody); }
		private Task SendSocketRequestAsync(string method, bool hasBody) { return W(method, hasBody); }
		/// <summary>The config names below the HTTP ones: the TCP client's.</summary>
		private Task<string> qL(CommandRequest request) { return base.G(request); }

		// Simple settings that only the short names reach.
		private bool eY() { return allowCompression; }
		private void iP(bool value) { allowCompression = value; }
		private void iL(bool value) { isChunked = value; }
		private bool tt() { return fpq; }
		private void iM(bool value) { fpq = value; }
		private bool ea() { return allowPersistence; }
		private void iE(bool value) { allowPersistence = value; }
		protected internal string eZ() { return h; }
		protected internal void iV(string value) { h = value ?? ""; }
		protected internal string GetOtherHeaders() { return fpm; }
		protected internal void SetOtherHeaders(string value) { fpm = value ?? ""; }
		private string M() { return base.j; }
		private void Jm(bool secure) { isSecure = secure; }
		/// <summary>The user (of Basic, Digest and NTLM authorization).</summary>
		protected internal void SetUser(string user) { authUser = user ?? ""; }
		/// <summary>The password.</summary>
		protected internal void @in(string password) { authPassword = password ?? ""; }
		protected internal string e() { return authorizationString.Length > 0 ? authorizationString : authorization; }
		protected internal void q(string value) { authorizationString = value ?? ""; authorization = authorizationString; }
		private void @or(bool streaming) { uploadStreaming = streaming; }
		private bool PreservesResponse() { return isResuming; }
		private bool IsParsingResponse() { return ((FormUploader)this).WritesResponseToTarget(); }
		/// <summary>Resets the status, the response headers and the redirect target of one attempt.</summary>
		private void G() { ResetCounters(); }
		protected internal void to() { outputBuffer.Reset(); }
		private void ResetResponseState() { FlushBuffer(); }
		private void SetResponseText(string text) {
			outputBuffer.Reset();
			if (!string.IsNullOrEmpty(text)) outputBuffer.Put(awn.Encode(text));
		}

		/// <summary>The security protocol bits of the SSLEnabledProtocols setting (0: the platform's own choice).</summary>
		private int GetSecurityProtocols() {
			try {
				return int.Parse(this.J("SSLEnabledProtocols").GetAwaiter().GetResult().Trim());
			} catch (Exception) {
				return 0;
			}
		}

		/// <summary>An error of the response phase goes to the Error event.</summary>
		protected internal void N(ApiException error) {
			if (error != null) FireError(error.GetCode(), error.GetMessage());
		}
		private void RecordError(ApiException error) { N(error); }
		private void OnParseError(ApiException error) { SetPendingError(error); }

		/// <summary>True when the request carries a body: post data, an upload stream or an attached file.</summary>
		protected internal bool HasRequestBody() {
			return postData.Length > 0 || uploadStream != null || !StringUtil2.IsNullOrEmpty(base.k);
		}

		/// <summary>The size of the upload stream or attached file (0 when unknown).</summary>
		private long GetUploadLength() {
			if (uploadStream != null) return uploadStream.uB();
			if (!StringUtil2.IsNullOrEmpty(base.k)) {
				try {
					return new System.IO.FileInfo(base.k).Length;
				} catch (IOException) {
					return 0;
				}
			}
			return 0;
		}

		/// <summary>Runs a component action: 6 GET, 1 DELETE, 3 PUT, 2 HEAD, 5 OPTIONS, 4 POST.</summary>
		private Task HandleRedirectAsync(int action) {
			switch (action) {
				case 6: return ResetStateAsync(1);
				case 1: return ResetStateAsync(6);
				case 3: return ResetStateAsync(5);
				case 2: return ResetStateAsync(3);
				case 4: return ResetStateAsync(2);
				default:
					// OPTIONS is a GET under the custom method name.
					requestMethod = "OPTIONS";
					return RunCustomAsync();
			}
		}

		private async Task RunCustomAsync() {
			try {
				await ResetStateAsync(1);
			} finally {
				requestMethod = "";
			}
		}

		/// <summary>Action 0 of the request loop: drops the connection (OAuthClient: gets the token).</summary>
		protected internal virtual Task u() { return DisconnectAsync(); }

		/// <summary>Action 4 of the request loop: clears the target and the challenge state (OAuthClient: builds the authorization URL).</summary>
		protected internal virtual void Z() { ResetState2(); }

		/// <summary>The HTTP config level: the HTTP names, then the TCP client's.</summary>
		protected internal override Task<string> G(CommandRequest request) { return HttpOptionAsync(request); }
		protected internal Task<string> SendRequestAsync(CommandRequest request) { return HttpOptionAsync(request); }

		/// <summary>Runs an action: 1 GET, 2 POST, 3 HEAD, 5 PUT, 6 DELETE; 0 and 4 are the subclass's actions.</summary>
		protected internal Task RunActionAsync(int action) { return ResetStateAsync(action); }
		/// <summary>The post data of the next request.</summary>
		protected internal void SetPostData(byte[] data) { postData = data ?? new byte[0]; }
		/// <summary>The Content-Type of the next request's body.</summary>
		protected internal void SetRequestContentType(string value) { contentType2 = value ?? ""; }
		/// <summary>The URL of the next request.</summary>
		protected internal void SetTargetUrl(string url) { SetUrl(url ?? ""); }
		/// <summary>A listening connection ended: reported as a connection status.</summary>
		protected internal Task HandleStatusAsync(int code, string text) {
			NotifyConnectionStatus("Disconnected", code, text, "");
			return Task.FromResult(0);
		}

		private Task CloseConnectionAsync(bool force) { return CloseSessionAsync(force, false); }

		/// <summary>Sends one request: HTTP/3 through the QUIC session, HTTP/2 through the HTTP/2 session, else HTTP/1.x.</summary>
		private Task e(string method, bool hasBody) {
			X = httpVersion;
			if (httpVersion.Equals("3.0")) return SendHttp3Async(method, hasBody);
			if (httpVersion.Equals("2.0")) return SendHttp2Async(method, hasBody);
			return W(method, hasBody);
		}

		/// <summary>The HTTP/1.x request (SendRequestState).</summary>
		private Task W(string method, bool hasBody) {
			SendRequestState machine = new SendRequestState();
			machine.Owner = this;
			machine.Method = method;
			machine.HasBody = hasBody;
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		/// <summary>The HTTP/3 request (ReadBodyState).</summary>
		private Task SendHttp3Async(string method, bool hasBody) {
			ReadBodyState machine = new ReadBodyState();
			machine.Owner = this;
			machine.Url = method;
			machine.HasBody = hasBody;
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		/// <summary>The HTTP/2 request (ConnectState).</summary>
		private Task SendHttp2Async(string method, bool hasBody) {
			ConnectState machine = new ConnectState();
			machine.owner = this;
			machine.requestUrl = method;
			machine.hasBody = hasBody;
			machine.builder = AsyncTaskMethodBuilder.Create();
			machine.state = -1;
			machine.builder.Start(ref machine);
			return machine.builder.Task;
		}

		/// <summary>Connects (HTTP/3: the QUIC session) or prepares the authorization (VersionDispatchState).</summary>
		public Task SendHeadersAsync(bool useAlternate) {
			VersionDispatchState machine = new VersionDispatchState();
			machine.owner = this;
			machine.useAlternate = useAlternate;
			machine.builder = AsyncTaskMethodBuilder.Create();
			machine.state = -1;
			machine.builder.Start(ref machine);
			return machine.builder.Task;
		}

		/// <summary>The request through the platform client.</summary>
		private Task q(string method, bool hasBody) { return SendPlatformRequestAsync(method, hasBody); }

		/// <summary>The response body's target: the local file (j), created or appended to.</summary>
		private IAuthMethod eC() {
			string path = base.j;
			try {
				FileStream file = new FileStream(path, isResuming ? FileMode.Append : FileMode.Create, FileAccess.Write);
				ownedTarget = new StreamAdapter(file);
				return ownedTarget;
			} catch (IOException error) {
				throw new ApiException(error, 151, "Cannot open LocalFile: " + ApiException.ErrorMessage(error));
			} catch (UnauthorizedAccessException error) {
				throw new ApiException(error, 151, "Cannot open LocalFile: " + ApiException.ErrorMessage(error));
			}
		}
		private IAuthMethod CreateResponseTarget() { return eC(); }
		private void OpenResponseTarget(IAuthMethod target) { this.SetResponseTarget(target); }

		/// <summary>Writes response body bytes to the target stream that SetResponseTarget() set.</summary>
		private async Task J(byte[] buffer, int offset, int count, byte[] extra) {
			IAuthMethod target = ResponseTarget;
			if (target == null || count <= 0) return;
			try {
				await target.WriteAsync(buffer, offset, count);
				if (extra != null && extra.Length > 0) await target.WriteAsync(extra, 0, extra.Length);
			} catch (IOException error) {
				throw new ApiException(error, 151, "Cannot write response data: " + ApiException.ErrorMessage(error));
			}
		}
		private Task ProcessResponseDataAsync(byte[] buffer, int offset, int count, byte[] extra) { return J(buffer, offset, count, extra); }

		/// <summary>A response that was read to the end: its status is checked (redirects, errors).</summary>
		private void a() { CheckResponseStatus(); }

		/// <summary>Ends the response: closes the LocalFile opened for it (a caller's stream stays open).</summary>
		private void CloseResponseTarget() {
			IAuthMethod target = ownedTarget;
			ownedTarget = null;
			if (target != null) {
				if (ResponseTarget == target) ResponseTarget = null;
				try {
					target.Close();
				} catch (IOException) {
				}
			}
		}
		private void g() { CloseResponseTarget(); }
		private void CleanupResponse() { CloseResponseTarget(); }
		private async Task OnTransferCompleteAsync(ApiException error) {
			CloseResponseTarget();
			if (error != null) SetPendingError(error);
		}
		private async Task OnRequestStreamAsync(ApiException error) {
			if (error != null) SetPendingError(error);
		}

		// The names the HTTP/3 session calls.
		/// <summary>The server host and port of the request.</summary>
		internal string ta() { return serverHost; }
		internal int ti() { return port; }
		internal string eb() { return serverHost; }
		internal int eL() { return port; }
		/// <summary>The lock object the QUIC connection shares.</summary>
		internal object E() { return awr; }
		/// <summary>The response body bytes received so far.</summary>
		internal long th() { return totalBytes; }
		internal void Lh(string message) { FireSSLStatus(message); }
		/// <summary>The QUIC connection is down (the HTTP/3 session reports an error itself first).</summary>
		internal async Task s(int code, string description) {
			await HandleStatusAsync(code, description);
			WakeEventPump();
		}

		/// <summary>Sends text on the connection (the HTTP/2 preface).</summary>
		protected internal Task e(string text) { return this.p(text, 1); }
		/// <summary>A response event of the HTTP/2 session: 0 a header (name, value), 1 the status, 2 body bytes, 3 the end.</summary>
		protected internal Task SendCommandAsync(int phase, object input) { return ProcessResponseEvent(phase, input); }

		/// <summary>The session's data: the response being read.</summary>
		protected internal override Task OnDataInAsync(byte[] data, bool endOfLine) { return ProcessReceivedData(data, endOfLine); }

		/// <summary>The receive mode: lines (with CRLF), or at most count bytes.</summary>
		private Task v(bool lineMode, long count) { return SendAsync(lineMode, count); }

		/// <summary>The upload stream (in place of AttachedFile).</summary>
		protected internal async Task l(IAuthMethod source) { uploadStream = source; }
		protected internal Task K(IAuthMethod source) { return l(source); }
		protected internal void Y(IAuthMethod source) { uploadStream = source; }
		/// <summary>The stream the response body goes to (in place of LocalFile).</summary>
		protected internal void W(IAuthMethod target) { this.SetResponseTarget(target); }
		protected internal IAuthMethod x() { return ResponseTarget; }
		/// <summary>The capture of the request body (TransferredRequest on).</summary>
		protected internal ByteBuffer3 fqq { get { return RequestStream ?? new ByteBuffer3(); } }
		/// <summary>TransferredRequest is on: the request is kept for RawRequest.</summary>
		protected internal new bool eG() { return HasCookies(); }
		protected internal ObjectList2 tw() { return GetResponseHeaders(); }
		/// <summary>A custom method name for the next request ("" for the action's own).</summary>
		protected internal void iC(string method) { SetRequestMethod2(method); }
		/// <summary>The size the response buffer is made ready for.</summary>
		protected internal void mB(int size) { outputBuffer.EnsureCapacity(size); }
		/// <summary>TransferredDataLimit: the most response bytes kept (0 no limit).</summary>
		protected internal void ij(long limit) { SetMaxResponseSize(limit); }
		/// <summary>The response body's mode: 1 kept in memory, 2 written to the target stream, 0 dropped.</summary>
		protected internal int J() { return fol; }
		/// <summary>The response body's framing: 0 none yet, 1 Content-Length, 2 chunked.</summary>
		protected internal new int n() { return bodyFraming; }
		/// <summary>The bytes transferred so far in the direction of the last transfer event.</summary>
		protected internal new long b() { return lastTransferred; }

		/// <summary>Prepares a request: the counters, the authorization and the connection target (SendHeadersAsync).</summary>
		protected internal Task T(string method) { return SendHeadersAsync(method); }

		/// <summary>SpnegoSecurityData = kerberos: the internal Kerberos client makes the Negotiate token.</summary>
		private async Task<string> tS() {
			frk = true;
			return "";
		}

		/// <summary>SpnegoSecurityData: the SPNEGO token of the last Negotiate authorization, base64.</summary>
		private new async Task<string> tV() {
			string token = authorization.StartsWith("Negotiate ", StringComparison.OrdinalIgnoreCase) ? authorization.Substring(10) : "";
			if (token.Length == 0) return "";
			return Convert.ToBase64String(BuildSpnegoToken(Convert.FromBase64String(token)));
		}

		/// <summary>True when the SSLProvider setting names the internal (managed) TLS.</summary>
		private bool UsesInternalSecurityApi() {
			try {
				return this.J("SSLProvider").GetAwaiter().GetResult().Trim() == "1";
			} catch (Exception) {
				return false;
			}
		}

	}

	/// <summary>The response phases that the HTTP/2 request waits for.</summary>
	internal static class ResponsePhases {
		/// <summary>The response is complete.</summary>
		public const int Complete = 4;
	}
}
