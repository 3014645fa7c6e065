/*
 * Runs a TLS session over a byte transport. Outgoing plaintext is encrypted into records and
 * handed to an IDataSink, and bytes received from the transport come in through WriteAsync, go
 * through the handshake or decryption, and are delivered back to the same sink. ConnectAsync must
 * run first: it acquires or reuses a credentials handle and, in the client role, sends the first
 * handshake message. Every received chunk is appended to one shared buffer. RecvFromBase repeats
 * HandshakeAsync until the context is established, then repeats IsMoreApplicationData, keeping
 * plaintext ahead of still-encrypted bytes at the front of that buffer. Once the handshake
 * completes, the peer certificate goes through chain policy, optional OCSP/CRL checks and an
 * optional trusted-CA retry, and the ICloudClient listener makes the final accept decision.
 */
namespace CloudStorage {
	using System;
	using System.Collections;
	using System.Threading.Tasks;
	using System.Net.Sockets;
	using nsoftware.Sys.Internal.Public;

	internal sealed partial class SecureChannel : IConnectionSettings, HandshakeBase {
		/// <summary>
		/// Request attributes passed to every native context call in this class; HandshakeAsync
		/// adds ASC_REQ_MUTUAL_AUTH to them in the server role.
		/// </summary>
		private const uint REQUEST_FLAGS = 0xC11C;
		private const uint ASC_REQ_MUTUAL_AUTH = 0x2;
		/// <summary>
		/// If this bit is set in the returned attributes of a failed handshake step, HandshakeAsync
		/// still sends the output token.
		/// </summary>
		private const uint ISC_RET_EXTENDED_ERROR = 0x4000;
		private const int SEC_E_OK = 0;
		private const int SEC_I_CONTINUE_NEEDED = 0x00090312;
		private const int SEC_I_CONTEXT_EXPIRED = 0x00090317;
		private const int SEC_I_INCOMPLETE_CREDENTIALS = 0x00090320;
		private const int SEC_I_RENEGOTIATE = 0x00090321;
		/// <summary>
		/// Returned when the buffer holds only part of a record. Callers return false so the
		/// receive loop stops until more bytes arrive.
		/// </summary>
		private const int SEC_E_INCOMPLETE_MESSAGE = unchecked((int)0x80090318);
		/// <summary>
		/// This status triggers the local host-name retry in HandshakeAsync.
		/// </summary>
		private const int CERT_E_CN_NO_MATCH = unchecked((int)0x800B010F);

		/// <summary>
		/// True only when the OS version is 5.1. It enables the extra alert-record check in
		/// IsMoreApplicationData.
		/// </summary>
		public static bool IsXpSystem;

		/// <summary>
		/// When false, StartClientHandshake drops any requested ALPN data and raises a warning
		/// instead.
		/// </summary>
		public static bool AlpnSupported;

		/// <summary>
		/// If the native version query throws, AlpnSupported keeps its false default and IsXpSystem
		/// is unaffected.
		/// </summary>
		static SecureChannel() {
			IsXpSystem = false;
			AlpnSupported = false;
			System.Version ver = System.Environment.OSVersion.Version;
			IsXpSystem = ver.Major == 5 && ver.Minor == 1;
			try {
				int winVersion = RtlLib.GetWin32NTVersion();
				// The packed value holds the major version in the high 16 bits and the minor in
				// the low 16. For example, 0x00060003 gives 6.3, which supports ALPN, while
				// 0x00060002 (6.2) does not.
				int win32VerMinor = winVersion & 0xFFFF;
				int win32VerMajor = winVersion >> 16;
				AlpnSupported = win32VerMajor > 6 || (win32VerMajor == 6 && win32VerMinor >= 3);
			}
			catch (Exception) {
			}
		}

		/// <summary>
		/// handshaking is true while handshake records are expected. handshakeCompleted is true
		/// once the context is established and incoming data is decrypted. contextOpen is true
		/// while a closing token can still be produced. halfClosed is set once the peer has ended
		/// the session.
		/// </summary>
		private bool handshakeCompleted = false;
		private bool contextOpen = false;
		private bool halfClosed = false;
		private bool handshaking = false;
		private bool client = true;
		/// <summary>
		/// Set by IsMoreApplicationData when the peer asks to renegotiate and renegotiation is
		/// allowed. RecvFromBase consumes and clears it.
		/// </summary>
		private bool renegotiationRequested = false;
		private bool reuseCredentials = false;
		private bool verifyCertificates = true;
		private bool wantCertificate = false;
		private bool fullChain = false;
		private bool allowRenegotiation = true;
		private VerificationOptions verificationOptions = new VerificationOptions();
		private int certStoreType = 0;
		private int enabledProtocols = 0;
		private int chainPolicyFlags = 0;
		/// <summary>
		/// Number of plaintext bytes at the front of buffer. It is only used for reads once
		/// handshakeCompleted is true; before that, reads and deliveries use bufferedBytes.
		/// </summary>
		private int decryptedBytes = 0;
		/// <summary>
		/// Total bytes held in buffer: plaintext followed by bytes not yet decrypted.
		/// </summary>
		private int bufferedBytes = 0;
		/// <summary>
		/// headerSize, maxMessageSize and trailerSize are filled by QueryStreamSizes after the
		/// handshake. They size sendBuffer and cap the payload of each outgoing record.
		/// </summary>
		private int headerSize = 0;
		private int maxMessageSize = 0;
		private int trailerSize = 0;
		private int chainEngineFlags = 0;
		private string certificateName = "";
		private string targetName = "";
		private string certStore = "";
		private string alpn = "";
		private string selectedAlpn = "";
		/// <summary>
		/// Filled by GetConnectionInfo and DumpSelectedCipherSuite. GetNegotiationInfo hands out
		/// this same table, so later handshakes overwrite entries the caller already holds.
		/// </summary>
		private System.Collections.Hashtable connStatusInfo = new System.Collections.Hashtable(6);
		private string trustedCaCertificates = "";
		/// <summary>
		/// Allocated at 64 KiB by ConnectAsync and enlarged by WriteAsync when incoming data does
		/// not fit.
		/// </summary>
		private byte[] buffer = null;
		private byte[] sendBuffer = null;
		/// <summary>
		/// Can be carried between connections through GetCredentials/SetCredentials. ConnectAsync
		/// reuses it only when reuseCredentials is set and its stored configuration matches.
		/// </summary>
		private CredentialsHandle clientCreds = null;
		private SecHandle securityContext = null;
		private CertificateHandle clientCertificate = null;
		/// <summary>
		/// One sink takes both the encrypted records to send and the plaintext received.
		/// </summary>
		private IDataSink receiver = null;
		private ICloudClient eventHandler = null;

		/// <summary>
		/// Only stores settings. No native resource is acquired until ConnectAsync.
		/// </summary>
		public SecureChannel(bool client, bool wantCert, int certStoreType, string certStore, int chainPolicyFlags, bool reuseCredentials, int chainEngineFlags, bool fullChain) : base(new object()) {
			this.client = client;
			this.wantCertificate = wantCert;
			this.certStoreType = certStoreType;
			this.certStore = certStore;
			this.chainPolicyFlags = chainPolicyFlags;
			this.reuseCredentials = reuseCredentials;
			this.chainEngineFlags = chainEngineFlags;
			this.fullChain = fullChain;
		}

		/// <summary>
		/// Releases the native security context through Cleanup. Exceptions are swallowed because
		/// an unhandled exception on the finalizer thread ends the process.
		/// </summary>
		~SecureChannel() {
			try {
				// This is *very* important. Don't remove.
				this.Cleanup();
			}
			catch {
			}
		}

		public void SetCertificateName(string name) {
			this.certificateName = name;
		}

		public void SetTargetName(string name) {
			this.targetName = name;
		}

		public void SetVerifyCertificates(bool val) {
			this.verifyCertificates = val;
		}

		public void SetClientCertificateProvider(CertificateHandle cert) {
			this.clientCertificate = cert;
		}

		public object GetCredentials() {
			return clientCreds;
		}

		/// <summary>
		/// Passing null clears the handle. Any other type that is not a CredentialsHandle makes the
		/// cast throw.
		/// </summary>
		public void SetCredentials(object o) {
			clientCreds = (CredentialsHandle)o;
		}

		public void SetEnabledProtocols(int value) {
			enabledProtocols = value;
		}

		public void SetCertificateSource(ISecuritySource source) {
		}

		/// <summary>
		/// An object that is not an ICloudClient leaves the current listener in place.
		/// </summary>
		public void SetStatusListener(object o) {
			if (o is ICloudClient) this.eventHandler = (ICloudClient)o;
		}

		public void SetCheckClientCertificate(bool val) {
			this.wantCertificate = val;
		}

		public void SetFullChain(bool val) {
			this.fullChain = val;
		}

		public void SetAllowRenegotiation(bool val) {
			this.allowRenegotiation = val;
		}

		/// <summary>
		/// Null until a handshake has created a context, and again after Cleanup.
		/// </summary>
		public object GetSecurityContext() {
			return securityContext;
		}

		public void SetAlpnProtocols(string s) {
			this.alpn = s;
		}

		public string GetSelectedAlpnProtocol() {
			return this.selectedAlpn;
		}

		public void SetVerificationOptions(VerificationOptions options) {
			this.verificationOptions = options;
		}

		public void SetTrustedCaCertificates(string value) {
			this.trustedCaCertificates = value;
		}

		public System.Collections.Hashtable GetNegotiationInfo() {
			return this.connStatusInfo;
		}

		/// <summary>
		/// Resets per-connection state, then obtains credentials. In the server role nothing is
		/// sent here; the handshake starts when the first client bytes arrive through WriteAsync.
		/// Every failure comes out as an ApiException.
		/// </summary>
		public async Task ConnectAsync(IDataSink rcvr) {
			this.receiver = rcvr;
			// A fresh buffer is allocated on each connect, so data left from an earlier connection
			// is dropped.
			this.buffer = new byte[65536];
			this.halfClosed = false;
			this.handshakeCompleted = this.contextOpen = false;
			this.selectedAlpn = "";
			this.handshaking = true;

			try {
				IntPtr certPtr;
				// When no client certificate is set, IntPtr.Zero is passed to the credential
				// calls.
				certPtr = (this.clientCertificate == null) ? IntPtr.Zero
					: this.clientCertificate.GetHandle();

				// A reused handle survives only if it was configured with the same eight settings.
				// Otherwise it is disposed and set to null, so the next block acquires a new one.
				if (this.reuseCredentials && this.clientCreds != null) {
					if (!this.clientCreds.MatchesConfiguration(
						this.enabledProtocols,
						this.client,
						this.verifyCertificates,
						this.wantCertificate,
						this.certStoreType,
						this.certificateName,
						this.certStore,
						certPtr)) {

						this.clientCreds.Dispose();
						this.clientCreds = null;
					}
				}

				// Reached when reuse is off or no matching handle is left. A handle left over from
				// a reuse-disabled connection is disposed first.
				if (!this.reuseCredentials || this.clientCreds == null) {
					try {
						SecHandle c_handle_ = null;

						if (this.clientCreds != null) {
							this.clientCreds.Dispose();
							this.clientCreds = null;
						}

						c_handle_ = CertLib.AcquireCredentials(
							this.enabledProtocols,
							this.client,
							this.verifyCertificates,
							this.wantCertificate,
							this.certStoreType,
							this.certificateName,
							this.certStore,
							certPtr,
							null);

						// Configure stores the settings on the new handle so MatchesConfiguration
						// can compare against them on a later connect.
						this.clientCreds = new CredentialsHandle(c_handle_);

						this.clientCreds.Configure(
							this.enabledProtocols,
							this.client,
							this.verifyCertificates,
							this.wantCertificate,
							this.certStoreType,
							this.certificateName,
							this.certStore,
							certPtr);

						// Lists the enabled protocols. For example, 0xC00 produces "Enabling TLS
						// versions: TLS1.2 ".
						this.eventHandler.FireSSLStatus(this.GetProtocolVersions(this.enabledProtocols));

						c_handle_ = null;
					}
					catch (NSSystemException me) {
						// Native failures while acquiring credentials become error code 273.
						throw new ApiException(me, 273, me.Message);
					}
				}
				else {
					this.eventHandler.FireSSLStatus("Resuming previous SSL session.");
				}

				// Only the client speaks first. A server waits for the peer's hello.
				if (this.client) {
					this.eventHandler.FireSSLStatus("Starting secure channel handshake.");
					this.StartClientHandshake();
				}

				// Lines up the plaintext count with the buffered count, so no leftover bytes are
				// treated as pending handshake input.
				decryptedBytes = bufferedBytes;
			}
			catch (Exception e) {
				throw new ApiException(e);
			}
		}

		/// <summary>
		/// After the handshake only plaintext counts. With no handshake running and none completed,
		/// the data passes through unencrypted, so all buffered bytes count. During a handshake
		/// nothing is readable.
		/// </summary>
		public bool HasPendingData() {
			if (handshakeCompleted)
				return decryptedBytes > 0;
			else if (!handshaking)
				return bufferedBytes > 0;
			else
				return false;
		}

		public int ReadDecrypted(byte[] sb, int startpos, int len) {
			// The length is clamped first to the room left in sb and then to the bytes available.
			// Example: bufferedBytes 100, decryptedBytes 40, len 64 copies 40 bytes, shifts the
			// other 60 to the front, and leaves bufferedBytes 60 and decryptedBytes 0.
			len = System.Math.Min(sb.Length - startpos, len);

			if (handshakeCompleted) {
				len = System.Math.Min(decryptedBytes, len);
			}
			else {
				len = System.Math.Min(bufferedBytes, len);
			}

			System.Array.Copy(buffer, 0, sb, startpos, len);

			// (data moved to the front)
			System.Array.Copy(buffer, len, buffer, 0,
				bufferedBytes - len);

			bufferedBytes -= len;

			if (handshakeCompleted) {
				decryptedBytes -= len;
			}

			// Once the peer has ended the session and every byte has been read, the context is
			// closed and the sink is told the stream has ended.
			if (halfClosed && bufferedBytes == 0) {
				CloseSecurityContext();
				receiver.SetEndOfStream(true);
			}

			return len;
		}

		/// <summary>
		/// Feeds bytes received from the transport into the channel. If they do not fit, the buffer
		/// is replaced with one of bufferedBytes + len + 1 bytes. Example: a 65536-byte buffer
		/// holding 65000 bytes with 1000 incoming becomes 66001 bytes.
		/// </summary>
		public async Task WriteAsync(byte[] sb, int startpos, int len) {
			if (len > buffer.Length - bufferedBytes) {
				byte[] newBuffer = new byte[bufferedBytes + len + 1];
				System.Array.Copy(buffer, 0, newBuffer, 0, buffer.Length);
				this.buffer = newBuffer;
			}

			System.Array.Copy(sb, startpos, this.buffer, this.bufferedBytes, len);
			// bufferedBytes is not raised here; RecvFromBase adds len to it.
			await RecvFromBase(len);
		}

		private async Task RecvFromBase(int len) {
			// A zero length means the remote end closed. During a handshake that is reported and
			// handshaking is cleared, so buffered bytes can still be delivered below.
			if (len == 0) {
				if (handshaking) {
					eventHandler.FireSSLStatus("Remote end disconnected during SSL handshake.");
					handshaking = false;
				}
			}
			else {
				bufferedBytes += len;
				if (handshaking) {
					eventHandler.FireSSLStatus("Receiving " + len + " bytes of handshake data.");
				}

				// The loop runs while the current step reports that more complete records may be
				// buffered. When neither handshaking nor completed, the bytes skip the loop and
				// are delivered unchanged.
				bool moreWatching = handshakeCompleted || handshaking;
				while (moreWatching) {
					// In the server role a renegotiation request switches straight back to
					// handshaking inside the loop, so the bytes already buffered go to
					// HandshakeAsync.
					if (renegotiationRequested && !client) {
						handshaking = true;
						renegotiationRequested = false;
					}

					if (handshaking) {
						moreWatching = await HandshakeAsync();
					}
					else if (handshakeCompleted) {
						moreWatching = IsMoreApplicationData();
					}
				}
			}

			// In the client role renegotiation is started after the loop by sending a new hello.
			// Setting handshaking holds back delivery until that handshake finishes.
			if (renegotiationRequested) {
				if (client) {
					StartClientHandshake();
				}
				handshaking = true;
				renegotiationRequested = false;
			}

			// The sink returns how many bytes it accepted, and only those are removed. Example:
			// decryptedBytes 500, with the sink taking 300, leaves 200 plaintext bytes moved to
			// the front.
			if (!handshaking) {
				int count = handshakeCompleted ? decryptedBytes : bufferedBytes;
				count = await receiver.DeliverDataAsync(buffer, 0, count);
				if (handshakeCompleted) {
					decryptedBytes -= count;
				}
				bufferedBytes -= count;
				Array.Copy(buffer, count, buffer, 0, bufferedBytes);
			}

			if (halfClosed && bufferedBytes == 0) {
				receiver.SetEndOfStream(true);
			}
		}

		/// <summary>
		/// Before the context is open, data passes through with the caller's type. While a
		/// handshake runs, the call is refused with a SocketException.
		/// </summary>
		public async Task EncryptAndSendAsync(byte[] data, int offset, int len, int type) {
			this.EnsureOpen();
			if (handshaking) {
				throw new SocketException(10035);
			}

			if (!contextOpen) {
				await receiver.WriteSSLRecord(data, offset, len, type, len);
				return;
			}

			// Data is split into records of at most maxMessageSize bytes, each encrypted in
			// sendBuffer between header and trailer space. Example: 40000 bytes with a 16384
			// maximum gives chunks of 16384, 16384 and 7232.
			while (len > 0) {
				int chunk = System.Math.Min(len, maxMessageSize);
				System.Array.Copy(data, offset, sendBuffer, headerSize, chunk);

				int encrypted = 0;
				try {
					encrypted = SSLSockFilter.Encrypt(sendBuffer, headerSize, trailerSize, chunk, securityContext);
				}
				catch (NSSystemException me) {
					// Encryption failures become error code 283.
					throw new ApiException(me, 283, me.Message);
				}

				// Encrypted records are always written with type 1, and the plaintext chunk length
				// is passed alongside.
				await receiver.WriteSSLRecord(sendBuffer, 0, encrypted, 1, chunk);

				// Type 2 reports a copy of the plaintext chunk as sent, type 3 reports null, and
				// any other type reports nothing.
				if (type == 2) {
					byte[] sent = new byte[chunk];
					System.Array.Copy(data, offset, sent, 0, chunk);
					receiver.FireDataSent(sent);
				}
				else if (type == 3) {
					receiver.FireDataSent(null);
				}

				len -= chunk;
				offset += chunk;
			}
		}

		/// <summary>
		/// Creates the first client token, with ALPN data when it is configured and supported, and
		/// sends it when the context asks to continue.
		/// </summary>
		private void StartClientHandshake() {
			SecBuffer outbuf = default(SecBuffer);
			uint attrOut = 0;
			ulong timeStamp = 0;
			uint reqAttributes = REQUEST_FLAGS;
			int ret = 0;

			byte[] alpnData = this.BuildALPNReqData();
			if (alpnData != null && !AlpnSupported) {
				alpnData = null;
				if (eventHandler != null) {
					eventHandler.FireSSLStatus("WARNING: The ALPN extension is not supported on this system. The ALPN extension is only supported on Windows 8.1/Windows Server 2012 or later.");
				}
			}

			if (alpnData == null) {
				ret = SSLSockFilter.InitalizeSecurityContext(clientCreds.GetHandle(), targetName, reqAttributes, ref attrOut, ref timeStamp, ref securityContext, null, 0, ref outbuf);
			}
			else {
				ret = SSLSockFilter.InitalizeSecurityContext(clientCreds.GetHandle(), targetName, reqAttributes, ref attrOut, ref timeStamp, ref securityContext, alpnData, 18, ref outbuf);
			}

			// The token is sent only when the call wants to continue and returned a non-empty
			// buffer. The native buffer is freed in finally even if logging or sending throws.
			if (ret == SEC_I_CONTINUE_NEEDED && outbuf.cbBuffer != 0 && SSLSockFilter.GetPVBuffer(outbuf) != IntPtr.Zero) {
				try {
					if (eventHandler != null) {
						eventHandler.FireSSLStatus(this.DumpClientHello(SSLSockFilter.GetBuffer(outbuf)));
						eventHandler.FireSSLStatus("Sending " + outbuf.cbBuffer + " bytes of handshake data.");
					}
					this.Send2WinsockACK(outbuf);
					handshaking = true;
				}
				finally {
					SSLSockFilter.FreeContextBuffer(outbuf);
				}
			}
		}

		/// <summary>
		/// Returns the certificate as PEM text. A missing or empty DER encoding throws, and callers
		/// do not catch it.
		/// </summary>
		private string Extract(IntPtr hnd) {
			byte[] certDER = CertLib.GetDEREncoded(hnd);
			if (certDER == null || certDER.Length == 0) {
				throw new Exception();
			}

			// PEM encode
			byte[] pem = StringUtil2.PemEncode(StringUtil2.Base64Encode(certDER), "CERTIFICATE");
			return StringUtil2.GetString(pem);
		}

		/// <summary>
		/// Decrypts the next record, starting at the decryptedBytes offset. It returns true when
		/// the receive loop should try again, and false when it must wait for more bytes.
		/// </summary>
		private bool IsMoreApplicationData() {
			SecBuffer[] bufs = new SecBuffer[4];

			int ret = SSLSockFilter.DecryptData(bufs, securityContext, buffer, decryptedBytes, bufferedBytes);

			if (ret == SEC_E_INCOMPLETE_MESSAGE) {
				return false;
			}

			// On that system, a successful result whose data buffer (type 1) is empty, with a
			// record starting with byte 21, is treated as the end of the session.
			if (IsXpSystem) {
				if (ret == SEC_E_OK) {
					for (int i = 1; i < bufs.Length; ++i) {
						if (bufs[i].BufferType == 1 && bufs[i].cbBuffer == 0) {
							if (buffer[decryptedBytes] == 21) {
								// An alert record at this point means the peer has ended the session.
								ret = SEC_I_CONTEXT_EXPIRED;
							}
							break;
						}
					}
				}
			}

			// The peer's end of session half-closes the channel. Plaintext already buffered can
			// still be read, and the closing token is sent only if the context is still open.
			if (ret == SEC_I_CONTEXT_EXPIRED) {
				this.halfClosed = true;
				this.handshakeCompleted = false;
				this.eventHandler.FireSSLStatus("Remote end signaled end of session.");

				if (this.contextOpen) {
					CloseSecurityContext();
				}
			}
			else if (ret == SEC_I_RENEGOTIATE) {
				// If renegotiation is disallowed, an alert with code 100 is sent instead of
				// setting the flag, and decryption carries on.
				if (this.allowRenegotiation) {
					this.renegotiationRequested = true;
				}
				else {
					eventHandler.FireSSLStatus("Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
					SendAlertCode(false, 100);
				}
			}
			else if (ret != SEC_E_OK) {
				// Any other status is fatal and raises error 284. The connection is aborted first
				// only when renegotiation is disallowed.
				if (!this.allowRenegotiation) {
					this.AbortConnection();
				}

				string str = "Error decrypting data: " + NSSystem.FormatMessage(ret);

				throw new ApiException(284, str);
			}

			// LocateData moves both counters past the decrypted record. The result is true only
			// when undecrypted bytes remain after the plaintext.
			SSLSockFilter.LocateData(buffer, bufs, ref this.decryptedBytes, ref this.bufferedBytes);

			return handshakeCompleted && (bufferedBytes > decryptedBytes);
		}

		/// <summary>
		/// Builds the peer's chain and checks it against policy for the given host name and flags.
		/// It fills subject, issuer, summary, the PEM chain and the certificate, and returns the
		/// policy status, where 0 means OK. certificate gets the whole chain when fullChain is set,
		/// otherwise only the leaf.
		/// </summary>
		int ValidateCertsAssociatedWithCustomInstance(IntPtr pcContext, string hostname, uint flags, ref string summary, ref string subject, ref string issuer, ref string certificate, ref string chain) {
			IntPtr p_chain = IntPtr.Zero;

			certificate = "";

			int flags_temp = 0;

			subject = CertLib.GetSubject(pcContext);
			issuer = CertLib.GetIssuer(pcContext);

			try {
				try {
					p_chain = CertMgrLib.GetChainContext(pcContext, this.chainEngineFlags);
				}
				catch (NSSystemException me) {
					// Chain building failures are thrown as ApiException.
					flags_temp = 274;
					ThrowException(new ApiException(me));

					return flags_temp;
				}

				CERT_CHAIN_POLICY_STATUS policy = default(CERT_CHAIN_POLICY_STATUS);
				if (!SSLSockFilter.VerifyCertificateChainPolicy(hostname, p_chain, flags, this.chainPolicyFlags, ref policy)) {
					// A failure of the policy call itself, as opposed to a policy error, is thrown
					// as code 275.
					flags_temp = 275;

					string str = "Cannot verify certificate chain: " + NSSystem.FormatLastError();
					ThrowException(new ApiException(275, str));

					return flags_temp;
				}

				flags_temp = (int)policy.dwError;

				// Example: host "example.com" with status 0x800B0101 gives "example.com [800B0101]
				// A required certificate is not within its validity period." Status 0 replaces the
				// whole summary with "OK".
				summary = hostname + " [" + policy.dwError.ToString("X8") + "] ";

				switch (policy.dwError) {
					case 0:
						summary = "OK";
						break;
					case 0x80096004:
						summary += "The signature of the certificate cannot be verified.";
						break;
					case 0x80096019:
						summary += "The certificate's basic constraints are invalid or missing.";
						break;
					case 0x80092010:
						summary += "The certificate or signature has been revoked.";
						break;
					case 0x80092013:
						summary += "Since the revocation server was offline, the called function was not able to complete the revocation check.";
						break;
					case 0x800B0101:
						summary += "A required certificate is not within its validity period.";
						break;
					case 0x800B0102:
						summary += "The validity periods of the certification chain do not nest correctly.";
						break;
					case 0x800B0103:
						summary += "A certificate that can only be used as an end-entity is being used as a CA or visa versa.";
						break;
					case 0x800B0106:
						summary += "A certificate is being used for a non permitted purpose.";
						break;
					case 0x800B0109:
						summary += "A certification chain processed correctly but terminated in a root certificate not trusted by the trust provider.";
						break;
					case 0x800B010A:
						summary += "A chain of certificates was not correctly created.";
						break;
					case 0x800B010C:
						summary += "A certificate in the chain has been explicitly revoked by its issuer.";
						break;
					case 0x800B010D:
						summary += "The root certificate is a testing certificate and policy settings disallow test certificates.";
						break;
					case 0x800B010E:
						summary += "The revocation process could not continue. The certificates could not be checked.";
						break;
					case 0x800B010F:
						summary += "The certificate's CN name does not match the passed value.";
						break;
					case 0x800B0110:
						summary += "The certificate is not valid for the requested usage.";
						break;
					default:
						summary += "(unknown status code)";
						break;
				}

				// Walks every simple chain and each element in it, appending each certificate as
				// PEM, with entries separated by CRLF.
				if (p_chain != IntPtr.Zero) {
					IntPtr p_sHead = CertMgrLib.GetChain(p_chain);
					int nSChains = CertMgrLib.GetChainCount(p_chain);

					for (int i2 = 0; i2 < nSChains; ++i2) {
						IntPtr p_eHead = CertMgrLib.GetChainElem(p_sHead);
						int nEChains = CertMgrLib.GetChainElemCount(p_sHead);

						for (int i3 = 0; i3 < nEChains && CertMgrLib.GetCertContext(p_eHead) != IntPtr.Zero; ++i3) {
							IntPtr certContext = CertMgrLib.GetCertContext(p_eHead);
							if (chain.Length > 0) {
								chain += "\r\n";
							}
							chain += Extract(certContext);
							p_eHead = CertMgrLib.GetNextChainElem(p_eHead);
						}
						p_sHead = CertMgrLib.GetNextChain(p_sHead);
					}
				}

				if (this.fullChain) {
					certificate = chain;
				}
				else {
					certificate = Extract(pcContext);
				}
			}
			finally {
				// The chain context is freed even when building or validation throws.
				if (p_chain != IntPtr.Zero) {
					WinSSL.CertFreeCertificateChain(p_chain);
				}
			}

			return flags_temp;
		}

		/// <summary>
		/// Must run after the context is established. sendBuffer holds exactly one record: header,
		/// maximum payload and trailer. For example, sizes of 5, 16384 and 36 give a 16425-byte
		/// buffer.
		/// </summary>
		private void QueryStreamSizes() {
			SecPkgContext_StreamSizes sizes = default(SecPkgContext_StreamSizes);
			int ret = SSLSockFilter.QueryContextAttributes(securityContext, ref sizes);
			if (ret != 0) {
				ThrowException(new SystemException("Could not retrieve needed SSL parameters from the system: 0x" + ret.ToString("x")));
			}
			else {
				headerSize = sizes.cbHeader;
				maxMessageSize = sizes.cbMaximumMessage;
				trailerSize = sizes.cbTrailer;
				try {
					sendBuffer = new byte[headerSize + maxMessageSize + trailerSize];
				}
				catch (SystemException e) {
					ThrowException(e);
				}
			}
		}

		/// <summary>
		/// Notifies the sink and, if the listener is a CharsetHolder, raises its error event. It
		/// never throws itself, so the handshake continues after reporting.
		/// </summary>
		private void ReportError(Exception e) {
			ApiException be;
			if (e is ApiException) be = (ApiException)e;
			else be = new ApiException(e);

			if (receiver != null) {
				receiver.ReportError(be);
			}
			if (this.eventHandler != null) {
				CharsetHolder bs = this.eventHandler as CharsetHolder;
				if (bs != null) {
					bs.FireError(be.GetCode(), e.Message);
				}
			}
		}

		/// <summary>
		/// Copies the native token into a managed array and writes it to the sink as a type 1
		/// record.
		/// </summary>
		private void Send2WinsockACK(SecBuffer wsABuf) {
			byte[] ackData = SSLSockFilter.GetBuffer(wsABuf);

			if (receiver != null) {
				receiver.WriteSSLRecord(ackData, 0, ackData.Length, 1, ackData.Length);
			}
		}

		/// <summary>
		/// Setting the field to null makes repeated calls (finalizer plus explicit close) harmless.
		/// </summary>
		private void Cleanup() {
			if (securityContext != null) {
				WinSSL.DeleteSecurityContext(securityContext);
				securityContext = null;
			}
		}

		/// <summary>
		/// Applies the shutdown control token, then makes one more context call to produce the
		/// closing token and sends it. If the control token fails, it returns early and contextOpen
		/// stays true. Otherwise contextOpen is cleared, so later calls do nothing.
		/// </summary>
		private void CloseSecurityContext() {
			if (contextOpen) {
				SecBuffer outbuf = default(SecBuffer);
				uint attrOut = 0;
				ulong timeStamp = 0;

				if (securityContext == null || SSLSockFilter.ApplyControlToken(ref outbuf, ref securityContext) < 0) {
					return;
				}

				uint reqAttributes = REQUEST_FLAGS;

				int ret = SSLSockFilter.InitalizeSecurityContext(clientCreds.GetHandle(),
													targetName,
													reqAttributes,
													ref attrOut,
													ref timeStamp,
													ref securityContext,
													null, 0, ref outbuf);

				if (ret >= 0) {
					if (SSLSockFilter.GetPVBuffer(outbuf) != IntPtr.Zero && outbuf.cbBuffer != 0) {
						try {
							this.Send2WinsockACK(outbuf);
						}
						finally {
							SSLSockFilter.FreeContextBuffer(outbuf);
						}
					}
				}

				contextOpen = false;
			}
		}

		/// <summary>
		/// Errors from closing are passed to CloseFromError instead of reaching the caller.
		/// </summary>
		public async Task ShutdownAsync() {
			try {
				this.CloseSecurityContext();
			}
			catch (Exception e) {
				this.CloseFromError(e);
			}
		}

		/// <summary>
		/// Runs the shutdown synchronously, then closes the session when the listener is a
		/// ChatSession.
		/// </summary>
		private void AbortConnection() {
			AsyncHelper.RunSync(ShutdownAsync());
			if (this.eventHandler != null) {
				ChatSession session = this.eventHandler as ChatSession;
				if (session != null) {
					AsyncHelper.RunSync(session.CloseAsync());
				}
			}
		}

		/// <summary>
		/// Runs one handshake step over the buffered bytes. Returning true asks RecvFromBase to run
		/// another step; returning false waits for more data or ends the handshake loop.
		/// </summary>
		private async Task<bool> HandshakeAsync() {
			SecBuffer[] inbufs;
			SecBuffer outbuf;
			inbufs = new SecBuffer[2];
			outbuf = default(SecBuffer);

			uint attrOut = 0;
			uint reqAttributes;
			ulong timeStamp = 0;

			int ret = 0;

			reqAttributes = REQUEST_FLAGS;

			bool bIsServer = (!client);

			// The label names the peer's role, used in messages about the peer's certificate.
			string strServerOrClient;
			if (bIsServer == true) {
				strServerOrClient = "client";
			}
			else {
				strServerOrClient = "server";
			}

			// A server asks for the client's certificate only when it will verify it.
			if (bIsServer && verifyCertificates) {
				reqAttributes = reqAttributes | ASC_REQ_MUTUAL_AUTH;
			}

			ret = SSLSockFilter.GetSecurityContext(buffer, inbufs, reqAttributes, clientCreds.GetHandle(), bIsServer,
									this.bufferedBytes, this.decryptedBytes,
									ref outbuf, ref securityContext, ref attrOut, ref timeStamp);

			// The output token is handled for success, for continue, and for failures that carry
			// an extended error, so an error token still reaches the peer.
			if (ret == SEC_E_OK || ret == SEC_I_CONTINUE_NEEDED || (ret < 0 && (attrOut & ISC_RET_EXTENDED_ERROR) != 0)) {
				if (bIsServer == true) {
					// The handshake type is read from byte 5, just after the record header. The
					// server logs the received ClientHello together with the version and suite
					// from its own reply. The client parses the ServerHello, which also collects
					// the selected ALPN names.
					if (GetHandshakeType(buffer) == 1) {
						int length = 0;
						if (outbuf.cbBuffer != 0 && ParseClientHello(buffer, ref length)) {
							eventHandler.FireSSLStatus(this.DumpClientHello(buffer));
							eventHandler.FireSSLStatus(this.DumpSelectedProtocolVersion(SSLSockFilter.GetBuffer(outbuf)));
							eventHandler.FireSSLStatus(this.DumpSelectedCipherSuite(SSLSockFilter.GetBuffer(outbuf)));
						}
					}
				}
				else if (GetHandshakeType(buffer) == 2) {
					int length = 0;
					if (ParseServerHello(buffer, ref length)) {
						eventHandler.FireSSLStatus(this.DumpSelectedProtocolVersion(buffer));
						eventHandler.FireSSLStatus(this.DumpSelectedCipherSuite(buffer));

						if (length >= 16384) {
							eventHandler.FireSSLStatus("Error in response record: The server returned a record larger than the maximum supported size (16K).");
						}
					}
				}

				if (outbuf.cbBuffer != 0 && SSLSockFilter.GetPVBuffer(outbuf) != IntPtr.Zero) {
					try {
						eventHandler.FireSSLStatus("Sending " + outbuf.cbBuffer + " bytes of handshake data.");
						Send2WinsockACK(outbuf);
					}
					finally {
						SSLSockFilter.FreeContextBuffer(outbuf);
					}
				}
			}

			// Only part of a record has arrived, so nothing is consumed and the loop stops until
			// more data comes.
			if (ret == SEC_E_INCOMPLETE_MESSAGE) {
				return false;
			}

			// A failed handshake is reported to the listeners and the connection is aborted. Its
			// buffered handshake bytes are dropped and the receive loop stops.
			if (ret < 0) {
				string str = string.Format("Error during handshake: {0}", NSSystem.FormatMessage(ret));
				handshaking = false;
				FinishHandshake(new ApiException(276, str));
				AbortConnection();
				bufferedBytes = decryptedBytes;
				return false;
			}

			// Drops the consumed handshake bytes. SaveExtra then keeps any bytes the context did
			// not process and updates bufferedBytes.
			bufferedBytes = decryptedBytes;

			SSLSockFilter.SaveExtra(buffer, inbufs, ref this.bufferedBytes);

			if (ret == SEC_E_OK) {
				// A client always checks the server's certificate; a server checks the client's
				// only when verifyCertificates is set.
				if (!bIsServer || this.verifyCertificates) {
					IntPtr pcContext = IntPtr.Zero;

					string summary = null;
					string subject = null;
					string issuer = null;
					string certificate = null;
					string chain = "";
					int rc = 0;

					try {
						rc = SSLSockFilter.QueryContextAttributes(securityContext, ref pcContext);

						if (rc != 0) {
							string str = "Can't find " + strServerOrClient + " certificate. Error " + rc.ToString("X8");
							eventHandler.FireSSLStatus(str);

							ReportError(new ApiException(280, str));
						}
						else {
							// A client checks against targetName with flag 2; a server passes an
							// empty name with flag 1.
							rc = ValidateCertsAssociatedWithCustomInstance(pcContext, (bIsServer == false) ? targetName : "", bIsServer == false ? 2u : 1u, ref summary, ref subject, ref issuer, ref certificate, ref chain);

							// On a name mismatch, if flag bit 0x80000000 is not already set and a
							// target is known, the peer certificate's subject and alternative
							// names are matched locally. On a match, validation runs again with
							// that bit set, and the bit is cleared afterwards. Any exception here
							// keeps the mismatch status.
							if (rc == CERT_E_CN_NO_MATCH && (this.chainPolicyFlags & 0x80000000L) == 0 && !StringUtil2.IsNullOrEmpty(targetName)) {
								try {
									CertificateHandle peerCert = new CertificateHandle(StringUtil2.GetBytes(certificate));

									if (HostNameMatcher.MatchesName(peerCert.GetSubject(), targetName) ||
										HostNameMatcher.MatchesAnyName(peerCert.GetSubjectAltNames(), targetName)) {
										chainPolicyFlags = (int)(chainPolicyFlags | 0x80000000L);
										rc = ValidateCertsAssociatedWithCustomInstance(pcContext, (bIsServer == false) ? targetName : "", bIsServer == false ? 2u : 1u, ref summary, ref subject, ref issuer, ref certificate, ref chain);
										chainPolicyFlags = chainPolicyFlags & 0x7FFFFFFF;
									}
								}
								catch (Exception) {
								}
							}

							// Revocation checks run only when the chain already passed and OCSP or
							// CRL sources are configured. A failure sets status 1359 and uses the
							// checker's message as the summary.
							if (rc == 0 && (verificationOptions.OcspCount > 0 || verificationOptions.CrlCount > 0)) {
								int policyFlags = verificationOptions.GetCheckFlags();
								string[] chainCerts = ChainValidator.SplitCertificates(chain);
								CertificateHandle cert = new CertificateHandle(7, chainCerts[0], "", subject);

								string[] result = new string[1];
								string[] errMsg = new string[1];

								uint retStatus = ChainValidator.Verify(cert, new ObjectList2(), chain, "", 0, "", "", result, errMsg, policyFlags);

								if (retStatus == 0) {
									eventHandler.FireSSLStatus("OCSP/CRL check OK.");
									rc = 0;
									summary = "OK";
								}
								else {
									rc = 1359;

									summary = errMsg[0];
									eventHandler.FireSSLStatus(summary);
									ReportError(new ApiException(280, "OCSP/CRL check failed"));
								}
							}

							// When the chain failed for an untrusted root, it is retried against the
							// configured trusted CA certificates, with the host name and revocation
							// still checked. The first chain entry is the end-entity certificate and
							// the rest are offered as issuers.
							if ((rc == unchecked((int)0x800B0109) || rc == unchecked((int)0x800B010A)) && !StringUtil2.IsNullOrEmpty(this.trustedCaCertificates)) {
								string[] chainCerts = ChainValidator.SplitCertificates(chain);

								CertificateHandle cert = new CertificateHandle(7, chainCerts[0], "", "*");

								ObjectList2 issuerList = new ObjectList2();

								for (int i = 1; i < chainCerts.Length; i++) {
									issuerList.Add(chainCerts[i]);
								}

								string[] result = new string[1];
								string[] errMsg = new string[1];

								uint retStatus = ChainValidator.Verify(cert, issuerList, this.trustedCaCertificates, "", 0, "", "", result, errMsg, verificationOptions.GetCheckFlags());
								// The host name counts as matching in the server role, when bit
								// 0x80000000 is set, when there is no target, or when the subject
								// or an alternative name matches.
								bool nameOk = bIsServer || (this.chainPolicyFlags & 0x80000000L) != 0 || StringUtil2.IsNullOrEmpty(targetName) ||
									HostNameMatcher.MatchesName(cert.GetSubject(), targetName) || HostNameMatcher.MatchesAnyName(cert.GetSubjectAltNames(), targetName);

								if (retStatus == 0 && nameOk) {
									eventHandler.FireSSLStatus("Verified certificate chain with trusted CA certificates successfully");

									rc = 0;
									summary = "OK";
								}
								else {
									eventHandler.FireSSLStatus("Verification of certificate chain with trusted CA certificates failed");
								}
							}

							// A remaining failure is reported but does not abort here; the
							// listener decides through actionFlag.
							if (rc != 0) {
								string str = "Error verifying " + strServerOrClient + " certificate: " + rc.ToString("X8");
								eventHandler.FireSSLStatus(str);

								ReportError(new ApiException(280, str));
							}
						}

						// The listener gets the validation result as the default answer and may
						// change it to accept or reject the certificate.
						bool[] actionFlag = new bool[] { rc == 0 };

						eventHandler.FireSSLServerAuthentication(StringUtil2.GetBytes(certificate), subject, issuer, summary, actionFlag);

						if (!actionFlag[0]) {
							eventHandler.FireSSLStatus(strServerOrClient + " certificate verification failed. Aborting connection...");

							FinishHandshake(new SystemException(strServerOrClient + " certificate verification failed. Connection aborted."));
							return false;
						}
					}
					finally {
						// The peer certificate context is freed whether validation succeeded,
						// failed or threw.
						if (pcContext != IntPtr.Zero) {
							WinSSL.CertFreeCertificateContext(pcContext);
						}
					}
				}

				// The flags are set before QueryStreamSizes and FinishHandshake so that the sink,
				// when told the handshake is done, can already send encrypted data.
				this.handshaking = false;
				this.handshakeCompleted = this.contextOpen = true;

				this.eventHandler.FireSSLStatus(this.GetConnectionInfo());
				this.QueryStreamSizes();
				this.FinishHandshake(null);
			}

			// The server has asked for a client certificate. Returning true runs another handshake
			// step on the same buffered bytes.
			if (ret == SEC_I_INCOMPLETE_CREDENTIALS) {
				eventHandler.FireSSLStatus("Client certificate requested from server.");

				if (client == true && clientCertificate == null) {
					eventHandler.FireSSLStatus("Client certificate is not specified.");
				}

				return true;
			}

			// More bytes remain than the consumed point, so another step may find a complete
			// record.
			return bufferedBytes > decryptedBytes;
		}

		/// <summary>
		/// Each protocol is recognised by a pair of bits. Example: 0xF00 gives "Enabling TLS
		/// versions: TLS1.2 TLS1.1 ", and 0 gives the prefix alone.
		/// </summary>
		private string GetProtocolVersions(int version) {
			string versionsMessage = "Enabling TLS versions: ";
			if ((version & 0x3000) != 0)
				versionsMessage += "TLS1.3 ";
			if ((version & 0xC00) != 0)
				versionsMessage += "TLS1.2 ";
			if ((version & 0x300) != 0)
				versionsMessage += "TLS1.1 ";
			if ((version & 0xC0) != 0)
				versionsMessage += "TLS1.0 ";
			if ((version & 0x30) != 0)
				versionsMessage += "SSL3.0 ";
			if ((version & 0xC) != 0)
				versionsMessage += "SSL2.0 ";
			if ((version & 0xC0000000L) != 0)
				versionsMessage += "UNI ";
			if ((version & 0x3) != 0)
				versionsMessage += "PCT1";

			return versionsMessage;
		}

		/// <summary>
		/// Builds an alert record with the given code and sends it. Failure to build the alert
		/// throws an ApiException.
		/// </summary>
		private void SendAlertCode(bool isClient, int alertCode) {
			SecBuffer pOutBuffer;
			pOutBuffer = default(SecBuffer);

			uint contextAttributes = REQUEST_FLAGS;

			int ret = SSLSockFilter.BuildAlertMessage(ref pOutBuffer, clientCreds.GetHandle(), securityContext, contextAttributes, !client, isClient, (uint)alertCode);

			if (ret < 0) {
				throw new ApiException(string.Format("Error during build alert message: {0}", NSSystem.FormatMessage(ret)));
			}

			if (SSLSockFilter.GetPVBuffer(pOutBuffer) != IntPtr.Zero && pOutBuffer.cbBuffer != 0) {
				try {
					Send2WinsockACK(pOutBuffer);
				}
				finally {
					SSLSockFilter.FreeContextBuffer(pOutBuffer);
				}
			}
		}

		/// <summary>
		/// Describes the negotiated protocol, cipher, hash and key exchange, and stores five
		/// entries in connStatusInfo. Unrecognised codes are shown in hex. If the query fails, a
		/// fixed message is returned and the table is left unchanged.
		/// </summary>
		private string GetConnectionInfo() {
			string info = "Negotiated SSL parameters:";

			uint keySize = 0;

			SecPkgContext_ConnectionInfo sci = default(SecPkgContext_ConnectionInfo);
			if (SSLSockFilter.QueryContextAttributes(securityContext, ref sci) != 0) {
				return "Connection info not available.";
			}

			info += " Protocol: ";
			string protocol = "";
			switch (sci.dwProtocol) {
				case 0x1000:
				case 0x2000:
					protocol = "TLS1.3";
					break;
				case 0x400:
				case 0x800:
					protocol = "TLS1.2";
					break;
				case 0x100:
				case 0x200:
					protocol = "TLS1.1";
					break;
				case 0x40:
				case 0x80:
					protocol = "TLS1";
					break;
				case 0x10:
				case 0x20:
					protocol = "SSL3";
					break;
				case 0x4:
				case 0x8:
					protocol = "SSL2";
					break;
				case 0x1:
				case 0x2:
					protocol = "PCT1";
					break;
				default:
					protocol = sci.dwProtocol.ToString("X8");
					break;
			}
			info += protocol;

			info += " Cipher: ";
			string cipher = "";
			switch (sci.aiCipher) {
				case 0x6801:
					cipher = "RC4";
					break;
				case 0x6603:
					cipher = "Triple DES";
					break;
				case 0x6602:
					cipher = "RC2";
					break;
				case 0x6601:
				case 0x660C:
					cipher = "DES";
					break;
				case 0x660A:
					cipher = "Skipjack";
					break;
				case 0x660E:
				case 0x660F:
				case 0x6610:
				case 0x6611:
					cipher = "AES";
					break;
				default:
					cipher = sci.aiCipher.ToString("X4");
					break;
			}

			info += cipher;
			info += " Cipher strength: " + (int)sci.dwCipherStrength;

			info += " Hash: ";
			switch (sci.aiHash) {
				case 0x8003:
					info += "MD5";
					keySize = 128;
					break;
				case 0x8004:
					info += "SHA";
					keySize = 160;
					break;
				case 0x800C:
					info += "SHA256";
					keySize = 256;
					break;
				case 0x800D:
					info += "SHA384";
					keySize = 384;
					break;
				case 0x800E:
					info += "SHA512";
					keySize = 512;
					break;
				default:
					info += sci.aiHash.ToString("X4");
					break;
			}

			// When the reported hash strength is 0, the size implied by the hash is used. For
			// example, SHA256 with strength 0 shows 256.
			info += " Hash strength: " + (sci.dwHashStrength == 0 ? keySize : sci.dwHashStrength);

			info += " Key exchange: ";
			string keyExch = "";
			switch (sci.aiExch) {
				case 0x2400:
				case 0xA400:
					keyExch = "RSA";
					break;
				case 0xAA04:
					keyExch = "KEA";
					break;
				case 0xAA02:
					keyExch = "DH Ephemeral";
					break;
				case 0xAE06:
					keyExch = "ECDH Ephemeral RSA";
					break;
				default:
					keyExch = sci.aiExch.ToString("X4");
					break;
			}

			info += keyExch + " Key exchange strength: " + (int)sci.dwExchStrength;

			CollectionUtil.Put(connStatusInfo, "SSLNegotiatedVersion", protocol);
			CollectionUtil.Put(connStatusInfo, "SSLNegotiatedCipher", cipher);
			CollectionUtil.Put(connStatusInfo, "SSLNegotiatedKeySize", ((int)sci.dwCipherStrength).ToString());
			CollectionUtil.Put(connStatusInfo, "SSLNegotiatedKeyExchange", keyExch);
			CollectionUtil.Put(connStatusInfo, "SSLNegotiatedKeyExchangeSize", ((int)sci.dwExchStrength).ToString());

			return info;
		}

		/// <summary>
		/// Always throws the given exception.
		/// </summary>
		private void ThrowException(Exception e) {
			throw e;
		}

		/// <summary>
		/// A null argument means success. On failure the connection is closed via CloseFromError
		/// first; then a ChatSession listener gets FireConnected with the error or null, and the
		/// sink is told the handshake finished in both cases.
		/// </summary>
		private void FinishHandshake(Exception e) {
			ApiException be = null;
			if (e != null) {
				if (e is ApiException) be = (ApiException)e;
				else be = new ApiException(e);
				CloseFromError(be);
			}

			if (this.eventHandler != null) {
				ChatSession bs = this.eventHandler as ChatSession;
				if (bs != null) bs.FireConnected(be);
			}

			if (this.receiver != null) this.receiver.OnHandshakeCompleted();
		}

		/// <summary>
		/// Returns null when no names are configured. Otherwise it writes a 4-byte total of the
		/// list length plus 6, the 4-byte value 2, a 2-byte list length, then each name prefixed by
		/// its length byte. Names over 255 characters are skipped. Example: "h2" gives a 3-byte
		/// list and a leading total of 9.
		/// </summary>
		private byte[] BuildALPNReqData() {
			if (StringUtil2.IsNullOrEmpty(this.alpn))
				return null;

			string[] supported_protocols = StringUtil2.Split(this.alpn, ",");

			if (supported_protocols.Length == 0)
				return null;

			ByteWriter protocols = new ByteWriter();

			byte[] nego_protocols;
			foreach (var i in supported_protocols) {
				if (i.Length > 255) {
					continue;
				}

				protocols.WriteByte((byte)(i.Length & 0xFF));
				protocols.WriteBytes(StringUtil2.GetBytes(i));
			}

			nego_protocols = protocols.ToArray();

			ByteWriter nego_data = new ByteWriter();

			nego_data.WriteInt32(nego_protocols.Length + 4 + 2);
			nego_data.WriteInt32(2);
			nego_data.WriteUInt16(nego_protocols.Length);
			nego_data.WriteBytes(nego_protocols);

			return nego_data.ToArray();
		}

		/// <summary>
		/// Walks the 5-byte record header and returns false if the record claims more bytes than
		/// data holds. It then reads the ServerHello fields up to the extension block. length ends
		/// up as the handshake body length. Any read past the end returns false.
		/// </summary>
		bool ParseServerHello(byte[] data, ref int length) {
			try {
				ByteReader rd = new ByteReader();
				rd.SetBuffer(data);

				rd.ReadByte();
				rd.ReadUInt16();

				length = rd.ReadUInt16();

				if (length + 5 > data.Length) {
					return false;
				}

				if (length >= 16384) {
					eventHandler.FireSSLStatus("Error in response record: The server returned a record larger than the maximum supported size (16K).");
				}

				rd.ReadByte();
				length = rd.ReadUInt24();
				rd.ReadUInt16();

				rd.ReadBytes(32);
				rd.ReadBytes(rd.ReadByte());
				rd.ReadUInt16();
				rd.ReadByte();

				int extLen = rd.ReadUInt16();

				// The extensions must end exactly where the handshake body does: body length plus
				// the 5-byte record header and 4-byte handshake header. Example: a 70-byte body
				// must end at byte 79.
				if (rd.GetPosition() + extLen != length + 9) {
					return false;
				}

				while (extLen > 0) {
					int extType = rd.ReadUInt16();
					int extLength = rd.ReadUInt16();
					switch (extType) {
						// Extension 16 carries the selected protocol names, which are appended to
						// selectedAlpn separated by commas.
						case 16:
							int protocolListBytes = rd.ReadUInt16();
							while (protocolListBytes > 0) {
								int alpn_length = rd.ReadByte();
								if (this.selectedAlpn.Length > 0) this.selectedAlpn += ",";
								this.selectedAlpn += StringUtil2.GetString(rd.ReadBytes(alpn_length));

								protocolListBytes -= (alpn_length + 1);
							}

							break;
						default:
							rd.ReadBytes(extLength);
							break;
					}

					extLen -= (4 + extLength);
				}
			}
			catch {
				return false;
			}

			return true;
		}

		/// <summary>
		/// Follows the same layout as ParseServerHello, but skips the cipher suite list and
		/// compression methods and skips every extension. It returns false when the extension
		/// lengths do not add up exactly.
		/// </summary>
		bool ParseClientHello(byte[] buffer, ref int offset) {
			try {
				ByteReader rd = new ByteReader();
				rd.SetBuffer(buffer);

				rd.ReadByte();
				rd.ReadUInt16();

				offset = rd.ReadUInt16();

				if (offset + 5 > buffer.Length) {
					return false;
				}

				if (offset >= 16384) {
					eventHandler.FireSSLStatus("Error in response record: The client returned a record larger than the maximum supported size (16K).");
				}

				rd.ReadByte();
				offset = rd.ReadUInt24();
				rd.ReadUInt16();

				rd.ReadBytes(32);
				rd.ReadBytes(rd.ReadByte());
				rd.ReadBytes(rd.ReadUInt16());

				rd.ReadBytes(rd.ReadByte());
				int extLen = rd.ReadUInt16();

				if ((rd.GetPosition() + extLen) != (offset + 9)) {
					return false;
				}

				while (extLen > 0) {
					rd.ReadUInt16();
					int extLength = rd.ReadUInt16();

					rd.ReadBytes(extLength);

					extLen -= (4 + extLength);
				}

				if (extLen != 0) {
					return false;
				}
			}
			catch {
				return false;
			}

			return true;
		}

		/// <summary>
		/// Returns the byte at offset 5, the handshake message type, or -1 when the buffer is too
		/// short.
		/// </summary>
		int GetHandshakeType(byte[] buffer) {
			int result = 0;

			try {
				ByteReader reader = new ByteReader();

				reader.SetBuffer(buffer);
				reader.ReadByte();
				reader.ReadUInt16();
				reader.ReadUInt16();

				result = reader.ReadByte();
			}
			catch {
				result = -1;
			}

			return result;
		}

		/// <summary>
		/// Lists the cipher suite names offered in a ClientHello, one per line. The suite list
		/// length is halved because each suite takes two bytes. Malformed input yields an empty
		/// string.
		/// </summary>
		private string DumpClientHello(byte[] buffer) {
			TextBuilder strBuilder = new TextBuilder();

			try {
				ByteReader reader = new ByteReader();
				reader.SetBuffer(buffer);
				reader.ReadByte();
				reader.ReadUInt16();
				reader.ReadUInt16();

				reader.ReadByte();
				reader.ReadUInt24();
				reader.ReadUInt16();
				reader.ReadBytes(32);
				reader.ReadBytes(reader.ReadByte());

				int cipherSuitesNum = reader.ReadUInt16() / 2;

				strBuilder.Append("Cipher Suites:\r\n    ");
				for (int i = 0; i < cipherSuitesNum; i++) {
					int cipherCode = reader.ReadUInt16() & 0xFFFF;

					if (i > 0) strBuilder.Append(";\r\n    ");

					strBuilder.Append(CipherSuiteNames.GetName(cipherCode));
				}
			}
			catch {
				strBuilder.SetLength(0);
			}

			return strBuilder.GetText();
		}

		/// <summary>
		/// Reads the version from bytes 1-2 of the record header, not from the handshake body. For
		/// example, 0x0303 is shown as TLS1.2.
		/// </summary>
		private string DumpSelectedProtocolVersion(byte[] serverHello) {
			TextBuilder strBuilder = new TextBuilder();

			try {
				ByteReader reader = new ByteReader();
				reader.SetBuffer(serverHello);
				reader.ReadByte();
				int version = reader.ReadUInt16();

				strBuilder.Append("Selected TLS Version: ");
				switch (version) {
					case 0x0303:
						strBuilder.Append("TLS1.2");
						break;
					case 0x0302:
						strBuilder.Append("TLS1.1");
						break;
					case 0x0301:
						strBuilder.Append("TLS1.0");
						break;
					case 0x0300:
						strBuilder.Append("SSL3.0");
						break;
					default:
						strBuilder.Append("Unknown (" + version + ")");
						break;
				}
			}
			catch {
				strBuilder.SetLength(0);
			}

			return strBuilder.GetText();
		}

		/// <summary>
		/// Reads the cipher suite that follows the session id in a ServerHello and logs its name.
		/// </summary>
		private string DumpSelectedCipherSuite(byte[] serverHello) {
			TextBuilder strBuilder = new TextBuilder();

			try {
				ByteReader reader = new ByteReader();
				reader.SetBuffer(serverHello);
				reader.ReadByte();
				reader.ReadUInt16();
				reader.ReadUInt16();

				reader.ReadByte();
				reader.ReadUInt24();
				reader.ReadUInt16();
				reader.ReadBytes(32);
				reader.ReadBytes(reader.ReadByte());

				int cipherCode = reader.ReadUInt16() & 0xFFFF;

				strBuilder.Append("Selected Cipher Suite: ");
				strBuilder.Append(CipherSuiteNames.GetName(cipherCode));

				string cipherString = CipherSuiteNames.GetName(cipherCode);
				try {
					// Keeps only the part of the name before " (". If the name has no "(",
					// Substring throws, and nothing is stored in the table.
					cipherString = cipherString.Substring(0, cipherString.IndexOf("(") - 1);
					CollectionUtil.Put(connStatusInfo, "SSLNegotiatedCipherSuite", cipherString);
				}
				catch (Exception) {
				}
			}
			catch {
				strBuilder.SetLength(0);
			}

			return strBuilder.GetText();
		}

	}
}
