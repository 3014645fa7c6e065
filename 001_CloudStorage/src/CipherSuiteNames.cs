using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>A TLS cipher suite: its catalog entry (code, key exchange GetKeyExchangeKind(), cipher, MAC or AEAD, versions) and, once keyed
	/// (Init), the record cipher of one direction: Encrypt encrypts, Decrypt decrypts, ComputeMac computes the MAC; the key schedule
	/// functions of TLS 1.3 (HKDF) and the SSL 3.0 pads are static.</summary>
	internal sealed class CipherSuiteNames {
		private sealed class Entry {
			public int Code, Kx, KeyLen, IvLen, MinVersion, ExportKeyLen;
			public string Name, Cipher, Mac, Prf, KxName;
			public bool Aead, Export;
		}
		private static readonly List<Entry> Catalog = new List<Entry>();
		private static void Add(int code, string name, int kx, string kxName, string cipher, int keyLen, int ivLen, string mac, string prf, int minVersion) {
			Catalog.Add(new Entry { Code = code, Name = name, Kx = kx, KxName = kxName, Cipher = cipher, KeyLen = keyLen, IvLen = ivLen, Mac = mac, Prf = prf, MinVersion = minVersion, Aead = cipher == "AESGCM" });
		}
		static CipherSuiteNames() {
			// Key exchange kinds (GetKeyExchangeKind()): 1 RSA, 5 DHE_RSA, 7 DH_anon, 11 ECDHE_ECDSA, 12 ECDHE_RSA, 13 ECDH_ECDSA, 14 ECDH_RSA, 15 ECDH_anon, 16 TLS 1.3.
			Add(0x1301, "TLS_AES_128_GCM_SHA256", 16, "", "AESGCM", 16, 12, "SHA256", "SHA256", 772);
			Add(0x1302, "TLS_AES_256_GCM_SHA384", 16, "", "AESGCM", 32, 12, "SHA384", "SHA384", 772);
			Add(0xC02B, "TLS_ECDHE_ECDSA_WITH_AES_128_GCM_SHA256", 11, "ECDHE_ECDSA", "AESGCM", 16, 12, "SHA256", "SHA256", 771);
			Add(0xC02F, "TLS_ECDHE_RSA_WITH_AES_128_GCM_SHA256", 12, "ECDHE_RSA", "AESGCM", 16, 12, "SHA256", "SHA256", 771);
			Add(0xC02C, "TLS_ECDHE_ECDSA_WITH_AES_256_GCM_SHA384", 11, "ECDHE_ECDSA", "AESGCM", 32, 12, "SHA384", "SHA384", 771);
			Add(0xC030, "TLS_ECDHE_RSA_WITH_AES_256_GCM_SHA384", 12, "ECDHE_RSA", "AESGCM", 32, 12, "SHA384", "SHA384", 771);
			Add(0xC023, "TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA256", 11, "ECDHE_ECDSA", "AES", 16, 16, "SHA256", "SHA256", 771);
			Add(0xC027, "TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA256", 12, "ECDHE_RSA", "AES", 16, 16, "SHA256", "SHA256", 771);
			Add(0xC024, "TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA384", 11, "ECDHE_ECDSA", "AES", 32, 16, "SHA384", "SHA384", 771);
			Add(0xC028, "TLS_ECDHE_RSA_WITH_AES_256_CBC_SHA384", 12, "ECDHE_RSA", "AES", 32, 16, "SHA384", "SHA384", 771);
			Add(0xC009, "TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA", 11, "ECDHE_ECDSA", "AES", 16, 16, "SHA1", "", 769);
			Add(0xC013, "TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA", 12, "ECDHE_RSA", "AES", 16, 16, "SHA1", "", 769);
			Add(0xC00A, "TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA", 11, "ECDHE_ECDSA", "AES", 32, 16, "SHA1", "", 769);
			Add(0xC014, "TLS_ECDHE_RSA_WITH_AES_256_CBC_SHA", 12, "ECDHE_RSA", "AES", 32, 16, "SHA1", "", 769);
			Add(0x009E, "TLS_DHE_RSA_WITH_AES_128_GCM_SHA256", 5, "DHE_RSA", "AESGCM", 16, 12, "SHA256", "SHA256", 771);
			Add(0x009F, "TLS_DHE_RSA_WITH_AES_256_GCM_SHA384", 5, "DHE_RSA", "AESGCM", 32, 12, "SHA384", "SHA384", 771);
			Add(0x0067, "TLS_DHE_RSA_WITH_AES_128_CBC_SHA256", 5, "DHE_RSA", "AES", 16, 16, "SHA256", "SHA256", 771);
			Add(0x006B, "TLS_DHE_RSA_WITH_AES_256_CBC_SHA256", 5, "DHE_RSA", "AES", 32, 16, "SHA256", "SHA256", 771);
			Add(0x0033, "TLS_DHE_RSA_WITH_AES_128_CBC_SHA", 5, "DHE_RSA", "AES", 16, 16, "SHA1", "", 768);
			Add(0x0039, "TLS_DHE_RSA_WITH_AES_256_CBC_SHA", 5, "DHE_RSA", "AES", 32, 16, "SHA1", "", 768);
			Add(0x009C, "TLS_RSA_WITH_AES_128_GCM_SHA256", 1, "RSA", "AESGCM", 16, 12, "SHA256", "SHA256", 771);
			Add(0x009D, "TLS_RSA_WITH_AES_256_GCM_SHA384", 1, "RSA", "AESGCM", 32, 12, "SHA384", "SHA384", 771);
			Add(0x003C, "TLS_RSA_WITH_AES_128_CBC_SHA256", 1, "RSA", "AES", 16, 16, "SHA256", "SHA256", 771);
			Add(0x003D, "TLS_RSA_WITH_AES_256_CBC_SHA256", 1, "RSA", "AES", 32, 16, "SHA256", "SHA256", 771);
			Add(0x002F, "TLS_RSA_WITH_AES_128_CBC_SHA", 1, "RSA", "AES", 16, 16, "SHA1", "", 768);
			Add(0x0035, "TLS_RSA_WITH_AES_256_CBC_SHA", 1, "RSA", "AES", 32, 16, "SHA1", "", 768);
			Add(0x000A, "TLS_RSA_WITH_3DES_EDE_CBC_SHA", 1, "RSA", "3DES", 24, 8, "SHA1", "", 768);
			Add(0xC004, "TLS_ECDH_ECDSA_WITH_AES_128_CBC_SHA", 13, "ECDH_ECDSA", "AES", 16, 16, "SHA1", "", 769);
			Add(0xC00E, "TLS_ECDH_RSA_WITH_AES_128_CBC_SHA", 14, "ECDH_RSA", "AES", 16, 16, "SHA1", "", 769);
			Add(0x0034, "TLS_DH_anon_WITH_AES_128_CBC_SHA", 7, "DH_anon", "AES", 16, 16, "SHA1", "", 768);
			Add(0xC018, "TLS_ECDH_anon_WITH_AES_128_CBC_SHA", 15, "ECDH_anon", "AES", 16, 16, "SHA1", "", 769);
		}
		private static Entry Find(int code) { foreach (Entry e in Catalog) if (e.Code == (code & 0xFFFF)) return e; return null; }

		private readonly Entry entry;
		private byte[] key = Constants.NoBytes, macKey = Constants.NoBytes, salt = Constants.NoBytes;
		private ICryptoTransform transform;
		private GcmCipher gcm;
		private byte[] nonce, aad, tag;
		private readonly bool encrypting;

		private CipherSuiteNames(Entry entry, bool encrypting) { this.entry = entry; this.encrypting = encrypting; }
		/// <summary>The suite of a code (null when the code is not supported).</summary>
		public static CipherSuiteNames ForCode(int code, bool encrypting) { Entry e = Find(code); return e == null ? null : new CipherSuiteNames(e, encrypting); }

		// ---- catalog ----
		public int GetCode() { return entry.Code; }
		public string GetSuiteName() { return entry.Name; }
		public override string ToString() { return entry.Name; }
		/// <summary>The key exchange kind.</summary>
		public int GetKeyExchangeKind() { return entry.Kx; }
		public string GetKeyExchangeName() { return entry.KxName; }
		/// <summary>The cipher's name.</summary>
		public string GetCipherName() { return entry.Cipher; }
		/// <summary>The key length.</summary>
		public int GetKeyLength() { return entry.KeyLen; }
		/// <summary>The IV (block) length.</summary>
		public int GetIvLength() { return entry.Cipher == "AESGCM" ? 12 : entry.IvLen; }
		/// <summary>The MAC hash and its length.</summary>
		public string GetMacHash() { return entry.Aead ? entry.Prf : entry.Mac; }
		public int GetMacLength() { return HashFactory.CreateHash(GetMacHash()).HashSize / 8; }
		/// <summary>The hash of the TLS 1.2 PRF (empty: the MD5/SHA-1 PRF of the older versions) and of HKDF.</summary>
		public string GetPrfHash() { return entry.Prf; }
		public string GetHkdfHash() { return entry.Prf.Length > 0 ? entry.Prf : "SHA256"; }
		/// <summary>The lowest version that may use the suite.</summary>
		public int GetMinVersion() { return entry.MinVersion; }
		public bool IsAead() { return entry.Aead; }
		/// <summary>True for a stream cipher (none of the suites offered).</summary>
		public bool IsStreamCipher() { return false; }
		public bool IsExport() { return entry.Export; }
		public int GetExportKeyLength() { return entry.ExportKeyLen; }
		/// <summary>True for an elliptic-curve key exchange (ephemeral or fixed), and for a fixed one.</summary>
		public bool IsEllipticCurve() { return entry.Kx >= 11 && entry.Kx <= 15; }
		public bool IsFixedEllipticCurve() { return entry.Kx == 13 || entry.Kx == 14; }
		/// <summary>True for an anonymous key exchange (no server certificate).</summary>
		public bool IsAnonymous() { return entry.Kx == 7 || entry.Kx == 15; }
		/// <summary>True when the server authenticates with RSA.</summary>
		public bool UsesRsaAuthentication() { return entry.Kx == 1 || entry.Kx == 2 || entry.Kx == 5 || entry.Kx == 12 || entry.Kx == 14; }
		/// <summary>The AEAD tag length.</summary>
		public int GetTagLength() { return 16; }

		/// <summary>The name of a suite code.</summary>
		public static string GetNameOrCode(int code) { Entry e = Find(code); return e == null ? "Unknown (0x" + (code & 0xFFFF).ToString("X4") + ")" : e.Name; }
		public static string GetName(int code) { return GetNameOrCode(code); }
		/// <summary>True for an elliptic-curve suite code.</summary>
		public static bool IsEllipticCurveCode(int code) { Entry en = Find(code); return en != null && en.Kx >= 11 && en.Kx <= 15; }
		public static bool AnyEllipticCurve(int[] codes) { foreach (int c in codes) if (IsEllipticCurveCode(c)) return true; return false; }

		/// <summary>The suites offered for a version: config ("" or "*": all; else names or hex codes, comma separated),
		/// anonymous ones only when weak ones are allowed, TLS 1.3 ones only up to the versions that the mask enables.</summary>
		public static int[] GetOfferedSuites(string config, int version, bool allowWeak, int versionMask, bool fipsOnly) {
			var list = new List<int>();
			bool only13 = versionMask == 12288;
			foreach (Entry e in Catalog) {
				if (e.MinVersion > version && !(version == 772 && e.MinVersion <= 771)) continue;
				if (e.MinVersion == 772 && version != 772) continue;
				if (only13 && e.MinVersion != 772) continue;
				if ((e.Kx == 7 || e.Kx == 15) && !allowWeak) continue;
				if (fipsOnly && e.Cipher != "AES" && e.Cipher != "AESGCM") continue;
				if (!Configured(config, e)) continue;
				list.Add(e.Code);
			}
			return list.ToArray();
		}
		private static bool Configured(string config, Entry e) {
			if (string.IsNullOrEmpty(config) || config.Trim() == "*") return true;
			foreach (string part in config.Split(',')) {
				string p = part.Trim();
				if (string.Equals(p, e.Name, StringComparison.OrdinalIgnoreCase)) return true;
				if (p.StartsWith("0x", StringComparison.OrdinalIgnoreCase) && Convert.ToInt32(p.Substring(2), 16) == e.Code) return true;
			}
			return false;
		}

		/// <summary>The server's choice among the offered suites (client order): supported, configured, within the version,
		/// matching the certificate's key (RSA or EC), an elliptic-curve one only with a common group.</summary>
		public static CipherSuiteNames ChooseServerSuite(int[] offered, CertificateHandle certificate, ObjectList2 groups, string config, bool authenticateClients, bool allowWeak, bool tls13, int version) {
			int keyType = certificate == null ? 0 : certificate.KeyType();
			foreach (int code in offered) {
				Entry e = Find(code);
				if (e == null || !Configured(config, e)) continue;
				if (tls13 != (e.MinVersion == 772)) continue;
				if (!tls13 && e.MinVersion > version) continue;
				if ((e.Kx == 7 || e.Kx == 15) && (!allowWeak || authenticateClients)) continue;
				if ((e.Kx == 1 || e.Kx == 5 || e.Kx == 12) && keyType != 1) continue;
				if ((e.Kx == 11 || e.Kx == 13) && keyType != 3) continue;
				if (e.Kx == 14 && keyType != 3) continue;
				if ((e.Kx == 11 || e.Kx == 12 || e.Kx == 15) && (groups == null || groups.Count == 0)) continue;
				return new CipherSuiteNames(e, false);
			}
			return null;
		}

		// ---- keyed record cipher ----
		/// <summary>Keys the cipher of one direction: key, IV (CBC) and MAC key; salt is the AEAD implicit IV.</summary>
		public void Init(byte[] cipherKey, byte[] iv, byte[] mac, byte[] implicitIv) {
			key = cipherKey ?? Constants.NoBytes; macKey = mac ?? Constants.NoBytes; salt = implicitIv ?? Constants.NoBytes;
			if (entry.Aead) { if (key.Length > 0) gcm = new GcmCipher(key); return; }
			if (key.Length == 0) return;
			SymmetricAlgorithm alg = entry.Cipher == "3DES" ? TripleDES.Create() : new AesCipher();
			alg.Mode = CipherMode.CBC;
			alg.Padding = PaddingMode.None;
			transform = encrypting ? alg.CreateEncryptor(key, iv) : alg.CreateDecryptor(key, iv);
		}
		/// <summary>The cipher key (for logs).</summary>
		public byte[] GetCipherKey() { return key; }
		/// <summary>The MAC key.</summary>
		public byte[] GetMacKey() { return macKey; }
		/// <summary>The AEAD implicit IV of TLS 1.2.</summary>
		public byte[] GetImplicitIv() { return salt; }
		/// <summary>Sets the nonce, additional data and (for decryption) the tag of the next AEAD operation.</summary>
		public void SetAeadInputs(byte[] aeadNonce, byte[] additionalData, byte[] expectedTag) { nonce = aeadNonce; aad = additionalData; tag = expectedTag; }
		/// <summary>Encrypts a record's payload (AEAD: ciphertext and tag).</summary>
		public byte[] Encrypt(byte[] plain) {
			if (entry.Aead) return gcm.Encrypt(nonce, aad, plain);
			if (transform == null) return plain;
			byte[] r = new byte[plain.Length];
			transform.TransformBlock(plain, 0, plain.Length, r, 0);
			return r;
		}
		/// <summary>Decrypts a record's payload (AEAD: checks the tag set by SetAeadInputs).</summary>
		public byte[] Decrypt(byte[] cipherText) {
			if (entry.Aead) return gcm.Decrypt(nonce, aad, cipherText, tag);
			if (transform == null) return cipherText;
			if (cipherText.Length % entry.IvLen != 0) throw new CryptographicException("Encrypted data is not a whole number of blocks.");
			byte[] r = new byte[cipherText.Length];
			transform.TransformBlock(cipherText, 0, cipherText.Length, r, 0);
			return r;
		}
		/// <summary>The HMAC of data with the MAC key.</summary>
		public byte[] ComputeMac(byte[] data) { return HashFactory.HMAC(GetMacHash(), macKey, data); }
		/// <summary>The SSL 3.0 MAC pads of the MAC hash.</summary>
		public byte[] GetPad1() { return GetMacHash() == "MD5" ? Md5Pad1 : Sha1Pad1; }
		public byte[] GetPad2() { return GetMacHash() == "MD5" ? Md5Pad2 : Sha1Pad2; }

		// ---- statics: SSL 3.0 pads, HKDF ----
		/// <summary>SSL 3.0 pads: MD5 pad1 and pad2, SHA-1 pad1 and pad2.</summary>
		public static readonly byte[] Md5Pad1 = Fill(0x36, 48), Md5Pad2 = Fill(0x5c, 48), Sha1Pad1 = Fill(0x36, 40), Sha1Pad2 = Fill(0x5c, 40);
		private static byte[] Fill(byte v, int n) { byte[] r = new byte[n]; for (int i = 0; i < n; i++) r[i] = v; return r; }

		/// <summary>HKDF-Extract(salt, ikm).</summary>
		public static byte[] HkdfExtract(string hash, byte[] salt, byte[] ikm) {
			if (salt == null || salt.Length == 0) salt = new byte[HashFactory.CreateHash(hash).HashSize / 8];
			return HashFactory.HMAC(hash, salt, ikm ?? Constants.NoBytes);
		}
		/// <summary>HKDF-Expand-Label(secret, label, context, length) with the "tls13 " prefix (prefix kind 0).</summary>
		public static byte[] HkdfExpandLabel(string hash, byte[] secret, byte[] label, byte[] context, int length, int prefixKind) {
			byte[] fullLabel = Asn1Node.Concat(Encoding.ASCII.GetBytes("tls13 "), label);
			var info = new MemoryStream();
			info.WriteByte((byte)(length >> 8)); info.WriteByte((byte)length);
			info.WriteByte((byte)fullLabel.Length); info.Write(fullLabel, 0, fullLabel.Length);
			info.WriteByte((byte)context.Length); info.Write(context, 0, context.Length);
			return Expand(hash, secret, info.ToArray(), length);
		}
		/// <summary>Derive-Secret(secret, label, transcript hash).</summary>
		public static byte[] DeriveSecret(string hash, byte[] secret, byte[] label, byte[] transcriptHash, int prefixKind) {
			return HkdfExpandLabel(hash, secret, label, transcriptHash, HashFactory.CreateHash(hash).HashSize / 8, prefixKind);
		}
		private static byte[] Expand(string hash, byte[] prk, byte[] info, int length) {
			var output = new MemoryStream();
			byte[] t = Constants.NoBytes;
			for (byte i = 1; output.Length < length; i++) {
				t = HashFactory.HMAC(hash, prk, Asn1Node.Concat(t, info, new[] { i }));
				output.Write(t, 0, t.Length);
			}
			byte[] r = new byte[length];
			Array.Copy(output.ToArray(), r, length);
			return r;
		}
	}

	/// <summary>AES-GCM (NIST SP 800-38D) with a 96-bit nonce and a 128-bit tag, on the managed AES core.</summary>
	internal sealed class GcmCipher {
		private readonly uint[] keys = new uint[64], unused = new uint[64];
		private readonly int rounds;
		private readonly ulong hHi, hLo;
		public GcmCipher(byte[] key) {
			rounds = AesBlockCipher.ExpandKey(key, 0, key.Length, keys, unused);
			byte[] h = new byte[16];
			AesBlockCipher.EncryptBlock(h, keys, rounds);
			hHi = ToU64(h, 0); hLo = ToU64(h, 8);
		}
		private static ulong ToU64(byte[] b, int o) { ulong r = 0; for (int i = 0; i < 8; i++) r = r << 8 | b[o + i]; return r; }
		private static void FromU64(ulong v, byte[] b, int o) { for (int i = 7; i >= 0; i--) { b[o + i] = (byte)v; v >>= 8; } }
		private void Mul(ref ulong xHi, ref ulong xLo) {
			ulong zHi = 0, zLo = 0, vHi = hHi, vLo = hLo;
			for (int i = 0; i < 128; i++) {
				ulong bit = i < 64 ? (xHi >> (63 - i)) & 1 : (xLo >> (127 - i)) & 1;
				if (bit != 0) { zHi ^= vHi; zLo ^= vLo; }
				bool lsb = (vLo & 1) != 0;
				vLo = (vLo >> 1) | (vHi << 63); vHi >>= 1;
				if (lsb) vHi ^= 0xE100000000000000UL;
			}
			xHi = zHi; xLo = zLo;
		}
		private byte[] Ghash(byte[] aad, byte[] cipherText) {
			ulong yHi = 0, yLo = 0;
			foreach (byte[] part in new[] { aad, cipherText }) {
				for (int i = 0; i < part.Length; i += 16) {
					byte[] block = new byte[16];
					Array.Copy(part, i, block, 0, Math.Min(16, part.Length - i));
					yHi ^= ToU64(block, 0); yLo ^= ToU64(block, 8);
					Mul(ref yHi, ref yLo);
				}
			}
			yHi ^= (ulong)aad.Length * 8; yLo ^= (ulong)cipherText.Length * 8;
			Mul(ref yHi, ref yLo);
			byte[] s = new byte[16]; FromU64(yHi, s, 0); FromU64(yLo, s, 8);
			return s;
		}
		private byte[] Ctr(byte[] nonce, byte[] input) {
			byte[] counter = new byte[16], output = new byte[input.Length];
			Array.Copy(nonce, counter, 12);
			for (int i = 0; i < input.Length; i += 16) {
				uint c = (uint)(i / 16 + 2);
				counter[12] = (byte)(c >> 24); counter[13] = (byte)(c >> 16); counter[14] = (byte)(c >> 8); counter[15] = (byte)c;
				byte[] ks = (byte[])counter.Clone();
				AesBlockCipher.EncryptBlock(ks, keys, rounds);
				for (int k = 0; k < 16 && i + k < input.Length; k++) output[i + k] = (byte)(input[i + k] ^ ks[k]);
			}
			return output;
		}
		private byte[] Tag(byte[] nonce, byte[] aad, byte[] cipherText) {
			byte[] j0 = new byte[16]; Array.Copy(nonce, j0, 12); j0[15] = 1;
			AesBlockCipher.EncryptBlock(j0, keys, rounds);
			byte[] s = Ghash(aad, cipherText);
			for (int i = 0; i < 16; i++) s[i] ^= j0[i];
			return s;
		}
		public byte[] Encrypt(byte[] nonce, byte[] aad, byte[] plain) {
			byte[] c = Ctr(nonce, plain);
			return Asn1Node.Concat(c, Tag(nonce, aad ?? Constants.NoBytes, c));
		}
		public byte[] Decrypt(byte[] nonce, byte[] aad, byte[] cipherText, byte[] tag) {
			byte[] expected = Tag(nonce, aad ?? Constants.NoBytes, cipherText);
			int diff = tag == null || tag.Length != 16 ? 1 : 0;
			for (int i = 0; i < 16 && diff == 0; i++) diff |= expected[i] ^ tag[i];
			if (diff != 0) throw new CryptographicException("AEAD tag mismatch.");
			return Ctr(nonce, cipherText);
		}
	}
}
