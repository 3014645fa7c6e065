using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>QuicConnection2 as the connection of the shared TLS session (IQuicConnection): the session's calls go
	/// to the sync connection's own methods, which finish before the returned task.</summary>
	internal partial class QuicConnection2 : IQuicConnection {
		public long GetInitialMaxData() { return defaultStreamWindow; }
		long IQuicConnection.GetStreamWindow() { return GetStreamReceiveWindow(); }
		string IQuicConnection.GetRemoteHostName() { return ja(); }
		string IQuicConnection.GetRemoteHost() { return ja(); }
		Task IQuicConnection.SendClientHelloAsync(byte[] handshakeData) {
			SendHandshakeData(handshakeData);
			return Task.FromResult(0);
		}
		Task IQuicConnection.FinishHandshakeAsync() {
			OnHandshakeConfirmed();
			return Task.FromResult(0);
		}
		void IQuicConnection.OnHandshakeData(byte[] data, string label, string name, string value, bool[] accept) {
			OnRequestHeader(data, label, name, value, accept);
		}
		void IQuicConnection.OnMessage(string message) { OnDebugMessage(message); }
	}
}
