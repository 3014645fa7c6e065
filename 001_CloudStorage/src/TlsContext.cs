using System;
using System.Numerics;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>The cipher state of one direction of a TLS connection: its suite (Suite), keys, sequence number and compression.</summary>
	internal sealed class ConnectionContext2 {
		public CipherSuiteNames Suite;
		public byte[] Key = Constants.NoBytes, Iv = Constants.NoBytes, MacKey = Constants.NoBytes, StaticIv = Constants.NoBytes;
		private readonly bool encrypting;
		private long sequence;
		private bool active;
		private int compression;
		private bool protection = true;

		public ConnectionContext2(bool encrypting) { this.encrypting = encrypting; }
		/// <summary>Takes the suite of a code (a fresh, unkeyed cipher).</summary>
		public void SelectSuite(int code) {
			Suite = CipherSuiteNames.ForCode(code, encrypting);
			if (Suite == null) throw new ApiException(276, "Unsupported cipher suite: " + CipherSuiteNames.GetNameOrCode(code));
			active = false;
		}
		public void SelectSuiteOf(CipherSuiteNames suite) { SelectSuite(suite.GetCode()); }
		/// <summary>Sets the compression method.</summary>
		public void SetCompression(int method) { compression = method; }
		/// <summary>The sequence number of the next record.</summary>
		public long NextSequence() { return sequence++; }
		public int GetCompression() { return compression; }
		/// <summary>Whether records are protected once the keys are active.</summary>
		public void SetProtection(bool value) { protection = value; }
		/// <summary>The AEAD implicit (TLS 1.2) or static (TLS 1.3) IV.</summary>
		public byte[] GetStaticIv() { return StaticIv; }
		/// <summary>Keys the suite and starts counting records from 0.</summary>
		public void Activate() {
			if (Suite == null) throw new ApiException(276, "No cipher suite was negotiated.");
			Suite.Init(Key, Iv, MacKey, StaticIv);
			sequence = 0;
			active = protection;
		}
		public bool Active() { return active && Suite != null; }
		public ConnectionContext2 Copy() {
			var c = new ConnectionContext2(encrypting) { Key = Key, Iv = Iv, MacKey = MacKey, StaticIv = StaticIv, compression = compression, protection = protection };
			if (Suite != null) c.SelectSuite(Suite.GetCode());
			return c;
		}
	}

	/// <summary>The parameters a TLS handshake shares with its messages: versions, randoms, session id, the two
	/// directions' cipher states, the key exchange and the finished labels.</summary>
	internal class CryptoUtils {
		/// <summary>The negotiated version.</summary>
		public short Version;
		/// <summary>The server random.</summary>
		public byte[] ServerRandom;
		/// <summary>The session id.</summary>
		public byte[] SessionId;
		/// <summary>The read (ReadState) and write (WriteState) cipher states.</summary>
		public ConnectionContext2 ReadState = new ConnectionContext2(false), WriteState = new ConnectionContext2(true);
		/// <summary>True once a HelloRetryRequest was sent or received.</summary>
		public bool HelloRetried;
		/// <summary>The key exchange.</summary>
		public HandshakeHashContext KeyAgreement;
		/// <summary>True on the client side.</summary>
		public bool IsClient;

		/// <summary>True for a TLS 1.3 version number (0x0304 or a draft 0x7Fxx).</summary>
		public static bool IsTls13Version(short version) { return version == 772 || (version & 0xFF00) == 0x7F00; }
		/// <summary>A number's bytes without leading zeros.</summary>
		public static byte[] StripLeadingZeros(byte[] value) {
			if (value == null) return Constants.NoBytes;
			int i = 0;
			while (i < value.Length - 1 && value[i] == 0) i++;
			byte[] r = new byte[value.Length - i];
			Array.Copy(value, i, r, 0, r.Length);
			return r;
		}
		/// <summary>A temporary 512-bit RSA key (RSA export key exchange).</summary>
		public static RSAParameters CreateExportRsaKey() { using (var rsa = new RSACryptoServiceProvider(512)) return rsa.ExportParameters(true); }

		/// <summary>The Finished label of our side (ours) or of the peer.</summary>
		public byte[] GetFinishedLabel(bool ours) {
			bool client = ours == IsClient;
			if (Version == 768) return client ? new byte[] { 0x43, 0x4C, 0x4E, 0x54 } : new byte[] { 0x53, 0x52, 0x56, 0x52 };
			return Encoding.ASCII.GetBytes(client ? "client finished" : "server finished");
		}
	}

	/// <summary>The security context of a TLS connection: secrets, keys by side, certificates, signature and key
	/// transport operations, the PRF and the transcript hash.</summary>
	internal sealed class TlsContext : CryptoUtils {
		/// <summary>The client random, the offered version, the master secret, the PSK and the exporter secret.</summary>
		public byte[] ClientRandom;
		public short OfferedVersion;
		public byte[] MasterSecret, Psk, ExporterSecret;
		/// <summary>The peer's and our certificate.</summary>
		public CertificateHandle PeerCertificate, LocalCertificate;
		/// <summary>TLS 1.3 client (ClientTrafficKey, ClientTrafficIv) and server (ServerTrafficKey, ServerTrafficIv) application traffic keys and IVs.</summary>
		public byte[] ClientTrafficKey, ClientTrafficIv, ServerTrafficKey, ServerTrafficIv;
		/// <summary>The HelloRetryRequest cookie and the group it asked for.</summary>
		public byte[] RetryCookie;
		public int RetryGroup;
		/// <summary>The PRF hash selector (1 SHA-256, 2 SHA-384), the peer's and our signature scheme, the certificate request context.</summary>
		public int PrfHashId, PeerSignatureScheme, LocalSignatureScheme;
		public byte[] CertificateRequestContext;
		/// <summary>True when the peer asked for our certificate.</summary>
		public bool CertificateRequested;
		private RSAParameters? tempRsa;

		public TlsContext() { }

		// ---- version tests ----
		/// <summary>SSL 3.0; TLS (1.0 and later, not 1.3); TLS 1.1+ (explicit IVs); TLS 1.2; TLS 1.3.</summary>
		public bool IsSsl3() { return Version == 768; }
		public bool IsTls10To12() { return Version >= 769 && !IsTls13(); }
		public bool HasExplicitIv() { return Version >= 770 && !IsTls13(); }
		public bool IsTls12() { return Version == 771; }
		public bool IsTls13() { return IsTls13Version(Version); }
		/// <summary>True while records are encrypted when written (WritesEncrypted) and read (ReadsEncrypted).</summary>
		public bool WritesEncrypted() { return WriteState.Active(); }
		public bool ReadsEncrypted() { return ReadState.Active(); }
		/// <summary>True when an RSA export key exchange needs a temporary key.</summary>
		public bool IsExportSuite() { return ReadState.Suite != null && ReadState.Suite.IsExport(); }

		/// <summary>Copies another context's state into this one.</summary>
		public void CopyFrom(TlsContext other) {
			if (other == this) return;
			Version = other.Version; OfferedVersion = other.OfferedVersion; ServerRandom = other.ServerRandom; ClientRandom = other.ClientRandom; SessionId = other.SessionId; ReadState = other.ReadState; WriteState = other.WriteState; HelloRetried = other.HelloRetried; KeyAgreement = other.KeyAgreement; IsClient = other.IsClient;
			MasterSecret = other.MasterSecret; Psk = other.Psk; ExporterSecret = other.ExporterSecret; PeerCertificate = other.PeerCertificate; LocalCertificate = other.LocalCertificate; ClientTrafficKey = other.ClientTrafficKey; ClientTrafficIv = other.ClientTrafficIv; ServerTrafficKey = other.ServerTrafficKey; ServerTrafficIv = other.ServerTrafficIv;
			RetryCookie = other.RetryCookie; RetryGroup = other.RetryGroup; PrfHashId = other.PrfHashId; PeerSignatureScheme = other.PeerSignatureScheme; LocalSignatureScheme = other.LocalSignatureScheme; CertificateRequestContext = other.CertificateRequestContext; CertificateRequested = other.CertificateRequested; tempRsa = other.tempRsa;
		}
		/// <summary>Settles what follows from the suite: the PRF hash selector.</summary>
		public void SetPrfHashId() {
			CipherSuiteNames suite = ReadState.Suite ?? WriteState.Suite;
			PrfHashId = suite == null ? 0 : suite.GetPrfHash() == "SHA384" ? 2 : suite.GetPrfHash() == "SHA256" ? 1 : 0;
		}

		// ---- keys by side ----
		private ConnectionContext2 Side(bool client) { return client == IsClient ? WriteState : ReadState; }
		/// <summary>The client's write key and IV.</summary>
		public void SetClientKey(byte[] key, byte[] iv) { Side(true).Key = key; Side(true).Iv = iv; }
		/// <summary>The server's write key and IV.</summary>
		public void SetServerKey(byte[] key, byte[] iv) { Side(false).Key = key; Side(false).Iv = iv; }
		/// <summary>The client's and server's MAC keys (TLS 1.3: the finished keys).</summary>
		public void SetMacKeys(byte[] clientMac, byte[] serverMac) { Side(true).MacKey = clientMac; Side(false).MacKey = serverMac; }
		/// <summary>The client's and server's AEAD implicit or static IVs.</summary>
		public void SetStaticIvs(byte[] clientIv, byte[] serverIv) { Side(true).StaticIv = clientIv; Side(false).StaticIv = serverIv; }
		/// <summary>The suite keyed for one side's finished key (TLS 1.3 Finished).</summary>
		public CipherSuiteNames GetFinishedSuite(bool ours) {
			ConnectionContext2 side = ours ? WriteState : ReadState;
			CipherSuiteNames s = CipherSuiteNames.ForCode(side.Suite.GetCode(), false);
			s.Init(Constants.NoBytes, Constants.NoBytes, side.MacKey, Constants.NoBytes);
			return s;
		}

		// ---- PRF and hashes ----
		private string PrfHash() { CipherSuiteNames s = ReadState.Suite ?? WriteState.Suite; return s == null ? "" : s.GetPrfHash(); }
		/// <summary>The PRF over secret and a seed that holds the label.</summary>
		public byte[] ComputePrfFromSeed(byte[] secret, byte[] seed, int length) { return Prf(secret, seed, length, PrfHash()); }
		/// <summary>PRF(secret, label, seed) of length bytes.</summary>
		public byte[] ComputePrf(byte[] secret, byte[] label, byte[] seed, int length) { return Prf(secret, Asn1Node.Concat(label, seed), length, PrfHash()); }
		/// <summary>The 12-byte Finished verify data: PRF(master secret, label, handshake hash) with the suite's PRF hash.</summary>
		public byte[] ComputeVerifyData(byte[] secret, byte[] label, byte[] digest, string hash) { return Prf(secret, Asn1Node.Concat(label, digest), 12, hash); }
		private byte[] Prf(byte[] secret, byte[] seed, int length, string hash) {
			if (string.IsNullOrEmpty(hash) && (IsTls12() || IsTls13())) hash = "SHA256";
			if (IsSsl3()) {
				var ms = new System.IO.MemoryStream();
				for (int i = 0; ms.Length < length; i++) {
					byte[] salt = new byte[i + 1];
					for (int k = 0; k <= i; k++) salt[k] = (byte)('A' + i);
					byte[] inner = HashFactory.CreateHash("SHA1").ComputeHash(Asn1Node.Concat(salt, secret, seed));
					byte[] outer = HashFactory.CreateHash("MD5").ComputeHash(Asn1Node.Concat(secret, inner));
					ms.Write(outer, 0, outer.Length);
				}
				return Take(ms.ToArray(), length);
			}
			if (!string.IsNullOrEmpty(hash)) return PHash(hash, secret, seed, length);
			int half = (secret.Length + 1) / 2;
			byte[] s1 = new byte[half], s2 = new byte[half];
			Array.Copy(secret, 0, s1, 0, half);
			Array.Copy(secret, secret.Length - half, s2, 0, half);
			byte[] md5 = PHash("MD5", s1, seed, length), sha = PHash("SHA1", s2, seed, length);
			for (int i = 0; i < length; i++) md5[i] ^= sha[i];
			return md5;
		}
		private static byte[] PHash(string hash, byte[] secret, byte[] seed, int length) {
			var ms = new System.IO.MemoryStream();
			byte[] a = seed;
			while (ms.Length < length) {
				a = HashFactory.HMAC(hash, secret, a);
				byte[] block = HashFactory.HMAC(hash, secret, Asn1Node.Concat(a, seed));
				ms.Write(block, 0, block.Length);
			}
			return Take(ms.ToArray(), length);
		}
		private static byte[] Take(byte[] data, int length) { byte[] r = new byte[length]; Array.Copy(data, r, length); return r; }
		/// <summary>The transcript hash: the suite's hash (TLS 1.2, 1.3), else MD5 and SHA-1 side by side.</summary>
		public byte[] HashTranscript(byte[] messages) {
			CipherSuiteNames s = ReadState.Suite ?? WriteState.Suite;
			if (s != null && (IsTls13() || IsTls12()) && s.GetHkdfHash().Length > 0) return HashFactory.CreateHash(IsTls13() ? s.GetHkdfHash() : (s.GetPrfHash().Length > 0 ? s.GetPrfHash() : "SHA256")).ComputeHash(messages);
			return HashFactory.CreateHash("MD5SHA1").ComputeHash(messages);
		}
		/// <summary>The TLS 1.3 CertificateVerify content over the transcript: ours (signing) or the peer's.</summary>
		public byte[] BuildCertificateVerifyContent(byte[] messages, bool ours) {
			bool client = ours == IsClient;
			byte[] spaces = new byte[64];
			for (int i = 0; i < 64; i++) spaces[i] = 0x20;
			return Asn1Node.Concat(spaces, Encoding.ASCII.GetBytes(client ? "TLS 1.3, client CertificateVerify" : "TLS 1.3, server CertificateVerify"), new byte[1], HashTranscript(messages));
		}

		// ---- signatures ----
		private static string SchemeHash(int scheme) { return HostNameMatcher.SchemeHash(scheme); }
		private static bool IsPss(int scheme) { return (scheme >= 0x0804 && scheme <= 0x0806) || (scheme >= 0x0809 && scheme <= 0x080b); }
		/// <summary>Verifies the peer's CertificateVerify: TLS 1.3 content with the scheme PeerSignatureScheme, else a hash (or MD5+SHA-1).</summary>
		public bool VerifyCertificateVerify(byte[] data, byte[] signature, string hashName) {
			if (IsTls13()) {
				string hash = SchemeHash(PeerSignatureScheme);
				return VerifyWith(PeerCertificate, HashFactory.CreateHash(hash).ComputeHash(data), signature, hash, IsPss(PeerSignatureScheme));
			}
			return VerifyWith(PeerCertificate, data, signature, hashName, false);
		}
		/// <summary>Verifies the peer's key exchange signature over a hash.</summary>
		public bool VerifyKeyExchangeSignature(byte[] digest, byte[] signature, string hashName, bool pss) { return VerifyWith(PeerCertificate, digest, signature, hashName, pss); }
		/// <summary>Signs with our key: TLS 1.3 content with our scheme Q, else a hash (MD5+SHA-1 for RSA before TLS 1.2).</summary>
		public byte[] Sign(byte[] data) {
			PrivateKeyInfo key = LocalCertificate == null || LocalCertificate.Entry() == null ? null : LocalCertificate.Entry().PrivateKey;
			if (key == null) throw new ApiException(271, "The certificate has no private key.");
			string hash; bool pss = false;
			if (IsTls13()) { hash = SchemeHash(LocalSignatureScheme); pss = IsPss(LocalSignatureScheme); data = HashFactory.CreateHash(hash).ComputeHash(data); }
			else hash = data.Length == 36 ? "MD5SHA1" : data.Length == 20 ? "SHA1" : data.Length == 48 ? "SHA384" : data.Length == 64 ? "SHA512" : "SHA256";
			if (key.Rsa.HasValue) return pss ? RsaMath.SignPss(key.Rsa.Value, data, hash) : RsaMath.SignPkcs1(key.Rsa.Value, data, hash);
			if (key.IsEc()) {
				EcPublicKey pub = (EcPublicKey)LocalCertificate.Entry().PublicKey();
				return EcCurve.ForOid(pub.CurveOid()).Sign(data, EcScalar(key));
			}
			throw new ApiException(271, "Unsupported private key algorithm for signing.");
		}
		private static bool VerifyWith(CertificateHandle cert, byte[] hash, byte[] signature, string hashName, bool pss) {
			PublicKeyInfo key = cert == null || cert.Entry() == null ? null : cert.Entry().PublicKey();
			RsaPublicKey rsa = key as RsaPublicKey;
			if (rsa != null) return pss ? RsaMath.VerifyPss(rsa.Parameters(), hash, hashName, signature) : RsaMath.VerifyPkcs1(rsa.Parameters(), hash, hashName, signature);
			EcPublicKey ec = key as EcPublicKey;
			if (ec != null) {
				EcCurve curve = EcCurve.ForOid(ec.CurveOid());
				return curve.Verify(hash, signature, new[] { TlsMath.Num(ec.Point().X()), TlsMath.Num(ec.Point().Y()) });
			}
			throw new ApiException(276, "Unsupported public key algorithm in the peer's certificate.");
		}
		/// <summary>The private scalar of an EC key (PKCS#8 wrapping an ECPrivateKey).</summary>
		public static BigInteger EcScalar(PrivateKeyInfo key) {
			Asn1Node ecKey = new Asn1Node(new Asn1Node(key.Pkcs8).Child(2).ContentFrom(0));
			return TlsMath.Num(ecKey.Child(1).ContentFrom(0));
		}

		// ---- RSA key transport ----
		/// <summary>A temporary RSA key (RSA export key exchange).</summary>
		public void SetTemporaryRsaKey(RSAParameters key) { tempRsa = key; }
		/// <summary>Encrypts the pre-master secret with the server's key into a ClientKeyExchange (with its length in TLS).</summary>
		public void WriteEncryptedPreMaster(byte[] preMasterSecret, ByteReader message) {
			RSAParameters key;
			if (tempRsa.HasValue) key = tempRsa.Value;
			else {
				RsaPublicKey rsa = PeerCertificate == null || PeerCertificate.Entry() == null ? null : PeerCertificate.Entry().PublicKey() as RsaPublicKey;
				if (rsa == null) throw new ApiException(276, "The server certificate has no RSA key.");
				key = rsa.Parameters();
			}
			byte[] encrypted = RsaMath.Encrypt(key, preMasterSecret);
			if (IsTls10To12()) message.WriteUInt16(encrypted.Length);
			message.Write(encrypted);
		}
		/// <summary>Decrypts an encrypted pre-master secret with our key (48 random bytes when it does not decrypt).</summary>
		public byte[] DecryptPreMaster(byte[] encrypted) {
			RSAParameters? key = tempRsa;
			if (!key.HasValue && LocalCertificate != null && LocalCertificate.Entry() != null && LocalCertificate.Entry().PrivateKey != null) key = LocalCertificate.Entry().PrivateKey.Rsa;
			if (!key.HasValue) throw new ApiException(271, "The certificate has no RSA private key.");
			byte[] plain = RsaMath.Decrypt(key.Value, encrypted);
			return plain.Length == 48 ? plain : HashFactory.RandomBytes(48);
		}

		/// <summary>The strength of the key exchange in bits.</summary>
		public int GetKeyExchangeBits() {
			if (KeyAgreement != null) return KeyAgreement.Bits();
			PublicKeyInfo key = PeerCertificate == null || PeerCertificate.Entry() == null ? null : PeerCertificate.Entry().PublicKey();
			return key == null ? 0 : key.KeyBits();
		}
		/// <summary>The session of this context, to resume.</summary>
		public SessionState ToSession() {
			return new SessionTicket { Id = SessionId, MasterSecret = MasterSecret, Version = Version, Suite = ReadState.Suite == null ? 0 : ReadState.Suite.GetCode() };
		}
	}
}
