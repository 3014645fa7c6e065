using System;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The TCP client's names that HttpRequestSender, TransferBase and OAuthClient call (part AH's list for part AB):
	/// each one reaches a member ChatSession holds. Out of the build with HttpRequestSender; part AB may declare the
	/// same names in its own files, and then they go from here (en, eo, eh, h went with part AB's commit 7452a10).
	/// Still wanted from the session for HTTP: the events going to the session itself when it listens (FormUploader
	/// implements IListener and hands them on to its owner: `bje = this as IListener ?? owner as IListener`), and a
	/// byte-count receive mode (deliver at most n bytes, keep the rest for the next mode), which the body and chunk
	/// reads switch to.
	/// </summary>
	internal partial class ChatSession {
		/// <summary>The remote host and port of the next connect.</summary>
		public void oA(string host) { SetRemoteHost(host); }
		public void ou(int port) { SetRemotePort(port); }
		/// <summary>The TLS start mode: 1 implicit TLS, 3 none.</summary>
		public void JA(int mode) { SetSslStartMode(mode); }
		public int eJ() { return GetSslStartMode(); }
		/// <summary>Connected.</summary>
		public bool Am() { return connectionState == 2; }
		/// <summary>Connects to the remote host set by oA/ou.</summary>
		public Task p() { return ConnectAsync(remoteHost, remotePort); }
		/// <summary>The remote host's address.</summary>
		public string tu() { return connection.GetHost(); }
		/// <summary>Waits for and handles the next event of the connection.</summary>
		public Task k() { return ProcessEventsAsync(); }
		/// <summary>Data in is accepted (true) or held (false).</summary>
		public Task oh(bool accept) { return SetFlagAsync(accept); }
		public bool QC() { return flagValue; }
		/// <summary>Line mode and its terminator.</summary>
		public void JB(bool lineMode) { SetLineMode(lineMode); }
		public void oE(byte[] terminator) { SetLineTerminator(terminator); }
		/// <summary>The most bytes delivered at once.</summary>
		public int QP() { return limit > 0 ? limit : 65536; }
		public void oS(int size) { SetBufferSize(size); }
		/// <summary>Sends bytes; mode 1 protocol text, 2 body data.</summary>
		public Task d(byte[] data, int mode) { return J(data, 0, data == null ? 0 : data.Length, mode); }
		/// <summary>Closes the connection (forced: waits until it is down).</summary>
		public Task f(bool graceful, bool forced) { return CloseAsync(graceful, forced); }
		/// <summary>The hosts reached without the proxy.</summary>
		public string ek() { return GetProxySettings(); }
		/// <summary>The TLS options (bit 4: no ALPN).</summary>
		public int aws { get { return GetSslOptions(); } set { SetSslOptions(value); } }
		/// <summary>Reads the next line (line mode): waits for it, keeps it as h and returns it.</summary>
		public async Task<string> I(int timeout, string context) {
			receiveBuffer.Clear();
			while (receiveBuffer.GetLength() == 0 && Am()) await ProcessEventsAsync();
			string line = receiveBuffer.ReadText();
			receiveBuffer.Clear();
			g(line);
			return line;
		}
		/// <summary>The error kept from the last operation.</summary>
		public ApiException awo { get { return lastError as ApiException; } }
	}
}
