using System;

namespace CloudStorage {
	/// <summary>A TLS session that can be resumed: its id (GetId), master secret (GetMasterSecret), version, suite and host.</summary>
	internal class SessionState {
		public byte[] Id = Constants.NoBytes, MasterSecret;
		public short Version;
		public int Suite;
		private string host = "";

		/// <summary>True when the session can be resumed.</summary>
		public bool CanResume() { return Id != null && Id.Length > 0 && MasterSecret != null; }
		/// <summary>True when the session is for a host.</summary>
		public bool IsForHost(string serverName) { return string.Equals(host, serverName ?? "", StringComparison.OrdinalIgnoreCase); }
		public byte[] GetId() { return Id; }
		public byte[] GetMasterSecret() { return MasterSecret; }
		/// <summary>Sets the host the session is for.</summary>
		public void SetHost(string serverName) { host = serverName ?? ""; }
		/// <summary>True when the server resumed this session (it echoed its id).</summary>
		public bool WasResumed(byte[] sessionId) { return CanResume() && StringUtil2.BytesEqual(Id, sessionId); }
	}

	/// <summary>A session as a server keeps it for resumption.</summary>
	internal sealed class SessionTicket : SessionState {
	}

	/// <summary>The server-side events of the managed handshake: a client certificate to accept (s) and a ClientHello's offer (u).</summary>
	internal interface IServerHost {
		void s(string connectionId, byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		void u(string connectionId, string supportedCiphers, string signatureAlgorithms, int[] certStoreType, string[] certStore, string[] certPassword, string[] certSubject);
	}
}
