using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The events of a QUIC connection that its owner (the HTTP/3 session) takes.</summary>
	internal interface IQuicEventSink {
		void WriteQuicLog(int level, string message, string type);
		void OnStreamCreated(long streamId);
		void OnStreamClosed(long streamId);
		Task ProcessStreamDataAsync(long streamId, byte[] data, int offset, int length);
		void FireSSLStatus(string message);
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		/// <summary>The connection is up (code 0, "OK").</summary>
		Task SendGoAwayAsync(int code, string description);
		void ReportMessage(string text, int code, string description);
		/// <summary>The connection is down, with the close's code and reason.</summary>
		Task CloseWithErrorAsync(int code, string description);
		void RaiseError(int code, string description);
	}

	/// <summary>The client QUIC connection as the HTTP/3 session drives it: its events go to the session.</summary>
	internal partial class QuicConnection {
		private IQuicEventSink sink;

		public QuicConnection(IQuicEventSink owner, object asyncObject) : this(owner, asyncObject, null) {
			sink = owner;
		}

		/// <summary>True while connected.</summary>
		public bool p() { return IsConnected(); }
		/// <summary>The ALPN protocol the TLS handshake offers.</summary>
		public void p(string protocol) { tls.Alpn = protocol; }
		/// <summary>The charset of the text sent on streams.</summary>
		public string asv { get { return C(); } set { e(value); } }
		/// <summary>Connects to host:port.</summary>
		public Task r(string host, int port) { return ConnectAsync(host, port); }
		/// <summary>Opens a unidirectional stream.</summary>
		public long I() { return OpenUnidirectionalStream(); }
		/// <summary>Opens a request stream (bidirectional by UseBidirectionalStream).</summary>
		public long U() { return OpenStreamByConfig(); }
		public Task E(long streamId, byte[] data, int offset, int length) { return SendDataAsync(streamId, data, offset, length); }
		public Task C(long streamId, byte[] data, int offset, int length, bool fin) { return SendStreamAsync(streamId, data, offset, length, fin); }
		/// <summary>Sends without waiting for the stream to drain.</summary>
		public Task e(long streamId, byte[] data, int offset, int length, bool fin) { return SendStreamSegmentAsync(streamId, data, offset, length, fin); }
		/// <summary>Closes a stream with an application error code.</summary>
		public Task D(long streamId, long code) { return CloseStreamAsync(streamId, code); }
		/// <summary>The connection's initial receive window (initial_max_data that this side gives).</summary>
		public long GetInitialMaxData() { return initialMaxData; }
		/// <summary>The open streams.</summary>
		public ObjectList2 J() { return GetStreamList(); }
	}
}
