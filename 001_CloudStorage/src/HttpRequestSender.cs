/*
 * Holds the state of an HTTP client and the steps that prepare a request before it is sent. Reset
 * puts every field back to its default, and both the constructor and ResetState call it.
 * BeginRequest validates the URL scheme and resolves the proxy. It reads the system proxy list
 * through ConfigureProxy, FindProxyHost and FindProxyPort, and it can apply an auto-detected list,
 * a bypass list and the ProxySettings. Those steps share firewallData and ProxySettings, and each
 * one may overwrite what an earlier one set. Helper methods route certificate validation to
 * events, mask header values for logging and split HTTP status lines.
 */
using System;
using System.Net;
using System.Security;
using System.Security.Cryptography.X509Certificates;

namespace CloudStorage {
	//Implementation of HTTP Connection
	internal partial class HttpRequestSender : FormUploader
	{
		private int activeAction = 0;
		protected internal int ResponseCode = 0;
		private int bodyFraming = 0;
		protected internal int RedirectCount = 0;
		private long contentLength = 0L;
		private long totalBytes = 0L;
		private long byteCounter = 0L;
		private bool keepAlive = false;
		private bool followRedirects = false;
		private bool autoRedirect = true;
		private bool allowCompression = false;
		private bool encodeHostName = false;
		private bool closeAfterRequest = false;
		private bool isSecure = false;
		private bool isChunked = false;
		private bool keepConnection = true;
		private string proxyUrl = "";
		private string urlScheme = "";
		private string serverHost = "";
		private string urlPath = "";
		private CodecOptions authOptions = null;
		private bool allowRedirect = false;
		private bool allowPersistence = true;
		private bool isSending = false;
		private bool isChunkedEncoding = false;
		private int maxRedirects = 0;
		private string redirectLocation = "";
		private string authUser = "";
		private string authPassword = "";
		private string authorization = "";
		private string cookieDomain = "";
		private string acceptEncoding = "gzip, deflate";
		private string userAgentHeader = "";
		private string acceptLanguage = "";
		private string contentType2 = "";
		private string cookieHeader = "";
		private string requestMethod = "";
		protected internal string ResponseStatusLine = "";
		private string httpVersion = "1.1";
		private string firewallUserAgent = "IPWorks HTTP Component - www.nsoftware.com";
		private string activeHttpVersion = "";
		private bool bodyExpected = false;
		private bool abortPending = false;
		private bool useHttps = false;
		private bool trackProgress = false;
		private int bodyOffset = 0;
		private string boundary = "";
		private string proxyAuthenticate = "";
		private string authScheme = "NTLM";
		private string certificatePassword = "";
		private bool reuseSession = false;
		private bool allowStreaming = true;
		private bool cookiesDisabled = false;
		private bool isProxyRequest = false;
		private bool keepDigestState = false;
		private DigestAuth digestAuth = new DigestAuth();
		private DigestAuth proxyDigestAuth = new DigestAuth();
		private Http2ClientSession http2Session = null;
		private Http3Connection http3Session = null;
		private int port = 80;
		private int defaultPort = 80;
		protected internal string Scheme = "http";
		private byte[] emptyBytes = CharsetHolder.awa;
		private string rangeHeader = "";
		private string connectionName = "";
		private string contentType = "";
		private string lastRequestHost = "";
		private string encoding = "";
		private string cacheKey = "";
		private long maxResponseSize = 0L;
		protected internal byte[] RequestBody = null;
		protected internal ByteBuffer3 RequestStream = null;
		private ObjectList2 cookieJar = new ObjectList2();
		private string rawHeaders = "";
		private ByteBuffer3 responseHeaderBytes = new ByteBuffer3();
		private ByteBuffer3 outputBuffer = new ByteBuffer3();
		private byte[] lineBuffer = new byte[2];
		protected internal ProxyData ProxySettings = new ProxyData();
		private bool isConnected = false;
		private EventListener eventListener = null;
		/// <summary>
		/// -1 means no cookie is selected; Reset restores this value.
		/// </summary>
		private int cookieIndex = -1;
		private int lastCookieIndex = -1;
		protected internal ObjectList2 ExtraHeaders = new ObjectList2();
		private ContentDecoder contentCodec = new ContentDecoder();
		private bool isAborted = false;
		private int timeoutSeconds = 20;
		private int chunkSize = 16384;
		protected internal string HttpScheme = "HTTP";
		protected internal string HttpsScheme = "HTTPS";
		private bool allowSameUrl = false;
		private bool ignoreCertErrors = false;
		private string lastResponseLine = "";
		private bool isHeadRequest = false;
		private bool autoFollowRedirect = true;
		private bool isResuming = false;
		private bool isBasicAuth = false;
		private ConnectionPool connectionPool2 = null;
		private string fileName = "";
		private int httpLogLevel = 1;
		private int sessionId = 0;
		private bool sendProxyInfo = true;
		private bool isCertCallbackSet = false;
		private System.Reflection.PropertyInfo serverCertValidationProperty = null;

		//class constructor
		public HttpRequestSender(Object owner,Object parent):base(owner,parent)
		{
			// The listener is stored before Reset runs, because Reset passes eventListener to the
			// new ConnectionPool; swapping the two steps would give the pool a null listener.
			if (owner is EventListener) {
				eventListener = (EventListener) owner;
			}
			this.Reset();
		}

		/// <summary>
		/// Builds fresh objects for authOptions, cookieJar, the buffers, ProxySettings,
		/// ExtraHeaders and connectionPool2 on every call. contentCodec and an existing
		/// http2Session are kept. Any state held in the dropped objects is lost after a reset.
		/// </summary>
		public void Reset()
		{
			activeAction = 0;
			ResponseCode = 0;
			bodyFraming = 0;
			RedirectCount = 0;
			contentLength = 0;
			totalBytes = 0;
			byteCounter = 0;
			keepAlive = false;
			followRedirects = false;
			autoRedirect = true;
			allowCompression = false;
			encodeHostName = false;
			closeAfterRequest = false;
			isChunked = false;
			proxyUrl = "";
			urlScheme = "";
			serverHost = "";
			urlPath = "";
			authOptions = null;
			allowRedirect = false;
			allowPersistence = true;
			isSending = false;
			isChunkedEncoding = false;
			maxRedirects = 0;
			redirectLocation = "";
			authUser = "";
			authPassword = "";
			authorization = "";
			cookieDomain = "";
			acceptEncoding = "gzip, deflate";
			userAgentHeader = "";
			acceptLanguage = "";
			contentType2 = "";
			cookieHeader = "";
			requestMethod = "";
			ResponseStatusLine = "";
			httpVersion = "1.1";
			firewallUserAgent = "IPWorks HTTP Component - www.nsoftware.com";
			bodyExpected = false;
			abortPending = false;
			useHttps = false;
			trackProgress = false;
			bodyOffset = 0;
			boundary = "";
			proxyAuthenticate = "";
			authScheme = "NTLM";
			certificatePassword = "";
			reuseSession = false;
			allowStreaming = true;
			cookiesDisabled = false;
			isProxyRequest = false;
			keepDigestState = false;
			digestAuth = new DigestAuth();
			proxyDigestAuth = new DigestAuth();
			port = 80;
			defaultPort = 80;
			Scheme = "http";
			emptyBytes = CharsetHolder.awa;
			rangeHeader = "";
			connectionName = "";
			contentType = "";
			lastRequestHost = "";
			encoding = "";
			cacheKey = "";
			maxResponseSize = 0;
			RequestBody = null;
			RequestStream = null;
			cookieJar = new ObjectList2();
			rawHeaders = "";
			responseHeaderBytes = new ByteBuffer3();
			outputBuffer = new ByteBuffer3();
			ProxySettings = new ProxyData();
			cookieIndex = -1;
			lastCookieIndex = -1;
			ExtraHeaders = new ObjectList2();
			// contentCodec is reset in place, not replaced.
			contentCodec.Reset();
			isAborted = false;
			timeoutSeconds = 20;
			chunkSize = 16384;
			// The chunk size is passed to oS right after the field is restored, so both agree on
			// 16384 after every reset.
			oS(this.chunkSize);
			HttpScheme = "HTTP";
			HttpsScheme = "HTTPS";
			allowSameUrl = false;
			ignoreCertErrors = false;
			lastResponseLine = "";
			// authOptions is set to null earlier in this method and then rebuilt here with format
			// code 3 and '&' marked as a safe character.
			authOptions = new CodecOptions(null,awr);
			authOptions.SetFormatCode(3);
			authOptions.SetSafeChar('&',true);
			// The HTTP/2 session is created only on the first reset and is reused after that.
			if (http2Session == null) http2Session = new Http2ClientSession(this);
			// Runs the async call to completion on this thread, so Reset does not return until it
			// finishes.
			AsyncHelper.RunSync(this.AcceptDataAsync(false));
			ggw = 80;
			ResetConnection();
			connectionPool2 = new ConnectionPool(eventListener,awr,this);
			httpLogLevel = 1;
			sessionId = 0;
		}
		public override void ResetState()
		{
			this.Reset();
		}
		/// <summary>
		/// Releases authOptions, clears the pool's token before disposing the pool, and detaches
		/// the HTTP/2 and HTTP/3 sessions. Base disposal runs last, after these members are
		/// released.
		/// </summary>
		public override void Dispose(bool disposing)
		{
			if (authOptions != null) {
				authOptions.Dispose();
			}
			if (connectionPool2 != null) {
				connectionPool2.ClearToken();
				connectionPool2.Dispose();
			}
			if (http2Session != null) http2Session.DetachTransport();
			if (http3Session != null) http3Session.Detach();
			base.Dispose(disposing);
		}
		/// <summary>
		/// Throws ApiException 143 while connected. The flag can only change between connections.
		/// </summary>
		public override void SetKeepAlive(bool value)
		{
			if (IsConnected()) {
 				throw new ApiException(143,"KeepAlive cannot be set while connected.");
			}
			keepAlive = value;
		}
		public override bool GetKeepAlive()
		{
			return keepAlive;
		}
		public virtual void SetRequestMethod(string method)
		{
			rangeHeader = (method == null ? "" : method);
		}

		public virtual string GetRequestMethod()
		{
			return this.rangeHeader;
		}

		public string GetUsername()
		{
			return authorization;
		}
		public void SetUsername(string value)
		{
			authorization = value;
		}

		public void SetTrackProgress(bool value)
		{
			trackProgress = value;
		}

		public long GetBytesTransferred()
		{
			return byteCounter;
		}

		/// <summary>
		/// Does a linear search using the cookie's Equals. It returns -1 when no entry matches, and
		/// the first index when entries are duplicated.
		/// </summary>
		public int IndexOfCookie(Cookie cookie)
		{
			for (int index = 0; index < cookieJar.Count; index++) {
				if (cookie.Equals(cookieJar[index])) {
					return index;
				}
			}
			return -1;
		}
		/// <summary>
		/// Does nothing when cookies are disabled or the jar is empty. Otherwise it builds a new
		/// list that keeps only the cookies whose IsValid is true, in their original order, and
		/// then replaces the jar.
		/// </summary>
		public void RemoveExpiredCookies()
		{
			if (cookiesDisabled || cookieJar.Count == 0) return;
			var headerList = new ObjectList2();
			for (int index = 0; index < cookieJar.Count; index++) {
				var header = (Cookie) cookieJar[index];
				if (header.IsValid()) {
					headerList.Push(header);
				}
			}
			cookieJar = headerList;
		}

		public virtual void ApplyRequestConfig(IAuthMethod source)
		{
			AsyncHelper.RunSync(l(source));
			if (source != null) base.k = "";
		}
		public virtual void PrepareRequest(IAuthMethod source)
		{
			this.SetResponseTarget(source);
			if (source != null) base.j = "";
		}

		/// <summary>
		/// Stores the scheme in lastRequestHost. If a value was stored before and the new scheme is
		/// empty, ResetState2 runs first. The firewall host and port come from the system proxy
		/// list. While connected, an https lookup with no entry falls back to the http entry, and
		/// the scheme variable then holds "http" for the type choice below.
		/// </summary>
		private void ConfigureProxy(String scheme)
		{
			if (lastRequestHost.Length != 0 && scheme.Length == 0) this.ResetState2();
			this.lastRequestHost = scheme;
			if ((this.firewallData == null)) {
				this.firewallData = new FirewallData();
			}
			string proxyHost = this.FindProxyHost(scheme);
			if (this.isConnected && StringUtil2.IsNullOrEmpty(proxyHost) && scheme.Equals("https"))
			{
				scheme = "http";
				proxyHost = this.FindProxyHost(scheme);
			}
			this.firewallData.SetHost(proxyHost);
			this.firewallData.SetPort(this.FindProxyPort(scheme));
			if (CharsetHolder.X()) {
				if (ChatSession.tV()) {
					string detectedHost = "";
					int detectedPort = -1;
					ChatSession.v(proxyUrl, ref detectedHost, ref detectedPort);
					if (detectedHost.Length > 0 && detectedPort > -1) {
						this.firewallData.SetHost(detectedHost);
						this.firewallData.SetPort(detectedPort);
					}
				}
			}
			string firewallHost = this.firewallData.GetFirewallHost();
			int firewallPort = this.firewallData.GetFirewallPort();
			// Maps the scheme to a firewall type: http gives 7, https gives 1 and socks gives 3.
			// An empty host, a zero port or any other scheme gives 0.
			if (((firewallHost.Length == 0) || (firewallPort == 0))) {
				this.firewallData.SetFirewallType(0);
			}
			else if (scheme.Equals("http")) {
				this.firewallData.SetFirewallType(7);
			}
			else if (scheme.Equals("https")) {
				this.firewallData.SetFirewallType(1);
			}
			else if (scheme.Equals("socks")) {
				this.firewallData.SetFirewallType(3);
			}
			else {
				this.firewallData.SetFirewallType(0);
			}
		}
		private string FindProxyHost(String scheme)
		{
			string proxyList;
			NtlmToken tokenizer;
			if (!ProxyData.HasProxyList(this.SystemProxyList)) {
				return "";
			}
			proxyList = ProxyData.GetProxyListText(this.SystemProxyList);
			tokenizer = new NtlmToken(proxyList,";");
			while (tokenizer.HasMoreTokens()) {
				string entry = tokenizer.NextToken();
				int separator = entry.IndexOf("=",StringComparison.Ordinal);
				if (separator < 0) {
					separator = entry.IndexOf("://",StringComparison.Ordinal);
					if (separator >= 0) {
						separator = (separator + 2);
					}
				}
				int colon = entry.LastIndexOf(":",StringComparison.Ordinal);
				if (((((separator < 0) && (colon > -1)) && !scheme.Equals("socks")))) {
					return StringUtil2.Substring(entry,0,colon);
				}
				if (((((colon > -1) && entry.StartsWith((string)((System.Object)(scheme + "=")),StringComparison.Ordinal)))) ||((((colon > 0) && entry.StartsWith((string)((System.Object)(scheme + "://")),StringComparison.Ordinal)))))
				{
					return StringUtil2.Substring(entry, (separator + 1), colon);
				}
			}
			return "";
		}
		/// <summary>
		/// Uses the same list as FindProxyHost and parses the text after the last colon as the
		/// port. An entry without '=' matches any scheme except socks; an entry with '=' must start
		/// with scheme+"=". int.Parse throws if the text is not a number. The result is 0 when no
		/// entry matches or there is no list.
		/// </summary>
		private int FindProxyPort(string scheme)
		{
			string proxyList;
			NtlmToken tokenizer;
			int result;
			if (!ProxyData.HasProxyList(this.SystemProxyList)) {
				return 0;
			}
			proxyList = ProxyData.GetProxyListText(this.SystemProxyList);
			tokenizer = new NtlmToken(proxyList,";");
			result = 0;
			while (tokenizer.HasMoreTokens()) {
				string entry = tokenizer.NextToken();
				int separator = entry.IndexOf("=",StringComparison.Ordinal);
				int colon = entry.LastIndexOf(":",StringComparison.Ordinal);
				if (((colon > -1) && ((!((separator >= 0) || scheme.Equals("socks"))) || entry.StartsWith((string)((System.Object)(scheme + "=")),StringComparison.Ordinal))))
				{
					return int.Parse(StringUtil2.SubstringFrom(entry, (colon + 1)).Trim());
				}
			}
			return result;
		}
		/// <summary>
		/// When no proxy was found for the scheme, it tries the socks entry. When an http or https
		/// proxy was found, it moves the host and port into ProxySettings and sets the firewall
		/// type to 0, so only ProxySettings carries that proxy.
		/// </summary>
		public void UseProxy(String scheme)
		{
			this.ConfigureProxy(scheme);
			if (firewallData.GetFirewallKind() == 0) {
				this.ConfigureProxy("socks");
			}
			else if (scheme.Equals("http") || scheme.Equals("https")) {
				ProxySettings.SetServer(firewallData.GetFirewallHost());
				ProxySettings.SetPort(firewallData.GetFirewallPort());
				firewallData.SetFirewallType(0);
			}
		}
		/// <summary>
		/// Throws 152 when the URL has no host. Only HTTP and HTTPS pass the scheme check. When W()
		/// matches the fixed name compared here, plain HTTP fails as well and throws 153.
		/// </summary>
		private void BeginRequest(string method)
		{
			if (serverHost.Length == 0)
			{
				throw new ApiException(152,"No server specified in URL.");
			}
			bool isSslProduct = StringUtil2.EqualsIgnoreCase(this.W(),"IPWorksSSL");
			if( isSslProduct || !StringUtil2.EqualsIgnoreCase(urlScheme, HttpScheme)) {
				if (!StringUtil2.EqualsIgnoreCase(urlScheme, HttpsScheme)) {
					throw new ApiException(153,"Specified URLScheme (" + urlScheme + ") is invalid.");
				}
			}
			string requestInfo = "Sending Request: " + method + " (HTTP " + httpVersion + ") to " + this.GetRequestUrl();
			string proxyInfo = "";
			string proxyList = "";
			if ((this.ProxySettings.GetAutoDetect() || this.firewallData.GetAutoDetect()) && this.sendProxyInfo)
			{
				TextBuffer2 pacLog = new TextBuffer2();
				proxyList = ProxyData.FindSystemProxy(this.proxyUrl, pacLog);
				string[] logLines = StringUtil2.Split(pacLog.GetText(),"\r\n");
				int lineIndex = 0;
				while (lineIndex < logLines.Length)
				{
					this.LogVerbose(logLines[lineIndex],"Info");
					lineIndex++;
				}
				if ((proxyList.Length > 0))
				{
					string[] proxyEntries = StringUtil2.Split(proxyList,";");
					int colon = proxyEntries[0].LastIndexOf(":",StringComparison.Ordinal);
					this.firewallData.SetPort(int.Parse(proxyEntries[0].Substring(colon + 1)));
					if (proxyEntries[0].StartsWith("https://",StringComparison.Ordinal))
					{
						int prefixLength = "https://".Length;
						this.firewallData.SetHost(proxyEntries[0].Substring(prefixLength, colon - prefixLength));
						this.firewallData.SetFirewallType(1);
					}
					else
					{
						this.firewallData.SetHost(proxyEntries[0].Substring(0,colon));
						this.firewallData.SetFirewallType(3);
					}
					this.firewallData.SetAutoDetect(true);
				}
			}
			// This runs only when auto-detect produced no list. A host that the system bypasses
			// turns off both firewallData and ProxySettings; any other host gets a proxy from
			// UseProxy.
			if ((proxyList.Length == 0) && this.ProxySettings.GetAutoDetect())
			{
				if (!ProxyData.IsSystemBypassed(this.serverHost, port, this.urlScheme)) {
					this.UseProxy(this.urlScheme);
				}
				else {
					if (this.firewallData != null) this.firewallData.SetFirewallType(0);
					if (this.ProxySettings.GetProxyServer().Length > 0) this.ProxySettings.SetServer("");
				}
			}
			// The bypass check decides whether firewallData and ProxySettings are enabled. It also
			// gates every later proxy step in this method.
			bool bypassProxy = ProxyData.IsInBypassList(base.ek(),this.serverHost, port, this.urlScheme);
			if ((this.firewallData != null))
			{
				this.firewallData.SetEnabled(!bypassProxy);
			}
			if ((this.ProxySettings != null))
			{
				this.ProxySettings.SetEnabled(!bypassProxy);
			}
			// With a proxy server set, an SSL mode other than 3, and no bypass, the proxy host and
			// port go to oA and ou, and the firewall type is cleared. In every other case the
			// URL's own host and port are used.
			if (((this.ProxySettings.GetProxyServer().Length > 0) && (this.ProxySettings.GetRequestSslMode(StringUtil2.EqualsIgnoreCase(this.urlScheme, HttpsScheme)) != 3 && !bypassProxy)))
			{
				this.firewallData.SetFirewallType(0);
				this.oA(this.ProxySettings.GetProxyServer());
				this.ou(this.ProxySettings.GetProxyPort());
				proxyInfo = " via proxy server '" + this.ProxySettings.GetProxyServer() + ":" + this.ProxySettings.GetProxyPort().ToString() + "' with credentials '" + this.ProxySettings.GetProxyUser() + "\\" + this.MaskPassword(this.ProxySettings.GetProxyPassword()) + "' (" + this.ProxySettings.GetAuthSchemeName() + ")";
			}
			else
			{
				this.oA(this.serverHost);
				this.ou(port);
			}
			if (!StringUtil2.IsNullOrEmpty(this.firewallUserAgent))
			{
				this.firewallData.SetUserAgent(this.firewallUserAgent);
			}
			// JA first gets 3 for HTTP or 1 for HTTPS. The proxy SSL mode below can override this:
			// mode 1 forces 1 and mode 2 forces 3.
			if (StringUtil2.EqualsIgnoreCase(this.urlScheme, HttpScheme))
			{
				this.JA(3);
			}
			else if (StringUtil2.EqualsIgnoreCase(this.urlScheme, this.HttpsScheme))
			{
				this.JA(1);
			}
			else
			{
				throw new ApiException(153,"Specified URLScheme is invalid.");
			}
			if ((this.ProxySettings.GetProxyServer().Length > 0) && !bypassProxy)
			{
				switch (this.ProxySettings.GetRequestSslMode(StringUtil2.EqualsIgnoreCase(this.urlScheme, this.HttpsScheme)))
				{
					case 1:
						this.JA(1);
						break;
					case 2:
						this.JA(3);
						break;
					// Mode 3 tunnels through firewallData. Auth scheme 0 or 3 gives type 1, 1
					// gives type 8 with the URL path as target, 4 gives type 4 and 5 gives type 5.
					// Any other scheme keeps the earlier type, but the proxy host, port, user and
					// password are always copied over.
					case 3:
					switch (this.ProxySettings.GetAuthScheme())
					{
						case 0:
						case 3:
							this.firewallData.SetFirewallType(1);
							break;
						case 1:
							this.firewallData.SetFirewallType(8);
							this.firewallData.SetTarget(this.GetUrlPath());
							break;
						case 4:
							this.firewallData.SetFirewallType(4);
							break;
						case 5:
							this.firewallData.SetFirewallType(5);
							break;
						default:
							break;
					}
					this.firewallData.SetHost(this.ProxySettings.GetProxyServer());
					this.firewallData.SetPort(this.ProxySettings.GetProxyPort());
					this.firewallData.SetUser(this.ProxySettings.GetProxyUser());
					this.firewallData.SetPassword(this.ProxySettings.GetProxyPassword());
					break;
					default:
						break;
				}
			}
			// A firewall route, when present, replaces the proxy text in the log line. The
			// password in it is masked.
			if ((((this.firewallData.GetFirewallKind() != 0) && !bypassProxy)))
			{
				proxyInfo = " via proxy server '" + this.firewallData.GetFirewallHost() + ":" + this.firewallData.GetFirewallPort().ToString() + "' with credentials '" + this.firewallData.GetFirewallUser() + "\\" + this.MaskPassword(this.firewallData.GetFirewallPassword()) + "' (" + this.ProxySettings.GetAuthSchemeName() + ")";
			}
			this.LogInfo(requestInfo + proxyInfo);
		}
		/// <summary>
		/// Returns true, meaning the body is sent now, unless streaming is allowed and no body is
		/// expected. In that case the answer depends on ggt. For ggt 1, bodyOffset must be above 0,
		/// or keepDigestState must be set with a non-empty authorization. For ggt 4 or 5, a
		/// certificate password is needed; for 5, ignoreCertErrors is also enough. Any other ggt
		/// returns true.
		/// </summary>
		private bool ShouldSendBody()
		{
			if (!(allowStreaming))
				return true;
			if ((bodyExpected))
				return true;
			switch (ggt)
			{
				case 1:
					return (bodyOffset > 0) || (keepDigestState && authorization.Length > 0);
				case 4:
				case 5:
					if ((ggt == 5) && ignoreCertErrors)
						return true;
					return ((certificatePassword != null) && (certificatePassword.Length > 0));
				default:
					return true;
			}
		}
		private string MaskSensitiveHeaders(string message, string patternList)
		{
			// Replaces the values of headers whose names match the given
			// comma separated patterns with asterisks.
			if (StringUtil2.IsNullOrEmpty(patternList))
			{
				return message;
			}
			try
			{
				//gather keywords
				string[] patterns = StringUtil2.Split(patternList, ",", true);
				if ((patterns.Length == 0))
				{
					return message;
				}
				// match
				int lineEnd = message.IndexOf("\r\n",StringComparison.Ordinal);
				int colon = message.IndexOf(":",StringComparison.Ordinal);
				string statusLine = "";
				string headerText = message;
				// The status line is split off only when the first CRLF comes before the first
				// colon. In "HTTP/1.1 200 OK\r\nA: b", the first line is kept as it is and the
				// headers are parsed from the rest.
				if ((lineEnd < colon))
				{
					statusLine = StringUtil2.Substring(message, 0, (lineEnd + "\r\n".Length));
					headerText = StringUtil2.SubstringFrom(message, lineEnd + "\r\n".Length);
				}
				ObjectList2 headers = new ObjectList2();
				HeaderParser.v(headers, headerText);
				bool masked = false;
				// Each header is checked against the patterns in order, and the first match sets
				// its value to "******". For example, the pattern list "Authorization" hides
				// "Authorization: Basic x".
				for (int headerIndex = 0; headerIndex < headers.Count; headerIndex++)
				{
					MetadataEntry header = (MetadataEntry) headers[headerIndex];
					for (int patternIndex = 0; patternIndex < patterns.Length; patternIndex++)
					{
						if (header.NameMatches(patterns[patternIndex]))
						{
							header.SetValue("******");
							masked = true;
							break;
						}
					}
				}
				// When nothing matched, the original text is returned unchanged. Otherwise it is
				// rebuilt as "name: value" lines followed by a blank line, which can change the
				// spacing of the source. Any exception also returns the unmasked message.
				if (!masked) return message;
				TextBuilder builder = new TextBuilder();
				builder.Append(statusLine);
				for (int headerIndex = 0; headerIndex < headers.Count; headerIndex++) {
					MetadataEntry header = (MetadataEntry)headers[headerIndex];
					builder.Append(header.J());
					builder.Append(": ");
					builder.Append(header.p());
					builder.Append("\r\n");
				}
				builder.Append("\r\n");
				return builder.GetText();
			}
			catch (Exception)
			{
				return message;
			}
		}
		protected internal virtual void OnRequestHeaders(TextBuilder headers)
		{
		}
		/// <summary>
		/// The reflection lookup runs once per instance, and its result is cached even when it is
		/// null. When the property exists, the validation callback is attached to the request and a
		/// status message says the authentication event will fire; otherwise a message says it will
		/// not.
		/// </summary>
		private void ConfigureCertCallback(System.Net.HttpWebRequest request)
		{
			if (!isCertCallbackSet)
			{
				isCertCallbackSet = true;
				serverCertValidationProperty = typeof(System.Net.HttpWebRequest).GetProperty("ServerCertificateValidationCallback");
			}
			if (serverCertValidationProperty != null) {
				serverCertValidationProperty.SetValue(request, new System.Net.Security.RemoteCertificateValidationCallback(this.ValidateServerCertificate), null);
				this.FireSSLStatus(".NET 4.5 or higher is present on this system. The SSLServerAuthentication event will be fired.");
			} else {
				this.FireSSLStatus(".NET 4.5 or higher is not present on this system. The SSLServerAuthentication event will not be fired.");
			}
		}

		/// <summary>
		/// The request is accepted by default only when SslPolicyErrors is None. The one-element
		/// array lets the event handler change that choice. The lock on awr means these events fire
		/// one at a time.
		/// </summary>
		private bool ValidateServerCertificate(object sender, X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors sslPolicyErrors)
		{
			bool[] accepted = new bool[]{sslPolicyErrors == System.Net.Security.SslPolicyErrors.None};
			lock(awr) {
				this.FireSSLServerAuthentication(certificate.GetRawCertData(), certificate.Subject, certificate.Issuer, "SslPolicyErrors." + sslPolicyErrors.ToString(), accepted);
			}
			return accepted[0];
		}

		private void AbortIfRequested(HttpWebRequest request)
		{
			if (this.abortPending) {
				request.Abort();
				this.v();
			}
		}

		/// <summary>
		/// Marks the StateFlag that was passed as the async state as signaled.
		/// </summary>
		private void OnAsyncComplete(IAsyncResult result)
		{
			StateFlag state = result.AsyncState as StateFlag;
			state.Signaled = true;
		}

		public override bool IsConnected()
		{
			// The HTTP version "3.0" takes the connection state from the HTTP/3 session; any other
			// version uses the base check.
			if (httpVersion.Equals("3.0")) {
				return http3Session.IsConnected();
			} else {
				return base.IsConnected();
			}
		}

		public void RaiseSslStatus(string message)
		{
			if ((this.eventListener != null))
			{
				this.eventListener.FireSSLStatus(message);
			}
		}
		public void RaiseSslAuthentication(byte[] certificate, string subject, string issuer, string status, bool[] accept)
		{
			if ((this.eventListener != null)) {
				this.eventListener.FireSSLServerAuthentication(certificate, subject, issuer, status, accept);
			}
		}

		/// <summary>
		/// Returns the second token of the status line. For "HTTP/1.1 404 Not Found" that is "404".
		/// If tokenizing throws, it raises ApiException 163, and the message quotes the line when
		/// it is not null.
		/// </summary>
		protected internal string ParseStatusCode(string statusLine)
		{
			try {
				NtlmToken tokenizer = new NtlmToken(statusLine);
				tokenizer.NextToken();
				return tokenizer.NextToken();
			} catch (Exception) {
				string message = "Http protocol error. Cannot parse status line";
				if ((object)statusLine != null) {
					message = message + " \"" + statusLine + "\"";
				}
				message += ".";
				throw new ApiException(163, message);
			}
		}

		/// <summary>
		/// Returns the text after the first occurrence of the code plus one separator character.
		/// For "HTTP/1.1 404 Not Found" the result is "Not Found". Any failure returns "".
		/// </summary>
		protected internal string ParseStatusMessage(string statusLine)
		{
			try {
				NtlmToken tokenizer = new NtlmToken(statusLine);
				tokenizer.NextToken();
				string code = tokenizer.NextToken();
				return StringUtil2.SubstringFrom(statusLine, statusLine.IndexOf(code, StringComparison.Ordinal) + code.Length + 1);
			} catch (Exception) {
				return "";
			}
		}

		protected internal int GetResponseCode()
		{
			return ResponseCode;
		}

		protected internal int GetResponseSize()
		{
			return bodyFraming;
		}

		protected internal virtual string TransformResponse(string response)
		{
			return response;
		}
	}
}
