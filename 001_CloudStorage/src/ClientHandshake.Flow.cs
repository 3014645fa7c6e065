/*
 * Runs separate steps of a TLS/SSL handshake for ClientHandshake, with each step written by hand
 * as an async state machine class. In each class, MoveNext starts that class's RunAsync once and
 * waits on its task if the task has not finished. When the task completes, MoveNext releases the
 * class's large fields and finishes its builder with either a result or the caught exception.
 * ServerHelloProcessor parses a ServerHello, fills the shared Engine.bun object, sets Engine.bvp
 * from CryptoUtils.IsTls13Version and leaves a code in Engine.buo. HandshakeFlowRunner branches on
 * bvp and that shared state to choose which Engine steps to await. KeyScheduleStateMachine reads a
 * ClientHello in SSL2 record format, and EncryptedExtensionsSender builds and sends an
 * EncryptedExtensions message.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal sealed partial class ClientHandshake : HandshakeBase
    {
        private sealed partial class KeyScheduleStateMachine : IAsyncStateMachine
        {
            /// <summary>
            /// Any State other than 0 starts RunAsync here. State 0 means the continuation
            /// registered below has fired, so the awaiter is already stored and only its result is
            /// taken.
            /// </summary>
            void IAsyncStateMachine.MoveNext()
            {
                int state = State;
                try
                {
                    if (state != 0)
                    {
                        PendingAwaiter = RunAsync().GetAwaiter();
                        if (!PendingAwaiter.IsCompleted)
                        {
                            // State 0 records that a continuation is pending, so the builder's
                            // call back into MoveNext skips straight to GetResult. The local copy
                            // of this is passed by ref because the builder's API takes the state
                            // machine by reference.
                            State = 0;
                            KeyScheduleStateMachine self = this;
                            Builder.AwaitUnsafeOnCompleted(ref PendingAwaiter, ref self);
                            return;
                        }
                    }
                    // The field is reset before GetResult so it no longer holds the finished task.
                    // GetResult rethrows any exception from RunAsync into the catch below.
                    TaskAwaiter awaiter = PendingAwaiter;
                    PendingAwaiter = default(TaskAwaiter);
                    State = -1;
                    awaiter.GetResult();
                }
                catch (Exception ex)
                {
                    State = -2;
                    // The success path and the failure path both null the array and object fields,
                    // so the cipher list, SecretA and Challenge are no longer held through this
                    // object once it finishes.
                    CipherList = null;
                    CipherSuiteInfo = null;
                    SecretA = null;
                    Challenge = null;
                    Builder.SetException(ex);
                    return;
                }
                State = -2;
                CipherList = null;
                CipherSuiteInfo = null;
                SecretA = null;
                Challenge = null;
                Builder.SetResult();
            }

            /// <summary>
            /// Reads the fixed SSL2 ClientHello layout in order: the version, then three 16-bit
            /// lengths for the cipher list, session id and challenge, then those three fields. Each
            /// read depends on every earlier read having consumed exactly its own bytes.
            /// </summary>
            private async Task RunAsync()
            {
                Engine.ReportSslStatus("ClientHello (SSL2) message received");
                ClientVersion = Input.ReadInt16();
                // 768 is the 0x0300 wire value. A lower version is refused before any other field
                // is read.
                if (ClientVersion < 768)
                {
                    throw new ApiException(278, "SSL2 not supported");
                }
                // A new session object from Engine.Cd() replaces Engine.bun. The offered version
                // is recorded before the value awaited from Engine.Ip overwrites ClientVersion.
                Engine.bun = Engine.Cd();
                Engine.bun.OfferedVersion = ClientVersion;
                KeyVersion = await Engine.Ip(ClientVersion);
                ClientVersion = KeyVersion;
                Engine.bun.Version = ClientVersion;
                // Each SSL2 cipher spec is three bytes and is read below as one 24-bit value, so
                // the byte length is divided by 3. For example, 30 bytes give 10 entries.
                CipherCount = Input.ReadInt16() / 3;
                Index = Input.ReadInt16();
                ChallengeLength = Input.ReadInt16();
                CipherList = new int[CipherCount];
                for (CipherIndex = 0; CipherIndex < CipherCount; CipherIndex++)
                {
                    CipherList[CipherIndex] = Input.ReadUInt24();
                }
                Engine.ReportSslStatus(ClientHandshake.In(CipherList));
                CipherSuiteInfo = CipherSuiteNames.ChooseServerSuite(CipherList, Engine.bur, null, Engine.buz, Engine.buq, Engine.bvg, false, Engine.CO());
                // When no suite is chosen, Engine.cM(2, 40) is awaited first, and then the step
                // fails with an ApiException.
                if (CipherSuiteInfo == null)
                {
                    await Engine.cM(2, 40);
                    throw new ApiException(278, "Could not agree on a cipher suite");
                }
                Engine.ReportSslStatus(ClientHandshake.IS(ClientVersion));
                Engine.ReportSslStatus("Selected Cipher Suite: " + CipherSuiteInfo);
                // Reading the session-id field keeps Input positioned on the challenge that
                // follows it. The value kept in SecretA, and stored later as SessionId, is
                // whatever Engine.CB() returns.
                SecretA = Input.ReadBytes(Index);
                SecretA = Engine.CB();
                Challenge = Input.ReadBytes(ChallengeLength);
                // The challenge becomes exactly 32 bytes for ClientRandom. A challenge under 16
                // bytes is rejected, and one of exactly 32 bytes is kept unchanged.
                if (ChallengeLength < 16)
                {
                    throw new ApiException(278, "SSL2 ClientHello challenge too short");
                }
                else if (ChallengeLength >= 16 && ChallengeLength < 32)
                {
                    // A challenge of 16 to 31 bytes is right-aligned in a zeroed 32-byte array, so
                    // its leading bytes are zero. For example, a 20-byte challenge lands at
                    // offsets 12 to 31.
                    Key = new byte[32];
                    Array.Copy(Challenge, 0, Key, Key.Length - ChallengeLength, ChallengeLength);
                    Challenge = Key;
                    Key = null;
                }
                else if (ChallengeLength > 32)
                {
                    // A challenge longer than 32 bytes keeps only its last 32 bytes. For a 40-byte
                    // challenge, offsets 8 to 39 are kept.
                    Salt = new byte[32];
                    Array.Copy(Challenge, Challenge.Length - Salt.Length, Salt, 0, Salt.Length);
                    Challenge = Salt;
                    Salt = null;
                }
                Engine.bun.SessionId = SecretA;
                Engine.bun.ClientRandom = Challenge;
                // Both directions get the same suite and compression 0 before SetPrfHashId runs.
                // Engine.If is awaited only after the session object has been filled in.
                Engine.bun.ReadState.SelectSuiteOf(CipherSuiteInfo);
                Engine.bun.WriteState.SelectSuiteOf(CipherSuiteInfo);
                Engine.bun.ReadState.SetCompression(0);
                Engine.bun.WriteState.SetCompression(0);
                Engine.bun.SetPrfHashId();
                await Engine.If(null);
            }

            /// <summary>
            /// Nothing needs to be linked here: the state machine is a class, and the builder
            /// already holds a reference to it.
            /// </summary>
            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
            {
            }
        }

        /// <summary>
        /// Builds one EncryptedExtensions message and sends it, using the same single-step MoveNext
        /// pattern as the other classes in this file.
        /// </summary>
        private sealed class EncryptedExtensionsSender : IAsyncStateMachine
        {
            public int State;
            public AsyncTaskMethodBuilder TaskBuilder;
            public CryptoUtils Protocol;
            public ClientHandshake Engine;
            private ByteReader Message;
            private ByteReader Extensions;
            private TaskAwaiter PendingAwaiter;

            public EncryptedExtensionsSender()
            {
            }

            /// <summary>
            /// Same MoveNext pattern as KeyScheduleStateMachine, except that only Message and
            /// Extensions are released.
            /// </summary>
            void IAsyncStateMachine.MoveNext()
            {
                int state = State;
                try
                {
                    if (state != 0)
                    {
                        PendingAwaiter = RunAsync().GetAwaiter();
                        if (!PendingAwaiter.IsCompleted)
                        {
                            State = 0;
                            EncryptedExtensionsSender self = this;
                            TaskBuilder.AwaitUnsafeOnCompleted(ref PendingAwaiter, ref self);
                            return;
                        }
                    }
                    TaskAwaiter awaiter = PendingAwaiter;
                    PendingAwaiter = default(TaskAwaiter);
                    State = -1;
                    awaiter.GetResult();
                }
                catch (Exception ex)
                {
                    State = -2;
                    Message = null;
                    Extensions = null;
                    TaskBuilder.SetException(ex);
                    return;
                }
                State = -2;
                Message = null;
                Extensions = null;
                TaskBuilder.SetResult();
            }

            private async Task RunAsync()
            {
                // Engine.ja(8) supplies the message buffer. The extension block is written with
                // its 16-bit length first and its bytes after.
                Message = Engine.ja(8);
                Extensions = new ByteReader();
                Message.WriteUInt16(Extensions.GetLength());
                Message.Write(Extensions.ToArray());
                // The status line is reported only after Engine.jQ has finished sending the
                // message.
                await Engine.jQ(Message);
                Engine.ReportSslStatus("Encrypted Extensions message sent");
            }

            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
            {
            }
        }

        /// <summary>
        /// Runs the client steps that follow the hello exchange. It chooses one of three paths from
        /// shared Engine state and leaves a code in Engine.buo.
        /// </summary>
        private sealed class HandshakeFlowRunner : IAsyncStateMachine
        {
            public int State;
            public AsyncTaskMethodBuilder TaskBuilder;
            public SessionTicket Ticket;
            public ClientHandshake Engine;
            private TaskAwaiter PendingAwaiter;

            public HandshakeFlowRunner()
            {
            }

            /// <summary>
            /// Same MoveNext pattern as the classes above, but this class has no large fields to
            /// release.
            /// </summary>
            void IAsyncStateMachine.MoveNext()
            {
                int state = State;
                try
                {
                    if (state != 0)
                    {
                        PendingAwaiter = RunAsync().GetAwaiter();
                        if (!PendingAwaiter.IsCompleted)
                        {
                            State = 0;
                            HandshakeFlowRunner self = this;
                            TaskBuilder.AwaitUnsafeOnCompleted(ref PendingAwaiter, ref self);
                            return;
                        }
                    }
                    TaskAwaiter awaiter = PendingAwaiter;
                    PendingAwaiter = default(TaskAwaiter);
                    State = -1;
                    awaiter.GetResult();
                }
                catch (Exception ex)
                {
                    State = -2;
                    TaskBuilder.SetException(ex);
                    return;
                }
                State = -2;
                TaskBuilder.SetResult();
            }

            /// <summary>
            /// Engine.IG runs first on every path. Engine.bvp, which ServerHelloProcessor sets from
            /// the negotiated version, selects the first sequence.
            /// </summary>
            private async Task RunAsync()
            {
                await Engine.IG(Engine.bun);
                if (Engine.bvp)
                {
                    Engine.pf();
                    await Engine.II(Engine.bun);
                    // The same test, Engine.buq together with a non-anonymous read suite, decides
                    // two things: whether Engine.pK is awaited, and whether buo ends as 3 rather
                    // than 8. If one use is changed without the other, the two would no longer
                    // agree.
                    if (Engine.buq && !Engine.bun.ReadState.Suite.IsAnonymous())
                    {
                        await Engine.pK();
                    }
                    await Engine.pX();
                    await Engine.Cq();
                    await Engine.IH(Engine.bun);
                    Engine.Ix(true);
                    Engine.buo = (Engine.buq && !Engine.bun.ReadState.Suite.IsAnonymous()) ? 3 : 8;
                    return;
                }
                // On the other paths, buo is set to 8 first. Engine.bum is created only when it is
                // null, so an existing session object is kept.
                Engine.buo = 8;
                if (Engine.bum == null)
                {
                    Engine.bum = Engine.Cd();
                }
                // When a ticket is present, the master secret is taken from the ticket and
                // Engine.l is set. This path returns after Engine.IH, so none of the steps below
                // run.
                if (Ticket != null)
                {
                    Engine.bun.MasterSecret = Ticket.GetMasterSecret();
                    Engine.l = true;
                    Engine.IC(Engine.bun);
                    await Engine.pr();
                    await Engine.IH(Engine.bun);
                    return;
                }
                // Full exchange. Engine.pX runs only when Engine.bur is set and the suite is not
                // anonymous. Engine.pS uses the same buq test as the first path.
                Engine.pd();
                try
                {
                    if (Engine.bur != null && !Engine.bun.ReadState.Suite.IsAnonymous())
                    {
                        await Engine.pX();
                    }
                    await Engine.pv();
                    if (Engine.buq && !Engine.bun.ReadState.Suite.IsAnonymous())
                    {
                        await Engine.pS();
                    }
                    await Engine.py();
                }
                finally
                {
                    // Because Engine.pB is awaited in finally, it runs even when an earlier step
                    // throws. If pB itself throws, its exception replaces the earlier one.
                    await Engine.pB();
                }
            }

            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
            {
            }
        }

        /// <summary>
        /// Parses a ServerHello, or a HelloRetryRequest sent in the same format. The result goes
        /// into Engine.bun and into the flags that HandshakeFlowRunner reads.
        /// </summary>
        private sealed class ServerHelloProcessor : IAsyncStateMachine
        {
            public int State;
            public AsyncTaskMethodBuilder TaskBuilder;
            public ByteReader Input;
            /// <summary>
            /// Number of body bytes still unread. Each fixed field subtracts its size, and a
            /// positive value after the fixed fields means an extension block follows.
            /// </summary>
            public int RemainingLength;
            public ClientHandshake Engine;
            /// <summary>
            /// Set when the server random equals HostNameMatcher.HelloRetryRequestRandom. It
            /// changes how extension 51 is parsed and how the transcript is handled at the end.
            /// </summary>
            private bool HelloRetryRequested;
            private short Version;
            private byte[] SessionId;
            private int[] VersionList;
            private bool VersionSupported;
            private short CipherSuiteId;
            private bool CipherSuiteSupported;
            private byte CompressionMethod;
            private int ExtensionIndex;
            private int CipherIndex;
            private int ExtensionsRemaining;
            private short GroupId;
            private short KeyLength;
            private byte[] KeyExchangeKey;
            private int ExtensionType;
            private int ExtensionDataLength;
            private int ExtensionTypeCode;
            private bool GroupMatched;
            private int GroupIdValue;
            private string[] GroupNames;
            private int GroupNameIndex;
            private int GroupIndex;
            private HandshakeHashContext KeyShareGroup;
            private int PreSharedKeyLength;
            private byte[] Record;
            private int RecordSplit;
            private byte[] EncryptedRecord;
            private int NegotiatedCipher;
            private byte CompressionFlag;
            private byte[] DowngradeMarker;
            private string DowngradeMessage;
            private int SignatureOffset;
            private int MarkerIndex;
            private int ExtensionLength;
            private TaskAwaiter Awaiter;

            public ServerHelloProcessor()
            {
            }

            /// <summary>
            /// Same MoveNext pattern as above. Only SessionId is released; the other fields keep
            /// their last values.
            /// </summary>
            void IAsyncStateMachine.MoveNext()
            {
                int state = State;
                try
                {
                    if (state != 0)
                    {
                        Awaiter = RunAsync().GetAwaiter();
                        if (!Awaiter.IsCompleted)
                        {
                            State = 0;
                            ServerHelloProcessor self = this;
                            TaskBuilder.AwaitUnsafeOnCompleted(ref Awaiter, ref self);
                            return;
                        }
                    }
                    TaskAwaiter awaiter = Awaiter;
                    Awaiter = default(TaskAwaiter);
                    State = -1;
                    awaiter.GetResult();
                }
                catch (Exception ex)
                {
                    State = -2;
                    SessionId = null;
                    TaskBuilder.SetException(ex);
                    return;
                }
                State = -2;
                SessionId = null;
                TaskBuilder.SetResult();
            }

            private async Task RunAsync()
            {
                HelloRetryRequested = false;
                Engine.ReportSslStatus("ServerHello message received");
                // A nonzero buo causes Engine.IV to be awaited with the message name before any
                // field is read.
                if (Engine.buo != 0)
                {
                    await Engine.IV("ServerHello");
                }
                Version = Input.ReadInt16();
                if (!Engine.IK(Version))
                {
                    throw new ApiException(276, "Error during handshake: The client and server cannot communicate, because they do not possess a common algorithm.");
                }
                // Each field is subtracted as it is read: 2 for the version and 32 for the random.
                // A session id costs its length plus a 1-byte prefix, so a 32-byte id costs 33.
                RemainingLength -= 2;
                Engine.bun.ServerRandom = Input.ReadBytes(32);
                Engine.cQ("ServerRandom", Engine.bun.ServerRandom);
                if (StringUtil2.BytesEqual(Engine.bun.ServerRandom, HostNameMatcher.HelloRetryRequestRandom))
                {
                    // A second retry is passed to Engine.c with code 10. The first retry sets both
                    // the local flag and bun.HelloRetried, and bun.HelloRetried persists for the
                    // next ServerHello.
                    if (Engine.bun.HelloRetried)
                    {
                        await Engine.c(10, "HELLO_RETRY_REQUEST can only be sent once.");
                    }
                    HelloRetryRequested = true;
                    Engine.bun.HelloRetried = true;
                }
                RemainingLength -= 32;
                Engine.bun.Version = Version;
                SessionId = null;
                // 771 is the TLS 1.2 wire value, which TLS 1.3 servers also put in the legacy
                // version field. When Engine.R returns true, the low 16 bits of VersionList[0]
                // become the version, so an entry of 772 gives 772.
                if (Version == 771)
                {
                    VersionList = new int[] { Version };
                    if (Engine.R(Input, VersionList))
                    {
                        Version = (short)(VersionList[0] & 65535);
                        Engine.bun.Version = Version;
                    }
                    VersionList = null;
                }
                // Everything up to this point applies to every version. The branch below returns
                // early, and the code after it handles older versions.
                Engine.bvp = CryptoUtils.IsTls13Version(Version);
                if (Engine.bvp)
                {
                    VersionSupported = false;
                    // The version must appear in Engine.bvq. Otherwise Engine.c is awaited with
                    // code 70.
                    for (ExtensionIndex = 0; ExtensionIndex < Engine.bvq.Count; ExtensionIndex++)
                    {
                        if (Version == (int)Engine.bvq[ExtensionIndex])
                        {
                            VersionSupported = true;
                            break;
                        }
                    }
                    if (!VersionSupported)
                    {
                        await Engine.c(70, "Invalid version.");
                    }
                    Engine.ReportSslStatus(ClientHandshake.IS(Version));
                    // The echoed session id has a one-byte length prefix and is stored directly in
                    // bun. The suite id must match an entry of Engine.N, or code 47 is reported.
                    Engine.bun.SessionId = Input.ReadBytes(Input.ReadUInt8());
                    RemainingLength -= Engine.bun.SessionId.Length + 1;
                    CipherSuiteId = Input.ReadInt16();
                    RemainingLength -= 2;
                    CipherSuiteSupported = false;
                    for (CipherIndex = 0; CipherIndex < Engine.N.Length; CipherIndex++)
                    {
                        if (CipherSuiteId == Engine.N[CipherIndex])
                        {
                            CipherSuiteSupported = true;
                            break;
                        }
                    }
                    if (!CipherSuiteSupported)
                    {
                        await Engine.c(47, "Cipher suite invalid.");
                    }
                    Engine.ReportSslStatus("Selected cipher suite: " + CipherSuiteNames.GetNameOrCode(CipherSuiteId));
                    Engine.bun.ReadState.SelectSuite(CipherSuiteId);
                    Engine.bun.WriteState.SelectSuite(CipherSuiteId);
                    // The compression byte is applied to both directions exactly as read.
                    CompressionMethod = Input.ReadUInt8();
                    RemainingLength--;
                    Engine.bun.ReadState.SetCompression(CompressionMethod);
                    Engine.bun.WriteState.SetCompression(CompressionMethod);
                    // Extensions are parsed only if bytes remain after the fixed fields. Each
                    // entry has a 2-byte type and a 2-byte length, so ExtensionsRemaining drops by
                    // 4 plus the data length; a 36-byte share consumes 40.
                    if (RemainingLength > 0)
                    {
                        ExtensionsRemaining = Input.ReadInt16();
                        GroupId = 0;
                        KeyLength = 0;
                        KeyExchangeKey = null;
                        while (ExtensionsRemaining > 0)
                        {
                            ExtensionType = Input.ReadInt16();
                            ExtensionDataLength = Input.ReadInt16();
                            ExtensionTypeCode = ExtensionType;
                            switch (ExtensionTypeCode)
                            {
                                // Type 51 is key_share. In a retry it carries only the 2-byte
                                // group the server asks for, which must match one of the ten
                                // listed names. In a normal ServerHello it carries a group, a key
                                // length and the key, and the group must match an entry of
                                // Engine.bvu.
                                case 51:
                                    if (HelloRetryRequested)
                                    {
                                        GroupMatched = false;
                                        GroupIdValue = Input.ReadInt16();
                                        GroupNames = StringUtil2.SplitBy("ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192", ",", true, false);
                                        for (GroupNameIndex = 0; GroupNameIndex < GroupNames.Length; GroupNameIndex++)
                                        {
                                            if (GroupIdValue == HostNameMatcher.GroupCode(GroupNames[GroupNameIndex]))
                                            {
                                                GroupMatched = true;
                                                break;
                                            }
                                        }
                                        if (!GroupMatched)
                                        {
                                            await Engine.c(50, "Cannot find a matching group id in HELLO_RETRY_REQUEST, the selected groupid is: " + GroupIdValue);
                                        }
                                        Engine.bun.RetryGroup = GroupIdValue;
                                        GroupNames = null;
                                    }
                                    else
                                    {
                                        // If KeyAgreement is already set, the server sent a second
                                        // share, either in this message or in an earlier one. This
                                        // is passed to Engine.c with code 47.
                                        if (Engine.bun.KeyAgreement != null)
                                        {
                                            await Engine.c(47, "The server sent more than one server_share entry.");
                                        }
                                        GroupId = Input.ReadInt16();
                                        Engine.ReportSslStatus("Selected Group: " + HostNameMatcher.GroupName(GroupId));
                                        KeyLength = Input.ReadInt16();
                                        KeyExchangeKey = Input.ReadBytes(KeyLength);
                                        Engine.cQ("group_key", KeyExchangeKey);
                                        // The loop's increment clause sets KeyShareGroup to null
                                        // before each next candidate, so it holds a value only
                                        // when break fires. The match itself is kept in
                                        // bun.KeyAgreement.
                                        for (GroupIndex = 0; GroupIndex < Engine.bvu.Count; KeyShareGroup = null, GroupIndex++)
                                        {
                                            KeyShareGroup = (HandshakeHashContext)Engine.bvu[GroupIndex];
                                            if (KeyShareGroup.GetGroup() == GroupId)
                                            {
                                                Engine.bun.KeyAgreement = KeyShareGroup;
                                                break;
                                            }
                                        }
                                        if (Engine.bun.KeyAgreement == null)
                                        {
                                            await Engine.c(47, "No matching group found.");
                                        }
                                    }
                                    break;
                                case 41:
                                    PreSharedKeyLength = Input.ReadInt16();
                                    await Engine.c(47, "Unsupported EXT_PRE_SHARED_KEY.");
                                    break;
                                case 44:
                                    // Type 44 reads the cookie through its own 16-bit length
                                    // prefix and stores it in bun.RetryCookie.
                                    Engine.bun.RetryCookie = Input.ReadBytes(Input.ReadInt16());
                                    break;
                                default:
                                    // Unknown extensions are skipped by their stated length, so
                                    // the next type field is read at the correct offset.
                                    Input.ReadBytes(ExtensionDataLength);
                                    break;
                            }
                            ExtensionsRemaining -= 4 + ExtensionDataLength;
                        }
                        // For a normal ServerHello, the server's key is given to the chosen
                        // KeyAgreement and Engine.pf runs. A retry carries no key to apply.
                        if (!HelloRetryRequested)
                        {
                            Engine.cQ("group_key", KeyExchangeKey);
                            Engine.bun.KeyAgreement.SetPeerKey(KeyExchangeKey);
                            Engine.pf();
                        }
                        KeyExchangeKey = null;
                    }
                    // A retry rebuilds the transcript held in Engine.bup. The bytes before
                    // RecordSplit are replaced by a synthetic type-254 message whose body is their
                    // hash, and the bytes from RecordSplit onward are kept after it.
                    if (HelloRetryRequested)
                    {
                        Engine.bun.SessionId = null;
                        // SetPrfHashId runs after the suite selection above and before
                        // HashTranscript is called.
                        Engine.bun.SetPrfHashId();
                        Record = Engine.bup.GetArray();
                        // RecordSplit is the offset in bup where the kept tail begins, worked out
                        // from the current message length in Input.
                        RecordSplit = Record.Length - (Input.GetLength() - 4 - 1);
                        EncryptedRecord = Engine.bun.HashTranscript(Engine.bup.CopyRange(0, RecordSplit));
                        Engine.bup.ResetBuffer();
                        // The header is type 254, two zero bytes, then the hash length in one
                        // byte, which together form a 24-bit length. For a 32-byte hash this gives
                        // 254, 0, 0, 32, followed by the hash.
                        Engine.bup.WriteUInt8(254);
                        Engine.bup.Write(new byte[2]);
                        Engine.bup.WriteUInt8(EncryptedRecord.Length);
                        Engine.bup.Write(EncryptedRecord);
                        Engine.bup.Write(Record, RecordSplit, Record.Length - RecordSplit);
                        await Engine.pI();
                        Record = null;
                        EncryptedRecord = null;
                    }
                    else
                    {
                        // buo becomes 30 only for a normal ServerHello in this branch. A retry
                        // leaves buo unchanged here.
                        Engine.buo = 30;
                    }
                    return;
                }
                // When Engine.U() is true, the tail of the server random is compared with a
                // marker: HostNameMatcher.DowngradeToTls12 for version 771, and DowngradeToTls11
                // for any other version.
                if (Engine.U())
                {
                    DowngradeMarker = null;
                    DowngradeMessage = "";
                    if (Version == 771)
                    {
                        DowngradeMarker = HostNameMatcher.DowngradeToTls12;
                        DowngradeMessage = "tls 1.2 downgrade attack detected.";
                    }
                    else
                    {
                        DowngradeMarker = HostNameMatcher.DowngradeToTls11;
                        DowngradeMessage = "tls 1.1 downgrade attack detected.";
                    }
                    if (DowngradeMarker != null)
                    {
                        // The comparison runs from the last byte backwards and stops at the first
                        // mismatch, so MarkerIndex reaches -1 only when every marker byte matched.
                        // With an 8-byte marker and a 32-byte random, offsets 24 to 31 are
                        // checked.
                        SignatureOffset = Engine.bun.ServerRandom.Length - DowngradeMarker.Length;
                        for (MarkerIndex = DowngradeMarker.Length - 1; MarkerIndex >= 0; MarkerIndex--)
                        {
                            if (DowngradeMarker[MarkerIndex] != Engine.bun.ServerRandom[SignatureOffset + MarkerIndex])
                            {
                                break;
                            }
                        }
                        if (MarkerIndex < 0)
                        {
                            await Engine.c(47, DowngradeMessage);
                        }
                    }
                    DowngradeMarker = null;
                    DowngradeMessage = null;
                }
                SessionId = Input.ReadBytes(Input.ReadUInt8());
                RemainingLength -= SessionId.Length + 1;
                // Masking with 65535 reads the suite as unsigned. For example, 0xC02F comes back
                // from ReadInt16 as -16337 and becomes 49199.
                NegotiatedCipher = Input.ReadInt16() & 65535;
                CompressionFlag = Input.ReadUInt8();
                // The 3 covers the 2-byte suite and the 1-byte compression. Any bytes left after
                // that are a 16-bit length followed by extensions, which are handed to Engine.S.
                RemainingLength -= 3;
                Engine.bun.SessionId = SessionId;
                Engine.bun.ReadState.SelectSuite(NegotiatedCipher);
                Engine.bun.ReadState.SetCompression(CompressionFlag);
                Engine.bun.WriteState.SelectSuite(NegotiatedCipher);
                Engine.bun.WriteState.SetCompression(CompressionFlag);
                Engine.bun.SetPrfHashId();
                if (RemainingLength > 0)
                {
                    ExtensionLength = Input.ReadInt16();
                    Engine.S(Input, ExtensionLength);
                }
                Engine.ReportSslStatus(ClientHandshake.IS(Engine.bun.Version));
                Engine.ReportSslStatus("Selected " + Engine.bun.ReadState.Suite + " cipher suite");
                // buo 1 and l false are the values for a full handshake. They change below only
                // when the session id is recognised.
                Engine.buo = 1;
                Engine.l = false;
                // Resumption needs a session store in bus and a non-empty id, so an empty id never
                // resumes.
                if (Engine.bus != null && SessionId.Length != 0)
                {
                    if (Engine.bus.WasResumed(SessionId))
                    {
                        Engine.buo = 8;
                        Engine.IC(Engine.bun);
                        // A CLIENT_RANDOM line with the client random and master secret is written
                        // only when bvn is non-empty and the version is not 772.
                        if (Engine.bvn.Length > 0 && Engine.bun.Version != 772)
                        {
                            Engine.AppendToLog("CLIENT_RANDOM", Engine.bun.ClientRandom, Engine.bun.MasterSecret);
                        }
                        // If bum was null, it becomes the same object as bun, so later changes to
                        // bun also appear through bum. Otherwise bun's contents are copied into
                        // the existing bum.
                        if (Engine.bum == null) Engine.bum = Engine.bun; else Engine.bum.CopyFrom(Engine.bun);
                        Engine.l = true;
                        Engine.ReportSslStatus("Resuming previous SSL session.");
                    }
                }
            }

            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
            {
            }
        }
    }
}
