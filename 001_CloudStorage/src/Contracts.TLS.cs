using System;
using System.Threading.Tasks;

// Shared contracts: the declarations and member signatures that the other
// parts call, taken from the callers in 001. Bodies that still throw are yet to be filled;
// StringUtil's instance half and ITimeoutSettings are filled in other files.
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
		public int Checks() { return Mode; }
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
			ownerArg = owner;
		}

		/// <summary>Hands an error to the owning component, when the owner is one of the family.</summary>
		public virtual void FireError(int errorCode, string description) {
			StringUtil parent = ownerArg as StringUtil;
			if (parent != null && parent != this) parent.FireError(errorCode, description);
		}

		/// <summary>Drops the pending error and returns the charset to its default.</summary>
		public virtual void Reset(bool value) {
			pendingError = null;
			charset = "utf-8";
		}

		/// <summary>The settings every component knows; any other name is refused.</summary>
		protected internal virtual string GetProperty(ConfigLine setting) {
			if (setting.Is("CodePage") || setting.Is("Charset")) {
				if (setting.IsGet()) return charset;
				SetCharset(setting.GetValue());
				return "";
			}
			throw new ServiceException(202, "Unknown config property name \"" + setting.GetName() + "\".");
		}
	}

	/// <summary>The sync family's component base below StringUtil: timeout, config requests and the TLS
	/// events of the connection (the sync clients implement IBlobEvents through it).</summary>
	internal abstract class ITimeoutSettings : StringUtil {
		private int timeout = 60;

		protected ITimeoutSettings(object owner) : base(owner) {
		}

		/// <summary>The timeout in seconds.</summary>
		public int C() { return timeout; }
		public void SetTimeoutSeconds(int seconds) { timeout = seconds; }
		public virtual void Reset() { timeout = 60; Reset(false); }
		/// <summary>Runs one "name" or "name=value" request: the component's own settings first.</summary>
		public string Config(string line) { return GetOrSetConfig(new ConfigLine(line)); }
		protected internal virtual string GetOrSetConfig(ConfigLine setting) { return VX(setting); }
		protected internal virtual string VX(ConfigLine setting) {
			if (setting.Is("Timeout")) {
				if (setting.IsGet()) return timeout.ToString();
				timeout = setting.GetIntValue();
				return "";
			}
			return GetProperty(setting);
		}
		/// <summary>The TLS events go to the owner when it listens for them.</summary>
		public virtual void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			IBlobEvents sink = ownerArg as IBlobEvents;
			if (sink != null && sink != this) sink.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		}
		public virtual void FireSSLStatus(string message) {
			IBlobEvents sink = ownerArg as IBlobEvents;
			if (sink != null && sink != this) sink.FireSSLStatus(message);
		}
	}

	/// <summary>Receives the TLS events of a sync-family connection (SslConnection).</summary>
	internal interface IBlobEvents {
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		void FireSSLStatus(string message);
	}
}
