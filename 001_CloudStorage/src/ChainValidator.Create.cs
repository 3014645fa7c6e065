using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

// ChainValidator's certificate-creation and key helpers that CertificateManager calls: keys, names,
// extensions, certificates and certificate requests in DER, and their export formats. RSA and ECDSA (P-256/384/521) keys.
namespace CloudStorage {
	internal sealed partial class ChainValidator {
		/// <summary>The private key format of PEM output (KeyFormat): 0 PKCS#8 ("PRIVATE KEY"), 1 PKCS#1 ("RSA PRIVATE KEY").</summary>
		public static int PrivateKeyFormat = 0;

		private static readonly string[] StoreTypeNames = { "User", "Machine", "PFXFile", "PFXBlob", "JKSFile", "JKSBlob", "PEMKeyFile", "PEMKeyBlob",
			"PublicKeyFile", "PublicKeyBlob", "SSHPublicKeyBlob", "P7BFile", "P7BBlob", "SSHPublicKeyFile", "PPKFile", "PPKBlob", "XMLFile", "XMLBlob",
			"JWKFile", "JWKBlob", "PKCS11" };
		/// <summary>The name of a store type.</summary>
		public static string StoreTypeName(int storeType) {
			if (storeType == 99) return "Auto";
			return storeType >= 0 && storeType < StoreTypeNames.Length ? StoreTypeNames[storeType] : "Unknown (" + storeType + ")";
		}

		private static readonly string[] UsageNames = { "digitalSignature", "nonRepudiation", "keyEncipherment", "dataEncipherment",
			"keyAgreement", "keyCertSign", "cRLSign", "encipherOnly", "decipherOnly" };
		private static int UsageFlag(int index) { return index < 8 ? 0x80 >> index : 0x8000; }
		/// <summary>The flags of a keyUsage value (first byte, then decipherOnly as 0x8000).</summary>
		public static int KeyUsageFlagsOf(byte[] keyUsage) {
			if (keyUsage == null || keyUsage.Length == 0) return 0;
			var bits = new KeyUsageBitString();
			bits.Parse(keyUsage);
			return (bits.Bytes.Length > 0 ? bits.Bytes[0] : 0) | (bits.Bytes.Length > 1 ? bits.Bytes[1] << 8 : 0);
		}
		/// <summary>The usage names of flags ("digitalSignature, keyEncipherment").</summary>
		public static string KeyUsageNamesOf(int flags) {
			var names = new List<string>();
			for (int i = 0; i < UsageNames.Length; i++) if ((flags & UsageFlag(i)) != 0) names.Add(UsageNames[i]);
			return string.Join(", ", names.ToArray());
		}
		/// <summary>The flags of usage names.</summary>
		public static int UsageFlags(string names) {
			int flags = 0;
			foreach (string n in (names ?? "").Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries)) {
				int i = Array.FindIndex(UsageNames, u => string.Equals(u, n.Trim(), StringComparison.OrdinalIgnoreCase));
				if (i < 0) throw new ApiException(202, "Unknown key usage: " + n.Trim());
				flags |= UsageFlag(i);
			}
			return flags;
		}
		/// <summary>A keyUsage value of flags.</summary>
		public static byte[] KeyUsageValue(int flags) {
			var writer = new DerEncoder();
			writer.Flags = StringUtil2.ToBigEndian(flags, 2);
			return writer.Encode();
		}

		/// <summary>The subjectAltName value as text ("a, b").</summary>
		public static string SubjectAltNameText(byte[] altNames) {
			var list = new AltNameList();
			list.Parse(altNames);
			var names = new List<string>();
			for (int i = 0; i < list.Count(); i++) if (list.At(i).Text != null) names.Add(list.At(i).Text);
			return string.Join(", ", names.ToArray());
		}
		/// <summary>A subjectAltName extension of names ("host, a@b.c, 10.0.0.1, https://x"; "DNS:", "IP:", "EMAIL:", "URI:" prefixes taken too).</summary>
		public static CertificateExtension SubjectAltNameExtension(string names) {
			var list = new AltNameList();
			foreach (string raw in (names ?? "").Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries)) {
				string n = raw.Trim();
				var name = new GeneralName();
				int colon = n.IndexOf(':');
				string prefix = colon > 0 ? n.Substring(0, colon).ToUpperInvariant() : "";
				if (prefix == "DNS" || prefix == "IP" || prefix == "EMAIL" || prefix == "URI") n = n.Substring(colon + 1).Trim();
				IPAddress ip;
				if (prefix == "IP" || (prefix.Length == 0 || prefix.Length > 5) && IPAddress.TryParse(n, out ip) && n.IndexOfAny(new[] { '.', ':' }) > 0) name.Kind = 7;
				else if (prefix == "EMAIL" || n.IndexOf('@') > 0) name.Kind = 1;
				else if (prefix == "URI" || n.IndexOf("://", StringComparison.Ordinal) > 0) name.Kind = 6;
				else name.Kind = 2;
				name.Text = n;
				list.Add(name);
			}
			return new CertificateExtension(list.Encode());
		}

		/// <summary>The content of a file.</summary>
		public static byte[] ReadFile(string path) { return File.ReadAllBytes(path); }

		// ---- keys ----
		/// <summary>A new key of an algorithm ("RSA") and size.</summary>
		public static PrivateKeyInfo NewKey(string algorithm, int bits) {
			string a = (algorithm ?? "").ToUpperInvariant();
			if (a.StartsWith("ECDSA", StringComparison.Ordinal)) return EcKey(a.Contains("384") ? 24 : a.Contains("521") ? 25 : 23);
			if (a.Length > 0 && a != "RSA" && a != "RSA_RSA" && a != "RSAENCRYPTION")
				throw new ApiException(202, "Unsupported key algorithm: " + algorithm);
			using (var rsa = new RSACryptoServiceProvider(bits <= 0 ? 2048 : bits)) {
				rsa.PersistKeyInCsp = false;
				return new PrivateKeyInfo { Rsa = rsa.ExportParameters(true), Algorithm = "1.2.840.113549.1.1.1" };
			}
		}
		/// <summary>A new ECDSA key on a curve (group 23 P-256, 24 P-384, 25 P-521) as PKCS#8 (ECPrivateKey with its public point).</summary>
		private static PrivateKeyInfo EcKey(int group) {
			EcCurve curve = EcCurve.ForGroup(group);
			System.Numerics.BigInteger d = TlsMath.Random(curve.N);
			byte[] point = curve.Encode(curve.Multiply(d, curve.Gx, curve.Gy));
			byte[] ecKey = Asn1Node.Sequence(Asn1Node.Encode(2, new byte[] { 1 }), Asn1Node.Encode(4, TlsMath.Bytes(d, curve.Size)),
				Asn1Node.Encode(0xa1, Asn1Node.Encode(3, Asn1Node.Concat(new byte[1], point))));
			byte[] pkcs8 = Asn1Node.Sequence(Asn1Node.Encode(2, new byte[1]), Asn1Node.Sequence(Asn1Node.Oid("1.2.840.10045.2.1"), Asn1Node.Oid(curve.Oid)), Asn1Node.Encode(4, ecKey));
			return new PrivateKeyInfo { Pkcs8 = pkcs8, Algorithm = "1.2.840.10045.2.1" };
		}
		/// <summary>The curve, private scalar and public point of an EC key's PKCS#8.</summary>
		private static EcCurve EcParts(PrivateKeyInfo key, out System.Numerics.BigInteger d, out byte[] point) {
			Asn1Node pkcs8 = new Asn1Node(key.Pkcs8);
			EcCurve curve = EcCurve.ForOid(pkcs8.Child(1).Child(1).DottedOid());
			Asn1Node ecKey = new Asn1Node(pkcs8.Child(2).ContentFrom(0));
			d = TlsMath.Num(ecKey.Child(1).ContentFrom(0));
			point = null;
			for (int i = 2; i < ecKey.ChildCount(); i++) if (ecKey.Child(i).Tag() == 0xa1) point = ecKey.Child(i).Child(0).ContentFrom(1);
			if (point == null) point = curve.Encode(curve.Multiply(d, curve.Gx, curve.Gy));
			return curve;
		}
		private static RSAParameters Rsa(PrivateKeyInfo key) {
			if (key == null || !key.Rsa.HasValue) throw new ApiException(202, "An RSA private key is required.");
			return key.Rsa.Value;
		}
		private static byte[] Int(byte[] value) { byte[] v = new KeyNumber(value).Mpint(); return Asn1Node.Encode(2, v.Length == 0 ? new byte[1] : v); }
		/// <summary>The SubjectPublicKeyInfo of a key.</summary>
		public static byte[] PublicKeyDer(PrivateKeyInfo key) {
			if (key != null && key.IsEc()) {
				System.Numerics.BigInteger d;
				byte[] point;
				EcCurve curve = EcParts(key, out d, out point);
				return Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Oid("1.2.840.10045.2.1"), Asn1Node.Oid(curve.Oid)), Asn1Node.Encode(3, Asn1Node.Concat(new byte[1], point)));
			}
			RSAParameters p = Rsa(key);
			byte[] rsaKey = Asn1Node.Sequence(Int(p.Modulus), Int(p.Exponent));
			return Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.1.1"), new byte[] { 5, 0 }),
				Asn1Node.Encode(3, Asn1Node.Concat(new byte[1], rsaKey)));
		}
		/// <summary>The PKCS#8 encoding of a key.</summary>
		public static byte[] Pkcs8Der(PrivateKeyInfo key) {
			if (!key.Rsa.HasValue && key.Pkcs8.Length > 0) return key.Pkcs8;
			return Asn1Node.Sequence(Asn1Node.Encode(2, new byte[1]), Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.1.1"), new byte[] { 5, 0 }),
				Asn1Node.Encode(4, ICertStore.PrivateKeyDer(Rsa(key))));
		}
		/// <summary>The private key as PEM text (KeyFormat picks PKCS#8 or PKCS#1); a password is not supported.</summary>
		public static string PrivateKeyPem(PrivateKeyInfo key, string password) {
			if (!string.IsNullOrEmpty(password)) throw new ApiException(202, "Encrypted private key output is not supported.");
			if (PrivateKeyFormat == 1 && key.Rsa.HasValue) return StringUtil2.GetString(StringUtil2.DerToPem(ICertStore.PrivateKeyDer(key.Rsa.Value), "RSA PRIVATE KEY"));
			return StringUtil2.GetString(StringUtil2.DerToPem(Pkcs8Der(key), "PRIVATE KEY"));
		}
		/// <summary>The public key as PEM text.</summary>
		public static string PublicKeyPem(PrivateKeyInfo key) { return StringUtil2.GetString(StringUtil2.DerToPem(PublicKeyDer(key), "PUBLIC KEY")); }
		/// <summary>The key as text (the CSRKey setting).</summary>
		public static string KeyText(PrivateKeyInfo key) { return PrivateKeyPem(key, ""); }
		/// <summary>Reads a PEM (or base64 DER) private key into key.</summary>
		public static void ReadPemKey(PrivateKeyInfo key, string text) {
			text = text ?? "";
			bool pkcs1 = text.IndexOf("-----BEGIN RSA PRIVATE KEY-----", StringComparison.Ordinal) >= 0;
			byte[] der = PemDecode(text, pkcs1 ? "RSA PRIVATE KEY" : "PRIVATE KEY");
			ReadKey(key, der, !pkcs1, false, "");
		}
		/// <summary>Reads an encoded key (PKCS#8, or PKCS#1 when pkcs8 is false) into key.</summary>
		public static void ReadKey(PrivateKeyInfo key, byte[] der, bool pkcs8, bool publicOnly, string password) {
			if (!string.IsNullOrEmpty(password)) throw new ApiException(202, "Encrypted private keys are not supported.");
			PrivateKeyInfo parsed;
			try { parsed = PrivateKeyInfo.Parse(der, pkcs8); } catch (ApiException) when (pkcs8) { parsed = PrivateKeyInfo.Parse(der, false); }
			key.Rsa = publicOnly && parsed.Rsa.HasValue ? new RSAParameters { Modulus = parsed.Rsa.Value.Modulus, Exponent = parsed.Rsa.Value.Exponent } : parsed.Rsa;
			key.Pkcs8 = parsed.Pkcs8;
			key.Algorithm = parsed.Algorithm;
		}

		// ---- names, signatures ----
		/// <summary>A Name from "CN=a, O=b" text (attributes in reverse order, as CertEntry shows them).</summary>
		public static byte[] NameDer(string text) {
			var rdns = new List<byte[]>();
			foreach (string part in SplitName(text)) {
				int eq = part.IndexOf('=');
				if (eq <= 0) throw new ApiException(202, "Invalid distinguished name: " + text);
				string type = part.Substring(0, eq).Trim(), value = part.Substring(eq + 1).Trim().Trim('"');
				string oid = null;
				foreach (KeyValuePair<string, string> kv in CertEntry.AttributeNames) if (string.Equals(kv.Value, type, StringComparison.OrdinalIgnoreCase)) oid = kv.Key;
				if (oid == null && char.IsDigit(type[0])) oid = type;
				if (oid == null) throw new ApiException(202, "Unknown name attribute: " + type);
				int tag = oid == "2.5.4.6" ? 0x13 : oid == "1.2.840.113549.1.9.1" || oid == "0.9.2342.19200300.100.1.25" ? 0x16 : 0x0c;
				rdns.Insert(0, Asn1Node.Encode(0x31, Asn1Node.Sequence(Asn1Node.Oid(oid), Asn1Node.Encode(tag, Encoding.UTF8.GetBytes(value)))));
			}
			return Asn1Node.Sequence(rdns.ToArray());
		}
		private static List<string> SplitName(string text) {
			var parts = new List<string>();
			var current = new StringBuilder();
			bool quoted = false;
			foreach (char c in text ?? "") {
				if (c == '"') quoted = !quoted;
				if ((c == ',' || c == ';') && !quoted) { if (current.ToString().Trim().Length > 0) parts.Add(current.ToString().Trim()); current.Length = 0; } else current.Append(c);
			}
			if (current.ToString().Trim().Length > 0) parts.Add(current.ToString().Trim());
			return parts;
		}
		private static string HashName(string signatureAlgorithm) {
			string h = (signatureAlgorithm ?? "").ToUpperInvariant().Replace("-", "");
			if (h.Contains("SHA1")) return "SHA1";
			if (h.Contains("SHA384")) return "SHA384";
			if (h.Contains("SHA512")) return "SHA512";
			if (h.Length == 0 || h.Contains("SHA256")) return "SHA256";
			throw new ApiException(202, "Unsupported signature algorithm: " + signatureAlgorithm);
		}
		private static byte[] SignatureAlgorithmDer(string hash, PrivateKeyInfo key) {
			if (key == null || !key.IsEc()) return SignatureAlgorithmDer(hash);
			return Asn1Node.Sequence(Asn1Node.Oid(hash == "SHA1" ? "1.2.840.10045.4.1" : hash == "SHA384" ? "1.2.840.10045.4.3.3" : hash == "SHA512" ? "1.2.840.10045.4.3.4" : "1.2.840.10045.4.3.2"));
		}
		private static byte[] SignatureAlgorithmDer(string hash) {
			string oid = hash == "SHA1" ? "1.2.840.113549.1.1.5" : hash == "SHA384" ? "1.2.840.113549.1.1.12" : hash == "SHA512" ? "1.2.840.113549.1.1.13" : "1.2.840.113549.1.1.11";
			return Asn1Node.Sequence(Asn1Node.Oid(oid), new byte[] { 5, 0 });
		}
		/// <summary>data signed (SEQUENCE of data, algorithm, BIT STRING signature) with an RSA key.</summary>
		private static byte[] Signed(byte[] data, PrivateKeyInfo key, string hash) {
			if (key != null && key.IsEc()) {
				System.Numerics.BigInteger d;
				byte[] point;
				EcCurve curve = EcParts(key, out d, out point);
				byte[] signature = curve.Sign(HashAlgorithm.Create(hash).ComputeHash(data), d);
				return Asn1Node.Sequence(data, SignatureAlgorithmDer(hash, key), Asn1Node.Encode(3, Asn1Node.Concat(new byte[1], signature)));
			}
			using (var rsa = new RSACryptoServiceProvider()) {
				rsa.PersistKeyInCsp = false;
				rsa.ImportParameters(Rsa(key));
				byte[] signature = rsa.SignData(data, hash);
				return Asn1Node.Sequence(data, SignatureAlgorithmDer(hash), Asn1Node.Encode(3, Asn1Node.Concat(new byte[1], signature)));
			}
		}
		private static byte[] Time(DateTime t) {
			t = t.ToUniversalTime();
			return t.Year >= 2050 ? Asn1Node.Encode(0x18, Encoding.ASCII.GetBytes(t.ToString("yyyyMMddHHmmss") + "Z")) : Asn1Node.Encode(0x17, Encoding.ASCII.GetBytes(t.ToString("yyMMddHHmmss") + "Z"));
		}
		private static byte[] ExtensionDer(string oid, byte[] value, bool critical) {
			return critical ? Asn1Node.Sequence(Asn1Node.Oid(oid), new byte[] { 1, 1, 0xff }, Asn1Node.Encode(4, value)) : Asn1Node.Sequence(Asn1Node.Oid(oid), Asn1Node.Encode(4, value));
		}
		/// <summary>A signed certificate (DER): subject and key, issuer name and key (self-signed when issuerName is null).</summary>
		private static byte[] Certificate(byte[] subjectName, byte[] publicKey, int serial, int validityOffset, int validityDays, byte[] issuerName, PrivateKeyInfo signingKey, List<byte[]> extensions, string signatureAlgorithm) {
			string hash = HashName(signatureAlgorithm);
			DateTime from = DateTime.UtcNow.Date.AddDays(validityOffset);
			var tbs = new List<byte[]> { Asn1Node.Encode(0xa0, Asn1Node.Encode(2, new byte[] { 2 })), Int(StringUtil2.ToBigEndian(serial, 4)), SignatureAlgorithmDer(hash, signingKey),
				issuerName ?? subjectName, Asn1Node.Sequence(Time(from), Time(from.AddDays(validityDays))), subjectName, publicKey };
			if (extensions != null && extensions.Count > 0) tbs.Add(Asn1Node.Encode(0xa3, Asn1Node.Sequence(extensions.ToArray())));
			return Signed(Asn1Node.Sequence(tbs.ToArray()), signingKey, hash);
		}
		/// <summary>A PFX (PKCS#12) of a certificate and its key (none when null), protected by a password: the certificate in a plain
		/// bag, the key in a shrouded bag (PBE-SHA1-3DES), both with the same localKeyId, and an HMAC-SHA1 MAC (RFC 7292).</summary>
		public static byte[] Pfx(byte[] certificate, PrivateKeyInfo key, string password) {
			const int iterations = 2048;
			byte[] pw = Asn1Node.Concat(Encoding.BigEndianUnicode.GetBytes(password ?? ""), new byte[2]);
			byte[] keyId = StringUtil2.Encode(7, certificate);
			byte[] attrs = Asn1Node.Encode(0x31, Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.9.21"), Asn1Node.Encode(0x31, Asn1Node.Encode(4, keyId))));
			Func<byte[], byte[]> data = content => Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.7.1"), Asn1Node.Encode(0xa0, Asn1Node.Encode(4, content)));
			byte[] certBag = Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.12.10.1.3"),
				Asn1Node.Encode(0xa0, Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.9.22.1"), Asn1Node.Encode(0xa0, Asn1Node.Encode(4, certificate)))), attrs);
			var safes = new List<byte[]> { data(Asn1Node.Sequence(certBag)) };
			var random = RandomNumberGenerator.Create();
			if (key != null) {
				byte[] salt = new byte[8];
				random.GetBytes(salt);
				byte[] encrypted;
				using (var des = TripleDES.Create()) {
					des.Mode = CipherMode.CBC; des.Padding = PaddingMode.PKCS7;
					using (ICryptoTransform t = des.CreateEncryptor(Pkcs12Kdf(1, pw, salt, iterations, 24), Pkcs12Kdf(2, pw, salt, iterations, 8))) {
						byte[] plain = Pkcs8Der(key);
						encrypted = t.TransformFinalBlock(plain, 0, plain.Length);
					}
				}
				byte[] shrouded = Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.12.1.3"), Asn1Node.Sequence(Asn1Node.Encode(4, salt), Int(StringUtil2.ToBigEndian(iterations, 4)))),
					Asn1Node.Encode(4, encrypted));
				safes.Add(data(Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.12.10.1.2"), Asn1Node.Encode(0xa0, shrouded), attrs))));
			}
			byte[] authSafe = Asn1Node.Sequence(safes.ToArray());
			byte[] macSalt = new byte[8];
			random.GetBytes(macSalt);
			byte[] mac;
			using (var hmac = new HMACSHA1(Pkcs12Kdf(3, pw, macSalt, iterations, 20))) mac = hmac.ComputeHash(authSafe);
			byte[] macData = Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Oid("1.3.14.3.2.26"), new byte[] { 5, 0 }), Asn1Node.Encode(4, mac)),
				Asn1Node.Encode(4, macSalt), Int(StringUtil2.ToBigEndian(iterations, 4)));
			return Asn1Node.Sequence(Asn1Node.Encode(2, new byte[] { 3 }), data(authSafe), macData);
		}
		/// <summary>The PKCS#12 key derivation (RFC 7292 B.2) with SHA-1: purpose 1 key, 2 IV, 3 MAC key.</summary>
		internal static byte[] Pkcs12Kdf(byte id, byte[] password, byte[] salt, int iterations, int length) {
			const int u = 20, v = 64;
			Func<byte[], byte[]> fill = src => {
				byte[] r = new byte[src.Length == 0 ? 0 : v * ((src.Length + v - 1) / v)];
				for (int i = 0; i < r.Length; i++) r[i] = src[i % src.Length];
				return r;
			};
			byte[] d = new byte[v];
			for (int i = 0; i < v; i++) d[i] = id;
			byte[] input = Asn1Node.Concat(fill(salt), fill(password));
			byte[] result = new byte[length];
			using (var sha1 = SHA1.Create())
				for (int done = 0; done < length; done += u) {
					byte[] a = sha1.ComputeHash(Asn1Node.Concat(d, input));
					for (int r = 1; r < iterations; r++) a = sha1.ComputeHash(a);
					Array.Copy(a, 0, result, done, Math.Min(u, length - done));
					byte[] b = new byte[v];
					for (int i = 0; i < v; i++) b[i] = a[i % u];
					for (int j = 0; j < input.Length; j += v) {
						int carry = 1;
						for (int k = v - 1; k >= 0; k--) {
							carry += input[j + k] + b[k];
							input[j + k] = (byte)carry;
							carry >>= 8;
						}
					}
				}
			return result;
		}
		/// <summary>Creates a certificate and its key as PFX data: self-signed when issuer is null, else signed by the issuer's key;
		/// key is the key to sign with (and, self-signed, the certificate's own key); a new one of keyLength bits when null.</summary>
		public static byte[] CreateCertificate(string subject, int serial, string password, int validityOffset, int validityDays, CertificateHandle issuer, PrivateKeyInfo key, ObjectList2 extensions, int keyLength, string signatureAlgorithm, string publicKeyAlgorithm) {
			var list = new List<byte[]>();
			if (extensions != null)
				for (int i = 0; i < extensions.GetCount(); i++) {
					CustomExtension e = (CustomExtension)extensions.ItemAt(i);
					if (!string.IsNullOrEmpty(e.Oid()) && e.Value() != null && e.Value().Length > 0) list.Add(ExtensionDer(e.Oid(), e.Value(), e.Critical()));
				}
			PrivateKeyInfo subjectKey = issuer == null && key != null ? key : NewKey(publicKeyAlgorithm, keyLength);
			PrivateKeyInfo signingKey = issuer == null ? subjectKey : key ?? issuer.PrivateKey();
			if (signingKey == null) throw new ApiException(202, "The issuer certificate has no private key.");
			byte[] cert = Certificate(NameDer(subject), PublicKeyDer(subjectKey), serial, validityOffset, validityDays, issuer == null ? null : issuer.Entry().SubjectDer(), signingKey, list, signatureAlgorithm);
			return Pfx(cert, subjectKey, password);
		}
		/// <summary>A certificate request (PKCS#10) of a key and subject, with attributes (CsrRequestAttribute).</summary>
		public static CertificateSubject CreateRequest(PrivateKeyInfo key, string subject, string signatureAlgorithm, ObjectList2 attributes) {
			var attrs = new List<byte[]>();
			for (int i = 0; attributes != null && i < attributes.GetCount(); i++) attrs.Add(((CsrRequestAttribute)attributes.ItemAt(i)).Encode());
			byte[] info = Asn1Node.Sequence(Asn1Node.Encode(2, new byte[1]), NameDer(subject), PublicKeyDer(key), Asn1Node.Encode(0xa0, Asn1Node.Concat(attrs.ToArray())));
			return new CertificateSubject(Signed(info, key, HashName(signatureAlgorithm)));
		}
		/// <summary>Signs a certificate request (PEM or DER) with the issuer's key: the certificate as PEM text.</summary>
		public static string SignRequest(byte[] request, int serial, int validityOffset, int validityDays, CertificateHandle issuer, string signatureAlgorithm) {
			if (issuer == null || issuer.PrivateKey() == null) throw new ApiException(272, "A certificate with a private key must be specified to sign the request.");
			string text = Encoding.ASCII.GetString(request);
			byte[] der = text.IndexOf("-----BEGIN", StringComparison.Ordinal) >= 0 ? PemDecode(text, text.IndexOf("NEW CERTIFICATE REQUEST", StringComparison.Ordinal) >= 0 ? "NEW CERTIFICATE REQUEST" : "CERTIFICATE REQUEST") : request;
			Asn1Node info = new Asn1Node(der).Child(0);
			var extensions = new List<byte[]>();
			if (info.ChildCount() > 3)
				for (int i = 0; i < info.Child(3).ChildCount(); i++) {
					Asn1Node attribute = info.Child(3).Child(i);
					if (attribute.Child(0).DottedOid() != "1.2.840.113549.1.9.14") continue;
					Asn1Node exts = attribute.Child(1).Child(0);
					for (int e = 0; e < exts.ChildCount(); e++) extensions.Add(exts.Child(e).Der);
				}
			byte[] cert = Certificate(info.Child(1).Der, info.Child(2).Der, serial, validityOffset, validityDays, issuer.Entry().SubjectDer(), issuer.PrivateKey(), extensions, signatureAlgorithm);
			return CertificatePem(cert);
		}

		// ---- export ----
		/// <summary>A certificate (with its key when asked) in a format: PEM, DER/CER, P7B, PFX/PKCS12, JWK, OpenSSH/SSH (error 292 for others).</summary>
		public static byte[] Export(CertificateContainer container, string format, bool exportKey, string password, Hashtable attributes) {
			CertEntry entry = container.Selected();
			if (entry == null) throw new ApiException(272, "No certificate to export.");
			PrivateKeyInfo key = exportKey ? entry.PrivateKey : null;
			string f = (format ?? "").ToUpperInvariant();
			string comment = attributes != null && attributes["Comment"] != null ? (string)attributes["Comment"] : "";
			switch (f) {
			case "PEM": {
				var pem = new StringBuilder();
				if (comment.Length > 0) pem.Append(comment).Append("\r\n");
				pem.Append(CertificatePem(entry.Encoded()));
				if (key != null) pem.Append(PrivateKeyPem(key, ""));
				return StringUtil2.GetBytes(pem.ToString());
			}
			case "DER": case "CER": return StringUtil2.CopyAll(entry.Encoded());
			case "P7B": case "PKCS7": return Pkcs7(new[] { entry.Encoded() });
			case "PFX": case "PKCS12":
				return Pfx(entry.Encoded(), key, password);
			case "JWK": {
				RsaPublicKey rsa = entry.PublicKey() as RsaPublicKey;
				if (rsa == null) throw new ApiException(292, "JWK export needs an RSA key.");
				Asn1Node spki = new Asn1Node(new Asn1Node(rsa.Encoded).Child(1).ContentFrom(1));
				var json = new StringBuilder("{\"kty\":\"RSA\",\"n\":\"").Append(B64Url(new KeyNumber(spki.Child(0).ContentFrom(0)).Bytes())).Append("\",\"e\":\"").Append(B64Url(new KeyNumber(spki.Child(1).ContentFrom(0)).Bytes())).Append('"');
				if (key != null && key.Rsa.HasValue) {
					RSAParameters p = key.Rsa.Value;
					json.Append(",\"d\":\"").Append(B64Url(p.D)).Append("\",\"p\":\"").Append(B64Url(p.P)).Append("\",\"q\":\"").Append(B64Url(p.Q))
						.Append("\",\"dp\":\"").Append(B64Url(p.DP)).Append("\",\"dq\":\"").Append(B64Url(p.DQ)).Append("\",\"qi\":\"").Append(B64Url(p.InverseQ)).Append('"');
				}
				Hashtable certAttrs = attributes == null ? null : attributes["CertAttrs"] as Hashtable;
				// JWK members as the JWK_n_name attributes give them: n is 2 for a string, 1 for a comma list, 6 for JSON as is.
				if (certAttrs != null)
					foreach (DictionaryEntry a in certAttrs) {
						string name = a.Key as string;
						if (name == null || !name.StartsWith("JWK_", StringComparison.Ordinal) || name.Length < 7 || a.Value == null) continue;
						string value = a.Value.ToString();
						Func<string, string> quote = t => "\"" + t.Trim().Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
						string json1 = name[4] == '6' ? value : name[4] == '1' ? "[" + string.Join(",", Array.ConvertAll(value.Split(','), t => quote(t))) + "]" : quote(value);
						json.Append(",\"").Append(name.Substring(6)).Append("\":").Append(json1);
					}
				return StringUtil2.GetBytes(json.Append('}').ToString());
			}
			case "OPENSSH": case "SSH": case "OPENSSHPUBLICKEY": {
				RsaPublicKey rsa = entry.PublicKey() as RsaPublicKey;
				if (rsa == null) throw new ApiException(292, "SSH export needs an RSA key.");
				Asn1Node spki = new Asn1Node(new Asn1Node(rsa.Encoded).Child(1).ContentFrom(1));
				var w = new SshWriter();
				w.fG("ssh-rsa"); w.fv(new KeyNumber(spki.Child(1).ContentFrom(0)).Mpint()); w.fv(new KeyNumber(spki.Child(0).ContentFrom(0)).Mpint());
				return StringUtil2.GetBytes("ssh-rsa " + Convert.ToBase64String(w.K()) + (comment.Length > 0 ? " " + comment : ""));
			}
			default: throw new ApiException(292, "Unsupported format: " + format);
			}
		}
		/// <summary>A PKCS#7 (P7B) of certificates: a SignedData with no content and no signers.</summary>
		public static byte[] Pkcs7(IList<byte[]> certificates) {
			byte[] signedData = Asn1Node.Sequence(Asn1Node.Encode(2, new byte[] { 1 }), Asn1Node.Encode(0x31, Constants.NoBytes), Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.7.1")),
				Asn1Node.Encode(0xa0, Asn1Node.Concat(new List<byte[]>(certificates).ToArray())), Asn1Node.Encode(0x31, Constants.NoBytes));
			return Asn1Node.Sequence(Asn1Node.Oid("1.2.840.113549.1.7.2"), Asn1Node.Encode(0xa0, signedData));
		}
		private static string B64Url(byte[] data) { return Convert.ToBase64String(new KeyNumber(data).Bytes()).TrimEnd('=').Replace('+', '-').Replace('/', '_'); }

		/// <summary>Finds a certificate by subject or SHA-1 thumbprint in the user's and machine's stores (MY, ROOT, CA);
		/// location[0] gets "store type/store name" of the match.</summary>
		public static CertificateHandle FindInSystemStores(string search, string[] location) {
			foreach (int type in new[] { 0, 1 })
				foreach (string name in new[] { "MY", "ROOT", "CA" }) {
					var store = new FileCertStore();
					try {
						store.OpenStore(type, StringUtil2.GetBytes(name), "");
						CertEntry hit = store.FindByThumbprint(search) ?? store.FindEntry(search, null);
						if (hit == null) continue;
						if (location != null && location.Length > 0) location[0] = StoreTypeName(type) + "/" + name;
						return new CertificateHandle(type, name, "", hit.SubjectName());
					} catch (ApiException) {
					} finally { store.CloseStore(); }
				}
			throw new ApiException(271, "Certificate not found: " + search);
		}
	}
}
