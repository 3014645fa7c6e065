using System;
using System.Runtime.InteropServices;

// The Windows CryptoAPI/CNG functions that CertificateManager calls (store enumeration, key containers, system
// stores, chain trust), declared with their Windows signatures, and the macOS Security framework's trust
// evaluation (CFLib). They exist only on those systems; nothing here stands in for them elsewhere.
namespace nsoftware.Sys.Internal.Public {
	/// <summary>CERT_TRUST_STATUS.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct CERT_TRUST_STATUS {
		public int dwErrorStatus;
		public int dwInfoStatus;
	}

	internal static unsafe partial class WinSSL {
		/// <summary>PFN_CERT_ENUM_SYSTEM_STORE.</summary>
		public delegate bool StoreEnumCallbackDelegate(IntPtr pvSystemStore, uint dwFlags, IntPtr pStoreInfo, IntPtr pvReserved, IntPtr pvArg);
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertEnumSystemStore(int dwFlags, IntPtr pvSystemStoreLocationPara, IntPtr pvArg, StoreEnumCallbackDelegate pfnEnum);
		[DllImport("advapi32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CryptGetKeyParam(IntPtr hKey, uint dwParam, byte[] pbData, ref int pdwDataLen, uint dwFlags);
		[DllImport("advapi32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CryptGetProvParam(IntPtr hProv, uint dwParam, byte[] pbData, ref int pdwDataLen, uint dwFlags);
		[DllImport("advapi32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CryptReleaseContext(IntPtr hProv, uint dwFlags);
		[DllImport("advapi32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CryptGetUserKey(IntPtr hProv, uint dwKeySpec, ref IntPtr phUserKey);
		[DllImport("advapi32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CryptDestroyKey(IntPtr hKey);
		[DllImport("crypt32.dll")]
		private static extern IntPtr CryptFindOIDInfo(uint dwKeyType, IntPtr pvKey, uint dwGroupId);
		/// <summary>The OID (pszOID of CRYPT_OID_INFO) that CryptFindOIDInfo finds for a key (keyType 3: an ALG_ID in the
		/// first four bytes of key); null when none.</summary>
		public static string CryptFindOIDInfoReturnString(uint keyType, byte[] key, uint groupId) {
			GCHandle pin = GCHandle.Alloc(key, GCHandleType.Pinned);
			try {
				IntPtr info = CryptFindOIDInfo(keyType, pin.AddrOfPinnedObject(), groupId);
				// CRYPT_OID_INFO: cbSize (4 bytes, padded to a pointer), then pszOID.
				return info == IntPtr.Zero ? null : Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(info, IntPtr.Size));
			} finally { pin.Free(); }
		}

		[DllImport("crypt32.dll", EntryPoint = "CertOpenStore", CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern IntPtr CertOpenSystemStoreNative(IntPtr lpszStoreProvider, int dwEncodingType, IntPtr hCryptProv, int dwFlags, string pvPara);
		/// <summary>Opens a system store by name (CERT_STORE_PROV_SYSTEM_W) in the user's (0) or machine's (1) location.</summary>
		public static IntPtr CertOpenSystemStore(int storeType, string name) {
			return CertOpenSystemStoreNative((IntPtr)10, 0, IntPtr.Zero, storeType == 1 ? 0x20000 : 0x10000, name);
		}
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertCloseStore(IntPtr hCertStore, int dwFlags);
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern IntPtr CertEnumCertificatesInStore(IntPtr hCertStore, IntPtr pPrevCertContext);
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool PFXExportCertStoreEx(IntPtr hStore, ref CRYPT_BLOB pPFX, [MarshalAs(UnmanagedType.LPWStr)] string szPassword, IntPtr pvReserved, int dwFlags);
	}

	internal static unsafe partial class CertMgrLib {
		/// <summary>The chain of a certificate, built with the default engine (no flags).</summary>
		public static IntPtr GetChainContext(IntPtr certContext) { return GetChainContext(certContext, 0); }
		/// <summary>The TrustStatus of a CERT_CHAIN_CONTEXT (after its cbSize).</summary>
		public static CERT_TRUST_STATUS GetTrustStatus(IntPtr chainContext) {
			return new CERT_TRUST_STATUS { dwErrorStatus = Marshal.ReadInt32(chainContext, 4), dwInfoStatus = Marshal.ReadInt32(chainContext, 8) };
		}
	}

	/// <summary>Trust evaluation by the macOS Security framework (SecTrust) of an encoded chain, leaf first.</summary>
	internal static class CFLib {
		private const string Security = "/System/Library/Frameworks/Security.framework/Security";
		private const string CoreFoundation = "/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation";
		[DllImport(CoreFoundation)]
		private static extern IntPtr CFDataCreate(IntPtr allocator, byte[] bytes, IntPtr length);
		[DllImport(CoreFoundation)]
		private static extern IntPtr CFArrayCreate(IntPtr allocator, IntPtr[] values, IntPtr numValues, IntPtr callbacks);
		[DllImport(CoreFoundation)]
		private static extern void CFRelease(IntPtr cf);
		[DllImport(Security)]
		private static extern IntPtr SecCertificateCreateWithData(IntPtr allocator, IntPtr data);
		[DllImport(Security)]
		private static extern IntPtr SecPolicyCreateBasicX509();
		[DllImport(Security)]
		private static extern int SecTrustCreateWithCertificates(IntPtr certificates, IntPtr policies, out IntPtr trust);
		[DllImport(Security)]
		private static extern int SecTrustEvaluate(IntPtr trust, out int result);

		/// <summary>True on macOS, where the Security framework is present.</summary>
		public static bool IsCFAvailable() {
			return Environment.OSVersion.Platform == PlatformID.Unix && System.IO.File.Exists(Security);
		}
		/// <summary>The SecTrustResultType of a chain (1 proceed, 4 unspecified: trusted), or the OSStatus of a failed call.</summary>
		public static int ClientTrustEvaluate(byte[][] chain) {
			var certs = new IntPtr[chain.Length];
			IntPtr array = IntPtr.Zero, policy = IntPtr.Zero, trust = IntPtr.Zero;
			try {
				for (int i = 0; i < chain.Length; i++) {
					IntPtr data = CFDataCreate(IntPtr.Zero, chain[i], (IntPtr)chain[i].Length);
					certs[i] = SecCertificateCreateWithData(IntPtr.Zero, data);
					CFRelease(data);
				}
				array = CFArrayCreate(IntPtr.Zero, certs, (IntPtr)certs.Length, IntPtr.Zero);
				policy = SecPolicyCreateBasicX509();
				int status = SecTrustCreateWithCertificates(array, policy, out trust);
				if (status != 0) return status;
				int result;
				status = SecTrustEvaluate(trust, out result);
				return status != 0 ? status : result;
			} finally {
				if (trust != IntPtr.Zero) CFRelease(trust);
				if (policy != IntPtr.Zero) CFRelease(policy);
				if (array != IntPtr.Zero) CFRelease(array);
				foreach (IntPtr c in certs) if (c != IntPtr.Zero) CFRelease(c);
			}
		}
	}
}
