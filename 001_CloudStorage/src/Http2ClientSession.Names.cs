using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The names under which HttpRequestSender drives its HTTP/2 session.</summary>
	internal sealed partial class Http2ClientSession {
		/// <summary>The connection preface and settings have been sent.</summary>
		public bool I() { return HandshakeComplete(); }
		public Task mm() { return StartHandshake(); }
		/// <summary>Ends the session's stream on the way to a disconnect.</summary>
		public async Task mf() {
			if (piH2Conn != null) await piH2Conn.I();
		}
		/// <summary>A new connection (or none kept): the session starts over.</summary>
		public void mk() { Reset(); }
		/// <summary>A request failed: the session starts over.</summary>
		public void mg() { ResetState(); }
		/// <summary>Opens a stream with the request's header list; endStream when no body follows.</summary>
		public Task U(ObjectList2 headers, bool endStream) { return StartSession(headers, endStream); }
		/// <summary>Sends body bytes on the stream; last ends it.</summary>
		public Task H(byte[] data, int offset, int count, bool last) { return SendData(data, offset, count, last); }
		/// <summary>Bytes received on the connection.</summary>
		public Task H(byte[] data, int count, bool isLine) { return WriteFrame(data, count, isLine); }
		/// <summary>The request is complete: flushes the session.</summary>
		public Task mO() { return FlushSession(); }
		/// <summary>The most body bytes sent in one frame (ChunkSize).</summary>
		public int C() { return DefaultFrameSize(); }
		public void x(int size) { DefaultFrameSize(size); }
		/// <summary>The HPACK tables: the encoder's (requests) and the decoder's (responses).</summary>
		public HeaderTable g() { return SendBuffer(); }
		public HeaderTable v() { return ReceiveBuffer(); }
		/// <summary>The header table size (SETTINGS_HEADER_TABLE_SIZE).</summary>
		public int S() { return MaxFrameSize(); }
		public void U(int size) { MaxFrameSize(size); }
		public void T(string message, string type) { Trace(message, type); }
		/// <summary>HTTP2HeadersWithoutIndexing.</summary>
		public string T() { return RemoteHost(); }
		public void g(string value) { RemoteHost(value); }
		/// <summary>HTTP2LocalWindowSize.</summary>
		public int q() { return StreamWindowLimit(); }
		public void b(int value) { StreamWindowLimit(value); }
		/// <summary>HTTP2KeepaliveInterval (seconds).</summary>
		public int b() { return TimeoutSeconds(); }
		public void e(int seconds) { TimeoutSeconds(seconds); }
	}
}
