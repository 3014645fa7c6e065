using System;
using System.Runtime.InteropServices;
using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;

// The Windows CryptoAPI and CNG structures that the certificate and SChannel code reads through pointers
// (wincrypt.h, ncrypt.h, bcrypt.h), with their Windows layouts. They are used only on Windows.
namespace nsoftware.Sys.Internal.Public {
	/// <summary>CRYPT_INTEGER_BLOB / CRYPT_DATA_BLOB / CERT_NAME_BLOB.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct CRYPT_BLOB {
		public int cbData;
		public IntPtr pbData;
	}

	/// <summary>CRYPT_BIT_BLOB.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CRYPT_BIT_BLOB {
		public int cbData;
		public byte* pbData;
		public uint cUnusedBits;
	}

	/// <summary>CRYPT_ALGORITHM_IDENTIFIER.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CRYPT_ALGORITHM_IDENTIFIER {
		public sbyte* pszObjId;
		public CRYPT_BLOB Parameters;
	}

	/// <summary>CERT_PUBLIC_KEY_INFO.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct CERT_PUBLIC_KEY_INFO {
		public CRYPT_ALGORITHM_IDENTIFIER Algorithm;
		public CRYPT_BIT_BLOB PublicKey;
	}

	/// <summary>CERT_EXTENSION (fCritical is a BOOL; its low byte is read).</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CERT_EXTENSION {
		public sbyte* pszObjId;
		public bool fCritical;
		public CRYPT_BLOB Value;
	}

	/// <summary>CERT_INFO.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CERT_INFO {
		public uint dwVersion;
		public CRYPT_BLOB SerialNumber;
		public CRYPT_ALGORITHM_IDENTIFIER SignatureAlgorithm;
		public CRYPT_BLOB Issuer;
		public FILETIME NotBefore;
		public FILETIME NotAfter;
		public CRYPT_BLOB Subject;
		public CERT_PUBLIC_KEY_INFO SubjectPublicKeyInfo;
		public CRYPT_BIT_BLOB IssuerUniqueId;
		public CRYPT_BIT_BLOB SubjectUniqueId;
		public uint cExtension;
		public CERT_EXTENSION* rgExtension;
	}

	/// <summary>CERT_CONTEXT.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CERT_CONTEXT {
		public int dwCertEncodingType;
		public byte* pbCertEncoded;
		public uint cbCertEncoded;
		public CERT_INFO* pCertInfo;
		public IntPtr hCertStore;
	}

	/// <summary>BCryptBuffer.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct BCryptBuffer {
		public uint cbBuffer;
		public uint BufferType;
		public IntPtr pvBuffer;
	}

	/// <summary>NCryptBufferDesc (BCryptBufferDesc).</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct NCryptBufferDesc {
		public uint ulVersion;
		public uint cBuffers;
		public BCryptBuffer* pBuffers;
	}

	/// <summary>NCryptKeyName.</summary>
	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
	internal struct NCryptKeyName {
		[MarshalAs(UnmanagedType.LPWStr)] public string pszName;
		[MarshalAs(UnmanagedType.LPWStr)] public string pszAlgid;
		public int dwLegacyKeySpec;
		public int dwFlags;
	}

	/// <summary>An error reported by a Windows security function.</summary>
	internal sealed class NSSystemException : Exception {
		public NSSystemException(string message) : base(message) { }
	}
}
