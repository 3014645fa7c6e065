using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The names the HTTP/3 session calls.</summary>
	internal partial class HttpRequestSender {
		/// <summary>A response event: 0 a header pair, 1 the end of the headers, 2 body bytes, 3 the end.</summary>
		internal async Task r(int phase, object input) {
			await SendCommandAsync(phase, input);
			WakeEventPump();
		}
		internal void g(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept); }
		/// <summary>The QUIC connection is up (s: down, in HttpRequestSender.Names.cs).</summary>
		internal Task u(int code, string description) {
			NotifyConnectionStatus("Connected", code, description, "");
			return Task.FromResult(0);
		}
		internal void G(string connectionEvent, int code, string description, string detail) { NotifyConnectionStatus(connectionEvent, code, description, detail); }
	}
}
