using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The names under which HttpRequestSender drives its HTTP/3 session, and the QUIC connection it runs on.</summary>
	internal sealed partial class Http3Connection {
		/// <summary>The QUIC connection.</summary>
		private QuicConnection gbs;

		public Task r(bool open) { return InitializeAsync(open); }
		public Task l() { return OpenConnectionAsync(); }
		/// <summary>The remote host's address.</summary>
		public string M() { return GetConnectionInfo(); }
		public Task<ObjectList2> x(string scheme, string method, string path) { return BuildRequestHeadersAsync(scheme, method, path); }
		public long S() { return OpenRequestStream(); }
		public Task I(long streamId, ObjectList2 headers, bool endStream) { return SendHeadersAsync(streamId, headers, endStream); }
		public Task M(long streamId, IAuthMethod body, bool closeBody) { return SendBodyAsync(streamId, body, closeBody); }
		/// <summary>A request failed: the streams of the connection are dropped.</summary>
		public void n() { ResetStreams(); }
		public Task W(long streamId) { return AbandonStreamAsync(streamId); }
		/// <summary>Closes the connection (no keep-alive, or a disconnect).</summary>
		public Task I() { return ShutdownAsync(); }
		public Task J() { return ShutdownAsync(); }
		/// <summary>Http3EnableQUICLogs.</summary>
		public bool e() { return IsKeepAliveEnabled(); }
		public void K(bool value) { SetKeepAliveEnabled(value); }
		/// <summary>The SSLNegotiated* settings of the QUIC connection.</summary>
		public Task<string> D(CommandRequest request) { return ExecuteRequestAsync(request); }
	}
}
