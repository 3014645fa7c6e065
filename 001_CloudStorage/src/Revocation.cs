using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace CloudStorage {
	/// <summary>One access description of an authorityInfoAccess extension: Uri is its URI.</summary>
	internal sealed class AccessDescription {
		public string Uri = "";
	}

	/// <summary>A parsed CRL: the hash of its issuer's name, the signed part, its signature algorithm,
	/// the signature, the revoked serial numbers and their revocation dates.</summary>
	internal sealed class CrlInfo {
		public string IssuerNameHash = "";
		public byte[] Tbs = Constants.NoBytes;
		public string SignatureAlgorithm = "";
		public byte[] Signature = Constants.NoBytes;
		public ObjectList2 RevokedSerials = new ObjectList2();
		public ObjectList2 RevocationDates = new ObjectList2();

		public void Parse(byte[] data) {
			string text = System.Text.Encoding.ASCII.GetString(data);
			int b = text.IndexOf("-----BEGIN X509 CRL-----", StringComparison.Ordinal);
			if (b >= 0) {
				int end = text.IndexOf("-----END X509 CRL-----", b, StringComparison.Ordinal);
				data = Convert.FromBase64String(text.Substring(b + 24, end - b - 24).Replace("\r", "").Replace("\n", ""));
			}
			Asn1Node crl = new Asn1Node(data);
			Asn1Node tbs = crl.Child(0);
			Tbs = tbs.Der;
			SignatureAlgorithm = crl.Child(1).Child(0).DottedOid();
			Signature = crl.Child(2).ContentFrom(1);
			int i = tbs.Child(0).Tag() == 2 ? 1 : 0;
			i++; // signature algorithm
			IssuerNameHash = ChainValidator.NameHash(CertEntry.NameText(tbs.Child(i++), true));
			i++; // thisUpdate
			if (i < tbs.ChildCount() && (tbs.Child(i).Tag() == 0x17 || tbs.Child(i).Tag() == 0x18)) i++;
			if (i < tbs.ChildCount() && tbs.Child(i).Tag() == 0x30) {
				Asn1Node revoked = tbs.Child(i);
				for (int r = 0; r < revoked.ChildCount(); r++) {
					RevokedSerials.Add(revoked.Child(r).Child(0).ContentFrom(0));
					RevocationDates.Add(revoked.Child(r).Child(1).Time().ToLocalTime().ToString("dd-MMM-yyyy HH:mm:ss", new System.Globalization.CultureInfo("en-US")));
				}
			}
		}
	}

	/// <summary>The status of one certificate in an OCSP response: Status 0 good, 1 revoked, 2 unknown; the revocation time and reason.</summary>
	internal sealed class OcspSingleResponse {
		public int Status;
		public string RevocationTime = "";
		public int Reason;
	}

	/// <summary>An OCSP request for one certificate (SetIssuer: the issuer's encoding, SetCertificate: the certificate's), and its response.</summary>
	internal sealed class OcspRequest {
		private CertEntry issuer, certificate;
		private readonly ObjectList2 responses = new ObjectList2();

		public void SetIssuer(byte[] issuerDer) { issuer = new CertEntry(issuerDer); }
		public void SetCertificate(byte[] certDer) { certificate = new CertEntry(certDer); }

		/// <summary>The encoded OCSPRequest.</summary>
		public byte[] Encode() {
			byte[] keyBits = new Asn1Node(issuer.PublicKey().Encoded).Child(1).ContentFrom(1);
			byte[] certId = Asn1Node.Sequence(
				Asn1Node.Sequence(Asn1Node.Oid("1.3.14.3.2.26"), new byte[] { 5, 0 }),
				Asn1Node.Encode(4, StringUtil2.Encode(7, certificate.IssuerDer())),
				Asn1Node.Encode(4, StringUtil2.Encode(7, keyBits)),
				Asn1Node.Encode(2, certificate.Serial()));
			return Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Sequence(Asn1Node.Sequence(certId))));
		}

		/// <summary>Parses an OCSPResponse.</summary>
		public void ParseResponse(byte[] data) {
			Asn1Node resp = new Asn1Node(data);
			long status = resp.Child(0).Int();
			if (status != 0) throw new ApiException(280, "OCSP server returned an error status: " + status);
			Asn1Node basic = new Asn1Node(resp.Child(1).Child(0).Child(1).ContentFrom(0));
			Asn1Node tbs = basic.Child(0);
			int i = tbs.Child(0).Tag() == 0xa0 ? 1 : 0;
			Asn1Node list = tbs.Child(i + 2);
			responses.Clear();
			for (int r = 0; r < list.ChildCount(); r++) {
				Asn1Node status2 = list.Child(r).Child(1);
				var single = new OcspSingleResponse { Status = status2.Tag() & 0x1f };
				if (single.Status == 1) {
					single.RevocationTime = status2.Child(0).Time().ToLocalTime().ToString("dd-MMM-yyyy HH:mm:ss", new System.Globalization.CultureInfo("en-US"));
					if (status2.ChildCount() > 1) single.Reason = (int)new Asn1Node(status2.Child(1).ContentFrom(0)).Int();
				}
				responses.Add(single);
			}
		}
		/// <summary>The single responses.</summary>
		public ObjectList2 Responses() { return responses; }
	}

	/// <summary>Verifies that a certificate chains, signature by signature, to a trusted root: one of the roots
	/// given (AddRoots) or of the system's root store. Verify returns 0 when it does.</summary>
	internal sealed class ChainVerifier {
		private bool strict;
		private readonly List<CertEntry> trusted = new List<CertEntry>();

		public void SetStrict(bool value) { strict = value; }
		public void AddRoots(ObjectList2 roots) { foreach (CertificateHandle h in roots) if (h.Entry() != null) trusted.Add(h.Entry()); }

		/// <summary>The subject names (DER) of the trusted roots, as a CertificateRequest lists them.</summary>
		public ObjectList2 RootNames() {
			var names = new ObjectList2();
			foreach (CertEntry r in Roots()) names.Add(r.SubjectDer());
			return names;
		}
		private List<CertEntry> Roots() {
			var roots = new List<CertEntry>(trusted);
			try {
				foreach (StoreLocation loc in new[] { StoreLocation.CurrentUser, StoreLocation.LocalMachine }) {
					var store = new X509Store(StoreName.Root, loc);
					store.Open(OpenFlags.ReadOnly);
					foreach (X509Certificate2 c in store.Certificates) roots.Add(new CertEntry(c.RawData));
					store.Close();
				}
			} catch (Exception) { }
			return roots;
		}

		/// <summary>0: trusted; 1: no trusted root; 2: a signature does not verify; 3: the usage is not allowed; 4: an issuer is no CA.</summary>
		public int Verify(CertificateHandle chain, string usage, int flags) {
			CertEntry current = chain.Entry();
			if (current == null) return 1;
			if (!string.IsNullOrEmpty(usage)) {
				string eku = CertHelper.ExtendedKeyUsageText(Extension(current, "2.5.29.37"));
				if (eku.Length > 0 && eku.IndexOf(usage, StringComparison.Ordinal) < 0) return 3;
			}
			var pool = new List<CertEntry>(chain.Entries());
			var roots = Roots();
			for (int depth = 0; depth < 16; depth++) {
				foreach (CertEntry r in roots) if (StringUtil2.BytesEqual(r.Encoded(), current.Encoded())) return 0;
				CertEntry issuer = null;
				foreach (CertEntry r in roots) if (StringUtil2.BytesEqual(r.SubjectDer(), current.IssuerDer()) && Verifies(current, r)) { issuer = r; break; }
				if (issuer != null) return strict && depth > 0 && !IsCa(issuer) ? 4 : 0;
				foreach (CertEntry c in pool) if (c != current && StringUtil2.BytesEqual(c.SubjectDer(), current.IssuerDer())) { issuer = c; break; }
				if (issuer == null) return 1;
				if (!Verifies(current, issuer)) return 2;
				if (strict && !IsCa(issuer)) return 4;
				current = issuer;
			}
			return 1;
		}

		private static byte[] Extension(CertEntry c, string oid) {
			foreach (CertExtension e in c.Extensions()) if (e.GetName() == oid) return e.GetValue();
			return Constants.NoBytes;
		}
		private static bool IsCa(CertEntry c) {
			byte[] bc = Extension(c, "2.5.29.19");
			if (bc.Length == 0) return c.VersionText() != "3";
			Asn1Node seq = new Asn1Node(bc);
			return seq.ChildCount() > 0 && seq.Child(0).Tag() == 1 && seq.Child(0).ContentFrom(0)[0] != 0;
		}
		/// <summary>True when issuer's key verifies the certificate's signature.</summary>
		public static bool Verifies(CertEntry certificate, CertEntry issuer) {
			return ChainValidator.VerifySignature(certificate.Tbs, certificate.SignatureOid(), certificate.Signature, issuer.PublicKey());
		}
	}

	/// <summary>One certificate of a chain as the chain ordering reads it: Record.Tbs.Subject.Der is its subject's encoding, Record.Tbs.Issuer.Der its issuer's.</summary>
	internal sealed class ChainElement {
		public ChainRecord Record;
		public ChainElement(byte[] der) {
			var entry = new CertEntry(der);
			Record = new ChainRecord { Der = der, Tbs = new ChainTbs { Subject = new ChainName { Der = entry.SubjectDer() }, Issuer = new ChainName { Der = entry.IssuerDer() } } };
		}
	}
	internal sealed class ChainRecord { public byte[] Der; public ChainTbs Tbs; }
	internal sealed class ChainTbs { public ChainName Subject, Issuer; }
	internal sealed class ChainName { public byte[] Der; }
}
