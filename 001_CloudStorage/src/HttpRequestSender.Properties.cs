/*
 * Handles the HTTP side of a request: it checks the response status, interprets each response
 * header, tracks the target URL across redirects, reacts to server and proxy authentication
 * challenges, builds proxy Authorization values, and exposes settings, logging and events.
 * Response headers pass through AddHeader and ProcessHeader, which fill shared fields such as
 * boundary (the server challenge), proxyAuthenticate, redirectLocation, contentType and
 * bodyFraming. CheckResponseStatus and HandleAuthChallenge then read those fields to decide
 * whether to throw or to repeat the request. ResetConnection and ResetCounters clear that state
 * between requests, and SetUrlInternal drops stored challenges whenever host or port changes.
 */
using System;
using System.Runtime;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Messaging;
using System.Text;


namespace CloudStorage
{
	internal partial class HttpRequestSender : FormUploader
	{
		
		// Methods
		private void CheckResponseStatus()
		{
			// The checks run in a fixed order: authentication mismatches first, then a ranged
			// request that got anything but 206, then any status outside 2xx other than 101. A
			// server challenge while ggt is 3, which the message calls authNone, fails with 160
			// before the status itself is examined.
			string statusCode = this.ParseStatusCode(this.ResponseStatusLine);
			if (this.boundary.Length > 0 && this.ggt == 3)
				throw new ApiException(160, "Server requires authentication and AuthScheme was set to authNone.");
			if (this.proxyAuthenticate.Length > 0 && this.ProxySettings.GetAuthScheme() == 3)
				throw new ApiException(160, "Server requires proxy authentication and proxy AuthScheme was set to authNone.");
			// A non-empty rangeHeader means a partial body was requested, so even a plain 200
			// throws 151 here.
			if (this.rangeHeader.Length > 0 && !statusCode.Equals("206"))
				throw new ApiException(151, "HTTP protocol error. " + statusCode + " " + this.ParseStatusMessage(this.ResponseStatusLine));
			if (!statusCode.StartsWith("2", StringComparison.Ordinal) && !statusCode.Equals("101"))
			{
				// For 304 and 305 while activeAction is 1 or 3, the recorded redirect target is
				// dropped.
				if ((this.activeAction == 1 || this.activeAction == 3) && (statusCode.Equals("304") || statusCode.Equals("305")))
					this.redirectLocation = "";
				// By C# precedence this reads as 303, or 302 together with isChunkedEncoding. In
				// those cases activeAction becomes 1, the response body is emptied and the upload
				// stream is dropped. When AutoCloseStreams is set the stream is closed first, and
				// an IOException from that close is ignored.
				if (statusCode.Equals("303") || statusCode.Equals("302") && this.isChunkedEncoding)
				{
					this.activeAction = 1;
					this.emptyBytes = CharsetHolder.awa;
					if (this.AutoCloseStreams && this.uploadStream != null)
					{
						try
						{
							this.uploadStream.CloseStream();
						}
						catch (System.IO.IOException)
						{
						}
					}
					this.uploadStream = null;
				}
				// The message keeps the text after the first space of the status line, e.g.
				// "HTTP/1.1 404 Not Found" gives "HTTP protocol error. 404 Not Found."; 407 is
				// reported with code 157 and a "Proxy error: " prefix, every other status with
				// 151.
				string message = "HTTP protocol error. " + StringUtil2.SubstringFrom(this.ResponseStatusLine, this.ResponseStatusLine.IndexOf(' ') + 1) + ".";
				if (statusCode.Equals("407"))
					throw new ApiException(157, "Proxy error: " + message);
				throw new ApiException(151, message);
			}
		}

		private long ParseNumber(string text, int radix)
		{
			// Radix 10 goes through long.Parse and other radixes through Convert.ToInt64, e.g.
			// "1a" with radix 16 gives 26. A negative result and any parse exception both end in
			// ApiException 151 naming the text, so "-5" is rejected just like "abc".
			try
			{
				long value;
				if (radix != 10)
					value = System.Convert.ToInt64(text, radix);
				else
					value = long.Parse(text);
				if (!(value < 0L))
					return value;
			}
			catch (System.Exception)
			{
			}

			string message = "HTTP protocol error. Value " + text + " not valid.";
			throw new ApiException(151, message);
		}

		private void ParseAuthHeader(string header)
		{
			// An empty challenge changes nothing. Any other challenge sets followRedirects, but
			// only NTLM or Negotiate challenges are tokenized: the first token goes to authScheme
			// and the second, when present, to certificatePassword, which HandleAuthChallenge and
			// ApplyProxyAuth read as the server's token.
			if (header.Length == 0)
				return;
			this.followRedirects = true;

			string lowered = header.ToLower(CultureInfo.InvariantCulture);
			if (lowered.StartsWith("ntlm", StringComparison.Ordinal) || lowered.StartsWith("negotiate", StringComparison.Ordinal))
			{
				NtlmToken token = new NtlmToken(header);
				this.authScheme = token.NextToken();
				if (token.HasMoreTokens())
					this.certificatePassword = token.NextToken();
				else
					this.certificatePassword = "";
			}
		}

		private void ProcessHeader(string name, string value)
		{
			// The header is stored under its original name before the name is lowercased for
			// matching; every branch below matches by prefix and only the first matching branch
			// runs.
			this.AddHeader(name, value);
			name = name.ToLower(CultureInfo.InvariantCulture);
			if (name.Equals(":status"))
			{
				// ":status" carries only a numeric code, so a full status line is rebuilt from the
				// current HTTP version, e.g. value "200" with version 2.0 gives "HTTP/2.0 200 "
				// followed by reason.
				int code = int.Parse(value.Trim());
				string reason = ConnectionContext.q(code);
				this.ResponseStatusLine = "HTTP/" + this.GetHttpVersion() + " " + value + " " + reason;
				this.WriteLog(this.GetHttpVersion(), code, reason);
			}
			else if (name.StartsWith("location", StringComparison.Ordinal) && this.maxRedirects != 0)
			{
				try
				{
					// A Location value is kept only while maxRedirects is not 0 and the current
					// status is 3xx; a status line that cannot be parsed leaves redirectLocation
					// unchanged.
					if (this.ParseStatusCode(this.ResponseStatusLine).StartsWith("3", StringComparison.Ordinal))
						this.redirectLocation = value;
				}
				catch (ApiException)
				{
				}
			}
			else if (name.StartsWith("www-authenticate", StringComparison.Ordinal))
			{
				string loweredValue = value.ToLower(CultureInfo.InvariantCulture);
				// Server challenges are tried in the order Basic, Digest, NTLM, Negotiate; ggt 7
				// accepts any of them, otherwise ggt must match the one offered (0, 1, 4 or 5).
				// The accepted header text goes to boundary, which CheckResponseStatus and
				// HandleAuthChallenge read.
				if ((this.ggt == 7 || this.ggt == 0) && loweredValue.IndexOf("basic", StringComparison.Ordinal) > -1)
				{
					this.boundary = value;
					this.ParseAuthHeader(this.boundary);
				}
				else
				{
					if ((this.ggt == 7 || this.ggt == 1) && loweredValue.IndexOf("digest", StringComparison.Ordinal) > -1)
					{
						this.boundary = value;
						this.digestAuth.ReadChallenge(this.boundary);
					}
					else if ((this.ggt == 7 || this.ggt == 4) && loweredValue.IndexOf("ntlm", StringComparison.Ordinal) > -1)
					{
						this.boundary = value;
						this.ParseAuthHeader(this.boundary);
					}
					else if ((this.ggt == 7 || this.ggt == 5) && loweredValue.IndexOf("negotiate", StringComparison.Ordinal) > -1)
					{
						this.boundary = value;
						this.ParseAuthHeader(this.boundary);
					}
					else if (this.isHeadRequest && this.ggt == 5 && StringUtil2.IsNullOrEmpty(this.boundary) && loweredValue.IndexOf("ntlm", StringComparison.Ordinal) > -1)
					{
						// Reached only with ggt 5 on a HEAD request and no challenge recorded yet,
						// so an NTLM challenge is accepted as a fallback.
						this.boundary = value;
						// In case we're mid-negotiate, clear the pending "Negotiate ..." authorization header.
						if (this.authorization.ToLower(CultureInfo.InvariantCulture).StartsWith("negotiate", StringComparison.Ordinal))
							this.authorization = "";
						this.ParseAuthHeader(this.boundary);
					}
				}
			}
			else if (name.StartsWith("proxy-authenticate", StringComparison.Ordinal))
			{
				// Proxy challenges follow the server logic but use the proxy's scheme, where 6
				// accepts any, and NTLM and Negotiate share one branch; accepted text goes to
				// proxyAuthenticate.
				int proxyScheme = this.ProxySettings.GetAuthScheme();
				string loweredProxy = value.ToLower(CultureInfo.InvariantCulture);
				if ((proxyScheme == 6 || proxyScheme == 0) && loweredProxy.IndexOf("basic", StringComparison.Ordinal) > -1)
				{
					this.proxyAuthenticate = value;
					this.ParseAuthHeader(this.proxyAuthenticate);
				}
				else
				{
					if ((proxyScheme == 6 || proxyScheme == 1) && loweredProxy.IndexOf("digest", StringComparison.Ordinal) > -1)
					{
						this.proxyAuthenticate = value;
						this.proxyDigestAuth.ReadChallenge(this.proxyAuthenticate);
					}
					else if ((proxyScheme == 6 || proxyScheme == 4) && (loweredProxy.IndexOf("ntlm", StringComparison.Ordinal) > -1 || loweredProxy.IndexOf("negotiate", StringComparison.Ordinal) > -1))
					{
						this.proxyAuthenticate = value;
						this.ParseAuthHeader(this.proxyAuthenticate);
					}
				}
			}
			else if (this.autoRedirect && name.StartsWith("content-encoding", StringComparison.Ordinal))
			{
				// Reached only when autoRedirect, exposed as IsDecodingEnabled, is set; gzip is
				// checked before deflate, so a value listing both selects gzip.
				string loweredEncoding = value.ToLower(CultureInfo.InvariantCulture);
				if (loweredEncoding.IndexOf("gzip", StringComparison.Ordinal) > -1)
					this.contentCodec.SetEncoding("gzip");
				else if (loweredEncoding.IndexOf("deflate", StringComparison.Ordinal) > -1)
					this.contentCodec.SetEncoding("deflate");
			}
			else if (name.StartsWith("content-length", StringComparison.Ordinal) && this.bodyFraming == 0)
			{
				// bodyFraming 0 means no framing is known yet, so only the first valid
				// Content-Length is used and one arriving after chunked framing is ignored, while
				// a later chunked Transfer-Encoding still switches framing to 2. A bad length is
				// passed to N, the connection is closed with close errors ignored, and the error
				// is left pending instead of thrown.
				try
				{
					this.contentLength = this.ParseNumber(value.Trim(), 10);
					this.transferCounters[1].total = this.contentLength;
					this.bodyFraming = 1; // Content-Length
				}
				catch (ApiException ex)
				{
					this.N(ex);
					try
					{
						AsyncHelper.RunSync(this.CloseConnectionAsync(false));
					}
					catch (ApiException)
					{
					}
					this.SetPendingError(ex);
				}
			}
			else if (name.StartsWith("transfer-encoding", StringComparison.Ordinal))
			{
				// Only the exact value chunked, ignoring case and surrounding space, selects
				// framing 2; "gzip, chunked" leaves framing as it was.
				if (StringUtil2.EqualsIgnoreCase(value.Trim(), "chunked"))
					this.bodyFraming = 2;
			}
			else if (name.StartsWith("content-type", StringComparison.Ordinal))
			{
				// Parameters after the first semicolon are dropped, e.g. "text/html;
				// charset=utf-8" stores "text/html"; a value without a semicolon is kept whole.
				int end = value.IndexOf(";", StringComparison.Ordinal);
				if (end == -1)
					end = value.Length;
				this.contentType = StringUtil2.Substring(value, 0, end);
			}
			else if (name.StartsWith("set-cookie", StringComparison.Ordinal))
			{
				// A cookie that Cookie.Parse returns as null is skipped.
				Cookie cookie = Cookie.Parse(value);
				if (cookie != null)
					this.EnqueueRequest(cookie);
			}
		}

		protected internal virtual void ResetState2()
		{
			this.ResetConnection();
		}

		private long GetElapsedTicks()
		{
			// Returns 0 unless fps is set, and any exception from the file query also yields 0, so
			// this method does not throw.
			if (this.fps)
			{
				try
				{
					FileInfo file = new FileInfo(base.j);
					if (file.Y())
						return file.b();
					return 0L;
				}
				catch (System.Exception)
				{
					// If this fails for any reason, return 0
					return 0L;
				}
			}
			return 0L;
		}

		private void ResetConnection()
		{
			// With closeAfterRequest set, port, scheme, host and the HTTP/2 and HTTP/3 sessions
			// are left as they are; otherwise they return to their defaults.
			if (!this.closeAfterRequest)
			{
				this.port = this.defaultPort;
				this.urlScheme = this.Scheme;
				this.serverHost = "";
			}
			this.emptyBytes = CharsetHolder.awa;
			this.cacheKey = this.rangeHeader = this.redirectLocation = this.encoding = base.j = base.k = this.ResponseStatusLine = this.requestMethod = this.cookieHeader = this.contentType2 = this.acceptLanguage = this.userAgentHeader = this.cookieDomain = this.contentType = this.connectionName = this.urlPath = this.proxyUrl = "";
			this.digestAuth.Reset();
			this.proxyDigestAuth.Reset();
			// Recomputed from ggt the same way SetAuthScheme does it: true only for 4 and 5.
			this.followRedirects = this.ggt == 4 || this.ggt == 5;
			this.proxyAuthenticate = (this.boundary = (this.certificatePassword = ""));
			this.bodyOffset = 0;
			this.ProxySettings.SetUser("");
			this.ProxySettings.SetPassword("");
			this.ProxySettings.authorizationValue = "";
			// authPassword and authUser survive only when connectionPool2 exists, its HasAutoRefreshToken() holds
			// and reuseSession is set.
			if (!(this.connectionPool2 != null && this.connectionPool2.HasAutoRefreshToken()) || !this.reuseSession)
				this.authPassword = (this.authUser = "");
			this.authorization = "";
			this.cookieJar.Clear();
			this.ExtraHeaders.Clear();
			if (!this.closeAfterRequest)
			{
				this.http2Session.ResetState();
				if (this.http3Session != null)
					this.http3Session.CreateTransport();
			}
			this.contentCodec.Reset();
		}

		public virtual int GetState()
		{
			return this.activeAction;
		}

		internal override void ResetCounters()
		{
			// bodyFraming goes back to 0 so the next response's Content-Length is accepted again,
			// and RedirectCount restarts at 0.
			base.ResetCounters();
			this.contentLength = 0L;
			this.totalBytes = 0L;
			this.byteCounter = 0L;
			this.bodyFraming = 0;
			this.RedirectCount = 0;
			if (this.RequestStream != null)
				this.RequestStream.Reset();
		}

		public bool IsIdle()
		{
			return this.activeAction == 0;
		}

		private bool HandleAuthChallenge(bool[] closeConnection)
		{
			// Returns true when the pending error is cleared so the request can be repeated with
			// credentials. The server challenge wins when both are stored; the proxy one is used
			// only when boundary is empty. closeConnection is a one-element array that the caller
			// reads back.
			bool restarted = false;
			if (this.boundary.Length != 0 || this.proxyAuthenticate.Length != 0)
			{
				bool isProxy = this.boundary.Length == 0;
				string challenge = isProxy ? this.proxyAuthenticate.ToLower(CultureInfo.InvariantCulture) : this.boundary.ToLower(CultureInfo.InvariantCulture);
				int scheme = isProxy ? this.ProxySettings.GetAuthScheme() : this.ggt;
				switch (scheme)
				{
					case 0:
					case 2:
					case 6:
						break;
					case 1:
						// Digest
						if (challenge.StartsWith("digest", StringComparison.Ordinal))
						{
							// A Digest retry happens only while bodyOffset is 0.
							if (this.bodyOffset == 0)
							{
								this.SetPendingError(null);
								restarted = true;
							}
						}
						break;
					case 4:
						// NTLM
					case 5:
						// Negotiate
						if (challenge.StartsWith("ntlm", StringComparison.Ordinal) || challenge.StartsWith("negotiate", StringComparison.Ordinal))
						{
							// For NTLM or Negotiate a retry happens when no Authorization has been
							// sent yet or the challenge carried a token in certificatePassword. On
							// the proxy side closeConnection also follows a Proxy-Connection:
							// close response header.
							if (isProxy)
							{
								if (this.ProxySettings.authorizationValue.Length == 0 || this.certificatePassword.Length != 0)
								{
									this.SetPendingError(null);
									restarted = true;
								}

								MetadataEntry entry = HeaderParser.p(this.ExtraHeaders, "Proxy-Connection");
								closeConnection[0] = entry != null && StringUtil2.EqualsIgnoreCase(entry.p(), "close");
							}
							else
							{
								// On the server side closeConnection is set to false only when a
								// retry is set up.
								if (this.authorization.Length == 0 || this.certificatePassword.Length != 0)
								{
									this.SetPendingError(null);
									restarted = true;
									closeConnection[0] = false;
								}
							}
						}
						break;
					case 7:
						break;
				}
			}
			return restarted;
		}

		public virtual string GetRequestUrl()
		{
			return this.proxyUrl;
		}

		public virtual void SetUrl(string url)
		{
			this.SetUrlInternal(url, false);
		}

		private void SetUrlInternal(string url, bool redirect)
		{
			// These one-element arrays act as output slots that ApplyRedirect fills.
			int[] portResult = new int[1];
			string[] hostResult = new string[] { "" };
			string[] serverHostResult = new string[] { "" };
			string[] pathResult = new string[] { "" };
			string[] refererResult = new string[] { "" };
			string[] acceptResult = new string[] { "" };
			string previousServerHost = this.serverHost;
			int previousPort = this.port;
			// An empty URL resets the target to the scheme and default port and clears host, path
			// and credentials, without closing the session.
			if (url.Length == 0)
			{
				this.proxyUrl = "";
				this.urlScheme = this.Scheme;
				this.serverHost = "";
				this.port = this.defaultPort;
				this.urlPath = "";
				this.authUser = "";
				this.authPassword = "";
			}
			else
			{
				if (redirect)
				{
					// Were being redirected, ensure our new URL isn't the same as the old one.
					if (!this.allowSameUrl && url.Equals(this.proxyUrl))
					{
						// Unless allowSameUrl is set, the session is closed before the 151 error
						// is thrown.
						AsyncHelper.RunSync(this.CloseSessionAsync(false, false));
						string message = "Attempting to redirect to identical URL.  Aborting connection.";
						throw new ApiException(151, message);
					}
					// A redirect seeds the slots with the current target before the new URL is
					// parsed.
					hostResult[0] = this.urlScheme;
					serverHostResult[0] = this.serverHost;
					portResult[0] = this.port;
					pathResult[0] = this.urlPath;
				}
				else
				{
					// The default port comes from comparing the uppercased URL with HttpScheme or
					// HttpsScheme followed by a colon, giving 80 or 443; any other scheme keeps
					// the previous defaultPort.
					string upperUrl = url.ToUpper(CultureInfo.InvariantCulture);
					if (upperUrl.StartsWith(this.HttpScheme + ":", StringComparison.Ordinal))
						this.defaultPort = 80;
					else if (upperUrl.StartsWith(this.HttpsScheme + ":", StringComparison.Ordinal))
						this.defaultPort = 443;
					portResult[0] = this.defaultPort;
					hostResult[0] = this.Scheme;
				}
				this.proxyUrl = url;
				this.ApplyRedirect(url, hostResult, serverHostResult, pathResult, refererResult, acceptResult, portResult, redirect);
				this.urlPath = pathResult[0];
				bool reconnected = false;
				// See if we need to disconnect because of remote server change.
				if (!(StringUtil2.EqualsIgnoreCase(this.urlScheme, hostResult[0]) && StringUtil2.EqualsIgnoreCase(this.serverHost, serverHostResult[0])) || !(this.port == portResult[0]))
				{
					// A change of scheme, host or port closes the session first, and reconnected
					// then forces the Digest reset below.
					AsyncHelper.RunSync(this.CloseSessionAsync(false, false));
					reconnected = true;
				}
				if (hostResult[0].Length > 0)
					this.urlScheme = hostResult[0];
				if (serverHostResult[0].Length > 0)
					this.SetTargetHost(serverHostResult[0]);
				if (portResult[0] != 0)
					this.port = portResult[0];
				// Reset auth where appropriate.
				if (reconnected || !this.keepDigestState)
					this.digestAuth.Reset();
				this.proxyDigestAuth.Reset();
				// Restore for further processing.
				this.urlScheme = hostResult[0];
				this.SetTargetHost(serverHostResult[0]);
				this.port = portResult[0];

				// URL credentials replace authUser and authPassword when either slot is non-empty,
				// or on a redirect when maxRedirects is not 1; a plain SetUrl without credentials
				// keeps the ones already set.
				if (!((!redirect || this.maxRedirects == 1) && refererResult[0].Length <= 0) || acceptResult[0].Length > 0)
				{
					this.authUser = refererResult[0];
					this.authPassword = acceptResult[0];
				}
				// Expired cookies are pruned only for a new host or port outside redirects, but
				// stored challenges and the server token are cleared on any host or port change.
				if (!redirect)
				{
					if (this.port != previousPort || !StringUtil2.EqualsIgnoreCase(this.serverHost, previousServerHost))
						this.RemoveExpiredCookies();
				}
				if (this.port != previousPort || !StringUtil2.EqualsIgnoreCase(this.serverHost, previousServerHost))
				{
					this.proxyAuthenticate = (this.boundary = (this.certificatePassword = ""));
				}
				// bodyOffset 0 lets HandleAuthChallenge set up a Digest retry again.
				this.bodyOffset = 0;
			}
		}

		private void ApplyRedirect(string url, string[] hostResult, string[] serverHostResult, string[] pathResult, string[] refererResult, string[] acceptResult, int[] portResult, bool redirect)
		{
			bool[] secure = new bool[1];
			string[] query = new string[] { "" };
			StringUtil2.C(url, hostResult, serverHostResult, pathResult, query, refererResult, acceptResult, portResult, secure, redirect, this.allowPersistence, this.isSending, this.allowRedirect, this.HttpScheme, 80, this.HttpsScheme, 443, this.C(), this.authOptions);
			// A set secure flag leads to Jm(true), and a non-empty query is joined to the path
			// with '?', e.g. path /files and query id=7 give /files?id=7.
			if (secure[0])
				this.Jm(true);
			if (query[0].Length > 0)
			{
				pathResult[0] = pathResult[0] + "?" + query[0];
			}
		}

		public string GetTargetHost()
		{
			return this.serverHost;
		}

		private void SetTargetHost(string value)
		{
			// With encodeHostName set, a host containing non-ASCII characters is stored through
			// ToAsciiHost, so serverHost, which also feeds the default Negotiate principal, holds
			// that form.
			if (this.encodeHostName && !StringUtil2.IsAscii(value))
				this.serverHost = StringUtil2.ToAsciiHost(value);
			else
				this.serverHost = value;
		}

		public int GetPort()
		{
			return this.port;
		}

		public string GetUrlPath()
		{
			return this.urlPath;
		}

		public ProxyData GetProxyInfo()
		{
			return this.ProxySettings;
		}

		public void SetProxyInfo(ProxyData value)
		{
			this.ProxySettings = value;
		}

		public byte[] GetResponseBody()
		{
			return this.emptyBytes;
		}

		public void SetResponseBody(byte[] data)
		{
			this.emptyBytes = StringUtil2.CopyAll(data);
		}

		public void AppendBody(byte[] data, int offset, int count)
		{
			this.emptyBytes = StringUtil2.Copy(data, offset, count);
		}

		public virtual string GetConnectionName()
		{
			return this.connectionName;
		}

		public virtual void SetConnectionName(string value)
		{
			this.connectionName = (((object)value) != null) ? value : "";
		}

		public string GetContentType()
		{
			return this.contentType;
		}

		public bool HasCookies()
		{
			return this.RequestStream != null;
		}

		public void EnableCookies(bool enabled)
		{
			// Cookie recording is on exactly when RequestStream exists: HasCookies reports that,
			// and GetCookieHeader decodes its bytes as UTF-8 or returns "" when recording is off.
			if (enabled)
				this.RequestStream = new ByteBuffer3();
			else
				this.RequestStream = null;
		}

		public string GetCookieHeader()
		{
			if (this.RequestStream == null)
				return "";
			return StringUtil2.GetUtf8String(this.RequestStream.ToArray());
		}

		public bool IsDecodingEnabled()
		{
			// autoRedirect is the flag ProcessHeader checks before honouring Content-Encoding.
			return this.autoRedirect;
		}

		public void SetDecodingEnabled(bool enabled)
		{
			this.autoRedirect = enabled;
		}

		public bool IsBuffered()
		{
			return this.allowCompression;
		}

		public void SetBuffered(bool enabled)
		{
			this.allowCompression = enabled;
		}

		public virtual string GetAuthorization()
		{
			return this.authorization;
		}

		private string MaskPassword(string value)
		{
			// Every character becomes 'x', so "secret" turns into "xxxxxx" and the logs show only
			// the length.
			TextBuffer2 buffer = new TextBuffer2();
			buffer.Fill(value.Length, 'x');
			return buffer.GetText();
		}

		private void ApplyProxyAuth()
		{
			// Nothing is built unless keepConnection is set. Each recognised scheme clears
			// authorizationValue first, so an unmet condition leaves no stale value; schemes other
			// than 0, 1, 4 and 5 leave it unchanged.
			if (!this.keepConnection)
				return;

			string scheme = "";
			switch (this.ProxySettings.GetAuthScheme())
			{
				case 0:
					// Basic
					this.ProxySettings.authorizationValue = "";
					// Basic is sent whenever a user or password is set, with no challenge needed;
					// the value is "Basic " followed by user:password passed through EncodeAs.
					if (this.ProxySettings.GetProxyUser().Length != 0 || this.ProxySettings.GetProxyPassword().Length != 0)
					{
						scheme = this.ProxySettings.GetAuthSchemeName();
						this.LogVerbose("Proxy AuthScheme: " + scheme, "Info");
						this.ProxySettings.authorizationValue = "Basic " + StringUtil2.EncodeAs(1, this.ProxySettings.GetProxyUser() + ":" + this.ProxySettings.GetProxyPassword());
					}
				break;
				case 1:
					// Digest
					this.ProxySettings.authorizationValue = "";
					// Digest needs credentials and a stored proxy challenge; the response is
					// computed over cacheKey, the URL path and the current response body.
					if ((this.ProxySettings.GetProxyUser().Length != 0 || this.ProxySettings.GetProxyPassword().Length != 0) && this.proxyAuthenticate.Length > 0)
					{
						scheme = this.ProxySettings.GetAuthSchemeName();
						this.LogVerbose("Proxy AuthScheme: " + scheme, "Info");
						this.proxyDigestAuth.SetCredentials(this.ProxySettings.GetProxyUser(), this.ProxySettings.GetProxyPassword());
						this.proxyDigestAuth.BuildAuthorization(this.cacheKey, this.GetUrlPath(), this.GetResponseBody());
						this.ProxySettings.authorizationValue = this.proxyDigestAuth.GetAuthorization();
					}
				break;
				case 4:
					// NTLM
					this.ProxySettings.authorizationValue = "";
					// NTLM starts on a proxy request before any token is held, or continues once a
					// proxy challenge is stored; the header prefix is the scheme name taken from
					// the challenge in authScheme.
					if ((this.isProxyRequest && this.certificatePassword.Length == 0) || this.proxyAuthenticate.Length != 0)
					{
						scheme = this.ProxySettings.GetAuthSchemeName();
						this.LogVerbose("Proxy AuthScheme: " + scheme, "Info");
						this.ProxySettings.authorizationValue = this.authScheme + " " + this.D(this.authScheme, this.ProxySettings.GetProxyUser(), this.ProxySettings.GetProxyPassword(), this.serverHost, this.certificatePassword);
						this.LogVerbose(base.DescribeAuthentication(), "ProxyRequest");
					}
				break;
				case 5:
					// Negotiate
					this.ProxySettings.authorizationValue = "";
					if (this.isProxyRequest || this.proxyAuthenticate.Length != 0)
					{
						scheme = this.ProxySettings.GetAuthSchemeName();
						this.LogVerbose("Proxy AuthScheme: " + scheme, "Info");
						string servicePrincipal = this.ProxySettings.GetServicePrincipal();
						// Without a configured service principal, the name defaults to "HTTP/"
						// followed by serverHost.
						if (StringUtil2.IsNullOrEmpty(servicePrincipal))
							servicePrincipal = "HTTP/" + this.serverHost;
						this.ProxySettings.authorizationValue = "Negotiate " + this.D("Negotiate", this.ProxySettings.GetProxyUser(), this.ProxySettings.GetProxyPassword(), servicePrincipal, this.certificatePassword);
						this.LogVerbose(base.DescribeAuthentication(), "ProxyRequest");
					}
				break;
			}
			// Logging runs only when a scheme produced a value, and both the header and the
			// password are masked.
			if (!StringUtil2.IsNullOrEmpty(scheme))
			{
				this.LogVerbose("Proxy Authorization: " + this.MaskPassword(this.ProxySettings.authorizationValue), "Info");
				string message = "Authenticating to Proxy: Server '" + this.ProxySettings.GetProxyServer() + "' on port " + this.ProxySettings.GetProxyPort().ToString() + " with AuthScheme " + scheme + ". User:'" + this.ProxySettings.GetProxyUser() + "', Password:'" + this.MaskPassword(this.ProxySettings.GetProxyPassword()) + "'";
				this.LogVerbose(message, "Info");
			}
		}

		public bool GetAllowRedirect()
		{
			return this.allowRedirect;
		}

		public void SetAllowRedirect(bool enabled)
		{
			this.allowRedirect = enabled;
		}

		public virtual string GetAuthUser()
		{
			return this.authUser;
		}

		public virtual void SetAuthUser(string value)
		{
			this.authUser = StringUtil2.Normalize(value);
		}

		public virtual string GetAuthPassword()
		{
			return this.authPassword;
		}

		public virtual void SetAuthPassword(string value)
		{
			this.authPassword = StringUtil2.Normalize(value);
		}

		public virtual void SetAuthorization(string value)
		{
			this.authorization = StringUtil2.Normalize(value);
			// Setting a raw Authorization switches ggt to 2 unless it is already 2 or 6.
			if (this.ggt != 2 && this.ggt != 6)
				this.ggt = 2;
		}

		public int GetAuthScheme()
		{
			return this.ggt;
		}

		public void SetAuthScheme(int value)
		{
			// Only an actual change clears authorization, authPassword and authUser;
			// followRedirects is recomputed either way.
			if (this.ggt != value)
			{
				this.ggt = value;
				this.authorization = (this.authPassword = (this.authUser = ""));
			}
			this.followRedirects = this.ggt == 4 || this.ggt == 5;
		}

		public virtual string GetUserAgent()
		{
			return this.userAgentHeader;
		}

		public virtual void SetUserAgent(string value)
		{
			this.userAgentHeader = (((object)value) != null) ? value : "";
		}

		public string GetFirewallUserAgent()
		{
			return this.firewallUserAgent;
		}

		public void SetFirewallUserAgent(string value)
		{
			this.firewallUserAgent = (((object)value) != null) ? value : "";
		}

		public string GetCookieDomain()
		{
			return this.acceptLanguage;
		}

		public void SetCookieDomain(string value)
		{
			this.acceptLanguage = (((object)value) != null) ? value : "";
		}

		public virtual string GetRequestMethod2()
		{
			return this.requestMethod;
		}

		public virtual void SetRequestMethod2(string value)
		{
			this.requestMethod = FormUploader.M(value);
		}

		public string GetStatusLine()
		{
			return this.ResponseStatusLine;
		}

		public bool HasBody()
		{
			return this.bodyExpected;
		}

		public void SetHasBody(bool value)
		{
			this.bodyExpected = value;
		}

		public string GetHttpVersion()
		{
			return this.httpVersion;
		}

		public void ValidateHttpVersion(string version)
		{
			// Only 1.0, 1.1, 2.0 and 3.0 pass; anything else, including null or "", throws 202.
			if (StringUtil2.IsNullOrEmpty(version) || (!"1.0".Equals(version) && !"1.1".Equals(version) && !"2.0".Equals(version) && !"3.0".Equals(version)))
				throw new ApiException(202, "Invalid HTTP version. Please use a supported HTTP version (1.0, 1.1, 2.0, 3.0).");
		}

		public void SetHttpVersion(string version)
		{
			// httpVersion is assigned before validation, so a rejected value stays stored when the
			// exception leaves. Then 2.0 passes "ALPNExtension=h2" to J, and 3.0 creates an
			// Http3Connection only if none exists yet.
			this.httpVersion = (((object)version) != null) ? version : "";
			this.ValidateHttpVersion(version);
			if (this.httpVersion.Equals("2.0"))
			{
				AsyncHelper.p<string>(this.J("ALPNExtension=h2"));
			}
			if (this.httpVersion.Equals("3.0"))
			{
				if (this.http3Session == null)
					this.http3Session = new Http3Connection(this);
			}
		}

		public int GetMaxRedirects()
		{
			return this.maxRedirects;
		}

		public void SetMaxRedirects(int value)
		{
			this.maxRedirects = value;
		}

		public void SetMaxResponseSize(long value)
		{
			// Negative limits are clamped to 0.
			this.maxResponseSize = (value >= 0L) ? value : 0L;
		}

		public ObjectList2 GetRequestCookies()
		{
			return this.cookieJar;
		}

		public Cookie GetCookie(int index)
		{
			this.EnsureCookie(index);
			return (Cookie)this.cookieJar[index];
		}

		internal void EnsureCookie(int index)
		{
			// Indexes outside 0 to Count-1 throw 156, e.g. index 3 with three cookies; an empty
			// slot is filled with a new Cookie, so GetCookie does not return null.
			if (index < 0 || index >= this.cookieJar.Count)
				throw new ApiException(156, "Invalid cookie index.");
			if (this.cookieJar[index] == null)
				this.cookieJar.SetAt(new Cookie(), index);
		}

		public ObjectList2 GetResponseHeaders()
		{
			return this.ExtraHeaders;
		}

		public void SetEncoding(string value)
		{
			this.encoding = StringUtil2.Normalize(value);
		}

		public byte[] GetRawBody()
		{
			return this.outputBuffer.ToArray();
		}

		public string GetResponseHeaderText()
		{
			return this.responseHeaderBytes.ToRawString();
		}

		public long GetTotalBytes()
		{
			return this.totalBytes;
		}

		public override int GetLogLevel()
		{
			return this.httpLogLevel;
		}

		public override void SetLogLevel(int level)
		{
			this.httpLogLevel = level;
			// Levels 2 and above switch LogKerberosPackets on through connectionPool2; lower
			// levels switch it off.
			if (this.httpLogLevel >= 2)
				AsyncHelper.p<string>(connectionPool2.J("LogKerberosPackets=true"));
			else
				AsyncHelper.p<string>(connectionPool2.J("LogKerberosPackets=false"));
		}

		protected internal void FlushBuffer()
		{
			if (this.dataInBuffer)
				this.outputBuffer.Reset();
			else
				this.outputBuffer.Reset();
		}

		private byte[] ParseSpnegoResponse(byte[] token)
		{
			// Walks fixed child paths of the parsed token: a non-zero integer at the first path
			// raises 202, otherwise the content at child 0/2/0 is parsed again and its third child
			// is returned encoded.
			ExtensionBuilder reader = new ExtensionBuilder(token);
			reader.Parse();
			if (reader.Child(0).Child(0).Child(0).IntValue() != 0)
				throw new ApiException(202, "The target dosen't accept the preferred security mechanism.");
			ExtensionBuilder inner = reader.Child(0).Child(2).Child(0).ContentReader();
			inner.Parse();
			return inner.Child(2).Encoded();
		}

		private byte[] BuildSpnegoToken(byte[] token)
		{
			// Wraps the token in nested tagged containers: an outer one holding an object
			// identifier, then a sequence with a one-entry identifier list, then the token as an
			// octet string. Each Open and OpenSequence is closed in reverse order, and one Close
			// too many or too few would break the nesting.
			ExtensionBuilder writer = new ExtensionBuilder();
			writer.Open(96);
			writer.WriteOid("1.3.6.1.5.5.2");
			writer.Open(160);
			writer.OpenSequence();
			writer.Open(160);
			writer.OpenSequence();
			writer.WriteOid("1.2.840.113554.1.2.2");
			writer.CloseSequence();
			writer.Close();
			writer.Open(162);
			writer.WriteOctetString(token);
			writer.Close();
			writer.CloseSequence();
			writer.Close();
			writer.Close();

			return writer.ToArray();
		}

		public void LogInfo(string message)
		{
			this.Log(message, "Info");
		}

		public virtual void Log(string message, string category)
		{
			this.LogAt(1, message, category);
		}

		public virtual void LogError(string message, string category)
		{
			this.LogAt(3, message, category);
		}

		public virtual void LogVerbose(string message, string category)
		{
			this.LogAt(2, message, category);
		}

		public virtual void LogAt(int level, string message, string category)
		{
			// Levels are 1 info, 2 verbose and 3 error. A message passes only when its level is at
			// most httpLogLevel, so errors appear only at log level 3.
			if (level > this.httpLogLevel)
				return;
			this.FireLog(level, message, category);
		}

		protected internal override void ProcessRawResponse(byte[] data)
		{
			base.ProcessRawResponse(data);
			try
			{
				// Logging runs after base processing and any exception from it is swallowed, so it
				// cannot interrupt response handling.
				if (this.httpLogLevel >= 1)
					this.Log(this.BytesToLogString(data), "FirewallResponse");
			}
			catch (System.Exception)
			{
			}
		}

		private string BytesToLogString(byte[] data)
		{
			System.Text.StringBuilder builder = new System.Text.StringBuilder();
			// Control bytes other than CR and LF appear as "0x" plus hex; every other byte is
			// appended as the char with the same numeric value, so bytes 128 to 255 show as
			// Latin-1 characters.
			for (int i = 0; i < data.Length; i++)
			{
				byte value = data[i];
				if (value < 32 && value != 13 && value != 10)
				{
					builder.Append("0x" + StringUtil2.ToHexPadded(value, 1));
				}
				else
				{
					builder.Append((char)value);
				}
			}
			return builder.ToString();
		}

		public override void NotifyConnectionStatus(string connectionEvent, int statusCode, string description, string detail)
		{
			// This and the event methods below do nothing when eventListener is null.
			if (this.eventListener != null)
				this.eventListener.n(connectionEvent, statusCode, description);
		}

		public override void FireStartTransfer(int direction)
		{
			if (this.eventListener != null)
				this.eventListener.f(direction);
		}

		public virtual void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] data)
		{
			if (this.eventListener != null)
				this.eventListener.v(direction, bytesTransferred, percentDone, data);
		}

		public override void FireEndTransfer(int direction)
		{
			if (this.eventListener != null)
				this.eventListener.C(direction);
		}

		public override void FireError(int errorCode, string description)
		{
			if (this.eventListener != null)
				this.eventListener.b(errorCode, description);
		}

		public void AddHeader(string name, string value)
		{
			// lastCookieIndex -1 means no limit; otherwise it caps the stored entries, e.g. with 2
			// the third header is not stored. An empty name marks a continuation line, which is
			// appended to the last entry, and FireHeader runs for every header whether stored or
			// not.
			if (name.Length == 0 && (this.lastCookieIndex == -1 || this.ExtraHeaders.Count <= this.lastCookieIndex))
			{
				((MetadataEntry)this.ExtraHeaders.Peek()).AppendValue(value); //continuation line
			}
			else if (this.lastCookieIndex == -1 || this.ExtraHeaders.Count < this.lastCookieIndex)
			{
				this.ExtraHeaders.Push(new MetadataEntry(name, value));
			}
			this.FireHeader(name, value);
		}

		public virtual void FireHeader(string name, string value)
		{
			// Headers are not forwarded while LastError is set.
			if (this.eventListener != null && this.LastError == null)
				this.eventListener.q(name, value);
		}
	}
}
