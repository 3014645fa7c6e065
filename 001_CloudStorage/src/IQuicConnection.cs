using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// What a QUIC connection's TLS 1.3 session (TlsSession), streams, flow control, ack and loss tracking call on
	/// their connection. The async QuicConnection and the sync QuicConnection2 both give it, so the two share them.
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

		bool ShouldLogCongestion();
		bool ShouldLogFlowControl();
		bool ShouldLogRtt();
		bool ShouldLogLoss();
		bool ShouldLogReceived();
		bool IsClient();
		int GetAckDelayExponent();
		long GetMaxWindow();
		bool IsAppDataReady();
		bool IsOneRttKeyReady();
		TlsSession GetTls();
		RttEstimator GetRttEstimator();
		ConnectionFlowController GetFlowController();
		TransportParameters GetPeerParameters();
		/// <summary>A packet was sent (its bytes go in flight).</summary>
		void OnPacketAcked(SentPacketInfo info);
		/// <summary>A packet leaves loss tracking without an ack (its bytes leave the flight).</summary>
		void OnPacketRemoved(SentPacketInfo info);
		void ProcessAckedPackets(ObjectList2 ackedPackets);
		void ProcessLostPackets(ObjectList2 lostPackets);
		/// <summary>Asks the sender for a send in a packet number space (a PTO probe when isPto).</summary>
		void SetPtoState(int space, bool isPto);
		/// <summary>Queues a MAX_DATA (forStream false) or MAX_STREAM_DATA frame.</summary>
		void QueueFlowControlUpdate(bool forStream, long streamId);
		void OnStreamCreated(long streamId);
	}

	internal partial class QuicConnection : IQuicConnection {
		string IQuicConnection.GetRemoteHostName() { return GetRemoteHostName(); }
		string IQuicConnection.GetRemoteHost() { return GetRemoteHost(); }
		bool IQuicConnection.IsClient() { return IsClient(); }
		void IQuicConnection.OnPacketRemoved(SentPacketInfo info) { OnPacketRemoved(info); }
	}
}
