/*
 * Holds the client-side state of a TLS-style handshake and the helpers that frame, parse and key
 * its records. Setters store options and host callbacks in fields that the private helpers read
 * later. Incoming bytes are split into whole records by ExtractRecord, which keeps any incomplete
 * tail in pendingInput. Handshake bytes collect in HandshakeMessages, and ComputeTls13Secrets
 * hashes them to derive traffic secrets on PreviousContext. SwitchReadContext must run first so
 * that PreviousContext is set before the secrets or GetKeySchedule use it. Outgoing bytes wait in
 * pendingOutput until ReadPendingOutput drains them.
 */
namespace CloudStorage
{
	using System;
	using System.Collections;
	using System.Security.Cryptography;
	using System.Threading;
	
	
	internal sealed partial class ClientHandshake : HandshakeBase
	{
		/// <summary>
		/// Created with one slot, so at most one holder can enter at a time.
		/// </summary>
		private SemaphoreSlim handshakeLock = new SemaphoreSlim(1, 1);
		private bool IsClient = true;
		private object ExtraState = new object();
		private object Cookie = new object();
		/// <summary>
		/// Tail of a received buffer too short to form a full record; SaveRemainder sets it, and
		/// null means nothing is left over.
		/// </summary>
		private byte[] pendingInput = null;
		private TlsContext PreviousContext = null;
		private TlsContext SecurityContext = null;
		/// <summary>
		/// Volatile so a read from another thread sees the latest write; IsConnectionOpen treats
		/// the values 10 and 20 as closed.
		/// </summary>
		private volatile int connectionState = 0;
		/// <summary>
		/// Running record of handshake bytes; SendRecordEntry appends to it and ComputeTls13Secrets
		/// hashes its contents, so it must be created before either runs.
		/// </summary>
		private ByteReader HandshakeMessages = null;
		private bool allowRenegotiation = false;
		private CertificateHandle Certificate = null;
		private SessionState requestHandler = null;
		private bool CanResumeSession = true;
		private bool handshakeComplete = false;
		private bool SecureRenegotiation = false;
		private ISecuritySource eventLogger = null;
		/// <summary>
		/// Bit mask tested in pairs by the Is...FlagSet methods; the default 65535 has every tested
		/// bit set, so all of them return true until SetNegotiatedOptions changes it.
		/// </summary>
		private int extensionMask = 65535;
		private string ServerName = null;
		private ByteReader receiveBuffer = null;
		/// <summary>
		/// Stored upper-cased; SetHostnamePattern replaces null or empty input with "*".
		/// </summary>
		private string hostnamePattern = "*";
		/// <summary>
		/// Bytes waiting to be handed out by ReadPendingOutput; null means nothing is queued.
		/// </summary>
		private byte[] pendingOutput = null;
		private byte[] pendingRemainder = null;
		private int connectionTimeout = 0;
		private bool SendRenegotiationInfo = true;
		private string SignatureAlgorithmsLegacy = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";
		private string ApplicationProtocols = "";
		private string NegotiatedProtocol = "";
		private bool sendSessionTicket = false;
		private int dhKeyBits = 2048;
		private string SupportedGroups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
		private bool EnableRecordProtection = true;
		private bool LogHandshakeBytes = false;
		private bool allowResumption = false;
		private string clientCertificatePath = "";
		private string clientCertificateKey = "";
		private string KeyLogFile = "";
		private VerificationOptions options = new VerificationOptions();
		private bool isResumed = false;
		private ObjectList2 SupportedVersions = new ObjectList2();
		private int[] CipherSuites = new int[0];
		private string SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
		private string KeyExchangeGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
		private string PreferredKeyGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";
		private ObjectList2 KeyExchanges = new ObjectList2();
		private ObjectList2 KeyShareGroupIds = new ObjectList2();
		private byte[] ExtraExtensions = CharsetHolder.awa;
		private string pskIdentity = "";
		private Hashtable extensionsTable = new Hashtable(6);
		private byte[] RenegotiationInfo = CharsetHolder.awa;
		protected internal ApiException lastError = null;
		private IDataSink alertListener = null;
		private ICloudClient callbacks = null;
		private IServerHost clientEvents = null;
		private bool isSessionOpen = true;
		private bool SendExtraExtension = false;
		private byte[] ClientHandshakeTrafficSecret = null;
		private byte[] ServerHandshakeTrafficSecret = null;
		private byte[] clientTrafficSecret = null;
		private byte[] serverTrafficSecret = null;
		private byte[] QuicTransportParameters = null;
		
		#region Constructors / Destructor
		
		/// <summary>
		/// The first argument goes into IsClient, which decides whether ExtractRecord rejects
		/// records without a recognised content type; the second goes into connectionTimeout.
		/// </summary>
		public ClientHandshake(bool server, int entities)
		{
			IsClient = server;
			connectionTimeout = entities;
		}
		#endregion
		#region Public methods
		
		public void SetAutoVerify(bool value)
		{
			isSessionOpen = value;
		}
		
		public void SetCredentials(CertificateHandle value)
		{
			Certificate = value;
		}
		
		public void SetAllowRenegotiation(bool value)
		{
			allowRenegotiation = value;
		}
		
		public object GetRequestHandler()
		{
			return requestHandler;
		}
		
		public void SetRequestHandler(Object value)
		{
			// Values of any other type are ignored and the current handler is kept.
			if (value is SessionState)
				requestHandler = (SessionState)value;
		}
		
		public void SetEventLogger(ISecuritySource value)
		{
			eventLogger = value;
		}
		
		public void SetNegotiatedOptions(int value)
		{
			extensionMask = value;
		}
		
		public void SetEnableSni(bool value)
		{
			// Sets EnableRecordProtection; no other field changes.
			EnableRecordProtection = value;
		}
		
		public void SetKeyLogFilePath(string value)
		{
			KeyLogFile = value;
		}
		
		public void SetKeyExchangeGroups(string value)
		{
			SupportedGroups = value;
		}
		
		public void SetSignatureAlgorithms(string value)
		{
			SignatureAlgorithmsLegacy = value;
		}
		
		public void SetSignatureSchemes(string value)
		{
			SignatureAlgorithms = value;
		}
		
		public void SetKeyShareGroups(string value)
		{
			KeyExchangeGroups = value;
		}
		
		public void SetGroupPreferences(string value)
		{
			PreferredKeyGroups = value;
		}
		
		public void SetAllowResumption(bool value)
		{
			allowResumption = value;
		}
		
		public void SetClientCertificatePath(string value)
		{
			clientCertificatePath = value;
		}
		
		public void SetClientCertificateKey(string value)
		{
			clientCertificateKey = value;
		}
		
		public void SetOptions(VerificationOptions value)
		{
			options = value;
		}
		
		public void SetProtocolNames(string value)
		{
			ApplicationProtocols = value;
		}
		
		public string GetSelectedProtocol()
		{
			return NegotiatedProtocol;
		}
		
		public void SetSendSessionTicket(bool value)
		{
			sendSessionTicket = value;
		}
		
		public void SetDhKeyBits(int value)
		{
			dhKeyBits = value;
		}
		
		public void SetPskIdentity(string value)
		{
			pskIdentity = value;
		}
		
		/// <summary>
		/// Each flag check tests a two-bit group of extensionMask: 48 covers bits 4 and 5, 192 bits
		/// 6 and 7, 768 bits 8 and 9, 3072 bits 10 and 11, 12288 bits 12 and 13. For example, a
		/// mask of 16 makes this method true and the other four false.
		/// </summary>
		public bool IsKeyExchangeFlagSet()
		{
			return (extensionMask & 48) != 0;
		}
		
		public bool IsCipherFlagSet()
		{
			return (extensionMask & 192) != 0;
		}
		
		public bool IsHashFlagSet()
		{
			return (extensionMask & 768) != 0;
		}
		
		public bool IsSignatureFlagSet()
		{
			return (extensionMask & 3072) != 0;
		}
		
		public bool IsVersionFlagSet()
		{
			return (extensionMask & 12288) != 0;
		}
		
		public void SetServerName(string value)
		{
			ServerName = value;
		}
		
		public string GetHostnamePattern()
		{
			return hostnamePattern;
		}
		
		public void SetHostnamePattern(string value)
		{
			if (value == null || value.Length == 0)
				value = "*";
			// Invariant culture keeps the case mapping the same on every machine; for example
			// "abc" becomes "ABC".
			hostnamePattern = value.ToUpper(System.Globalization.CultureInfo.InvariantCulture);
		}
		
		public void SetUseExtendedMaster(bool value)
		{
			CanResumeSession = value;
		}
		
		public bool IsHandshakeComplete()
		{
			return handshakeComplete;
		}
		
		public void SetHandshakeComplete(bool value)
		{
			handshakeComplete = value;
		}
		
		public void SetVerifyCertificates(bool value)
		{
			// Sets SendRenegotiationInfo; GetVerifyCertificates reads the same field back.
			SendRenegotiationInfo = value;
		}
		
		public bool GetVerifyCertificates()
		{
			return SendRenegotiationInfo;
		}
		
		public void SetSessionId(byte[] value)
		{
			ExtraExtensions = value;
		}
		
		public bool IsConnectionOpen()
		{
			// Any value other than 10 or 20 counts as open, including the starting value 0.
			return connectionState != 10 && connectionState != 20;
		}
		
		public Object GetPlaceholder()
		{
			return null;
		}
		
		public Hashtable GetExtensionsTable()
		{
			return extensionsTable;
		}
		
		public CipherSuiteNames GetKeySchedule()
		{
			// Throws if PreviousContext is still null, which it is until SwitchReadContext has
			// run.
			return PreviousContext.ReadState.Suite;
		}
		
		public byte[] GetClientHandshakeSecret()
		{
			return ClientHandshakeTrafficSecret;
		}
		
		public byte[] GetServerHandshakeSecret()
		{
			return ServerHandshakeTrafficSecret;
		}
		
		public byte[] GetClientTrafficSecret()
		{
			return clientTrafficSecret;
		}
		
		public byte[] GetServerTrafficSecret()
		{
			return serverTrafficSecret;
		}
		
		public void SetHandshakeAborted(bool value)
		{
			SendExtraExtension = value;
		}
		
		public byte[] GetResumptionSecret()
		{
			return QuicTransportParameters;
		}
		
		public void SetResumptionSecret(byte[] value)
		{
			QuicTransportParameters = value;
		}
		
		public bool HasPendingOutput()
		{
			return pendingOutput != null;
		}
		
		public int ReadPendingOutput(byte[] rpms, int offset, int limit)
		{
			// The count is capped first by the room left in the caller's buffer and then by the
			// bytes queued. For example, with a 10-byte queue, an 8-byte buffer, offset 2 and
			// limit 100, the count is min(6,100)=6 and then min(10,6)=6, so 6 bytes are copied and
			// 4 stay queued. pendingOutput must not be null, which callers can check with
			// HasPendingOutput.
			limit = System.Math.Min(rpms.Length - offset, limit);
			limit = System.Math.Min(pendingOutput.Length, limit);
			System.Array.Copy(pendingOutput, 0, rpms, offset, limit);
			if (limit < pendingOutput.Length) {
				// The unread tail becomes the new queue, so the next call starts where this one
				// stopped.
				pendingOutput = StringUtil2.Copy(pendingOutput, limit, pendingOutput.Length - limit);
			} else {
				pendingOutput = null;
			}
			
			return limit;
		}
		
		public void SetCallbacks(Object state)
		{
			// Both checks run independently, so one object that implements both interfaces fills
			// both fields. A value matching neither leaves both fields unchanged.
			if (state is ICloudClient)
				callbacks = (ICloudClient)state;
			if (state is IServerHost)
				clientEvents = (IServerHost)state;
		}
		#endregion
		#region Private methods
		
		private HashAlgorithm CreateHashAlgorithm(string algorithmName)
		{
			// PreviousContext is checked first and SecurityContext only if the first test fails.
			// HashFactory.CreateHash is used when either context reports IsTls10To12 but neither
			// IsSsl3 nor IsTls12; in every other case, including both contexts null,
			// HashFactory.CreateHashAlgorithm is used.
			bool useManagedHashFirst = (PreviousContext != null && PreviousContext.IsTls10To12() && !PreviousContext.IsSsl3() && !PreviousContext.IsTls12());
			if (!useManagedHashFirst)
				useManagedHashFirst = (SecurityContext != null && SecurityContext.IsTls10To12() && !SecurityContext.IsSsl3() && !SecurityContext.IsTls12());
			
			if (useManagedHashFirst) {
				return HashFactory.CreateHash(algorithmName);
			}
			
			return HashFactory.CreateHashAlgorithm(algorithmName);
		}
		
		private void RaiseAlert(int e, string es)
		{
			if (alertListener != null) {
				// The alert listener receives a new ApiException built from the code and text.
				alertListener.yf(new ApiException(e, es));
			}
			if (callbacks != null) {
				// FireError is reached only when the callbacks object is also a CharsetHolder;
				// other callback types get no error event from here.
				CharsetHolder holder = (object)callbacks as CharsetHolder;
				if (holder != null) {
					holder.FireError(e, es);
				}
			}
		}
		
		private void ReportSslStatus(string value)
		{
			if (callbacks != null) {
				callbacks.FireSSLStatus(value);
			}
		}
		
		private bool VerifyServerCertificate(byte[] cert, CertificateHandle leaf, uint validationStatus, string validationDesc)
		{
			if (callbacks != null) {
				
				// The host receives the default verdict (accept only when the status equals ChainOk)
				// and may overwrite accept[0] to change it.
				bool[] accept = new bool[] {
					validationStatus == HostNameMatcher.ChainOk
				};
				
				if (validationStatus != HostNameMatcher.ChainOk) {
					// The failing status goes in front of the description as hex in brackets, so
					// the host sees the raw code together with the text.
					validationDesc = "[" + StringUtil2.HexOf((int)validationStatus) + "] " + validationDesc;
				}
				
				callbacks.FireSSLServerAuthentication(cert, leaf.SubjectName(), leaf.IssuerName(), validationDesc, accept);
				return accept[0];
			}
			// With no host callbacks, only a status equal to ChainOk is accepted.
			return validationStatus == HostNameMatcher.ChainOk;
		}
		
		private void ReportClientHello(string sMsgToSend, string hexMsg, int[] arr, string[] strs, string[] strs2, string[] strs3)
		{
			if (clientEvents != null)
				clientEvents.u("", sMsgToSend, hexMsg, arr, strs, strs2, strs3);
		}
		
		/// <summary>
		/// Works like VerifyServerCertificate but reports through clientEvents: the default verdict
		/// is status equal to ChainOk, the host may overwrite accept[0], and with no clientEvents
		/// only ChainOk passes.
		/// </summary>
		private bool VerifyClientCertificate(byte[] cert, CertificateHandle leaf, uint validationStatus, string validationDesc)
		{
			if (clientEvents != null) {
				
				bool[] accept = new bool[] {
					validationStatus == HostNameMatcher.ChainOk
				};
				
				if (validationStatus != HostNameMatcher.ChainOk) {
					validationDesc = "[" + StringUtil2.HexOf((int)validationStatus) + "] " + validationDesc;
				}
				clientEvents.s("", cert, leaf.SubjectName(), leaf.IssuerName(), validationDesc, accept);
				return accept[0];
			}
			return validationStatus == HostNameMatcher.ChainOk;
		}
		
		private void InitializeReceiveBuffer()
		{
			// Replaces any earlier receive buffer, so bytes it held are dropped.
			receiveBuffer = new ByteReader(16384);
		}
		
		private void PatchRecordLength(ByteReader record)
		{
			// The first 4 bytes are a type byte and a 24-bit length, so the length excludes them;
			// for example, a 40-byte message gets 36 written at offset 1. Used to fill in the zero
			// length left by CreateEmptyRecord once the body is written.
			int length = record.GetLength() - 4;
			record.SetUInt24At(1, length);
		}
		
		/// <summary>
		/// Writes a 3-byte prefix: the content type, then the 16-bit version.
		/// </summary>
		private ByteReader CreateRecord(byte contentType, short version)
		{
			ByteReader record = new ByteReader();
			record.WriteByte(contentType);
			record.WriteInt16(version);
			return record;
		}
		
		private ByteReader CreateEmptyRecord(byte messageType)
		{
			ByteReader record = new ByteReader();
			record.WriteByte(messageType);
			// A zero placeholder that PatchRecordLength later overwrites with the body length.
			record.WriteUInt24(0);
			return record;
		}
		
		/// <summary>
		/// Reads a length prefix of sizeBytes bytes, then whole integers of intSize bytes until
		/// that many bytes are used, adding each to list. Returns the prefix plus the body; for
		/// example, sizeBytes 2 with a prefix of 6 and intSize 2 adds three values and returns 8. A
		/// zero prefix adds nothing and returns sizeBytes.
		/// </summary>
		private static int ParseIntegerList(ByteReader reader, int sizeBytes, int intSize, ObjectList2 list)
		{
			int consumed = 0;
			int total = 0;
			switch (sizeBytes) {
			case 1:
				total = reader.ReadUInt8();
				break;
			case 2:
				total = reader.ReadInt16();
				break;
			case 3:
				total = reader.ReadUInt24();
				break;
			case 4:
				total = reader.ReadInt32();
				break;
			default:
				throw new ApiException("Invalid sizeBytes=" + sizeBytes.ToString());
			}
			// If total is not a multiple of intSize, the last read goes past the declared end,
			// because the loop only stops once consumed reaches or passes total.
			while (consumed < total) {
				switch (intSize) {
				case 1:
					int value1 = reader.ReadUInt8();
					list.Add(value1);
					consumed += intSize;
					break;
				case 2:
					int value2 = reader.ReadInt16();
					list.Add(value2);
					consumed += intSize;
					break;
				case 3:
					int value3 = reader.ReadUInt24();
					list.Add(value3);
					consumed += intSize;
					break;
				case 4:
					int value4 = reader.ReadInt32();
					list.Add(value4);
					consumed += intSize;
					break;
				default:
					consumed += intSize;
					throw new ApiException("Invalid intSize=" + intSize.ToString());
				}
			}
			return consumed + sizeBytes;
		}
		
		/// <summary>
		/// The returned count covers the prefix as well as every entry, because consumed starts at
		/// sizeBytes and the loop runs until the body of total bytes is used. A typeSize of 0 reads
		/// no type and adds nothing to types, but every entry still adds its bytes to items.
		/// </summary>
		private static int ParseExtensionList(ByteReader reader, int sizeBytes, int typeSize, int itemLenSize, ObjectList2 types, ObjectList2 items)
		{
			int consumed = 0;
			int total = 0;
			switch (sizeBytes) {
			case 1:
				total = reader.ReadUInt8();
				break;
			case 2:
				total = reader.ReadInt16();
				break;
			case 3:
				total = reader.ReadUInt24();
				break;
			case 4:
				total = reader.ReadInt32();
				break;
			default:
				throw new ApiException("Invalid sizeBytes=" + sizeBytes.ToString());
			}
			consumed += sizeBytes;
			// For example, with sizeBytes, typeSize and itemLenSize all 2 and a prefix of 9, one
			// entry with a 5-byte body gives 2+2+2+5=11, which equals 9+2, so the loop ends and 11
			// is returned.
			while (consumed < total + sizeBytes) {
				int itemType = 0;
				switch (typeSize) {
				case 0:
					break;
				case 1:
					itemType = reader.ReadUInt8();
					types.Add(itemType);
					break;
				case 2:
					itemType = reader.ReadInt16();
					types.Add(itemType);
					break;
				case 3:
					itemType = reader.ReadUInt24();
					types.Add(itemType);
					break;
				case 4:
					itemType = reader.ReadInt32();
					types.Add(itemType);
					break;
				default:
					throw new ApiException("Invalid typeSize=" + typeSize.ToString());
				}
				consumed += typeSize;
				int itemLength = 0;
				switch (itemLenSize) {
				case 1:
					itemLength = reader.ReadUInt8();
					break;
				case 2:
					itemLength = reader.ReadInt16();
					break;
				case 3:
					itemLength = reader.ReadUInt24();
					break;
				case 4:
					itemLength = reader.ReadInt32();
					break;
				default:
					throw new ApiException("Invalid itemLenSize=" + itemLenSize.ToString());
				}
				consumed += itemLenSize;
				byte[] item = reader.ReadBytes(itemLength);
				consumed += itemLength;
				items.Add(item);
			}
			return consumed;
		}
		
		/// <summary>
		/// Reads two 32-bit words, an id with a 1-byte length, data with a 2-byte length and then
		/// an extension list with 2-byte prefix, type and length fields, and returns the total
		/// number of bytes read. For example, a 32-byte id, 2 data bytes and an empty extension
		/// list give 8+1+32+2+2+2=47.
		/// </summary>
		private int ParseServerHello(ByteReader reader)
		{
			int consumed = 0;
			int firstWord = reader.ReadInt32();
			consumed += 4;
			int secondWord = reader.ReadInt32();
			consumed += 4;
			int idLength = reader.ReadUInt8();
			consumed++;
			byte[] id = reader.ReadBytes(idLength);
			consumed += idLength;
			int dataLength = reader.ReadInt16();
			consumed += 2;
			byte[] data = reader.ReadBytes(dataLength);
			consumed += data.Length;
			ObjectList2 types = new ObjectList2();
			ObjectList2 items = new ObjectList2();
			consumed += ParseExtensionList(reader, 2, 2, 2, types, items);
			return consumed;
		}
		
		private void SendRecordEntry(byte contentType, ByteReader data, int offset, int count)
		{
			// Content type 0 appends nothing; every other type appends the given range of bytes to
			// HandshakeMessages.
			if (contentType == 0)
				return;
			HandshakeMessages.Write(data.GetArray(), offset, count);
		}
		
		internal byte[] ApplySequenceNumber(byte[] iv, long sequence)
		{
			// The IV is copied so the stored one stays unchanged for later records.
			byte[] nonce = StringUtil2.CopyAll(iv);
			for (int n = 0; n < 8; n++) {
				// The sequence number is XORed big-endian into the last 8 bytes of the copy; for
				// example, sequence 1 changes only the final byte, and 256 changes only the
				// second-to-last. Earlier bytes are unchanged, so the IV must be at least 8 bytes
				// long.
				nonce[nonce.Length - n - 1] ^= (byte)(sequence >> n * 8 & 255L);
			}
			return nonce;
		}
		
		private void SaveRemainder(ByteReader buffer, int offset)
		{
			int remaining = buffer.GetLength() - offset;
			if (remaining == 0) {
				pendingInput = null;
			} else {
				pendingInput = buffer.CopyFrom(offset);
			}
		}
		
		/// <summary>
		/// Returns a view of one whole record starting at offset, or null after saving the rest in
		/// pendingInput when more bytes are needed. A recognised content type means a 5-byte header
		/// whose 16-bit length is at offset+3, so a length of 16 needs 21 bytes.
		/// </summary>
		private ByteReader ExtractRecord(ByteReader buffer, int offset)
		{
			int available = buffer.GetLength() - offset;
			if (available < 5) {
				SaveRemainder(buffer, offset);
				return null;
			}
			byte contentType = buffer.GetByteAt(offset);
			if (HostNameMatcher.IsContentType(contentType)) {
				int length = buffer.GetUInt16At(offset + 3);
				if (available < length + 5) {
					SaveRemainder(buffer, offset);
					return null;
				}
				int recordLength = length + 5;
				return new ByteReader(buffer.GetArray(), offset, recordLength);
			}
			// In client mode, any first byte that is not a known content type is rejected straight
			// away.
			if (IsClient) {
				throw new ApiException(276, "Unrecognized SSL packet data received.");
			}
			// Otherwise the record has a 2-byte header whose top bit is cleared to get the length;
			// for example, bytes 0x80 0x2E give 0x802E & 0x7FFF = 46, so the record is 48 bytes.
			int ssl2Length = buffer.GetUInt16At(offset) & 32767;
			if (available < ssl2Length + 2) {
				SaveRemainder(buffer, offset);
				return null;
			}
			return new ByteReader(buffer.GetArray(), offset, ssl2Length + 2);
		}
		
		private void SendAlertRecord(ByteReader record)
		{
			SendRecordEntry(21, record, 0, record.GetLength());
		}
		
		private void SwitchReadContext()
		{
			// On the first switch PreviousContext has not been set yet and takes the same object
			// as SecurityContext.
			if (PreviousContext == null)
				PreviousContext = SecurityContext;
			PreviousContext.ReadState = SecurityContext.ReadState;
			// The read state is moved over and activated before the context values are copied and
			// the PRF hash id is set, so later reads use the new state.
			PreviousContext.ReadState.Activate();
			ReportSslStatus("ChangeCipherSpec message received. Switching read context");
			PreviousContext.CopyFrom(SecurityContext);
			PreviousContext.SetPrfHashId();
		}
		
		// derives the TLS 1.3 client and server traffic secrets, the exporter secret
		// and the traffic keys and IVs from the handshake messages seen so far
		private void ComputeTls13Secrets(bool useExplicitHash)
		{
			byte[] handshakeBytes = GetHandshakeBytes();
			LogHexDump("data for h4, hsMessages", handshakeBytes);
			// The transcript hash h4 covers every handshake byte in HandshakeMessages at this
			// point, so the derived secrets depend on which messages were appended before this
			// call.
			byte[] h4 = PreviousContext.HashTranscript(handshakeBytes);
			LogHexDump("h4", h4);
			CipherSuiteNames hi = PreviousContext.GetFinishedSuite(useExplicitHash);
			
			// The three secrets must be derived before the keys and IVs below, because those are
			// expanded from clientTrafficSecret and serverTrafficSecret. Key lengths come from
			// hi.GetKeyLength() and IV lengths from hi.GetIvLength().
			clientTrafficSecret = CipherSuiteNames.DeriveSecret(hi.GetHkdfHash(), PreviousContext.MasterSecret, HostNameMatcher.ClientApplicationTrafficLabel, h4, HostNameMatcher.LabelPrefixKind);
			// Key log entries are written only when KeyLogFile is non-empty, and each is labelled
			// and keyed by the client random.
			if (KeyLogFile.Length > 0)
				AppendToLog("CLIENT_TRAFFIC_SECRET_0", PreviousContext.ClientRandom, clientTrafficSecret);
			LogHexDump("context.Tls13_ClientTrafficSecret", clientTrafficSecret);
			
			serverTrafficSecret = CipherSuiteNames.DeriveSecret(hi.GetHkdfHash(), PreviousContext.MasterSecret, HostNameMatcher.ServerApplicationTrafficLabel, h4, HostNameMatcher.LabelPrefixKind);
			if (KeyLogFile.Length > 0)
				AppendToLog("SERVER_TRAFFIC_SECRET_0", PreviousContext.ClientRandom, serverTrafficSecret);
			LogHexDump("context.Tls13_ServerTrafficSecret", serverTrafficSecret);
			
			PreviousContext.ExporterSecret = CipherSuiteNames.DeriveSecret(hi.GetHkdfHash(), PreviousContext.MasterSecret, HostNameMatcher.ExporterMasterLabel, h4, HostNameMatcher.LabelPrefixKind);
			if (KeyLogFile.Length > 0)
				AppendToLog("EXPORTER_SECRET", PreviousContext.ClientRandom, PreviousContext.ExporterSecret);
			LogHexDump("context.Tls13_ExportSecret", PreviousContext.ExporterSecret);
			// Each key and IV is expanded from its own side's traffic secret with the labels "key"
			// and "iv".
			PreviousContext.ClientTrafficKey = CipherSuiteNames.HkdfExpandLabel(hi.GetHkdfHash(), clientTrafficSecret, StringUtil2.RawBytes("key"), CharsetHolder.awa, hi.GetKeyLength(), HostNameMatcher.LabelPrefixKind);
			LogHexDump("context.Tls13_ClientTrafficKey", PreviousContext.ClientTrafficKey);
			PreviousContext.ClientTrafficIv = CipherSuiteNames.HkdfExpandLabel(hi.GetHkdfHash(), clientTrafficSecret, StringUtil2.RawBytes("iv"), CharsetHolder.awa, hi.GetIvLength(), HostNameMatcher.LabelPrefixKind);
			LogHexDump("context.Tls13_ClientTrafficIV", PreviousContext.ClientTrafficIv);
			PreviousContext.ServerTrafficKey = CipherSuiteNames.HkdfExpandLabel(hi.GetHkdfHash(), serverTrafficSecret, StringUtil2.RawBytes("key"), CharsetHolder.awa, hi.GetKeyLength(), HostNameMatcher.LabelPrefixKind);
			LogHexDump("context.Tls13_ServerTrafficKey", PreviousContext.ServerTrafficKey);
			PreviousContext.ServerTrafficIv = CipherSuiteNames.HkdfExpandLabel(hi.GetHkdfHash(), serverTrafficSecret, StringUtil2.RawBytes("iv"), CharsetHolder.awa, hi.GetIvLength(), HostNameMatcher.LabelPrefixKind);
			LogHexDump("context.Tls13_ServerTrafficIV", PreviousContext.ServerTrafficIv);
		}
		
		/// <summary>
		/// Maps each comma-separated name to a scheme code and keeps only the codes the
		/// certificate's key can use, in input order and with duplicates kept. A null certificate
		/// counts as key type 0, and key types other than 1, 3 and 4 produce an empty list.
		/// </summary>
		private static ObjectList2 FilterSignatureSchemes(CertificateHandle certificate, string schemes)
		{
			string[] names = StringUtil2.SplitBy(schemes, ",", true, false);
			int[] codes = new int[names.Length];
			for (int n = 0; n < names.Length; n++) {
				codes[n] = HostNameMatcher.SchemeCode(names[n]);
			}
			ObjectList2 result = new ObjectList2();
			int keyType = 0;
			if (certificate != null) {
				keyType = certificate.KeyType();
			}
			// Key type 1 keeps only the six listed codes and ignores the key's details.
			if (keyType == 1) {
				for (int n = 0; n < codes.Length; n++) {
					int code = codes[n];
					switch (code) {
					case 1025:
					case 1281:
					case 1537:
					case 2052:
					case 2053:
					case 2054:
						result.Add(code);
						break;
					}
				}
			} else if (keyType == 3) {
				// For key type 3 each curve code matches one scheme code; for example, curve 1
				// keeps every 1283 in the input and drops everything else.
				int curve = ChainValidator.EcKeyOf(certificate).CurveCode;
				for (int n = 0; n < codes.Length; n++) {
					int code = codes[n];
					if (curve == 0 && code == 1027) {
						result.Add(code);
					} else if (curve == 1 && code == 1283) {
						result.Add(code);
					} else if (curve == 2 && code == 1539) {
						result.Add(code);
					}
				}
			} else if (keyType == 4) {
				// Key type 4 works the same way: curve 3 keeps 2055, curve 4 keeps 2056, and any
				// other curve keeps nothing.
				int curve = ChainValidator.EdKeyOf(certificate).CurveCode;
				for (int n = 0; n < codes.Length; n++) {
					int code = codes[n];
					if (curve == 3 && code == 2055) {
						result.Add(code);
					} else if (curve == 4 && code == 2056) {
						result.Add(code);
					}
				}
			}
			return result;
		}
		#endregion
	}
}
