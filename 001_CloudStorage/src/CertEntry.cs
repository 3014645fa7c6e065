using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>One certificate of a store, parsed from its DER encoding (X.509 v1-v3), with its private key when the store holds one.</summary>
	internal sealed class CertEntry {
		private byte[] der = Constants.NoBytes;
		private bool keyOnly;
		private int version;
		private byte[] serial = Constants.NoBytes;
		private string sigAlgOid = "";
		private Asn1Node issuer, subject;
		private DateTime notBefore, notAfter;
		private PublicKeyInfo publicKey;
		private string keyAlgOid = "";
		private readonly ObjectList extensions = new ObjectList();
		private string friendlyName = "";
		/// <summary>The signed part (tbsCertificate), its signature and the signature's algorithm.</summary>
		public byte[] Tbs = Constants.NoBytes, Signature = Constants.NoBytes;
		/// <summary>The private key the store holds for this certificate (null when none).</summary>
		public PrivateKeyInfo PrivateKey;

		/// <summary>An empty entry (an editable certificate).</summary>
		public CertEntry() { }

		/// <summary>Parses a DER certificate.</summary>
		public CertEntry(byte[] encoded) {
			der = encoded;
			Asn1Node cert = new Asn1Node(encoded);
			Asn1Node tbs = cert.Child(0);
			Tbs = tbs.Der;
			Signature = cert.Child(2).ContentFrom(1);
			int i = 0;
			if (tbs.Child(0).Tag() == 0xa0) { version = (int)tbs.Child(0).Child(0).Int(); i++; }
			serial = tbs.Child(i++).ContentFrom(0);
			sigAlgOid = tbs.Child(i++).Child(0).DottedOid();
			issuer = tbs.Child(i++);
			Asn1Node validity = tbs.Child(i++);
			notBefore = validity.Child(0).Time();
			notAfter = validity.Child(1).Time();
			subject = tbs.Child(i++);
			Asn1Node spki = tbs.Child(i++);
			keyAlgOid = spki.Child(0).Child(0).DottedOid();
			publicKey = PublicKeyInfo.FromSpki(spki);
			for (; i < tbs.ChildCount(); i++) {
				if (tbs.Child(i).Tag() != 0xa3) continue;
				Asn1Node list = tbs.Child(i).Child(0);
				for (int e = 0; e < list.ChildCount(); e++) {
					Asn1Node ext = list.Child(e);
					bool critical = ext.ChildCount() == 3 && ext.Child(1).ContentFrom(0).Length > 0 && ext.Child(1).ContentFrom(0)[0] != 0;
					extensions.Add(new CertExtension(ext.Child(0).DottedOid(), ext.Child(ext.ChildCount() - 1).ContentFrom(0), critical));
				}
			}
		}

		/// <summary>An entry that holds a key only (no certificate).</summary>
		public static CertEntry ForKey(PrivateKeyInfo key, PublicKeyInfo pub) {
			return new CertEntry { keyOnly = true, PrivateKey = key, publicKey = pub };
		}

		/// <summary>The handle the store knows the entry by.</summary>
		public object Handle() { return this; }
		/// <summary>True when the entry is a key without a certificate.</summary>
		public bool IsKeyOnly() { return keyOnly; }
		/// <summary>The DER encoding.</summary>
		public byte[] Encoded() { return der; }
		public void SetFriendlyName(string name) { friendlyName = name ?? ""; }
		public string FriendlyName() { return friendlyName; }
		public PublicKeyInfo PublicKey() { return publicKey; }

		/// <summary>The subject, most specific part first ("CN=host, O=org, C=US").</summary>
		public string SubjectName() { return NameText(subject, true); }
		/// <summary>The subject in encoding order.</summary>
		public string SubjectInOrder() { return NameText(subject, false); }
		/// <summary>The issuer, most specific part first.</summary>
		public string IssuerName() { return NameText(issuer, true); }
		public string IssuerText() { return NameText(issuer, true); }
		/// <summary>The issuer in encoding order.</summary>
		public string IssuerInOrder() { return NameText(issuer, false); }
		public byte[] SubjectDer() { return subject == null ? Constants.NoBytes : subject.Der; }
		public byte[] IssuerDer() { return issuer == null ? Constants.NoBytes : issuer.Der; }
		/// <summary>The start of the validity period (local time, dd-MMM-yyyy HH:mm:ss).</summary>
		public string NotBeforeText() { return keyOnly || der.Length == 0 ? "" : DateText(notBefore); }
		/// <summary>The end of the validity period.</summary>
		public string NotAfterText() { return keyOnly || der.Length == 0 ? "" : DateText(notAfter); }
		public DateTime NotBefore() { return notBefore; }
		public DateTime NotAfter() { return notAfter; }
		/// <summary>The serial number in hex.</summary>
		public string SerialHex() { return StringUtil2.ToHex(serial).ToUpperInvariant(); }
		public byte[] Serial() { return serial; }
		/// <summary>The version ("1", "2", "3").</summary>
		public string VersionText() { return der.Length == 0 ? "" : (version + 1).ToString(); }
		public ObjectList Extensions() { return extensions; }
		/// <summary>The key algorithm name.</summary>
		public string KeyAlgorithm() {
			switch (keyAlgOid) {
			case "1.2.840.113549.1.1.1": return "RSA_RSA";
			case "1.2.840.10040.4.1": return "X957_DSA";
			case "1.2.840.10045.2.1": return "IdEcPublicKey";
			case "1.3.101.112": case "1.3.101.113": return "EdDSA";
			default: return keyAlgOid;
			}
		}
		/// <summary>The key size in bits.</summary>
		public int KeySize() { return publicKey == null ? 0 : publicKey.KeyBits(); }
		/// <summary>The signature algorithm name.</summary>
		public string SignatureAlgorithm() { return SignatureName(sigAlgOid); }
		public string SignatureOid() { return sigAlgOid; }
		/// <summary>The hash algorithm of the signature.</summary>
		public string SignatureHash() { return HashOf(sigAlgOid); }
		/// <summary>The key usage names.</summary>
		public string KeyUsageText() {
			foreach (CertExtension ext in extensions) {
				if (ext.GetName() != "2.5.29.15") continue;
				var bits = new KeyUsageBitString();
				bits.Parse(ext.GetValue());
				return CertHelper.KeyUsageText(bits.Bytes.Length == 0 ? 0 : bits.Bytes[0]);
			}
			return "";
		}
		/// <summary>The SHA-1 hash of the issuer's name (hex).</summary>
		public string IssuerNameHash() { return StringUtil2.ToHex(StringUtil2.Encode(7, IssuerDer())).ToUpperInvariant(); }
		/// <summary>The SHA-1 thumbprint of the encoding (hex).</summary>
		public string Thumbprint() { return StringUtil2.ToHex(StringUtil2.Encode(7, der)).ToUpperInvariant(); }

		private static string DateText(DateTime utc) {
			return utc.ToLocalTime().ToString("dd-MMM-yyyy HH:mm:ss", new System.Globalization.CultureInfo("en-US"));
		}

		public static string SignatureName(string oid) {
			switch (oid) {
			case "1.2.840.113549.1.1.4": return "RSA_MD5RSA";
			case "1.2.840.113549.1.1.5": return "RSA_SHA1RSA";
			case "1.2.840.113549.1.1.11": return "RSA_SHA256RSA";
			case "1.2.840.113549.1.1.12": return "RSA_SHA384RSA";
			case "1.2.840.113549.1.1.13": return "RSA_SHA512RSA";
			case "1.2.840.113549.1.1.14": return "RSA_SHA224RSA";
			case "1.2.840.10045.4.1": return "ECDSA_SHA1";
			case "1.2.840.10045.4.3.1": return "ECDSA_SHA224";
			case "1.2.840.10045.4.3.2": return "ECDSA_SHA256";
			case "1.2.840.10045.4.3.3": return "ECDSA_SHA384";
			case "1.2.840.10045.4.3.4": return "ECDSA_SHA512";
			case "1.2.840.10040.4.3": return "DATA_STRUCTURE";
			case "2.16.840.1.101.3.4.3.2": return "dsa-with-sha256";
			default: return oid;
			}
		}

		public static string HashOf(string sigOid) {
			string name = SignatureName(sigOid);
			if (name.Contains("MD5")) return "MD5";
			if (name.Contains("SHA1") || name == "DATA_STRUCTURE") return "SHA1";
			if (name.Contains("SHA224")) return "SHA224";
			if (name.Contains("SHA256") || name.Contains("sha256")) return "SHA256";
			if (name.Contains("SHA384")) return "SHA384";
			if (name.Contains("SHA512")) return "SHA512";
			return "";
		}

		internal static readonly Dictionary<string, string> AttributeNames = new Dictionary<string, string> {
			{ "2.5.4.3", "CN" }, { "2.5.4.6", "C" }, { "2.5.4.7", "L" }, { "2.5.4.8", "S" }, { "2.5.4.9", "STREET" },
			{ "2.5.4.10", "O" }, { "2.5.4.11", "OU" }, { "2.5.4.5", "SERIALNUMBER" }, { "2.5.4.12", "T" },
			{ "2.5.4.4", "SN" }, { "2.5.4.42", "G" }, { "1.2.840.113549.1.9.1", "E" }, { "0.9.2342.19200300.100.1.25", "DC" },
			{ "0.9.2342.19200300.100.1.1", "UID" },
		};

		/// <summary>A Name as "A=v, B=w" text.</summary>
		public static string NameText(Asn1Node name, bool reverse) {
			if (name == null) return "";
			var parts = new List<string>();
			for (int i = 0; i < name.ChildCount(); i++) {
				Asn1Node rdn = name.Child(i);
				for (int j = 0; j < rdn.ChildCount(); j++) {
					Asn1Node atv = rdn.Child(j);
					string oid = atv.Child(0).DottedOid();
					string key;
					if (!AttributeNames.TryGetValue(oid, out key)) key = "OID." + oid;
					string value = atv.Child(1).Text();
					if (value.IndexOfAny(new[] { ',', '+', '=', '"', ';' }) >= 0) value = "\"" + value.Replace("\"", "\"\"") + "\"";
					parts.Add(key + "=" + value);
				}
			}
			if (reverse) parts.Reverse();
			return string.Join(", ", parts.ToArray());
		}
	}
}
