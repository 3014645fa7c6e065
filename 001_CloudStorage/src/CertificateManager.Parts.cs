using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using nsoftware.Sys.Internal.Public;

// The types CertificateManager works with: its event listener, extensions and request attributes,
// the certificate container it parses and imports, and its stores (the managed ones of CertStores.cs under the
// names it calls, and the Windows system store through CryptoAPI, Windows only).
namespace CloudStorage {
	/// <summary>The events of a certificate manager's owner.</summary>
	internal interface CertificateEventListener {
		void FireCertChain(byte[] certEncoded, string subject, string issuer, string serialNumber, int trustStatus, int trustInfo);
		void FireCertList(byte[] certEncoded, string subject, string issuer, string serialNumber, bool hasPrivateKey);
		void FireKeyList(string keyContainer, int keyType, string algorithm, int keyLength);
		void FireError(int errorCode, string description);
		void FireStoreList(string certStore);
		void FireLog(int level, string message, string logType);
	}

	/// <summary>A certificate extension to add (Oid, Value, Critical) under the names CertificateManager calls.</summary>
	internal sealed class CustomExtension : CertExtension {
		public CustomExtension() { }
		public CustomExtension(string oid, byte[] value, bool critical) : base(oid, value, critical) { }
		public string Oid() { return GetName(); }
		public void SetOid(string oid) { SetName(oid); }
		public byte[] Value() { return GetValue(); }
		public void ChangeValue(byte[] value) { SetValue(value); }
		public bool Critical() { return IsCritical(); }
		public void ChangeCritical(bool critical) { SetCritical(critical); }
	}

	/// <summary>An encoded extension value.</summary>
	internal sealed class CertificateExtension {
		private readonly byte[] value;
		public CertificateExtension(byte[] value) { this.value = value; }
		public byte[] Value() { return value; }
	}

	/// <summary>The keyUsage BIT STRING of flags given as big-endian bytes Flags (decipherOnly 0x8000 high): their low byte is the first byte of the bits.</summary>
	internal sealed class DerEncoder {
		public byte[] Flags = Constants.NoBytes;
		public byte[] Encode() {
			byte[] bits = (byte[])Flags.Clone();
			Array.Reverse(bits);
			return new KeyUsageBitString { Bytes = bits }.Encode();
		}
	}

	/// <summary>One value set of a request attribute (SetValue sets its encoded value).</summary>
	internal sealed class CsrAttributeSet {
		private byte[] value = Constants.NoBytes;
		public void SetValue(byte[] encoded) { value = encoded ?? Constants.NoBytes; }
		public byte[] Value() { return value; }
	}

	/// <summary>An attribute of a certificate request: type Type.Oid (OID) and values Values (a SET).</summary>
	internal sealed class CsrRequestAttribute {
		internal sealed class AttributeType { public string Oid = ""; }
		internal sealed class AttributeValues {
			private readonly List<CsrAttributeSet> values = new List<CsrAttributeSet>();
			public void Add(CsrAttributeSet value) { values.Add(value); }
			public byte[] Encode() {
				var parts = new List<byte[]>();
				foreach (CsrAttributeSet s in values) parts.Add(s.Value());
				return Asn1Node.Encode(0x31, Asn1Node.Concat(parts.ToArray()));
			}
		}
		public readonly AttributeType Type = new AttributeType();
		public readonly AttributeValues Values = new AttributeValues();
		/// <summary>The encoded attribute.</summary>
		public byte[] Encode() { return Asn1Node.Sequence(Asn1Node.Oid(Type.Oid), Values.Encode()); }
	}

	/// <summary>A signed certificate request (Der: its DER).</summary>
	internal sealed class CertificateSubject {
		private readonly byte[] der;
		public CertificateSubject(byte[] der) { this.der = der; }
		public byte[] Der() { return der; }
	}

	/// <summary>A certificate found in a store: its subject and encoding.</summary>
	internal sealed class CertificateChainEntry {
		private readonly CertEntry entry;
		public CertificateChainEntry(CertEntry entry) { this.entry = entry; }
		public string Subject() { return entry.SubjectName(); }
		public byte[] Encoded() { return entry.Encoded(); }
	}

	/// <summary>Parsed certificate data (PFX, PEM, DER, P7B) with its keys, and a list of named keys.</summary>
	internal sealed class CertificateContainer {
		private readonly Pkcs12Container container = new Pkcs12Container();
		private readonly List<PrivateKeyInfo> keys = new List<PrivateKeyInfo>();
		private byte[] data = Constants.NoBytes;
		private int type;

		/// <summary>A container over a store's certificate (the one of the entry).</summary>
		public CertificateContainer() { }
		internal CertificateContainer(CertEntry entry, int storeType) {
			data = entry.Encoded();
			container.Load(StringUtil2.GetBytes(ChainValidator.CertificatePem(entry.Encoded())), "");
			container.Select("*");
			if (container.Selected() != null) container.Selected().PrivateKey = entry.PrivateKey;
			type = storeType;
		}

		/// <summary>Parses data (PFX with its password, PEM, DER or base64, P7B).</summary>
		public void Load(byte[] value, string password) {
			data = value ?? Constants.NoBytes;
			string text = Encoding.ASCII.GetString(data);
			if (text.IndexOf("-----BEGIN PKCS7-----", StringComparison.Ordinal) >= 0) {
				var p7 = new Pkcs7CertStore();
				p7.OpenStore(12, data, "");
				var pem = new StringBuilder();
				foreach (CertEntry e in p7.Entries()) pem.Append(ChainValidator.CertificatePem(e.Encoded()));
				container.Load(StringUtil2.GetBytes(pem.ToString()), "");
				type = 12;
			} else {
				container.Load(data, password);
				type = container.StoreType();
			}
			container.Select("*");
			container.UseAnyKey();
		}
		/// <summary>Selects the certificate of a subject ("*": the first).</summary>
		public void Select(string subject) {
			container.Select(subject);
			if (container.Selected() == null) throw new ApiException(271, "Certificate not found: " + subject);
			container.UseAnyKey();
		}
		internal CertEntry Selected() { return container.Selected(); }
		/// <summary>A description of the content (for the log).</summary>
		public string Describe() {
			var sb = new StringBuilder("Certificate data: " + ChainValidator.StoreTypeName(type) + ", " + container.Entries().Count + " certificate(s)");
			foreach (CertEntry e in container.Entries()) if (!e.IsKeyOnly()) sb.Append("\r\n\t").Append(e.SubjectName()).Append(e.PrivateKey != null ? " (with private key)" : "");
			return sb.ToString();
		}
		/// <summary>The store type of the data (PFX 3, PEM with key 7, certificate 9, P7B 12; files 2, 6, 8, 11).</summary>
		public int StoreType() {
			if (type == 6 || type == 7) return Selected() != null && Selected().PrivateKey != null ? type : type + 2;
			return type;
		}
		/// <summary>True for PFX data.</summary>
		public bool IsPfx() { return type == 2 || type == 3; }
		/// <summary>True for PEM data with a private key.</summary>
		public bool IsPemWithKey() { return !IsPfx() && Selected() != null && Selected().PrivateKey != null; }
		/// <summary>True for a certificate without a key.</summary>
		public bool IsCertificateOnly() { return !IsPfx() && !IsPemWithKey() && Selected() != null; }
		/// <summary>The data as given (the PFX).</summary>
		public byte[] PfxData() { return data; }
		/// <summary>The data as given (PFX or PEM with the key).</summary>
		public byte[] DataWithKey() { return data; }
		/// <summary>The selected certificate's encoding.</summary>
		public byte[] Encoded() { return Selected() == null ? Constants.NoBytes : Selected().Encoded(); }

		// ---- named keys ----
		/// <summary>The key of a name, or null.</summary>
		public PrivateKeyInfo KeyNamed(string name) { return keys.Find(k => k.Name() == name); }
		/// <summary>Removes the keys of a name.</summary>
		public void RemoveKeys(string name) { keys.RemoveAll(k => k.Name() == name); }
		public void AddKey(PrivateKeyInfo key) { keys.Add(key); }
		public bool HasKeys() { return keys.Count > 0; }
		/// <summary>The key created last.</summary>
		public PrivateKeyInfo LastKey() { return keys[keys.Count - 1]; }
		public void ClearKeys() { keys.Clear(); }
	}

	/// <summary>A certificate store as CertificateManager opens, searches, lists, imports into and
	/// closes it; the managed stores of CertStores.cs derive from it.</summary>
	internal abstract class CertificateStoreHandler : ICertStore {
		public virtual void OpenStore(int type, byte[] content, string storePassword) { Open(type, content, storePassword); }
		public virtual void CloseStore() { Close(); }
		/// <summary>The certificate of a subject (or of the encoded certificate), or null.</summary>
		public virtual CertificateChainEntry FindCertificate(string subject, byte[] certData) {
			CertEntry e = FindEntry(subject, certData);
			return e == null || e.IsKeyOnly() ? null : new CertificateChainEntry(e);
		}
		/// <summary>Signs a certificate request with the store's own API; managed stores have none (the caller signs it itself).</summary>
		public virtual string SignRequest(byte[] request, int serial, int validityOffset, int validityDays, string signatureAlgorithm) {
			throw new ApiException(702, "The store does not sign certificate requests.");
		}
		/// <summary>Lists the store's certificates to the manager.</summary>
		public virtual void ListCertificates(CertificateManager manager) {
			foreach (CertEntry e in Entries())
				if (!e.IsKeyOnly()) manager.WriteCertListEntry(e.Encoded(), e.SubjectName(), e.IssuerName(), e.SerialHex(), e.PrivateKey != null);
		}
		/// <summary>The store as PFX data.</summary>
		public virtual byte[] Export(string exportPassword) { return ToPfx(exportPassword); }
		/// <summary>Imports a signed certificate (PEM or DER) into the store, with the key the store holds for it.</summary>
		public virtual void ImportSigned(byte[] certificate, string keyPassword, string csp, int keyType) {
			string text = Encoding.ASCII.GetString(certificate);
			byte[] der = text.IndexOf("-----BEGIN", StringComparison.Ordinal) >= 0 ? ChainValidator.PemDecode(text, "CERTIFICATE") : certificate;
			Import(der, keyPassword, "*");
		}
		/// <summary>Adds certificate data (DER, PEM or PFX) to the store: to its file for file types, else not supported.</summary>
		public virtual void Import(byte[] certData, string dataPassword, string subject) {
			var added = new CertificateContainer();
			added.Load(certData, dataPassword);
			added.Select(string.IsNullOrEmpty(subject) ? "*" : subject);
			CertEntry entry = added.Selected();
			foreach (CertEntry e in Entries()) if (!e.IsKeyOnly() && e.PrivateKey != null && entry.PrivateKey == null && StringUtil2.BytesEqual(e.PublicKey().Encoded, entry.PublicKey().Encoded)) entry.PrivateKey = e.PrivateKey;
			Entries().Add(entry);
			string file = StringUtil2.RawString(storeData).Trim();
			if (storeType == 6 && file.Length > 0) {
				var pem = new StringBuilder();
				foreach (CertEntry e in Entries()) {
					if (!e.IsKeyOnly()) pem.Append(ChainValidator.CertificatePem(e.Encoded()));
					if (e.PrivateKey != null) pem.Append(ChainValidator.PrivateKeyPem(e.PrivateKey, ""));
				}
				File.WriteAllText(file, pem.ToString());
			} else if (storeType == 2 && file.Length > 0) {
				File.WriteAllBytes(file, ToPfx(password));
			} else if (storeType != 3 && storeType != 7) {
				throw new ApiException(282, "Cannot import certificates into a " + ChainValidator.StoreTypeName(storeType) + " store.");
			}
		}
	}

	/// <summary>PKCS#7 (P7B) certificates (store types 11, 12); FirstEncoded gives the first one's encoding.</summary>
	internal sealed class Pkcs7CertStore : StoreHelper {
		public byte[] FirstEncoded() {
			foreach (CertEntry e in Entries()) if (!e.IsKeyOnly()) return e.Encoded();
			throw new ApiException(271, "No certificate in the PKCS#7 data.");
		}
	}

	/// <summary>PEM, DER and public-key files and blobs (store types 6 and above), the CA bundles among them.</summary>
	internal sealed class SystemCertStore : NativeCertStore { }

	/// <summary>PFX files and blobs (store types 2, 3).</summary>
	internal sealed class PemCertStore : SmartCardStore {
		public PemCertStore() : base(false) { }
	}

	/// <summary>The Windows system stores (user 0, machine 1) and PFX/PEM data through CryptoAPI (crypt32). Windows only.</summary>
	internal sealed unsafe class WindowsCertStore : CertificateStoreHandler {
		private IntPtr store = IntPtr.Zero;

		public override void OpenStore(int type, byte[] content, string storePassword) {
			storeType = type;
			storeData = content ?? Constants.NoBytes;
			password = storePassword ?? "";
			if (type == 0 || type == 1) store = WinSSL.CertOpenSystemStore(type, StringUtil2.RawString(storeData));
			else store = Certificates.CertificateUtils.OpenStoreFromBytes(File.Exists(StringUtil2.RawString(storeData)) ? File.ReadAllBytes(StringUtil2.RawString(storeData)) : storeData, password, true);
			if (store == IntPtr.Zero) throw new ApiException(271, "Cannot open certificate store: " + NSSystem.FormatLastError());
		}
		public override void CloseStore() {
			if (store != IntPtr.Zero) WinSSL.CertCloseStore(store, 0);
			store = IntPtr.Zero;
		}
		private IEnumerable<IntPtr> Contexts() {
			IntPtr context = IntPtr.Zero;
			while ((context = WinSSL.CertEnumCertificatesInStore(store, context)) != IntPtr.Zero) yield return context;
		}
		public override CertificateChainEntry FindCertificate(string subject, byte[] certData) {
			IntPtr context = Certificates.CertificateUtils.FindMatchingCertificate(store, subject, certData != null && certData.Length > 0 ? certData : null, false);
			if (context == IntPtr.Zero) return null;
			try { return new CertificateChainEntry(new CertEntry(Certificates.CertificateUtils.GetEncoded(context))); } finally { WinSSL.CertFreeCertificateContext(context); }
		}
		public override void ListCertificates(CertificateManager manager) {
			foreach (IntPtr context in Contexts()) {
				var entry = new CertEntry(Certificates.CertificateUtils.GetEncoded(context));
				int size = 0;
				bool hasKey = WinSSL.CertGetCertificateContextProperty(context, 2, IntPtr.Zero, ref size);
				manager.WriteCertListEntry(entry.Encoded(), entry.SubjectName(), entry.IssuerName(), entry.SerialHex(), hasKey);
			}
		}
		public override byte[] Export(string exportPassword) {
			var blob = new CRYPT_BLOB();
			// EXPORT_PRIVATE_KEYS (4): first the size, then the data.
			if (!WinSSL.PFXExportCertStoreEx(store, ref blob, exportPassword, IntPtr.Zero, 4)) throw new ApiException(288, "Cannot export certificate: " + NSSystem.FormatLastError());
			byte[] data = new byte[blob.cbData];
			blob.pbData = Marshal.AllocHGlobal(blob.cbData);
			try {
				if (!WinSSL.PFXExportCertStoreEx(store, ref blob, exportPassword, IntPtr.Zero, 4)) throw new ApiException(288, "Cannot export certificate: " + NSSystem.FormatLastError());
				Marshal.Copy(blob.pbData, data, 0, data.Length);
			} finally { Marshal.FreeHGlobal(blob.pbData); }
			return data;
		}
		/// <summary>Imports the certificate of a subject from PFX data.</summary>
		public void ImportPfx(byte[] pfx, string subject, string pfxPassword, int action) {
			IntPtr source = Certificates.CertificateUtils.OpenStoreFromBytes(pfx, pfxPassword, true);
			if (source == IntPtr.Zero) throw new ApiException(271, "Cannot open PFX data: " + NSSystem.FormatLastError());
			try {
				IntPtr context = Certificates.CertificateUtils.FindMatchingCertificate(source, subject, null, false);
				if (context == IntPtr.Zero) throw new ApiException(271, "Certificate not found: " + subject);
				try { Certificates.CertificateUtils.AddCertificateToStore(store, context, action); } finally { WinSSL.CertFreeCertificateContext(context); }
			} finally { WinSSL.CertCloseStore(source, 0); }
		}
		/// <summary>Imports PEM data with its key (as PFX).</summary>
		public void ImportPem(byte[] pem, string subject, int action) {
			var container = new CertificateContainer();
			container.Load(pem, "");
			container.Select(subject);
			ImportPfx(ChainValidator.Pfx(container.Selected().Encoded(), container.Selected().PrivateKey, ""), subject, "", action);
		}
		/// <summary>Imports an encoded certificate.</summary>
		public void ImportEncoded(byte[] der, int action) {
			IntPtr added = IntPtr.Zero;
			Certificates.CertificateUtils.AddEncodedCertificate(store, der, action, ref added);
			if (added != IntPtr.Zero) WinSSL.CertFreeCertificateContext(added);
		}
		public override void ImportSigned(byte[] certificate, string keyPassword, string csp, int keyType) {
			string text = Encoding.ASCII.GetString(certificate);
			ImportEncoded(text.IndexOf("-----BEGIN", StringComparison.Ordinal) >= 0 ? ChainValidator.PemDecode(text, "CERTIFICATE") : certificate, 3);
		}
		public override void Import(byte[] certData, string dataPassword, string subject) { ImportPfx(certData, subject, dataPassword, 3); }
	}

	/// <summary>A CryptoAPI key container (advapi32): opened by Open, its Handle, its key of a spec by GetUserKey (KeyHandle). Windows only.</summary>
	internal sealed class CryptoProviderHandle : IDisposable {
		private IntPtr provider = IntPtr.Zero, key = IntPtr.Zero;

		/// <summary>The provider type of a CSP name (PROV_RSA_FULL 1, PROV_DSS_DH 13, PROV_RSA_AES 24); the name is kept.</summary>
		public static uint ProviderType(ref string csp) {
			string name = csp ?? "";
			if (name.IndexOf("DSS", StringComparison.OrdinalIgnoreCase) >= 0) return 13;
			if (name.IndexOf("AES", StringComparison.OrdinalIgnoreCase) >= 0) return 24;
			return 1;
		}
		/// <summary>Opens a container of the CSP (null: the default container; type 0: the CSP's own type).</summary>
		public void Open(string csp, string container, uint flags) {
			string name = csp;
			uint type = ProviderType(ref name);
			if (!WinSSL.CryptAcquireContext(ref provider, container, name, type, flags))
				throw new ApiException(221, "Cannot open key container: " + NSSystem.FormatLastError());
		}
		public IntPtr Handle() { return provider; }
		/// <summary>Gets the key of a spec (1 exchange, 2 signature).</summary>
		public bool GetUserKey(int keySpec) {
			if (key != IntPtr.Zero) { WinSSL.CryptDestroyKey(key); key = IntPtr.Zero; }
			return WinSSL.CryptGetUserKey(provider, (uint)keySpec, ref key);
		}
		public IntPtr KeyHandle() { return key; }
		public void Dispose() {
			if (key != IntPtr.Zero) WinSSL.CryptDestroyKey(key);
			if (provider != IntPtr.Zero) WinSSL.CryptReleaseContext(provider, 0);
			key = provider = IntPtr.Zero;
		}
	}
}

namespace CloudStorage {
	using System.Collections.Generic;
	using Net.Pkcs11Interop.Common;
	using Net.Pkcs11Interop.HighLevelAPI;

	/// <summary>A PKCS#11 library (a smart card or HSM driver) through the Pkcs11Interop package: its path, slot event,
	/// slots (ReadSlots refreshes, Slots lists), a token session (Login opens with a PIN), its certificates and close.</summary>
	internal sealed class Pkcs11Provider {
		private readonly object syncRoot;
		private readonly Pkcs11InteropFactories factories = new Pkcs11InteropFactories();
		private IPkcs11Library library;
		private ISession session;
		private string path = "";
		private ulong slotId;
		private readonly List<Equipment> slots = new List<Equipment>();

		public Pkcs11Provider(object owner, object syncRoot) { this.syncRoot = syncRoot ?? new object(); }

		public string LibraryPath() { return path; }
		/// <summary>Sets the library's path; a different one closes the library loaded.</summary>
		public void SetLibraryPath(string value) {
			if (value != path) Close();
			path = value ?? "";
		}
		private IPkcs11Library Library() {
			lock (syncRoot) {
				if (library == null) {
					if (path.Length == 0) throw new ApiException(202, "PKCS11DllPath must be set first.");
					try { library = factories.Pkcs11LibraryFactory.LoadPkcs11Library(factories, path, AppType.MultiThreaded); }
					catch (Exception ex) { throw new ApiException(ex, 271, "Cannot load PKCS#11 library: " + ex.Message); }
				}
				return library;
			}
		}
		/// <summary>True when a slot event (a token inserted or removed) happened since the last check.</summary>
		public bool SlotEventOccurred() {
			bool occurred;
			ulong slot;
			Library().WaitForSlotEvent(WaitType.NonBlocking, out occurred, out slot);
			return occurred;
		}
		/// <summary>Reads the slots that hold a token.</summary>
		public void ReadSlots() {
			slots.Clear();
			foreach (ISlot slot in Library().GetSlotList(SlotsType.WithTokenPresent)) {
				ISlotInfo info = slot.GetSlotInfo();
				ITokenInfo token = slot.GetTokenInfo();
				slots.Add(new Equipment((int)info.SlotId, info.SlotDescription, info.ManufacturerId, info.SlotFlags.TokenPresent, token.Model, token.Label, token.SerialNumber));
			}
		}
		public List<Equipment> Slots() { return slots; }
		public ulong SlotId() { return slotId; }
		/// <summary>Loads the library of a path and logs in to the first token with the PIN.</summary>
		public void Login(string libraryPath, string pin) {
			SetLibraryPath(libraryPath);
			List<ISlot> tokens = Library().GetSlotList(SlotsType.WithTokenPresent);
			if (tokens.Count == 0) throw new ApiException(271, "No PKCS#11 token present.");
			slotId = tokens[0].SlotId;
			session = tokens[0].OpenSession(SessionType.ReadOnly);
			if (!string.IsNullOrEmpty(pin)) session.Login(CKU.CKU_USER, pin);
		}
		/// <summary>The token's X.509 certificates.</summary>
		public ObjectList2 Certificates() {
			if (session == null) throw new ApiException(272, "No PKCS#11 session is open.");
			var result = new ObjectList2();
			var search = new List<IObjectAttribute> { factories.ObjectAttributeFactory.Create(CKA.CKA_CLASS, CKO.CKO_CERTIFICATE) };
			foreach (IObjectHandle handle in session.FindAllObjects(search)) {
				List<IObjectAttribute> value = session.GetAttributeValue(handle, new List<CKA> { CKA.CKA_VALUE });
				result.Add(new CertificateHandle(value[0].GetValueAsByteArray()));
			}
			return result;
		}
		/// <summary>Closes the session and the library.</summary>
		public void Close() {
			lock (syncRoot) {
				if (session != null) { try { session.Logout(); } catch (Pkcs11Exception) { } session.Dispose(); session = null; }
				if (library != null) { library.Dispose(); library = null; }
				slots.Clear();
			}
		}
	}
}
