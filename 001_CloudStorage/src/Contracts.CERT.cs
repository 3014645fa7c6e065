using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

// Shared contracts: the certificate handle of the
// async family, host-name matching, and ChainValidator's members that the other files call.
namespace CloudStorage {
	/// <summary>An X.509 certificate of a store (PEM, DER, PFX or system store) with its key and parsed fields.</summary>
	internal sealed class CertificateHandle {
		private int storeType;
		private byte[] store = Constants.NoBytes;
		private string password = "";
		private string subject = "";
		private ICertStore certStore;
		private CertEntry entry;

		private string options = "";
		private bool writable;
		private ObjectList2 extensions;
		private Hashtable attributes;

		public CertificateHandle() { }
		/// <summary>Loads the certificate of a subject from a store (type, content or file name, password).</summary>
		public CertificateHandle(int storeType, object store, object password, string subject) {
			this.storeType = storeType;
			this.store = store as byte[] ?? StringUtil2.GetBytes(store as string ?? "");
			this.password = password as string ?? "";
			this.subject = subject ?? "";
			if (storeType == 0 || storeType == 1) certStore = new MemoryCertStore();
			else if (storeType == 11 || storeType == 12) certStore = new StoreHelper();
			else if (storeType == 2 || storeType == 3) certStore = new SmartCardStore(false);
			else if (storeType == 20) { LoadPkcs11(); return; }
			else certStore = new NativeCertStore();
			certStore.Open(storeType, this.store, this.password);
			entry = certStore.FindEntry(this.subject, null);
			if (entry == null) throw new ApiException(271, "Certificate not found: " + this.subject);
		}
		/// <summary>Loads a certificate as the 4-argument form, with options ("UseInternalSecurityAPI=True"): the managed store is used either way.</summary>
		public CertificateHandle(int storeType, object store, object password, string subject, string options) : this(storeType, store, password, subject) { this.options = options ?? ""; }
		/// <summary>A certificate from its PEM or base64 text.</summary>
		public CertificateHandle(string encoded) : this(7, encoded, "", "*") { }
		/// <summary>A certificate from its DER (or PEM) bytes.</summary>
		public CertificateHandle(byte[] encoded) : this(9, encoded, "", "*") { }
		private CertificateHandle(CertEntry entry) { this.entry = entry; storeType = 9; store = entry.Encoded(); subject = entry.SubjectName(); }

		internal CertEntry Entry() { return entry; }
		/// <summary>Every certificate of the store.</summary>
		internal List<CertEntry> Entries() { return certStore == null ? new List<CertEntry> { entry } : new List<CertEntry>(certStore.Entries()); }

		/// <summary>The store type.</summary>
		public int StoreType() { return storeType; }
		/// <summary>A Windows certificate context of the certificate (for SChannel; Windows only).</summary>
		public IntPtr GetHandle() {
			byte[] der = Encoded();
			IntPtr context = nsoftware.Sys.Internal.Public.WinSSL.CertCreateCertificateContext(65537, der, der.Length);
			if (context == IntPtr.Zero) throw new ApiException(271, "Cannot create a certificate context: " + nsoftware.Sys.Internal.Public.NSSystem.FormatLastError());
			return context;
		}
		/// <summary>The store content (or file name).</summary>
		public byte[] StoreData() { return store; }
		/// <summary>The store password.</summary>
		public string StorePassword() { return password; }
		/// <summary>The subject ("CN=host, O=org").</summary>
		public string SubjectName() { return entry == null ? subject : entry.SubjectName(); }
		public string GetSubject() { return SubjectName(); }
		/// <summary>The issuer.</summary>
		public string IssuerName() { return entry == null ? "" : entry.IssuerName(); }
		/// <summary>The subject alternative names ("a, b").</summary>
		public string SubjectAltNames() { return GetSubjectAltNames(); }
		public string GetSubjectAltNames() {
			byte[] value = Extension("2.5.29.17");
			if (value.Length == 0) return "";
			var list = new AltNameList();
			list.Parse(value);
			var names = new List<string>();
			for (int i = 0; i < list.Count(); i++) if (list.At(i).Text != null) names.Add(list.At(i).Text);
			return string.Join(", ", names.ToArray());
		}
		/// <summary>The DER encoding.</summary>
		public byte[] Encoded() { return entry == null ? Constants.NoBytes : entry.Encoded(); }
		public byte[] EncodedBytes() { return Encoded(); }
		/// <summary>0 within the validity period, -1 before it, 1 after it.</summary>
		public int ValidityStatus() {
			DateTime now = DateTime.UtcNow;
			return now < entry.NotBefore() ? -1 : now > entry.NotAfter() ? 1 : 0;
		}
		public string NotBefore() { return entry.NotBeforeText(); }
		public string NotAfter() { return entry.NotAfterText(); }
		/// <summary>The signature algorithm's name (RSA_SHA256RSA, ECDSA_SHA256...).</summary>
		public string SignatureAlgorithm() { return entry == null ? null : entry.SignatureAlgorithm(); }
		/// <summary>The serial number (hex).</summary>
		public string SerialNumber() { return entry == null ? "" : entry.SerialHex(); }
		/// <summary>The SHA-1 thumbprint (hex).</summary>
		public string Thumbprint() { return entry == null ? "" : entry.Thumbprint(); }
		/// <summary>True when the certificate has a private key.</summary>
		public bool HasPrivateKey() { return entry != null && entry.PrivateKey != null; }
		public bool PrivateKeyAvailable() { return HasPrivateKey(); }
		/// <summary>The key type: 1 RSA, 2 DSA, 3 EC, 4 EdDSA.</summary>
		public int KeyType() {
			string name = entry == null ? "" : entry.KeyAlgorithm();
			return name == "RSA_RSA" ? 1 : name == "X957_DSA" ? 2 : name == "IdEcPublicKey" ? 3 : name == "EdDSA" ? 4 : 0;
		}
		/// <summary>The thumbprint (SHA-1, hex) of the key.</summary>
		public string KeyThumbprint() { return entry == null || entry.PublicKey() == null ? "" : StringUtil2.ToHex(StringUtil2.Encode(7, entry.PublicKey().Encoded)); }
		/// <summary>The key algorithm's name.</summary>
		public string KeyAlgorithm() { return entry == null ? "" : entry.KeyAlgorithm(); }
		/// <summary>The certificate and the others of its store as PKCS#7 (P7B) data.</summary>
		public byte[] Pkcs7() {
			var certs = new List<byte[]>();
			foreach (CertificateHandle c in StoreCertificates()) certs.Add(c.Encoded());
			return ChainValidator.Pkcs7(certs);
		}
		/// <summary>The chain to send with the certificate: the certificate, then each issuer found in its store or in the extra PEM certificates.</summary>
		public CertificateHandle[] Chain(string extraCertificates) {
			var pool = Entries();
			foreach (string pem in CertHelper.SplitPem(extraCertificates ?? "")) pool.Add(new CertEntry(ChainValidator.PemDecode(pem, "CERTIFICATE")));
			var chain = new List<CertificateHandle> { this };
			CertEntry current = entry;
			for (int depth = 0; depth < 10 && current != null && !StringUtil2.BytesEqual(current.SubjectDer(), current.IssuerDer()); depth++) {
				CertEntry next = null;
				foreach (CertEntry c in pool) if (c != current && !c.IsKeyOnly() && StringUtil2.BytesEqual(c.SubjectDer(), current.IssuerDer())) { next = c; break; }
				if (next == null) break;
				chain.Add(new CertificateHandle(next));
				current = next;
			}
			return chain.ToArray();
		}
		/// <summary>Every certificate of the store (the chain of a PEM or PFX store).</summary>
		public CertificateHandle[] StoreCertificates() {
			if (certStore == null) return new[] { this };
			var list = new List<CertificateHandle>();
			Pkcs12ContainerOf(certStore, list);
			return list.ToArray();
		}
		private static void Pkcs12ContainerOf(ICertStore s, List<CertificateHandle> list) { foreach (CertEntry e in s.Entries()) if (!e.IsKeyOnly()) list.Add(new CertificateHandle(e)); }
		/// <summary>The CRL distribution points (URLs).</summary>
		public ObjectList2 CrlDistributionPoints() {
			var urls = new ObjectList2();
			byte[] value = Extension("2.5.29.31");
			if (value.Length == 0) return urls;
			Asn1Node root = new Asn1Node(value);
			for (int i = 0; i < root.ChildCount(); i++)
				for (int f = 0; f < root.Child(i).ChildCount(); f++) {
					Asn1Node node = root.Child(i).Child(f);
					if (node.Tag() != 0xa0 || node.Child(0).Tag() != 0xa0) continue;
					for (int n = 0; n < node.Child(0).ChildCount(); n++) if (node.Child(0).Child(n).Tag() == 0x86) urls.Add(Encoding.ASCII.GetString(node.Child(0).Child(n).ContentFrom(0)));
				}
			return urls;
		}
		/// <summary>The authority information access: method OID, AccessDescription, ...</summary>
		public ObjectList2 AuthorityInfoAccess() {
			var list = new ObjectList2();
			byte[] value = Extension("1.3.6.1.5.5.7.1.1");
			if (value.Length == 0) return list;
			Asn1Node root = new Asn1Node(value);
			for (int i = 0; i < root.ChildCount(); i++) {
				var name = new GeneralName();
				name.Parse(root.Child(i).Child(1).Der);
				list.Add(root.Child(i).Child(0).DottedOid());
				list.Add(new AccessDescription { Uri = name.Text ?? "" });
			}
			return list;
		}
		/// <summary>The certificate's attributes, kept with the handle, under names with a 6-character prefix: the JWK members
		/// ("JWK_2_alg": 2 a string, 1 a list, 6 JSON as is) and the PKCS#11 store ("PKCS11_DLL_PATH", "PKCS11_SLOT_ID").</summary>
		public Hashtable Attributes() {
			if (attributes == null) attributes = new Hashtable();
			return attributes;
		}
		/// <summary>Store type 20: the store data is a PKCS#11 library's path, the password the token's PIN.</summary>
		private void LoadPkcs11() {
			var provider = new Pkcs11Provider(null, null);
			try {
				string path = StringUtil2.RawString(store).Trim();
				provider.Login(path, password);
				ObjectList2 certs = provider.Certificates();
				for (int i = 0; i < certs.GetCount() && entry == null; i++) {
					CertificateHandle c = (CertificateHandle)certs.ItemAt(i);
					if (subject == "*" || subject.Length == 0 || string.Equals(c.SubjectName(), subject, StringComparison.OrdinalIgnoreCase)) entry = c.entry;
				}
				if (entry == null) throw new ApiException(271, "Certificate not found: " + subject);
				Attributes()["PKCS11_DLL_PATH"] = path;
				Attributes()["PKCS11_SLOT_ID"] = (int)provider.SlotId();
			} finally { provider.Close(); }
		}

		// ---- CertificateManager's names ----
		/// <summary>The friendly name.</summary>
		public string FriendlyName() { return entry == null ? "" : entry.FriendlyName(); }
		/// <summary>The private key, or null.</summary>
		public PrivateKeyInfo PrivateKey() { return entry == null ? null : entry.PrivateKey; }
		/// <summary>The certificate (with its key) as a container, to export.</summary>
		public CertificateContainer Container() {
			if (entry == null) throw new ApiException(272, "No certificate loaded.");
			return new CertificateContainer(entry, storeType);
		}
		/// <summary>The store the certificate was loaded from.</summary>
		public CertificateStoreHandler Store() {
			CertificateStoreHandler s = certStore as CertificateStoreHandler;
			if (s != null) return s;
			s = new NativeCertStore();
			s.OpenStore(9, Encoded(), "");
			return s;
		}
		/// <summary>Closes the certificate's store.</summary>
		public void CloseStore() { if (certStore != null) certStore.Close(); }
		/// <summary>A Windows certificate context (Windows only).</summary>
		public IntPtr ContextHandle() { return GetHandle(); }
		/// <summary>Whether the extensions may be edited (IsWritable) and switching it (SetWritable).</summary>
		public bool IsWritable() { return writable; }
		public void SetWritable(bool value) { writable = value; }
		/// <summary>The certificate's extensions as CustomExtension entries (edits apply to them).</summary>
		public ObjectList2 Extensions() {
			if (extensions == null) {
				extensions = new ObjectList2();
				if (entry != null) foreach (CertExtension e in entry.Extensions()) extensions.Add(new CustomExtension(e.GetName(), e.GetValue(), e.IsCritical()));
			}
			return extensions;
		}
		/// <summary>The value of an extension, or null.</summary>
		public byte[] ExtensionValue(string oid) {
			foreach (CustomExtension e in Extensions()) if (e.Oid() == oid) return e.Value();
			return null;
		}
		private void SetExtension(string oid, byte[] value) {
			if (!writable) throw new ApiException(202, "The certificate cannot be modified.");
			ObjectList2 list = Extensions();
			for (int i = 0; i < list.GetCount(); i++)
				if (((CustomExtension)list.ItemAt(i)).Oid() == oid) {
					if (value == null) list.RemoveAt(i); else ((CustomExtension)list.ItemAt(i)).ChangeValue(value);
					return;
				}
			if (value != null) list.Add(new CustomExtension(oid, value, oid == "2.5.29.15"));
		}
		/// <summary>Sets the key usage flags (0 removes the extension).</summary>
		public void SetKeyUsage(int flags) { SetExtension("2.5.29.15", flags == 0 ? null : ChainValidator.KeyUsageValue(flags)); }
		/// <summary>Sets the key usage by names ("digitalSignature, keyEncipherment").</summary>
		public void SetKeyUsageNames(string usage) { SetKeyUsage(ChainValidator.UsageFlags(usage)); }
		/// <summary>Sets the subject alternative names ("" removes them).</summary>
		public void SetSubjectAltNames(string names) { SetExtension("2.5.29.17", string.IsNullOrEmpty(names) ? null : ChainValidator.SubjectAltNameExtension(names).Value()); }
		/// <summary>Sets the extended key usage OIDs ("" removes it).</summary>
		public void SetExtendedKeyUsage(string usage) { SetExtension("2.5.29.37", string.IsNullOrEmpty(usage) ? null : ChainValidator.EncodeExtendedKeyUsage(usage)); }

		private byte[] Extension(string oid) {
			if (entry != null) foreach (CertExtension e in entry.Extensions()) if (e.GetName() == oid) return e.GetValue();
			return Constants.NoBytes;
		}
	}

	/// <summary>Host-name matching against a certificate's subject and alternative names.</summary>
	internal static class HostNameMatcher {
		/// <summary>Chain status: OK, a certificate outside its validity, a root not trusted.</summary>
		public static uint ChainOk { get { return 0; } }
		public static uint ChainExpired { get { return 0x800B0101; } }
		public static uint ChainUntrustedRoot { get { return 0x800B0109; } }

		/// <summary>True when the subject's CN matches the host.</summary>
		public static bool MatchesName(string subject, string host) {
			foreach (string part in SplitNames(subject)) {
				string p = part.Trim();
				if (p.StartsWith("CN=", StringComparison.OrdinalIgnoreCase) && Matches(p.Substring(3).Trim('"'), host)) return true;
			}
			return false;
		}
		/// <summary>True when one of the subject alternative names ("a, b") matches the host.</summary>
		public static bool MatchesAnyName(string subjectAltNames, string host) {
			foreach (string name in SplitNames(subjectAltNames)) {
				string n = name.Trim();
				int colon = n.IndexOf(':');
				if (colon > 0 && colon < 6 && n.IndexOf('.') > colon) n = n.Substring(colon + 1);
				if (Matches(n, host)) return true;
			}
			return false;
		}
		public static bool MatchesCommonName(string subject, string host) { return MatchesName(subject, host); }
		public static bool MatchesAltName(string subjectAltNames, string host) { return MatchesAnyName(subjectAltNames, host); }

		private static string[] SplitNames(string text) { return (text ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries); }
		/// <summary>A certificate name against a host: case-insensitive, "*." matching one leftmost label.</summary>
		private static bool Matches(string pattern, string host) {
			if (string.IsNullOrEmpty(pattern) || string.IsNullOrEmpty(host)) return false;
			pattern = pattern.TrimEnd('.'); host = host.TrimEnd('.');
			if (string.Equals(pattern, host, StringComparison.OrdinalIgnoreCase)) return true;
			if (!pattern.StartsWith("*.", StringComparison.Ordinal)) return false;
			int dot = host.IndexOf('.');
			return dot > 0 && string.Equals(pattern.Substring(1), host.Substring(dot), StringComparison.OrdinalIgnoreCase);
		}

		// ---- TLS labels and markers ----
		private static byte[] Ascii(string text) { return Encoding.ASCII.GetBytes(text); }
		/// <summary>TLS 1.0-1.2 PRF labels: master secret, key expansion, export keys and IVs.</summary>
		public static byte[] MasterSecretLabel { get { return Ascii("master secret"); } }
		public static byte[] KeyExpansionLabel { get { return Ascii("key expansion"); } }
		public static byte[] ClientWriteKeyLabel { get { return Ascii("client write key"); } }
		public static byte[] ServerWriteKeyLabel { get { return Ascii("server write key"); } }
		public static byte[] IvBlockLabel { get { return Ascii("IV block"); } }
		/// <summary>TLS 1.3 key schedule labels.</summary>
		public static byte[] DerivedLabel { get { return Ascii("derived"); } }
		public static byte[] ClientHandshakeTrafficLabel { get { return Ascii("c hs traffic"); } }
		public static byte[] ServerHandshakeTrafficLabel { get { return Ascii("s hs traffic"); } }
		public static byte[] FinishedLabel { get { return Ascii("finished"); } }
		public static byte[] ClientApplicationTrafficLabel { get { return Ascii("c ap traffic"); } }
		public static byte[] ServerApplicationTrafficLabel { get { return Ascii("s ap traffic"); } }
		public static byte[] ExporterMasterLabel { get { return Ascii("exp master"); } }
		/// <summary>The HKDF label prefix kind ("tls13 ").</summary>
		public static int LabelPrefixKind { get { return 0; } }
		/// <summary>The downgrade markers of a TLS 1.3 server's random (to 1.2, to 1.1 or below) and the HelloRetryRequest random.</summary>
		public static byte[] DowngradeToTls12 { get { return new byte[] { 0x44, 0x4F, 0x57, 0x4E, 0x47, 0x52, 0x44, 0x01 }; } }
		public static byte[] DowngradeToTls11 { get { return new byte[] { 0x44, 0x4F, 0x57, 0x4E, 0x47, 0x52, 0x44, 0x00 }; } }
		public static byte[] HelloRetryRequestRandom { get { return StringUtil2.FromHex("CF21AD74E59A6111BE1D8C021E65B891C2A211167ABB8C5E079E09E2C8A8339C"); } }
		/// <summary>True for a TLS record content type (change_cipher_spec, alert, handshake, application_data, heartbeat).</summary>
		public static bool IsContentType(byte contentType) { return contentType >= 20 && contentType <= 24; }

		private static readonly string[] GroupNames = { "23:ecdhe_secp256r1", "24:ecdhe_secp384r1", "25:ecdhe_secp521r1", "29:ecdhe_x25519", "30:ecdhe_x448",
			"256:ffdhe_2048", "257:ffdhe_3072", "258:ffdhe_4096", "259:ffdhe_6144", "260:ffdhe_8192" };
		private static readonly string[] SchemeNames = { "1025:rsa_pkcs1_sha256", "1281:rsa_pkcs1_sha384", "1537:rsa_pkcs1_sha512", "513:rsa_pkcs1_sha1",
			"2052:rsa_pss_sha256", "2053:rsa_pss_sha384", "2054:rsa_pss_sha512", "2057:rsa_pss_pss_sha256", "2058:rsa_pss_pss_sha384", "2059:rsa_pss_pss_sha512",
			"1027:ecdsa_secp256r1_sha256", "1283:ecdsa_secp384r1_sha384", "1539:ecdsa_secp521r1_sha512", "515:ecdsa_sha1", "2055:ed25519", "2056:ed448" };
		private static int Code(string[] table, string name) {
			string n = (name ?? "").Trim().ToLowerInvariant();
			foreach (string entry in table) {
				string[] kv = entry.Split(':');
				if (kv[1] == n || kv[1].Substring(kv[1].IndexOf('_') + 1) == n) return int.Parse(kv[0]);
			}
			return 0;
		}
		private static string Name(string[] table, int code) {
			foreach (string entry in table) { string[] kv = entry.Split(':'); if (int.Parse(kv[0]) == code) return kv[1]; }
			return null;
		}
		/// <summary>The id of a group name ("ecdhe_secp256r1", "ffdhe_2048"...; 0 when unknown).</summary>
		public static int GroupCode(string groupName) { return Code(GroupNames, groupName); }
		/// <summary>The code of a signature scheme name ("rsa_pss_sha256", "ecdsa_secp256r1_sha256"...).</summary>
		public static int SchemeCode(string schemeName) { return Code(SchemeNames, schemeName); }
		/// <summary>The name of a group id.</summary>
		public static string GroupName(int code) { return Name(GroupNames, code) ?? code.ToString(); }
		/// <summary>The name of a signature scheme (its number when unknown).</summary>
		public static string SchemeName(int code) { return Name(SchemeNames, code) ?? code.ToString(); }
		/// <summary>The hash of a signature scheme.</summary>
		public static string SchemeHash(int scheme) {
			switch (scheme & 0xFF00) {
			case 0x0200: return "SHA1";
			case 0x0500: return "SHA384";
			case 0x0600: return "SHA512";
			case 0x0800: return scheme == 0x0805 || scheme == 0x080a ? "SHA384" : scheme == 0x0806 || scheme == 0x080b ? "SHA512" : "SHA256";
			default: return "SHA256";
			}
		}
		/// <summary>The name of an alert description.</summary>
		public static string AlertName(int code, bool tls13) {
			switch (code) {
			case 0: return "close_notify"; case 10: return "unexpected_message"; case 20: return "bad_record_mac"; case 21: return "decryption_failed";
			case 22: return "record_overflow"; case 30: return "decompression_failure"; case 40: return "handshake_failure"; case 41: return "no_certificate";
			case 42: return "bad_certificate"; case 43: return "unsupported_certificate"; case 44: return "certificate_revoked"; case 45: return "certificate_expired";
			case 46: return "certificate_unknown"; case 47: return "illegal_parameter"; case 48: return "unknown_ca"; case 49: return "access_denied";
			case 50: return "decode_error"; case 51: return "decrypt_error"; case 70: return "protocol_version"; case 71: return "insufficient_security";
			case 80: return "internal_error"; case 86: return "inappropriate_fallback"; case 90: return "user_canceled"; case 100: return "no_renegotiation";
			case 109: return "missing_extension"; case 110: return "unsupported_extension"; case 112: return "unrecognized_name";
			case 116: return "certificate_required"; case 120: return "no_application_protocol";
			default: return "unknown alert (" + code + ")";
			}
		}

		/// <summary>a followed by b.</summary>
		public static byte[] Concat(byte[] a, byte[] b) { return Asn1Node.Concat(a, b); }
		/// <summary>a, b and c one after another.</summary>
		public static byte[] Concat(byte[] a, byte[] b, byte[] c) { return Asn1Node.Concat(a, b, c); }
	}

	/// <summary>ChainValidator's members that the other files call and ChainValidator.cs does not hold.</summary>
	internal sealed partial class ChainValidator {
		/// <summary>The elliptic-curve or EdDSA key of a certificate (curve code and point, and the private scalar when held).</summary>
		public static ServerKey EcKeyOf(CertificateHandle certificate) { return CertificateWrapper.Of(certificate); }
		public static ServerKey EdKeyOf(CertificateHandle certificate) { return CertificateWrapper.Of(certificate); }
		/// <summary>The PEM certificates of a text.</summary>
		public static string[] SplitCertificates(string text) { return CertHelper.SplitPem(text); }
		public static string[] PemCertificates(string text) { return SplitCertificates(text); }
		/// <summary>Verifies a certificate and its chain (see VerifyChainAsync).</summary>
		public static uint Verify(CertificateHandle certificate, ObjectList2 chain, string host, string usage, int flags, string crl, string ocsp, string[] trusted, string[] extra, int options) {
			return VerifyChainAsync(certificate, chain, host, usage, flags, crl, ocsp, trusted, extra, options, false).GetAwaiter().GetResult();
		}
		/// <summary>True when two serial numbers are equal (leading zeros aside).</summary>
		public static bool SameSerial(byte[] a, byte[] b) { return StringUtil2.BytesEqual(new KeyNumber(a).Bytes(), new KeyNumber(b).Bytes()); }
		/// <summary>The hash of a distinguished name's text (SHA-1, hex), to compare names.</summary>
		public static string NameHash(string name) { return StringUtil2.ToHex(StringUtil2.Encode(7, StringUtil2.GetBytes((name ?? "").Trim().ToUpperInvariant()))); }
		/// <summary>A name's encoding as text (hex), to compare names.</summary>
		private static string NameHex(byte[] name) { return StringUtil2.ToHex(name); }
		/// <summary>True when the issuer's key verifies a signature over data.</summary>
		public static bool IssuerVerifies(byte[] data, string algorithm, byte[] signature, CertificateHandle issuer) {
			return VerifySignature(data, algorithm, signature, issuer.Entry().PublicKey());
		}
		/// <summary>True when the issuer's encoded certificate verifies the certificate's signature.</summary>
		public static bool IsSignedBy(byte[] certificate, byte[] issuer) { return ChainVerifier.Verifies(new CertEntry(certificate), new CertEntry(issuer)); }
		/// <summary>True when the allowed algorithms ("sha256rsa, ..." or "*") name the hash with the key algorithm.</summary>
		public static bool IsAlgorithmAllowed(string allowed, string hash, string keyAlgorithm) {
			foreach (string a in allowed.Split(',')) {
				string n = a.Trim().ToLowerInvariant();
				if (n == "*" || n == hash + keyAlgorithm || n == hash + "with" + keyAlgorithm || n == keyAlgorithm + "-" + hash || n == hash) return true;
			}
			return false;
		}
		/// <summary>An extendedKeyUsage value as comma-separated OIDs.</summary>
		public static string ExtendedKeyUsageText(byte[] data) { return CertHelper.ExtendedKeyUsageText(data); }
		/// <summary>DER data as PEM text of a certificate.</summary>
		public static string CertificatePem(byte[] data) { return StringUtil2.GetString(StringUtil2.DerToPem(data, "CERTIFICATE")); }
		/// <summary>The DER data of a PEM block with a label.</summary>
		public static byte[] PemDecode(string text, string label) {
			string begin = "-----BEGIN " + label + "-----", end = "-----END " + label + "-----";
			int b = text.IndexOf(begin, StringComparison.Ordinal);
			if (b < 0) return Convert.FromBase64String(text.Trim());
			int e = text.IndexOf(end, b, StringComparison.Ordinal);
			return Convert.FromBase64String(text.Substring(b + begin.Length, e - b - begin.Length).Replace("\r", "").Replace("\n", "").Trim());
		}
		/// <summary>An extendedKeyUsage value from comma-separated OIDs.</summary>
		public static byte[] EncodeExtendedKeyUsage(string text) { return CertHelper.EncodeExtendedKeyUsage(text); }

		/// <summary>True when a public key verifies a signature (RSA PKCS#1 v1.5 or ECDSA) over data.</summary>
		public static bool VerifySignature(byte[] data, string signatureOid, byte[] signature, PublicKeyInfo key) {
			string hash = CertEntry.HashOf(signatureOid);
			if (hash.Length == 0 || hash == "SHA224") return false;
			try {
				RsaPublicKey rsa = key as RsaPublicKey;
				if (rsa != null) return rsa.Verify(data, signature, hash);
				EcPublicKey ec = key as EcPublicKey;
				if (ec != null) return EcCurve.ForOid(ec.CurveOid()).Verify(HashFactory.CreateHash(hash).ComputeHash(data), signature, new[] { TlsMath.Num(ec.Point().X()), TlsMath.Num(ec.Point().Y()) });
			} catch (CryptographicException) {
			} catch (ApiException) {
			}
			return false;
		}
	}
}
