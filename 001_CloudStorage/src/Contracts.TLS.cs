using System;
using System.Threading.Tasks;

// Shared contracts of part TLSW (issue 17): the declarations and member signatures that the other
// parts call, taken from the callers in 001. Bodies that still throw are filled by part TLSW
// (ITimeoutSettings and IBlobEvents: the sync family's bases, also used by part S).
namespace nsoftware.Sys.Internal.Public {
	/// <summary>An SSPI handle (credentials or security context): two pointer-sized words.</summary>
	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)]
	internal sealed class SecHandle {
		public IntPtr dwLower;
		public IntPtr dwUpper;
	}
}

namespace CloudStorage {
	/// <summary>The handshake side of a TLS connection: SChannel (SecureChannel) or managed (ClientHandshake).
	/// No member is called through it in the files yet.</summary>
	internal interface HandshakeBase {
	}

	/// <summary>Revocation checks asked of the chain verification.</summary>
	internal class VerificationOptions {
		/// <summary>The checks asked: 1 CRL, 2 CRL required, 4 OCSP, 8 OCSP required.</summary>
		public int Mode;
		/// <summary>CRL and OCSP sources configured.</summary>
		public readonly ObjectList2 CrlSources = new ObjectList2(), OcspSources = new ObjectList2();
		public VerificationOptions() { }
		/// <summary>Number of CRL sources configured.</summary>
		public int CrlCount { get { return CrlSources.Count; } }
		/// <summary>Number of OCSP sources configured.</summary>
		public int OcspCount { get { return OcspSources.Count; } }
		/// <summary>The chain-policy flags for the checks asked (CERT_CHAIN_REVOCATION_CHECK_CHAIN when any).</summary>
		public int GetCheckFlags() { return Mode == 0 ? 0 : 0x20000000; }
		/// <summary>The revocation checks asked (ChainValidator's options).</summary>
		public int U() { return Mode; }
	}

	/// <summary>The record layer above a TLS handshake: receives plaintext, sends records, reports state.</summary>
	internal interface IDataSink {
		Task<int> DeliverDataAsync(byte[] buffer, int offset, int count);
		Task WriteSSLRecord(byte[] data, int offset, int length, int recordType, int plainLength);
		Task d(byte[] data, int offset, int length, int recordType, int plainLength);
		void FireDataSent(byte[] data);
		Task GP();
		void OnHandshakeCompleted();
		void ReportError(ApiException error);
		void yf(ApiException error);
		void SetEndOfStream(bool value);
		void ym(bool value);
	}

	/// <summary>Session cache of the managed handshake.</summary>
	internal interface ISecuritySource {
		/// <summary>The cached session with an id (null when none).</summary>
		SessionState D(byte[] sessionId);
		/// <summary>Keeps a session.</summary>
		void n(SessionState session);
	}

	/// <summary>The sync family's root component (its statics are in ByteArrayHelper.cs): the instance
	/// members that MarkupReader and ITimeoutSettings' subclasses override.</summary>
	internal partial class StringUtil {
		protected internal StringUtil(object owner) {
			// body: part S (issue 17)
		}

		public virtual void FireError(int errorCode, string description) { throw new NotImplementedException(); } // body: part S (issue 17)
		public virtual void Reset(bool value) { throw new NotImplementedException(); } // body: part S (issue 17)
		protected internal virtual string GetProperty(ConfigLine setting) { throw new NotImplementedException(); } // body: part S (issue 17)
	}

	/// <summary>The sync family's component base below StringUtil: timeout, config requests and the TLS
	/// events of the connection (the sync clients implement IBlobEvents through it).</summary>
	internal abstract class ITimeoutSettings : StringUtil {
		protected ITimeoutSettings(object owner) : base(owner) {
		}

		/// <summary>The timeout in seconds.</summary>
		public int C() { throw new NotImplementedException(); } // body: part TLSW (issue 17)
		public virtual void Reset() { throw new NotImplementedException(); } // body: part TLSW (issue 17)
		protected internal virtual string GetOrSetConfig(ConfigLine setting) { throw new NotImplementedException(); } // body: part TLSW (issue 17)
		protected internal virtual string VX(ConfigLine setting) { throw new NotImplementedException(); } // body: part TLSW (issue 17)
		public virtual void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { throw new NotImplementedException(); } // body: part TLSW (issue 17)
		public virtual void FireSSLStatus(string message) { throw new NotImplementedException(); } // body: part TLSW (issue 17)
	}

	/// <summary>Receives the TLS events of a sync-family connection (SslConnection).</summary>
	internal interface IBlobEvents {
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		void FireSSLStatus(string message);
	}
}
