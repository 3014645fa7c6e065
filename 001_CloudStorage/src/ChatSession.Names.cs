using System;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The TCP client's names that HttpRequestSender, TransferBase and OAuthClient call: each one reaches a member
	/// ChatSession holds, or the connection under it (receive modes, TLS, the status-line read).
	/// </summary>
	internal partial class ChatSession {
		/// <summary>The remote host and port of the next connect.</summary>
		public void oA(string host) { SetRemoteHost(host); }
		public void ou(int port) { SetRemotePort(port); }
		/// <summary>The TLS start mode: 1 implicit TLS, 3 none.</summary>
		public void JA(int mode) { SetSslStartMode(mode); }
		public int eJ() { return GetSslStartMode(); }
		/// <summary>Connected (an HTTP/3 request sender is connected through its QUIC session).</summary>
		public bool HasConnection() { return IsConnected(); }
		/// <summary>Connects to the remote host set by oA/ou.</summary>
		public Task p() { return ConnectAsync(remoteHost, remotePort); }
		/// <summary>The remote host's address.</summary>
		public string tu() { return connection.GetHost(); }
		/// <summary>Waits for and handles the next event of the connection.</summary>
		public Task HandleNextEventAsync() { return ProcessEventsAsync(); }
		/// <summary>Data in is accepted (true) or held (false).</summary>
		public Task AcceptDataAsync(bool accept) { return SetFlagAsync(accept); }
		public bool IsAcceptingData() { return flagValue; }
		/// <summary>Line mode and its terminator.</summary>
		public void JB(bool lineMode) { SetLineMode(lineMode); }
		public void oE(byte[] terminator) { SetLineTerminator(terminator); }
		/// <summary>The most bytes delivered at once.</summary>
		public int GetMaxDeliverySize() { return limit > 0 ? limit : 65536; }
		public void oS(int size) { SetBufferSize(size); }
		/// <summary>Sends bytes; mode 1 protocol text, 2 body data.</summary>
		public Task SendWholeAsync(byte[] data, int mode) { return J(data, 0, data == null ? 0 : data.Length, mode); }
		/// <summary>Closes the connection (forced: waits until it is down).</summary>
		public Task CloseSessionAsync(bool graceful, bool forced) { return CloseAsync(graceful, forced); }
		/// <summary>The hosts reached without the proxy.</summary>
		public string ek() { return GetProxySettings(); }
		/// <summary>The TLS options (bit 4: no ALPN).</summary>
		public int SslOptions { get { return GetSslOptions(); } set { SetSslOptions(value); } }
		/// <summary>Reads the next line (line mode) itself instead of handing it to the listener: waits for it, keeps
		/// it as h and returns it; what follows is held until data in is accepted again (AcceptDataAsync(true)).</summary>
		public async Task<string> I(int timeout, string context) {
			receiveBuffer.Clear();
			lineWanted = true;
			try {
				await SetFlagAsync(true);
				while (lineWanted && HasConnection()) await ProcessEventsAsync();
			}
			finally {
				lineWanted = false;
			}
			string line = receiveBuffer.ReadText();
			receiveBuffer.Clear();
			g(line);
			return line;
		}
		private volatile bool lineWanted;

		/// <summary>Takes data in for I(): true when a line was wanted; the data that follows is held.</summary>
		private bool TakeWantedLine(byte[] data) {
			if (!lineWanted) return false;
			receiveBuffer.Add(data);
			flagValue = false;
			AsyncHelper.RunSync(connection.SetFlagAsync(false));
			lineWanted = false;
			return true;
		}
		/// <summary>The connection: its receive modes (yV receiving, yu byte count), a() waits for the writes, and
		/// the queue streams send and pump through it.</summary>
		internal ConnectionBase Connection { get { return connection; } }
		/// <summary>Data in comes in the connection's receive buffer itself, of which validByteCount bytes are valid.</summary>
		internal bool dataInBuffer;
		/// <summary>The valid bytes of the last data in.</summary>
		internal int validByteCount;
		/// <summary>The host that Negotiate (Kerberos) authenticates to ("": the server's host).</summary>
		internal string bjj = "";
		/// <summary>The system's proxy list ("host:port" or "http=host:port;https=host:port"): Windows' Internet
		/// Settings when the proxy is on there, else empty.</summary>
		internal string SystemProxyList {
			get {
				try {
					using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings")) {
						if (key == null || !(key.GetValue("ProxyEnable") is int) || (int)key.GetValue("ProxyEnable") == 0) return "";
						return key.GetValue("ProxyServer") as string ?? "";
					}
				}
				catch (Exception) {
					return "";
				}
			}
		}
		/// <summary>TLS starts when the connection is up (implicit TLS, not through a firewall tunnel).</summary>
		internal bool StartsTls() { return GetSslStartMode() == 1 && !UseFirewall(); }
		/// <summary>The server's certificate: accepted when the platform finds no fault or it is the one set to be
		/// accepted; the SSLServerAuthentication event may change that.</summary>
		internal bool AcceptServerCertificate(System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Net.Security.SslPolicyErrors errors) {
			byte[] encoded = certificate.GetRawCertData();
			sslServerCertEncoded = encoded;
			CertificateHandle accept = GetSSLAcceptServerCert();
			bool[] accepted = { errors == System.Net.Security.SslPolicyErrors.None || (accept != null && Convert.ToBase64String(accept.Encoded()) == Convert.ToBase64String(encoded)) };
			FireSSLServerAuthentication(encoded, certificate.Subject, certificate.Issuer, errors == System.Net.Security.SslPolicyErrors.None ? "OK" : errors.ToString(), accepted);
			return accepted[0];
		}
		/// <summary>The error kept from the last operation (D), which v() throws.</summary>
		public ApiException LastError { get { return base.awo as ApiException; } }
	}
}
