/*
 * Declares the crypt32 calls used to convert names, add, find, delete and read certificates and to
 * import PFX data, together with sequential layouts of the key-provider and SChannel credential
 * structures that are passed to or read from native code. The struct fields must keep their
 * declared order and widths, because the native side reads them by offset. Calls marked
 * SetLastError leave their error code for ErrorText to read, which has to happen right after the
 * failing call, before another native call overwrites it. NativeUtil and GetEncoded turn native
 * data into managed values: raw bytes, file times as text and a context's encoded certificate.
 */
using System;
using System.Runtime.InteropServices;
using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;
using CERT_CONTEXT = nsoftware.Sys.Internal.Public.CERT_CONTEXT;
using CRYPT_BLOB = nsoftware.Sys.Internal.Public.CRYPT_BLOB;

// CertificateUtils' own Windows layer: the crypt32 functions it calls, declared with their
// Windows signatures, the SChannel credential structures and the error-text and copy helpers.
namespace Certificates {
	/// <summary>
	/// Calls that fill a buffer (CertNameToStr, CertStrToName, CertGetCertificateContextProperty)
	/// follow the Windows two-call pattern: pass a null buffer to learn the needed size, then call
	/// again with a buffer that large. CertNameToStr is declared without SetLastError, so
	/// ErrorText.LastError after it does not report its failure. The CryptKeyProvInfo overload
	/// binds the same entry point as the IntPtr one; the property data is longer than the struct
	/// because its strings follow it, so the pointer must address a buffer of the reported byte
	/// count, not a single struct.
	/// </summary>
	internal static unsafe class CertApi {
		/// <summary>CertNameToStrW.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertNameToStrW", CharSet = CharSet.Unicode)]
		public static extern int CertNameToStr(int dwCertEncodingType, ref CRYPT_BLOB pName, uint dwStrType, char* psz, int csz);
		/// <summary>CertAddCertificateContextToStore.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertAddCertificateContextToStore", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertAddCertificateContextToStore(IntPtr hCertStore, CERT_CONTEXT* pCertContext, int dwAddDisposition, CERT_CONTEXT** ppStoreContext);
		/// <summary>CertAddEncodedCertificateToStore.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertAddEncodedCertificateToStore", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertAddEncodedCertificateToStore(IntPtr hCertStore, int dwCertEncodingType, byte* pbCertEncoded, int cbCertEncoded, int dwAddDisposition, ref CERT_CONTEXT* ppCertContext);
		/// <summary>CertStrToNameW.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertStrToNameW", CharSet = CharSet.Unicode, SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertStrToName(int dwCertEncodingType, string pszX500, int dwStrType, IntPtr pvReserved, IntPtr pbEncoded, ref int pcbEncoded, IntPtr ppszError);
		/// <summary>CertFindCertificateInStore.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertFindCertificateInStore", SetLastError = true)]
		public static extern CERT_CONTEXT* CertFindCertificateInStore(IntPtr hCertStore, int dwCertEncodingType, int dwFindFlags, int dwFindType, IntPtr pvFindPara, CERT_CONTEXT* pPrevCertContext);
		/// <summary>CertGetCertificateContextProperty.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertGetCertificateContextProperty", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertGetCertificateContextProperty(CERT_CONTEXT* pCertContext, int dwPropId, IntPtr pvData, ref int pcbData);
		/// <summary>CertGetCertificateContextProperty for CERT_KEY_PROV_INFO_PROP_ID.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertGetCertificateContextProperty", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertGetCertificateContextProperty(CERT_CONTEXT* pCertContext, int dwPropId, CryptKeyProvInfo* pvData, ref int pcbData);
		/// <summary>CertDeleteCertificateFromStore.</summary>
		[DllImport("crypt32.dll", EntryPoint = "CertDeleteCertificateFromStore", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertDeleteCertificateFromStore(CERT_CONTEXT* pCertContext);
		/// <summary>PFXImportCertStore.</summary>
		[DllImport("crypt32.dll", EntryPoint = "PFXImportCertStore", CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern IntPtr PFXImportCertStore(CRYPT_BLOB* pPFX, string szPassword, uint dwFlags);
	}

	/// <summary>CRYPT_KEY_PROV_INFO.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CryptKeyProvInfo {
		/// <summary>
		/// Both string pointers point into the buffer filled by CertGetCertificateContextProperty,
		/// so they stay valid only while that buffer does.
		/// </summary>
		public char* pwszContainerName;
		public char* pwszProvName;
		public uint dwProvType;
		public uint dwFlags;
		/// <summary>
		/// cProvParam counts the entries that rgProvParam points to.
		/// </summary>
		public uint cProvParam;
		public IntPtr rgProvParam;
		public uint dwKeySpec;
	}

	/// <summary>SCH_CREDENTIALS (SCH_CREDENTIALS_VERSION 5).</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct SchannelCredential {
		public uint dwVersion;
		public uint dwCredFormat;
		/// <summary>
		/// cCreds is the number of certificate-context pointers in the array at paCred.
		/// </summary>
		public uint cCreds;
		public nsoftware.Sys.Internal.Public.CERT_CONTEXT** paCred;
		public void* hRootStore;
		public uint cMappers;
		public void* aphMappers;
		public uint dwSessionLifespan;
		public uint dwFlags;
		/// <summary>
		/// cTlsParameters is the number of SchannelPolicy entries at pTlsParameters.
		/// </summary>
		public uint cTlsParameters;
		public SchannelPolicy* pTlsParameters;
	}

	/// <summary>TLS_PARAMETERS.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct SchannelPolicy {
		public uint cAlpnIds;
		public IntPtr rgstrAlpnIds;
		/// <summary>
		/// Each bit set here disables the matching protocol for this credential.
		/// </summary>
		public uint grbitDisabledProtocols;
		public uint cDisabledCrypto;
		public void* pDisabledCrypto;
		public uint dwFlags;
	}

	/// <summary>SCHANNEL_CRED (SCHANNEL_CRED_VERSION 4).</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct SchannelCredentialEx {
		public uint dwVersion;
		/// <summary>
		/// cCreds is the number of certificate-context pointers in the array at paCred, as in
		/// SchannelCredential.
		/// </summary>
		public uint cCreds;
		public nsoftware.Sys.Internal.Public.CERT_CONTEXT** paCred;
		public void* hRootStore;
		public uint cMappers;
		public void* aphMappers;
		public uint cSupportedAlgs;
		public uint* palgSupportedAlgs;
		/// <summary>
		/// Zero in grbitEnabledProtocols lets SChannel choose its default protocols.
		/// </summary>
		public int grbitEnabledProtocols;
		public int dwMinimumCipherStrength;
		public int dwMaximumCipherStrength;
		public uint dwSessionLifespan;
		public uint dwFlags;
		public uint dwCredFormat;
	}

	/// <summary>Text of Windows error codes.</summary>
	internal static class ErrorText {
		/// <summary>The system's message for an error code.</summary>
		public static string MessageFor(int code) { return new System.ComponentModel.Win32Exception(code).Message + " (0x" + code.ToString("X8") + ")"; }
		/// <summary>The calling thread's last Windows error.</summary>
		public static int LastError() { return Marshal.GetLastWin32Error(); }
		/// <summary>The message of the last Windows error.</summary>
		public static string LastErrorMessage() { return MessageFor(LastError()); }
	}

	/// <summary>Native memory and time helpers.</summary>
	internal static unsafe class NativeUtil {
		/// <summary>Copies count bytes from source to target.</summary>
		public static void Copy(byte* target, byte* source, int count) { Buffer.MemoryCopy(source, target, count, count); }
		/// <summary>A FILETIME (UTC) as local time text: {0} day, {1} month abbreviation, {2} year, {3}-{5} time.</summary>
		public static string FormatLocalTime(FILETIME time, string format) {
			// Each half is cast to uint before widening so it is not sign-extended: a low part of
			// 0x80000000 read as an int is negative, and widening it straight to long would set
			// all 32 upper bits and wreck the tick count.
			DateTime t = DateTime.FromFileTimeUtc(((long)(uint)time.dwHighDateTime << 32) | (uint)time.dwLowDateTime).ToLocalTime();
			// The month abbreviation always comes from en-US whatever the thread's culture, so
			// month 1 is always Jan; the numbers are not zero-padded unless the format asks for
			// it, as {3:00} does.
			return string.Format(format, t.Day, System.Globalization.CultureInfo.GetCultureInfo("en-US").DateTimeFormat.GetAbbreviatedMonthName(t.Month), t.Year, t.Hour, t.Minute, t.Second);
		}
	}

	internal sealed partial class CertificateUtils {
		/// <summary>The DER encoding of a certificate context.</summary>
		internal static unsafe byte[] GetEncoded(nint certContext) {
			CERT_CONTEXT* context = (CERT_CONTEXT*)(void*)(IntPtr)certContext;
			// The cbCertEncoded bytes at pbCertEncoded are copied into a managed array, so the
			// result stays usable after the context is freed; certContext must point to a live
			// CERT_CONTEXT.
			byte[] result = new byte[(*context).cbCertEncoded];
			Marshal.Copy((IntPtr)(*context).pbCertEncoded, result, 0, result.Length);
			return result;
		}
	}
}
