/*
 * Wraps one certificate held in a backing store and exposes its fields, keys, extensions, chain
 * and fingerprints. Construction with store data runs LoadConfig and then Load, which records the
 * store inputs, builds an ICertStore through CreateStore, looks up the CertEntry by thumbprint or
 * by subject and certificate bytes, and may also parse the data into a Pkcs12Container. Most
 * getters read that entry or ask the store about the entry's handle, and they return empty values
 * when either is missing. Store input setters only work before a certificate is loaded, while
 * extension and key usage setters need the editable flag, which the parameterless constructor and
 * SetEditable turn on.
 */
namespace CloudStorage {
	using System;
	using System.Collections;
	using System.Timers;
	using System.Web;
	using System.Net.Sockets;

	/// <summary>Represents an X.509 certificate.</summary>
	internal sealed class Certificate2 : CloneableBase, IStoreDescriptor, IDisposable
	{

		/// <summary>
		/// Lists the property names that describe where the certificate comes from;
		/// GetShouldSerialize answers true in every case.
		/// </summary>
		string[] IStoreDescriptor.GetDescriptiveProps()
		{
			string[] props = { "StoreType", "Store", "StorePassword", "Subject" };
			return props;
		}
		bool IStoreDescriptor.GetShouldSerialize()
		{
			return true;
		}
		/// <summary>
		/// Closes and then disposes the store and clears the field, so a second call finds null and
		/// does nothing.
		/// </summary>
		public void Dispose() {
			if (certStore != null) {
				certStore.Close();
				certStore.Dispose();
				certStore = null;
			}
		}


		/// <summary>
		/// Parallel to KeyUsageNames: the flag at each index belongs to the name at the same index,
		/// so 128 pairs with Digital Signatures and 1 with Encryption Only.
		/// </summary>
		internal static int[] KeyUsageBits = new int[] { 128, 64, 32, 16, 8, 4, 2, 1 };
		internal static string[] KeyUsageNames = new string[] { "Digital Signatures" , "Key Authentication", "Key Encryption", "Data Encryption", "Key Agreement", "Certificate Signing", "Key Signing", "Encryption Only" };
		/// <summary>
		/// Certificate bytes given at load time; GetCertBytes fills this from the entry when it is
		/// empty and then keeps returning the cached value.
		/// </summary>
		private byte[] encodedCert = Constants.NoBytes;
		/// <summary>
		/// Store input bytes; they start as the bytes of the text MY until Load or SetStoreBytes
		/// replaces them with a copy.
		/// </summary>
		private byte[] storeBytes = ByteArrayHelper.GetBytes("MY");
		private string lastStoreName = "";
		private string loadedSubject = "";
		private string storeName = "";
		private string subject = "";

		/// <summary>
		/// Cached numeric key algorithm; -1 means GetKeyAlgorithm has not worked it out yet.
		/// </summary>
		private int keyAlgorithm = -1;
		private int storeType = 0;
		private CertEntry entry = null;
		/// <summary>
		/// Read lazily from entry by GetExtensions and then edited in place; it is not rebuilt if
		/// entry changes later.
		/// </summary>
		private ObjectList extensions = null;
		private ICertStore certStore = null;

		/// <summary>
		/// PKCS#12 view of the store data, built by Load or ExportPfx and reused by
		/// GetChainFromFile.
		/// </summary>
		private Pkcs12Container pfx = null;
		/// <summary>
		/// Gates SetExtension and the other edit setters, while loaded separately gates the store
		/// input setters once a certificate has been found.
		/// </summary>
		private bool editable = false;
		private bool loaded = false;
		/// <summary>
		/// A value of 1 makes subject and issuer names use the entry's in-order form.
		/// </summary>
		private int dnFormat = 0;
		/// <summary>
		/// Starts true when not on Windows; UseInternalApi also forces true there, so the config
		/// setting only matters on Windows.
		/// </summary>
		private bool useInternalApi = !StringUtil.IsWindows;
		private bool persistPfxKey = true;
		private bool loadAnyPfxKey = false;
		private string thumbprint = "";
		private string configText = "";
		private bool initMyCertStore = true;

		#region Constructors
		/// <summary>
		/// Starts editable with an empty entry and no store, so store-backed getters return empty
		/// results until a store is set up.
		/// </summary>
		public Certificate2()
		{
			editable = true;
			this.entry = new CertEntry();
		}

		/// <summary>
		/// Wraps an existing entry read-only and without a store; getters that need certStore
		/// return empty, zero or null.
		/// </summary>
		public Certificate2(CertEntry certEntry)
		{
			this.entry = certEntry;
			editable = false;
		}

		public Certificate2(int type, byte[] storeData, string name, string subjectName, byte[] certData): this(type, storeData, name, subjectName, certData, "")
		{
			
		}
		/// <summary>
		/// Calls this() first, so entry starts as an empty CertEntry and editable is turned back
		/// off below.
		/// </summary>
		public Certificate2(int type, byte[] storeData, string name, string subjectName, byte[] certData, string config) : this()
		{
			editable = false;

			// For type 99 the data is first parsed as a PKCS#12 container and the container's
			// StoreType replaces the type; if parsing fails the exception is swallowed and 99 is
			// passed on unchanged.
			if (type == 99)
			{
				try
				{
					Pkcs12Container container = new Pkcs12Container();
					container.Load(storeData, name);
					type = container.StoreType();
					
					// An EC or EdDSA key forces the internal API; this runs before LoadConfig, so
					// an explicit UseInternalSecurityAPI setting still overrides it.
					if (container.HasKey() && (container.Key().IsEc() || container.Key().IsEdDsa()))
					{
						useInternalApi = true;
					}
				}
				catch (Exception) {
				}
			}

			// Config must be applied before Load because Thumbprint, InitMyCertStore,
			// PersistPFXKey and LoadAnyPFXKey all change what Load and CreateStore do.
			LoadConfig(config, false);
			Load(type, storeData, name, subjectName, certData);
		}
		public Certificate2(int type, byte[] storeData, string name, string subjectName) : this(type, storeData, name, subjectName, Constants.NoBytes)
		{
		}
		public Certificate2(int type, byte[] storeData, string name, string subjectName, string config) : this(type, storeData, name, subjectName, Constants.NoBytes, config)
		{

		}
		public Certificate2(int type, string storeData, string name, string subjectName) : this(type, ByteArrayHelper.GetUtf8Bytes(storeData), name, subjectName, Constants.NoBytes)
		{
		}

		public Certificate2(int type, string storeData, string name, string subjectName, string config) : this(type, ByteArrayHelper.GetUtf8Bytes(storeData), name, subjectName, Constants.NoBytes, config)
		{

		}
		public Certificate2(int type, string storeData, string name, byte[] certData) : this(type, ByteArrayHelper.GetUtf8Bytes(storeData), name, "", certData)
		{
		}
		public Certificate2(int type, byte[] storeData, string name, byte[] certData) : this(type, storeData, name, "", certData)
		{
		}
		/// <summary>
		/// Both single-argument forms pass subject * and no separate certificate bytes, using type
		/// 9 for bytes and type 8 for text.
		/// </summary>
		public Certificate2(byte[] certData) : this(9, certData, "", "*", Constants.NoBytes)
		{
		}
		public Certificate2(string certData) : this(8, ByteArrayHelper.GetUtf8Bytes(certData), "", "*", Constants.NoBytes)
		{
		}

		/// <summary>
		/// Reads one setting per line, dropping a trailing carriage return so CRLF text works. An
		/// unknown setting name throws 202 at that line, leaving earlier settings applied. With
		/// reload true, Load runs again on the saved store inputs so the new settings take effect.
		/// </summary>
		private void LoadConfig(string config, bool reload)
		{
			configText = config;
			if (ByteArrayHelper.IsNullOrEmpty(config)) return;
			string[] lines = ByteArrayHelper.SplitBy(config, "\n", true, false);
			for (int index = 0; index < lines.Length; index++)
			{
				string line = lines[index];
				if (line.EndsWith("\r", StringComparison.Ordinal)) line = ByteArrayHelper.Substring(line, 0, line.Length - 1);
				ConfigLine setting = new ConfigLine(line);
				if (setting.Is("PersistPFXKey"))
				{
					persistPfxKey = setting.BoolValue();
				}
				else if (setting.Is("UseInternalSecurityAPI"))
				{
					useInternalApi = setting.BoolValue();
				}
				else if (setting.Is("DNFormat"))
				{
					dnFormat = setting.IntValue();
				}
				else if (setting.Is("InitMyCertStore"))
				{
					initMyCertStore = setting.BoolValue();
				}
				else if (setting.Is("Thumbprint"))
				{
					thumbprint = setting.GetValue();
				}
				else if (setting.Is("LoadAnyPFXKey"))
				{
					loadAnyPfxKey = setting.BoolValue();
				}
				else
				{
					throw new ServiceException(202, "Unknown config property name \"" + setting.GetName() + "\".");
				}
			}
			if (reload) Load(this.storeType, storeBytes, storeName, subject, encodedCert);
		}

		/// <summary>
		/// Copies the inputs into the fields first, since CreateStore reads storeType, storeBytes
		/// and storeName from them.
		/// </summary>
		private void Load(int type, byte[] storeData, string name, string subjectName, byte[] certData)
		{
			this.storeType = type;
			storeBytes = ByteArrayHelper.CopyOf(storeData);
			storeName = name;
			subject = subjectName;
			encodedCert = ByteArrayHelper.CopyOf(certData);
			this.lastStoreName = name;
			this.CreateStore();
			// A configured thumbprint takes priority over the subject and certificate-bytes
			// lookup.
			if ((Object)thumbprint != null && thumbprint.Length > 0)
			{
				this.entry = certStore.FindByThumbprint(thumbprint);
			}
			else
			{
				// The constructors that take no certificate bytes pass an empty array here, so the
				// lookup then rests on the subject.
				this.entry = certStore.FindEntry(subjectName, certData);
			}
			// Types 0 and 1 skip the PKCS#12 parse; for the others the container selects the
			// subject and UseAnyKey is called when LoadAnyPFXKey is set.
			if (initMyCertStore && type != 0 && !(type == 1))
			{
				pfx = new Pkcs12Container();
				pfx.Load(storeData, name);
				pfx.Select(subjectName);
				if (loadAnyPfxKey) pfx.UseAnyKey();
			}
			loadedSubject = subjectName;
			// From here on every store input setter throws 290.
			loaded = true;
		}
		/// <summary>
		/// Store types 11 and 12 get a StoreHelper whatever the API choice. Otherwise, without the
		/// internal API a FileCertStore is used; with it, types 0 and 1 map to MemoryCertStore, 6
		/// and above to NativeCertStore, 2 and 3 to SmartCardStore, and anything else (4, 5 or
		/// negative) throws 271. The chosen store is then opened from the current fields, so those
		/// must be set beforehand.
		/// </summary>
		private void CreateStore()
		{
			if (this.storeType == 11 || this.storeType == 12)
			{
				certStore = new StoreHelper();
			}
			else if (!UseInternalApi())
			{
				certStore = new FileCertStore();
				((FileCertStore)certStore).SetPersistKey(persistPfxKey);
				if (StringUtil.HasCngKeyStorage)
				{
					if (this.storeType == 3 || this.storeType == 2)
					{
						// On CNG-capable systems types 2 and 3 also open a SmartCardStore here,
						// but only as a local object; certStore stays the FileCertStore.
						SmartCardStore smartCard = new SmartCardStore(loadAnyPfxKey);
						smartCard.Open(this.storeType, storeBytes, storeName);
					}
				}
			}
			else
			{
				if (this.storeType == 0 || this.storeType == 1)
				{
					certStore = new MemoryCertStore();
				}
				else if (this.storeType >= 6)
				{
					certStore = new NativeCertStore();
				}
				else if (this.storeType == 3 || this.storeType == 2)
				{
					certStore = new SmartCardStore(loadAnyPfxKey);
				}
				else
				{
					throw new ServiceException(271, "Store type not supported.");
				}
			}
			certStore.Open(this.storeType, storeBytes, storeName);
		}
		#endregion
		#region Instance Methods
		public CertEntry GetEntry()
		{
			return this.entry;
		}

		/// <summary>
		/// Asks the store to keep the key of the current entry; does nothing when no entry is
		/// loaded.
		/// </summary>
		public void SaveKey()
		{
			if (this.entry != null)
			{
				certStore.KeepKey(this.entry.Handle());
			}
		}
		public ICertStore GetStore()
		{
			return certStore;
		}

		/// <summary>Returns a list of certificate store values.</summary>
		public Hashtable GetStoreAttributes()
		{
			// Gives an empty table rather than null when no store exists.
			return certStore == null ? new Hashtable() : certStore.Attributes();
		}

		public bool CanEdit()
		{
			return editable;
		}
		/// <summary>
		/// Does not touch loaded, so turning editing on after a load still leaves the store input
		/// setters blocked.
		/// </summary>
		public void SetEditable(bool value)
		{
			editable = value;
		}
		public byte[] GetStoreBytes()
		{
			return storeBytes;
		}
		public string GetStoreName()
		{
			return storeName;
		}
		public int GetStoreType()
		{
			return this.storeType;
		}
		/// <summary>
		/// Like the other store input setters, this throws 290 once Load or a successful key lookup
		/// has set loaded.
		/// </summary>
		public void SetStoreType(int type)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			this.storeType = type;
		}

		public void SetStoreBytes(byte[] data)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storeBytes = ByteArrayHelper.CopyOf(data);
		}
		public void SetStoreBytesRange(byte[] data, int offset, int length)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storeBytes = ByteArrayHelper.Copy(data, offset, length);
		}
		/// <summary>
		/// Creates a new store right away from the current storeType and storeBytes, so those must
		/// be set before the name.
		/// </summary>
		public void SetStoreName(string name)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storeName = name;
			this.lastStoreName = name;
			this.CreateStore();
		}

		/// <summary>
		/// Stores the value as subject and looks the entry up with it and encodedCert, creating the
		/// store if needed. It marks the certificate loaded, so this and SetKeyBytes work only once
		/// and must come after the other setters.
		/// </summary>
		public void SetPassword(string value)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			subject = value;
			if (certStore == null)
			{
				this.CreateStore();
			}
			this.entry = certStore.FindEntry(value, encodedCert);
			loaded = true;
		}

		/// <summary>
		/// Same lookup as SetPassword but keyed by the new certificate bytes and the existing
		/// subject; afterwards every store input setter throws.
		/// </summary>
		public void SetKeyBytes(byte[] data)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			encodedCert = ByteArrayHelper.CopyOf(data);
			if (certStore == null)
			{
				this.CreateStore();
			}
			this.entry = certStore.FindEntry(subject, data);
			loaded = true;
		}

		public void SetKeyBytesRange(byte[] data, int offset, int length)
		{
			if (loaded)
			{
				throw new ServiceException(290, "This field cannot be set if a certificate is already loaded.");
			}
			encodedCert = ByteArrayHelper.Copy(data, offset, length);
			if (certStore == null)
			{
				this.CreateStore();
			}
			this.entry = certStore.FindEntry(subject, encodedCert);
			loaded = true;
		}
		/// <summary>
		/// Returns the cached container when present. Otherwise a FileCertStore or MemoryCertStore
		/// is asked for PKCS#12 bytes, which are loaded and the subject selected. Failures fall
		/// through, and if both fail pfx is reset to null so a later call tries again, then 288 is
		/// thrown.
		/// </summary>
		public Pkcs12Container ExportPfx()
		{
			if (pfx == null)
			{
				pfx = new Pkcs12Container();
				if (certStore is FileCertStore)
				{
					FileCertStore fileStore = (FileCertStore)certStore;
					try
					{
						byte[] data = fileStore.ToPfx(storeName);
						pfx.Load(data, storeName);
						pfx.Select(subject);
						return pfx;
					}
					catch (Exception)
					{
						// Fail so that next method can be used
					}
				}
				if (certStore is MemoryCertStore)
				{

					MemoryCertStore memoryStore = (MemoryCertStore)certStore;
					try
					{
						byte[] data = memoryStore.ToPfx(storeName);
						pfx.Load(data, storeName);
						pfx.Select(subject);
						return pfx;
					}
					catch (Exception)
					{
						//Nop
					}
				}
				pfx = null;
				throw new ServiceException(288, "Cannot export certificate.");
			}
			else
			{
				return pfx;
			}
		}
		/// <summary>
		/// Reads the container only when the store is not file-based and a pfx exists. Each
		/// container item, then each item of the optional extra file, is PEM-encoded and appended
		/// to one string that CertHelper.AddPemChain turns into Certificate2 objects; any error
		/// becomes 274.
		/// </summary>
		public Certificate2[] GetChainFromFile(string file)
		{
			if (certStore is FileCertStore)
			{
				return GetChain();
			}
			else if (pfx == null)
			{
				return GetChain();
			}
			else
			{
				try
				{
					string pem = "";
					ObjectList chain = new ObjectList();
					ObjectList items = pfx.Items();
					for (int index = 0; index < items.Count; index++)
					{
						pem += ByteArrayHelper.GetUtf8String(ByteArrayHelper.PemEncode(((ChainItem)items[index]).Bag.Record.Encoded(), "CERTIFICATE"));
					}
					if (!ByteArrayHelper.IsNullOrEmpty(file))
					{
						Pkcs12Container extra = new Pkcs12Container();
						extra.LoadFile(file);
						ObjectList extraItems = extra.Items();
						for (int index = 0; index < extraItems.Count; index++)
						{
							pem += ByteArrayHelper.GetUtf8String(ByteArrayHelper.PemEncode(((ChainItem)extraItems[index]).Bag.Record.Encoded(), "CERTIFICATE"));
						}
					}
					CertHelper.AddPemChain(this, pem, chain);
					return (Certificate2[])chain.ToArray(typeof(Certificate2));
				}
				catch (Exception ex)
				{
					throw new ServiceException(274, "Unable to retrieve certificate chain: " + ServiceException.ErrorMessage(ex));
				}
			}
		}

		public Certificate2[] GetChain()
		{
			if (certStore == null)
			{
				//
				// If certificate is obtained from file or memory there is no chain associated with it.  If, however, it is from a store,
				// there should not typically be any chain in this form unless the client imports PKCS#7 certificate chains instead of
				// simple X509 certificates.
				//
				return null;
			}
			else
			{
				try
				{
					// The store builds the chain from the entry's handle; any exception is
					// rethrown as 274 with the original message appended.
					return certStore.Chain(this.entry.Handle());
				}
				catch (Exception ex)
				{
					throw new ServiceException(274, "Unable to retrieve certificate chain: " + ServiceException.ErrorMessage(ex));
				}
			}
		}
		/// <summary>
		/// ExportFormat 1 selects the XML form from GetPemBytes; any other value gives
		/// GetCertBytes.
		/// </summary>
		public byte[] GetExportBytes()
		{
			if (CertHelper.ExportFormat != 1) return GetCertBytes(); else return GetPemBytes();
		}
		/// <summary>
		/// Fills encodedCert from the entry only when it is empty: types 13 and 10 keep the raw
		/// bytes as they are, other types wrap non-empty raw bytes in a CERTIFICATE PEM block, and
		/// empty raw bytes leave the field empty so the next call tries again.
		/// </summary>
		public byte[] GetCertBytes()
		{
			if (encodedCert == null || encodedCert.Length == 0)
			{
				byte[] raw = GetRawBytes();
				if (this.storeType == 13 || this.storeType == 10)
				{
					encodedCert = raw;
				}
				else if (raw.Length != 0)
				{
					encodedCert = ByteArrayHelper.PemEncode(raw, "CERTIFICATE");
				}
			}
			return encodedCert;
		}
		public byte[] ExportChainBytes()
		{
			Certificate2[] chain = GetChain();
			ByteStream stream = StoreHelper.NewChainStream();
			// A certificate without a store has no chain (GetChain gives null), so nothing is written.
			for (int index = 0; chain != null && index < chain.Length; index++)
			{
				Certificate2 cert = chain[index];
				byte[] raw = cert.GetRawBytes();
				StoreHelper.WriteCertificate(stream, raw);
			}
			return stream.p();
		}

		public byte[] GetPemBytes()
		{
			return GetEncodedBytes(true);
		}
		/// <summary>
		/// Builds XML text, not PEM. A key-only entry or one with an empty subject yields private
		/// key XML when requested and available, else public key XML; any other entry yields its
		/// raw bytes in base64 inside X509Data and X509Certificate elements. No entry gives empty
		/// bytes.
		/// </summary>
		public byte[] GetEncodedBytes(bool includePrivateKey)
		{
			if (this.entry == null)
			{
				return Constants.NoBytes;
			}
			else
			{
				byte[] raw = GetRawBytes();

				string xml = "";
				if (this.entry.IsKeyOnly() || GetSubjectName() == "")
				{
					if (includePrivateKey) xml = GetPrivateKeyXml();
					if (ByteArrayHelper.IsNullOrEmpty(xml)) xml = GetPublicKeyXml();
				}
				else
				{
					xml = "<X509Data><X509Certificate>";
					xml += ByteArrayHelper.GetString(ByteArrayHelper.EncodeBase64(raw, 0, raw.Length, true, 72));
					xml += "</X509Certificate></X509Data>";
				}
				return ByteArrayHelper.GetBytes(xml);
			}
		}

		public byte[] GetRawBytes()
		{
			if (this.entry == null)
			{
				return Constants.NoBytes;
			}
			else
			{
				return this.entry.Encoded();
			}
		}


		/// <summary>
		/// Joins the text of each parsed alternative name that has text with a comma and a space,
		/// so names A and B give "A, B"; names without text are skipped and a missing extension
		/// gives an empty string.
		/// </summary>
		public string GetSubjectAltNames()
		{
			string names = "";
			byte[] value = this.GetExtension("2.5.29.17");
			if (value != null && value.Length != 0)
			{
				AltNameList altNames = new AltNameList();
				altNames.Parse(value);
				for (int index = 0; index < altNames.Count(); index++)
				{
					GeneralName name = altNames.At(index);
					if ((object)name.Text != null)
					{
						if (names.Length > 0)
						{
							names += ", ";
						}

						names += name.Text;
					}
				}
			}
			return names;
		}
		public string GetSubjectAltNamesDecoded()
		{
			byte[] value = this.GetExtension("2.5.29.17");
			if (value != null && value.Length != 0)
			{
				return CertHelper.AltNamesText(value);
			}
			else return "";
		}

		/// <summary>
		/// Goes through SetExtension, so it replaces or adds the extension and needs an editable
		/// certificate.
		/// </summary>
		public void SetSubjectAltNames(string names)
		{
			AltNameList altNames = CertHelper.ParseAltNames(names);
			this.SetExtension("2.5.29.17", altNames.Encode());
		}
		/// <summary>
		/// Loads the extension list on first use and returns the value of the first extension whose
		/// OID matches exactly; a missing extension or absent list gives an empty array, not null.
		/// </summary>
		public byte[] GetExtension(string oid)
		{
			byte[] value = Constants.NoBytes;
			if (extensions == null)
			{
				this.GetExtensions();
			}
			if (extensions != null)
			{
				for (int index = 0; index < extensions.Count; index++)
				{
					CertExtension extension = (CertExtension)extensions[index];
					if (oid.Equals(extension.GetName()))
					{
						value = extension.GetValue();
						break;
					}
				}
			}
			return value;
		}
		/// <summary>
		/// Changes the first matching extension's value to a copy, or appends a new non-critical
		/// extension holding a copy. With no entry the list stays null and the call does nothing.
		/// </summary>
		public void SetExtension(string oid, byte[] value)
		{
			if (!editable)
			{
				throw new ServiceException(202, "This property may not be set when a certificate is loaded.");
			}
			if (extensions == null)
			{
				this.GetExtensions();
			}
			if (extensions != null)
			{
				for (int index = 0; index < extensions.Count; index++)
				{
					CertExtension extension = (CertExtension)extensions[index];
					if (oid.Equals(extension.GetName()))
					{
						extension.SetValue(value);
						return;
					}
				}
				extensions.Add(new CertExtension(oid, ByteArrayHelper.CopyOf(value), false));
			}
		}

		/// <summary>
		/// Reads the list from the entry once and caches it; with no entry it returns null and
		/// tries again on the next call.
		/// </summary>
		public ObjectList GetExtensions()
		{
			if (extensions == null && this.entry != null)
			{
				extensions = this.entry.Extensions();
			}
			return extensions;
		}
		/// <summary>
		/// Walks the DER structure: each child of the root is a distribution point, and within it a
		/// field tagged 160 (0xA0, context-specific [0]) whose first child is again tagged 160
		/// holds the full names. Each such name's content is decoded to a string, so every point
		/// and name lands in one flat list.
		/// </summary>
		public ObjectList GetCrlUrls()
		{
			ObjectList urls = new ObjectList();
			byte[] value = this.GetExtension("2.5.29.31");
			if (value.Length == 0) return urls;
			Asn1Node root = new Asn1Node(value);
			root.ParseChildren();
			for (int index = 0; index < root.ChildCount(); index++)
			{
				Asn1Node point = root.Child(index);
				for (int field = 0; field < point.ChildCount(); field++)
				{
					Asn1Node node = point.Child(field);
					if (node.Tag() == 160)
					{
						Asn1Node name = node.Child(0);
						if (name.Tag() == 160)
						{
							Asn1Node fullName = name;
							for (int nameIndex = 0; nameIndex < fullName.ChildCount(); nameIndex++)
							{
								urls.Add(ByteArrayHelper.GetString(fullName.Child(nameIndex).ContentFrom(0)));
							}
						}
					}
				}
			}
			return urls;
		}
		/// <summary>
		/// Returns a flat list that alternates access method OID text and parsed location, so two
		/// entries give [oid1, location1, oid2, location2]; callers must read it in pairs.
		/// </summary>
		public ObjectList GetAuthorityInfoAccess()
		{
			ObjectList access = new ObjectList();
			byte[] value = this.GetExtension("1.3.6.1.5.5.7.1.1");
			if (value != null && value.Length != 0)
			{
				Asn1Node root = new Asn1Node(value);
				root.ParseChildren();
				for (int index = 0; index < root.ChildCount(); index++)
				{
					Asn1Node description = root.Child(index);
					string method = description.Child(0).DottedOid();
					GeneralName location = new GeneralName();
					location.Parse(description.Child(1).Der);
					access.Add(method);
					access.Add(location);
				}
			}
			return access;
		}

		public string GetExtendedKeyUsage()
		{
			byte[] value = this.GetExtension("2.5.29.37");
			return CertHelper.ExtendedKeyUsageText(value);
		}

		/// <summary>
		/// Checks editable here and again inside SetExtension.
		/// </summary>
		public void SetExtendedKeyUsage(string usage)
		{
			if (!editable)
			{
				throw new ServiceException(202, "This property may not be set when a certificate is loaded.");
			}
			this.SetExtension("2.5.29.37", CertHelper.EncodeExtendedKeyUsage(usage));
		}

		public string GetIssuer()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.IssuerText();
			}
		}
		/// <summary>
		/// NotBefore and NotAfter texts feed CheckValidity, which parses them with
		/// DateValue.ParseDate, so their format must match one of its patterns.
		/// </summary>
		public string GetNotBefore()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.NotBeforeText();
			}
		}
		public string GetNotAfter()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.NotAfterText();
			}
		}

		/// <summary>
		/// The current time is formatted with the last pattern of DateValue.DateFormats and parsed
		/// back, so it gets the same daylight adjustment as the two bounds. Returns -1 before
		/// NotBefore, 1 after NotAfter and 0 otherwise, so both bounds count as valid; with no
		/// entry the empty bound texts fail to parse and 202 is thrown.
		/// </summary>
		public int CheckValidity()
		{
			System.DateTime now = DateValue.ParseDate(DateValue.FormatNow("dd-MMM-yyyy HH:mm:ss"));
			System.DateTime notBefore = DateValue.ParseDate(GetNotBefore());
			System.DateTime notAfter = DateValue.ParseDate(GetNotAfter());
			if (now.CompareTo(notBefore) < 0)
			{
				return -1;
			}
			else if (now.CompareTo(notAfter) > 0)
			{
				return 1;
			}
			else
			{
				return 0;
			}
		}
		/// <summary>
		/// Without an entry the stored subject text is returned instead; dnFormat 1 chooses the
		/// entry's in-order name.
		/// </summary>
		public string GetSubjectName()
		{
			if (this.entry == null)
			{
				return subject;
			}
			else
			{
				if (dnFormat == 1)
				{
					return this.entry.SubjectInOrder();
				}
				return this.entry.SubjectName();
			}
		}
		public string GetIssuerName()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				if (dnFormat == 1)
				{
					return this.entry.IssuerInOrder();
				}
				return this.entry.IssuerName();
			}
		}
		public string GetContainerName()
		{
			if (certStore == null)
			{
				return "";
			}
			else
			{
				return certStore.KeyContainerName(this.entry.Handle());
			}
		}
		public bool HasPrivateKey()
		{
			if (certStore == null)
			{
				return false;
			}
			else
			{
				return certStore.HasPrivateKey(this.entry.Handle());
			}
		}

		/// <summary>
		/// ExportFormat 1 chooses XML and other values the store's PEM text. The public key helpers
		/// look the key up by subject and encodedCert rather than by entry handle.
		/// </summary>
		public string GetPrivateKeyString()
		{
			if (CertHelper.ExportFormat != 1) return GetPrivateKeyBlob(); else return GetPrivateKeyXml();
		}
		public string GetPublicKeyString()
		{
			if (CertHelper.ExportFormat != 1) return GetPublicKeyBlob(); else return GetPublicKeyXml();
		}

		public string GetPrivateKeyBlob()
		{
			if (certStore == null)
			{
				return "";
			}
			else
			{
				return certStore.PrivateKeyPem(this.entry.Handle());
			}
		}
		public string GetPublicKeyBlob()
		{
			if (certStore == null)
			{
				return "";
			}
			else
			{
				return certStore.PublicKeyPem(subject, encodedCert);
			}
		}

		/// <summary>
		/// Empty unless a store exists and reports a private key for the entry.
		/// </summary>
		public string GetPrivateKeyXml()
		{
			if (certStore == null || !this.HasPrivateKey())
			{
				return "";
			}
			else
			{
				return CertHelper.KeyXml(this, true);
			}
		}
		public string GetPublicKeyXml()
		{
			if (certStore == null)
			{
				return "";
			}
			else
			{
				return CertHelper.KeyXml(this, false);
			}
		}

		/// <summary>
		/// Caches the result in keyAlgorithm. The store's own answer is used unless it is -1; then
		/// the entry's algorithm name maps to a code, e.g. IdEcPublicKey gives 3, an empty name 0
		/// and an unrecognised name 255. Without a store it returns 0 and caches nothing.
		/// GetFingerprint branches on codes 1 to 4.
		/// </summary>
		public int GetKeyAlgorithm()
		{
			if (certStore == null)
			{
				return 0;
			}
			else
			{
				if (keyAlgorithm == -1)
				{
					keyAlgorithm = certStore.StoreKeyAlgorithm();
					if (keyAlgorithm == -1)
					{
						string name = GetKeyAlgorithmName();
						if ((Object)name == null || name.Length == 0)
						{
							keyAlgorithm = 0;
						}
						else
						{
							if (name.Equals("RSA_RSA"))
							{
								keyAlgorithm = 1;
							}
							else if (name.Equals("X957_DSA"))
							{
								keyAlgorithm = 2;
							}
							else if (name.Equals("IdEcPublicKey"))
							{
								keyAlgorithm = 3;
							}
							else if (name.Equals("EdDSA"))
							{
								keyAlgorithm = 4;
							}
							else
							{
								keyAlgorithm = 255;
							}
						}
					}
				}
				return keyAlgorithm;
			}
		}
		public string GetKeyAlgorithmName()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.KeyAlgorithm();
			}
		}

		/// <summary>
		/// Needs editable and only changes an existing entry.
		/// </summary>
		public void SetFriendlyName(string name)
		{
			if (!editable)
			{
				throw new ServiceException(202, "This property may not be set when a certificate is loaded.");
			}
			if (this.entry != null)
			{
				this.entry.SetFriendlyName(name);
			}
		}

		public int GetKeyLength()
		{
			if (this.entry == null)
			{
				return 0;
			}
			else
			{
				return this.entry.KeySize();
			}
		}
		public string GetSignatureAlgorithm()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.SignatureAlgorithm();
			}
		}
		public string GetHashAlgorithm()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.SignatureHash();
			}
		}

		public string GetSerialHex()
		{
			return this.entry.SerialHex();
		}
		public string GetVersionText()
		{
			return this.entry.VersionText();
		}
		public string GetKeyUsageText()
		{
			return this.entry.KeyUsageText();
		}

		public string GetKeyUsageNames()
		{
			return CertHelper.KeyUsageText(this.GetKeyUsageBits());
		}

		public void SetKeyUsageNames(string names)
		{
			if (!editable)
			{
				throw new ServiceException(202, "This property may not be set when a certificate is loaded.");
			}
			this.SetKeyUsageBits(CertHelper.KeyUsageFlags(names));
		}
		/// <summary>
		/// Reads the key usage bit string as a big-endian number and keeps only its low byte, so
		/// bytes 01 A0 give 0x1A0 &amp; 255 = 160, which is the 128 and 32 flags of KeyUsageBits. A
		/// missing extension gives 0.
		/// </summary>
		public int GetKeyUsageBits()
		{
			byte[] value = this.GetExtension("2.5.29.15");
			if (value == null || value.Length == 0)
			{
				return 0;
			}
			else
			{
				KeyUsageBitString usage = new KeyUsageBitString();
				usage.Parse(value);
				int bits = ByteArrayHelper.ReadBigEndian(usage.Bytes, 0, usage.Bytes.Length);
				return bits & 255;
			}
		}
		/// <summary>
		/// A positive value is stored as two big-endian bytes in a new bit string; zero or less
		/// removes the first key usage extension instead. Both paths need editable.
		/// </summary>
		public void SetKeyUsageBits(int bits)
		{
			if (!editable)
			{
				throw new ServiceException(202, "This property may not be set when a certificate is loaded.");
			}
			if (bits > 0)
			{
				KeyUsageBitString usage = new KeyUsageBitString();
				usage.Bytes = ByteArrayHelper.ToBigEndian(bits, 2);
				this.SetExtension("2.5.29.15", usage.Encode());
			}
			else
			{
				if (extensions == null)
				{
					this.GetExtensions();
				}
				if (extensions != null)
				{
					for (int index = 0; index < extensions.Count; index++)
					{
						CertExtension extension = (CertExtension)extensions[index];
						if ("2.5.29.15".Equals(extension.GetName()))
						{
							extensions.RemoveItemAt(index);
							break;
						}
					}
				}
			}
		}

		public string GetIssuerHash()
		{
			if (this.entry == null)
			{
				return "";
			}
			else
			{
				return this.entry.IssuerNameHash();
			}
		}

		/// <summary>
		/// Both return null without a store; the private key is looked up by entry handle, the
		/// public key by subject and encodedCert.
		/// </summary>
		public PrivateKeyInfo GetPrivateKey()
		{
			if (certStore == null)
			{
				return null;
			}
			else
			{
				return certStore.PrivateKeyOf(this.entry.Handle());
			}
		}
		public PublicKeyInfo GetPublicKey()
		{
			if (certStore == null)
			{
				return null;
			}
			else
			{
				return certStore.PublicKeyOf(subject, encodedCert);
			}
		}
		/// <summary>
		/// Gives IntPtr.Zero when there is no store.
		/// </summary>
		public System.IntPtr GetNativeHandle()
		{
			if (certStore == null)
			{
				return System.IntPtr.Zero;
			}
			else
			{
				return certStore.NativeHandle();
			}
		}

		/// <summary>MD5 hash of public key.</summary>
		public string GetMd5Thumbprint()
		{
			return this.GetFingerprint("MD5");
		}

		/// <summary>SHA1 hash of public key.</summary>
		public string GetSha1Thumbprint()
		{
			return this.GetFingerprint("SHA1");
		}

		/// <summary>SHA256 hash of public key.</summary>
		public string GetSha256Thumbprint()
		{
			return this.GetFingerprint("SHA256");
		}

		/// <summary>
		/// Writes the public key fields through an SshWriter for the type GetKeyAlgorithm reports,
		/// hashes the result and formats it with colons. When the store gives no key but a public
		/// key blob text exists, a temporary certificate built from that text supplies the key.
		/// ServiceException is swallowed and yields an empty string; other exceptions, such as a
		/// failed cast, still propagate.
		/// </summary>
		public string GetFingerprint(string algorithm)
		{
			string fingerprint = "";
			try
			{
				SshWriter writer = new SshWriter();
				PublicKeyInfo publicKey = this.GetPublicKey();
				if (publicKey == null && GetPublicKeyBlob().Length > 0)
				{
					Certificate2 blobCert = new Certificate2(ByteArrayHelper.EncodeText(GetPublicKeyBlob()));
					publicKey = blobCert.GetPublicKey();
				}
				if (publicKey != null)
				{
					// Each branch casts publicKey to the class for its code, so a key object of
					// another class makes the cast throw.
					if (GetKeyAlgorithm() == 1)
					{
						RsaPublicKey rsaKey = (RsaPublicKey)publicKey;
						if (rsaKey == null && GetPublicKeyBlob().Length > 0)
						{
							Certificate2 rsaCert = new Certificate2(ByteArrayHelper.EncodeText(GetPublicKeyBlob()));
							rsaKey = (RsaPublicKey)(rsaCert.GetPublicKey());
						}
						if (rsaKey != null)
						{
							writer.fG("ssh-rsa");
							writer.fv(rsaKey.Exponent().Mpint());
							writer.fv(rsaKey.Modulus().Mpint());
						}
					}
					else if (GetKeyAlgorithm() == 2)
					{
						DsaPublicKey dsaKey = (DsaPublicKey)publicKey;
						if (dsaKey != null)
						{
							writer.fG("");
							writer.fv(dsaKey.Parameters().P().Mpint());
							writer.fv(dsaKey.Parameters().Q().Mpint());
							writer.fv(dsaKey.Parameters().G().Mpint());
							writer.fv(dsaKey.Y().Mpint());
						}
					}
					else if (GetKeyAlgorithm() == 3)
					{
						EcPublicKey ecKey = (EcPublicKey)publicKey;
						if (ecKey != null)
						{
							SshKeyBlob ecBlob = new SshKeyBlob();
							ecBlob.CurveId = EcCurveHelper.CurveId(ecKey.CurveOid());
							// Each coordinate is stripped of leading zeros and then padded on the
							// left to the blob's coordinate size, so its width does not depend on
							// how the key stored it.
							ecBlob.X = SshKeyBlob.PadLeft(EcCurveHelper.TrimLeadingZeros(ecKey.Point().X()), ecBlob.CoordinateSize());
							ecBlob.Y = SshKeyBlob.PadLeft(EcCurveHelper.TrimLeadingZeros(ecKey.Point().Y()), ecBlob.CoordinateSize());
							string curveName = EcCurveHelper.SshName(ecBlob.CurveId);
							writer.fG("ecdsa-sha2-" + curveName);
							writer.fG(curveName);
							writer.fv(ecBlob.EncodePoint(false));
						}
					}
					else if (GetKeyAlgorithm() == 4)
					{
						EdPublicKey edKey = (EdPublicKey)publicKey;
						if (edKey != null)
						{
							SshKeyBlob edBlob = new SshKeyBlob();
							edBlob.CurveId = edKey.Curve().Id();
							edBlob.EdKey = edKey.Key();
							// Curve id 3 writes the ed25519 type name; every other id writes
							// ed448.
							if (edBlob.CurveId == 3)
							{
								writer.fG("ssh-ed25519");
							}
							else
							{
								writer.fG("ssh-ed448");
							}
							writer.fv(edBlob.EdKey);
						}
					}
				}
				if (writer.S() > 0)
				{
					byte[] blob = writer.K();

					// SHA1 and SHA256 pick their own hash codes; any other name, MD5 included,
					// falls to the default.
					int hashType;
					// hash alg
					if (ByteArrayHelper.AreEqual(algorithm, "SHA1")) hashType = 7;
					else if (ByteArrayHelper.AreEqual(algorithm, "SHA256")) hashType = 15;
					else hashType = 6;
					byte[] hex = ByteArrayHelper.Encode(8, ByteArrayHelper.Encode(hashType, blob));
					// Characters are taken two at a time with a colon between pairs, so ab12cd
					// becomes ab:12:cd with no trailing colon.
					int position = 0;
					while (position < hex.Length)
					{
						fingerprint += ((char)hex[position++]).ToString();
						fingerprint += ((char)hex[position++]).ToString();
						if (position < hex.Length)
						{
							fingerprint += ":";
						}
					}
				}
			}
			catch (ServiceException)
			{
				// Shouldn't be thrown but is in case
			}
			return fingerprint;
		}

		/// <summary>
		/// True only for a key-only entry; a full certificate entry or no entry gives false.
		/// </summary>
		public bool HasKeyMaterial()
		{
			return this.entry != null && this.entry.IsKeyOnly();
		}

		/// <summary>
		/// Parses storeBytes into a fresh container on every call instead of using pfx, and returns
		/// an empty string when the subject selects nothing.
		/// </summary>
		public string GetSubjectCommonName()
		{
			Pkcs12Container container = new Pkcs12Container();
			container.Load(storeBytes, storeName);
			container.Select(subject);

			if (container.SelectedItem() != null) return container.SelectedItem().Bag.Record.Signed.Subject.Name.CommonName.Text;
			return "";
		}

		/// <summary>
		/// Same fresh parse as GetSubjectCommonName, reading the issuer's common name instead.
		/// </summary>
		public string GetIssuerCommonName()
		{
			Pkcs12Container container = new Pkcs12Container();
			container.Load(storeBytes, storeName);
			container.Select(subject);

			if (container.SelectedItem() != null) return container.SelectedItem().Bag.Record.Signed.Issuer.CommonName.Text;
			return "";
		}
		/// <summary>
		/// Off Windows this is true whatever the config says.
		/// </summary>
		public bool UseInternalApi()
		{
			return useInternalApi || !StringUtil.IsWindows;
		}

		public bool IsSmartCard()
		{
			return this.storeType == 20;
		}
		public override object Clone()
		{
			// MemberwiseClone copies references, so the copy shares entry, the extension list and
			// pfx with the original; only the store is recreated.
			Certificate2 copy = (Certificate2)this.MemberwiseClone();
			// The copy opens its own store, so disposing one of them leaves the other's store open.
			if (certStore != null) copy.CreateStore();
			return copy;
		}
		#endregion
	};
}
