using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace CloudStorage {
	/// <summary>A private key: RSA parameters (Rsa) or, for other algorithms, its PKCS#8 encoding.</summary>
	internal sealed class PrivateKeyInfo {
		public RSAParameters? Rsa;
		public byte[] Pkcs8 = Constants.NoBytes;
		public string Algorithm = "";
		private string name = "";
		/// <summary>Sets the key's name (its key container).</summary>
		public void SetName(string value) { name = value ?? ""; }
		public string Name() { return name; }
		/// <summary>True for an elliptic-curve key.</summary>
		public bool IsEc() { return Algorithm == "1.2.840.10045.2.1"; }
		/// <summary>True for an EdDSA key.</summary>
		public bool IsEdDsa() { return Algorithm == "1.3.101.112" || Algorithm == "1.3.101.113"; }
		/// <summary>True when the key holds its private part.</summary>
		public bool HasPrivatePart() { return Rsa.HasValue || Pkcs8.Length > 0; }
		/// <summary>True when the key is an RSA key.</summary>
		public bool IsRsa() { return Rsa.HasValue; }

		/// <summary>Parses a PKCS#1 RSAPrivateKey or an unencrypted PKCS#8 PrivateKeyInfo.</summary>
		public static PrivateKeyInfo Parse(byte[] der, bool pkcs8) {
			var key = new PrivateKeyInfo();
			Asn1Node node = new Asn1Node(der);
			if (pkcs8) {
				key.Pkcs8 = der;
				key.Algorithm = node.Child(1).Child(0).DottedOid();
				if (key.Algorithm != "1.2.840.113549.1.1.1") return key;
				node = new Asn1Node(node.Child(2).ContentFrom(0));
			} else key.Algorithm = "1.2.840.113549.1.1.1";
			Func<int, int, byte[]> part = (i, size) => {
				byte[] v = new KeyNumber(node.Child(i).ContentFrom(0)).Bytes();
				if (size <= v.Length) return v;
				byte[] r = new byte[size];
				Array.Copy(v, 0, r, size - v.Length, v.Length);
				return r;
			};
			byte[] n = part(1, 0);
			int half = (n.Length + 1) / 2;
			key.Rsa = new RSAParameters {
				Modulus = n, Exponent = part(2, 0), D = part(3, n.Length), P = part(4, half), Q = part(5, half),
				DP = part(6, half), DQ = part(7, half), InverseQ = part(8, half)
			};
			return key;
		}
	}

	// The parts of a loaded certificate as the store code reaches them: ChainItem.Bag.Record is the certificate,
	// its Encoded() the encoding, Signed the signed part with the Subject.Name and Issuer names, CommonName their CN, Text its text.
	internal sealed class NameAttribute { public string Text = ""; }
	internal sealed class NamePart { public NameAttribute CommonName = new NameAttribute(); }
	internal sealed class SubjectPart { public NamePart Name = new NamePart(); }
	internal sealed class SignedPart { public SubjectPart Subject = new SubjectPart(); public NamePart Issuer = new NamePart(); }
	internal sealed class CertRecord {
		public readonly CertEntry Entry;
		public SignedPart Signed = new SignedPart();
		public CertRecord(CertEntry entry) {
			Entry = entry;
			Signed.Subject.Name.CommonName.Text = CommonName(entry.SubjectName());
			Signed.Issuer.CommonName.Text = CommonName(entry.IssuerName());
		}
		public byte[] Encoded() { return Entry.Encoded(); }
		private static string CommonName(string dn) {
			foreach (string part in dn.Split(new[] { ", " }, StringSplitOptions.None)) if (part.StartsWith("CN=", StringComparison.Ordinal)) return part.Substring(3).Trim('"');
			return "";
		}
	}
	internal sealed class CertBag { public CertRecord Record; }
	internal sealed class ChainItem { public CertBag Bag; }

	/// <summary>The certificates and keys of store data in any of its forms (PFX, PEM, DER, base64), read from a
	/// file when the data is a file name; Select selects the certificate of a subject.</summary>
	internal sealed class Pkcs12Container {
		private readonly List<CertEntry> certs = new List<CertEntry>();
		private readonly List<PrivateKeyInfo> keys = new List<PrivateKeyInfo>();
		private CertEntry selected;
		private int type = 9;
		private bool fromFile;

		/// <summary>Loads store data (or the file it names) with its password.</summary>
		public void Load(byte[] data, string password) {
			data = data ?? Constants.NoBytes;
			string text = data.Length < 4096 ? Encoding.UTF8.GetString(data).Trim() : "";
			if (text.Length > 0 && text.IndexOf('\n') < 0 && text.IndexOf("-----", StringComparison.Ordinal) < 0 && File.Exists(text)) { LoadFile(text, password); return; }
			Parse(data, password);
		}
		/// <summary>Loads a file.</summary>
		public void LoadFile(string file) { LoadFile(file, ""); }
		private void LoadFile(string file, string password) { fromFile = true; Parse(File.ReadAllBytes(file), password); }

		private void Parse(byte[] data, string password) {
			certs.Clear(); keys.Clear(); selected = null;
			if (data.Length == 0) return;
			string text = Encoding.ASCII.GetString(data);
			if (text.IndexOf("-----BEGIN ", StringComparison.Ordinal) >= 0) { type = fromFile ? 6 : 7; ParsePem(text); return; }
			if (data[0] == 0x30) {
				try { certs.Add(new CertEntry(data)); type = fromFile ? 8 : 9; return; } catch (Exception) { }
				try { ParsePfx(data, password); type = fromFile ? 2 : 3; return; } catch (Exception) { }
			}
			try {
				byte[] decoded = Convert.FromBase64String(text.Trim());
				if (decoded.Length > 0) { Parse(decoded, password); return; }
			} catch (FormatException) { }
			throw new ServiceException(271, "Unrecognized certificate store data.");
		}

		private void ParsePem(string text) {
			int pos = 0;
			while ((pos = text.IndexOf("-----BEGIN ", pos, StringComparison.Ordinal)) >= 0) {
				int labelEnd = text.IndexOf("-----", pos + 11, StringComparison.Ordinal);
				string label = text.Substring(pos + 11, labelEnd - pos - 11);
				string endMark = "-----END " + label + "-----";
				int stop = text.IndexOf(endMark, labelEnd, StringComparison.Ordinal);
				if (stop < 0) throw new ServiceException(271, "Invalid PEM data: no " + endMark + ".");
				string body = text.Substring(labelEnd + 5, stop - labelEnd - 5);
				if (body.IndexOf("Proc-Type:", StringComparison.Ordinal) >= 0) throw new ServiceException(271, "Encrypted PEM keys are not supported.");
				byte[] der = Convert.FromBase64String(body.Replace("\r", "").Replace("\n", "").Trim());
				if (label == "CERTIFICATE" || label == "X509 CERTIFICATE" || label == "TRUSTED CERTIFICATE") certs.Add(new CertEntry(der));
				else if (label == "RSA PRIVATE KEY") keys.Add(PrivateKeyInfo.Parse(der, false));
				else if (label == "PRIVATE KEY") keys.Add(PrivateKeyInfo.Parse(der, true));
				pos = stop + endMark.Length;
			}
			MatchKeys();
		}

		private void ParsePfx(byte[] data, string password) {
			var collection = new X509Certificate2Collection();
			try {
				collection.Import(data, password, X509KeyStorageFlags.Exportable);
			} catch (CryptographicException) {
				ParsePfxBags(data, password);
				return;
			}
			foreach (X509Certificate2 cert in collection) {
				var entry = new CertEntry(cert.RawData);
				AsymmetricAlgorithm privateKey = null;
				try { privateKey = cert.HasPrivateKey ? cert.PrivateKey : null; } catch (NotSupportedException) { } catch (CryptographicException) { }
				if (privateKey is RSA) entry.PrivateKey = new PrivateKeyInfo { Rsa = ((RSA)privateKey).ExportParameters(true), Algorithm = "1.2.840.113549.1.1.1" };
				certs.Add(entry);
			}
			if (certs.Count == 1 && certs[0].PrivateKey == null) {
				// A key the platform did not take (an EC key): read from the shrouded key bag.
				try { ParsePfxBags(data, password); } catch (ApiException) { }
			}
		}

		/// <summary>Reads a PFX's plain certificate bags and its shrouded key bags (PBE-SHA1-3DES, RFC 7292), as
		/// ChainValidator.Pfx writes them; the key goes to the certificate.</summary>
		private void ParsePfxBags(byte[] data, string password) {
			byte[] pw = Asn1Node.Concat(Encoding.BigEndianUnicode.GetBytes(password ?? ""), new byte[2]);
			Asn1Node authSafe = new Asn1Node(new Asn1Node(data).Child(1).Child(1).Child(0).ContentFrom(0));
			var found = new List<CertEntry>();
			PrivateKeyInfo key = null;
			for (int i = 0; i < authSafe.ChildCount(); i++) {
				Asn1Node info = authSafe.Child(i);
				if (info.Child(0).DottedOid() != "1.2.840.113549.1.7.1") continue;
				Asn1Node bags = new Asn1Node(info.Child(1).Child(0).ContentFrom(0));
				for (int b = 0; b < bags.ChildCount(); b++) {
					Asn1Node bag = bags.Child(b);
					string type = bag.Child(0).DottedOid();
					if (type == "1.2.840.113549.1.12.10.1.3") found.Add(new CertEntry(bag.Child(1).Child(0).Child(1).Child(0).ContentFrom(0)));
					else if (type == "1.2.840.113549.1.12.10.1.2") {
						Asn1Node shrouded = bag.Child(1).Child(0), alg = shrouded.Child(0);
						if (alg.Child(0).DottedOid() != "1.2.840.113549.1.12.1.3") throw new ApiException(271, "Unsupported PFX key encryption.");
						byte[] salt = alg.Child(1).Child(0).ContentFrom(0);
						int iterations = (int)alg.Child(1).Child(1).Int();
						using (var des = TripleDES.Create()) {
							des.Mode = CipherMode.CBC; des.Padding = PaddingMode.PKCS7;
							using (ICryptoTransform t = des.CreateDecryptor(ChainValidator.Pkcs12Kdf(1, pw, salt, iterations, 24), ChainValidator.Pkcs12Kdf(2, pw, salt, iterations, 8))) {
								byte[] encrypted = shrouded.Child(1).ContentFrom(0);
								try { key = PrivateKeyInfo.Parse(t.TransformFinalBlock(encrypted, 0, encrypted.Length), true); }
								catch (CryptographicException) { throw new ApiException(271, "Invalid PFX password."); }
							}
						}
					}
				}
			}
			if (found.Count == 0) throw new ApiException(271, "No certificate in the PFX data.");
			if (certs.Count == 0) certs.AddRange(found);
			if (key != null) certs[0].PrivateKey = key;
		}

		/// <summary>Gives each certificate the private key of its public key.</summary>
		private void MatchKeys() {
			foreach (PrivateKeyInfo key in keys) {
				bool matched = false;
				foreach (CertEntry cert in certs) {
					RsaPublicKey pub = cert.PublicKey() as RsaPublicKey;
					if (pub != null && key.Rsa.HasValue && StringUtil2.BytesEqual(pub.Modulus().Bytes(), new KeyNumber(key.Rsa.Value.Modulus).Bytes())) { cert.PrivateKey = key; matched = true; }
				}
				if (!matched && certs.Count == 0) certs.Add(CertEntry.ForKey(key, null));
			}
		}

		/// <summary>The store type detected by Load (2/3 PFX, 6/7 PEM, 8/9 DER; file or blob).</summary>
		public int StoreType() { return type; }
		/// <summary>True when a private key was loaded.</summary>
		public bool HasKey() { return Key() != null; }
		/// <summary>The private key of the selected certificate (or the first one).</summary>
		public PrivateKeyInfo Key() {
			if (selected != null && selected.PrivateKey != null) return selected.PrivateKey;
			foreach (CertEntry c in certs) if (c.PrivateKey != null) return c.PrivateKey;
			return keys.Count > 0 ? keys[0] : null;
		}
		/// <summary>Lets a key be used with any certificate of the store (when no key matched).</summary>
		public void UseAnyKey() { if (selected != null && selected.PrivateKey == null && keys.Count > 0) selected.PrivateKey = keys[0]; }
		/// <summary>Selects the certificate of a subject ("*" or empty: the first).</summary>
		public void Select(string subject) { selected = Find(subject); }
		public CertEntry Selected() { return selected; }
		public List<CertEntry> Entries() { return certs; }
		/// <summary>Every certificate as a ChainItem.</summary>
		public ObjectList Items() {
			var list = new ObjectList();
			foreach (CertEntry c in certs) if (!c.IsKeyOnly()) list.Add(Item(c));
			return list;
		}
		/// <summary>The selected certificate (null when none).</summary>
		public ChainItem SelectedItem() { return selected == null || selected.IsKeyOnly() ? null : Item(selected); }
		private static ChainItem Item(CertEntry c) { return new ChainItem { Bag = new CertBag { Record = new CertRecord(c) } }; }

		/// <summary>The certificate whose subject matches: "*"/empty the first, else a full DN, a part ("CN=x") or a CN.</summary>
		public CertEntry Find(string subject) {
			if (certs.Count == 0) return null;
			if (string.IsNullOrEmpty(subject) || subject == "*") return certs[0];
			foreach (CertEntry c in certs) {
				string dn = c.SubjectName();
				if (string.Equals(dn, subject, StringComparison.OrdinalIgnoreCase) || string.Equals(c.SubjectInOrder(), subject, StringComparison.OrdinalIgnoreCase)) return c;
				foreach (string part in dn.Split(new[] { ", " }, StringSplitOptions.None)) {
					if (string.Equals(part, subject, StringComparison.OrdinalIgnoreCase)) return c;
					if (part.StartsWith("CN=", StringComparison.Ordinal) && string.Equals(part.Substring(3).Trim('"'), subject, StringComparison.OrdinalIgnoreCase)) return c;
				}
			}
			return null;
		}
	}
}
