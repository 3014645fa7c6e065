/*
 * Runs the client side of a TLS 1.3 handshake for a QUIC connection and turns its secrets into
 * per-space packet keys. BuildClientHelloAsync starts a fresh transcript and key pair.
 * ProcessHandshakeDataAsync reassembles server messages from CRYPTO data and dispatches them by
 * type. Every message joins one shared transcript in arrival order, so each later hash covers
 * exactly the messages before it. A ServerHello installs the Handshake keys, the Certificate and
 * CertificateVerify are checked, and a verified server Finished installs the 1-RTT keys and hands
 * the client Finished to the connection; Initial keys come separately from SetInitialKeys.
 */
using System;
using System.Collections;
using System.IO;
using System.Net.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The TLS 1.3 client handshake of a QUIC connection (RFC 9001): its messages travel in CRYPTO frames, and
	/// its secrets give the packet protection keys of the Initial, Handshake and application data spaces.
	/// Offers TLS_AES_128_GCM_SHA256 with an X25519 key share, the ALPN protocol and the QUIC transport
	/// parameters; checks the server's Finished and answers with its own.
	/// </summary>
	internal sealed class TlsSession {
		private const string Hash = "SHA256";
		private const int KeyLength = 16;
		/// <summary>
		/// Salt of the HKDF extract in SetInitialKeys; combined with the client's destination id it
		/// gives the Initial secret.
		/// </summary>
		private static readonly byte[] InitialSalt = StringUtil2.FromHex("38762cf7f55934b34d179ae6a4c80cadccbb7f0a");
		/// <summary>
		/// Key and nonce of the GCM computation in CheckRetryIntegrity.
		/// </summary>
		private static readonly byte[] RetryKey = StringUtil2.FromHex("be0c690b9f66575a1d766b54e368c84e");
		private static readonly byte[] RetryNonce = StringUtil2.FromHex("461599d35d632bf2239825bb");

		private readonly IQuicConnection connection;
		/// <summary>The ALPN protocol offered ("h3" for HTTP/3).</summary>
		public string Alpn = "h3";
		/// <summary>The length of this side's connection ids (ConnectionIdSource).</summary>
		public int LocalIdLength = 8;

		/// <summary>
		/// Indexed by packet number space: 0 Initial, 1 Handshake, 2 application data; an entry
		/// stays null until its keys are derived.
		/// </summary>
		private PacketKeys[] writeKeys;
		private PacketKeys[] readKeys;
		/// <summary>
		/// -1 means no packet yet in that space; UpdateLargestPacketNumber only ever raises these.
		/// </summary>
		private long[] largestReceived;
		private long[] largestAcked;
		private byte[] initialDestination;
		private byte[] retryToken;
		private RetryPacket lastRetry;
		/// <summary>
		/// The X25519 scalar behind the ClientHello's key share; ReadServerHello multiplies it with
		/// the server's share, so it must come from the same BuildClientHelloAsync call.
		/// </summary>
		private byte[] privateKey;
		/// <summary>
		/// TranscriptHash hashes its whole content, so when each Write happens decides what a
		/// derived secret, signature or Finished covers.
		/// </summary>
		private MemoryStream transcript;
		/// <summary>
		/// Server bytes that do not yet form a whole message, carried over between
		/// ProcessHandshakeDataAsync calls.
		/// </summary>
		private MemoryStream incoming;
		private byte[] handshakeSecret, clientHandshakeSecret, serverHandshakeSecret;
		private TransportParameters peerParameters;
		private string negotiatedAlpn;
		private byte[] serverCertificate;
		/// <summary>
		/// Set only when the server Finished verifies; GetNegotiatedSettings reports nothing before
		/// that.
		/// </summary>
		private bool finished;
		/// <summary>The host name the handshake is for (SNI, certificate name check).</summary>
		private string serverName = "";

		public TlsSession(IQuicConnection connection) {
			this.connection = connection;
			// Reset is what creates the key and packet number arrays, so it must run before any
			// other member is used.
			Reset();
		}

		/// <summary>Forgets the keys and the handshake, for a new connection.</summary>
		public void Reset() {
			writeKeys = new PacketKeys[3];
			readKeys = new PacketKeys[3];
			largestReceived = new long[] { -1, -1, -1 };
			largestAcked = new long[] { -1, -1, -1 };
			initialDestination = null;
			retryToken = CharsetHolder.Empty;
			lastRetry = null;
			transcript = new MemoryStream();
			incoming = new MemoryStream();
			handshakeSecret = clientHandshakeSecret = serverHandshakeSecret = null;
			peerParameters = null;
			negotiatedAlpn = null;
			serverCertificate = null;
			finished = false;
		}

		public void Log(string message) { connection.LogDebug("[TLS] " + message); }

		// ---- keys ----
		/// <summary>The destination id of the client's Initial: the Initial keys come from it (RFC 9001 5.2).</summary>
		public void SetInitialKeys(byte[] destinationId) {
			// The same id again leaves the existing keys alone; a different id rebuilds both
			// directions.
			if (initialDestination != null && ByteBuffer3.BytesEqual(initialDestination, destinationId)) return;
			initialDestination = destinationId;
			// Both directional secrets are 32 bytes, the SHA-256 output length, and each
			// PacketKeys is built with the 16-byte KeyLength.
			byte[] initialSecret = CipherSuiteNames.HkdfExtract(Hash, InitialSalt, destinationId);
			writeKeys[0] = new PacketKeys(Hash, ExpandLabel(initialSecret, "client in", 32), KeyLength);
			readKeys[0] = new PacketKeys(Hash, ExpandLabel(initialSecret, "server in", 32), KeyLength);
		}

		public PacketKeys GetWriteKeys(int space) { return writeKeys[space]; }
		public PacketKeys GetReadKeys(int space) { return readKeys[space]; }
		/// <summary>The Handshake keys (null until the ServerHello).</summary>
		public PacketKeys GetHandshakeWriteKeys() { return writeKeys[1]; }
		public PacketKeys GetHandshakeReadKeys() { return readKeys[1]; }
		/// <summary>True once Handshake packets can be decrypted.</summary>
		public bool HasHandshakeKeys() { return readKeys[1] != null; }
		/// <summary>True once 1-RTT packets can be decrypted.</summary>
		public bool HasOneRttKeys() { return readKeys[2] != null; }

		/// <summary>The largest packet number received (sent false) or acknowledged by the peer (sent true) in a space.</summary>
		public void UpdateLargestPacketNumber(int space, bool sent, long number) {
			// A negative space is ignored here and reads as -1 in GetLargestReceived.
			if (space < 0) return;
			long[] target = sent ? largestAcked : largestReceived;
			// Only a larger number replaces the stored one, so reordered or repeated packets never
			// lower it.
			if (number > target[space]) target[space] = number;
		}
		public long GetLargestReceived(int space) { return space < 0 ? -1 : largestReceived[space]; }

		// ---- Retry ----
		public void OnRetry(RetryPacket retry) { lastRetry = retry; }
		public byte[] GetRetryToken() { return retryToken; }

		/// <summary>The Retry integrity tag (RFC 9001 5.8) of the last Retry, for the original destination id;
		/// the Retry's token goes into the later Initials.</summary>
		public byte[] CheckRetryIntegrity(byte[] originalId, byte[] token) {
			// Without a Retry there is no tag to compute, and the empty array comes back.
			if (lastRetry == null) return CharsetHolder.Empty;
			// The pseudo-packet: one length byte for the original destination id, the id itself,
			// then the Retry's pseudo bytes; an 8-byte id starts it with 0x08.
			byte[] pseudo = Asn1Node.Concat(new byte[] { (byte)originalId.Length }, originalId, lastRetry.Pseudo);
			byte[] tag = new GcmCipher(RetryKey).Encrypt(RetryNonce, pseudo, CharsetHolder.Empty);
			// The token is kept only when the computed tag equals the Retry's; otherwise the
			// earlier token stays. The computed tag is returned either way, and a null token is
			// stored as empty.
			if (ByteBuffer3.BytesEqual(tag, lastRetry.Tag)) retryToken = token ?? CharsetHolder.Empty;
			return tag;
		}

		// ---- handshake ----
		/// <summary>The ClientHello with the transport parameters: it starts the transcript (again after a Retry).</summary>
		public Task<byte[]> BuildClientHelloAsync(TransportParameters parameters) {
			// A fresh transcript and buffer, so a second ClientHello after a Retry hashes neither
			// the first one nor leftover server bytes.
			transcript = new MemoryStream();
			incoming = new MemoryStream();
			// The limits given to the peer are the windows the connection's flow controllers start from.
			parameters.MaxData = connection.GetInitialMaxData();
			parameters.StreamData = connection.GetStreamWindow();
			// A new key for each ClientHello; the share sent in extension 51 is this scalar times
			// the base point.
			privateKey = new byte[32];
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(privateKey);
			byte[] random = new byte[32];
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(random);
			PacketBuffer2 extensions = new PacketBuffer2();
			string host = connection.GetRemoteHostName();
			// serverName keeps whichever value is used, an IP literal included, for the
			// certificate name check.
			if (string.IsNullOrEmpty(host)) host = connection.GetRemoteHost();
			serverName = host;
			System.Net.IPAddress address;
			// The server name extension is sent only for names, not IP literals. For host "a.b":
			// list length 6, name type 0, name length 3, then the 3 bytes.
			if (!string.IsNullOrEmpty(host) && !System.Net.IPAddress.TryParse(host, out address)) {
				byte[] name = Encoding.ASCII.GetBytes(host);
				PutExtension(extensions, 0, Asn1Node.Concat(U16(name.Length + 3), new byte[] { 0 }, U16(name.Length), name));
			}
			// Supported groups: one entry, 0x001d, the group of the X25519 key share below.
			PutExtension(extensions, 10, Asn1Node.Concat(U16(2), U16(0x001d)));
			byte[] schemes = StringUtil2.FromHex("0804040308050503080605030401050106010201");
			PutExtension(extensions, 13, Asn1Node.Concat(U16(schemes.Length), schemes));
			if (!string.IsNullOrEmpty(Alpn)) {
				byte[] protocol = Encoding.ASCII.GetBytes(Alpn);
				PutExtension(extensions, 16, Asn1Node.Concat(U16(protocol.Length + 1), new byte[] { (byte)protocol.Length }, protocol));
			}
			// Supported versions: a 2-byte list holding only 0x0304, the 772 later set as Version
			// in VerifyServerSignature.
			PutExtension(extensions, 43, new byte[] { 2, 3, 4 });
			// Key share entry length 36 = 2 for the group, 2 for the key length, 32 for the public
			// key.
			PutExtension(extensions, 51, Asn1Node.Concat(U16(36), U16(0x001d), U16(32), X25519.Multiply(privateKey, X25519.BasePoint)));
			PutExtension(extensions, 0x39, parameters.Encode());
			byte[] ext = extensions.ToArray();
			// Legacy version 3,3, the random, an empty session id, a 2-byte suite list holding
			// 0x1301, one null compression method, then the extensions.
			byte[] body = Asn1Node.Concat(new byte[] { 3, 3 }, random, new byte[] { 0 }, U16(2), U16(0x1301), new byte[] { 1, 0 }, U16(ext.Length), ext);
			byte[] message = Message(1, body);
			// The ClientHello is the first transcript entry, so every later hash starts from it.
			transcript.Write(message, 0, message.Length);
			Log("ClientHello sent");
			return Task.FromResult(message);
		}

		/// <summary>Takes the server's handshake bytes of a CRYPTO stream and handles each whole message.</summary>
		public async Task ProcessHandshakeDataAsync(byte[] data) {
			incoming.Write(data, 0, data.Length);
			while (true) {
				byte[] buffered = incoming.ToArray();
				// Each message has a 4-byte header: a type byte and a 24-bit body length. A header
				// of 02 00 00 5a needs 94 buffered bytes before the message is taken.
				if (buffered.Length < 4) return;
				int length = buffered[1] << 16 | buffered[2] << 8 | buffered[3];
				if (buffered.Length < 4 + length) return;
				byte[] message = StringUtil2.Copy(buffered, 0, 4 + length);
				// The bytes after the message become the new buffer and the loop repeats, so one
				// call may handle several messages or none.
				incoming = new MemoryStream();
				incoming.Write(buffered, 4 + length, buffered.Length - 4 - length);
				// Awaited, so messages are handled one at a time in arrival order.
				await HandleMessageAsync(buffered[0], message);
			}
		}

		private async Task HandleMessageAsync(int type, byte[] message) {
			PacketBuffer2 body = new PacketBuffer2(StringUtil2.Copy(message, 4, message.Length - 4));
			switch (type) {
				case 2:
					// The shared secret needs no transcript, but DeriveHandshakeKeys hashes it, so
					// the ServerHello must be written in between.
					ReadServerHello(body);
					transcript.Write(message, 0, message.Length);
					DeriveHandshakeKeys();
					Log("ServerHello received, Handshake keys ready");
					break;
				case 8:
					ReadEncryptedExtensions(body);
					transcript.Write(message, 0, message.Length);
					break;
				case 11:
					// Skips the request context, then the 24-bit list length; only the first
					// entry's certificate is kept, and the rest of the list is not read.
					body.Skip(body.ReadUInt8());
					body.ReadUInt24();
					if (body.GetRemaining() < 3) throw new ApiException(1999, "The server sent no certificate.");
					serverCertificate = body.ReadBytes(body.ReadUInt24());
					transcript.Write(message, 0, message.Length);
					AuthenticateServer();
					break;
				case 15:
					// Verified before it is written, because the signature covers the transcript
					// only through the Certificate.
					VerifyServerSignature(body);
					transcript.Write(message, 0, message.Length);
					break;
				case 20:
					// FinishAsync writes this message itself, after checking it against a
					// transcript that excludes it.
					await FinishAsync(body, message);
					break;
				default:
					// Other messages (NewSessionTicket comes only after the handshake) join the transcript.
					transcript.Write(message, 0, message.Length);
					break;
			}
		}

		private void ReadServerHello(PacketBuffer2 body) {
			// Skips the legacy version; a random equal to the SHA-256 of the text
			// "HelloRetryRequest" marks a HelloRetryRequest, which is refused.
			body.Skip(2);
			byte[] random = body.ReadBytes(32);
			if (ByteBuffer3.BytesEqual(random, HashFactory.CreateHash(Hash).ComputeHash(Encoding.ASCII.GetBytes("HelloRetryRequest")))) {
				throw new ApiException(1999, "TLS HelloRetryRequest is not supported.");
			}
			// Skips the echoed session id; only suite 0x1301 is accepted, and the compression byte
			// is read and ignored.
			body.Skip(body.ReadUInt8());
			int suite = body.ReadUInt16();
			if (suite != 0x1301) throw new ApiException(1999, "The server chose an unsupported cipher suite: " + suite);
			body.ReadUInt8();
			// end is an absolute position: the extensions' length plus the position where they
			// start.
			int end = body.ReadUInt16() + body.GetPosition();
			byte[] serverShare = null;
			while (body.GetPosition() < end) {
				int extType = body.ReadUInt16();
				byte[] value = body.ReadBytes(body.ReadUInt16());
				// A key share value holds the group and the key length, 2 bytes each, before the
				// key, so the server's public key starts at offset 4; other extensions are read
				// past.
				if (extType == 51 && value.Length >= 4) serverShare = StringUtil2.Copy(value, 4, value.Length - 4);
			}
			if (serverShare == null) throw new ApiException(1999, "The ServerHello has no key share.");
			byte[] shared = X25519.Multiply(privateKey, serverShare);
			// The TLS 1.3 key schedule without a pre-shared key: early secret, then "derived" over
			// an empty hash, then extract with the X25519 shared secret.
			byte[] early = CipherSuiteNames.HkdfExtract(Hash, null, new byte[32]);
			handshakeSecret = CipherSuiteNames.HkdfExtract(Hash, DeriveSecret(early, "derived", CharsetHolder.Empty), shared);
		}

		private void DeriveHandshakeKeys() {
			// This hash covers the ClientHello and ServerHello, and both traffic secrets use it.
			byte[] hash = TranscriptHash();
			clientHandshakeSecret = CipherSuiteNames.DeriveSecret(Hash, handshakeSecret, Encoding.ASCII.GetBytes("c hs traffic"), hash, 0);
			serverHandshakeSecret = CipherSuiteNames.DeriveSecret(Hash, handshakeSecret, Encoding.ASCII.GetBytes("s hs traffic"), hash, 0);
			writeKeys[1] = new PacketKeys(Hash, clientHandshakeSecret, KeyLength);
			readKeys[1] = new PacketKeys(Hash, serverHandshakeSecret, KeyLength);
		}

		private void ReadEncryptedExtensions(PacketBuffer2 body) {
			// The same absolute-end loop as in ReadServerHello; unknown extensions are read past.
			int end = body.ReadUInt16() + body.GetPosition();
			while (body.GetPosition() < end) {
				int extType = body.ReadUInt16();
				byte[] value = body.ReadBytes(body.ReadUInt16());
				if (extType == 0x39) peerParameters = TransportParameters.Decode(value);
				else if (extType == 16 && value.Length > 3) negotiatedAlpn = Encoding.ASCII.GetString(value, 3, value[2]);
			}
			// A missing transport parameters extension ends the handshake here, so
			// GetPeerParameters is non-null after this message.
			if (peerParameters == null) throw new ApiException(1999, "The server sent no QUIC transport parameters.");
		}

		private async Task FinishAsync(PacketBuffer2 body, byte[] message) {
			// The server Finished must equal an HMAC, keyed from the server handshake secret, over
			// the transcript through CertificateVerify.
			byte[] expected = HashFactory.HMAC(Hash, ExpandLabel(serverHandshakeSecret, "finished", 32), TranscriptHash());
			if (!ByteBuffer3.BytesEqual(expected, body.ReadRest())) throw new ApiException(1999, "The server's TLS Finished does not verify.");
			transcript.Write(message, 0, message.Length);
			// From here on the hash includes the server Finished; the application secrets and the
			// client Finished both use it.
			byte[] hash = TranscriptHash();
			// The master secret: the "derived" step from the handshake secret, then an extract
			// with 32 zero bytes.
			byte[] master = CipherSuiteNames.HkdfExtract(Hash, DeriveSecret(handshakeSecret, "derived", CharsetHolder.Empty), new byte[32]);
			byte[] clientApp = CipherSuiteNames.DeriveSecret(Hash, master, Encoding.ASCII.GetBytes("c ap traffic"), hash, 0);
			byte[] serverApp = CipherSuiteNames.DeriveSecret(Hash, master, Encoding.ASCII.GetBytes("s ap traffic"), hash, 0);
			byte[] verify = HashFactory.HMAC(Hash, ExpandLabel(clientHandshakeSecret, "finished", 32), hash);
			// A 32-byte HMAC gives the header 14 00 00 20.
			byte[] clientFinished = Message(20, verify);
			transcript.Write(clientFinished, 0, clientFinished.Length);
			// The 1-RTT keys are installed before the client Finished is handed to the connection
			// and FinishHandshakeAsync runs, so both can already use them.
			writeKeys[2] = new PacketKeys(Hash, clientApp, KeyLength);
			readKeys[2] = new PacketKeys(Hash, serverApp, KeyLength);
			finished = true;
			Log("Server Finished verified, 1-RTT keys ready");
			await connection.SendClientHelloAsync(clientFinished);
			await connection.FinishHandshakeAsync();
		}

		/// <summary>The server's transport parameters.</summary>
		public TransportParameters GetPeerParameters() { return peerParameters; }

		/// <summary>The SSLNegotiated* settings (empty before the handshake ends).</summary>
		public Hashtable GetNegotiatedSettings() {
			Hashtable info = new Hashtable();
			if (!finished) return info;
			// Fixed values, because only TLS_AES_128_GCM_SHA256 is offered and ReadServerHello
			// refuses any other suite.
			info["SSLNegotiatedVersion"] = "TLS1.3";
			info["SSLNegotiatedCipher"] = "AES";
			info["SSLNegotiatedCipherSuite"] = "TLS_AES_128_GCM_SHA256";
			info["SSLNegotiatedKeySize"] = "128";
			info["SSLNegotiatedKeyExchange"] = "ECDHE";
			info["SSLNegotiatedKeyExchangeSize"] = "255";
			if (negotiatedAlpn != null) info["SSLNegotiatedALPN"] = negotiatedAlpn;
			return info;
		}

		/// <summary>The platform's chain and host name checks of the server's certificate go to the SSLServerAuthentication
		/// event (through the connection), whose handler may accept or refuse it.</summary>
		private void AuthenticateServer() {
			X509Certificate2 certificate = new X509Certificate2(serverCertificate);
			// Starts with no errors, and each failed check adds its flag.
			SslPolicyErrors errors = SslPolicyErrors.None;
			using (X509Chain chain = new X509Chain()) {
				chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
				if (!chain.Build(certificate)) errors |= SslPolicyErrors.RemoteCertificateChainErrors;
			}
			if (!MatchesHost(certificate, serverName)) errors |= SslPolicyErrors.RemoteCertificateNameMismatch;
			// A one-element array lets the handler reached through OnHandshakeData overwrite the
			// default, which is true only when both checks passed.
			bool[] accept = { errors == SslPolicyErrors.None };
			connection.OnHandshakeData(serverCertificate, certificate.Subject, certificate.Issuer, "SslPolicyErrors." + errors, accept);
			// A refusal ends the handshake, with the collected flags in the message.
			if (!accept[0]) throw new ApiException(1999, "The server certificate was not accepted (" + errors + ").");
			connection.OnMessage("Server certificate accepted: " + certificate.Subject);
		}

		private static bool MatchesHost(X509Certificate2 certificate, string host) {
			var names = new System.Collections.Generic.List<string>();
			foreach (X509Extension extension in certificate.Extensions) {
				// Only the subject alternative name extension is read, from its platform text
				// form.
				if (extension.Oid.Value != "2.5.29.17") continue;
				// Takes the value after "DNS Name=", "DNS:", "IP Address=" or the same labels with
				// a colon, up to a comma or whitespace.
				foreach (System.Text.RegularExpressions.Match match in System.Text.RegularExpressions.Regex.Matches(extension.Format(false), @"(?:DNS Name|DNS|IP Address)[=:]([^,\s]+)")) names.Add(match.Groups[1].Value);
			}
			// Without such names, the subject's simple name is the only candidate.
			if (names.Count == 0) names.Add(certificate.GetNameInfo(X509NameType.SimpleName, false));
			foreach (string name in names) {
				if (string.Equals(name, host, StringComparison.OrdinalIgnoreCase)) return true;
				// A wildcard covers one label. "*.a.b" matches "x.a.b" (".a.b" on both sides) but
				// not "y.x.a.b" (".x.a.b") or "a.b" (".b").
				if (name.StartsWith("*.") && host.IndexOf('.') > 0 && string.Equals(name.Substring(1), host.Substring(host.IndexOf('.')), StringComparison.OrdinalIgnoreCase)) return true;
			}
			return false;
		}

		/// <summary>CertificateVerify (RFC 8446 4.4.3): the server's signature over the transcript with its certificate's key.</summary>
		private void VerifyServerSignature(PacketBuffer2 body) {
			int scheme = body.ReadUInt16();
			byte[] signature = body.ReadBytes(body.ReadUInt16());
			// The signed content is 64 space bytes, the context string, a zero byte, then the
			// transcript hash through the Certificate.
			byte[] content = Asn1Node.Concat(Encoding.ASCII.GetBytes(new string(' ', 64) + "TLS 1.3, server CertificateVerify"), new byte[] { 0 }, TranscriptHash());
			TlsContext context = new TlsContext();
			// 772 is 0x0304, the TLS 1.3 version value.
			context.Version = 772;
			context.PeerSignatureScheme = scheme;
			context.PeerCertificate = new CertificateHandle(serverCertificate);
			if (!context.VerifyCertificateVerify(content, signature, "")) throw new ApiException(1999, "The server's TLS CertificateVerify signature does not verify.");
		}

		/// <summary>The server's certificate (DER), once received.</summary>
		public byte[] GetServerCertificate() { return serverCertificate; }

		// ---- helpers ----
		private byte[] TranscriptHash() { return HashFactory.CreateHash(Hash).ComputeHash(transcript.ToArray()); }
		private static byte[] ExpandLabel(byte[] secret, string label, int length) {
			// HKDF-Expand-Label with an empty context, returning length bytes.
			return CipherSuiteNames.HkdfExpandLabel(Hash, secret, Encoding.ASCII.GetBytes(label), CharsetHolder.Empty, length, 0);
		}
		private static byte[] DeriveSecret(byte[] secret, string label, byte[] messages) {
			// The messages are hashed first; an empty array gives the hash of no input, which is
			// what the "derived" steps use.
			return CipherSuiteNames.DeriveSecret(Hash, secret, Encoding.ASCII.GetBytes(label), HashFactory.CreateHash(Hash).ComputeHash(messages), 0);
		}
		/// <summary>
		/// The low 16 bits of value, big-endian; 0x1301 gives 13 01.
		/// </summary>
		private static byte[] U16(int value) { return new byte[] { (byte)(value >> 8), (byte)value }; }
		private static byte[] Message(int type, byte[] body) {
			// The 4-byte handshake header: the type, then the body length as 24 bits big-endian.
			return Asn1Node.Concat(new byte[] { (byte)type, (byte)(body.Length >> 16), (byte)(body.Length >> 8), (byte)body.Length }, body);
		}
		private static void PutExtension(PacketBuffer2 output, int type, byte[] value) {
			// Each extension is a 2-byte type, a 2-byte length, then the value.
			output.Write(U16(type));
			output.Write(U16(value.Length));
			output.Write(value);
		}
	}
}
