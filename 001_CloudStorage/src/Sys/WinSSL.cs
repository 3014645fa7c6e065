/*
 * Declares P/Invoke entry points into crypt32, advapi32, ncrypt and secur32 for certificate,
 * key-storage and SSPI credential work. Most are bare externs; a few private externs sit behind
 * public wrappers that fix a default argument or convert numbers to pointers. Three externs are
 * exposed only through static readonly delegate fields, so callers invoke them through those
 * fields.
 */
using System;
using System.Runtime.InteropServices;

// The Windows functions of crypt32.dll, advapi32.dll, ncrypt.dll and secur32.dll that the certificate and
// SChannel code calls, declared with their Windows signatures. They exist only on Windows; nothing here
// stands in for them elsewhere.
namespace nsoftware.Sys.Internal.Public {
	internal static unsafe partial class WinSSL {
		/// <summary>
		/// Returns IntPtr.Zero on failure, with the Win32 error kept for Marshal.GetLastWin32Error;
		/// a non-zero context is released with CertFreeCertificateContext.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern IntPtr CertCreateCertificateContext(int dwCertEncodingType, byte[] pbCertEncoded, int cbCertEncoded);
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertFreeCertificateContext(IntPtr pCertContext);
		/// <summary>
		/// pcbData is in/out: pass IntPtr.Zero for pvData to learn the size, then call again with a
		/// buffer of that many bytes.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertGetCertificateContextProperty(IntPtr pCertContext, int dwPropId, IntPtr pvData, ref int pcbData);
		[DllImport("crypt32.dll", EntryPoint = "CertOpenStore", SetLastError = true)]
		private static extern IntPtr CertOpenStore(IntPtr lpszStoreProvider, int dwEncodingType, IntPtr hCryptProv, int dwFlags, ref CRYPT_BLOB pvPara);
		/// <summary>CertOpenStore with a numbered provider (5: CERT_STORE_PROV_PKCS7) and a blob.</summary>
		public static IntPtr CertOpenStore(int provider, int encodingType, IntPtr cryptProv, int flags, CRYPT_BLOB para) {
			// The provider number becomes the pointer value itself, as the API accepts predefined
			// provider numbers in place of a name; para goes by ref so the native side gets the
			// blob's address.
			return CertOpenStore((IntPtr)provider, encodingType, cryptProv, flags, ref para);
		}

		public delegate bool CryptAcquireContextFn(ref IntPtr phProv, string szContainer, string szProvider, uint dwProvType, uint dwFlags);
		[DllImport("advapi32.dll", EntryPoint = "CryptAcquireContextW", CharSet = CharSet.Unicode, SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		private static extern bool CryptAcquireContextW(ref IntPtr phProv, string szContainer, string szProvider, uint dwProvType, uint dwFlags);
		/// <summary>
		/// Bound to the Unicode entry point, so both strings are marshaled as UTF-16.
		/// </summary>
		public static readonly CryptAcquireContextFn CryptAcquireContext = CryptAcquireContextW;

		[DllImport("ncrypt.dll", EntryPoint = "NCryptOpenStorageProvider", CharSet = CharSet.Unicode)]
		private static extern uint NCryptOpenStorageProvider(ref IntPtr phProvider, string pszProviderName, int dwFlags);
		/// <summary>
		/// Passes 0 for dwFlags, the only flags value this wrapper allows.
		/// </summary>
		public static uint NCryptOpenStorageProvider(ref IntPtr phProvider, string pszProviderName) { return NCryptOpenStorageProvider(ref phProvider, pszProviderName, 0); }
		/// <summary>
		/// The parameter list is a raw pointer, so callers need an unsafe context and pass null
		/// when there are no parameters.
		/// </summary>
		[DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
		public static extern uint NCryptImportKey(IntPtr hProvider, IntPtr hImportKey, string pszBlobType, NCryptBufferDesc* pParameterList, ref IntPtr phKey, byte[] pbData, int cbData, int dwFlags);

		public delegate uint NCryptSetPropertyFn(IntPtr hObject, string pszProperty, byte[] pbInput, int cbInput, uint dwFlags);
		[DllImport("ncrypt.dll", EntryPoint = "NCryptSetProperty", CharSet = CharSet.Unicode)]
		private static extern uint NCryptSetPropertyW(IntPtr hObject, string pszProperty, byte[] pbInput, int cbInput, uint dwFlags);
		/// <summary>
		/// Callers set a property through this field; the property name goes as UTF-16 and the
		/// value as a raw byte array of cbInput bytes.
		/// </summary>
		public static readonly NCryptSetPropertyFn NCryptSetProperty = NCryptSetPropertyW;

		/// <summary>
		/// ncrypt calls declare no SetLastError: the uint they return is the status, zero meaning
		/// success.
		/// </summary>
		[DllImport("ncrypt.dll")]
		public static extern uint NCryptFinalizeKey(IntPtr hKey, int dwFlags);
		[DllImport("ncrypt.dll")]
		public static extern uint NCryptFreeObject(IntPtr hObject);
		[DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
		public static extern uint NCryptOpenKey(IntPtr hProvider, ref IntPtr phKey, string pszKeyName, int dwLegacyKeySpec, int dwFlags);

		/// <summary>
		/// pcbResult reports the bytes written, or the size needed when pbOutput is null.
		/// </summary>
		public delegate uint NCryptExportKeyFn(IntPtr hKey, IntPtr hExportKey, string pszBlobType, IntPtr pParameterList, byte[] pbOutput, int cbOutput, out int pcbResult, int dwFlags);
		[DllImport("ncrypt.dll", EntryPoint = "NCryptExportKey", CharSet = CharSet.Unicode)]
		private static extern uint NCryptExportKeyW(IntPtr hKey, IntPtr hExportKey, string pszBlobType, IntPtr pParameterList, byte[] pbOutput, int cbOutput, out int pcbResult, int dwFlags);
		public static readonly NCryptExportKeyFn NCryptExportKey = NCryptExportKeyW;

		[DllImport("ncrypt.dll")]
		public static extern uint NCryptDeleteKey(IntPtr hKey, int dwFlags);
		/// <summary>
		/// ppEnumState starts as IntPtr.Zero and carries the position between calls, each call
		/// returning one key name in ppKeyName.
		/// </summary>
		[DllImport("ncrypt.dll", EntryPoint = "NCryptEnumKeys", CharSet = CharSet.Unicode)]
		private static extern uint NCryptEnumKeys(IntPtr hProvider, string pszScope, ref IntPtr ppKeyName, ref IntPtr ppEnumState, int dwFlags);
		/// <summary>NCryptEnumKeys over the provider's default scope.</summary>
		public static uint NCryptEnumKeys(IntPtr hProvider, ref IntPtr ppKeyName, ref IntPtr ppEnumState, int dwFlags) { return NCryptEnumKeys(hProvider, null, ref ppKeyName, ref ppEnumState, dwFlags); }
		/// <summary>
		/// As with export, a null pbOutput makes pcbResult report the size the property needs.
		/// </summary>
		[DllImport("ncrypt.dll", CharSet = CharSet.Unicode)]
		public static extern uint NCryptGetProperty(IntPtr hObject, string pszProperty, byte[] pbOutput, int cbOutput, ref int pcbResult, int dwFlags);
	}

	/// <summary>The SSPI functions of secur32.dll.</summary>
	internal static unsafe class SecurityBase {
		[DllImport("secur32.dll", EntryPoint = "AcquireCredentialsHandleW", CharSet = CharSet.Unicode)]
		private static extern int AcquireCredentialsHandleW(string pszPrincipal, string pszPackage, int fCredentialUse, void* pvLogonId, void* pAuthData, IntPtr pGetKeyFn, IntPtr pvGetKeyArgument, [In, Out] SecHandle phCredential, void* ptsExpiry);
		/// <summary>
		/// getKeyFn and getKeyArgument arrive as numbers and are cast to pointers, so 0 yields a
		/// null pointer; the int returned is the SSPI status.
		/// </summary>
		public static int AcquireCredentialsHandle(string principal, string package, int credentialUse, void* logonId, void* authData, uint getKeyFn, uint getKeyArgument, SecHandle credential, void* expiry) {
			// [In, Out] on the handle copies the filled credential handle back into credential
			// after the call.
			return AcquireCredentialsHandleW(principal, package, credentialUse, logonId, authData, (IntPtr)getKeyFn, (IntPtr)getKeyArgument, credential, expiry);
		}
		/// <summary>
		/// Frees the handle that AcquireCredentialsHandle filled; it is only read, hence [In].
		/// </summary>
		[DllImport("secur32.dll")]
		public static extern int FreeCredentialsHandle([In] SecHandle phCredential);
	}
}
