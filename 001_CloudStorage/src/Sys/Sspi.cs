using System;
using System.Runtime.InteropServices;

// The SSPI/SChannel and certificate-chain layer of the SChannel TLS code (SecureChannel): secur32, crypt32 and
// ntdll functions with their Windows signatures, and the buffer handling around them. It runs only on Windows.
namespace nsoftware.Sys.Internal.Public {
	/// <summary>SecBuffer: a buffer handed to SSPI (after DecryptData, pvBuffer holds the offset into the caller's array).</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct SecBuffer {
		public int cbBuffer;
		public int BufferType;
		public IntPtr pvBuffer;
	}

	/// <summary>SecBufferDesc.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct SecBufferDesc {
		public int ulVersion;
		public int cBuffers;
		public IntPtr pBuffers;
	}

	/// <summary>SecPkgContext_StreamSizes.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct SecPkgContext_StreamSizes {
		public int cbHeader, cbTrailer, cbMaximumMessage, cBuffers, cbBlockSize;
	}

	/// <summary>SecPkgContext_ConnectionInfo.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct SecPkgContext_ConnectionInfo {
		public uint dwProtocol, aiCipher, dwCipherStrength, aiHash, dwHashStrength, aiExch, dwExchStrength;
	}

	/// <summary>CERT_CHAIN_POLICY_STATUS.</summary>
	[StructLayout(LayoutKind.Sequential)]
	internal struct CERT_CHAIN_POLICY_STATUS {
		public int cbSize;
		public uint dwError;
		public int lChainIndex, lElementIndex;
		public IntPtr pvExtraPolicyStatus;
	}

	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
	internal struct SSL_EXTRA_CERT_CHAIN_POLICY_PARA {
		public int cbSize, dwAuthType;
		public uint fdwChecks;
		public string pwszServerName;
	}

	[StructLayout(LayoutKind.Sequential)]
	internal struct CERT_CHAIN_POLICY_PARA {
		public int cbSize;
		public uint dwFlags;
		public IntPtr pvExtraPolicyPara;
	}

	[StructLayout(LayoutKind.Sequential)]
	internal struct CERT_CHAIN_PARA {
		public int cbSize;
		public int dwType, cUsageIdentifier;
		public IntPtr rgpszUsageIdentifier;
	}

	[StructLayout(LayoutKind.Sequential)]
	internal struct OSVERSIONINFOEXW {
		public int dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber, dwPlatformId;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)] public string szCSDVersion;
		public short wServicePackMajor, wServicePackMinor, wSuiteMask;
		public byte wProductType, wReserved;
	}

	internal static unsafe partial class WinSSL {
		[DllImport("secur32.dll", CharSet = CharSet.Unicode)]
		public static extern int InitializeSecurityContextW([In] SecHandle phCredential, [In] SecHandle phContext, string pszTargetName, uint fContextReq, int Reserved1, int TargetDataRep, SecBufferDesc* pInput, int Reserved2, [In, Out] SecHandle phNewContext, SecBufferDesc* pOutput, out uint pfContextAttr, out ulong ptsExpiry);
		[DllImport("secur32.dll")]
		public static extern int AcceptSecurityContext([In] SecHandle phCredential, [In] SecHandle phContext, SecBufferDesc* pInput, uint fContextReq, int TargetDataRep, [In, Out] SecHandle phNewContext, SecBufferDesc* pOutput, out uint pfContextAttr, out ulong ptsTimeStamp);
		[DllImport("secur32.dll")]
		public static extern int EncryptMessage([In] SecHandle phContext, uint fQOP, SecBufferDesc* pMessage, uint MessageSeqNo);
		[DllImport("secur32.dll")]
		public static extern int DecryptMessage([In] SecHandle phContext, SecBufferDesc* pMessage, uint MessageSeqNo, out uint pfQOP);
		[DllImport("secur32.dll", EntryPoint = "FreeContextBuffer")]
		public static extern int FreeContextBufferNative(IntPtr pvContextBuffer);
		[DllImport("secur32.dll", EntryPoint = "QueryContextAttributesW")]
		public static extern int QueryContextAttributes([In] SecHandle phContext, int ulAttribute, void* pBuffer);
		[DllImport("secur32.dll", EntryPoint = "ApplyControlToken")]
		public static extern int ApplyControlTokenNative([In] SecHandle phContext, SecBufferDesc* pInput);
		[DllImport("secur32.dll", EntryPoint = "DeleteSecurityContext")]
		private static extern int DeleteSecurityContextNative([In] SecHandle phContext);
		/// <summary>Deletes a security context (called directly or through Invoke).</summary>
		public static readonly Action<SecHandle> DeleteSecurityContext = context => DeleteSecurityContextNative(context);
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertGetCertificateChain(IntPtr hChainEngine, IntPtr pCertContext, IntPtr pTime, IntPtr hAdditionalStore, ref CERT_CHAIN_PARA pChainPara, int dwFlags, IntPtr pvReserved, out IntPtr ppChainContext);
		[DllImport("crypt32.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		public static extern bool CertVerifyCertificateChainPolicy(IntPtr pszPolicyOID, IntPtr pChainContext, ref CERT_CHAIN_POLICY_PARA pPolicyPara, ref CERT_CHAIN_POLICY_STATUS pPolicyStatus);
		[DllImport("crypt32.dll", EntryPoint = "CertFreeCertificateChain")]
		private static extern void CertFreeCertificateChainNative(IntPtr pChainContext);
		/// <summary>Frees a certificate chain context.</summary>
		public static void CertFreeCertificateChain(IntPtr chain) { CertFreeCertificateChainNative(chain); }
	}

	/// <summary>SChannel operations over SSPI: the handshake tokens, record encryption and decryption in a caller's buffer,
	/// alerts and shutdown, context attributes and the SSL chain policy.</summary>
	internal static unsafe class SSLSockFilter {
		private const int SECBUFFER_EMPTY = 0, SECBUFFER_DATA = 1, SECBUFFER_TOKEN = 2, SECBUFFER_EXTRA = 5, SECBUFFER_STREAM_TRAILER = 6, SECBUFFER_STREAM_HEADER = 7;

		public static IntPtr GetPVBuffer(SecBuffer buffer) { return buffer.pvBuffer; }
		/// <summary>A copy of the bytes of an SSPI-allocated buffer.</summary>
		public static byte[] GetBuffer(SecBuffer buffer) {
			byte[] data = new byte[buffer.cbBuffer];
			if (buffer.cbBuffer > 0) Marshal.Copy(buffer.pvBuffer, data, 0, buffer.cbBuffer);
			return data;
		}
		public static void FreeContextBuffer(SecBuffer buffer) { if (buffer.pvBuffer != IntPtr.Zero) WinSSL.FreeContextBufferNative(buffer.pvBuffer); }

		/// <summary>One client step without peer input (the ClientHello, or the output after a control token),
		/// with an optional input buffer of the given type (18: ALPN protocols).</summary>
		public static int InitalizeSecurityContext(SecHandle credential, string target, uint requested, ref uint attributes, ref ulong timeStamp, ref SecHandle context, byte[] input, uint inputType, ref SecBuffer output) {
			SecBuffer outToken = new SecBuffer { BufferType = SECBUFFER_TOKEN };
			SecBufferDesc outDesc = new SecBufferDesc { cBuffers = 1, pBuffers = (IntPtr)(&outToken) };
			bool isNew = context == null;
			SecHandle newContext = isNew ? new SecHandle() : context;
			int ret;
			fixed (byte* inBytes = input) {
				SecBuffer inBuffer = new SecBuffer { BufferType = (int)inputType, cbBuffer = input == null ? 0 : input.Length, pvBuffer = (IntPtr)inBytes };
				SecBufferDesc inDesc = new SecBufferDesc { cBuffers = 1, pBuffers = (IntPtr)(&inBuffer) };
				ret = WinSSL.InitializeSecurityContextW(credential, isNew ? null : context, target, requested, 0, 0, input == null ? null : &inDesc, 0, newContext, &outDesc, out attributes, out timeStamp);
			}
			if (isNew && ret >= 0) context = newContext;
			output = outToken;
			return ret;
		}

		/// <summary>One handshake step over the peer's bytes buffer[decrypted, buffered): inputs[0] gets them, inputs[1] the
		/// extra bytes left for the next step (SaveExtra).</summary>
		public static int GetSecurityContext(byte[] buffer, SecBuffer[] inputs, uint requested, SecHandle credential, bool server, int buffered, int decrypted, ref SecBuffer output, ref SecHandle context, ref uint attributes, ref ulong timeStamp) {
			SecBuffer outToken = new SecBuffer { BufferType = SECBUFFER_TOKEN };
			SecBufferDesc outDesc = new SecBufferDesc { cBuffers = 1, pBuffers = (IntPtr)(&outToken) };
			bool isNew = context == null;
			SecHandle newContext = isNew ? new SecHandle() : context;
			int ret;
			fixed (byte* data = buffer)
			fixed (SecBuffer* ins = inputs) {
				ins[0] = new SecBuffer { BufferType = SECBUFFER_TOKEN, cbBuffer = buffered - decrypted, pvBuffer = (IntPtr)(data + decrypted) };
				ins[1] = new SecBuffer { BufferType = SECBUFFER_EMPTY };
				SecBufferDesc inDesc = new SecBufferDesc { cBuffers = 2, pBuffers = (IntPtr)ins };
				if (server) ret = WinSSL.AcceptSecurityContext(credential, isNew ? null : context, &inDesc, requested, 0, newContext, &outDesc, out attributes, out timeStamp);
				else ret = WinSSL.InitializeSecurityContextW(credential, isNew ? null : context, null, requested, 0, 0, &inDesc, 0, newContext, &outDesc, out attributes, out timeStamp);
			}
			if (isNew && ret >= 0) context = newContext;
			output = outToken;
			return ret;
		}

		/// <summary>Moves the extra bytes of the last step (SECBUFFER_EXTRA at the end of the input, which started at
		/// bufferedBytes) to bufferedBytes.</summary>
		public static void SaveExtra(byte[] buffer, SecBuffer[] inputs, ref int bufferedBytes) {
			if (inputs[1].BufferType != SECBUFFER_EXTRA || inputs[1].cbBuffer <= 0) return;
			int extra = inputs[1].cbBuffer, start = bufferedBytes + inputs[0].cbBuffer - extra;
			Array.Copy(buffer, start, buffer, bufferedBytes, extra);
			bufferedBytes += extra;
		}

		/// <summary>Encrypts buffer[header, header+length) in place into one record (header, data, trailer); returns its length.</summary>
		public static int Encrypt(byte[] buffer, int headerSize, int trailerSize, int length, SecHandle context) {
			fixed (byte* data = buffer) {
				SecBuffer* bufs = stackalloc SecBuffer[4];
				bufs[0] = new SecBuffer { BufferType = SECBUFFER_STREAM_HEADER, cbBuffer = headerSize, pvBuffer = (IntPtr)data };
				bufs[1] = new SecBuffer { BufferType = SECBUFFER_DATA, cbBuffer = length, pvBuffer = (IntPtr)(data + headerSize) };
				bufs[2] = new SecBuffer { BufferType = SECBUFFER_STREAM_TRAILER, cbBuffer = trailerSize, pvBuffer = (IntPtr)(data + headerSize + length) };
				bufs[3] = new SecBuffer { BufferType = SECBUFFER_EMPTY };
				SecBufferDesc desc = new SecBufferDesc { cBuffers = 4, pBuffers = (IntPtr)bufs };
				int ret = WinSSL.EncryptMessage(context, 0, &desc, 0);
				if (ret != 0) throw new NSSystemException("Could not encrypt data: " + NSSystem.FormatMessage(ret));
				return bufs[0].cbBuffer + bufs[1].cbBuffer + bufs[2].cbBuffer;
			}
		}

		/// <summary>Decrypts the records in buffer[decrypted, buffered) in place; each result buffer's pvBuffer becomes its offset in buffer.</summary>
		public static int DecryptData(SecBuffer[] bufs, SecHandle context, byte[] buffer, int decrypted, int buffered) {
			fixed (byte* data = buffer)
			fixed (SecBuffer* b = bufs) {
				b[0] = new SecBuffer { BufferType = SECBUFFER_DATA, cbBuffer = buffered - decrypted, pvBuffer = (IntPtr)(data + decrypted) };
				for (int i = 1; i < bufs.Length; i++) b[i] = new SecBuffer { BufferType = SECBUFFER_EMPTY };
				SecBufferDesc desc = new SecBufferDesc { cBuffers = bufs.Length, pBuffers = (IntPtr)b };
				uint qop;
				int ret = WinSSL.DecryptMessage(context, &desc, 0, out qop);
				for (int i = 0; i < bufs.Length; i++)
					b[i].pvBuffer = b[i].pvBuffer == IntPtr.Zero ? IntPtr.Zero : (IntPtr)((byte*)b[i].pvBuffer - data);
				return ret;
			}
		}

		/// <summary>Moves the decrypted data to decryptedBytes and the undecrypted rest after it.</summary>
		public static void LocateData(byte[] buffer, SecBuffer[] bufs, ref int decryptedBytes, ref int bufferedBytes) {
			byte[] extra = null;
			foreach (SecBuffer b in bufs) if (b.BufferType == SECBUFFER_EXTRA && b.cbBuffer > 0) { extra = new byte[b.cbBuffer]; Array.Copy(buffer, (int)b.pvBuffer, extra, 0, b.cbBuffer); }
			foreach (SecBuffer b in bufs) if (b.BufferType == SECBUFFER_DATA && b.cbBuffer > 0) { Array.Copy(buffer, (int)b.pvBuffer, buffer, decryptedBytes, b.cbBuffer); decryptedBytes += b.cbBuffer; }
			bufferedBytes = decryptedBytes;
			if (extra != null) { Array.Copy(extra, 0, buffer, decryptedBytes, extra.Length); bufferedBytes += extra.Length; }
		}

		/// <summary>Applies the SChannel shutdown token to the context.</summary>
		public static int ApplyControlToken(ref SecBuffer output, ref SecHandle context) {
			int token = 1; // SCHANNEL_SHUTDOWN
			SecBuffer b = new SecBuffer { BufferType = SECBUFFER_TOKEN, cbBuffer = 4, pvBuffer = (IntPtr)(&token) };
			SecBufferDesc desc = new SecBufferDesc { cBuffers = 1, pBuffers = (IntPtr)(&b) };
			output = new SecBuffer();
			return WinSSL.ApplyControlTokenNative(context, &desc);
		}

		/// <summary>Builds an alert record (SCHANNEL_ALERT_TOKEN: warning, or fatal when asked) into output.</summary>
		public static int BuildAlertMessage(ref SecBuffer output, SecHandle credential, SecHandle context, uint attributes, bool server, bool fatal, uint alertCode) {
			int* alert = stackalloc int[3];
			alert[0] = 2; alert[1] = fatal ? 2 : 1; alert[2] = (int)alertCode;
			SecBuffer b = new SecBuffer { BufferType = SECBUFFER_TOKEN, cbBuffer = 12, pvBuffer = (IntPtr)alert };
			SecBufferDesc desc = new SecBufferDesc { cBuffers = 1, pBuffers = (IntPtr)(&b) };
			int ret = WinSSL.ApplyControlTokenNative(context, &desc);
			if (ret < 0) return ret;
			SecBuffer outToken = new SecBuffer { BufferType = SECBUFFER_TOKEN };
			SecBufferDesc outDesc = new SecBufferDesc { cBuffers = 1, pBuffers = (IntPtr)(&outToken) };
			uint attrOut; ulong ts;
			ret = server ? WinSSL.AcceptSecurityContext(credential, context, null, attributes, 0, context, &outDesc, out attrOut, out ts)
				: WinSSL.InitializeSecurityContextW(credential, context, null, attributes, 0, 0, null, 0, context, &outDesc, out attrOut, out ts);
			output = outToken;
			return ret;
		}

		public static int QueryContextAttributes(SecHandle context, ref SecPkgContext_StreamSizes sizes) {
			fixed (SecPkgContext_StreamSizes* p = &sizes) return WinSSL.QueryContextAttributes(context, 4, p);
		}
		/// <summary>The peer's certificate context (SECPKG_ATTR_REMOTE_CERT_CONTEXT).</summary>
		public static int QueryContextAttributes(SecHandle context, ref IntPtr certContext) {
			fixed (IntPtr* p = &certContext) return WinSSL.QueryContextAttributes(context, 0x53, p);
		}
		public static int QueryContextAttributes(SecHandle context, ref SecPkgContext_ConnectionInfo info) {
			fixed (SecPkgContext_ConnectionInfo* p = &info) return WinSSL.QueryContextAttributes(context, 0x5a, p);
		}

		/// <summary>Checks a chain with the SSL policy for a host (authType 1 client, 2 server); flags with the high bit set
		/// also ignore a host-name mismatch.</summary>
		public static bool VerifyCertificateChainPolicy(string host, IntPtr chain, uint authType, int flags, ref CERT_CHAIN_POLICY_STATUS status) {
			var extra = new SSL_EXTRA_CERT_CHAIN_POLICY_PARA { dwAuthType = (int)authType, fdwChecks = (uint)(flags & 0x7FFFFFFF) | ((flags & 0x80000000) != 0 ? 0x1000u : 0u), pwszServerName = host };
			extra.cbSize = Marshal.SizeOf(extra);
			IntPtr extraPtr = Marshal.AllocHGlobal(extra.cbSize);
			try {
				Marshal.StructureToPtr(extra, extraPtr, false);
				var para = new CERT_CHAIN_POLICY_PARA { cbSize = Marshal.SizeOf(typeof(CERT_CHAIN_POLICY_PARA)), pvExtraPolicyPara = extraPtr };
				status.cbSize = Marshal.SizeOf(typeof(CERT_CHAIN_POLICY_STATUS));
				return WinSSL.CertVerifyCertificateChainPolicy((IntPtr)4, chain, ref para, ref status);
			} finally {
				Marshal.DestroyStructure(extraPtr, typeof(SSL_EXTRA_CERT_CHAIN_POLICY_PARA));
				Marshal.FreeHGlobal(extraPtr);
			}
		}
	}

	/// <summary>Walks a CERT_CHAIN_CONTEXT: its simple chains and their elements' certificate contexts.</summary>
	internal static unsafe partial class CertMgrLib {
		/// <summary>Builds the chain of a certificate with the default engine and its own store as extra certificates.</summary>
		public static IntPtr GetChainContext(IntPtr certContext, int flags) {
			var para = new CERT_CHAIN_PARA { cbSize = Marshal.SizeOf(typeof(CERT_CHAIN_PARA)) };
			IntPtr chain;
			IntPtr store = ((CERT_CONTEXT*)certContext)->hCertStore;
			if (!WinSSL.CertGetCertificateChain(IntPtr.Zero, certContext, IntPtr.Zero, store, ref para, flags, IntPtr.Zero, out chain))
				throw new NSSystemException("Cannot get certificate chain: " + NSSystem.FormatLastError());
			return chain;
		}
		// CERT_CHAIN_CONTEXT and CERT_SIMPLE_CHAIN: cbSize, TrustStatus (8 bytes), count at 12, array pointer at 16.
		public static int GetChainCount(IntPtr chainContext) { return Marshal.ReadInt32(chainContext, 12); }
		/// <summary>The slot of the first simple chain.</summary>
		public static IntPtr GetChain(IntPtr chainContext) { return Marshal.ReadIntPtr(chainContext, 16); }
		public static IntPtr GetNextChain(IntPtr slot) { return slot + IntPtr.Size; }
		public static int GetChainElemCount(IntPtr chainSlot) { return Marshal.ReadInt32(Marshal.ReadIntPtr(chainSlot), 12); }
		/// <summary>The slot of the first element of the simple chain in a slot.</summary>
		public static IntPtr GetChainElem(IntPtr chainSlot) { return Marshal.ReadIntPtr(Marshal.ReadIntPtr(chainSlot), 16); }
		public static IntPtr GetNextChainElem(IntPtr slot) { return slot + IntPtr.Size; }
		/// <summary>The certificate context of the element in a slot (CERT_CHAIN_ELEMENT.pCertContext).</summary>
		public static IntPtr GetCertContext(IntPtr elementSlot) { IntPtr element = Marshal.ReadIntPtr(elementSlot); return element == IntPtr.Zero ? IntPtr.Zero : Marshal.ReadIntPtr(element, IntPtr.Size); }
	}

	/// <summary>Windows error texts.</summary>
	internal static class NSSystem {
		public static string FormatMessage(int code) { return new System.ComponentModel.Win32Exception(code).Message + " (0x" + code.ToString("X8") + ")"; }
		public static string FormatLastError() { return FormatMessage(Marshal.GetLastWin32Error()); }
	}

	/// <summary>The Windows NT version (RtlGetVersion): major in the high 16 bits, minor in the low.</summary>
	internal static class RtlLib {
		[DllImport("ntdll.dll")]
		private static extern int RtlGetVersion(ref OSVERSIONINFOEXW info);
		public static int GetWin32NTVersion() {
			var info = new OSVERSIONINFOEXW { dwOSVersionInfoSize = Marshal.SizeOf(typeof(OSVERSIONINFOEXW)) };
			RtlGetVersion(ref info);
			return info.dwMajorVersion << 16 | info.dwMinorVersion;
		}
	}

	/// <summary>The certificate functions of 002_Certificates (Certificates.CertificateUtils) under the names the SChannel code calls.</summary>
	internal static class CertLib {
		public static SecHandle AcquireCredentials(int protocols, bool client, bool verify, bool wantCertificate, int storeType, string certificateName, string store, IntPtr certContext, SecHandle handle) {
			return Certificates.CertificateUtils.AcquireCredentials(protocols, client, verify, wantCertificate, storeType, certificateName, store, certContext, handle);
		}
		public static byte[] GetDEREncoded(IntPtr certContext) { return Certificates.CertificateUtils.GetEncoded(certContext); }
		public static string GetSubject(IntPtr certContext) { return Certificates.CertificateUtils.GetSubjectName(certContext); }
		public static string GetIssuer(IntPtr certContext) { return Certificates.CertificateUtils.GetIssuerName(certContext); }
		// CNG key storage (CertificateManager's key containers).
		/// <summary>True when CNG (Windows) holds a key of that name; no system without CNG does.</summary>
		public static bool CngKeyExists(string keyName) { return Environment.OSVersion.Platform == PlatformID.Win32NT && Certificates.CertificateUtils.KeyExists(keyName); }
		public static void CngImportKey(string keyName, byte[] pkcs8, uint flags, int keyUsage) { Certificates.CertificateUtils.ImportKeyToStorage(keyName, pkcs8, pkcs8.Length, flags, keyUsage); }
		public static byte[] CngExportKey(string keyName) { return Certificates.CertificateUtils.ExportKey(keyName); }
		public static void CngDeleteKey(string keyName, uint flags) { Certificates.CertificateUtils.DeleteKey(keyName, flags); }
		public static IntPtr CngOpenStorageProvider() { return Certificates.CertificateUtils.OpenStorageProvider(); }
		public static bool CngEnumKeys(IntPtr provider, ref IntPtr enumState, uint flags, ref string keyName, ref string algorithm, ref int keyLength, ref int keyUsage) {
			nint state = enumState;
			bool more = Certificates.CertificateUtils.EnumerateKeys(provider, ref state, flags, ref keyName, ref algorithm, ref keyLength, ref keyUsage);
			enumState = state;
			return more;
		}
		public static void CngCloseStorageProvider(IntPtr provider) { Certificates.CertificateUtils.FreeKeyHandle(provider); }
		/// <summary>The algorithm name of an OID.</summary>
		public static string TransAlg(string oid) { return oid == null ? "" : Certificates.CertificateUtils.OidToAlgorithmName(oid); }
	}
}
