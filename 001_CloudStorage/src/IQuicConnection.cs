using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// What a QUIC connection's TLS 1.3 session (TlsSession) calls on its connection. The async QuicConnection and
	/// the sync QuicConnection2 both give it, so the two share one TLS session and its packet protection.
	/// </summary>
	internal interface IQuicConnection {
		void LogDebug(string message);
		/// <summary>The connection-level window that this side gives the peer (initial_max_data).</summary>
		long GetInitialMaxData();
		/// <summary>The stream-level window that this side gives the peer.</summary>
		long GetStreamWindow();
		string GetRemoteHostName();
		string GetRemoteHost();
		/// <summary>Sends handshake data (null: the ClientHello, built anew) in the packets of the current level.</summary>
		Task SendClientHelloAsync(byte[] handshakeData);
		/// <summary>The client Finished went out: the handshake is complete on this side.</summary>
		Task FinishHandshakeAsync();
		/// <summary>The server certificate, for the SSLServerAuthentication event; accept[0] may be changed.</summary>
		void OnHandshakeData(byte[] data, string label, string name, string value, bool[] accept);
		void OnMessage(string message);
	}

	internal partial class QuicConnection : IQuicConnection {
		string IQuicConnection.GetRemoteHostName() { return GetRemoteHostName(); }
		string IQuicConnection.GetRemoteHost() { return GetRemoteHost(); }
	}
}
