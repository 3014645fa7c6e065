using System;
using nsoftware.Sys.Internal.Public;

namespace CloudStorage {
	/// <summary>The sync family's TLS connection (SslConnection).</summary>
	internal interface ISslConnection {
	}

	/// <summary>A callback object that an SslConnection's owner may hand in.</summary>
	internal interface ISslCallback {
	}

	/// <summary>The socket side of an SslConnection: AL hands decrypted data up (the count taken), Au writes a record,
	/// sc reports an error, st marks the end of the stream, sX reports data sent, wu the end of the handshake.</summary>
	internal interface TransportSink {
		int AL(byte[] buffer, int offset, int count);
		void Au(byte[] data, int offset, int length, int recordType, int plainLength);
		void sc(ServiceException error);
		void st(bool value);
		void sX(byte[] data);
		void wu();
	}

	/// <summary>Events of an SslConnection's owner when the connection closes (Bx) or its handshake ends (uM).</summary>
	internal interface ISslCloseEvents {
		void Bx();
		void uM(ServiceException error);
	}

	/// <summary>The sync family's revocation options (CRL count l, OCSP count W, check flags v).</summary>
	internal sealed class CertificateOptions : VerificationOptions {
		public int l { get { return CrlCount; } }
		public int W { get { return OcspCount; } }
		public int v() { return GetCheckFlags(); }
	}

	/// <summary>The sync family's SChannel credentials: a CredentialsHandle under the names SslConnection calls.</summary>
	internal sealed class CredentialHandle : IDisposable {
		private readonly CredentialsHandle inner;
		public CredentialHandle(SecHandle handle) { inner = new CredentialsHandle(handle); }
		public SecHandle Nd() { return inner.GetHandle(); }
		/// <summary>True when the credentials were acquired with these settings.</summary>
		public bool j(int protocols, bool client, bool verify, bool checkRevocation, int strength, string target, string host, IntPtr certificate) {
			return inner.MatchesConfiguration(protocols, client, verify, checkRevocation, strength, target, host, certificate);
		}
		/// <summary>Records the settings the credentials were acquired with.</summary>
		public void R(int protocols, bool client, bool verify, bool checkRevocation, int strength, string target, string host, IntPtr certificate) {
			inner.Configure(protocols, client, verify, checkRevocation, strength, target, host, certificate);
		}
		public void Dispose() { inner.Dispose(); }
	}

	/// <summary>The sync family's names for the cipher suite table and the host-name checks.</summary>
	internal static class CipherSuiteNames2 {
		public static string H(int code) { return CipherSuiteNames.GetNameOrCode(code); }
	}
	internal static class NameMatcher {
		public static bool M(string subject, string host) { return HostNameMatcher.MatchesName(subject, host); }
		public static bool a(string subjectAltNames, string host) { return HostNameMatcher.MatchesAnyName(subjectAltNames, host); }
	}
}
