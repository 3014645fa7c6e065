using System;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace CloudStorage {
	// The other half of the TCP client (ChatSession.cs, .2 and .3 hold its steps):
	// its state, the connection under it, the firewall tunnel settings, the event pump that the
	// forced connect and close wait in, and the names under which .3 and the subclasses reach it.
	internal partial class ChatSession {
		/// <summary>Receives the events of a session (the owning component hands itself in).</summary>
		internal interface IListener {
			/// <summary>Connected: 0 and "OK", or the error.</summary>
			void n(int code, string description);
			/// <summary>Disconnected: 0 and "OK", or the error.</summary>
			void C(int code, string description);
			/// <summary>Ready to send.</summary>
			void u();
			/// <summary>Data in (a line without its terminator in line mode).</summary>
			void q(byte[] data, bool endOfLine);
			void Log(int level, string message, string logType);
		}

		private readonly ConnectionBase connection;
		/// <summary>0 closed, 1 connecting, 2 connected, 3 closing.</summary>
		private int connectionState;
		private int connectMode;
		private int firewallState;
		private bool keepProcessing;
		private int pendingCount;
		private string remoteHost = "";
		private int remotePort;
		private string lastReply = "";
		private string charset = "utf-8";
		private int timeout = 60;
		private int connectTimeout;
		private long timerStart;
		private bool timerEnabled;
		private bool timeoutExpired;
		private bool countBytesSent;
		private long bytesSent;
		private int bytesReceived;
		private int contentLength;
		private bool chunked;
		private bool flagValue = true;
		private bool autoCloseStreams = true;
		private bool bypassFirewall = true;
		private bool savedLineMode;
		private byte[] savedLineTerminator = CharsetHolder.Empty;
		private byte[] customHeaderBytes = CharsetHolder.Empty;
		private string customHeaders = "";
		private byte[] statusLine;
		private byte[] pendingData = CharsetHolder.Empty;
		private int sequence;
		private int limit = 65536;
		private int bufferSize;
		private IAuthMethod currentStream;
		private readonly ByteQueue lineBuffer = new ByteQueue();
		private readonly ByteQueue responseBuffer = new ByteQueue();
		private readonly ByteQueue receiveBuffer = new ByteQueue();
		private readonly DigestView digestAuth = new DigestView();
		private FirewallView firewallView;
		private Exception lastError;
		private readonly SemaphoreSlim events = new SemaphoreSlim(0);
		private readonly IListener sessionListener;
		/// <summary>The synchronization context that connected; events from another one are posted to it.</summary>
		private object syncContext;
		private readonly EventPoster eventPoster;
		/// <summary>The firewall (proxy tunnel) settings; HttpRequestSender sets them from its proxy.</summary>
		internal FirewallData firewallData = new FirewallData();
		/// <summary>The state after the last connection event.</summary>
		internal int biq;

		// The short names of the connection state, the stream flag, the connect timeout and the last reply.
		internal int U { get { return connectionState; } set { connectionState = value; } }
		internal bool AutoCloseStreams { get { return autoCloseStreams; } set { autoCloseStreams = value; } }
		public int n() { return connectTimeout; }
		public void g(string reply) { lastReply = reply ?? ""; }
		public string GetLastReply() { return lastReply; }

		private FirewallView firewall {
			get {
				if (firewallData == null) return null;
				if (firewallView == null || firewallView.Data != firewallData) firewallView = new FirewallView(firewallData, this);
				return firewallView;
			}
		}

		// Settings of the remote end and the session.
		public string GetRemoteHost() { return remoteHost; }
		public void SetRemoteHost(string host) { remoteHost = host ?? ""; }
		public int GetRemotePort() { return remotePort; }
		public void SetRemotePort(int port) { remotePort = port; }
		public void SetConnectTimeout(int seconds) { connectTimeout = seconds; }
		public bool GetLineMode() { return connection.GetLineMode(); }
		public void SetLineMode(bool value) { connection.SetLineMode(value); }
		public void SetLineTerminator(byte[] value) { connection.SetLineTerminator(value); }
		public void SetCustomHeaders(string headers, byte[] bytes) {
			customHeaders = headers ?? "";
			customHeaderBytes = bytes ?? CharsetHolder.Empty;
		}
		public int GetBufferSize() { return bufferSize; }
		public void SetBufferSize(int size) { bufferSize = size; }
		private string GetCustomHeaders() { return customHeaders; }
		private string GetTargetHost() { return remoteHost; }
		private int GetTargetPort() { return remotePort; }

		/// <summary>Opens the connection to the remote host and waits until it is up (or fails).</summary>
		public async Task ConnectAsync(string host, int port) {
			remoteHost = host ?? "";
			remotePort = port;
			await ChangeStateAsync(true, true);
			if (connectionState != 2) throw lastError as ApiException ?? new ApiException(101, "Cannot connect to " + remoteHost + ":" + remotePort + ".");
		}

		/// <summary>Sends text (in the session's charset) or bytes.</summary>
		public Task SendTextAsync(string text) { return SendDataAsync(awn.Encode(text), 0, awn.Encode(text).Length, 1); }
		public Task SendBytesAsync(byte[] data) { return SendDataAsync(data, 0, data.Length, 2); }
		/// <summary>Sends part of data; option 1 is protocol text, 2 body data.</summary>
		public Task J(byte[] data, int offset, int count, int option) { return SendDataAsync(data, offset, count, option); }

		protected internal override async Task<string> ExecuteCommandAsync(CommandRequest request) {
			return await GetOptionAsync(request);
		}

		public virtual void FireLog(int level, string message, string logType) {
			if (sessionListener != null) sessionListener.Log(level, message, logType);
		}

		// Events of the connection (on its threads): they change the state and wake the waiting pump.
		internal void OnTransportConnected(ApiException error) {
			if (error == null && UseFirewall() && firewallState != 6) {
				AsyncHelper.RunSync(BeginFirewallAsync(CharsetHolder.Empty, 0, 0, true));
			}
			else {
				if (error != null) lastError = error;
				AsyncHelper.RunSync(OnConnectedAsync(error));
				NotifyConnectionStatus("Connected", error == null ? 0 : error.GetCode(), error == null ? "OK" : error.GetMessage(), remoteHost + ":" + remotePort);
			}
			events.Release();
		}

		internal void OnTransportClosed(ApiException error) {
			AsyncHelper.RunSync(OnDisconnectedAsync(error ?? (lastError as ApiException)));
			lastError = null;
			events.Release();
		}

		/// <summary>Data in of which count bytes are valid (validByteCount); the buffer may be longer when dataInBuffer is set.</summary>
		internal void DeliverData(byte[] data, int count) {
			validByteCount = count;
			DeliverData(data);
			events.Release();
		}

		/// <summary>Data in: while a tunnel is negotiated it goes to the firewall reader, else to the listener.</summary>
		internal void DeliverData(byte[] data) {
			if (firewallState == 1 || firewallState == 2 || firewallState == 3 || firewallState == 5 || firewallState == 7) {
				ProcessRawResponse(data);
				try {
					AsyncHelper.RunSync(ReadResponseAsync(data, true));
				}
				catch (ApiException ex) {
					lastError = ex;
					AsyncHelper.RunSync(connection.ChangeStateAsync(false, false));
				}
				return;
			}
			if (firewallState == 8) {
				ProcessRawResponse(data);
				try {
					AsyncHelper.RunSync(ReadFirewallResponseAsync(data, connection.GetLineMode()));
				}
				catch (ApiException ex) {
					lastError = ex;
					AsyncHelper.RunSync(connection.ChangeStateAsync(false, false));
				}
				return;
			}
			bytesReceived += data.Length;
			if (TakeWantedLine(data)) return;
			AsyncHelper.RunSync(SendBytesAsync(data, connection.GetLineMode()));
		}

		/// <summary>Waits for the next event of the connection; a timeout interrupts and fails.</summary>
		private async Task ProcessEventsAsync() {
			int wait = timeout > 0 ? timeout * 1000 : 50;
			if (timerEnabled && timeout > 0) {
				long left = timerStart + timeout * 1000L - MonotonicClock.NowMilliseconds();
				if (left <= 0) {
					timeoutExpired = true;
					Interrupt();
					throw new ApiException(301, "Timeout.");
				}
				wait = (int)Math.Min(wait, left);
			}
			if (IsInterrupted()) {
				await base.CloseAsync();
				throw new ApiException(302, "Interrupted.");
			}
			await events.WaitAsync(Math.Max(1, wait));
		}

		private async Task HandleErrorAsync(ApiException error) {
			await OnDisconnectedAsync(error);
		}

		private void OnDisconnected() {
			NotifyConnectionStatus("Disconnected", lastError is ApiException ? ((ApiException)lastError).GetCode() : 0, lastError == null ? "OK" : lastError.Message, remoteHost + ":" + remotePort);
		}

		internal override async Task CloseAsync() {
			await CloseAsync(false, true);
			await base.CloseAsync();
		}

		/// <summary>Closes the connection; forced waits until it is down.</summary>
		private async Task CloseAsync(bool graceful, bool forced) {
			if (connectionState == 0) return;
			connectionState = 3;
			await connection.ChangeStateAsync(false, forced);
		}

		private void PrepareConnection() {
			if (remoteHost.Length == 0) throw new ApiException(1100, "No remote host is specified.");
			if (remotePort <= 0 || remotePort > 65535) throw new ApiException(1101, "The remote port is not valid.");
			firewallState = firewallData != null && firewallData.GetFirewallKind() != 0 ? 0 : 6;
			lastError = null;
			bytesReceived = 0;
		}

		private void StartTimer() {
			timerStart = MonotonicClock.NowMilliseconds();
			timerEnabled = true;
			timeoutExpired = false;
		}

		private void StopTimer() {
			timerStart = 0L;
			timerEnabled = false;
		}

		private void SetLastError(Exception error) { lastError = error; }

		/// <summary>True when the connection is up and nothing waits to be sent.</summary>
		private bool IsReady() { return connectionState == 2 && pendingData.Length == 0; }
		internal bool Qm() { return IsReady(); }

		private void SetData(byte[] data) { pendingData = data ?? CharsetHolder.Empty; }
		private void SetSequence(int value) { sequence = value; }
		private void SetFlagValue(bool value) { flagValue = value; }

		/// <summary>Sends what waits (forced: even when the connection reported it was not ready), then
		/// tells the listener the session is ready to send.</summary>
		private async Task RefreshAsync(bool forced) {
			if (connectionState != 2) return;
			if (pendingData.Length > 0 && (forced || !connection.IsBusy())) {
				byte[] data = pendingData;
				pendingData = CharsetHolder.Empty;
				await SendDataAsync(data, 0, data.Length, sequence == 0 ? 2 : sequence);
			}
			await SetFlagAsync(flagValue);
			if (IsReady()) await NotifyUpdateAsync();
		}

		/// <summary>Sends data in chunks of at most the line limit, timing the send.</summary>
		private async Task SendDataAsync(byte[] data, int offset, int count, int option) {
			await SendCoreAsync(data, offset, count, timeout, limit > 0 ? limit : 65536);
		}

		private async Task SendCoreAsync(byte[] data, int offset, int count, int seconds, int maxChunk) {
			if (data == null || count == 0) return;
			bool timed = seconds > 0 && timerStart == 0L;
			if (timed) StartTimer();
			try {
				Task send = WriteChunksAsync(data, offset, count, 2, maxChunk);
				if (seconds > 0 && await Task.WhenAny(send, Task.Delay(seconds * 1000)) != send) {
					timeoutExpired = true;
					throw new ApiException(301, "Timeout.");
				}
				await send;
			}
			finally {
				if (timed) StopTimer();
			}
		}

		private Task WriteAsync(byte[] data) { return connection.WriteAsync(data, 0, data.Length); }

		// The firewall: its use, its detection from the environment and the tunnel request.
		private bool UsesDirectConnection() { return firewallData == null || (firewallData.GetFirewallKind() == 0 && !firewallData.IsAutoDetect()); }

		private bool UseFirewall() { return firewall != null && firewall.Enabled && firewallData.GetFirewallKind() != 0 && firewallData.GetHost().Length > 0; }

		/// <summary>The hosts reached without the firewall (no_proxy).</summary>
		private string GetProxySettings() { return Environment.GetEnvironmentVariable("no_proxy") ?? Environment.GetEnvironmentVariable("NO_PROXY") ?? ""; }

		/// <summary>Takes the tunnel proxy from https_proxy or http_proxy ("http://host:port").</summary>
		private void DetectFirewall() {
			string proxy = Environment.GetEnvironmentVariable("https_proxy") ?? Environment.GetEnvironmentVariable("http_proxy") ?? "";
			string host = "";
			int port = -1;
			ParseProxyUrl(proxy, ref host, ref port);
			if (host.Length == 0) {
				firewallData.SetFirewallType(0);
				return;
			}
			firewallData.SetFirewallType(1);
			firewallData.SetHost(host);
			firewallData.SetPort(port > 0 ? port : 80);
		}

		/// <summary>True when a proxy can be taken from the environment.</summary>
		internal static bool tV() { return (Environment.GetEnvironmentVariable("https_proxy") ?? Environment.GetEnvironmentVariable("http_proxy") ?? "").Length > 0; }

		/// <summary>The proxy host and port for a URL, from the environment.</summary>
		internal static void v(string url, ref string host, ref int port) {
			bool https = (url ?? "").StartsWith("https", StringComparison.OrdinalIgnoreCase);
			string proxy = (https ? Environment.GetEnvironmentVariable("https_proxy") : null) ?? Environment.GetEnvironmentVariable("http_proxy") ?? "";
			ParseProxyUrl(proxy, ref host, ref port);
		}

		private static void ParseProxyUrl(string proxy, ref string host, ref int port) {
			if (string.IsNullOrEmpty(proxy)) return;
			Uri uri;
			if (!Uri.TryCreate(proxy.Contains("://") ? proxy : "http://" + proxy, UriKind.Absolute, out uri)) return;
			host = uri.Host;
			port = uri.Port;
		}

		/// <summary>
		/// Starts the tunnel once the connection to the firewall is up: type 1 sends a CONNECT (with
		/// Basic credentials) and reads its status line in line mode; a digest challenge is answered.
		/// </summary>
		private async Task BeginFirewallAsync(byte[] data, int offset, int count, bool start) {
			if (!start || firewallData == null) return;
			savedLineMode = connection.GetLineMode();
			savedLineTerminator = connection.GetLineTerminator();
			connection.SetLineMode(true);
			connection.SetLineTerminator(CharsetHolder.Empty);
			statusLine = null;
			lineBuffer.Clear();
			responseBuffer.Clear();
			chunked = false;
			if (GetAuthScheme() == "Digest") {
				await SendHostConnectAsync();
			}
			else {
				firewallState = 8;
				await SendConnectRequestAsync();
			}
		}

		/// <summary>The tunnel is open: the saved line settings return and the session is connected.</summary>
		private async Task CompleteTunnelAsync() {
			firewallState = 6;
			connection.SetLineMode(savedLineMode);
			connection.SetLineTerminator(savedLineTerminator);
			await OnConnectedAsync(null);
			NotifyConnectionStatus("Connected", 0, "OK", remoteHost + ":" + remotePort + " through " + firewallData.GetHost());
		}

		private Task OpenConnectionAsync(int index) {
			firewallState = 0;
			return connection.ChangeStateAsync(true, index != 0);
		}

		/// <summary>The firewall's authorization scheme: Digest once a digest challenge was read, else Basic.</summary>
		private string GetAuthScheme() { return digestAuth.HasChallenge ? "Digest" : "Basic"; }

		private string GetAuthInfo() { return "Authenticating with " + GetAuthScheme() + (firewallData == null || firewallData.GetUser().Length == 0 ? "." : " as " + firewallData.GetUser() + "."); }

		/// <summary>The Proxy-Authorization value (without the scheme) for a CONNECT to the target.</summary>
		private string BuildAuthorization(string scheme, string user, string password, string target, string body) {
			if (scheme == "Digest") {
				digestAuth.SetCredentials(user, password);
				digestAuth.Compute("CONNECT", target + ":" + remotePort, StringUtil2.GetBytes(body));
				string value = digestAuth.GetAuthorization();
				return value.StartsWith("Digest ", StringComparison.Ordinal) ? value.Substring(7) : value;
			}
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
		}

		/// <summary>The firewall settings under the names the connect and tunnel steps use.</summary>
		private sealed class FirewallView {
			public readonly FirewallData Data;
			private readonly ChatSession session;
			public bool Enabled = true;

			public FirewallView(FirewallData data, ChatSession session) {
				Data = data;
				this.session = session;
			}

			public bool IsAutoDetect() { return Data.IsAutoDetect(); }
			public bool HasHost() { return Data.GetHost().Length > 0; }
			public void SetType(int type) { Data.SetFirewallType(type); }
			public void SetEnabled(bool value) {
				Enabled = value;
				Data.SetEnabled(value);
			}
			public string GetHost() { return Data.GetHost(); }
			public int GetPort() { return Data.GetPort(); }
			public string GetUser() { return Data.GetUser(); }
			public string GetPassword() { return Data.GetPassword(); }
			/// <summary>"user:password" in base64, or "" without a user.</summary>
			public string GetBasicCredentials() { return Data.GetUser().Length == 0 ? "" : Convert.ToBase64String(Encoding.UTF8.GetBytes(Data.GetUser() + ":" + Data.GetPassword())); }
			/// <summary>The request URI of a CONNECT: the target's host and port.</summary>
			public string GetRequestUri() { return session.GetTargetHost() + ":" + session.GetTargetPort(); }
		}

		/// <summary>Digest authentication under the names the tunnel steps use.</summary>
		private sealed class DigestView {
			private readonly DigestAuth digest = new DigestAuth();
			public bool HasChallenge;

			public void ParseChallenge(string header) {
				digest.ReadChallenge(header);
				HasChallenge = true;
			}
			public void SetCredentials(string user, string password) { digest.SetCredentials(user, password); }
			public void Compute(string method, string uri, byte[] body) { digest.BuildAuthorization(method, uri, body); }
			public string GetAuthorization() { return digest.GetAuthorization(); }
		}

		/// <summary>Bytes collected from the connection: status lines, headers and data.</summary>
		private sealed class ByteQueue {
			private readonly ByteBuffer3 data = new ByteBuffer3();

			public void Add(byte[] bytes) { data.Put(bytes); }
			public void Append(byte[] bytes, int offset, int count) { data.Append(bytes, offset, count); }
			public int GetLength() { return data.GetCount(); }
			public byte ByteAt(int index) { return data.GetByteAt(index); }
			public byte[] ToArray(int offset, int count) { return StringUtil2.CopyOf(data.ToArray(), offset, count); }
			/// <summary>The collected bytes as text (one char a byte), without a trailing CR.</summary>
			public string ReadText() {
				string text = data.ToRawString();
				return text.EndsWith("\r", StringComparison.Ordinal) ? text.Substring(0, text.Length - 1) : text;
			}
			public void Clear() { data.Reset(); }
			public void Reset() { data.Reset(); }
		}

		/// <summary>Posts connection events that arrive on another synchronization context to the one that connected.</summary>
		private sealed class EventPoster {
			private readonly ChatSession session;

			public EventPoster(ChatSession session) { this.session = session; }

			public void U(ApiException error) { Post(() => session.OnConnectedAsync(error)); }
			public void b(ApiException error) { Post(() => session.OnDisconnectedAsync(error)); }

			private void Post(Func<Task> step) {
				SynchronizationContext context = session.syncContext as SynchronizationContext;
				if (context == null) AsyncHelper.RunSync(step());
				else context.Post(state => AsyncHelper.RunSync(step()), null);
			}
		}

		/// <summary>Wakes the pump after an event was posted.</summary>
		private void Xo() { events.Release(); }

		/// <summary>Logs a connection message with its error.</summary>
		private void T(string message, ApiException error) {
			FireLog(error == null ? 2 : 1, error == null ? message : message + " " + error.GetMessage(), "Info");
		}
	}
}

namespace CloudStorage {
	// The listener's view of the session (ListenerBase): local host, IP version, TLS server settings.
	internal partial class ChatSession {
		/// <summary>The local host a server binds to.</summary>
		protected internal string LocalHostValue = "";
		/// <summary>Signalled when a server starts or stops listening.</summary>
		protected internal readonly object ListenSignal = new object();
		private int ipVersion;
		private int sslStartMode = 3;
		private int sslOptions;
		private string sslCharset = "";

		/// <summary>0 IPv4, 1 IPv6, 2 both.</summary>
		public int GetIPVersion() { return ipVersion; }
		public void SetIPVersion(int value) { ipVersion = value; }
		protected internal bool UseIPv6() { return ipVersion == 1 || ipVersion == 2; }
		/// <summary>0 automatic, 1 implicit, 2 explicit, 3 none.</summary>
		public int GetSslStartMode() { return sslStartMode; }
		public void SetSslStartMode(int value) { sslStartMode = value; }
		public int GetSslOptions() { return sslOptions; }
		public void SetSslOptions(int value) { sslOptions = value; }
		protected internal CertificateHandle GetSslCertificate() { return GetSSLCert(); }
		/// <summary>Keeps the charset and options that the TLS of accepted connections uses.</summary>
		protected internal void ApplySslSettings(string charsetName, int options) {
			sslCharset = charsetName ?? "";
			sslOptions = options;
		}
		public string GetSslCharset() { return sslCharset; }
		/// <summary>Starts a listen from a clean state: no error of an earlier one is left pending.</summary>
		protected internal void InitializeSettings() {
			lastError = null;
			SetPendingError(null);
		}
		protected internal void ReportException(Exception error) {
			FireLog(1, "Exception: " + error, "Error");
		}
	}
}

namespace CloudStorage {
	// The short names under which the HTTP stack (HttpRequestSender, TransferBase) reads the session.
	internal partial class ChatSession {
		private string servicePrincipalName = "";
		private string alpnProtocols = "";

		/// <summary>The last reply line from the remote end (the status line of a response).</summary>
		internal string h { get { return lastReply; } set { lastReply = value ?? ""; } }
		/// <summary>The streams handed to a transfer are closed when it ends.</summary>
		internal bool eo() { return autoCloseStreams; }
		/// <summary>The connection uses TLS (SSLStartMode is not "none").</summary>
		internal bool UsesTls() { return sslStartMode != 3; }
		/// <summary>The protocols that the TLS handshake agreed on (ALPN), comma-separated.</summary>
		internal string b() { return alpnProtocols; }
		internal void SetAlpnProtocols(string value) { alpnProtocols = value ?? ""; }
		/// <summary>The service principal name for Negotiate authentication ("" when none is set).</summary>
		internal string eG() { return servicePrincipalName; }
		internal void SetServicePrincipalName(string value) { servicePrincipalName = value ?? ""; }
		/// <summary>What the session authenticates with, for the log.</summary>
		internal string DescribeAuthentication() { return GetAuthInfo(); }
		/// <summary>Sends what waits and reports the session ready (a kept-alive connection between requests).</summary>
		internal Task eh() { return WaitReadyAsync(); }
	}
}
