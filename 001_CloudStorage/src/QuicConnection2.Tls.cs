using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>QuicConnection2 as the connection of the shared TLS session, streams, flow control and recovery
	/// (IQuicConnection): their calls go to the sync connection's own methods, which finish before the returned task.</summary>
	internal partial class QuicConnection2 : IQuicConnection {
		public long GetInitialMaxData() { return defaultStreamWindow; }
		long IQuicConnection.GetStreamWindow() { return GetStreamReceiveWindow(); }
		string IQuicConnection.GetRemoteHostName() { return GetRemoteHostName(); }
		string IQuicConnection.GetRemoteHost() { return GetRemoteHost(); }
		Task IQuicConnection.SendClientHelloAsync(byte[] handshakeData) {
			SendHandshakeData(handshakeData);
			return Task.FromResult(0);
		}
		Task IQuicConnection.FinishHandshakeAsync() {
			OnHandshakeConfirmed();
			return Task.FromResult(0);
		}
		void IQuicConnection.OnHandshakeData(byte[] data, string label, string name, string value, bool[] accept) {
			OnServerAuthentication(data, label, name, value, accept);
		}
		void IQuicConnection.OnMessage(string message) { OnDebugMessage(message); }

		bool IQuicConnection.ShouldLogCongestion() { return IsCongestionLogEnabled(); }
		bool IQuicConnection.ShouldLogFlowControl() { return IsFlowLogEnabled(); }
		bool IQuicConnection.ShouldLogRtt() { return IsRttLogEnabled(); }
		bool IQuicConnection.ShouldLogLoss() { return IsLossLogEnabled(); }
		bool IQuicConnection.ShouldLogReceived() { return IsReceivedLogEnabled(); }
		bool IQuicConnection.IsClient() { return IsClient(); }
		int IQuicConnection.GetAckDelayExponent() { return GetAckDelayExponent(); }
		long IQuicConnection.GetMaxWindow() { return GetConnectionReceiveWindow(); }
		bool IQuicConnection.IsAppDataReady() { return IsReadyForData(); }
		bool IQuicConnection.IsOneRttKeyReady() { return IsHandshakeDone(); }
		TlsSession IQuicConnection.GetTls() { return GetTlsSession(); }
		TransportParameters IQuicConnection.GetPeerParameters() { return GetPeerParams(); }
		void IQuicConnection.OnPacketAcked(SentPacketInfo info) { OnPacketSent(info); }
		/// <summary>A sent packet that loss detection stops tracking without an ACK or a loss (a PTO resend takes
		/// it): its bytes are no longer in flight.</summary>
		void IQuicConnection.OnPacketRemoved(SentPacketInfo info) {
			ObjectList2 removed = new ObjectList2();
			removed.Add(info);
			congestion.OnPacketsDiscarded(removed);
		}
		void IQuicConnection.ProcessAckedPackets(ObjectList2 ackedPackets) { OnPacketsAcked(ackedPackets); }
		void IQuicConnection.ProcessLostPackets(ObjectList2 lostPackets) { OnPacketsLost(lostPackets); }
		void IQuicConnection.SetPtoState(int space, bool isPto) { RequestSend(space, isPto); }
		void IQuicConnection.QueueFlowControlUpdate(bool forStream, long streamId) { QueueFlowControlUpdate(forStream, streamId); }
	}
}
