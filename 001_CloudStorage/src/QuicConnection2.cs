/*
 * Drives a QUIC connection over datagrams. Public calls such as ConnectTo, QueueStreamData and
 * CloseStream store their arguments in fields and run PerformAction under syncLock; PerformAction
 * queues packets or stream data and then waits by calling Ok. A background thread started by
 * StartSenderThread runs SenderLoop. Each pass of that loop queues blocked and ACK frames, checks
 * the loss timer, and sends at most one packet built from pendingPackets, pendingFrames or
 * streamsToSend. Incoming datagrams go through ProcessDatagram to ProcessPacket, which hands each
 * frame to the stream, flow-control, TLS and acknowledgement managers. ResetState rebuilds those
 * managers, queues and flags together before each connect.
 */
namespace CloudStorage
{
    internal partial class QuicConnection2 : ConnectionBase2
    {
        /// <summary>
        /// Shared transport from the constructor. When it is null the connection acts as a client
        /// (IsClient). When it is set, SendPacket hands each datagram to it instead of calling J.
        /// </summary>
        private ConnectionOptions transport;
        /// <summary>
        /// Version written into the header of every Initial and Handshake packet; it is set to 1
        /// here.
        /// </summary>
        private long initialVersion;
        private bool reservedFlag;
        /// <summary>
        /// TLS session kept across reconnects: ResetState creates it once and afterwards only calls
        /// Reset on it. It supplies the ClientHello bytes, packet protection, the Retry check and
        /// the peer's transport parameters.
        /// </summary>
        internal TlsSession tls;
        /// <summary>
        /// Local transport parameters. The IdleTimeout option writes MaxIdleTimeout here, and
        /// SendHandshakeData stamps the local connection id into it before each ClientHello.
        /// </summary>
        private TransportParameters localParams;
        /// <summary>
        /// Peer transport parameters. They stay null until ApplyPeerParams reads them from TLS,
        /// which is why CloseConnection tests GetPeerParams for null before reading MaxAckDelay.
        /// </summary>
        private TransportParameters peerParams;
        private ConnectionIdSource connectionIds;
        private StreamManager streams;
        /// <summary>
        /// Keeps sent packets and the next packet number of each space (nextInitialNumber,
        /// nextHandshakeNumber, nextAppNumber). A Retry replaces it, so numbering starts over.
        /// </summary>
        private SendManager ackTracker;
        /// <summary>
        /// Tracks received packets and builds the ACK frames that QueueAcks, SendHandshakeData and
        /// BuildAppPacket attach to outgoing packets.
        /// </summary>
        private ReceiveManager lossDetector;
        private RttEstimator rtt;
        /// <summary>
        /// Send window object. BuildNextAppPacket and GetSendableBytes read its available window,
        /// and it is told of every sent, acked, lost and discarded packet.
        /// </summary>
        private LossDetector congestion;
        private ConnectionFlowController flowControl;
        private bool isClosing;
        /// <summary>
        /// State code as the code uses it: 0 stopped (also the exit signal for SenderLoop), 1
        /// Initial sent, 2 Initial resent after a Retry, 3 Handshake packet seen, 4 connected, 5
        /// close sent locally, 7 closed.
        /// </summary>
        private int state;
        private System.Threading.Thread senderThread;
        /// <summary>
        /// Set by RequestSend to force one send at a level: 1 Initial, 2 Handshake, 3 application.
        /// 0 means a normal pass, and SenderLoop sets it back to 0 after every pass.
        /// </summary>
        private int pendingSendLevel;
        private bool sendEnabled;
        /// <summary>
        /// Becomes true in CompleteHandshake. Until then, datagrams whose keys are missing are
        /// queued, Initial and Handshake ACKs are sent as separate packets, and GetSenderWaitTime
        /// returns 0.
        /// </summary>
        private bool handshakeDone;
        /// <summary>
        /// Set when an ACK arrives in packet number space 1. IsReadyForData lets a client send data
        /// once this flag or handshakeDone is true.
        /// </summary>
        private bool handshakeAcked;
        /// <summary>
        /// Ids of the streams now in streamsToSend, each stored as both key and value, so that
        /// ScheduleStream adds a stream to the list at most once. Code that removes a stream from
        /// one collection also removes it from the other.
        /// </summary>
        private System.Collections.Hashtable pendingStreamIds;
        private ObjectList2 streamsToSend;
        /// <summary>
        /// Frames waiting for the next application packet. BuildNextAppPacket and SendPendingAck
        /// take them from the end of the list first.
        /// </summary>
        private ObjectList2 pendingFrames;
        /// <summary>
        /// Fully built Initial and Handshake packets waiting for SenderLoop;
        /// SendHandshakeLevelPacket sends the first one of the requested level.
        /// </summary>
        private ObjectList2 pendingPackets;
        /// <summary>
        /// Set by DiscardKeys. Once a flag is set, ProcessPacket drops any later Initial or
        /// Handshake packet of the matching kind.
        /// </summary>
        private bool initialKeyDiscarded;
        private bool handshakeKeyDiscarded;
        /// <summary>
        /// Negotiated idle timeout in milliseconds. It is -1 until ApplyPeerParams runs, and the
        /// idle check and keepalive only act while it is positive.
        /// </summary>
        private long idleTimeoutMs;
        /// <summary>
        /// Armed by ProcessPacket with the receive time. The next ack-eliciting send then refreshes
        /// lastActivityTick and sets this to 0, so only the first such send after a receive
        /// restarts the idle clock.
        /// </summary>
        private long lastSendTick;
        /// <summary>
        /// Time of the last counted activity. CheckIdleTimeout and the keepalive check in
        /// SenderLoop compare it with idleTimeoutMs; values of 0 or below turn both checks off.
        /// </summary>
        private long lastActivityTick;
        private int version;
        /// <summary>
        /// 524288 bytes is 512 KiB and 15728640 bytes is 15 MiB; ResetState passes these two values
        /// to the connection flow controller.
        /// </summary>
        private long defaultStreamWindow;
        private long maxConnectionWindow;
        /// <summary>
        /// 524288 and 6291456 bytes (512 KiB and 6 MiB). Here they are only reported through
        /// GetStreamReceiveWindow and GetConnectionReceiveWindow.
        /// </summary>
        private long streamReceiveWindow;
        private long connectionReceiveWindow;
        private bool keepAlive;
        private bool logCongestionControl;
        private bool logFlowControl;
        private bool logRtt;
        private bool logLossDetection;
        private bool logReceivedPackets;
        private bool useBidirectionalStream;
        /// <summary>
        /// Connect deadline in seconds. When it is 0, PerformAction uses a positive C() instead,
        /// and otherwise 60 seconds.
        /// </summary>
        private int connectionTimeoutSeconds;
        /// <summary>
        /// Upper bound in seconds on the wait after a local close. A negative value removes the
        /// bound.
        /// </summary>
        private int maxCloseDelaySeconds;
        /// <summary>
        /// One 1500-byte buffer reused for every outgoing packet. SendPacket resets it before each
        /// write, so two sends must not overlap.
        /// </summary>
        private PacketBuffer2 sendBuffer;
        /// <summary>
        /// Reassembly buffers for CRYPTO data received in Initial and Handshake packets;
        /// CompleteHandshake and ResetState reset them.
        /// </summary>
        private CryptoStream initialCrypto;
        private CryptoStream handshakeCrypto;
        /// <summary>
        /// Copies of whole datagrams that arrived before the keys needed to read them;
        /// OnKeyAvailable replays them through ProcessDatagram.
        /// </summary>
        private ObjectList2 queuedHandshakePackets;
        private ObjectList2 queuedAppPackets;
        /// <summary>
        /// Arguments for PerformAction, which takes only an action code. QueueStreamData and
        /// CloseStream fill these fields just before calling it.
        /// </summary>
        private long pendingStreamId;
        private byte[] pendingData;
        private int pendingOffset;
        private int pendingLength;
        private bool pendingFin;
        /// <summary>
        /// True only while SendStreamDataInline runs; it makes PerformAction use the one-call
        /// WriteStream.
        /// </summary>
        private bool sendingInline;
        private long pendingErrorCode;
        /// <summary>
        /// The assignments below only give starting values. ResetState at the end replaces the TLS
        /// session, connection ids, managers and queues, so a new connection starts in the same
        /// state as a reconnect.
        /// </summary>
        public QuicConnection2(object owner, object context, ConnectionOptions sharedTransport) : base(owner, context)
        {
            transport = null;
            initialVersion = 1;
            reservedFlag = false;
            this.tls = null;
            localParams = new TransportParameters();
            this.peerParams = null;
            connectionIds = new ConnectionIdSource();
            streams = null;
            ackTracker = null;
            lossDetector = null;
            rtt = new RttEstimator();
            congestion = null;
            flowControl = null;
            isClosing = false;
            state = 0;
            senderThread = null;
            pendingSendLevel = 0;
            sendEnabled = true;
            this.handshakeDone = false;
            handshakeAcked = false;
            pendingStreamIds = new System.Collections.Hashtable();
            streamsToSend = new ObjectList2();
            pendingFrames = new ObjectList2();
            pendingPackets = new ObjectList2();
            initialKeyDiscarded = false;
            handshakeKeyDiscarded = false;
            idleTimeoutMs = -1;
            lastSendTick = -1;
            this.lastActivityTick = -1;
            version = ConnectionBase3.awa;
            defaultStreamWindow = 524288;
            maxConnectionWindow = 15728640;
            streamReceiveWindow = 524288;
            connectionReceiveWindow = 6291456;
            keepAlive = false;
            logCongestionControl = true;
            this.logFlowControl = true;
            logRtt = true;
            logLossDetection = true;
            logReceivedPackets = true;
            useBidirectionalStream = true;
            connectionTimeoutSeconds = 0;
            maxCloseDelaySeconds = 3;
            sendBuffer = new PacketBuffer2(new byte[1500]);
            initialCrypto = new CryptoStream();
            handshakeCrypto = new CryptoStream();
            queuedHandshakePackets = new ObjectList2();
            queuedAppPackets = new ObjectList2();
            pendingStreamId = 0;
            pendingData = null;
            pendingOffset = 0;
            pendingLength = 0;
            pendingFin = false;
            sendingInline = false;
            pendingErrorCode = 0;
            // A null sharedTransport makes this instance a client, which is the only role in which
            // ProcessDatagram parses packets.
            transport = sharedTransport;
            ResetState();
        }
        public ObjectList2 GetStreams()
        {
            return streams.GetStreams();
        }
        public bool IsConnected()
        {
            // Only state 4 counts. A client reaches it when it handles frame type 30 in
            // ProcessPacket; the closing states 5 and 7 do not count.
            return state == 4;
        }
        public void LogHandshake(string message)
        {
            this.tls.Log(message);
        }
        public int GetAckDelayExponent()
        {
            return localParams.AckDelayExponent;
        }
        public long GetStreamReceiveWindow()
        {
            return streamReceiveWindow;
        }
        public long GetConnectionReceiveWindow()
        {
            return connectionReceiveWindow;
        }
        /// <summary>
        /// Restores the three option values to their defaults before rebuilding state. KeepAlive,
        /// the log flags and IdleTimeout keep their current values.
        /// </summary>
        public override void ResetForReconnect()
        {
            connectionTimeoutSeconds = 0;
            useBidirectionalStream = true;
            maxCloseDelaySeconds = 3;
            ResetState();
        }
        public void DisconnectIfConnected()
        {
            if (!this.IsConnected())
                return;
            // Action 1 sends a close frame, waits out the close delay, and ends in state 7.
            PerformAction(1);
        }
        public long OpenBidirectionalStream()
        {
            QuicStream stream;
            // The direction follows the UseBidirectionalStream option. A null result from the
            // stream manager is reported as going over the allowed number of streams.
            stream = streams.OpenLocalStream(useBidirectionalStream, this.IsClient());
            if (stream == null)
            {
                throw new ServiceException(202, "The number of streams created exceeded the maximum allowed value");
            }
            return stream.GetId();
        }
        public long OpenUnidirectionalStream()
        {
            QuicStream stream = streams.OpenLocalStream(false, this.IsClient());
            if (stream == null)
            {
                throw new ServiceException(202, "The number of streams created exceeded the maximum allowed value");
            }
            return stream.GetId();
        }
        public void SendOnStream(long streamId, byte[] data, int offset, int length)
        {
            // Null or empty data returns before anything is queued or sent.
            if (data == null || data.Length == 0)
                return;
            QueueStreamData(streamId, data, offset, length, false);
        }
        /// <summary>
        /// Stores the arguments in the pending fields and runs action 2, which needs state 4 and a
        /// known stream id and throws otherwise.
        /// </summary>
        public void QueueStreamData(long streamId, byte[] data, int offset, int length, bool fin)
        {
            this.pendingStreamId = streamId;
            pendingData = data;
            pendingOffset = offset;
            pendingLength = length;
            pendingFin = fin;
            PerformAction(2);
        }
        public void SendStreamDataInline(long streamId, byte[] data, int offset, int length, bool fin)
        {
            // The finally block clears the flag even when the write throws, so later calls use the
            // normal choice between blocking and non-blocking writes.
            sendingInline = true;
            try
            {
                QueueStreamData(streamId, data, offset, length, fin);
            }
            finally
            {
                sendingInline = false;
            }
        }
        public void CloseStream(long streamId, long errorCode)
        {
            this.pendingStreamId = streamId;
            pendingErrorCode = errorCode;
            // Action 4 resets the stream if it can still send, waits until the stream manager
            // drops it, and then removes it.
            PerformAction(4);
        }
        public void ConnectTo(string host, int port)
        {
            if (this.IsConnected())
                return;
            SetRemoteHost(host);
            this.SetRemotePort(port);
            // Action 0 blocks until the connection reaches state 4 or the connect deadline passes;
            // the check above returns at once when already connected.
            PerformAction(0);
        }
        /// <summary>
        /// Example: with idleTimeoutMs 30000 and lastActivityTick 100000, the call throws once the
        /// clock passes 130000. lastActivityTick is set to 0 before the throw, so the check does
        /// not fire again until new activity sets it.
        /// </summary>
        internal override void CheckIdleTimeout(int timeout)
        {
            base.CheckIdleTimeout(timeout);
            if (idleTimeoutMs > 0 && this.lastActivityTick > 0)
            {
                if (idleTimeoutMs + this.lastActivityTick < ArrayUtil.NowMilliseconds())
                {
                    this.lastActivityTick = 0;
                    throw new ServiceException(1005, "Idle timeout");
                }
            }
        }
        /// <summary>
        /// For each known name, a get returns the value as text ("True" or "False" for flags), and
        /// a set stores the value and falls through to return "".
        /// </summary>
        protected internal override string GetOrSetOption(ConfigLine setting)
        {
            if (setting.Is("ConnectionTimeout"))
            {
                if (setting.IsGet())
                    return connectionTimeoutSeconds.ToString() ?? "";
                connectionTimeoutSeconds = setting.IntValue();
            }
            else if (setting.Is("IdleTimeout"))
            {
                if (setting.IsGet())
                    return localParams.MaxIdleTimeout.ToString() ?? "";
                // A set only changes the local parameter. idleTimeoutMs picks it up when
                // ApplyPeerParams runs during a later handshake.
                localParams.MaxIdleTimeout = setting.IntValue();
            }
            else if (setting.Is("KeepAlive"))
            {
                if (setting.IsGet())
                    return keepAlive ? "True" : "False";
                keepAlive = setting.BoolValue();
            }
            else if (setting.Is("LogCongestionControl"))
            {
                if (setting.IsGet())
                    return logCongestionControl ? "True" : "False";
                logCongestionControl = setting.BoolValue();
            }
            else if (setting.Is("LogFlowControl"))
            {
                if (setting.IsGet())
                    return this.logFlowControl ? "True" : "False";
                this.logFlowControl = setting.BoolValue();
            }
            else if (setting.Is("LogRTT"))
            {
                if (setting.IsGet())
                    return logRtt ? "True" : "False";
                logRtt = setting.BoolValue();
            }
            else if (setting.Is("LogLossDetection"))
            {
                if (setting.IsGet())
                    return logLossDetection ? "True" : "False";
                logLossDetection = setting.BoolValue();
            }
            else if (setting.Is("LogReceivedPackets"))
            {
                if (setting.IsGet())
                    return logReceivedPackets ? "True" : "False";
                logReceivedPackets = setting.BoolValue();
            }
            else if (setting.Is("UseBidirectionalStream"))
            {
                if (setting.IsGet())
                    return useBidirectionalStream ? "True" : "False";
                useBidirectionalStream = setting.BoolValue();
            }
            else if (setting.Is("MaxCloseDelay"))
            {
                if (setting.IsGet())
                    return maxCloseDelaySeconds.ToString() ?? "";
                maxCloseDelaySeconds = setting.IntValue();
            }
            else
            {
                // Only gets of the seven SSLNegotiated* names are answered here, from the TLS
                // session's negotiated settings. A missing session, missing settings or missing
                // key gives "". Sets of these names and all other names go to the base class.
                if (setting.IsGet() &&
                    (!(!setting.Is("SSLNegotiatedVersion") && !setting.Is("SSLNegotiatedCipher") &&
                       !setting.Is("SSLNegotiatedCipherEncAlg") && !setting.Is("SSLNegotiatedCipherSuite") &&
                       !setting.Is("SSLNegotiatedKeySize") && !setting.Is("SSLNegotiatedKeyExchange")) ||
                     setting.Is("SSLNegotiatedKeyExchangeSize")))
                {
                    System.Collections.Hashtable sessionInfo = null;
                    if (this.tls != null)
                        sessionInfo = this.tls.GetNegotiatedSettings();
                    if (sessionInfo == null)
                        return "";
                    // SSLNegotiatedCipherEncAlg is answered with the SSLNegotiatedCipher entry
                    // when that exists; otherwise it is looked up under its own name.
                    if (setting.Is("SSLNegotiatedCipherEncAlg") && sessionInfo.ContainsKey("SSLNegotiatedCipher"))
                        return (string)ObjectHelper.Lookup(sessionInfo, "SSLNegotiatedCipher");
                    if (!sessionInfo.ContainsKey(setting.GetName()))
                        return "";
                    return (string)ObjectHelper.Lookup(sessionInfo, setting.GetName());
                }

                return base.GetOrSetOption(setting);
            }

            return "";
        }
        protected internal bool IsClient()
        {
            // Client and server roles are told apart only by whether a shared transport was given.
            return transport == null;
        }
        /// <summary>
        /// Parses the datagram packet by packet while bytes remain, but only for a client; with a
        /// shared transport only the remote address is recorded. Any exception, such as the one for
        /// version negotiation or a peer close, is stored with SetPendingError instead of being
        /// thrown to the caller.
        /// </summary>
        public override void ProcessDatagram(byte[] datagram, string remoteHost, int remotePort)
        {
            try
            {
                PacketBuffer2 buffer = new PacketBuffer2(datagram);
                // The address is updated on every datagram. OnKeyAvailable replays queued
                // datagrams with the stored address, so the address stays unchanged.
                SetRemoteHost(remoteHost);
                this.SetRemotePort(remotePort);
                if (this.IsClient())
                {
                    while (buffer.GetRemaining() > 0)
                    {
                        QuicPacket packet;
                        // Until the handshake completes, a packet that needs missing keys stops
                        // parsing. PeekType 224 is checked against handshake keys and 64 against
                        // 1-RTT keys. A copy of the whole datagram is kept for OnKeyAvailable to
                        // replay.
                        if (!this.handshakeDone)
                        {
                            int packetType = QuicPacket.PeekType(buffer);
                            if (packetType == 224 && !this.tls.HasHandshakeKeys())
                            {
                                queuedHandshakePackets.Add(ByteArrayHelper.CopyOf(datagram));
                                LogDebug("Queueing handshake packet (" + datagram.Length + "bytes) for later decryption");
                                break;
                            }

                            if (packetType == 64 && !this.tls.HasOneRttKeys())
                            {
                                queuedAppPackets.Add(ByteArrayHelper.CopyOf(datagram));
                                LogDebug("Queueing app packet (" + datagram.Length + "bytes) for later decryption");
                                break;
                            }
                        }

                        packet = null;
                        try
                        {
                            // If a packet fails to parse, the error is reported and the rest of
                            // the datagram is skipped.
                            packet = QuicPacket.ReadProtected(buffer, this.tls);
                        }
                        catch (System.Exception parseError)
                        {
                            RaiseError(ServiceException.ErrorCode(parseError), "Failed to parse the received packet: " + ServiceException.ErrorMessage(parseError));
                            break;
                        }

                        ProcessPacket(packet);
                    }
                }
            }
            catch (System.Exception error)
            {
                SetPendingError(error);
            }
        }
        private void PerformAction(int action)
        {
            // All actions run under syncLock, and any pending error from an earlier call is
            // cleared first. Codes 0, 1, 2 and 4 are handled; any other code does nothing.
            lock (syncLock)
            {
                ClearPendingError();
                switch (action)
                {
                    case 0:
                        if (this.IsConnected())
                            return;
                        LogInfo("Start to connect to the remote server");
                        ResetState();
                        // Example: connectionTimeoutSeconds 10 gives a deadline of now + 10000 ms.
                        // A value of 0 falls back to C() seconds when C() is positive, and
                        // otherwise to the 60000 ms set here.
                        long deadline = ArrayUtil.NowMilliseconds() + 60000;
                        if (connectionTimeoutSeconds > 0)
                            deadline = ArrayUtil.NowMilliseconds() + connectionTimeoutSeconds * 1000;
                        else if (this.C() > 0)
                            deadline = ArrayUtil.NowMilliseconds() + this.C() * 1000;
                        // State 1 makes SendHandshakeData build the ClientHello Initial. It is set
                        // before the sender thread starts, because SenderLoop exits as soon as it
                        // sees state 0.
                        state = 1;
                        // The socket is opened and the sender thread started only when the base is
                        // not already active, so a repeated connect does not start a second
                        // thread.
                        if (!this.IsActive())
                        {
                            this.SetSocketOpen(true);
                            this.StartSenderThread();
                        }

                        // Queues the Initial packet in pendingPackets for the sender thread. The
                        // loop then calls Ok until ProcessPacket sets state 4 or the deadline
                        // passes.
                        SendHandshakeData(null);
                        while (!this.IsConnected() && ArrayUtil.NowMilliseconds() < deadline)
                            this.Ok();
                        if (!this.IsConnected())
                            throw new ServiceException(201, "Connection timeout");
                        LogInfo("Connected to the remote server successfully");
                        break;
                    case 2:
                        if (!this.IsConnected())
                            throw new ServiceException(1006, "Action impossible while not connected.");
                        QuicStream sendStream = streams.GetStream(this.pendingStreamId);
                        if (sendStream == null)
                            throw new ServiceException(202, "invalid stream id");
                        // An inline send, or a C() that is not positive, uses WriteStream, which
                        // makes a single Write call. Otherwise WriteStreamBlocking waits until all
                        // the data has been accepted and drained.
                        if (sendingInline || !(this.C() > 0))
                        {
                            this.WriteStream(sendStream, pendingData, pendingOffset, pendingLength, pendingFin);
                        }
                        else
                        {
                            WriteStreamBlocking(sendStream, pendingData, pendingOffset, pendingLength, pendingFin);
                        }

                        break;
                    case 4:
                        LogInfo("Close stream: " + this.pendingStreamId + ", Error: " + this.pendingErrorCode);
                        QuicStream closingStream = streams.GetStream(this.pendingStreamId);
                        if (closingStream == null)
                            throw new ServiceException(202, "invalid stream id");
                        // A stream that can still send is reset and scheduled. BuildNextAppPacket
                        // then sends its reset frames and removes it from streams, which ends the
                        // wait loop. A stream whose send side is already closed is removed at
                        // once.
                        if (closingStream.IsSendOpen())
                        {
                            closingStream.Reset(pendingErrorCode);
                            ScheduleStream(closingStream);
                            while (streams.GetStream(closingStream.GetId()) != null)
                                this.Ok();
                        }

                        streams.Remove(closingStream.GetId());
                        break;
                    case 1:
                        LogInfo("Start to disconnect from the remote server");
                        // The close frame uses type value 29, the value ProcessPacket treats as a
                        // connection close, with error code 0 and an empty reason.
                        ConnectionError closeFrame = new ConnectionError(29, 0, "", 0);
                        this.CloseConnection(true, closeFrame);
                        LogInfo("Disconnect from the remote server successfully");
                        break;
                }
            }
        }
        /// <summary>
        /// Loops in three steps. Example: for length 3000, if the first write accepts 1200 bytes,
        /// the next write starts at offset+1200 with 1800 bytes. When the stream throws with g()
        /// equal to 135, the loop calls Ok until HasBufferRoom and retries. Once everything is
        /// written, or the stream is resetting, it calls Ok while data is still queued and returns
        /// only when the queue is empty. Any other exception is thrown to the caller.
        /// </summary>
        private void WriteStreamBlocking(QuicStream stream, byte[] data, int offset, int length, bool fin)
        {
            int written = 0;
            while (true)
            {
                if (written < length && !stream.IsResetting())
                {
                    try
                    {
                        ScheduleStream(stream);
                        stream.Write(data, offset + written, length - written, fin);
                    }
                    catch (ServiceException error)
                    {
                        if (!(error.g() == 135))
                        {
                            throw error;
                        }

                        while (!stream.HasBufferRoom())
                            this.Ok();
                    }

                    // stream.GetAcceptedCount() is taken as the count accepted by the last U call, so written
                    // advances by partial writes.
                    written = written + stream.GetAcceptedCount();
                }
                else if (stream.HasQueuedData())
                {
                    this.Ok();
                }
                else
                {
                    return;
                }
            }
        }
        private void WriteStream(QuicStream stream, byte[] data, int offset, int length, bool fin)
        {
            // The stream is scheduled before the write so that the sender loop picks up whatever
            // the write queues.
            ScheduleStream(stream);
            stream.Write(data, offset, length, fin);
        }
        private void NotifyFailure(string message)
        {
        }

        /// <summary>
        /// For a local close, the close frame is sent directly, state becomes 5, and the call waits
        /// out the close delay. For a peer close, it returns when not connected and otherwise
        /// throws the peer's code and reason. In every case the finally block clears the streams,
        /// closes the socket, sets state 7 and calls OnClosed with the close frame's code and
        /// decoded reason.
        /// </summary>
        private void CloseConnection(bool local, ConnectionError closeFrame)
        {
            try
            {
                // The sender thread is stopped first so that no sender pass runs while the close
                // frame goes out. This also leaves state at 0, which the remote branch tests
                // through IsConnected.
                this.StopSenderThread();
                if (local)
                {
                    this.SendPacket(BuildSingleFrameAppPacket(closeFrame));
                    state = 5;
                }
                else
                {
                    if (!this.IsConnected())
                    {
                        return;
                    }

                    throw new ServiceException((int)closeFrame.ErrorCode, closeFrame.GetReason());
                }

                // Example: if 3 * U(...) gives 4500 ms and maxCloseDelaySeconds is 3, the wait is
                // capped at 3000 ms. A null peer parameter set passes 0 to U. During the wait, Ok
                // is called repeatedly.
                long delay = 3 * rtt.U(GetPeerParams() == null ? 0 : GetPeerParams().MaxAckDelay);
                if (maxCloseDelaySeconds >= 0 && delay > maxCloseDelaySeconds * 1000)
                    delay = maxCloseDelaySeconds * 1000;
                long deadline = delay + ArrayUtil.NowMilliseconds();
                while (ArrayUtil.NowMilliseconds() < deadline)
                    this.Ok();
            }
            finally
            {
                // Each cleanup step has its own try block, so a failure in one step does not skip
                // the others, the state change or OnClosed.
                try
                {
                    streams.Clear();
                }
                catch (System.Exception)
                {
                }

                try
                {
                    this.SetSocketOpen(false);
                }
                catch (System.Exception)
                {
                }

                state = 7;
                this.OnClosed((int)closeFrame.ErrorCode, ByteArrayHelper.DecodeText(closeFrame.Reason));
            }
        }

        /// <summary>
        /// Runs checks for the packet type first, then handles each frame in order, then records
        /// the packet with lossDetector and refreshes the idle clock. A Retry returns early, so its
        /// frames are not handled and the packet is not recorded for acknowledgement.
        /// </summary>
        private void ProcessPacket(QuicPacket packet)
        {
            if (!(GetLogLevel() < 2))
            {
                LogVerbose("<==" + packet.ToString());
            }

            if (packet is InitialPacket)
            {
                // An Initial packet with no frames, or one that arrives after Initial keys were
                // discarded, is dropped before the remote id is touched.
                if (packet.GetFrameCount() == 0)
                {
                    LogVerbose("Receive Initial packet without any frames, drop it");
                    return;
                }

                if (initialKeyDiscarded)
                {
                    LogVerbose("Receive Initial packet after the InitialKey has been discarded, drop it");
                    return;
                }

                InitialPacket initial = (InitialPacket)packet;

                // Later packets are addressed to the source id the peer gave in its Initial.
                connectionIds.SetRemoteId(initial.GetSourceConnectionId());
            }
            else if (packet is RetryPacket)
            {
                RetryPacket retry = (RetryPacket)packet;
                // A Retry is accepted only in state 1. After one Retry the state is 2, so any
                // further Retry is rejected.
                if (!(state == 1))
                {
                    RaiseError(1002, "Ignore duplicated RETRY packet.");
                    return;
                }
                // A fresh SendManager drops the packets sent so far and restarts packet numbering
                // before the Initial is rebuilt.
                ackTracker = new SendManager(this);
                connectionIds.SetRemoteId(retry.GetSourceConnectionId());

                byte[] retryToken = retry.GetToken();
                byte[] integrityTag = retry.GetTag();
                byte[] originalConnectionId = connectionIds.GetOriginalId();
                // The tag is recomputed from the original connection id and the token. On a
                // mismatch, processing stops without any change to state or version.
                byte[] expectedTag = this.tls.CheckRetryIntegrity(originalConnectionId, retryToken);
                if (!ByteComparer.BytesEqual(integrityTag, expectedTag))
                {
                    NotifyFailure("Failed to verify RETRY INTEGRITY TAG. Abort the connection.");
                    return;
                }

                // The Retry's version is stored so BuildInitialPacket writes it through
                // SetRetryVersion. State 2 then makes SendHandshakeData queue a new ClientHello
                // Initial.
                version = retry.GetVersion();
                state = 2;
                SendHandshakeData(null);
                return;
            }
            else if (packet is HandshakePacket)
            {
                if (handshakeKeyDiscarded)
                {
                    LogVerbose("Receive Handshake packet after the HandshakeKey has been discarded, drop it");
                    return;
                }

                // State 3 makes later SendHandshakeData calls build Handshake packets instead of
                // Initial ones.
                state = 3;
            }
            else if (packet is VersionNegotiationPacket)
            {
                RaiseError(0, "Version negotiate is not supported, drop the connect");
                // The thrown exception is caught by ProcessDatagram and stored as the pending
                // error.
                throw new ServiceException(1999, "Unsupported QUIC version");
            }

            ObjectList2 frames = packet.GetFrames();
            for (int index = 0; index < frames.Count; index++)
            {
                Frame2 frame = (Frame2)frames[index];
                int frameType = frame.GetFrameType();
                switch (frameType)
                {
                    // Frame types 0 and 1 need no action here; the packet is still recorded by
                    // ReceivePacket below.
                    case 0:
                        break;
                    case 1:
                        break;
                    case 2:
                        // An ACK in packet number space 1 sets handshakeAcked. Every ACK is passed
                        // on with the time it was received.
                        if (packet.GetPacketNumberSpace() == 1)
                        {
                            handshakeAcked = true;
                        }

                        ackTracker.OnAckFrameReceived(packet.GetPacketNumberSpace(), (AckFrame2)frame, ArrayUtil.NowMilliseconds());
                        break;
                    case 3:
                        RaiseError(1999, "Receive unsupported frame: ACK_ECN");
                        break;
                    case 4:
                        ResetStreamFrame2 resetFrame = (ResetStreamFrame2)frame;
                        QuicStream resetStream = streams.GetStream(resetFrame.StreamId);
                        if (resetStream == null)
                        {
                            RaiseError(1001, "Received a RESET_STREAM for an unknow stream: " + resetFrame.StreamId);
                        }
                        else
                        {
                            resetStream.OnPeerReset(resetFrame);
                        }

                        break;
                    case 5:
                        StopSendingFrame2 stopFrame = (StopSendingFrame2)frame;
                        // The sent application packets that carry this stream's data are taken
                        // from the sent set and passed to OnPacketsAcked, which releases their
                        // bytes from the send window. The stream then stops sending and is taken
                        // out of both pendingStreamIds and streamsToSend.
                        ObjectList2 ackedPackets = ackTracker.TakeAppPacketsForStream(stopFrame.StreamId);
                        QuicStream stoppedStream = streams.GetStream(stopFrame.StreamId);
                        if (stoppedStream == null)
                        {
                            RaiseError(1001, "Received a STOP_SENDING for an unknow stream: " + stopFrame.StreamId);
                        }
                        else
                        {
                            OnPacketsAcked(ackedPackets);
                            stoppedStream.OnStopSending(stopFrame);
                            pendingStreamIds.Remove(stoppedStream.GetId());
                            for (int k = 0; k < streamsToSend.Count; k++)
                            {
                                QuicStream queuedStream = (QuicStream)streamsToSend[k];
                                if (queuedStream.GetId() == stoppedStream.GetId())
                                {
                                    streamsToSend.RemoveAt(k);
                                    break;
                                }
                            }
                        }

                        break;
                    case 6:
                        CryptoFrame2 cryptoFrame = (CryptoFrame2)frame;
                        if (packet is InitialPacket || packet is HandshakePacket)
                        {
                            CryptoStream reassembler = (packet is InitialPacket ? initialCrypto : handshakeCrypto);
                            // Receive returns -1 for a duplicate and 1 for data that arrived out
                            // of order; both are only logged. Any other result means data is
                            // ready, so everything available is read and handed to TLS
                            // synchronously.
                            int result = reassembler.Receive(cryptoFrame.Offset, cryptoFrame.Data);
                            if (result == -1)
                            {
                                LogVerbose("Duplicated Crypto frame: " + cryptoFrame);
                            }
                            else if (result == 1)
                            {
                                LogVerbose("Out of order Crypto frame: " + cryptoFrame);
                            }
                            else
                            {
                                byte[] cryptoData = reassembler.ReadAvailable();
                                this.tls.ProcessHandshakeDataAsync(cryptoData).GetAwaiter().GetResult();
                                // The delivered length equals this read only on the first in-order
                                // delivery of Initial crypto data. For example, a 90-byte read
                                // with 90 bytes delivered triggers OnKeyAvailable(1), which
                                // replays queued Handshake datagrams.
                                if (packet is InitialPacket && initialCrypto.GetDeliveredLength() == cryptoData.Length)
                                    OnKeyAvailable(1);
                                // Every in-order read of Handshake crypto data reapplies the
                                // peer's parameters from TLS.
                                if (packet is HandshakePacket)
                                    this.ApplyPeerParams();
                            }
                        }

                        // A CRYPTO frame in a 0-RTT packet is reported and its data is not used.
                        if (packet is ZeroRttPacket)
                            FireError(1001, "Ignore CRYPTO frame in the 0RTT packet.");
                        break;
                    case 7:
                        if (this.IsClient())
                        {
                            LogVerbose("Receive NEW_TOKEN frame, ignore it");
                        }
                        else
                        {
                            FireError(1001, "Ignore NEW_TOKEN frame sent by the client.");
                        }

                        break;
                    case 8:
                    case 9:
                    case 10:
                    case 11:
                    case 12:
                    case 13:
                    case 14:
                    case 15:
                        StreamFrame2 streamFrame = (StreamFrame2)frame;
                        QuicStream dataStream = streams.GetStream(streamFrame.StreamId);
                        if (dataStream == null)
                        {
                            // STREAM frames for a stream that already existed and was closed are
                            // skipped; the remaining frames and the loss-detector update still run.
                            if (streams.WasRemoved(streamFrame.StreamId))
                            {
                                LogVerbose("Recv STREAM frame for an old stream: " + streamFrame.StreamId + ", ignore it");
                                break;
                            }

                            LogVerbose("Open stream: " + streamFrame.StreamId);
                            // A stream id that is neither known nor removed opens a peer stream. A
                            // null result drops the frame.
                            dataStream = streams.OpenPeerStream(streamFrame.StreamId);
                            if (dataStream == null)
                            {
                                LogVerbose("Cannot create the stream for '" + streamFrame.StreamId + "'");
                                break;
                            }
                        }

                        if (!streamFrame.GetFrameType() || streamFrame.StreamOffset == 0)
                        {
                            OnStreamReceived(streamFrame.StreamId);
                        }

                        // OnStreamData fires only when Receive returns bytes. The stream's flow
                        // controller is charged with the frame's length even when Receive returns
                        // null.
                        if (streamFrame.Data.Length != 0)
                        {
                            byte[] received = dataStream.Receive(streamFrame);
                            if (received != null)
                            {
                                this.OnStreamData(streamFrame.StreamId, received, 0, received.Length);
                            }

                            dataStream.GetFlowController().OnReceived(streamFrame.Data.Length);
                        }

                        if (streamFrame.IsFinished())
                        {
                            // Only streams of type 3 are finished and removed when FIN arrives;
                            // streams of other types stay in the manager.
                            if (dataStream.GetStreamType() == 3)
                            {
                                this.OnStreamFinished(streamFrame.StreamId);
                                streams.Remove(streamFrame.StreamId);
                            }
                        }

                        break;
                    case 16:
                        MaxDataFrame2 maxDataFrame = (MaxDataFrame2)frame;
                        // A MAX_DATA value raises the connection-level send limit.
                        flowControl.RaiseSendLimit(maxDataFrame.MaxData);
                        break;
                    case 17:
                        MaxStreamDataFrame2 maxStreamDataFrame = (MaxStreamDataFrame2)frame;
                        QuicStream limitedStream = streams.GetStream(maxStreamDataFrame.StreamId);
                        if (limitedStream == null)
                        {
                            RaiseError(1001, "Received a MAX_STREAM_DATA for an unknow stream: " + maxStreamDataFrame.StreamId);
                        }
                        else
                        {
                            limitedStream.GetFlowController().RaiseSendLimit(maxStreamDataFrame.MaxStreamData);
                        }

                        break;
                    case 18:
                        MaxStreamsFrame2 maxBidiStreamsFrame = (MaxStreamsFrame2)frame;
                        // Only increases are applied. Example: with a limit of 100, a frame
                        // carrying 80 is logged and ignored, while one carrying 150 raises the
                        // limit.
                        if (maxBidiStreamsFrame.MaxStreams > streams.GetPeerBidiLimit())
                        {
                            streams.SetPeerBidiLimit(maxBidiStreamsFrame.MaxStreams);
                        }
                        else
                        {
                            LogVerbose("Received a MAX_STREAMS frame that does not increase the stream limit, ignore it");
                        }

                        break;
                    case 19:
                        MaxStreamsFrame2 maxUniStreamsFrame = (MaxStreamsFrame2)frame;
                        if (maxUniStreamsFrame.MaxStreams > streams.GetPeerUniLimit())
                        {
                            streams.SetPeerUniLimit(maxUniStreamsFrame.MaxStreams);
                        }
                        else
                        {
                            LogVerbose("Received a MAX_STREAMS frame that does not increase the stream limit, ignore it");
                        }

                        break;
                    case 20:
                        // The peer reports that it is blocked. MAX_DATA is queued only when the
                        // flow controller says an update is due.
                        if (flowControl.IsMaxDataDue())
                        {
                            QueueFlowControlUpdate(false, -1);
                        }
                        else
                        {
                            LogVerbose("Received a DATA_BLOCKED frame, but the receive window is large enough, ignore it");
                        }

                        break;
                    case 21:
                        StreamDataBlockedFrame2 blockedFrame = (StreamDataBlockedFrame2)frame;
                        QuicStream blockedStream = streams.GetStream(blockedFrame.StreamId);
                        if (blockedStream == null)
                        {
                            RaiseError(1001, "Received a STREAM_DATA_BLOCKED for an unknow stream: " + blockedFrame.StreamId);
                        }
                        else if (blockedStream.GetFlowController().IsWindowUpdateDue())
                        {
                            // Queues a MAX_STREAM_DATA for this stream with its newly updated
                            // receive limit.
                            QueueFlowControlUpdate(true, blockedFrame.StreamId);
                        }
                        else
                        {
                            LogVerbose("Received a STREAM_DATA_BLOCKED frame for stream: " + blockedFrame.StreamId + ", but the receive window is large enough, ignore it");
                        }

                        break;
                    case 22:
                        FireError(1999, "Received STREAMS_BLOCKED frame");
                        break;
                    case 23:
                        FireError(1999, "Received STREAMS_BLOCKED frame");
                        break;
                    case 24:
                        NewConnectionIdFrame2 newIdFrame = (NewConnectionIdFrame2)frame;
                        // The new connection id is stored as a spare together with its sequence
                        // number.
                        connectionIds.AddSpareId(newIdFrame.ConnectionId, newIdFrame.SequenceNumber);
                        break;
                    case 25:
                        RaiseError(1999, "Receive unsupported frame: RETIRE_CONN_ID");
                        break;
                    case 26:
                        RaiseError(1999, "Receive unsupported frame: PATH_CHALLENGE");
                        break;
                    case 27:
                        RaiseError(1999, "Receive unsupported frame: PATH_RESPONSE");
                        break;
                    case 28:
                    case 29:
                        ConnectionError closeFrame = (ConnectionError)frame;
                        // For a peer close, CloseConnection throws the peer's error while still
                        // connected; ProcessDatagram catches it.
                        this.CloseConnection(false, closeFrame);
                        break;
                    case 30:
                        if (this.IsClient())
                        {
                            // The client finishes the handshake and discards Handshake keys.
                            // Setting state 4 ends the connect wait loop in PerformAction, and
                            // OnConnected then fires.
                            this.CompleteHandshake();
                            state = 4;
                            this.OnConnected(0, "OK");
                        }
                        else
                        {
                            FireError(1001, "Ignore HANDSHAKE_DONE frame sent by the client.");
                        }

                        break;
                }
            }

            // The packet is recorded only after all its frames are handled, so later ACKs cover
            // it. A packet whose handling throws first is not recorded.
            lossDetector.ReceivePacket(packet);
            // The idle clock is refreshed only when a positive idle timeout was negotiated. This
            // also arms lastSendTick for the next send.
            if (idleTimeoutMs > 0)
            {
                this.lastActivityTick = ArrayUtil.NowMilliseconds();
                lastSendTick = this.lastActivityTick;
            }
        }
        /// <summary>
        /// The error is passed to FireError and also logged at info level.
        /// </summary>
        public void RaiseError(int code, string message)
        {
            FireError(code, message);
            LogInfo("ERROR: " + message);
        }
        /// <summary>
        /// Debug messages need log level 3 or more, verbose 2 or more, and info 1 or more. Each
        /// writes through WriteLog with its level and tag.
        /// </summary>
        public void LogDebug(string message)
        {
            if (!(GetLogLevel() < 3))
            {
                this.WriteLog(3, message, "DEBUG");
            }
        }
        public void LogVerbose(string message)
        {
            if (!(GetLogLevel() < 2))
            {
                this.WriteLog(2, message, "VERB");
            }
        }
        public void LogInfo(string message)
        {
            if (!(GetLogLevel() < 1))
            {
                this.WriteLog(1, message, "INFO");
            }
        }
        public bool IsCongestionLogEnabled()
        {
            // Each of the five Is*LogEnabled checks needs the logLevel field to be at least 3 and
            // its own option flag to be set.
            return logLevel >= 3 && logCongestionControl;
        }
        public bool IsFlowLogEnabled()
        {
            return logLevel >= 3 && logFlowControl;
        }
        public bool IsRttLogEnabled()
        {
            return logLevel >= 3 && logRtt;
        }
        public bool IsLossLogEnabled()
        {
            return logLevel >= 3 && logLossDetection;
        }
        public bool IsReceivedLogEnabled()
        {
            return logLevel >= 3 && logReceivedPackets;
        }
        private void StartSenderThread()
        {
            // The thread's IsBackground comes from senderIsBackground, and its name identifies it
            // in thread listings.
            senderThread = new System.Threading.Thread(SenderLoop);
            senderThread.IsBackground = senderIsBackground;
            senderThread.Name = "QUIC-Sender-Thread";
            senderThread.Start();
        }
        private void StopSenderThread()
        {
            // Setting state 0 makes the while condition in SenderLoop fail. Under the lock, Ok is
            // then called until SenderLoop clears senderThread on exit.
            state = 0;
            lock (syncLock)
            {
                while (senderThread != null)
                    this.Ok();
            }
        }

        private void SenderLoop()
        {
            // Runs until state is 0. Each pass holds syncLock and sends at most one packet, either
            // through the level switch or through the keepalive.
            while (state != 0)
            {
                lock (syncLock)
                {
                    // Blocked and ACK frames are queued first so the packet built in this pass can
                    // carry them. The loss timer is checked before sending, so packets found lost
                    // are requeued in time for this pass.
                    this.QueueBlockedFrames();
                    this.QueueAcks();
                    CheckAckTimer();
                    bool sent = false;
                    switch (pendingSendLevel)
                    {
                        // A normal pass tries Initial, then Handshake, then application data once
                        // the handshake is done, and before that an ACK-only application packet.
                        // The || stops at the first level that sends.
                        case 0:
                            sent = this.SendForLevel(0, false);
                            sent = sent || this.SendForLevel(1, false);
                            if (handshakeDone)
                            {
                                sent = sent || this.SendForLevel(2, false);
                            }
                            else
                            {
                                sent = sent || this.SendPendingAck();
                            }

                            break;
                        // Cases 1 to 3 come from RequestSend. They force a send at one level,
                        // which sends a probe when nothing is queued there.
                        case 1:
                            sent = this.SendForLevel(0, true);
                            break;
                        case 2:
                            sent = this.SendForLevel(1, true);
                            break;
                        case 3:
                            sent = this.SendForLevel(2, true);
                            break;
                    }

                    pendingSendLevel = 0;
                    // Example: with idleTimeoutMs 30000 and lastActivityTick 100000, a pass at
                    // 129500 has 500 ms left, so it forces an application send (a probe when
                    // nothing is queued) if nothing else went out.
                    if (!sent && idleTimeoutMs > 0 && this.lastActivityTick > 0 && keepAlive)
                    {
                        long remaining = idleTimeoutMs + this.lastActivityTick - ArrayUtil.NowMilliseconds();
                        if (remaining > 0 && remaining < 1000)
                        {
                            sent = this.SendForLevel(2, true);
                        }
                    }

                    if (!sent)
                    {
                        // The loop waits on syncLock only when nothing was sent. A wait time of 0
                        // or less makes it loop again at once.
                        int waitTime = this.GetSenderWaitTime();
                        if (waitTime > 0)
                            ObjectHelper.Wait(syncLock, waitTime);
                    }
                }
            }

            LogDebug("Sender thread exited.");
            senderThread = null;
        }
        /// <summary>
        /// Returns 0 before the handshake is done. After that, it is 20 ms when no ACK timer is
        /// set, or the time left to the timer if less. Example: a timer 7 ms away gives 7, and one
        /// already past gives a negative value, which means no wait.
        /// </summary>
        private int GetSenderWaitTime()
        {
            if (!handshakeDone)
            {
                return 0;
            }
            long timer = lossDetector.GetNextAckTimer();
            if (timer == 0)
            {
                return 20;
            }

            return System.Math.Min(20, (int)(timer - ArrayUtil.NowMilliseconds()));
        }
        /// <summary>
        /// Levels 0 and 1 send queued Initial or Handshake packets, and level 2 builds an
        /// application packet. When nothing was sent and force is set, a probe goes out, so a
        /// forced call always returns true.
        /// </summary>
        private bool SendForLevel(int level, bool force)
        {
            bool sent = false;
            if (level == 0 || level == 1)
            {
                sent = SendHandshakeLevelPacket(level, force);
            }
            else if (level == 2)
            {
                sent = SendAppPacket();
            }

            if (sent)
                return true;
            if (!force)
                return false;
            SendProbe(level);
            return true;
        }
        /// <summary>
        /// Takes the most recently queued ACK from pendingFrames and sends it in its own
        /// application packet. BuildAppPacket may add a fresh application ACK to that packet as
        /// well.
        /// </summary>
        private bool SendPendingAck()
        {
            AckFrame2 ack = null;
            QuicPacket packet;
            for (int index = pendingFrames.Count - 1; !(index < 0); index--)
            {
                Frame2 frame = (Frame2)pendingFrames[index];
                if (frame is AckFrame2)
                {
                    ack = (AckFrame2)frame;
                    pendingFrames.RemoveAt(index);
                    break;
                }
            }

            if (ack == null)
                return false;
            packet = BuildSingleFrameAppPacket(ack);
            SendPacket(packet);
            return true;
        }
        /// <summary>
        /// Sends the first queued packet of the level. When none is queued and force is set, the
        /// first unacked ack-eliciting packet of that level is rebuilt with a new packet number and
        /// sent instead.
        /// </summary>
        private bool SendHandshakeLevelPacket(int level, bool force)
        {
            int index = FindPacketIndex(pendingPackets, level);
            QuicPacket packet;
            if (index < 0)
            {
                if (!force)
                    return false;
                SentPacketInfo unacked = ackTracker.TakeFirstAckElicitingPacket(level);
                if (unacked == null)
                    return false;
                // The index is taken before the Add, so it points at the rebuilt packet once that
                // packet is appended.
                index = pendingPackets.Count;
                ObjectList2 frames = unacked.GetPacket().GetFrames();
                QuicPacket resent;
                // The last ACK frame is removed from the old packet's frame list before the list
                // is reused for the rebuilt packet.
                for (int k = frames.Count - 1; !(k < 0); k--)
                {
                    if (frames[k] is AckFrame2)
                    {
                        frames.RemoveAt(k);
                        break;
                    }
                }

                if (level != 0)
                    resent = BuildHandshakePacket(frames);
                else
                    resent = this.BuildInitialPacket(frames);
                if (IsLossLogEnabled())
                {
                    LogDebug("PTO timeout during handshake, resent an unacked packet: " + unacked.GetPacket());
                }

                pendingPackets.Add(resent);
            }

            packet = (QuicPacket)pendingPackets[index];
            pendingPackets.RemoveAt(index);
            SendPacket(packet);
            return true;
        }
        private bool SendAppPacket()
        {
            OneRttPacket packet = BuildNextAppPacket();
            if (packet == null)
                return false;
            SendPacket(packet);
            return true;
        }
        private OneRttPacket BuildNextAppPacket()
        {
            // The size starts at 1200 and shrinks to the congestion window when the window is
            // smaller. Example: a window of 800 limits the packet to 800, and a window of 0 or
            // less allows only one ACK frame.
            int maxSize = 1200;
            int size = 0;
            ObjectList2 frames = new ObjectList2();
            bool ackOnly = false;
            long window = congestion.GetAvailableWindow();
            if (window <= 0)
            {
                ackOnly = true;
            }
            else if (window < maxSize)
            {
                maxSize = (int)window;
            }

            // Frames are taken newest first. The loop stops at the first frame that does not fit,
            // leaving it and all older frames for later packets.
            for (int index = pendingFrames.Count - 1; !(index < 0); index--)
            {
                Frame2 frame = (Frame2)pendingFrames[index];
                if (ackOnly && !(frame is AckFrame2))
                {
                    continue;
                }

                int frameSize = frame.GetEncodedLength();
                if (size + frameSize > maxSize)
                {
                    break;
                }

                frames.Add(frame);
                size = size + frameSize;
                pendingFrames.RemoveAt(index);
                if (ackOnly)
                {
                    break;
                }
            }

            // Stream data is added only when there is connection credit, the packet is not limited
            // to ACKs, and some stream is scheduled. Connection credit is checked once, not for
            // each frame.
            if (flowControl.GetSendCredit() > 0 && !ackOnly && streamsToSend.Count > 0)
            {
                while (streamsToSend.Count > 0)
                {
                    // At least 128 bytes of room are needed to start another stream frame.
                    // Example: after 1100 of 1200 bytes are used, no more stream frames are added.
                    if (128 + size > maxSize)
                    {
                        break;
                    }

                    int streamIndex = 0;
                    QuicStream stream = (QuicStream)streamsToSend[streamIndex];
                    // Skips to the first scheduled stream that has stream-level credit. If no
                    // stream has credit, stream filling stops.
                    if (stream.GetFlowController().GetSendCredit() == 0)
                    {
                        while (stream.GetFlowController().GetSendCredit() == 0)
                        {
                            streamIndex++;
                            if (!(streamIndex < streamsToSend.Count))
                            {
                                break;
                            }

                            stream = (QuicStream)streamsToSend[streamIndex];
                        }

                        if (!(streamIndex < streamsToSend.Count))
                        {
                            break;
                        }
                    }

                    // The chosen stream is taken off the list and put back at the end only if it
                    // still has work, so scheduled streams are served in turn.
                    streamsToSend.RemoveAt(streamIndex);
                    int available = maxSize - size;
                    StreamFrame2 streamFrame = stream.TakeFrame(available);
                    if (streamFrame != null)
                    {
                        frames.Add(streamFrame);
                        size = size + ((Frame2)streamFrame).GetEncodedLength();
                    }
                    else if (stream.IsResetting())
                    {
                        ObjectList2 closeFrames = stream.GetResetFrames();
                        for (int k = 0; k < closeFrames.Count; k++)
                        {
                            Frame2 closeFrame = (Frame2)closeFrames[k];
                            frames.Add(closeFrame);
                            size = size + closeFrame.GetEncodedLength();
                        }

                        this.OnStreamFinished(stream.GetId());
                        streams.Remove(stream.GetId());
                    }

                    // Expanded, the condition is: not resetting and still has data, or resetting
                    // and a frame was taken in this pass. Any other stream is also dropped from
                    // pendingStreamIds.
                    if (!(stream.IsResetting() || !stream.HasDataToSend()) || (stream.IsResetting() && streamFrame != null))
                    {
                        streamsToSend.Add(stream);
                    }
                    else
                    {
                        pendingStreamIds.Remove(stream.GetId());
                    }
                }
            }

            // A null result tells SendAppPacket that nothing was sent.
            if (frames.Count == 0)
                return null;
            return BuildAppPacket(frames);
        }
        private void SendProbe(int level)
        {
            // A probe is a ping plus padding: 1199 padding bytes for an Initial probe, and 3 for
            // Handshake or application probes.
            ObjectList2 frames = new ObjectList2();
            frames.Add(new PingFrame3());
            QuicPacket packet = null;
            switch (level)
            {
                case 0:
                    frames.Add(new PaddingFrame2(1199));
                    packet = this.BuildInitialPacket(frames);
                    break;
                case 1:
                    frames.Add(new PaddingFrame2(3));
                    packet = BuildHandshakePacket(frames);
                    break;
                case 2:
                    frames.Add(new PaddingFrame2(3));
                    packet = BuildAppPacket(frames);
                    break;
            }

            SendPacket(packet);
        }
        private void QueueBlockedFrames()
        {
            // TakeBlocked is checked for the connection and for each scheduled stream, and a
            // blocked frame is queued for each one that reports true.
            if (flowControl.TakeBlocked())
            {
                EnqueueFrame(new DataBlockedFrame2(flowControl.GetBlockedLimit()));
            }

            for (int index = 0; index < streamsToSend.Count; index++)
            {
                QuicStream stream = (QuicStream)streamsToSend[index];
                if (stream.GetFlowController().TakeBlocked())
                {
                    EnqueueFrame(new StreamDataBlockedFrame2(stream.GetId(), stream.GetFlowController().GetBlockedLimit()));
                }
            }
        }
        private void QueueAcks()
        {
            AckFrame2 appAck;
            // Before the handshake is done, Initial and Handshake ACKs go out as separate packets
            // in pendingPackets, and the Initial ACK is padded to 1200. Application ACKs are
            // always queued as frames.
            if (!this.handshakeDone)
            {
                AckFrame2 initialAck = lossDetector.BuildAckFrameFor(0, true);
                if (initialAck != null)
                {
                    pendingPackets.Add(BuildPaddedInitialPacket(initialAck));
                }

                AckFrame2 handshakeAck = lossDetector.BuildAckFrameFor(1, true);
                if (handshakeAck != null)
                {
                    pendingPackets.Add(this.BuildSingleFrameHandshakePacket(handshakeAck));
                }
            }

            appAck = lossDetector.BuildAckFrameFor(2, true);
            if (appAck != null)
                EnqueueFrame(appAck);
        }
        private void CheckAckTimer()
        {
            // A deadline of 0 or less means the timer is not set. Otherwise ackTracker handles the
            // timeout once the clock passes it.
            long deadline = ackTracker.lossDetectionTimer;
            if (deadline > 0 && ArrayUtil.NowMilliseconds() > deadline)
            {
                ackTracker.OnLossDetectionTimeout();
            }
        }
        public void SendHandshakeData(byte[] data)
        {
            QuicPacket packet = null;
            // States 1 and 2 queue a ClientHello Initial. State 3 queues a Handshake packet
            // carrying data. State 4 sends an empty application packet at once. Any other state
            // does nothing.
            switch (state)
            {
                case 1:
                case 2:
                    ObjectList2 initialFrames = new ObjectList2();
                    localParams.InitialSourceConnectionId = connectionIds.GetLocalId();
                    LogVerbose("Transport Parameter: " + localParams);
                    byte[] clientHello = this.tls.BuildClientHelloAsync(localParams).GetAwaiter().GetResult();
                    CryptoFrame2 helloFrame = new CryptoFrame2(0, clientHello);
                    initialFrames.Add(helloFrame);
                    AckFrame2 initialAck = lossDetector.BuildAckFrameFor(0, true);
                    if (initialAck != null)
                    {
                        initialFrames.Add(initialAck);
                    }

                    // Example: a 300-byte ClientHello and a 20-byte ACK give 880 bytes of padding,
                    // so the listed lengths add up to 1200.
                    initialFrames.Add(new PaddingFrame2(1200 - clientHello.Length - (initialAck == null ? 0 : initialAck.GetEncodedLength())));
                    InitialPacket initialPacket = this.BuildInitialPacket(initialFrames);
                    // Initial keys are set from the destination id just written into this packet,
                    // so the protection of the queued packet uses that id.
                    this.tls.SetInitialKeys(initialPacket.GetDestinationConnectionId());
                    pendingPackets.Add(initialPacket);
                    return;
                case 3:
                    ObjectList2 handshakeFrames = new ObjectList2();
                    CryptoFrame2 cryptoFrame = new CryptoFrame2(0, data);
                    handshakeFrames.Add(cryptoFrame);
                    AckFrame2 handshakeAck = lossDetector.BuildAckFrameFor(1, true);
                    if (handshakeAck != null)
                    {
                        handshakeFrames.Add(handshakeAck);
                    }

                    handshakeFrames.Add(new PaddingFrame2(1200 - data.Length - (handshakeAck == null ? 0 : handshakeAck.GetEncodedLength())));
                    HandshakePacket handshakePacket = BuildHandshakePacket(handshakeFrames);
                    pendingPackets.Add(handshakePacket);
                    // A client discards its Initial keys once it queues Handshake data, which also
                    // drops any queued Initial packets.
                    if (this.IsClient())
                        DiscardKeys(0);
                    return;
                case 4:
                    OneRttPacket appPacket = new OneRttPacket();
                    appPacket.SetDestinationConnectionId(connectionIds.GetRemoteId());
                    // The packet number is taken from nextAppNumber, just as in BuildAppPacket,
                    // but the packet carries no frames and no ACK.
                    appPacket.SetPacketNumber(ackTracker.nextAppNumber++);
                    appPacket.SetDestinationConnectionId(connectionIds.GetRemoteId());
                    packet = appPacket;
                    break;
                default:
                    return;
            }

            SendPacket(packet);
        }
        private void SendPacket(QuicPacket packet)
        {
            try
            {
                // The shared buffer is reset, the protected packet is written into it, and the
                // packet is recorded with ackTracker before any bytes leave.
                sendBuffer.ResetBuffer();
                packet.WriteProtected(sendBuffer, this.tls);
                ackTracker.OnPacketReceived(packet);
                if (!(GetLogLevel() < 2))
                {
                    LogVerbose("==>" + packet.ToString());
                }

                if (transport != null)
                {
                    byte[] bytes = sendBuffer.ToArray();
                    // With a shared transport the bytes are copied out and sent through SendAsync,
                    // which this call waits for.
                    transport.SendAsync(bytes, this.jC(), GetLocalPort()).GetAwaiter().GetResult();
                }
                else
                {
                    // Without a transport, a send error whose g() is 135 clears sendEnabled. The
                    // loop then calls Ok until ResumeSending sets it again and retries; any other
                    // error goes to the outer catch.
                    while (true)
                    {
                        try
                        {
                            while (!sendEnabled)
                            {
                                this.Ok();
                            }

                            J(sendBuffer.GetArray(), 0, sendBuffer.GetLength());
                            break;
                        }
                        catch (ServiceException error)
                        {
                            if (error.g() == 135)
                            {
                                sendEnabled = false;
                            }
                            else
                            {
                                throw error;
                            }
                        }
                    }
                }

                // Only the first ack-eliciting send after a receive refreshes the idle clock,
                // because lastSendTick is set to 0 here and only ProcessPacket sets it again.
                if (lastSendTick > 0 && packet.IsAckEliciting())
                {
                    this.lastActivityTick = ArrayUtil.NowMilliseconds();
                    lastSendTick = 0;
                }
            }
            catch (System.Exception)
            {
                // Every send failure, including a null packet, is reported as error 508 and not
                // rethrown, so the sender loop keeps running.
                FireError(508, "Failed to send packet.");
            }
        }
        private int FindPacketIndex(ObjectList2 packets, int level)
        {
            // Returns the index of the first packet of the level's type, or -1 when there is none.
            // For any level other than 0, 1 or 2 it returns 0 on a list that is not empty.
            if (packets == null || packets.Count == 0)
                return -1;
            int index = 0;
            while (index < packets.Count)
            {
                QuicPacket packet = (QuicPacket)packets[index];
                if (level == 0)
                {
                    if (packet is InitialPacket)
                    {
                        break;
                    }
                }
                else if (level == 1)
                {
                    if (packet is HandshakePacket)
                    {
                        break;
                    }
                }
                else if (level == 2)
                {
                    if (packet is OneRttPacket)
                    {
                        break;
                    }
                }
                else
                {
                    break;
                }

                index++;
            }

            return index >= packets.Count ? -1 : index;
        }
        private InitialPacket BuildPaddedInitialPacket(Frame2 frame)
        {
            ObjectList2 frames = new ObjectList2();
            frames.Add(frame);
            // Example: a 25-byte ACK gets 1175 bytes of padding, bringing the listed lengths to
            // 1200.
            frames.Add(new PaddingFrame2(1200 - frame.GetEncodedLength()));
            return this.BuildInitialPacket(frames);
        }
        private InitialPacket BuildInitialPacket(ObjectList2 frames)
        {
            InitialPacket packet = new InitialPacket();
            packet.SetVersion(initialVersion);
            packet.SetSourceConnectionId(connectionIds.GetLocalId());
            packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
            // Each call uses up the next Initial packet number. The Retry version goes in
            // separately from the header version.
            packet.SetPacketNumber(ackTracker.nextInitialNumber++);
            packet.SetRetryVersion(version);
            for (int index = 0; index < frames.Count; index++)
            {
                Frame2 frame = (Frame2)frames[index];
                packet.AddFrame(frame);
            }

            return packet;
        }
        private HandshakePacket BuildSingleFrameHandshakePacket(Frame2 frame)
        {
            ObjectList2 frames = new ObjectList2();
            frames.Add(frame);
            return BuildHandshakePacket(frames);
        }
        private HandshakePacket BuildHandshakePacket(ObjectList2 frames)
        {
            HandshakePacket packet = new HandshakePacket();
            packet.SetVersion(initialVersion);
            packet.SetSourceConnectionId(connectionIds.GetLocalId());
            packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
            // Each call uses up the next Handshake packet number.
            packet.SetPacketNumber(ackTracker.nextHandshakeNumber++);
            packet.SetSourceConnectionId(connectionIds.GetLocalId());
            packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
            for (int index = 0; index < frames.Count; index++)
            {
                Frame2 frame = (Frame2)frames[index];
                packet.AddFrame(frame);
            }

            return packet;
        }
        private OneRttPacket BuildSingleFrameAppPacket(Frame2 frame)
        {
            ObjectList2 frames = new ObjectList2();
            frames.Add(frame);
            return BuildAppPacket(frames);
        }
        private OneRttPacket BuildAppPacket(ObjectList2 frames)
        {
            // Every application packet, including close and probe packets, gets the current
            // application ACK when lossDetector has one, plus the next application packet number.
            AckFrame2 ack = lossDetector.BuildAckFrameFor(2, true);
            if (ack != null)
            {
                frames.Add(ack);
            }

            OneRttPacket packet = new OneRttPacket();
            packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
            packet.SetPacketNumber(ackTracker.nextAppNumber++);
            packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
            for (int index = 0; index < frames.Count; index++)
            {
                packet.AddFrame((Frame2)frames[index]);
            }

            return packet;
        }
        public bool IsReadyForData()
        {
            if (this.IsClient())
            {
                // A client may send data once its handshake is done or one of its Handshake
                // packets has been acked. The other role may send at any time.
                return this.handshakeDone || handshakeAcked;
            }

            return true;
        }
        public bool IsHandshakeDone()
        {
            return this.handshakeDone;
        }
        public bool IsSendingEnabled()
        {
            return sendEnabled;
        }
        public TlsSession GetTlsSession()
        {
            return this.tls;
        }
        public RttEstimator GetRttEstimator()
        {
            return rtt;
        }
        public ConnectionFlowController GetFlowController()
        {
            return flowControl;
        }
        public TransportParameters GetPeerParams()
        {
            return peerParams;
        }
        public long GetSendableBytes()
        {
            // Example: a window of 5000 and credit of 3000 give 3000. The result is 0 while
            // sending is disabled.
            if (!IsSendingEnabled())
                return 0;
            return System.Math.Min(congestion.GetAvailableWindow(), flowControl.GetSendCredit());
        }
        public void OnPacketSent(SentPacketInfo sentPacket)
        {
            congestion.OnPacketSent(sentPacket.size);
        }
        public void OnPacketsAcked(ObjectList2 ackedPackets)
        {
            // Congestion is updated for every acked packet, but frames are handled only for
            // application packets. Stream frames are acked on streams that still exist, and ACK
            // frames are logged.
            congestion.OnPacketsAcked(ackedPackets);
            for (int index = 0; index < ackedPackets.Count; index++)
            {
                SentPacketInfo sentPacket = (SentPacketInfo)ackedPackets[index];
                QuicPacket packet = sentPacket.GetPacket();
                if (packet is OneRttPacket)
                {
                    ObjectList2 frames = packet.GetFrames();
                    for (int k = 0; k < frames.Count; k++)
                    {
                        Frame2 frame = (Frame2)frames[k];
                        if (frame is StreamFrame2)
                        {
                            StreamFrame2 streamFrame = (StreamFrame2)frame;
                            QuicStream stream = streams.GetStream(streamFrame.StreamId);
                            if (stream != null)
                            {
                                stream.OnFrameAcked(streamFrame);
                            }
                            else
                            {
                                LogVerbose("Discard Ack Frames: " + streamFrame);
                            }
                        }
                        else if (frame is AckFrame2)
                        {
                            lossDetector.LogAckFrame(packet.GetPacketNumberSpace(), (AckFrame2)frame);
                        }
                    }
                }
            }
        }
        public void OnPacketsLost(ObjectList2 lostPackets)
        {
            // Lost Initial and Handshake packets are renumbered and queued again whole. Lost
            // application packets are split up: stream frames go back to their streams, which are
            // rescheduled, and all other frames are queued again in pendingFrames.
            congestion.OnPacketsLost(lostPackets);
            for (int index = 0; index < lostPackets.Count; index++)
            {
                SentPacketInfo sentPacket = (SentPacketInfo)lostPackets[index];
                QuicPacket packet = sentPacket.GetPacket();
                long oldPacketNumber = packet.GetPacketNumber();
                if (packet is InitialPacket)
                {
                    packet.SetPacketNumber(ackTracker.nextInitialNumber++);
                    pendingPackets.Add(packet);
                    LogVerbose("Retransmit packet: OldPkNum(" + oldPacketNumber + "), NewPkNum(" + packet.GetPacketNumber() + ")");
                }
                else if (packet is HandshakePacket)
                {
                    packet.SetPacketNumber(ackTracker.nextHandshakeNumber++);
                    pendingPackets.Add(packet);
                    LogVerbose("Retransmit packet: OldPkNum(" + oldPacketNumber + "), NewPkNum(" + packet.GetPacketNumber() + ")");
                }
                else if (packet is OneRttPacket)
                {
                    ObjectList2 frames = packet.GetFrames();
                    for (int k = 0; k < frames.Count; k++)
                    {
                        Frame2 frame = (Frame2)frames[k];
                        if (frame is StreamFrame2)
                        {
                            StreamFrame2 streamFrame = (StreamFrame2)frame;
                            QuicStream stream = streams.GetStream(streamFrame.StreamId);
                            // A lost frame of a stream that was closed or reset is dropped.
                            if (stream != null)
                            {
                                stream.OnFrameLost(streamFrame);
                                ScheduleStream(stream);
                            }
                            else
                            {
                                LogVerbose("Discard lost Stream frame: " + streamFrame);
                            }
                        }
                        else
                        {
                            pendingFrames.Add(frame);
                        }
                    }
                }
                else
                {
                    RaiseError(-1, "Unhandled loss packet for: " + packet.GetTypeName());
                }
            }
        }
        public void RequestSend(int level, bool ptoTimeout)
        {
            lock (syncLock)
            {
                // An application-level request is accepted only on a probe timeout. Each accepted
                // level maps to a pendingSendLevel one higher, which the next SenderLoop pass acts
                // on.
                if (!ptoTimeout && level == 2)
                {
                    RaiseError(-1, "Error: Required to sending APP ack eliciting packet when it's not PTO timeout");
                    return;
                }

                switch (level)
                {
                    case 0:
                        pendingSendLevel = 1;
                        break;
                    case 1:
                        pendingSendLevel = 2;
                        break;
                    case 2:
                        pendingSendLevel = 3;
                        break;
                }
            }
        }
        public void OnIdle()
        {
        }
        public void DiscardKeys(int level)
        {
            // Sent packets of the space are discarded and their bytes released from congestion.
            // Queued packets of that space are removed from the end of the list backwards so
            // indexes stay valid, and the flag is set that makes ProcessPacket drop later packets
            // of that kind.
            ObjectList2 discarded = ackTracker.DiscardPacketNumberSpace(level);
            congestion.OnPacketsDiscarded(discarded);
            for (int index = pendingPackets.Count - 1; !(index < 0); index--)
            {
                QuicPacket packet = (QuicPacket)pendingPackets[index];
                if (packet.GetPacketNumberSpace() == level)
                    pendingPackets.RemoveAt(index);
            }

            if (level == 0)
            {
                initialKeyDiscarded = true;
                LogVerbose("Discard Initial Key");
            }
            else if (level == 1)
            {
                handshakeKeyDiscarded = true;
                LogVerbose("Discard Handshake Key");
            }
        }
        public bool CanResumeSession()
        {
            return false;
        }
        public void QueueFlowControlUpdate(bool forStream, long streamId)
        {
            // For the connection, streamId is ignored (callers pass -1). Each frame carries the
            // new limit returned by UpdateReceiveLimit.
            if (!forStream)
            {
                EnqueueFrame(new MaxDataFrame2(flowControl.UpdateReceiveLimit()));
            }
            else
            {
                QuicStream stream = streams.GetStream(streamId);
                EnqueueFrame(new MaxStreamDataFrame2(streamId, stream.GetFlowController().UpdateReceiveLimit()));
            }
        }
        public void ApplyPeerParams()
        {
            // Applies the peer's MaxData as the send limit and sets both sides' stream limits. The
            // idle timeout is the smaller of the two values when either is nonzero; for example,
            // peer 30000 and local 60000 give 30000.
            peerParams = this.tls.GetPeerParameters();
            LogVerbose("Transport Parameter (Peer): " + peerParams);
            flowControl.RaiseSendLimit(peerParams.MaxData);
            if (peerParams.MaxIdleTimeout != 0 || localParams.MaxIdleTimeout != 0)
            {
                idleTimeoutMs = (peerParams.MaxIdleTimeout < localParams.MaxIdleTimeout ? peerParams.MaxIdleTimeout : localParams.MaxIdleTimeout);
            }
            else
            {
                idleTimeoutMs = 0;
            }

            streams.SetLocalBidiLimit(localParams.MaxStreamsBidi);
            streams.SetLocalUniLimit(localParams.MaxStreamsUni);
            streams.SetPeerBidiLimit(peerParams.MaxStreamsBidi);
            streams.SetPeerUniLimit(peerParams.MaxStreamsUni);
        }
        public void OnHandshakeConfirmed()
        {
            // Replays queued application datagrams. The server side completes its handshake here,
            // while a client waits for frame type 30.
            OnKeyAvailable(2);
            if (!this.IsClient())
            {
                this.CompleteHandshake();
            }
        }
        public void CompleteHandshake()
        {
            // Setting handshakeDone changes how the sender loop, QueueAcks and ProcessDatagram
            // behave. The crypto buffers are reset and Handshake keys are discarded.
            handshakeDone = true;
            initialCrypto.Reset();
            handshakeCrypto.Reset();
            DiscardKeys(1);
        }
        public void EnqueueFrame(Frame2 frame)
        {
            pendingFrames.Add(frame);
        }
        public void OnKeyAvailable(int level)
        {
            // Replays each queued datagram of the level through ProcessDatagram and reports any
            // failure, then clears the queue after the loop.
            if (level == 1)
            {
                LogDebug("Handshake key is available");
                if (queuedHandshakePackets.Count > 0)
                {
                    LogDebug("Pending Handshake packets count: " + queuedHandshakePackets.Count + ", try to decrypt them");
                    for (int index = 0; index < queuedHandshakePackets.Count; index++)
                    {
                        try
                        {
                            ProcessDatagram((byte[])queuedHandshakePackets[index], GetRemoteHost(), GetRemotePort());
                            this.S();
                        }
                        catch (System.Exception error)
                        {
                            RaiseError(ServiceException.ErrorCode(error), "Failed to parse the queued handshake packet: " + ServiceException.ErrorMessage(error));
                        }
                    }

                    queuedHandshakePackets.Clear();
                }
            }
            else if (level == 2)
            {
                LogDebug("App key is available");
                if (queuedAppPackets.Count > 0)
                {
                    LogDebug("Pending App packets count: " + queuedAppPackets.Count + ", try to decrypt them");
                    for (int index = 0; index < queuedAppPackets.Count; index++)
                    {
                        try
                        {
                            ProcessDatagram((byte[])queuedAppPackets[index], GetRemoteHost(), GetRemotePort());
                            this.S();
                        }
                        catch (System.Exception error)
                        {
                            RaiseError(ServiceException.ErrorCode(error), "Failed to parse the queued App packet: " + ServiceException.ErrorMessage(error));
                        }
                    }

                    queuedAppPackets.Clear();
                }
            }
        }
        private void ScheduleStream(QuicStream stream)
        {
            // The id is both key and value in pendingStreamIds, so a non-null lookup means the
            // stream is already in streamsToSend.
            if (ObjectHelper.Lookup(pendingStreamIds, stream.GetId()) == null)
            {
                ObjectHelper.Store(pendingStreamIds, stream.GetId(), stream.GetId());
                streamsToSend.Add(stream);
            }
        }
        private void ResetState()
        {
            // The TLS session is reused and the managers and queues are rebuilt. The state code
            // and the option values are left as they are.
            if (tls == null)
            {
                tls = new TlsSession(this);
            }
            else
            {
                tls.Reset();
            }

            peerParams = null;
            connectionIds = new ConnectionIdSource();
            streams = new StreamManager(this);
            ackTracker = new SendManager(this);
            lossDetector = new ReceiveManager(this);
            rtt = new RttEstimator();
            congestion = new LossDetector(this);
            flowControl = new ConnectionFlowController(this, defaultStreamWindow, maxConnectionWindow);
            pendingSendLevel = 0;
            handshakeDone = false;
            handshakeAcked = false;
            pendingStreamIds = new System.Collections.Hashtable();
            streamsToSend = new ObjectList2();
            pendingFrames = new ObjectList2();
            pendingPackets = new ObjectList2();
            initialKeyDiscarded = false;
            handshakeKeyDiscarded = false;
            idleTimeoutMs = -1;
            lastSendTick = -1;
            lastActivityTick = -1;
            version = ConnectionBase3.awa;
            initialCrypto.Reset();
            handshakeCrypto.Reset();
            queuedHandshakePackets.Clear();
            queuedAppPackets.Clear();
        }
        /// <summary>
        /// Hooks with empty bodies for subclasses to override; this class calls them on connect,
        /// close, stream events and log writes.
        /// </summary>
        public virtual void OnConnected(int code, string description)
        {
        }
        public virtual void OnLog(string message, int level, string type)
        {
        }
        public virtual void OnClosed(int code, string description)
        {
        }
        /// <summary>
        /// This override is empty, so RaiseError only reaches the log unless a subclass overrides
        /// FireError.
        /// </summary>
        public override void FireError(int code, string description)
        {
        }
        public override void ResumeSending()
        {
            // This is what ends the wait loop in SendPacket after a send error with code 135.
            sendEnabled = true;
        }
        public virtual void WriteLog(int level, string message, string type)
        {
        }
        public virtual void OnStreamCreated(long streamId)
        {
        }
        public virtual void OnStreamReceived(long streamId)
        {
        }
        public virtual void OnStreamData(long streamId, byte[] data, int offset, int length)
        {
        }
        public virtual void OnStreamFinished(long streamId)
        {
        }
        public virtual void OnDebugMessage(string message)
        {
        }
        public virtual void OnServerAuthentication(byte[] data, string name, string value, string extra, bool[] flags)
        {
        }
        public virtual void OnHeadersReceived(string id, byte[] data, string name, string value, string extra, bool[] flags)
        {
        }
        public virtual void OnSettingChanged(string name, string value)
        {
        }
        public virtual void OnPromiseReceived(string id, string method, string path, int[] lengths, string[] names, string[] values, string[] extras)
        {
        }
    }
}
