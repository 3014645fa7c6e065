/*
 * Joins the short member names used by the handshake's state machines to the fields and methods
 * they stand for, and holds the state that those machines share. A pending handshake is a
 * TaskCompletionSource in bwc: Begin creates it, End completes it with success or an error and
 * clears it, and r() reports whether writers must wait on it. The record layer is reached through
 * a RecordSink view of alertListener, which is rebuilt whenever the listener changes. Each
 * launcher fills one state machine's inputs, sets State to -1 and starts it through its builder,
 * returning the Task the machine completes.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Threading.Tasks;

namespace CloudStorage {
	// The managed handshake's other half: the files of ClientHandshake name its state and steps under two sets of
	// names; the short names are joined here to the fields and methods the other files hold, and each state
	// machine that a file holds is started by the launcher that its callers name.
	internal sealed partial class ClientHandshake : HandshakeBase {
		// ---- one state, two names ----
		private bool buk { get { return IsClient; } }
		/// <summary>
		/// Each short property reads and writes the same storage as the name it wraps, so assigning
		/// through either name changes both; the ones with only a getter cannot assign through the
		/// short name.
		/// </summary>
		private TlsContext bum { get { return PreviousContext; } set { PreviousContext = value; } }
		/// <summary>
		/// bun is the context being negotiated and bum the previous one; on resumption
		/// ServerHelloProcessor either makes bum the same object as bun (when bum is null) or
		/// copies bun into it.
		/// </summary>
		private TlsContext bun { get { return SecurityContext; } set { SecurityContext = value; } }
		/// <summary>
		/// The flow code compares and sets these states as plain numbers: ServerHelloProcessor
		/// expects 0 and moves to 1, 8 or 30; the TLS 1.3 server flow ends at 3 or 8; jH sets 20;
		/// r() treats 10 and 20 as no longer waiting.
		/// </summary>
		private int buo { get { return connectionState; } set { connectionState = value; } }
		/// <summary>
		/// On a hello retry this transcript buffer is reset and rebuilt, so any reader holding an
		/// earlier array from it sees stale bytes.
		/// </summary>
		private ByteReader bup { get { return HandshakeMessages; } set { HandshakeMessages = value; } }
		private CertificateHandle bur { get { return Certificate; } set { Certificate = value; } }
		private SessionState bus { get { return requestHandler; } set { requestHandler = value; } }
		/// <summary>
		/// Reads the same requestHandler field as bus but offers no setter.
		/// </summary>
		private SessionState Session { get { return requestHandler; } }
		private string bux { get { return ServerName; } }
		private int buw { get { return extensionMask; } }
		/// <summary>
		/// Under TLS 1.3 the suite chosen by the server must equal one of these entries, or alert
		/// 47 is raised.
		/// </summary>
		private int[] N { get { return CipherSuites; } set { CipherSuites = value; } }
		private int[] buj { get { return PointFormats; } }
		/// <summary>
		/// A TLS 1.3 version from the server must appear in this list; otherwise alert 70 is
		/// raised.
		/// </summary>
		private ObjectList2 bvq { get { return SupportedVersions; } }
		/// <summary>
		/// Each entry is matched by group against the server's key share, and the first match
		/// becomes the session's KeyAgreement.
		/// </summary>
		private ObjectList2 bvu { get { return KeyExchanges; } }
		private string bvr { get { return SignatureAlgorithms; } }
		private string bvs { get { return KeyExchangeGroups; } }
		private string B { get { return SupportedGroups; } }
		private Hashtable bvy { get { return extensionsTable; } }
		private string bvf { get { return NegotiatedProtocol; } set { NegotiatedProtocol = value; } }
		private int bvh { get { return dhKeyBits; } }
		private bool bvj { get { return LogHandshakeBytes; } }
		private bool bvk { get { return allowResumption; } }
		/// <summary>
		/// ServerHelloProcessor clears this before checking the session id and sets it again only
		/// when the cache resumes the session; a ticket sets it in HandshakeFlowRunner.
		/// </summary>
		private bool l { get { return isResumed; } set { isResumed = value; } }
		/// <summary>
		/// Only a non-empty name causes a CLIENT_RANDOM line to be written when a session below
		/// version 772 is resumed.
		/// </summary>
		private string bvn { get { return KeyLogFile; } }
		private VerificationOptions bvo { get { return options; } }
		private bool bwf { get { return SendExtraExtension; } }

		// ---- state of this half ----
		/// <summary>True once TLS 1.3 is negotiated.</summary>
		internal bool bvp;
		/// <summary>Server: ask clients for certificates. bvg: allow weak (anonymous, short DH) key exchanges.</summary>
		internal bool buq, bvg;
		/// <summary>The cipher suites to offer or accept ("" or "*": all; else names or hex codes).</summary>
		internal string buz = "";
		/// <summary>Certificate checks: trusted CA certificates (PEM), key usage, flags (0x80000000: no host-name check),
		/// allowed signature algorithms, strict chain, extra certificates of our chain (PEM).</summary>
		internal string bvm = "", bvx = "", bvd = "", bvl = "";
		internal int bvc;
		internal bool bwe;
		/// <summary>A handshake message split across records (bvb), handshake bytes left over (bul), application data
		/// the sink has not taken yet (bva), our last Finished data (bvz), the peer's QUIC transport parameters (bwk).</summary>
		private byte[] bvb, bul, bva, bvz, bwk;
		/// <summary>Output held back while a flight is built.</summary>
		private ByteReader buy;
		/// <summary>The handshake under way (completed when it ends).</summary>
		private TaskCompletionSource<bool> bwc;
		/// <summary>
		/// Cached so that repeated reads of bwb reuse one wrapper while alertListener stays the
		/// same.
		/// </summary>
		private RecordSink sinkView;
		/// <summary>
		/// Returns null while no listener is set; callers must check before use.
		/// </summary>
		private RecordSink bwb {
			get {
				if (alertListener == null) return null;
				// The check is by reference, so replacing alertListener with another object, even
				// an equal one, builds a new wrapper bound to it.
				if (sinkView == null || !sinkView.Wraps(alertListener)) sinkView = new RecordSink(alertListener, this);
				return sinkView;
			}
		}

		/// <summary>The record layer as the handshake's state machines use it.</summary>
		private sealed class RecordSink {
			private readonly IDataSink sink;
			private readonly ClientHandshake owner;
			public RecordSink(IDataSink sink, ClientHandshake owner) { this.sink = sink; this.owner = owner; }
			/// <summary>
			/// Reference comparison on the interface, so two distinct sinks never count as the
			/// same.
			/// </summary>
			public bool Wraps(IDataSink other) { return sink == other; }
			/// <summary>Hands decrypted data to the application; the count it took.</summary>
			public Task<int> V(byte[] buffer, int offset, int count) { return sink.DeliverDataAsync(buffer, offset, count); }
			/// <summary>Reports application data sent (null: a record of type 3).</summary>
			public void yR(byte[] data) { sink.FireDataSent(data); }
			/// <summary>Writes a record to the connection.</summary>
			public Task d(byte[] data, int offset, int length, int recordType, int plainLength) { return sink.d(data, offset, length, recordType, plainLength); }
			/// <summary>Waits for the handshake under way.</summary>
			public Task GB() { TaskCompletionSource<bool> pending = owner.bwc; return pending == null ? Task.FromResult(true) : pending.Task; }
		}

		// ---- logging, events, configuration ----
		private void cQ(string label, byte[] data) { LogHexDump(label, data ?? CharsetHolder.awa); }
		/// <summary>
		/// Each call builds a new context; the flow assigns the result to bun when a hello arrives
		/// and to bum when no previous context exists.
		/// </summary>
		private TlsContext Cd() { return CreateContext(); }
		private short CO() { return GetMaximumVersion(); }
		private short Ce() { return GetMinimumVersion(); }
		private string Iu(short version) { return GetVersionName(version); }
		private static string IS(int version) { return FormatSelectedVersion(version); }
		private static string In(int[] suites) { return FormatCipherSuites(suites); }
		private string Cf() { return DescribeEnabledVersions(); }
		private bool IK(short version) { return IsVersionSupported(version); }
		/// <summary>Whether SSL 3.0 (C), TLS 1.0 (q), 1.1 (e), 1.2 (W) and 1.3 (U) are enabled.</summary>
		private bool C() { return IsKeyExchangeFlagSet(); }
		private bool q() { return IsCipherFlagSet(); }
		private bool e() { return IsHashFlagSet(); }
		private bool W() { return IsSignatureFlagSet(); }
		private bool U() { return IsVersionFlagSet(); }
		/// <summary>Whether renegotiation is allowed, and whether the peer's whole chain is read.</summary>
		private bool K() { return allowRenegotiation; }
		private bool S() { return GetVerifyCertificates(); }
		/// <summary>True while writes wait for a handshake under way.</summary>
		private bool r() { return bwc != null && buo != 10 && buo != 20; }

		// ---- message helpers ----
		private static int O(ByteReader reader, int sizeBytes, int intSize, ObjectList2 list) { return ParseIntegerList(reader, sizeBytes, intSize, list); }
		/// <summary>
		/// Several short names (e, R, S, f, v, x, J, Q, W) are overloaded, so the one called is
		/// chosen by the argument types, and a change to a parameter list can silently redirect a
		/// call to another overload.
		/// </summary>
		private static int e(ByteReader reader, int sizeBytes, int typeSize, int itemLenSize, ObjectList2 types, ObjectList2 items) { return ParseExtensionList(reader, sizeBytes, typeSize, itemLenSize, types, items); }
		private static ObjectList2 I(CertificateHandle certificate, string schemes) { return FilterSignatureSchemes(certificate, schemes); }
		private static byte[] IO(string value) { return ParseSignatureAlgorithmList(value); }
		private static string IT(int scheme) { return GetHashName(scheme); }
		private static bool fx(int group) { return IsSupportedNamedGroup(group); }
		private byte[] L(byte[] iv, long sequence) { return ApplySequenceNumber(iv, sequence); }
		private ByteReader Y(ByteReader buffer, int offset) { return ExtractRecord(buffer, offset); }
		/// <summary>
		/// ServerHelloProcessor passes a one-element array holding the header version and reads
		/// element 0 back, masked to 16 bits, only when this returns true.
		/// </summary>
		private bool R(ByteReader reader, int[] version) { return TryReadSelectedVersion(reader, version); }
		private byte[] R(byte[] sender, byte[] masterSecret, byte[] messages) { return ComputeMd5Sha1Prf(sender, masterSecret, messages); }
		private void S(ByteReader reader, int length) { ParseApplicationProtocols(reader, length); }
		private ByteReader f(byte contentType, short version) { return CreateRecord(contentType, version); }
		/// <summary>
		/// The casts here and in IC and IE throw InvalidCastException when the CryptoUtils passed
		/// is not a TlsContext.
		/// </summary>
		private byte[] f(CryptoUtils context, byte[] label, bool ours) { return ComputeVerifyData((TlsContext)context, label, ours); }
		private ByteReader ja(byte messageType) { return CreateEmptyRecord(messageType); }
		private void jd(ByteReader record) { PatchRecordLength(record); }
		private void j(byte messageType, ByteReader data, int offset, int count) { SendRecordEntry(messageType, data, offset, count); }
		private byte[] Q(ConnectionContext2 context, byte[] data, int offset, int length, long sequence, byte contentType) { return ProtectRecord(context, data, offset, length, sequence, contentType); }
		private void H(byte[] payload, ByteReader output, long sequence, byte contentType) { WriteEncryptedRecord(payload, output, sequence, contentType); }
		private byte[] pt() { return GetHandshakeBytes(); }
		private void Iy(byte[] preMasterSecret) { SetMasterSecret(preMasterSecret); }
		private void Ia(byte[] buffer) { ClearBuffer(buffer); }
		private byte[] ct(byte[] data, string hashName) { return ComputeVerifyData(data, hashName); }
		private HashAlgorithm jG(string name) { return CreateHashAlgorithm(name); }
		/// <summary>
		/// The as-cast yields null when the decoded message is not a SessionTicket; a null ticket
		/// sends If down the full handshake path.
		/// </summary>
		private SessionTicket IL(byte[] sessionId) { return DecodeHandshakeMessage(sessionId) as SessionTicket; }
		private void IB(SessionState session) { UpdateHandshakeHash(session); }
		/// <summary>
		/// The SSL2-format hello path stores these bytes as the new session id and discards the
		/// bytes it read from the client.
		/// </summary>
		private byte[] CB() { return GenerateRandomBytes(); }
		private ByteReader ph() { return BuildClientHello(); }
		private void v(ByteReader output, int type, byte[] data, int lengthSize) { WriteExtension(output, type, data, lengthSize); }
		private void pe() { SwitchReadContext(); }
		private void v(string ciphers, string signatureAlgorithms, int[] storeTypes, string[] stores, string[] passwords, string[] subjects) { ReportClientHello(ciphers, signatureAlgorithms, storeTypes, stores, passwords, subjects); }
		private void pf() { DeriveHandshakeSecrets(); }
		/// <summary>
		/// The TLS 1.3 server flow calls this with true only after its Finished message has been
		/// sent.
		/// </summary>
		private void Ix(bool useExplicitHash) { ComputeTls13Secrets(useExplicitHash); }
		private void IC(CryptoUtils context) { DeriveKeyBlock((TlsContext)context); }
		private void IE(CryptoUtils context) { RestoreHandshakeState((TlsContext)context); }
		private bool g(byte[] cert, CertificateHandle leaf, uint status, string description) { return VerifyServerCertificate(cert, leaf, status, description); }
		private bool m(byte[] cert, CertificateHandle leaf, uint status, string description) { return VerifyClientCertificate(cert, leaf, status, description); }
		/// <summary>Starts holding output back until pB sends the flight.</summary>
		private void pd() { buy = new ByteReader(); }
		/// <summary>A warning alert of TLS 1.3 with description 1: logged with its remaining bytes.</summary>
		private void jT(ByteReader input) { ReportSslStatus("Warning alert received" + (input.GetRemaining() > 0 ? ": " + StringUtil2.ToHex(input.CopyRange(input.GetPosition(), input.GetRemaining())) : "")); }

		// ---- steps that the files hold as methods ----
		private Task<ByteReader> jw(ByteReader record) { return RecordDecryptStateMachine(record); }
		private Task ju(ByteReader record) { return FragmentReadTask(record); }
		private Task M(ByteReader input, int length) { return ProcessHandshakeRecord(input, length); }
		private Task jn(ByteReader input) { return AlertHandlingStateMachine(input); }
		private Task h(ByteReader buffer, int count) { return BufferCopyStateMachine(buffer, count); }
		private Task jp(ByteReader record) { return Ssl2HandshakeStateMachine(record); }
		private Task<int> j(byte[] buffer, int offset, int length) { return RecordReadStateMachine(buffer, offset, length); }
		private Task pO() { return PendingFlushStateMachine(); }
		private Task Q(ByteReader reader, int length) { return ProcessClientHello(reader, length); }
		private int jL(ByteReader reader) { return ParseServerHello(reader); }
		private Task g(ByteReader reader, int length) { return OnCertificate(reader, length); }
		private Task a(ByteReader reader, int length) { return OnServerKeyExchange(reader, length); }
		private Task W(ByteReader reader, int length) { return OnCertificateRequest13(reader, length); }
		private Task z(ByteReader reader, int length) { return OnCertificateRequest(reader, length); }
		private Task IR(int length) { return ServerHelloDoneProcessor(length); }
		private Task e(ByteReader reader, int length) { return OnCertificateVerify(reader, length); }
		private Task cU(ByteReader reader, int length) { return ClientKeyExchangeSender(reader, length); }
		private Task cL(ByteReader reader, int length) { return FinishedMessageVerifier(reader, length); }
		private Task cf(ByteReader reader, int index) { return RsaKeyExchangeHandler(reader); }
		private Task cj(ByteReader reader, int index) { return OnServerEcdhKeyExchange(reader, index); }
		private Task cc(ByteReader reader, int index) { return OnServerDhKeyExchange(reader, index); }
		private void cY(ByteReader reader, int length) { ProcessRsaClientKeyExchange(reader, length); }
		private void IM(ByteReader reader) { ProcessEcdhClientKeyExchange(reader); }
		private void ch(ByteReader reader, int length) { ProcessDhClientKeyExchange(reader, length); }
		private Task IG(CryptoUtils context) { return ServerHelloSender(context); }
		private Task py() { return ServerHelloDoneSender(); }
		private Task pW() { return NegotiatedParamsLogger(); }
		private Task IV(string messageName) { return UnexpectedMessageAborter(messageName); }
		private Task SendFinishedAsync() { return CipherSpecSwitcher(); }
		private Task pA() { return Ssl2ClientHelloSender(); }
		/// <summary>
		/// Begin runs first so a pending handshake exists before the hello is sent, and writers
		/// checking r() wait for it; after a retry request bwc already exists and Begin keeps it.
		/// </summary>
		private Task pI() { Begin(); return ClientHelloSender(); }
		private Task WaitForDataAsync(int level, int description) { return cM(level, description); }
		/// <summary>Sends close_notify.</summary>
		private Task J() { return cM(1, 0); }

		/// <summary>Processes the records of a buffer; a failure or a close also ends the handshake under way.</summary>
		private async Task ProcessFinishedAsync(ByteReader buffer) {
			// A failure is recorded on the pending handshake before it propagates, so writers
			// waiting in GB see the same error rather than waiting on.
			try {
				await FragmentSendStateMachine(buffer);
			} catch (Exception error) {
				// Other exception types are wrapped so that waiters always receive an
				// ApiException; throw then rethrows the original with its stack trace.
				End(error is ApiException ? (ApiException)error : new ApiException(error));
				throw;
			}
			// Reached only when no exception escaped; if state 20 was set meanwhile, the pending
			// handshake fails with error 276 instead of staying open. End does nothing when no
			// handshake is pending.
			if (buo == 20) End(new ApiException(276, "The connection was closed during the handshake."));
		}
		/// <summary>Waits for the handshake under way to end.</summary>
		private async Task ProcessRecordsAsync() {
			// Completes only when End runs, from jy, jH or ProcessFinishedAsync; if none of them
			// runs, the wait never finishes.
			Begin();
			await bwc.Task;
		}
		/// <summary>
		/// Calling this again while a handshake is pending keeps the existing task, so every waiter
		/// shares one outcome.
		/// </summary>
		private void Begin() { if (bwc == null) bwc = new TaskCompletionSource<bool>(); }
		/// <summary>
		/// Safe to call more than once: after the first call bwc is null and later calls return at
		/// once.
		/// </summary>
		private void End(ApiException error) {
			TaskCompletionSource<bool> pending = bwc;
			if (pending == null) return;
			// Cleared before completion, so code resumed by the completion already sees no pending
			// handshake and r() returns false.
			bwc = null;
			// TrySet is used so a task completed elsewhere does not raise an exception here.
			if (error == null) pending.TrySetResult(true); else pending.TrySetException(error);
		}
		/// <summary>The handshake is over: tells the record layer and releases the writers waiting for it.</summary>
		private Task jy(ApiException error) {
			// Only a null error marks the handshake complete and notifies the listener; any error
			// leaves handshakeComplete false.
			handshakeComplete = error == null;
			if (error == null && alertListener != null) alertListener.OnHandshakeCompleted();
			End(error);
			return Task.FromResult(true);
		}
		/// <summary>A fatal alert from the peer ends the connection with its error.</summary>
		private Task jH(ApiException error) {
			// Setting 20 first means r() stops making writers wait and ProcessFinishedAsync
			// recognises the closed state.
			buo = 20;
			End(error);
			// The rethrown error reaches ProcessFinishedAsync's catch, whose End call then does
			// nothing because bwc was already cleared here.
			throw error;
		}

		// ---- launchers of the state machines the files hold ----
		private static AsyncTaskMethodBuilder NewBuilder() { return AsyncTaskMethodBuilder.Create(); }
		/// <summary>
		/// Each launcher sets State to -1 so MoveNext starts the work instead of resuming; Start
		/// runs MoveNext on the calling thread until its first incomplete await, so part of the
		/// work is done before the Task is returned.
		/// </summary>
		private Task x(ByteReader input, int length) {
			var m = new ServerHelloProcessor { Engine = this, Input = input, RemainingLength = length, State = -1, TaskBuilder = NewBuilder() };
			m.TaskBuilder.Start(ref m); return m.TaskBuilder.Task;
		}
		private Task<int> jB(ByteReader reader) {
			var m = new ExtensionParseTask { Owner = this, Reader = reader, State = -1, Builder = AsyncTaskMethodBuilder<int>.Create() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		private Task S(byte[] input, ByteReader source, string hashName, bool alternate) {
			var m = new VerifyKeyExchangeMachine { Owner = this, Input = input, Source = source, HashName = hashName, IsAlternateMode = alternate, State = -1, Builder = NewBuilder() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		private Task<bool> cP(CertificateHandle chain, ObjectList2 certificates) {
			var m = new ValidateCertificateMachine { Owner = this, CertificateChain = chain, Certificates = certificates, State = -1, Builder = AsyncTaskMethodBuilder<bool>.Create() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		private Task IH(CryptoUtils context) {
			var m = new SendFinished { Owner = this, HashSource = context, State = -1, Builder = NewBuilder() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		private Task II(CryptoUtils context) {
			var m = new EncryptedExtensionsSender { Engine = this, Protocol = context, State = -1, TaskBuilder = NewBuilder() };
			m.TaskBuilder.Start(ref m); return m.TaskBuilder.Task;
		}
		/// <summary>
		/// A null ticket runs the full handshake; a ticket supplies the master secret, marks the
		/// session resumed and sends only ChangeCipherSpec and Finished.
		/// </summary>
		private Task If(SessionTicket ticket) {
			var m = new HandshakeFlowRunner { Engine = this, Ticket = ticket, State = -1, TaskBuilder = NewBuilder() };
			m.TaskBuilder.Start(ref m); return m.TaskBuilder.Task;
		}
		/// <summary>
		/// Runs the SSL2-format hello reader, which rejects versions below 768, normalises the
		/// challenge to 32 bytes and then calls If(null).
		/// </summary>
		private Task Ij(ByteReader record) {
			var m = new KeyScheduleStateMachine { Engine = this, Input = record, State = -1, Builder = NewBuilder() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		/// <summary>
		/// The result replaces the version the client offered and becomes the session's Version.
		/// </summary>
		private Task<short> Ip(short version) {
			var m = new NegotiateVersionMachine { Owner = this, Version = version, State = -1, Builder = AsyncTaskMethodBuilder<short>.Create() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		private Task pK() { var m = new SendCertificateRequestBody { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pX() { var m = new SendCertificate { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pZ() { var m = new SendKeyExchangeFlight { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task Cq() { var m = new CertificateVerifyMachine { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pr() { var m = new SendChangeCipherSpec { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pv() { var m = new SendServerHelloFlight { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pS() { var m = new KeyExchangeMessageBuilder { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pg() { var m = new SendDhKeyExchange { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pN() { var m = new SendEcdhKeyExchange { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pL() { var m = new SendRsaKeyExchange { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task CJ() { var m = new SendRsaClientKeyExchange { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task Cp() { var m = new EcdhClientKeyExchangeMachine { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task CC() { var m = new DhClientKeyExchangeMachine { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task jQ(ByteReader message) { var m = new FinishedSendTask { Owner = this, FinishedRecord = message, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		/// <summary>
		/// Sends bytes from offset 0 up to data.GetLength(); for example a reader holding 10
		/// written bytes sends exactly those 10.
		/// </summary>
		private Task x(byte contentType, short version, ByteReader data) { return J(contentType, version, data.GetArray(), 0, data.GetLength()); }
		private Task J(byte contentType, short version, byte[] data, int offset, int length) {
			var m = new RecordSendTask { Owner = this, ContentType = contentType, ProtocolVersion = version, Data = data, Offset = offset, Length = length, State = -1, Builder = NewBuilder() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}
		private Task jK(ByteReader record) { var m = new FinishedHashTask { Owner = this, Record = record, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task jC(ByteReader record) { var m = new AeadRecordWriteTask { Owner = this, Input = record, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		/// <summary>
		/// Sends the output held back since pd; HandshakeFlowRunner calls it in a finally block so
		/// held messages go out even when building the flight fails.
		/// </summary>
		private Task pB() { var m = new PendingWriteTask { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task pq() { var m = new SessionWaitTask { Owner = this, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		/// <summary>
		/// Level and description are passed through unchanged; for example J sends level 1 with
		/// description 0, and the SSL2 hello reader sends 2 and 40 when no cipher suite is agreed.
		/// </summary>
		private Task cM(int level, int description) { var m = new SendAlert { Owner = this, Level = level, Description = description, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task c(byte description, string message) { var m = new AlertRaiseTask { Owner = this, AlertLevel = description, Message = message, State = -1, Builder = NewBuilder() }; m.Builder.Start(ref m); return m.Builder.Task; }
		private Task SendApplicationDataAsync(byte[] data, int offset, int length, int type) {
			var m = new FragmentWriteTask { Owner = this, Data = data, Offset = offset, Length = length, ContentType = type, State = -1, Builder = NewBuilder() };
			m.Builder.Start(ref m); return m.Builder.Task;
		}

		// ---- the fields of the state machines whose other half the files hold ----
		private sealed partial class KeyScheduleStateMachine {
			/// <summary>
			/// -1 means not started, 0 means suspended on PendingAwaiter, -2 means finished with a
			/// result or an exception.
			/// </summary>
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public ClientHandshake Engine;
			public ByteReader Input;
			/// <summary>
			/// Kept as a field because the awaiter must outlive the return from MoveNext while the
			/// work is suspended.
			/// </summary>
			private TaskAwaiter PendingAwaiter;
			/// <summary>
			/// ClientVersion starts as the version the client offered and is then overwritten by
			/// KeyVersion, the version the engine chose.
			/// </summary>
			private short ClientVersion, KeyVersion;
			/// <summary>
			/// CipherCount is the cipher byte length divided by 3, so 30 bytes gives 10 entries and
			/// 31 bytes also gives 10.
			/// </summary>
			private int CipherCount, Index, ChallengeLength, CipherIndex;
			private int[] CipherList;
			private CipherSuiteNames CipherSuiteInfo;
			/// <summary>
			/// SecretA becomes the session id and Challenge the 32-byte client random; Key and Salt
			/// are scratch buffers set to null once copied, and the others are cleared when
			/// MoveNext finishes.
			/// </summary>
			private byte[] SecretA, Challenge, Key, Salt;
		}
		private sealed partial class KeyExchangeMessageBuilder {
			/// <summary>
			/// These values live on the machine object so they survive from a suspension inside
			/// MoveNext to its resumption.
			/// </summary>
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private ByteReader Message;
			private byte[] Bytes, CaBytes;
			private ChainVerifier CaSource;
			private ObjectList2 CaList;
			private int LengthOffset, TotalLength, Index;
			private TaskAwaiter Awaiter;
		}
	}
}
