/*
 * Holds the settings and working state for creating, importing, exporting, listing and validating
 * X.509 certificates and keys, and runs those operations for an optional listener. Text
 * configuration commands read or change the fields through ProcessCommandAsync, and the async
 * operations then use them as shared state: store type, store content, password, key and signature
 * settings, and custom extensions. Listing operations recreate listOutput, emit one line per item
 * through the Write…Entry helpers (which also raise listener events) and return the collected
 * text. Store access goes through OpenStore or ImportCertificate, which choose a Windows, file,
 * PEM, PKCS#7 or system store from storeType and from whether the system store API is usable, and
 * each store they open is closed in a finally block. Log output is filtered by logLevel.
 */
using System;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Microsoft.Win32;

namespace CloudStorage {

/// <summary>
/// Inherits from CharsetHolder the members this code reads (awa, awh, avz, awr, awo, H()) and the
/// base ProcessCommandAsync, which handles any setting name this class does not match.
/// </summary>
internal sealed class CertificateManager: CharsetHolder {

	/// <summary>
	/// Created only by init_callbacks, so it stays null for instances built with direct set to
	/// true; both store-listing methods pass it to the native store enumeration.
	/// </summary>
	private event nsoftware.Sys.Internal.Public.WinSSL.StoreEnumCallbackDelegate storeEnumCallback;

	/// <summary>
	/// The constructor's ResetDefaults replaces this handle with null, so callers must load,
	/// create, parse or find a certificate before any operation that reads it.
	/// </summary>
	private CertificateHandle certificate = new CertificateHandle();
	/// <summary>
	/// Replaced by the loaded certificate's Extensions() in SetCertificate and read by
	/// CreateCsrAsync; certificate creation uses it only when customExtensions is empty.
	/// </summary>
	private ObjectList2 certExtensions = new ObjectList2();
	/// <summary>
	/// Extensions edited through the CertCustom* settings, and through the usage, alt-name and
	/// extended-usage settings when no certificate is loaded; when not empty they take precedence
	/// over certExtensions for new certificates.
	/// </summary>
	private ObjectList2 customExtensions = new ObjectList2();
	private int keyLength = 2048;
	/// <summary>
	/// The default of 3 is the action GetImportActionName reports as
	/// CERT_STORE_ADD_REPLACE_EXISTING; only Windows store imports pass it on.
	/// </summary>
	private int importCertAction = 3;
	/// <summary>
	/// The value 99 turns off the store-type check that ParseCertificateAsync would otherwise run
	/// through ValidateImportStoreType.
	/// </summary>
	private int importCertStoreType = 99;
	private int keyType = 0;
	private int publicExponent = 0;
	/// <summary>
	/// Going by the branches below: 0 is the Windows user store and 1 the machine store, 2 writes
	/// to the file named by storeContent, 3 keeps the data in storeContent, 11 and 12 use PKCS#7
	/// stores, and 20 uses PKCS#11.
	/// </summary>
	private int storeType = 0;
	private int validityTime = 365;
	private int validityOffset = 0;
	private string certComment = "";
	private string auxiliaryName = "";
	private string hashedPassword = "";
	private string signatureAlgorithm = "SHA256";
	private string publicKeyAlgorithm = "";
	private string password = "";
	private string csp = "Microsoft Base Cryptographic Provider v1.0";
	private bool replaceKey = false;
	/// <summary>
	/// Depending on storeType, holds a store name, a file path, a PKCS#11 identifier or raw
	/// certificate data; ResetDefaults sets it back to "MY".
	/// </summary>
	private byte[] storeContent = StringUtil2.ToRawBytes("MY");
	/// <summary>
	/// Set by SaveCertificateAsync and ExportCertificateAsync and returned as text by the
	/// ExportedCert and SavedCert settings.
	/// </summary>
	private byte[] exportedContent = CharsetHolder.awa;
	private bool encodeExportedCert = false;
	/// <summary>
	/// Semicolon-separated CA bundle paths that ValidateChainAsync tries in order on Unix; paths
	/// whose files do not exist are skipped.
	/// </summary>
	private string caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
	/// <summary>
	/// Null until a listing method creates it, so the Write…Entry helpers may only run during a
	/// listing operation; otherwise WriteLine would be called on null.
	/// </summary>
	private StringWriter listOutput = null;
	/// <summary>
	/// Stays null unless the constructor's sender implements CertificateEventListener; events are
	/// then skipped, but lines are still written to listOutput.
	/// </summary>
	private CertificateEventListener listener = null;
	private string requestSubjectAltNames = "";
	private int requestUsageFlags = 0;
	private string requestExtendedKeyUsage = "";
	/// <summary>
	/// When true, IsSystemStoreAvailable returns false and the file or managed code paths are used
	/// instead of the Windows store API; CreateCertificateAsync forces it on for a while for some
	/// key algorithms.
	/// </summary>
	public bool useInternalSecurityApi = false;
	private string exportFormat = "PFX";
	private string outputFormat = "PEM";
	private bool exportPrivateKey = true;
	private bool jwkExportX5c = false;
	/// <summary>
	/// Keys held by name; the name "CSRKey" is used by the CSRKey setting and CreateCsrAsync, and
	/// CreateKeyAsync clears every key before adding a new one.
	/// </summary>
	private CertificateContainer keys = new CertificateContainer();
	/// <summary>
	/// Messages whose level is above this value are dropped, and store content is logged only at
	/// level 3 or higher.
	/// </summary>
	private int logLevel = 1;
	/// <summary>
	/// When false, the non-Windows chain check searches only store type 0 for a trust anchor.
	/// </summary>
	private bool searchMachineStore = true;
	/// <summary>
	/// Created the first time the PKCS11DllPath setting is used; ResetDefaults closes it but keeps
	/// the reference.
	/// </summary>
	private Pkcs11Provider pkcs11 = null;

	/// <summary>
	/// Static, so every instance shares it; it maps a CA bundle path to its parsed store, and all
	/// access is inside lock(storeCache).
	/// </summary>
	private static Hashtable storeCache = new Hashtable();

	/// <summary>
	/// Pairs a parsed bundle store with the value fileInfo.I() returned when the store was loaded;
	/// ValidateChainAsync reuses the store only while that value has not changed.
	/// </summary>
	private sealed class KeyCacheEntry {
		public SystemCertStore Store;
		public long Timestamp;
	}

	/// <summary>
	/// Every branch that chooses between native Windows calls and the file or managed fallbacks
	/// depends on this result.
	/// </summary>
	internal bool IsSystemStoreAvailable() {
		return CharsetHolder.awh && (!useInternalSecurityApi);
	}

	private void init_callbacks() {
		storeEnumCallback = new nsoftware.Sys.Internal.Public.WinSSL.StoreEnumCallbackDelegate(OnStoreEnumerated);
	}

	/// <summary>
	/// Passes direct as false, so init_callbacks runs and store enumeration has a callback.
	/// </summary>
	internal CertificateManager (object sender, object owner) : this(sender, owner, false) { }
	/// <summary>
	/// The direct flag becomes useInternalSecurityApi and, when true, skips callback creation;
	/// ResetDefaults runs last, so every new instance starts with no certificate, store "MY", an
	/// empty password and key type 1.
	/// </summary>
	internal CertificateManager(object sender, object owner, bool direct) : base(owner) {
		if (sender is CertificateEventListener)
			listener = (CertificateEventListener)sender;

		useInternalSecurityApi = direct;
		if (!direct)
			init_callbacks();

		ResetDefaults();
	}

	internal ObjectList2 GetChainCertificates() { return certExtensions; }
	internal CertificateHandle GetCertificate() { return certificate; }
	/// <summary>
	/// A null handle leaves certExtensions unchanged, so extensions from the previous certificate
	/// remain available to CSR and certificate creation.
	/// </summary>
	internal void SetCertificate(CertificateHandle v) {
		certificate = v;
		if (v != null)
			certExtensions = v.Extensions();
	}
	internal void SetStoreType(int v) {
		storeType = v;
	}
	internal int GetStoreType() {
		return storeType;
	}
	internal void SetStoreContent(byte[] v) {
		// Passes the whole array as the range; a null array throws here from v.Length.
		SetStoreContentRange(v, 0, v.Length);
	}
	internal void SetStoreContentRange(byte[] v, int w, int x) {
		storeContent = StringUtil2.Copy(v, w, x);
	}
	internal byte[] GetStoreContent() {
		return storeContent;
	}
	internal void SetPassword (string v) {
		password = v;
	}
	internal string GetPassword() {
		return password;
	}
	internal int GetValidityTime() {
		return validityTime;
	}
	internal void SetValidityTime(int v) {
		validityTime = v;
	}
	internal int GetKeyLength() {
		return keyLength;
	}
	internal void SetKeyLength(int v) {
		this.keyLength = v;
	}
	internal int GetKeyType() {
		return keyType;
	}
	internal void SetKeyType(int v) {
		// Only 1 and 2 are accepted; ResetDefaults sets 1, and the value goes to CngImportKey and
		// ImportSigned.
		if (v != 2 && v != 1)
			throw new ApiException(202, "KeyType must be either 1 or 2.");
		keyType = v;
	}
	internal string GetCsp() {
		return csp;
	}
	internal void SetCsp(string v) {
		csp = v;
	}
	internal void SetHashedPassword(string v) {
		// Null is treated as an empty string, so the encoding step always gets a value.
		if (v == null)
			v = "";

		hashedPassword = StringUtil2.EncodeToText(8, v);
	}
	internal void SetSignatureAlgorithm(string v) {
		// Null is stored as an empty string; the same rule applies to the public key algorithm
		// below.
		signatureAlgorithm = v != null ? v : "";
	}
	internal string GetSignatureAlgorithm() {
		return signatureAlgorithm;
	}
	internal void SetPublicKeyAlgorithm(string v) {
		publicKeyAlgorithm = v != null ? v : "";
	}
	internal string GetPublicKeyAlgorithm() {
		return publicKeyAlgorithm;
	}
	internal void SetCaCertFilePaths(string v) {
		caCertFilePaths = v;
	}
	internal string GetExportFormat() {
		return exportFormat;
	}
	internal void SetExportFormat(string v) {
		exportFormat = v;
	}
	internal bool GetExportPrivateKey() {
		return exportPrivateKey;
	}
	internal void SetExportPrivateKey(bool v) {
		exportPrivateKey = v;
	}
	internal byte[] GetExportedContent() {
		return exportedContent;
	}
	/// <summary>
	/// Maps "OpenSSHPublicKey" (any case) to "OpenSSH" and returns any other value unchanged;
	/// SaveCertificateAsync uses the result as its export format.
	/// </summary>
	internal string GetOutputFormatName() {
		if (StringUtil2.EqualsIgnoreCase(outputFormat, "OpenSSHPublicKey"))
			return "OpenSSH";
		return outputFormat;
	}

	/// <summary>
	/// Each branch matches one setting name: a query returns the current value as text, and a set
	/// updates state and then returns an empty string. Branches that include IsQuery() in their
	/// condition handle queries only, so setting such a name (for example CertIsGenerated) falls
	/// through to later branches and finally to the base handler.
	/// </summary>
	protected internal override async Task<string> ProcessCommandAsync(CommandRequest coll)
	{
		if (coll.Matches("CertValidityTime")) {
			if (coll.IsQuery()) return GetValidityTime().ToString();
			SetValidityTime(coll.GetInt());
		} else if (coll.Matches("CertValidityOffset")) {
			if (coll.IsQuery()) return validityOffset.ToString();
			this.validityOffset = coll.GetInt();
		} else if (coll.Matches("CertKeyLength")) {
			if (coll.IsQuery()) return GetKeyLength().ToString();
			SetKeyLength(coll.GetInt());
		} else if (coll.Matches("CSP")) {
			if (coll.IsQuery()) return GetCsp();
			SetCsp(coll.GetValue());
		} else if (coll.Matches("CertKeyType")) {
			if (coll.IsQuery()) return GetKeyType().ToString();
			SetKeyType(coll.GetInt());
		} else if (coll.Matches("CertFriendlyName")) {
			// Query only; setting this name matches the branch, does nothing and returns an empty
			// string.
			if (coll.IsQuery()) return (certificate != null) ? certificate.FriendlyName() : "";
		} else if (coll.Matches("CertificateOutputFormat")) {
			if (coll.IsQuery()) return outputFormat;
			outputFormat = coll.GetValue();
		} else if (coll.Matches("ExportFormat")) {
			if (coll.IsQuery()) return exportFormat;
			SetExportFormat(coll.GetValue());
			// Choosing an export format also turns private key export back on.
			exportPrivateKey = true;
		} else if (coll.Matches("CertComment")) {
			if (coll.IsQuery()) return certComment;
			this.certComment = coll.GetValue();
		} else if (coll.Matches("ImportCertAction")) {
			if (coll.IsQuery()) return importCertAction.ToString();
			importCertAction = coll.GetInt();
		} else if (coll.Matches("CertSignatureAlgorithm")) {
			if (coll.IsQuery()) return GetSignatureAlgorithm();
			SetSignatureAlgorithm(coll.GetValue());
		} else if (coll.Matches("CertPublicKeyAlgorithm")) {
			if (coll.IsQuery()) return GetPublicKeyAlgorithm();
			SetPublicKeyAlgorithm(coll.GetValue());
		} else if (coll.Matches("ReplaceKey")) {
			if (coll.IsQuery()) return replaceKey.ToString();
			replaceKey = coll.GetBool();
		} else if (coll.Matches("KeyFormat")) {
			// The value lives on ChainValidator, not in this object's fields, so ResetDefaults
			// does not change it.
			if (coll.IsQuery()) return ChainValidator.PrivateKeyFormat.ToString();
			ChainValidator.PrivateKeyFormat = coll.GetInt();
		} else if (coll.Matches("RequestSubjectAltNames")) {
			if (coll.IsQuery()) return requestSubjectAltNames;
			requestSubjectAltNames = coll.GetValue();
		} else if (coll.Matches("RequestUsageFlags")) {
			if (coll.IsQuery()) return (requestUsageFlags).ToString();
			this.requestUsageFlags = coll.GetInt();
		} else if (coll.Matches("RequestExtendedKeyUsage")) {
			if (coll.IsQuery()) return this.requestExtendedKeyUsage;
			this.requestExtendedKeyUsage = coll.GetValue();
		} else if (coll.Matches("CertUsageFlags")) {
			if (coll.IsQuery()) {
				var usage_bytes = certificate != null ? certificate.ExtensionValue("2.5.29.15") : GetExtension("2.5.29.15");
				return ChainValidator.KeyUsageFlagsOf(usage_bytes).ToString();
			}

			// Makes the certificate writable only for this change; the finally block restores the
			// earlier state even when SetKeyUsage throws.
			if (certificate != null) {
				var state = certificate.IsWritable();
				try {
					certificate.SetWritable(true);
					certificate.SetKeyUsage(coll.GetInt());
				} finally {
					certificate.SetWritable(state);
				}
			} else {
				byte[] smime;
				// Zero removes the key usage entry from customExtensions through
				// SetExtension(null); any other value is written as two big-endian bytes inside a
				// DER encoding.
				if (coll.GetInt() == 0) {
					smime = null;
				} else {
					var writer = new DerEncoder();
					writer.Flags = StringUtil2.ToBigEndian(coll.GetInt(), 2);
					smime = writer.Encode();
				}
				SetExtension("2.5.29.15", smime);
			}
		} else if (coll.Matches("CertUsage")) {
			// Gives the same extension as CertUsageFlags, but as names derived from the flag
			// value.
			if (coll.IsQuery()) {
				var usage_bytes = this.certificate != null ? this.certificate.ExtensionValue("2.5.29.15") : this.GetExtension("2.5.29.15");
				return ChainValidator.KeyUsageNamesOf(ChainValidator.KeyUsageFlagsOf(usage_bytes));
			}

			if (this.certificate != null) {
				var state = this.certificate.IsWritable();
				try {
					this.certificate.SetWritable(true);
					this.certificate.SetKeyUsageNames(coll.GetValue());
				} finally {
					this.certificate.SetWritable(state);
				}
			} else {
				// With no certificate loaded, the value is read with GetInt and stored just as
				// CertUsageFlags does.
				byte[] smime;
				if (coll.GetInt() == 0) {
					smime = null;
				} else {
					var writer = new DerEncoder();
					writer.Flags = StringUtil2.ToBigEndian(coll.GetInt(), 2);
					smime = writer.Encode();
				}
				this.SetExtension("2.5.29.15", smime);
			}
		} else if (coll.Matches("SubjectAltNames") || coll.Matches("CertSubjectAltNames")) {
			if (coll.IsQuery()) {
				byte[] v = certificate != null ? certificate.ExtensionValue("2.5.29.17") : GetExtension("2.5.29.17");
				return (v == null) ? "" : ChainValidator.SubjectAltNameText(v);
			}
			else {
				if (certificate != null) {
					var state = certificate.IsWritable();
					try {
						certificate.SetWritable(true);
						certificate.SetSubjectAltNames(coll.GetValue());
					} finally {
						certificate.SetWritable(state);
					}
				} else {
					// An empty value removes the extension from customExtensions; otherwise the
					// text is encoded into the extension's value bytes.
					byte[] smime = StringUtil2.IsNullOrEmpty(coll.GetValue()) ? null : ChainValidator.SubjectAltNameExtension(coll.GetValue()).Value();
					SetExtension("2.5.29.17", smime);
				}
			}
		} else if (coll.Matches("CertExtendedKeyUsage")) {
			if (coll.IsQuery()) {
				byte[] data = certificate != null ? certificate.ExtensionValue("2.5.29.37") : GetExtension("2.5.29.37");
				return ChainValidator.ExtendedKeyUsageText(data);
			}

			if (certificate != null) {
				var state = certificate.IsWritable();
				try {
					certificate.SetWritable(true);
					certificate.SetExtendedKeyUsage(coll.GetValue());
				} finally {
					certificate.SetWritable(state);
				}
			} else {
				byte[] smime = StringUtil2.IsNullOrEmpty(coll.GetValue()) ? null : ChainValidator.EncodeExtendedKeyUsage(coll.GetValue());
				SetExtension("2.5.29.37", smime);
			}
		} else if (coll.Matches("CertIsGenerated") && coll.IsQuery()) {
			// True only when a certificate is loaded and has a private key.
			return ((certificate != null) && (certificate.HasPrivateKey())).ToString();
		} else if (coll.Matches("ExportedCert")) {
			return StringUtil2.GetString(StringUtil2.HasBinary(exportedContent) ? StringUtil2.Encode(8, exportedContent) : exportedContent);
		} else if (coll.Matches("SavedCert") && coll.IsQuery()) {
			return StringUtil2.GetString(StringUtil2.HasBinary(exportedContent) ? StringUtil2.Encode(8, exportedContent) : exportedContent);
		} else if (coll.Matches("JWKAlgorithm")) {
			// JWK values are stored in the certificate's attribute table under keys such as
			// "JWK_2_alg"; setting any of these requires a loaded certificate, or error 202 is
			// raised.
			if (coll.IsQuery()) return certificate == null ? "" : (string)CollectionUtil.Lookup(certificate.Attributes(), "JWK_2_alg");

			if (certificate == null)
				throw new ApiException(202, "Cert must be set before attempting to set this configuration setting.");

			CollectionUtil.Store(certificate.Attributes(), "JWK_2_alg", coll.GetValue());
		} else if (coll.Matches("JWKKeyId")) {
			if (coll.IsQuery()) return certificate == null ? "" : (string)CollectionUtil.Lookup(certificate.Attributes(), "JWK_2_kid");

			if (certificate == null)
				throw new ApiException(202, "Cert must be set before attempting to set this configuration setting.");

			CollectionUtil.Store(certificate.Attributes(), "JWK_2_kid", coll.GetValue());
		} else if (coll.Matches("JWKKeyOps")) {
			if (coll.IsQuery()) return certificate == null ? "" : (string)CollectionUtil.Lookup(certificate.Attributes(), "JWK_1_key_ops");

			if (certificate == null)
				throw new ApiException(202, "Cert must be set before attempting to set this configuration setting.");

			CollectionUtil.Store(certificate.Attributes(), "JWK_1_key_ops", coll.GetValue());
		} else if (coll.Matches("JWKUse")) {
			if (coll.IsQuery()) return certificate == null ? "" : (string)CollectionUtil.Lookup(certificate.Attributes(), "JWK_2_use");

			if (certificate == null)
				throw new ApiException(202, "Cert must be set before attempting to set this configuration setting.");

			CollectionUtil.Store(certificate.Attributes(), "JWK_2_use", coll.GetValue());
		} else if (coll.Matches("JWKExportX5C")) {
			// Read only by JWK export in ExportCertificateAsync.
			if (coll.IsQuery()) return Convert.ToString(jwkExportX5c);
			this.jwkExportX5c = coll.GetBool();
		} else if (coll.Matches("CACertFilePaths")) {
			if (coll.IsQuery()) return caCertFilePaths;
			caCertFilePaths = coll.GetValue();
		} else if (coll.Matches("ImportCertFormat") && coll.IsQuery()) {
			// Querying this name always returns an empty string.
			return "";
		} else if (coll.Matches("CSRKey")) {
			// The query returns the stored key's text, or an empty string. A set parses PEM, wraps
			// parse errors as code 202, rejects keys that have no private part, and removes any
			// earlier CSRKey so only one key has that name.
			if (coll.IsQuery()) {
				var key = keys.KeyNamed("CSRKey");
				return (key == null) ? "" : ChainValidator.KeyText(key);
			}

			var pk = new PrivateKeyInfo();
			try {
				ChainValidator.ReadPemKey(pk, coll.GetValue());
			} catch (Exception ex) {
				throw new ApiException(202, "Invalid key: " + ApiException.ErrorMessage(ex));
			}

			if (!pk.HasPrivatePart())
				throw new ApiException(202, "Invalid key. Private key is required.");

			keys.RemoveKeys("CSRKey");
			pk.SetName("CSRKey");
			keys.AddKey(pk);
		} else if (coll.Matches("CreatedKey") && coll.IsQuery()) {
			// Returns the private key PEM and then the public key PEM of the last key in keys,
			// joined by CRLF, or an empty string when there are no keys.
			if (!keys.HasKeys()) return "";
			return ChainValidator.PrivateKeyPem(keys.LastKey(), "") + "\r\n" + ChainValidator.PublicKeyPem(keys.LastKey());
		} else if (coll.Matches("LogLevel")) {
			if (coll.IsQuery()) return logLevel.ToString();
			this.logLevel = coll.GetInt();
		} else if (coll.Matches("EncodeExportedCert")) {
			if (coll.IsQuery()) return encodeExportedCert.ToString();
			this.encodeExportedCert = coll.GetBool();
		} else if (coll.Matches("ImportCertStoreType")) {
			if (coll.IsQuery()) return importCertStoreType.ToString();
			importCertStoreType = coll.GetInt();
		} else if (coll.Matches("CertCustomExtensionCount")) {
			// Clears the list and adds that many empty extensions, which the Critical, OID and
			// Value settings then fill by index; zero or a negative count leaves the list empty.
			if (coll.IsQuery()) return customExtensions.GetCount().ToString();
			int count;
			customExtensions.Clear();
			for (count = 0; count < coll.GetInt(); count++)
				customExtensions.Add(new CustomExtension());
		} else if (coll.Matches("CertCustomExtensionCritical")) {
			// An index at or past the count raises error 202; the OID and Value settings below do
			// the same check.
			if (coll.GetIndex() >= customExtensions.GetCount())
				throw new ApiException(202, "Index out of Extensions boundary");

			var wE = (CustomExtension)customExtensions.ItemAt(coll.GetIndex());
			if (coll.IsQuery()) return wE.Critical().ToString();
			wE.ChangeCritical(coll.GetBool());
		} else if (coll.Matches("CertCustomExtensionOID")) {
			if (coll.GetIndex() >= customExtensions.GetCount())
				throw new ApiException(202, "Index out of Extensions boundary");

			var wE = (CustomExtension)customExtensions.ItemAt(coll.GetIndex());
			if (coll.IsQuery()) return wE.Oid();
			wE.SetOid(coll.GetValue());
		} else if (coll.Matches("CertCustomExtensionValue")) {
			if (coll.GetIndex() >= customExtensions.GetCount())
				throw new ApiException(202, "Index out of Extensions boundary");

			CustomExtension wE = (CustomExtension)customExtensions.ItemAt(coll.GetIndex());
			// Values go in and out as hex text and are stored as raw bytes.
			if (coll.IsQuery()) return StringUtil2.HexString(wE.Value());
			wE.ChangeValue(StringUtil2.FromHex(coll.GetValue()));
		} else if (coll.Matches("X509Algorithm") && coll.IsQuery()) {
			// With no certificate loaded, the query falls through to the final empty return.
			if (certificate != null)
				return certificate.KeyThumbprint();
		} else if (coll.Matches("X509SignatureAlgorithm") && coll.IsQuery()) {
			if (certificate != null)
				return certificate.KeyAlgorithm();
		} else if (coll.Matches("SearchMachineStore")) {
			if (coll.IsQuery()) return Convert.ToString(searchMachineStore);
			searchMachineStore = coll.GetBool();
		} else if (coll.Matches("PKCS11DllPath")) {
			// Querying or setting this name creates the provider on first use, with awr as its
			// owner argument.
			if (pkcs11 == null)
				pkcs11 = new Pkcs11Provider(null, this.awr);

			if (coll.IsQuery()) return pkcs11.LibraryPath();
			pkcs11.SetLibraryPath(coll.GetValue());
		} else if (coll.Matches("PKCS11CheckSlotEvent")) {
			// Returns an empty string until PKCS11DllPath has created the provider.
			if (pkcs11 == null) return "";
			return pkcs11.SlotEventOccurred().ToString();
		} else if (coll.Matches("PKCS11ListSlots")) {
			if (pkcs11 == null) return "";
			pkcs11.ReadSlots();
			string result = "";
			{
				List<Equipment> _items = pkcs11.Slots();
				var _len = _items.Count;
				for (var _idx = 0; _idx < _len; _idx++)
				{ Equipment item = _items[_idx];
					// Each slot becomes one CRLF-terminated line of seven semicolon-separated
					// fields.
					result += item.Number + ";" + item.Code + ";" + item.Owner + ";" + item.IsActive + ";" + item.Model + ";" + item.Location + ";" + item.SerialNumber + "\r\n";
				}
			}
			return result;
		} else if (coll.Matches("PKCS11ParseStore")) {
			// Expects "hex;text": the hex part is decoded into the handle's store content for
			// store type 20, and the reply is "path;slotId" read from the handle's attributes.
			// Input without a semicolon fails when parts[1] is read.
			string input = coll.GetValue();
			var parts = StringUtil2.Split(input, ";");
			var certs = new CertificateHandle(20, StringUtil2.FromHex(parts[0]), parts[1], "*");
			string resultPath = (string)CollectionUtil.Lookup(certs.Attributes(), "PKCS11_DLL_PATH");
			int resultId = (int)CollectionUtil.Lookup(certs.Attributes(), "PKCS11_SLOT_ID");
			return resultPath + ";" + resultId;
		} else {
			// Any name not matched above is handled by CharsetHolder.
			string resval = await base.ProcessCommandAsync(coll);
			return resval;
		}
		return "";
	}

	/// <summary>
	/// Goes through SetCertificate so that certExtensions follows the new certificate.
	/// </summary>
	internal async Task LoadCertificateAsync(string sa) {
		SetCertificate(new CertificateHandle(sa));
	}

	/// <summary>
	/// Exports the loaded certificate in the format from GetOutputFormatName, without the private
	/// key and with an empty password. P7B is taken directly from the certificate, and JWK adds the
	/// certificate's attributes. If sa is not empty, the bytes are also written to that file.
	/// </summary>
	internal async Task SaveCertificateAsync(string sa) {
		if (certificate == null)
			throw new ApiException(272, "A certificate must be specified prior to this operation.");

		string ext = GetOutputFormatName();

		Hashtable ht = new Hashtable();
		if (StringUtil2.EqualsIgnoreCase("JWK", ext))
			ht.Add("CertAttrs", certificate.Attributes());

		if (certComment.Length > 0)
			ht.Add("Comment", certComment);

		try {
			if (StringUtil2.EqualsIgnoreCase("P7B", ext))
				exportedContent = certificate.Pkcs7();
			else
				exportedContent = ChainValidator.Export(certificate.Container(), ext, false, "", ht);

		}
		catch (ApiException ex) {
			// Error 292 from the exporter becomes error 202, naming the configured output format
			// as unsupported.
			if (ex.GetCode() == 292) {
				string msg = string.Format("CertificateOutputFormat \"{0}\" not supported.", outputFormat);
				throw new ApiException(202, msg);
			}

			throw ex;
		}

		if (!StringUtil2.IsNullOrEmpty(sa)) {
			CertFileStream ipworksssl = null;
			try {
				ipworksssl = new CertFileStream(sa);
				await ipworksssl.WriteAsync(exportedContent, 0, exportedContent.Length);
			}
			catch (ApiException) {
				// A null stream means the constructor failed, reported as 303; a failed write is
				// reported as 305.
				if (ipworksssl == null)
					throw new ApiException(303, "Cannot open certificate file.");
				else
					throw new ApiException(305, "Cannot read from certificate file.");
			}
			finally {
				if (ipworksssl != null)
					ipworksssl.CloseStream();
			}
		}
	}

	internal async Task CreateCertificateAsync(string sa, int j) {
		// The current flag is saved and restored in the finally block, so forcing the internal API
		// for one call does not change the setting for later calls.
		bool sv_leave_open = useInternalSecurityApi;
		string algorithm = publicKeyAlgorithm.ToUpper();

		// ED25519, ED448 and any ECDSA_ algorithm always take the internal security API path.
		if (algorithm.Equals("ED25519") ||
			algorithm.Equals("ED448") ||
			algorithm.StartsWith("ECDSA_", StringComparison.Ordinal)) {
			useInternalSecurityApi = true;
		}

		try {
			LogInfo("Creating certificate:" +
						"\n\tSubject: " + sa +
						"\n\tSerial Number: " + j +
						"\n\tValidity Offset: " + validityOffset +
						"\n\tValidity Time: " + validityTime +
						"\n\tIssuer: null" +
						"\n\tCSP: " + csp +
						"\n\tKey Length: " + keyLength +
						"\n\tSignature Algorithm: " + signatureAlgorithm +
						"\n\tPublic Key Algorithm: " + publicKeyAlgorithm);
			if (storeType == 0 || storeType == 1 || storeType == 2 || storeType == 3) {
				LogInfo("Creating PFX certificate and setting it to the Certificate property.");
				// Creates a self-signed certificate (the issuer is null). When a certificate is
				// loaded its private key is reused; extensions come from customExtensions when it
				// is not empty, otherwise from certExtensions.
				byte[] certData = ChainValidator.CreateCertificate(sa, j, password, validityOffset, validityTime, null, (certificate == null) ? null : certificate.PrivateKey(), (customExtensions.GetCount() > 0) ? customExtensions : GetChainCertificates(), keyLength, signatureAlgorithm, publicKeyAlgorithm);
				// Types 0 and 1 import the result into the Windows store, type 2 writes it to the
				// file named by storeContent, and type 3 replaces storeContent with the data so
				// the handle below is built from it.
				if (storeType == 1 || storeType == 0) {
					LogInfo("Adding newly created certificate into Windows " + ((storeType == 1) ? "machine" : "user") + " store.");

					var pfx = new CertificateContainer();
					pfx.Load(certData, password);
					ImportCertificate(pfx, password, sa);
				}
				else if (storeType == 2) {
					var pem = new CertFileStream(StringUtil2.RawString(storeContent));
					pem.Write(certData);
					pem.CloseStream();
				}
				else
					storeContent = StringUtil2.CopyAll(certData);
			}
			else
				throw new ApiException(702, "Functionality not available");

			LogInfo("Successfully created certificate, setting it to the Certificate property.");
			LogStoreContent(storeContent, "Created certificate content");
			// Passes the flag's current value, which may be the forced true, because the finally
			// block restores it only after this handle is built.
			String winopts = "UseInternalSecurityAPI=" + useInternalSecurityApi;
			// For store types 0 to 2, storeContent still names the store or file, so the new
			// handle is looked up again by subject sa.
			SetCertificate(new CertificateHandle(storeType, storeContent, password, sa, winopts));
		}
		finally {
			useInternalSecurityApi = sv_leave_open;
		}
	}

	/// <summary>
	/// Issues a certificate signed by the currently loaded certificate, which must already be set
	/// before this is called; it reads certificate.SubjectName() while logging. Only the Windows user (0)
	/// and machine (1) stores are supported.
	/// </summary>
	internal async Task IssueCertificateAsync(string sa, int j) {
		LogInfo("Issuing a certificate:" +
					"\n\tSubject: " + sa +
					"\n\tSerial Number: " + j +
					"\n\tValidity Offset: " + validityOffset +
					"\n\tValidity Time: " + validityTime +
					"\n\tIssuer Subject: " + certificate.SubjectName() +
					"\n\tCSP: " + csp +
					"\n\tKey Length: " + keyLength +
					"\n\tSignature Algorithm: " + signatureAlgorithm);
		if (storeType == 0 || storeType == 1) {
			LogInfo("Issuing certificate and setting it to the Certificate property.");
			// The loaded certificate is the issuer and its private key signs; extensions are
			// chosen as in CreateCertificateAsync.
			byte[] certData = ChainValidator.CreateCertificate(sa, j, password, validityOffset, validityTime, certificate, certificate.PrivateKey(), (customExtensions.GetCount() > 0) ? customExtensions : GetChainCertificates(), keyLength, signatureAlgorithm, publicKeyAlgorithm);

			LogInfo("Adding newly issued certificate into Windows " + ((storeType == 1) ? "machine" : "user") + " store.");

			var pfx = new CertificateContainer();
			pfx.Load(certData, password);
			ImportCertificate(pfx, password, sa);
		}
		else
			throw new ApiException(702, "Functionality not available");

		LogInfo("Issued the certificate successfully, setting it to the Certificate property.");
		// Unlike CreateCertificateAsync, this handle gets no UseInternalSecurityAPI option.
		SetCertificate(new CertificateHandle(storeType, storeContent, password, sa));
	}

	internal async Task ReleaseCertificateAsync() {
		if (certificate == null)
			throw new ApiException(272, "A certificate must be specified prior to this operation.");

		// Closes the certificate's store before dropping it; certExtensions keeps its last value
		// because SetCertificate(null) does not touch it.
		certificate.CloseStore();
		SetCertificate(null);
	}

	internal async Task ParseCertificateAsync(string sa, string sb, string sc) {
		// sa is certificate data as text, sb its password and sc the subject used to select an
		// entry; the password is logged only as asterisks.
		LogInfo("Parsing the input certificate. (data: " + sa
					+ ", password: " + (string.IsNullOrEmpty(sb) ? "" : "********")
					+ ", subject: " + sc + ")");
		LogStoreContent(StringUtil2.GetBytes(sa), "Input certificate");
		CertificateContainer pfx = new CertificateContainer();
		try {
			pfx.Load(StringUtil2.GetBytes(sa), sb);
			pfx.Select(sc);
		} finally {
			// The container description is logged in the finally block, so it appears even when
			// loading or selecting fails.
			LogInfo(pfx.Describe());
		}

		if (importCertStoreType != 99)
			ValidateImportStoreType(importCertStoreType, pfx.StoreType());

		// The parsed certificate is imported into the store chosen by storeType, which must be 0
		// or 1.
		ImportCertificate(pfx, sb, sc);
	}

	/// <summary>
	/// Expected types 0 and 1 accept any actual type. The listed single types need an exact match,
	/// 6/8/13 and 7/9/10 form groups whose members accept each other, and unlisted expected values
	/// pass. For example, expected 8 with actual 13 passes, while expected 2 with actual 3 throws
	/// 271.
	/// </summary>
	private void ValidateImportStoreType(int expected, int actual) {
		if (expected == 0 || expected == 1)
			return;

		ApiException error = new ApiException(271, "Cannot open certificate store: invalid CertStoreType(expected: " + ChainValidator.StoreTypeName(expected) + ", actual: " + ChainValidator.StoreTypeName(actual) + ")");
		switch (expected) {
		case 2:
		case 3:
		case 11:
		case 12:
		case 14:
		case 15:
		case 16:
		case 17:
		case 18:
		case 19:
			if (actual != expected)
				throw error;
			break;
		case 6:
		case 8:
		case 13:
			if (actual != 6 && actual != 8 && actual != 13)
				throw error;
			break;
		case 7:
		case 9:
		case 10:
			if (actual != 7 && actual != 9 && actual != 10)
				throw error;
			break;
		}
	}

	private void ImportCertificate(CertificateContainer container, string certPassword, string subject) {
		// Only the Windows user (0) and machine (1) store types can receive imports; every other
		// type raises error 282.
		if (storeType != 1 && storeType != 0) {
			string msg = "Cannot import certificates into a " + ChainValidator.StoreTypeName(storeType) + " store.";
			throw new ApiException(282, msg);
		}

		LogInfo("Importing the certificate into Windows " + (storeType == 1 ? "machine" : "user") + " store.");
		LogInfo("Import Certificate Action: " + importCertAction.ToString() + " (" + GetImportActionName(importCertAction) + ")");
		// The system store path passes importCertAction and picks an import call by container
		// kind, testing PFX first, then PEM with key, then certificate only. The file-store path
		// has no action, and imports the key-bearing data for PFX and the encoded certificate
		// otherwise.
		if (IsSystemStoreAvailable()) {
			WindowsCertStore store = new WindowsCertStore();
			// The store is opened with this object's password, while certPassword is used only for
			// the imported content.
			store.OpenStore(storeType, storeContent, password);
			try {
				if (container.IsPfx())
					store.ImportPfx(container.PfxData(), subject, certPassword, importCertAction);
				else if (container.IsPemWithKey())
					store.ImportPem(container.DataWithKey(), subject, importCertAction);
				else if (container.IsCertificateOnly())
					store.ImportEncoded(container.Encoded(), importCertAction);
				else
					throw new ApiException(271, "Cannot import certificate of type (" + ChainValidator.StoreTypeName(container.StoreType()) + ") to the Windows certificate store.");
			} finally {
				store.CloseStore();
			}
		}
		else {
			FileCertStore store = new FileCertStore();
			store.OpenStore(storeType, storeContent, password);
			try {
				if (container.IsPfx())
					store.Import(container.DataWithKey(), certPassword, subject);
				else if (container.IsPemWithKey() || container.IsCertificateOnly())
					store.Import(container.Encoded(), certPassword, subject);
				else
					throw new ApiException(271, "Cannot import certificate of type (" + ChainValidator.StoreTypeName(container.StoreType()) + ") to the Windows certificate store.");
			} finally {
				store.CloseStore();
			}
		}
	}

	internal async Task ExportCertificateAsync(string sa, string sb) {
		if (certificate == null)
			throw new ApiException(272, "A certificate must be specified prior to this operation.");

		// The format and key flag are read into locals once, so the whole export uses the same
		// values.
		var _exportFormat = exportFormat;

		var exportKey = exportPrivateKey;
		var exportCertificate = certificate.Container();

		LogInfo("Exporting certificate: " +
					"\n\tExport Format: " + _exportFormat +
					"\n\tExport Private Key: " + exportKey.ToString() +
					"\n\tPFXFile: " + sa +
					"\n\tPassword: " + (string.IsNullOrEmpty(sb) ? "" : "********") +
					"\n\tCurrent Certificate Type: " + ChainValidator.StoreTypeName(exportCertificate.StoreType()));
		// A PFX-backed certificate exported as PFX or PKCS12 with its key is taken straight from
		// its store through ExportToPfx; every other case goes through ChainValidator.Export.
		if (exportCertificate.IsPfx() && exportKey && (StringUtil2.EqualsIgnoreCase("PFX", _exportFormat) || StringUtil2.EqualsIgnoreCase("PKCS12", _exportFormat)))
			exportedContent = ExportToPfx(sb);
		else {
			Hashtable ht = new Hashtable();
			if (StringUtil2.EqualsIgnoreCase("JWK", _exportFormat)) {
				// Builds a JSON array text of base64 certificates, for example ["MIIB…", "MIIC…"]
				// for a two-certificate chain, and stores it as attribute JWK_6_x5c. It stays on
				// the certificate, so later JWK exports include it even after this flag is
				// cleared.
				if (jwkExportX5c == true) {
					CertificateHandle[] certChain = certificate.StoreCertificates();
					if (certChain != null && certChain.Length > 0) {
						string json_x5c = "[";
						for (int cc_indx = 0; cc_indx < certChain.Length; cc_indx++) {
							// Per RFC 7517/7515, each certificate in the array
							// MUST be represented as a base64 encoded string.
							if (cc_indx > 0)
								json_x5c += ", ";

							string base64EncodedCertificate = StringUtil2.GetString(StringUtil2.Base64Lines(certChain[cc_indx].Encoded(), false));

							json_x5c += "\"" + base64EncodedCertificate + "\"";
						}
						json_x5c += "]";

						CollectionUtil.Store(certificate.Attributes(), "JWK_6_x5c", json_x5c);
					}
				}

				String result = "";
				IEnumerator _items = CollectionUtil.KeysOrItems(certificate.Attributes());
				while (_items.MoveNext()) {
					// Every attribute key must be at least six characters long: the prefix is cut
					// off for logging, so "JWK_2_alg" is logged as "alg".
					String txt = ((string)_items.Current).Substring(6);
					result += "\n\t" + txt + ": " + CollectionUtil.Lookup(certificate.Attributes(), _items.Current)?.ToString();
				}
				if (result.Length > 0)
					LogInfo(result);

				CollectionUtil.Store(ht, "CertAttrs", certificate.Attributes());
			}
			if (certComment.Length > 0) {
				LogInfo("\n\tComment: " + certComment);
				CollectionUtil.Store(ht, "Comment", certComment);
			}
			// PFX and PKCS12 exports also pass the certificate's subject name to the exporter as
			// an option.
			if (StringUtil2.EqualsIgnoreCase("PFX", _exportFormat) || StringUtil2.EqualsIgnoreCase("PKCS12", _exportFormat))
				CollectionUtil.Store(ht, "FakeCertSubject", certificate.SubjectName());

			exportedContent = ChainValidator.Export(exportCertificate, _exportFormat, exportKey, sb, ht);
		}
		LogInfo("Successfully exported certificate.");
		LogStoreContent(exportedContent, "Exported certificate content");
		// Only P7B (wrapped as PEM with a PKCS7 label) and PFX/PKCS12 (base64) are re-encoded;
		// other formats are left unchanged.
		if (encodeExportedCert) {
			if (StringUtil2.EqualsIgnoreCase(_exportFormat, "P7B") || StringUtil2.EqualsIgnoreCase(_exportFormat, "PKCS12") || StringUtil2.EqualsIgnoreCase(_exportFormat, "PFX"))
				LogInfo("Encoding the exported certificate data in Base64 format.");

			if (StringUtil2.EqualsIgnoreCase(_exportFormat, "P7B"))
				exportedContent = StringUtil2.DerToPem(exportedContent, "PKCS7");
			else if (StringUtil2.EqualsIgnoreCase(_exportFormat, "PFX") || StringUtil2.EqualsIgnoreCase(_exportFormat, "PKCS12"))
				exportedContent = StringUtil2.Base64Bytes(exportedContent);
		}

		try {
			// The file is written only when sa is not empty, and FileMode.Create replaces an
			// existing file. exportedContent is already set before the write, so it holds the
			// export even when error 288 is raised.
			if (!StringUtil2.IsNullOrEmpty(sa)) {
				LogInfo("Writing exported certificate data to file: " + sa + ".");
				using (FileStream f = new FileStream(sa, FileMode.Create, FileAccess.Write, FileShare.None))
					await f.WriteAsync(exportedContent, 0, exportedContent.Length);
			}
		}
		catch (Exception ex) {
			throw new ApiException(288, "Cannot export certificate: " + ApiException.ErrorMessage(ex));
		}
	}

	internal async Task CreateKeyAsync(string sa) {
		// An existing key of that name causes an error unless ReplaceKey is set.
		if (nsoftware.Sys.Internal.Public.CertLib.CngKeyExists(sa) && !replaceKey)
			throw new ApiException(221, "Could not generate key: A key with that name already exists.");

		keys.ClearKeys();

		try {
			string type = StringUtil2.IsNullOrEmpty(publicKeyAlgorithm) ? "RSA" : publicKeyAlgorithm;
			// The algorithm defaults to RSA, but a CSP name containing "DSS" always forces DSA.
			PrivateKeyInfo pk = ChainValidator.NewKey(csp.Contains("DSS") ? "DSA" : type, keyLength);
			if (!pk.IsRsa()) {
				string blob = ChainValidator.PrivateKeyPem(pk, "");

				// The flags add 128 when replaceKey is set and 32 for store type 1, so replacing a
				// key in the machine store gives 160. Only non-RSA keys are imported; RSA keys are
				// kept only in keys.
				uint dwflags = (uint)((replaceKey ? 128 : 0) | (storeType == 1 ? 32 : 0));
				nsoftware.Sys.Internal.Public.CertLib.CngImportKey(sa, ChainValidator.PemDecode(blob, "PRIVATE KEY"), dwflags, keyType);
			}

			pk.SetName(sa);
			keys.AddKey(pk);
		}
		catch (Exception ex) {
			throw new ApiException(202, "Key creation failed: " + ApiException.ErrorMessage(ex));
		}
	}

	internal async Task DeleteKeysetAsync(string sa) {
		// ProviderType takes the name by reference, so curve_name may differ from csp after this
		// call and is the name used from here on.
		string curve_name = csp;
		uint dwFlags = CryptoProviderHandle.ProviderType(ref curve_name);

		if (IsSystemStoreAvailable()) {
			IntPtr hProv = IntPtr.Zero;
			try {
				// If the native call fails for container sa, a CNG key with the same name is
				// deleted instead (flag 32 for the machine store); only if that also fails is
				// error 221 raised.
				if (!nsoftware.Sys.Internal.Public.WinSSL.CryptAcquireContext(ref hProv, sa, curve_name, dwFlags, 16u)) {
					try {
						nsoftware.Sys.Internal.Public.CertLib.CngDeleteKey(sa, (uint)(storeType == 1 ? 32 : 0));
						// hProv is still zero here, so the finally block has nothing to release.
						return;
					} catch {}
					throw new ApiException(221, "Could not delete keyset.");
				}
			} finally {
				if (hProv != IntPtr.Zero)
					nsoftware.Sys.Internal.Public.WinSSL.CryptReleaseContext(hProv, 0u);
			}
		}
		else {
			// Setting PersistKeyInCsp to false and then calling Clear removes the named container
			// from the provider, which is how the managed path deletes it.
			var provider = new RSACryptoServiceProvider(
				new CspParameters((int)dwFlags, curve_name, sa));
			provider.PersistKeyInCsp = false;
			provider.Clear();
		}
	}

	internal async Task<string> CreateCsrAsync(string subject, string keyName) {
		try {
			ObjectList2 attributes = new ObjectList2();
			ExtensionBuilder extensions = null;
			// Entries are added in this order: certExtensions, subject alt names, key usage,
			// extended key usage. The outer builder is created only when the first entry arrives,
			// so a request with no extensions gets no attribute.
			for (int i = 0; i < certExtensions.GetCount(); i++) {
				CustomExtension extension = (CustomExtension)certExtensions[i];
				ExtensionBuilder entry = new ExtensionBuilder();
				entry.OpenEntry();
				entry.WriteOid(extension.Oid());
				entry.WriteOctetString(extension.Value());
				if (extensions == null) {
					extensions = new ExtensionBuilder();
					extensions.OpenEntry();
				}
				extensions.WriteBuilder(entry);
			}

			if (!StringUtil2.IsNullOrEmpty(requestSubjectAltNames)) {
				CertificateExtension altNames = ChainValidator.SubjectAltNameExtension(requestSubjectAltNames);
				ExtensionBuilder entry = new ExtensionBuilder();
				entry.OpenEntry();
				entry.WriteOid("2.5.29.17");
				entry.WriteOctetString(altNames.Value());
				if (extensions == null) {
					extensions = new ExtensionBuilder();
					extensions.OpenEntry();
				}
				extensions.WriteBuilder(entry);
			}

			// Only positive flags are added, encoded in two bytes in the same way as the
			// CertUsageFlags setting.
			if (requestUsageFlags > 0) {
				DerEncoder writer = new DerEncoder();
				writer.Flags = StringUtil2.ToBigEndian(requestUsageFlags, 2);
				ExtensionBuilder entry = new ExtensionBuilder();
				entry.OpenEntry();
				entry.WriteOid("2.5.29.15");
				entry.WriteOctetString(writer.Encode());
				if (extensions == null) {
					extensions = new ExtensionBuilder();
					extensions.OpenEntry();
				}
				extensions.WriteBuilder(entry);
			}

			if (!StringUtil2.IsNullOrEmpty(requestExtendedKeyUsage)) {
				ExtensionBuilder entry = new ExtensionBuilder();
				entry.OpenEntry();
				entry.WriteOid("2.5.29.37");
				entry.WriteOctetString(ChainValidator.EncodeExtendedKeyUsage(requestExtendedKeyUsage));
				if (extensions == null) {
					extensions = new ExtensionBuilder();
					extensions.OpenEntry();
				}
				extensions.WriteBuilder(entry);
			}

			if (extensions != null) {
				CsrRequestAttribute attribute = new CsrRequestAttribute();
				CsrAttributeSet attributeSet = new CsrAttributeSet();
				attributeSet.SetValue(extensions.ToArray());
				// The extensions are wrapped as a PKCS#9 extension request attribute, the usual
				// carrier for extensions in a certificate request.
				attribute.Type.Oid = "1.2.840.113549.1.9.14";
				attribute.Values.Add(attributeSet);
				attributes.Add(attribute);
			}

			PrivateKeyInfo key = keys.KeyNamed("CSRKey");
			if (key != null)
				LogInfo("Using private key specified by the CSRKey setting.");

			// Without a CSRKey, an existing CNG key named keyName is exported and used; failing
			// that, a new key is generated. That new key is not added to keys, so this object does
			// not keep it.
			if (key == null) {
				if (nsoftware.Sys.Internal.Public.CertLib.CngKeyExists(keyName)) {
					key = new PrivateKeyInfo();
					byte[] keyBlob = nsoftware.Sys.Internal.Public.CertLib.CngExportKey(keyName);
					ChainValidator.ReadKey(key, keyBlob, false, false, "");
				}
				else {
					string type = StringUtil2.IsNullOrEmpty(publicKeyAlgorithm) ? "RSA" : publicKeyAlgorithm;
					key = ChainValidator.NewKey(csp.Contains("DSS") ? "DSA" : type, keyLength);
				}
			}

			CertificateSubject request = ChainValidator.CreateRequest(key, subject, signatureAlgorithm, attributes);
			return StringUtil2.GetString(StringUtil2.DerToPem(request.Der(), "CERTIFICATE REQUEST"));
		}
		catch (Exception ex) {
			// Any failure while building or signing the request becomes error 285 with the
			// original exception attached.
			throw new ApiException(ex, 285, ex.Message);
		}
	}

	/// <summary>
	/// The loaded certificate's own store is tried first; an exception there is only logged, and an
	/// empty result also leads to the ChainValidator fallback, whose failure raises error 202. A
	/// certificate must be loaded before this is called.
	/// </summary>
	internal async Task<string> SignCsrAsync(byte[] sa, int j) {
		string result = "";
		CertificateStoreHandler store = certificate.Store();
		try {
			result = store.SignRequest(sa, j, validityOffset, validityTime, signatureAlgorithm);
			if (!StringUtil2.IsNullOrEmpty(result))
				return result;
		} catch (Exception ex) {
			LogInfo("CSR signing via Windows API failed: " + ApiException.ErrorMessage(ex));
		}

		try {
			result = ChainValidator.SignRequest(sa, j, validityOffset, validityTime, certificate, signatureAlgorithm);
		} catch (Exception ex) {
			throw new ApiException(202, "CSR signing failed: " + ApiException.ErrorMessage(ex));
		}
		return result;
	}

	/// <summary>
	/// The matched value comes back through a one-element array. The field is assigned directly
	/// instead of through SetCertificate, so certExtensions keeps its previous value.
	/// </summary>
	internal async Task<string> FindCertificateAsync(string sa) {
		string[] veg;
		veg = new string[1];
		certificate = ChainValidator.FindInSystemStores(sa, veg);
		return veg[0];
	}

	internal async Task ImportSignedCsrAsync(byte[] sa, string sb) {
		// The store is opened before the input is inspected, and the finally block below closes it
		// once the import has run.
		CertificateStoreHandler store = OpenStore();

		// PEM PKCS#7 input, detected by its header prefix, is read as store type 12 and replaced
		// by its first certificate's encoding.
		if (ByteBuffer3.StartsWith(sa, StringUtil2.RawBytes("-----BEGIN PKCS7-----"))) {
			LogInfo("Decoding signed CSR from PKCS#7 format.");

			Pkcs7CertStore store7 = new Pkcs7CertStore();
			store7.OpenStore(12, sa, "");
			sa = store7.FirstEncoded();
		}

		try {
			LogInfo("Importing signed CSR into current certificate store.");
			store.ImportSigned(sa, sb, csp, keyType);
		} finally {
			store.CloseStore();
		}

		LogInfo("Successfully imported signed CSR into current certificate store.");
	}

	internal async Task<string> EnumerateKeyContainersAsync()
	{
		if (IsSystemStoreAvailable()) {
			// The first call uses flag 1 and later calls use 0, so each call returns the next
			// container name into szName.
			uint dwType = 0xF0000000;
			uint dwFlags = 0x00000001;
			byte[] szName = new byte[1000];
			int szNameLen = szName.Length - 1;
			listOutput = new StringWriter();
			CryptoProviderHandle provInfo = new CryptoProviderHandle();
			provInfo.Open(csp, null, dwType);
			string provName = "";
			while (nsoftware.Sys.Internal.Public.WinSSL.CryptGetProvParam(provInfo.Handle(), 2u, szName, ref szNameLen, dwFlags)) {
				v();
				dwFlags = 0;
				provName = GetNullTerminatedString(szName);
				// The length is reset before the next call because each call overwrites it with
				// the length of the name it returned.
				szNameLen = szName.Length - 1;
				CryptoProviderHandle keyContInfo = new CryptoProviderHandle();
				try {
					keyContInfo.Open(csp, provName, 0u);
					// Key specs 1 and 2 are both reported for each container; if the container
					// cannot be opened, a line with empty algorithm and zero values is written
					// instead.
					AddKeyContainerInfo(keyContInfo, 1, provName);
					AddKeyContainerInfo(keyContInfo, 2, provName);
				} catch {
					WriteKeyListEntry(provName, 0, "", 0);
				}
			}

			// CNG keys are appended after the older provider containers in the same output.
			EnumerateCngKeys();

			return listOutput.ToString();
		}
		else
			throw new ApiException(702, "Functionality not available on " + PlatformInfo.I() + ".");
	}

	private string GetNullTerminatedString(byte[] buffer) {
		// The string ends at the first zero byte in the buffer.
		int length = ByteBuffer3.IndexOf(buffer, new byte[1]);
		return StringUtil2.RawChars(buffer, 0, length);
	}

	internal void EnumerateCngKeys() {
		IntPtr hProv = IntPtr.Zero;
		IntPtr hCryptKey = IntPtr.Zero;
		try {
			hProv = nsoftware.Sys.Internal.Public.CertLib.CngOpenStorageProvider();
			string keyName = "";
			string algGroup = "";
			int length = 0;
			int keySpec = 0;
			// hCryptKey carries the enumeration position between calls, and the loop ends when the
			// call returns false; the provider is closed in the finally block.
			while (nsoftware.Sys.Internal.Public.CertLib.CngEnumKeys(hProv, ref hCryptKey, 0u, ref keyName, ref algGroup, ref length, ref keySpec)) {
				WriteKeyListEntry(keyName, keySpec, algGroup, length);
			}
		} finally {
			if (hProv != IntPtr.Zero)
				nsoftware.Sys.Internal.Public.CertLib.CngCloseStorageProvider(hProv);
		}
	}

	internal void AddKeyContainerInfo(CryptoProviderHandle provider, int keySpec, string containerName) {
		// A line is written only when a user key of that spec exists.
		if (provider.GetUserKey(keySpec) && provider.KeyHandle() != IntPtr.Zero) {
			int keyLen = 0;
			byte[] buffer = new byte[1000];
			int bufferLength = buffer.Length;
			string algorithm = "";
			// Parameter 7 gives an algorithm identifier that is turned into a name through OID
			// information; parameter 9 is read as a 32-bit key length.
			if (nsoftware.Sys.Internal.Public.WinSSL.CryptGetKeyParam(provider.KeyHandle(), 7u, buffer, ref bufferLength, 0u))
				algorithm = nsoftware.Sys.Internal.Public.CertLib.TransAlg(nsoftware.Sys.Internal.Public.WinSSL.CryptFindOIDInfoReturnString(3u, buffer, 0));

			if (nsoftware.Sys.Internal.Public.WinSSL.CryptGetKeyParam(provider.KeyHandle(), 9u, buffer, ref bufferLength, 0u))
				keyLen = BitConverter.ToInt32(buffer, 0);

			WriteKeyListEntry(containerName, keySpec, algorithm, keyLen);
		}
	}

	internal async Task ResetDefaultsAsync() {
		ResetDefaults();
	}

	/// <summary>
	/// Resets only the certificate, store, password, key type and PKCS#11 session. Settings such as
	/// keyLength, signatureAlgorithm, exportFormat and customExtensions keep their values.
	/// </summary>
	private void ResetDefaults() {
		publicExponent = 65537;
		keyType = 1;
		SetCertificate(null);
		storeType = 0;
		storeContent = StringUtil2.ToRawBytes("MY");
		password = "";
		auxiliaryName = "";
		// The current tick count serves as the input to SetHashedPassword on each reset.
		SetHashedPassword(DateTime.Now.Ticks.ToString());
		if (pkcs11 != null)
			pkcs11.Close();
	}

	internal async Task<string> ListCurrentUserStoresAsync()
	{
		// Raises error 702 whenever CharsetHolder.H() is true.
		if (CharsetHolder.H())
			throw new ApiException(702, "Functionality not available on MONO Unix platform.");

		listOutput = new StringWriter();
		if (IsSystemStoreAvailable()) {
			// Flag 65536 is passed for this current-user listing; each store name comes back
			// through storeEnumCallback to OnStoreEnumerated. Without the system store, names are
			// read from the current user's registry instead.
			if (!nsoftware.Sys.Internal.Public.WinSSL.CertEnumSystemStore(65536, IntPtr.Zero, IntPtr.Zero, storeEnumCallback)) {
				v();
				string msg = string.Format("Error enumerating certificate stores: {0}", nsoftware.Sys.Internal.Public.NSSystem.FormatLastError());
				throw new ApiException(279, msg);
			}
		}
		else
			ListRegistryStores(Registry.CurrentUser);

		return listOutput.ToString();
	}

	internal async Task<string> ListLocalMachineStoresAsync()
	{
		if (CharsetHolder.H())
			throw new ApiException(702, "Functionality not available on MONO Unix platform.");

		listOutput = new StringWriter();
		if (IsSystemStoreAvailable()) {
			// Same as the current-user listing, but with flag 131072 and the local machine
			// registry hive.
			if (!nsoftware.Sys.Internal.Public.WinSSL.CertEnumSystemStore(131072, IntPtr.Zero, IntPtr.Zero, storeEnumCallback)) {
				v();
				string msg = string.Format("Error enumerating certificate stores: {0}", nsoftware.Sys.Internal.Public.NSSystem.FormatLastError());
				throw new ApiException(279, msg);
			}
		}
		else
			ListRegistryStores(Registry.LocalMachine);

		return listOutput.ToString();
	}

	private void ListRegistryStores(RegistryKey root) {
		// A missing key yields an empty listing; each subkey name is trimmed before it is written.
		RegistryKey key = root.OpenSubKey("Software\\Microsoft\\SystemCertificates");
		if (key != null) {
			string[] names = key.GetSubKeyNames();
			for (int i = 0; i < names.Length; i++)
				WriteStoreListEntry(StringUtil2.TrimName(names[i]));
		}
	}

	internal async Task<string> ListCertificatesAsync() {
		listOutput = new StringWriter();
		// For PKCS#11, storeContent is passed with the password to Login, one line is written per
		// certificate, and the provider is closed in the finally block.
		if (storeType == 20) {
			Pkcs11Provider provider = new Pkcs11Provider(null, new object());
			try {
				provider.Login(StringUtil2.RawString(storeContent), password);
				ObjectList2 certs = provider.Certificates();
				for (int i = 0; i < certs.GetCount(); i++) {
					CertificateHandle cert = (CertificateHandle)certs.ItemAt(i);
					WriteCertListEntry(cert.StoreData(), cert.SubjectName(), cert.IssuerName(), cert.SerialNumber(), cert.PrivateKeyAvailable());
				}
			} finally {
				provider.Close();
			}
			return listOutput.ToString();
		}

		CertificateStoreHandler store = OpenStore();
		try {
			// This object is passed so the store can report its entries back to it.
			store.ListCertificates(this);
		} finally {
			store.CloseStore();
		}
		return listOutput.ToString();
	}

	private CertificateStoreHandler OpenStore() {
		LogInfo("Opening certificate store: \nStore Type: " + ChainValidator.StoreTypeName(storeType) + "\nPassword: " + (string.IsNullOrEmpty(password) ? "" : "********"));
		LogStoreContent(storeContent, "Store content");
		CertificateStoreHandler store = null;
		// Store types 11 and 12 always use the PKCS#7 store, and every other type uses the Windows
		// store when it is available. Only without it are the file (0, 1), system (6 and up) and
		// PEM (2, 3) stores used, so type 2 on Windows opens a WindowsCertStore. The caller must
		// close the returned store.
		if (storeType == 11 || storeType == 12)
			store = new Pkcs7CertStore();
		else if (IsSystemStoreAvailable())
			store = new WindowsCertStore();
		else if (storeType == 0 || storeType == 1)
			store = new FileCertStore();
		else if (storeType >= 6)
			store = new SystemCertStore();
		else if (storeType == 3 || storeType == 2)
			store = new PemCertStore();
		else
			throw new ApiException(271, "Store type not supported.");

		store.OpenStore(storeType, storeContent, password);
		LogInfo("Successfully opened certificate store.");
		return store;
	}

	internal void GetChainStatus(ref int errorStatus, ref int infoStatus) {
		IntPtr chainContext = IntPtr.Zero;
		IntPtr certContext = certificate.ContextHandle();
		// Without a native certificate context, the ref values are left as the caller set them.
		if (certContext != IntPtr.Zero) {
			try {
				try {
					chainContext = nsoftware.Sys.Internal.Public.CertMgrLib.GetChainContext(certContext);
					nsoftware.Sys.Internal.Public.CERT_TRUST_STATUS status = nsoftware.Sys.Internal.Public.CertMgrLib.GetTrustStatus(chainContext);
					errorStatus = status.dwErrorStatus;
					infoStatus = status.dwInfoStatus;
				} catch (nsoftware.Sys.Internal.Public.NSSystemException ex) {
					// Native failures become error 274, and the chain context is freed in the
					// finally block either way.
					throw new ApiException(ex, 274, ex.Message);
				}
			} finally {
				if (chainContext != IntPtr.Zero)
					nsoftware.Sys.Internal.Public.WinSSL.CertFreeCertificateChain(chainContext);
			}
		}
	}

	internal int EvaluateClientTrust(byte[][] chain) {
		return nsoftware.Sys.Internal.Public.CFLib.ClientTrustEvaluate(chain);
	}

	internal bool IsTrustApiAvailable() {
		return nsoftware.Sys.Internal.Public.CFLib.IsCFAvailable();
	}

	internal async Task<string> ValidateChainAsync() {
		if (certificate == null)
			throw new ApiException(272, "A certificate must be specified prior to this operation.");

		listOutput = new StringWriter();
		int errorStatus = 0;
		int infoStatus = 0;
		CertificateHandle[] chain = certificate.StoreCertificates();
		if (IsSystemStoreAvailable()) {
			GetChainStatus(ref errorStatus, ref infoStatus);
		}
		else {
			// Without the system store, the status starts at 32 and is cleared, in full or by that
			// bit, only when a trust anchor is found.
			errorStatus = 32;
			if (CharsetHolder.avz && (IsTrustApiAvailable() || Environment.OSVersion.Platform == PlatformID.Unix)) {
				if (IsTrustApiAvailable()) {
					byte[][] encoded = new byte[chain.Length][];
					for (int i = 0; i < chain.Length; i++)
						encoded[i] = chain[i].Encoded();

					int trust = EvaluateClientTrust(encoded);
					// Trust results 1 and 4 both count as success (0); any other result is
					// reported as the status.
					errorStatus = (trust == 1 || trust == 4) ? 0 : trust;
				}
				else if (Environment.OSVersion.Platform == PlatformID.Unix) {
					if (caCertFilePaths != null) {
						string[] paths = caCertFilePaths.Split(new char[] { ';' });
						for (int p = 0; p < paths.Length; p++) {
							string path = paths[p];
							CloudStorage.FileInfo fileInfo = new CloudStorage.FileInfo(path);
							if (!fileInfo.Y())
								continue;

							SystemCertStore store = null;
							// The lock is needed because the cache is static and shared by every
							// instance and thread.
							lock (storeCache) {
								if (storeCache.ContainsKey(path)) {
									KeyCacheEntry cached = (KeyCacheEntry)storeCache[path];
									// A cached store is reused only if the file's value still
									// matches; otherwise the bundle is parsed again and the entry
									// replaced.
									if (cached.Timestamp == fileInfo.I())
										store = cached.Store;
								}

								if (store == null) {
									store = new SystemCertStore();
									store.OpenStore(6, StringUtil2.GetBytes(path), null);
									KeyCacheEntry entry = new KeyCacheEntry();
									entry.Store = store;
									entry.Timestamp = fileInfo.I();
									if (storeCache.ContainsKey(path))
										storeCache[path] = entry;
									else
										storeCache.Add(path, entry);
								}
							}

							// Walks from the last chain entry to the first. A certificate found in
							// the bundle with identical encoding, or whose issuer in the bundle
							// signed it, marks the chain trusted; lookup errors are ignored.
							for (int i = chain.Length - 1; i >= 0; i--) {
								CertificateHandle cert = chain[i];
								CertificateChainEntry trusted = null;
								try {
									trusted = store.FindCertificate(cert.SubjectName(), CharsetHolder.awa);
								} catch {
								}

								if (trusted != null && !string.IsNullOrEmpty(trusted.Subject()) && ByteBuffer3.BytesEqual(cert.Encoded(), trusted.Encoded())) {
									errorStatus = 0;
									break;
								}

								CertificateChainEntry issuer = null;
								try {
									issuer = store.FindCertificate(cert.IssuerName(), CharsetHolder.awa);
								} catch {
								}

								if (issuer != null && !string.IsNullOrEmpty(issuer.Subject()) && ChainValidator.IsSignedBy(cert.Encoded(), issuer.Encoded())) {
									errorStatus = 0;
									break;
								}
							}

							// Stops at the first bundle that establishes trust.
							if (errorStatus == 0)
								break;
						}
					}
				}
			}
			else {
				// This fallback runs when avz is false or neither the trust API nor Unix applies.
				// The chain must hold at least one certificate, since the last entry is used as
				// the root.
				CertificateHandle root = chain[chain.Length - 1];
				FileCertStore fileStore = new FileCertStore();
				string[] storeNames = new string[] { "Root", "CA" };
				for (int i = 0; i < chain.Length; i++) {
					// Any certificate with a nonzero validity status sets bit 1, alongside the 32
					// set earlier.
					if (chain[i].ValidityStatus() != 0)
						errorStatus |= 1;
				}

				int[] storeTypes = new int[] { 0, 1 };
				if (!searchMachineStore)
					storeTypes = new int[1];

				for (int s = 0; s < storeTypes.Length; s++) {
					bool found = false;
					for (int n = 0; n < storeNames.Length; n++) {
						fileStore.OpenStore(storeTypes[s], StringUtil2.GetBytes(storeNames[n]), string.Empty);
						try {
							try {
								CertificateChainEntry trusted = fileStore.FindCertificate(root.SubjectName(), CharsetHolder.awa);
								if (trusted != null && !string.IsNullOrEmpty(trusted.Subject()) && ByteBuffer3.BytesEqual(root.Encoded(), trusted.Encoded())) {
									// Only bit 32 is cleared, so an expired certificate under a
									// trusted root still reports 1.
									errorStatus &= ~32;
									found = true;
									break;
								}

								CertificateChainEntry issuer = fileStore.FindCertificate(root.IssuerName(), CharsetHolder.awa);
								if (issuer != null && !string.IsNullOrEmpty(issuer.Subject()) && ChainValidator.IsSignedBy(root.Encoded(), issuer.Encoded())) {
									errorStatus &= ~32;
									found = true;
									break;
								}
							} catch {
							}
						} finally {
							fileStore.CloseStore();
						}
					}

					if (found)
						break;
				}
			}
		}

		// Every certificate in the chain is reported with the same overall status pair.
		for (int i = 0; i < chain.Length; i++) {
			CertificateHandle cert = chain[i];
			WriteCertChainEntry(cert.EncodedBytes(), cert.SubjectName(), cert.IssuerName(), cert.SerialNumber(), errorStatus, infoStatus);
		}

		return listOutput.ToString();
	}

	private byte[] ExportToPfx(string pfxPassword) {
		CertificateStoreHandler store = certificate.Store();
		// Only certificates backed by a Windows or file store can be exported as PFX; any other
		// store raises error 288.
		if (store is WindowsCertStore || store is FileCertStore)
			return store.Export(pfxPassword);

		throw new ApiException(288, "Cannot export certificate to PFX.");
	}

	private bool OnStoreEnumerated(IntPtr storeName, uint flags, IntPtr storeInfo, IntPtr reserved, IntPtr arg) {
		// The name pointer is read as a UTF-16 string; returning true tells the native enumeration
		// to continue, which happens only while awo is null.
		WriteStoreListEntry(Marshal.PtrToStringUni(storeName));
		return awo == null;
	}

	internal void WriteCertChainEntry(byte[] certEncoded, string subject, string issuer, string serialNumber, int trustStatus, int trustInfo) {
		if (listener != null)
			listener.FireCertChain(certEncoded, subject, issuer, serialNumber, trustStatus, trustInfo);

		// The status values are written in hex, so a trustStatus of 32 appears as "20".
		listOutput.WriteLine("{0}\t{1}\t{2}\t{3:x}\t{4:x}", new object[] { subject, issuer, serialNumber, trustStatus, trustInfo });
	}

	internal void WriteCertListEntry(byte[] certEncoded, string subject, string issuer, string serialNumber, bool hasPrivateKey) {
		if (listener != null)
			listener.FireCertList(certEncoded, subject, issuer, serialNumber, hasPrivateKey);

		listOutput.WriteLine("{0}\t{1}\t{2}\t{3}", new object[] { subject, issuer, serialNumber, hasPrivateKey });
	}

	internal void WriteKeyListEntry(string keyContainer, int keyType, string algorithm, int keyLength) {
		if (listener != null)
			listener.FireKeyList(keyContainer, keyType, algorithm, keyLength);

		listOutput.WriteLine("{0}\t{1}\t{2}\t{3}", new object[] { keyContainer, keyType, algorithm, keyLength });
	}

	public override void FireError(int errorCode, string description) {
		if (listener != null)
			listener.FireError(errorCode, description);
	}

	internal void WriteStoreListEntry(string certStore) {
		if (listener != null)
			listener.FireStoreList(certStore);

		listOutput.WriteLine(certStore);
	}

	internal void RaiseLog(int level, string message, string logType) {
		if (listener != null)
			listener.FireLog(level, message, logType);
	}

	public void LogStoreContent(byte[] content, string label) {
		// Store content is logged only when logLevel is 3 or higher.
		if (logLevel < 3)
			return;

		// If the content is the path of an existing file, the file's bytes are logged instead of
		// the path.
		if (File.Exists(StringUtil2.RawString(content)))
			content = ChainValidator.ReadFile(StringUtil2.RawString(content));

		if (StringUtil2.HasBinary(content))
			content = StringUtil2.Encode(1, content);

		LogMessage(3, label + ": \n" + StringUtil2.GetString(content), "Certificate Store");
	}

	public void LogInfo(string message) {
		LogMessage(1, message, "Info");
	}

	public void LogMessage(int level, string message, string logType) {
		// Higher levels are more detailed: with the default logLevel of 1, only level-1 messages
		// reach the listener.
		if (level > logLevel)
			return;

		// One trailing CRLF is removed before the message is raised.
		if (message.EndsWith("\r\n", StringComparison.Ordinal))
			message = message.Substring(0, message.Length - 2);

		RaiseLog(level, message, logType);
	}

	private string GetImportActionName(int action) {
		// Returns the name of an import action for logging, or a fixed text for values outside 1
		// to 7.
		switch (action) {
		case 1:
			return "CERT_STORE_ADD_NEW";
		case 2:
			return "CERT_STORE_ADD_USE_EXISTING ";
		case 3:
			return "CERT_STORE_ADD_REPLACE_EXISTING";
		case 4:
			return "CERT_STORE_ADD_ALWAYS";
		case 5:
			return "CERT_STORE_ADD_REPLACE_EXISTING_INHERIT_PROPERTIES";
		case 6:
			return "CERT_STORE_ADD_NEWER";
		case 7:
			return "CERT_STORE_ADD_NEWER_INHERIT_PROPERTIES";
		default:
			return "Unknown import certificate action value.";
		}
	}

	/// <summary>
	/// Updates the first entry with this OID, removing it when the value is null or empty; if no
	/// entry matches, a non-critical entry is added, but only for a non-empty value.
	/// </summary>
	private void SetExtension(string oid, byte[] value) {
		for (int i = 0; i < customExtensions.GetCount(); i++) {
			CustomExtension extension = (CustomExtension)customExtensions.GetAt(i);
			if (oid.Equals(extension.Oid())) {
				if (value == null || value.Length == 0)
					customExtensions.RemoveAt(i);
				else
					((CustomExtension)customExtensions.ItemAt(i)).ChangeValue(value);
				return;
			}
		}
		if (value != null && value.Length > 0)
			customExtensions.Add(new CustomExtension(oid, value, false));
	}

	/// <summary>
	/// Returns the value of the first entry with this OID, or null when there is none; the queries
	/// above treat null as an absent extension.
	/// </summary>
	private byte[] GetExtension(string oid) {
		for (int i = 0; i < customExtensions.GetCount(); i++) {
			CustomExtension extension = (CustomExtension)customExtensions.ItemAt(i);
			if (oid.Equals(extension.Oid()))
				return extension.Value();
		}
		return null;
	}

};
} // namespace
