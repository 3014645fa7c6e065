/*
 * Supplies the record MAC, verify-data, version-range, naming, key-log, diagnostic-dump and
 * settings-validation helpers for the client handshake, plus its async lifecycle entry points.
 * ProtectRecord picks one of two MAC layouts based on the previous context's version, and the
 * version helpers turn the five enable flags into a numeric range. The async methods share
 * connectionState, alertListener and handshakeLock. They treat state 20 as settled, at which point
 * reads and writes go straight to alertListener. Every failure path funnels through FailAsync,
 * which notifies the listener and callbacks and may raise an alert before the caller rethrows as
 * ApiException.
 */
using System;
using System.IO;
using System.Threading.Tasks;

namespace CloudStorage {
	internal sealed partial class ClientHandshake : HandshakeBase {

		/// <summary>
		/// The branch depends only on PreviousContext, not on the context passed in. The passed
		/// context supplies just the suite and key material.
		/// </summary>
		private byte[] ProtectRecord(ConnectionContext2 context, byte[] data, int offset, int length, long sequence, byte contentType) {
			if (PreviousContext.IsTls10To12()) {
				return (BuildAeadRecord(context, data, offset, length, sequence, contentType));
			} else {
				return (BuildMacRecord(context, data, offset, length, sequence, contentType));
			}
		}

		/// <summary>
		/// The MAC input is the 8-byte sequence, then the 1-byte content type, the 2-byte version,
		/// the 2-byte length and the payload, which is why the buffer is sized 13 + length. For
		/// example, a 100-byte fragment produces a 113-byte input.
		/// </summary>
		private byte[] BuildAeadRecord(ConnectionContext2 context, byte[] data, int offset, int length, long sequence, byte contentType) {
			ByteReader record = new ByteReader(13 + length);
			record.WriteUInt64(sequence);
			record.WriteByte(contentType);
			record.WriteInt16(PreviousContext.Version);
			record.WriteUInt16(length);
			record.Write(data, offset, length);
			return (context.Suite.ComputeMac(record.ToArray()));
		}

		/// <summary>
		/// This follows the nested pad layout of the SSL 3.0 record MAC: hash(secret + pad2 +
		/// hash(secret + pad1 + sequence + type + length + data)). Unlike the other layout, it has
		/// no version field. The buffer capacity is exactly the sum of the inner fields.
		/// </summary>
		private byte[] BuildMacRecord(ConnectionContext2 context, byte[] data, int offset, int length, long sequence, byte contentType) {
			CipherSuiteNames suite = context.Suite;
			byte[] secret = suite.GetMacKey();
			byte[] innerPad = suite.GetPad1();
			ByteReader input = new ByteReader((secret.Length + 8 + 1 + 2 + length + (innerPad.Length)));
			input.Write(secret);
			input.Write(innerPad);
			input.WriteUInt64(sequence);
			input.WriteByte(contentType);
			input.WriteUInt16(length);
			input.Write(data, offset, length);
			string hashName = suite.GetMacHash();
			byte[] innerHash = ComputeHashBytes(hashName, input.ToArray());
			byte[] outerInput = HostNameMatcher.Concat(secret, suite.GetPad2(), innerHash);
			return (ComputeHashBytes(hashName, outerInput));
		}

		/// <summary>
		/// A new hash object is created on each call from the algorithm name.
		/// </summary>
		private static byte[] ComputeHashBytes(string hashName, byte[] data) {
			System.Security.Cryptography.HashAlgorithm hash = HashFactory.CreateHash(hashName);
			return (hash.ComputeHash(data));
		}

		/// <summary>
		/// The input is hashed as client random, then server random, then handshake hash. The
		/// digest is then passed to SecurityContext.Sign, so SecurityContext must already hold both
		/// randoms.
		/// </summary>
		private byte[] ComputeVerifyData(byte[] handshakeHash, string hashName) {
			byte[] result = HostNameMatcher.Concat(SecurityContext.ClientRandom, SecurityContext.ServerRandom, handshakeHash);
			result = CreateHashAlgorithm(hashName).ComputeHash(result);
			return (SecurityContext.Sign(result));
		}

		private byte[] GenerateRandomBytes() {
			return (HashFactory.RandomBytes(32));
		}

		/// <summary>
		/// This overwrites every byte with zero in place, so callers holding the same array see it
		/// cleared.
		/// </summary>
		private void ClearBuffer(byte[] buffer) {
			for (int index = 0; index < buffer.Length; index++) {
				buffer[index] = default(byte);
			}
		}

		private void UpdateHandshakeHash(SessionState session) {
			if (eventLogger != null) {
				eventLogger.n(session);
			}
		}

		/// <summary>
		/// Returns null when no eventLogger is attached, so callers must handle a missing result.
		/// </summary>
		private SessionState DecodeHandshakeMessage(byte[] data) {
			if (eventLogger != null) {
				return (eventLogger.D(data));
			} else return null;
		}

		/// <summary>
		/// The flags are checked from highest to lowest and the first set flag wins. The TLS1.3
		/// flag also maps to 0x0303 here. For example, with only the TLS1.0 and TLS1.1 flags set,
		/// this returns 0x0302.
		/// </summary>
		private short GetMaximumVersion() {
			if ((IsSignatureFlagSet() || IsVersionFlagSet())) {
				return 0x0303;
			} else if (IsHashFlagSet()) {
				return 0x0302;
			} else if (IsCipherFlagSet()) {
				return 0x0301;
			} else if (IsKeyExchangeFlagSet()) {
				return 0x0300;
			} else {
				
                // Error 278 is thrown when every version flag is off. GetMinimumVersion throws the
                // same error.
                throw new ApiException(278, "No supported protocol versions enabled");
			}
		}

		/// <summary>
		/// This mirrors GetMaximumVersion but checks from the lowest flag upward. With only the
		/// TLS1.0 and TLS1.1 flags set, it returns 0x0301.
		/// </summary>
		private short GetMinimumVersion() {
			if (IsKeyExchangeFlagSet()) {
				return 0x0300;
			} else if (IsCipherFlagSet()) {
				return 0x0301;
			} else if (IsHashFlagSet()) {
				return 0x0302;
			} else if ((IsSignatureFlagSet() || IsVersionFlagSet())) {
				return 0x0303;
			} else {
				
                throw new ApiException(278, "No supported protocol versions enabled");
			}
		}

		private string GetVersionName(short version) {
			switch (version) {
				case 0x0300: {
					return ("SSL3.0");
				}
				case 0x0301: {
					return ("TLS1.0");
				}
				case 0x0302: {
					return ("TLS1.1");
				}
				case 0x0303: {
					return ("TLS1.2");
				}
				case 0x0304: {
					return ("TLS1.3");
				}
				default: {
					return ("Unknown SSL/TLS version");
				}
			}
		}

		/// <summary>
		/// Each call opens and closes the file, appending one line of the form "label &lt;client
		/// random hex&gt; &lt;secret hex&gt;". The file is created first if absent.
		/// FileShare.ReadWrite lets other processes keep it open while lines are appended.
		/// </summary>
		private void AppendToLog(string label, byte[] clientRandom, byte[] secret) {
			if (!(File.Exists(KeyLogFile))) File.Create(KeyLogFile).Close();
			FileStream stream = File.Open(KeyLogFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
			byte[] line = StringUtil2.RawBytes(((label + " ") + (StringUtil2.HexString(clientRandom)) + " " + (StringUtil2.HexString(secret)) + "\n"));
			stream.Write(line,0,line.Length);
			stream.Close();
		}

		/// <summary>
		/// Null or empty input returns false without parsing. Any exception from IPAddress.Parse
		/// also yields false.
		/// </summary>
		internal static bool IsIpAddress(string host) {
			if ((host == null) || (host.Length == 0)) {
				return false;
			} else {
				try {
					System.Net.IPAddress.Parse(host);
					return true;
				} catch {
					return false;
				}
			}
		}

		/// <summary>
		/// Each comma-separated entry must be "hash-signature". Entries with the wrong shape or an
		/// unknown name are dropped silently rather than rejected. For example,
		/// "sha256-rsa,foo-rsa" yields the two bytes {4, 1}.
		/// </summary>
		internal static byte[] ParseSignatureAlgorithmList(string value) {
			string[] entries = StringUtil2.SplitBy(value, ",", true, true);
			ByteBuffer3 result = new ByteBuffer3();
			for (int index = 0; index < entries.Length; index++) {
				string[] parts = StringUtil2.SplitBy(entries[index], "-", true, true);
				if (parts.Length == 2) {
					int hashCode = -1;
					int signatureCode = -1;
					string hashName = (parts[0].Trim().ToLower(System.Globalization.CultureInfo.InvariantCulture));
					string signatureName = (parts[1].Trim().ToLower(System.Globalization.CultureInfo.InvariantCulture));
					// Names are lowercased with the invariant culture, so matching ignores case.
					// "all" maps to 255 for both hash and signature.
					if (hashName.Equals("none")) hashCode = 0;
					else if (hashName.Equals("md5")) hashCode = 1;
					else if (hashName.Equals("sha1")) hashCode = 2;
					else if (hashName.Equals("sha224")) hashCode = 3;
					else if (hashName.Equals("sha256")) hashCode = 4;
					else if (hashName.Equals("sha384")) hashCode = 5;
					else if (hashName.Equals("sha512")) hashCode = 6;
					else if (hashName.Equals("all")) hashCode = 255;
					if (signatureName.Equals("anonymous")) signatureCode = 0;
					else if (signatureName.Equals("rsa")) signatureCode = 1;
					else if (signatureName.Equals("dsa")) signatureCode = 2;
					else if (signatureName.Equals("ecdsa")) signatureCode = 3;
					else if (signatureName.Equals("all")) signatureCode = 255;
					// The pair is only added when both lookups succeeded, since each code starts
					// at -1.
					if ((hashCode >= 0) && (signatureCode >= 0)) {
						result.Put(new byte[] {(byte)(hashCode), (byte)(signatureCode)});
					}
				}
			}
			return result.ToArray();
		}

		internal static string GetHashName(int scheme) {
			// The mask 65280 keeps bits 8 to 15, so the hash code is the high byte of the scheme.
			// For example, 0x0401 gives 4, which returns "SHA256". Codes 0, 255 and unknown values
			// all return an empty string.
			int hashCode = (((scheme)&(65280))>>8);
			if (hashCode == 0) return "";
			else if (hashCode == 1) return "MD5";
			else if (hashCode == 2) return "SHA1";
			else if (hashCode == 3) return "SHA224";
			else if (hashCode == 4) return "SHA256";
			else if (hashCode == 5) return "SHA384";
			else if (hashCode == 6) return "SHA512";
			else if (hashCode == 255) return "";
			else return "";
		}

		/// <summary>
		/// Entries are separated by ";\r\n    " with no trailing separator. An empty array produces
		/// only the header.
		/// </summary>
		internal static string FormatCipherSuites(int[] suites) {
			TextBuilder text = new TextBuilder();
			text.Append("Cipher Suites:\r\n    ");
			for (int index = 0; index < suites.Length; index++) {
				if (index > 0) text.Append(";\r\n    ");
				text.Append(CipherSuiteNames.GetNameOrCode(suites[index]));
			}
			return (text.GetText());
		}

		internal static string FormatSelectedVersion(int version) {
			TextBuilder text = new TextBuilder();
			text.Append("Selected TLS Version: ");
			switch (version) {
				case 0x0303: {
					text.Append("TLS1.2");
					break;
				}
				case 0x0302: {
					text.Append("TLS1.1");
					break;
				}
				case 0x0301: {
					text.Append("TLS1.0");
					break;
				}
				case 0x0300: {
					text.Append("SSL3.0");
					break;
				}
				default: {
					// Only the low 16 bits are tested for TLS 1.3. Anything else is printed as a
					// decimal number inside "Unknown (...)".
					if (TlsContext.IsTls13Version((short)((version)&(65535)))) {
						text.Append("TLS1.3");
					} else {
						text.Append(("Unknown (" + (version.ToString()) + ")"));
					}
					break;
				}
			}
			return (text.GetText());
		}

		/// <summary>
		/// The flag-to-version mapping here is the same one used by GetMaximumVersion and
		/// GetMinimumVersion. Names are listed from the newest version down.
		/// </summary>
		internal string DescribeEnabledVersions() {
			TextBuilder text = new TextBuilder();
			text.Append("Enabling TLS versions: ");
			if (IsVersionFlagSet()) text.Append("TLS1.3 ");
			if (IsSignatureFlagSet()) text.Append("TLS1.2 ");
			if (IsHashFlagSet()) text.Append("TLS1.1 ");
			if (IsCipherFlagSet()) text.Append("TLS1.0 ");
			if (IsKeyExchangeFlagSet()) text.Append("SSL3.0");
			return (text.GetText());
		}

		internal void LogMessage(string message) {  
			if (!(LogHandshakeBytes)) return;
			ReportSslStatus(("==" + message));
		}
		
		/// <summary>
		/// Each row holds 16 bytes as two-digit uppercase hex, followed by an ASCII column. Bytes
		/// outside 32 to 126 show as '.'.
		/// </summary>
		internal void LogHexDump(string label, byte[] data) {  
			if (!(LogHandshakeBytes)) return;
			string text = (("==" + label + "==(") + ((data.Length).ToString()) + " bytes)\r\n");
			string hexDigits = "0123456789ABCDEF";
			string ascii = "";
			for (int index = 0; index < data.Length; index++) {
				text += hexDigits[((data[index] & (240))) >> 4].ToString() + hexDigits[data[index] & 15].ToString() + " ";
				if (data[index] < 32 || data[index] > 126) {
					ascii += ".";
				} else {
					ascii += ((char)(data[index])).ToString();
				}
				if ((index + 1) % 16 == 0) {
					text += "    " + ascii + "\r\n";
					ascii = "";
				}
			}
			// A short final row is padded with three spaces per missing byte so its ASCII column
			// lines up. For 20 bytes, the second row has 4 bytes and 12 pads.
			if (ascii.Length > 0) {
				for (int pad = 0; pad < (16 - (ascii.Length)); pad++) text += "   ";
				text += "    " + ascii;
			}
			ReportSslStatus(text);
		}

		/// <summary>
		/// Output is gated on allowResumption rather than LogHandshakeBytes. The plain record must
		/// start with the 5-byte record header.
		/// </summary>
		internal void LogRecord(ByteReader record, ByteReader encrypted, bool outgoing) {  
			if (!(allowResumption)) return;
			byte[] plain = record.ToArray();
			byte[] raw = encrypted != null ? encrypted.ToArray() : CharsetHolder.awa;
			TextBuffer2 output = new TextBuffer2();
			TextBuffer2 description = new TextBuffer2();

			int contentType = (plain[0]);
			if (contentType == 22) {
				// Byte 5 is the first byte after the 5-byte header, which holds the handshake
				// message type. A handshake record shorter than 6 bytes cannot be read here.
				int handshakeType = (plain[5]);
				switch (handshakeType) {
					case 1: description.Set("Handshake Protocol: Client Hello"); break;
					case 2: description.Set("Handshake Protocol: Server Hello"); break;
					case 11: description.Set("Handshake Protocol: Certificate"); break;
					case 12: description.Set("Handshake Protocol: Server Key Exchange"); break;
					case 13: description.Set("Handshake Protocol: Certificate Request"); break;
					case 15: description.Set("Handshake Protocol: Certificate Verify"); break;
					case 14: description.Set("Handshake Protocol: Server Hello Done"); break;
					case 16: description.Set("Handshake Protocol: Client Key Exchange"); break;
					case 20: description.Set("Handshake Protocol: Finished"); break;
					case 0: description.Set("Handshake Protocol: Hello Request"); break;
					case 6: description.Set("Handshake Protocol: Hello Retry Request"); break;
					case 4: description.Set("Handshake Protocol: New Session Ticket"); break;
					case 8: description.Set("Handshake Protocol: Encrypted Extensions"); break;
					default: description.Format("Handshake Protocol: Unknown (%d)", new object[] { handshakeType }); break;
				}
			} else if (contentType == 20) {
				description.Set("ChangeCipherSpecProtocol: ChangeCipherSpec");
			} else if (contentType == 21) {
				description.Set("Alert");
			} else if (contentType == 23) {
				description.Set("Application Data Protocol: Application Data");
			} else {
				description.Format("Unknown SSL Content Type (%d)", new object[] { contentType });
			}
			// The reported size is the encrypted length when raw has bytes, otherwise the plain
			// length.
			output.Format("[TLS] %s %s (%d bytes)\r\n", new object[] { outgoing ? "Outgoing" : "Incoming", description.GetText(), (raw.Length != 0 ? raw.Length : plain.Length) });
			// When an encrypted copy is given, it is dumped first and the decrypted bytes follow
			// under a separate heading.
			if (encrypted != null) {
				output.AppendHexDump(raw);
				output.AppendFormat("\r\n-----Decrypted (%d bytes)-----\r\n", new object[] { plain.Length });
			}
			output.AppendHexDump(plain);
			ReportSslStatus(output.GetText());
		}

		/// <summary>
		/// Returns true for exactly the five codes 23, 24, 25, 29 and 30.
		/// </summary>
		public static bool IsSupportedNamedGroup(int group) {
			switch (group) {
				case 23:
				case 24:
				case 25:
				case 29:
					return true;
			}
			return group == 30;
		}

		/// <summary>
		/// Null or blank input becomes an empty string. Otherwise every entry must be
		/// "hash-signature" using the same names ParseSignatureAlgorithmList knows, or ApiException
		/// 202 names the offending entry. The trimmed input is returned unchanged, including its
		/// case.
		/// </summary>
		public static string ValidateTls12SignatureAlgorithms(string value) {
			if (value == null) return "";
			value = value.Trim();
			if (value.Length == 0) return "";
			string[] entries = StringUtil2.SplitBy(value, ",", true, false);
			for (int index = 0; index < entries.Length; index++) {
				string[] parts = StringUtil2.SplitBy(entries[index], "-", true, false);
				if (parts.Length != 2) {
					throw new ApiException(202, "Invalid TLS12SignatureAlgorithms value '" + entries[index] + "'.");
				}
				string hashName = parts[0].Trim().ToLower(System.Globalization.CultureInfo.InvariantCulture);
				string signatureName = parts[1].Trim().ToLower(System.Globalization.CultureInfo.InvariantCulture);
				bool hashValid = hashName.Equals("none") || hashName.Equals("md5") || hashName.Equals("sha1") || hashName.Equals("sha224") || hashName.Equals("sha256") || hashName.Equals("sha384") || hashName.Equals("sha512") || hashName.Equals("all");
				bool signatureValid = signatureName.Equals("anonymous") || signatureName.Equals("rsa") || signatureName.Equals("dsa") || signatureName.Equals("ecdsa") || signatureName.Equals("all");
				if (!(hashValid && signatureValid)) {
					throw new ApiException(202, "Invalid TLS12SignatureAlgorithms value '" + entries[index] + "'.");
				}
			}
			return value;
		}

		public static string ValidateTls13SignatureAlgorithms(string value) {
			if (value == null) return "";
			value = value.Trim();
			if (value.Length == 0) return "";
			string[] entries = StringUtil2.SplitBy(value, ",", true, false);
			for (int index = 0; index < entries.Length; index++) {
				// Each entry passes when the allowed list text contains it. The comparison is
				// case-sensitive here, unlike the TLS 1.2 check.
				if (!"rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448".Contains(entries[index])) {
					throw new ApiException(202, "Invalid TLS13SignatureAlgorithms value '" + entries[index] + "'.");
				}
			}
			return value;
		}

		public static string ValidateSupportedGroups(string value, bool isTls13) {
			if (value == null) return "";
			value = value.Trim();
			if (value.Length == 0) return "";
			string[] entries = StringUtil2.SplitBy(value, ",", true, false);
			// TLS 1.3 allows the x25519, x448 and finite-field groups. Otherwise only the three
			// secp curves are accepted.
			string allowed = isTls13 ? "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192" : "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
			for (int index = 0; index < entries.Length; index++) {
				if (!allowed.Contains(entries[index])) {
					throw new ApiException(202, "Invalid TLSSupportedGroups value '" + entries[index] + "'.");
				}
			}
			return value;
		}

		/// <summary>
		/// A static array shared by every instance, holding one entry left at the default int
		/// value.
		/// </summary>
		public static int[] PointFormats = new int[1];

		/// <summary>
		/// State is checked again after taking the lock, so callers that queued behind a finishing
		/// call return without waiting for data a second time.
		/// </summary>
		internal async Task ConnectAsync() {
			if (connectionState == 20) return;
			try {
				await handshakeLock.WaitAsync();
				if (connectionState != 20) {
					await WaitForDataAsync(1, 0);
					connectionState = 20;
				}
			} finally {
				handshakeLock.Release();
			}
		}

		/// <summary>
		/// The listener is stored before anything can fail, so FailAsync can still notify it. Both
		/// contexts and the negotiated protocol are reset. A client then sends through
		/// SendFinishedAsync, while a server only moves to state 2.
		/// </summary>
		internal async Task AttachListenerAsync(IDataSink recordLayer) {
			alertListener = recordLayer;
			try {
				PreviousContext = SecurityContext = null;
				NegotiatedProtocol = "";
				if (IsClient) {
					await SendFinishedAsync();
				} else {
					connectionState = 2;
				}
			} catch (Exception failure) {
				await FailAsync(failure);
				throw new ApiException(failure);
			}
		}

		/// <summary>
		/// Any exception from ConnectAsync is discarded, and the state becomes 20 regardless of the
		/// outcome. alertListener is only cleared when the state was already 20 on entry.
		/// </summary>
		internal async Task FinishHandshakeAsync() {
			if (connectionState == 20) {
				alertListener = null;
				return;
			}
			try {
				await ConnectAsync();
			} catch (Exception) {
			}
			connectionState = 20;
		}

		/// <summary>
		/// Any bytes left in pendingInput are placed ahead of the new data, so processing sees one
		/// contiguous buffer. A zero-length call returns immediately and leaves pendingInput
		/// untouched.
		/// </summary>
		internal async Task SendDataAsync(byte[] data, int offset, int length) {
			if (length == 0) return;
			Exception failure = null;
			int totalLength = pendingInput != null ? pendingInput.Length : 0;
			ByteReader buffer = new ByteReader((totalLength + length));
			if (totalLength > 0) {
				buffer.Write(pendingInput);
			}
			buffer.Write(data, offset, length);
			try {
				await ProcessFinishedAsync(buffer);
			} catch (Exception caughtError) {
				failure = caughtError;
			}
			// FailAsync runs before rethrowing so the listener and callbacks are told first. An
			// ApiException is rethrown as is, and any other exception is wrapped.
			if (failure != null) {
				await FailAsync(failure);
				if (failure is ApiException) { throw (ApiException)failure; }
				throw new ApiException(failure);
			}
			// Once processing leaves the state at 20, the listener is signalled through ym(true).
			if (connectionState == 20 && alertListener != null) {
				alertListener.ym(true);
			}
		}

		/// <summary>
		/// After the handshake settles, writes go straight to the listener, with fragmentLength
		/// passed twice. Before that, records are processed until IsConnectionOpen returns false,
		/// and only then is the data sent.
		/// </summary>
		internal async Task WriteRecordAsync(byte[] data, int offset, int fragmentLength, int recordLength) {
			if (connectionState == 20 && alertListener != null) {
				await alertListener.d(data, offset, fragmentLength, recordLength, fragmentLength);
				return;
			}
			while (IsConnectionOpen()) {
				await ProcessRecordsAsync();
			}
			try {
				await SendApplicationDataAsync(data, offset, fragmentLength, recordLength);
			} catch (Exception failure) {
				await FailAsync(failure);
				if (failure is ApiException) throw;
				throw new ApiException(failure);
			}
		}

		/// <summary>
		/// The callbacks receive the wrapped error's code but the original cause's message. No
		/// alert is raised while the state is 10.
		/// </summary>
		internal async Task FailAsync(Exception cause) {
			ApiException wrapped;
			if (cause is ApiException) { wrapped = (ApiException)cause; }
			else { wrapped = new ApiException(cause); }
			if (alertListener != null) { alertListener.yf(wrapped); }
			if (callbacks != null) {
				CharsetHolder eventSource = callbacks as CharsetHolder;
				if (eventSource != null) eventSource.FireError(wrapped.GetCode(), cause.Message);
			}
			if (connectionState != 10) {
				await RaiseAlertAsync(wrapped);
			}
		}

		/// <summary>
		/// lastError is set only when callbacks is a ChatSession. The listener's GP call is awaited
		/// whether or not that branch ran.
		/// </summary>
		internal async Task RaiseAlertAsync(ApiException error) {
			if (callbacks != null) {
				ChatSession listener = callbacks as ChatSession;
				if (listener != null) {
					lastError = error;
					listener.mE(error);
				}
			}
			if (alertListener != null) {
				await alertListener.GP();
			}
		}
	}
}
