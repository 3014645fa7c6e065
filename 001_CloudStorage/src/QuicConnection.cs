/*
 * Runs a client-side QUIC connection. The public connect, send and close methods store their
 * arguments in fields and pass a numeric action code to RunActionAsync. A background sender loop,
 * started on connect, sends at most one packet per pass while holding sendLock: Initial and
 * Handshake packets come from the sentPackets queue, and 1-RTT packets are built from
 * pendingFrames and the scheduled streams. Received datagrams go through ProcessPacketAsync and
 * ProcessFramesAsync, which move the connectionState machine forward and feed the ACK tracker. The
 * public recovery callbacks renumber lost data, requeue it or drop it. InitializeState rebuilds
 * every per-connection manager and runs before each connect.
 */
using System;
using System.Collections;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class QuicConnection : ConnectionBase3
	{
		#region Fields
		/// <summary>
		/// A null value puts the connection in client mode (IsClient), where packets go out through
		/// SendSegmentAsync; otherwise TransmitPacketAsync hands them to options.SendAsync and
		/// ProcessPacketAsync parses nothing.
		/// </summary>
		private ConnectionOptions options = null;
		/// <summary>
		/// Version number written into every Initial and Handshake packet that BuildInitialPacket
		/// and BuildHandshakePacket create.
		/// </summary>
		private long initialVersion = 1L;
		private bool hasPendingClose = false;
		private TlsSession tls = null;
		private TransportParameters localParams = new TransportParameters();
		private TransportParameters peerParams = null;
		private ConnectionIdSource connectionIds = new ConnectionIdSource();
		private StreamManager streams = null;
		private SendManager packetNumbers = null;
		private ReceiveManager ackTracker = null;
		private RttEstimator rttEstimator = new RttEstimator();
		private LossDetector lossDetector = null;
		private ConnectionFlowController flowController = null;
		private bool isIdleTimerArmed = false;
		/// <summary>
		/// Values set in this class: 0 stops the sender loop, 1 waits for the first ClientHello, 2
		/// follows an accepted Retry, 3 follows a Handshake packet, 4 means connected
		/// (IsConnected), 5 means close sent and 7 means fully shut down.
		/// </summary>
		private int connectionState = 0;
		/// <summary>
		/// WaitForSenderAsync polls until this is null, and the sender loop sets it to null when it
		/// exits.
		/// </summary>
		private object pendingSend = null;
		/// <summary>
		/// 0 means a normal sender pass. 1, 2 and 3 request a probe in the Initial, Handshake or
		/// application space; SetPtoState sets them and the sender loop clears the value after
		/// every pass.
		/// </summary>
		private int probeStage = 0;
		/// <summary>
		/// Cleared when SendSegmentAsync fails with code 135 and set again by EnableSending.
		/// TransmitPacketAsync waits while it is false, and GetAvailableWindow reports 0.
		/// </summary>
		private bool canSend = true;
		/// <summary>
		/// Set only by MarkHandshakeComplete. While it is false, ProcessPacketAsync queues
		/// datagrams whose keys are missing, and the sender sends Initial and Handshake ACKs as
		/// their own packets.
		/// </summary>
		private bool hasOneRttKeys = false;
		private bool handshakeAcked = false;
		/// <summary>
		/// Holds the ids of the streams currently in sendStreams, so ScheduleStream never adds a
		/// stream twice.
		/// </summary>
		private Hashtable pendingStreamMap = new Hashtable();
		/// <summary>
		/// Round-robin queue. BuildNextAppPacket takes a stream from near the front and puts it
		/// back at the end while it still has data.
		/// </summary>
		private ObjectList2 sendStreams = new ObjectList2();
		/// <summary>
		/// Control frames (ACK, MAX_DATA, blocked notices, lost non-stream frames) waiting for a
		/// 1-RTT packet. They are consumed from the end, newest first.
		/// </summary>
		private ObjectList2 pendingFrames = new ObjectList2();
		/// <summary>
		/// Despite its name, this is the outgoing queue of built Initial and Handshake packets.
		/// RetransmitPacketAsync sends them in order for each space and removes them.
		/// </summary>
		private ObjectList2 sentPackets = new ObjectList2();
		private bool initialKeyDiscarded = false;
		private bool handshakeKeyDiscarded = false;
		/// <summary>
		/// Stays -1 until ApplyPeerTransportParameters sets the negotiated value; only a positive
		/// value turns on idle checks, idle refreshes and keep-alive.
		/// </summary>
		private long idleTimeoutMs = -1L;
		/// <summary>
		/// Set equal to lastActivity on each received packet and reset to 0 by the first
		/// ack-eliciting send after it, so only that one send refreshes lastActivity.
		/// </summary>
		private long lastAckElicitingTicks = -1L;
		private long lastActivity = -1L;
		/// <summary>
		/// Version taken from an accepted Retry packet and written into Initial packets through
		/// SetRetryVersion. InitializeState restores the starting value.
		/// </summary>
		private int version = ConnectionBase3.awa;
		/// <summary>
		/// Byte counts: 524288 is 512 KiB, 15728640 is 15 MiB and 6291456 is 6 MiB. The first two
		/// go into the connection flow controller; the stream pair is exposed through
		/// GetStreamWindow and GetMaxWindow.
		/// </summary>
		private long initialMaxData = 524288L;
		private long maxReceiveWindow = 15728640L;
		private long initialStreamWindow = 524288L;
		private long maxStreamWindow = 6291456L;
		private bool keepAlive = false;
		/// <summary>
		/// Per-topic flags for debug-level logging. The ShouldLog* methods read them, and
		/// GetOptionAsync reads and sets them.
		/// </summary>
		private bool LogCongestion = true;
		private bool logFlowControl = true;
		private bool logRtt = true;
		private bool logLossDetection = true;
		private bool logReceivedPackets = true;
		private bool useBidirectionalStreams = true;
		/// <summary>
		/// 0 means RunActionAsync uses the o() value or the 60-second default as the connect
		/// deadline.
		/// </summary>
		private int connectionTimeoutSeconds = 0;
		/// <summary>
		/// Caps the closing wait in ShutdownAsync, in seconds. A negative value removes the cap.
		/// </summary>
		private int maxCloseDelaySeconds = 3;
		/// <summary>
		/// A single 1500-byte serialization buffer. Every TransmitPacketAsync resets and reuses it,
		/// so its contents are valid only until the next send.
		/// </summary>
		private PacketBuffer2 packetWriter = new PacketBuffer2(new byte[1500]);
		private CryptoStream initialCrypto = new CryptoStream();
		private CryptoStream handshakeCrypto = new CryptoStream();
		/// <summary>
		/// Whole received datagrams that arrived before their keys. DecryptPendingAsync replays
		/// them and then clears the list.
		/// </summary>
		private ObjectList2 pendingHandshakePackets = new ObjectList2();
		private ObjectList2 pendingAppPackets = new ObjectList2();
		/// <summary>
		/// RunActionAsync takes only an action code, so the stream id, data slice and FIN flag for
		/// actions 2 and 4 are passed through these fields.
		/// </summary>
		private long currentStreamId = 0L;
		private byte[] currentStreamData = null;
		private int currentDataOffset = 0;
		private int currentDataLength = 0;
		private bool currentFin = false;
		/// <summary>
		/// True only inside SendStreamSegmentAsync; it forces the direct WriteStreamInline path in
		/// action 2.
		/// </summary>
		private bool sendInline = false;
		private long errorCode = 0L;
		private bool senderRunning = false;
		#endregion

		#region Constructors
		/// <summary>
		/// A null connectionOptions makes this a client connection. InitializeState builds the TLS
		/// session and the managers before any method can be called.
		/// </summary>
		public QuicConnection(object syncObject, object asyncObject, ConnectionOptions connectionOptions)
			: base(syncObject, asyncObject)
		{
			options = connectionOptions;
			InitializeState();
		}
		#endregion

		#region Async Methods
		public ObjectList2 GetStreamList()
		{
			return streams.GetStreams();
		}

		/// <summary>
		/// With true, connects to the host and port already stored on the base class. With false,
		/// calls FlushAsync, which shuts a connected session down through action 1.
		/// </summary>
		public async Task StartConnectionAsync(bool connect)
		{
			if (connect)
			{
				await ConnectAsync(GetRemoteHostName(), GetRemotePort());
			}
			else
			{
				await FlushAsync();
			}
		}

		/// <summary>
		/// Restores the three option defaults and rebuilds all protocol state. connectionState and
		/// any running sender task are left as they are.
		/// </summary>
		public override async Task ResetAsync()
		{
			connectionTimeoutSeconds = 0;
			useBidirectionalStreams = true;
			maxCloseDelaySeconds = 3;
			InitializeState();
		}

		/// <summary>
		/// Does nothing unless the state is 4. Action 1 sends a close packet, waits out the close
		/// delay and tears the connection down.
		/// </summary>
		public async Task FlushAsync()
		{
			if (IsConnected())
			{
				await RunActionAsync(1);
			}
		}

		/// <summary>
		/// The direction follows the UseBidirectionalStream option. A null stream from
		/// OpenLocalStream means the stream limit is reached, which becomes ApiException 202.
		/// </summary>
		public long OpenStreamByConfig()
		{
			QuicStream stream = streams.OpenLocalStream(useBidirectionalStreams, IsClient());
			if (stream == null) throw new ApiException(202, "The number of streams created exceeded the maximum allowed value");
			return stream.GetId();
		}

		public long OpenUnidirectionalStream()
		{
			QuicStream stream = streams.OpenLocalStream(false, IsClient());
			if (stream == null) throw new ApiException(202, "The number of streams created exceeded the maximum allowed value");
			return stream.GetId();
		}

		/// <summary>
		/// Returns without sending when text is null or empty; otherwise the encoded bytes are sent
		/// whole, without FIN.
		/// </summary>
		public async Task SendStringAsync(long streamId, string text)
		{
			if (StringUtil2.IsNullOrEmpty(text)) return;
			byte[] data = awn.Encode(text);
			await SendDataAsync(streamId, data, 0, data.Length);
		}

		/// <summary>
		/// Only a null or zero-length array is skipped; offset and length are passed on unchecked.
		/// </summary>
		public async Task SendDataAsync(long streamId, byte[] data, int offset, int length)
		{
			if (data == null || data.Length == 0) return;
			await SendStreamAsync(streamId, data, offset, length, false);
		}

		/// <summary>
		/// Stores the call's arguments in the shared current* fields before action 2 reads them, so
		/// they must be set in this order right before RunActionAsync.
		/// </summary>
		public async Task SendStreamAsync(long streamId, byte[] data, int offset, int length, bool fin)
		{
			currentStreamId = streamId;
			currentStreamData = data;
			currentDataOffset = offset;
			currentDataLength = length;
			currentFin = fin;
			await RunActionAsync(2);
		}

		/// <summary>
		/// The flag is cleared in finally, so a failed send cannot leave later sends on the inline
		/// path.
		/// </summary>
		public async Task SendStreamSegmentAsync(long streamId, byte[] data, int offset, int length, bool fin)
		{
			sendInline = true;
			try
			{
				await SendStreamAsync(streamId, data, offset, length, fin);
			}
			finally
			{
				sendInline = false;
			}
		}

		/// <summary>
		/// The code is stored in errorCode and used by action 4 as the reset error code.
		/// </summary>
		public async Task CloseStreamAsync(long streamId, long code)
		{
			currentStreamId = streamId;
			errorCode = code;
			await RunActionAsync(4);
		}

		public async Task ConnectAsync(string host, int port)
		{
			if (IsConnected()) return;
			SetRemoteHost(host);
			SetRemotePort(port);
			await RunActionAsync(0);
		}

		/// <summary>
		/// Throws ApiException 1005 once now exceeds lastActivity + idleTimeoutMs; for example,
		/// with 30000 and 1000 it throws after 31000 ms. Zeroing lastActivity first means later
		/// calls pass until activity sets it again.
		/// </summary>
		internal override async Task CheckIdleAsync(int timeout)
		{
			await base.CheckIdleAsync(timeout);
			if (idleTimeoutMs > 0L && lastActivity > 0L)
			{
				if (idleTimeoutMs + lastActivity < MonotonicClock.NowMilliseconds())
				{
					lastActivity = 0L;
					throw new ApiException(1005, "Idle timeout");
				}
			}
		}

		/// <summary>
		/// For every option handled here, a query returns the current value as text and a set
		/// stores the parsed value and returns "". IdleTimeout goes into localParams, so it is sent
		/// in the next ClientHello and used when peer parameters are applied.
		/// </summary>
		protected internal override async Task<string> GetOptionAsync(CommandRequest request)
		{
			if (request.Matches("ConnectionTimeout"))
			{
				if (request.IsQuery()) return connectionTimeoutSeconds.ToString();
				connectionTimeoutSeconds = request.GetInt();
				return "";
			}
			if (request.Matches("IdleTimeout"))
			{
				if (request.IsQuery()) return localParams.MaxIdleTimeout.ToString();
				localParams.MaxIdleTimeout = request.GetInt();
				return "";
			}
			if (request.Matches("KeepAlive"))
			{
				if (request.IsQuery()) return keepAlive ? "True" : "False";
				keepAlive = request.GetBool();
				return "";
			}
			if (request.Matches("LogCongestionControl"))
			{
				if (request.IsQuery()) return LogCongestion ? "True" : "False";
				LogCongestion = request.GetBool();
				return "";
			}
			if (request.Matches("LogFlowControl"))
			{
				if (request.IsQuery()) return logFlowControl ? "True" : "False";
				logFlowControl = request.GetBool();
				return "";
			}
			if (request.Matches("LogRTT"))
			{
				if (request.IsQuery()) return logRtt ? "True" : "False";
				logRtt = request.GetBool();
				return "";
			}
			if (request.Matches("LogLossDetection"))
			{
				if (request.IsQuery()) return logLossDetection ? "True" : "False";
				logLossDetection = request.GetBool();
				return "";
			}
			if (request.Matches("LogReceivedPackets"))
			{
				if (request.IsQuery()) return logReceivedPackets ? "True" : "False";
				logReceivedPackets = request.GetBool();
				return "";
			}
			if (request.Matches("UseBidirectionalStream"))
			{
				if (request.IsQuery()) return useBidirectionalStreams ? "True" : "False";
				useBidirectionalStreams = request.GetBool();
				return "";
			}
			if (request.Matches("MaxCloseDelay"))
			{
				if (request.IsQuery()) return maxCloseDelaySeconds.ToString();
				maxCloseDelaySeconds = request.GetInt();
				return "";
			}
			// The negotiated TLS values are read-only and come from the TLS session's settings
			// table. They answer "" before a session or negotiation exists, or when the key is not
			// in the table.
			if (request.IsQuery() && (request.Matches("SSLNegotiatedVersion") || request.Matches("SSLNegotiatedCipher") ||
				request.Matches("SSLNegotiatedCipherEncAlg") || request.Matches("SSLNegotiatedCipherSuite") ||
				request.Matches("SSLNegotiatedKeySize") || request.Matches("SSLNegotiatedKeyExchange") ||
				request.Matches("SSLNegotiatedKeyExchangeSize")))
			{
				var info = tls != null ? tls.GetNegotiatedSettings() : null;
				if (info == null) return "";
				// SSLNegotiatedCipherEncAlg is answered from the SSLNegotiatedCipher entry, not
				// from its own key.
				if (request.Matches("SSLNegotiatedCipherEncAlg") && info.ContainsKey("SSLNegotiatedCipher"))
				{
					return (string)CollectionUtil.Lookup(info, "SSLNegotiatedCipher");
				}
				if (!info.ContainsKey(request.GetName())) return "";
				return (string)CollectionUtil.Lookup(info, request.GetName());
			}
			// Option names not handled here are passed to the base command handler.
			return await base.ExecuteCommandAsync(request);
		}

		protected internal bool IsClient()
		{
			return options == null;
		}

		/// <summary>
		/// One datagram can hold several coalesced packets, so parsing repeats while bytes remain.
		/// Any exception is stored through SetPendingError rather than thrown to the caller.
		/// </summary>
		public override async Task ProcessPacketAsync(byte[] data, string host, int port)
		{
			try
			{
				PacketBuffer2 reader = new PacketBuffer2(data);
				SetRemoteHost(host);
				SetRemotePort(port);
				if (IsClient())
				{
					while (reader.GetRemaining() > 0)
					{
						// Before the handshake completes, a packet whose keys TLS does not yet
						// have is not parsed. A copy of the whole datagram is queued for
						// DecryptPendingAsync and the rest of it is skipped.
						if (!hasOneRttKeys)
						{
							int packetType = QuicPacket.PeekType(reader);
							if (packetType == 224 && !tls.HasHandshakeKeys())
							{
								pendingHandshakePackets.Add(StringUtil2.CopyAll(data));
								LogDebug("Queueing handshake packet (" + data.Length + "bytes) for later decryption");
								break;
							}
							if (packetType == 64 && !tls.HasOneRttKeys())
							{
								pendingAppPackets.Add(StringUtil2.CopyAll(data));
								LogDebug("Queueing app packet (" + data.Length + "bytes) for later decryption");
								break;
							}
						}

						QuicPacket packet = null;
						try
						{
							// A parse or decryption failure is reported and stops processing of
							// the remaining bytes of this datagram.
							packet = QuicPacket.ReadProtected(reader, tls);
						}
						catch (Exception ex)
						{
							ReportError(ApiException.ErrorCode(ex), "Failed to parse the received packet: " + ApiException.ErrorMessage(ex));
							break;
						}
						await ProcessFramesAsync(packet);
					}
				}
				reader = null;
			}
			catch (Exception ex)
			{
				SetPendingError(ex);
			}
		}

		/// <summary>
		/// G() runs before every action. The action codes are: 0 connect, 1 shutdown, 2 write
		/// stream data and 4 close a stream.
		/// </summary>
		private async Task RunActionAsync(int action)
		{
			G();
			switch (action)
			{
				case 0:
				{
					if (IsConnected()) return;
					LogInfo("Start to connect to the remote server");
					InitializeState();
					// The deadline is 60 s by default, connectionTimeoutSeconds when it is
					// positive, and otherwise a positive o() times 1000. For example, 10 gives now
					// + 10000 ms.
					long deadline = MonotonicClock.NowMilliseconds() + 60000L;
					if (connectionTimeoutSeconds > 0) deadline = MonotonicClock.NowMilliseconds() + connectionTimeoutSeconds * 1000;
					else if (o() > 0) deadline = MonotonicClock.NowMilliseconds() + o() * 1000;
					connectionState = 1;
					// The sender task is started only when the base connection was not already
					// active, so a reconnect on an active connection keeps the existing loop.
					if (!IsActive())
					{
						await SetActiveAsync(true);
						StartSenderTask();
					}
					// Only queues the ClientHello in sentPackets. The sender loop sends it, and
					// the wait below ends when HANDSHAKE_DONE sets the state to 4.
					await SendClientHelloAsync(null);
					while (!IsConnected() && MonotonicClock.NowMilliseconds() < deadline)
					{
						await k();
					}
					if (!IsConnected()) throw new ApiException(201, "Connection timeout");
					LogInfo("Connected to the remote server successfully");
					break;
				}
				case 2:
				{
					if (!IsConnected()) throw new ApiException(1006, "Action impossible while not connected.");
					QuicStream stream = streams.GetStream(currentStreamId);
					if (stream == null) throw new ApiException(202, "invalid stream id");
					// Data goes straight into the stream when the call is inline or o() is not
					// positive; otherwise the buffered path waits until the sender has taken all
					// of it.
					if (sendInline || !(o() > 0))
					{
						WriteStreamInline(stream, currentStreamData, currentDataOffset, currentDataLength, currentFin);
					}
					else
					{
						await SendStreamBufferedAsync(stream, currentStreamData, currentDataOffset, currentDataLength, currentFin);
					}
					break;
				}
				case 4:
				{
					LogInfo("Close stream: " + currentStreamId + ", Error: " + errorCode);
					QuicStream stream = streams.GetStream(currentStreamId);
					if (stream == null) throw new ApiException(202, "invalid stream id");
					// A stream whose send side is open is reset and scheduled. BuildNextAppPacket
					// then sends its reset frames and removes it from the manager, which ends this
					// wait.
					if (stream.IsSendOpen())
					{
						stream.Reset(errorCode);
						ScheduleStream(stream);
						while (streams.GetStream(stream.GetId()) != null)
						{
							await k();
						}
					}
					streams.Remove(stream.GetId());
					break;
				}
				case 1:
				{
					LogInfo("Start to disconnect from the remote server");
					// Builds the ConnectionError that ShutdownAsync sends in a 1-RTT packet and
					// passes to the close event.
					ConnectionError close = new ConnectionError(29, 0L, "", 0);
					await ShutdownAsync(true, close);
					LogInfo("Disconnect from the remote server successfully");
					break;
				}
			}
		}

		private async Task SendStreamBufferedAsync(QuicStream stream, byte[] data, int offset, int length, bool fin)
		{
			int written = 0;
			while (true)
			{
				// Writes are repeated until the stream has accepted all of length. The count
				// accepted per call comes from stream.GetAcceptedCount(). Once everything is written, the loop
				// keeps yielding while the stream still has unsent data (HasQueuedData), so the call returns
				// only after the data has been handed to the sender.
				if (written < length && !stream.IsResetting())
				{
					ApiException error = null;
					// Scheduled and written under the send lock: a pass of the sender between the two would
					// find the stream still empty and take it off the schedule, and its data would never go out.
					await sendLock.WaitAsync();
					try
					{
						ScheduleStream(stream);
						stream.Write(data, offset + written, length - written, fin);
					}
					catch (ApiException ex)
					{
						error = ex;
					}
					finally
					{
						sendLock.Release();
					}
					// Error 135 is treated as a full stream buffer: the loop waits for room and
					// tries again. Any other ApiException ends the send.
					if (error != null)
					{
						if (error.GetCode() != 135) throw error;
						while (!stream.HasBufferRoom())
						{
							await k();
						}
					}
					// Example: with length 1000 and 600 accepted, written becomes 600, and the
					// next pass writes from offset + 600 with a length of 400.
					written += stream.GetAcceptedCount();
				}
				else if (stream.HasQueuedData())
				{
					await k();
				}
				else
				{
					break;
				}
			}
		}

		/// <summary>
		/// Unlike the buffered path, this does not take sendLock and does not wait for the data to
		/// be sent.
		/// </summary>
		private void WriteStreamInline(QuicStream stream, byte[] data, int offset, int length, bool fin)
		{
			ScheduleStream(stream);
			stream.Write(data, offset, length, fin);
		}

		private void OnRetryFailure(string message)
		{
		}

		/// <summary>
		/// Stops the sender loop first, so no other packet goes out during shutdown. The finally
		/// block always clears streams, deactivates the base connection, sets state 7 and raises
		/// the close event, whether the close is local, remote or failed.
		/// </summary>
		private async Task ShutdownAsync(bool sendClose, ConnectionError error)
		{
			try
			{
				await WaitForSenderAsync();
				if (sendClose)
				{
					await TransmitPacketAsync(BuildOneRttPacketFor(error));
					connectionState = 5;
				}
				else
				{
					// For a close received from the peer, a connected session turns the peer's
					// code and reason into an exception. It reaches the caller after the cleanup
					// in finally.
					if (IsConnected()) throw new ApiException((int)error.ErrorCode, error.GetReason());
					return;
				}
				// The closing wait is three times the value rttEstimator.U returns for the peer's
				// MaxAckDelay (0 before peer parameters). With the default cap of 3, a result of
				// 6000 ms is cut to 3000 ms.
				long closeDelay = 3L * rttEstimator.U(GetPeerParameters() == null ? 0 : GetPeerParameters().MaxAckDelay);
				if (maxCloseDelaySeconds >= 0 && closeDelay > maxCloseDelaySeconds * 1000) closeDelay = maxCloseDelaySeconds * 1000;
				long deadline = closeDelay + MonotonicClock.NowMilliseconds();
				while (MonotonicClock.NowMilliseconds() < deadline)
				{
					await k();
				}
			}
			finally
			{
				try
				{
					streams.Clear();
				}
				catch (Exception)
				{
				}
				try
				{
					await base.SetActiveAsync(false);
				}
				catch (Exception)
				{
				}
				connectionState = 7;
				await SendCloseFrameAsync((int)error.ErrorCode, StringUtil2.RawString(error.Reason));
			}
		}

		/// <summary>
		/// Checks run by packet type first; Retry packets and dropped packets return before the
		/// frame loop, so they are never recorded by the ACK tracker. Every other packet has each
		/// frame dispatched by its numeric frame type.
		/// </summary>
		private async Task ProcessFramesAsync(QuicPacket packet)
		{
			if (GetLogLevel() >= 2) LogVerbose("<==" + packet);
			if (packet is InitialPacket)
			{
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
				// The peer's source connection id becomes the destination of all later packets.
				connectionIds.SetRemoteId(((InitialPacket)packet).GetSourceConnectionId());
			}
			else if (packet is RetryPacket)
			{
				RetryPacket retry = (RetryPacket)packet;
				// A Retry is accepted only while waiting for the first server reply; any later one
				// is reported as a duplicate and ignored.
				if (connectionState != 1)
				{
					ReportError(1002, "Ignore duplicated RETRY packet.");
					return;
				}
				// A new SendManager restarts packet numbering, because the ClientHello is sent
				// again after the Retry.
				packetNumbers = new SendManager(this);
				connectionIds.SetRemoteId(retry.GetSourceConnectionId());
				var token = retry.GetToken();
				var tag = retry.GetTag();
				var originalId = connectionIds.GetOriginalId();
				// The expected integrity tag is computed by TLS from the original connection id
				// and the Retry token. A mismatch leaves the connection state unchanged.
				var expectedTag = tls.CheckRetryIntegrity(originalId, token);
				if (!ByteBuffer3.BytesEqual(tag, expectedTag))
				{
					OnRetryFailure("Failed to verify RETRY INTEGRITY TAG. Abort the connection.");
					return;
				}
				version = retry.GetVersion();
				connectionState = 2;
				// State 2 makes SendClientHelloAsync rebuild the ClientHello, and with it the
				// Initial keys, for the new remote connection id.
				await SendClientHelloAsync(null);
				return;
			}
			else if (packet is HandshakePacket)
			{
				if (handshakeKeyDiscarded)
				{
					LogVerbose("Receive Handshake packet after the HandshakeKey has been discarded, drop it");
					return;
				}
				// The first Handshake packet moves the state to 3; a Handshake packet arriving
				// after its key space was discarded is dropped above.
				connectionState = 3;
			}
			else if (!(packet is OneRttPacket) && packet is VersionNegotiationPacket)
			{
				// Version negotiation is not supported: the exception ends processing of this
				// datagram and is stored by ProcessPacketAsync.
				ReportError(0, "Version negotiate is not supported, drop the connect");
				throw new ApiException(1999, "Unsupported QUIC version");
			}

			ObjectList2 frames = packet.GetFrames();
			for (int index = 0; index < frames.Count; index++)
			{
				Frame2 frame = (Frame2)frames[index];
				switch (frame.GetFrameType())
				{
					case 0:
					case 1:
						break;
					case 2:
						// An ACK in packet number space 1 sets handshakeAcked, which lets
						// IsAppDataReady report true before 1-RTT keys exist.
						if (packet.GetPacketNumberSpace() == 1) handshakeAcked = true;
						packetNumbers.OnAckFrameReceived(packet.GetPacketNumberSpace(), (AckFrame2)frame, MonotonicClock.NowMilliseconds());
						break;
					case 3:
						ReportError(1999, "Receive unsupported frame: ACK_ECN");
						break;
					case 4:
					{
						ResetStreamFrame2 reset = (ResetStreamFrame2)frame;
						QuicStream stream = streams.GetStream(reset.StreamId);
						if (stream == null)
						{
							ReportError(1001, "Received a RESET_STREAM for an unknow stream: " + reset.StreamId);
						}
						else
						{
							stream.OnPeerReset(reset);
						}
						break;
					}
					case 5:
					{
						StopSendingFrame2 stop = (StopSendingFrame2)frame;
						// The application packets carrying this stream's data are taken from the
						// send manager and treated as acknowledged, then the stream is taken off
						// the send schedule.
						ObjectList2 ackedPackets = packetNumbers.TakeAppPacketsForStream(stop.StreamId);
						QuicStream stream = streams.GetStream(stop.StreamId);
						if (stream == null)
						{
							ReportError(1001, "Received a STOP_SENDING for an unknow stream: " + stop.StreamId);
						}
						else
						{
							ProcessAckedPackets(ackedPackets);
							stream.OnStopSending(stop);
							pendingStreamMap.Remove(stream.GetId());
							for (int i = 0; i < sendStreams.Count; i++)
							{
								QuicStream candidate = (QuicStream)sendStreams[i];
								if (candidate.GetId() == stream.GetId())
								{
									sendStreams.RemoveAt(i);
									break;
								}
							}
						}
						break;
					}
					case 6:
					{
						CryptoFrame2 crypto = (CryptoFrame2)frame;
						if (packet is InitialPacket || packet is HandshakePacket)
						{
							CryptoStream cryptoStream = packet is InitialPacket ? initialCrypto : handshakeCrypto;
							// Receive returns -1 for data already seen and 1 for data beyond a
							// gap. Any other result means in-order bytes can be read and passed to
							// TLS.
							int result = cryptoStream.Receive(crypto.Offset, crypto.Data);
							if (result == -1)
							{
								LogVerbose("Duplicated Crypto frame: " + crypto);
							}
							else if (result == 1)
							{
								LogVerbose("Out of order Crypto frame: " + crypto);
							}
							else
							{
								var cryptoData = cryptoStream.ReadAvailable();
								await tls.ProcessHandshakeDataAsync(cryptoData);
								// Queued Handshake datagrams are replayed only when this read
								// holds everything delivered so far. For example, a first read of
								// 90 bytes out of 90 delivered triggers the replay; a later read
								// of 50 after 140 delivered does not.
								if (packet is InitialPacket && initialCrypto.GetDeliveredLength() == cryptoData.Length)
								{
									await DecryptPendingAsync(1);
								}
								// Each in-order Handshake CRYPTO read applies the peer transport
								// parameters again from TLS.
								if (packet is HandshakePacket) ApplyPeerTransportParameters();
							}
						}
						if (packet is ZeroRttPacket) FireError(1001, "Ignore CRYPTO frame in the 0RTT packet.");
						break;
					}
					case 7:
						if (IsClient())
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
					{
						StreamFrame2 streamFrame = (StreamFrame2)frame;
						QuicStream stream = streams.GetStream(streamFrame.StreamId);
						if (stream == null)
						{
							// A frame for a stream that already existed and was removed is
							// dropped; the rest of the packet is still processed and the ACK
							// tracker records it.
							if (streams.WasRemoved(streamFrame.StreamId))
							{
								LogVerbose("Recv STREAM frame for an old stream: " + streamFrame.StreamId + ", ignore it");
								break;
							}
							LogVerbose("Open stream: " + streamFrame.StreamId);
							stream = streams.OpenPeerStream(streamFrame.StreamId);
							if (stream == null)
							{
								LogVerbose("Cannot create the stream for '" + streamFrame.StreamId + "'");
								break;
							}
						}
						if (!streamFrame.GetFrameType() || streamFrame.StreamOffset == 0L)
						{
							OnStreamDataReceived(streamFrame.StreamId);
						}
						if (streamFrame.Data.Length != 0)
						{
							// Receive returns the bytes that are ready to deliver, or null. The
							// stream flow controller is charged with the frame's full length
							// either way.
							byte[] received = stream.Receive(streamFrame);
							if (received != null)
							{
								await ReceiveStreamDataAsync(streamFrame.StreamId, received, 0, received.Length);
							}
							stream.GetFlowController().OnReceived(streamFrame.Data.Length);
						}
						// A FIN closes and removes the stream only when GetStreamType() is 3;
						// other streams stay registered.
						if (streamFrame.IsFinished())
						{
							if (stream.GetStreamType() == 3)
							{
								OnStreamClosed(streamFrame.StreamId);
								streams.Remove(streamFrame.StreamId);
							}
						}
						break;
					}
					case 16:
					{
						MaxDataFrame2 maxData = (MaxDataFrame2)frame;
						flowController.RaiseSendLimit(maxData.MaxData);
						break;
					}
					case 17:
					{
						MaxStreamDataFrame2 maxStreamData = (MaxStreamDataFrame2)frame;
						QuicStream stream = streams.GetStream(maxStreamData.StreamId);
						if (stream == null)
						{
							ReportError(1001, "Received a MAX_STREAM_DATA for an unknow stream: " + maxStreamData.StreamId);
						}
						else
						{
							stream.GetFlowController().RaiseSendLimit(maxStreamData.MaxStreamData);
						}
						break;
					}
					case 18:
					{
						// MAX_STREAMS only ever raises the limit; an equal or smaller value is
						// logged and ignored. Case 18 updates the bidirectional limit and case 19
						// the unidirectional one.
						MaxStreamsFrame2 maxStreams = (MaxStreamsFrame2)frame;
						if (maxStreams.MaxStreams > streams.GetPeerBidiLimit())
						{
							streams.SetPeerBidiLimit(maxStreams.MaxStreams);
						}
						else
						{
							LogVerbose("Received a MAX_STREAMS frame that does not increase the stream limit, ignore it");
						}
						break;
					}
					case 19:
					{
						MaxStreamsFrame2 maxStreams = (MaxStreamsFrame2)frame;
						if (maxStreams.MaxStreams > streams.GetPeerUniLimit())
						{
							streams.SetPeerUniLimit(maxStreams.MaxStreams);
						}
						else
						{
							LogVerbose("Received a MAX_STREAMS frame that does not increase the stream limit, ignore it");
						}
						break;
					}
					case 20:
						// A MAX_DATA reply to DATA_BLOCKED is queued only when the flow controller
						// says an update is due.
						if (flowController.IsMaxDataDue())
						{
							QueueFlowControlUpdate(false, -1L);
						}
						else
						{
							LogVerbose("Received a DATA_BLOCKED frame, but the receive window is large enough, ignore it");
						}
						break;
					case 21:
					{
						StreamDataBlockedFrame2 blocked = (StreamDataBlockedFrame2)frame;
						QuicStream stream = streams.GetStream(blocked.StreamId);
						if (stream == null)
						{
							ReportError(1001, "Received a STREAM_DATA_BLOCKED for an unknow stream: " + blocked.StreamId);
						}
						else if (stream.GetFlowController().IsWindowUpdateDue())
						{
							QueueFlowControlUpdate(true, blocked.StreamId);
						}
						else
						{
							LogVerbose("Received a STREAM_DATA_BLOCKED frame for stream: " + blocked.StreamId + ", but the receive window is large enough, ignore it");
						}
						break;
					}
					case 22:
					case 23:
						FireError(1999, "Received STREAMS_BLOCKED frame");
						break;
					case 24:
					{
						NewConnectionIdFrame2 newId = (NewConnectionIdFrame2)frame;
						connectionIds.AddSpareId(newId.ConnectionId, newId.SequenceNumber);
						break;
					}
					case 25:
						ReportError(1999, "Receive unsupported frame: RETIRE_CONN_ID");
						break;
					case 26:
						ReportError(1999, "Receive unsupported frame: PATH_CHALLENGE");
						break;
					case 27:
						ReportError(1999, "Receive unsupported frame: PATH_RESPONSE");
						break;
					case 28:
					case 29:
					{
						// A CONNECTION_CLOSE from the peer shuts down without sending a close. If
						// connected, the exception thrown skips the remaining frames and the ACK
						// tracking below.
						ConnectionError close = (ConnectionError)frame;
						await ShutdownAsync(false, close);
						break;
					}
					case 30:
						if (IsClient())
						{
							// The client treats HANDSHAKE_DONE as completion: it gets 1-RTT keys,
							// discards the Handshake space and sets state 4, which ends the wait
							// in RunActionAsync action 0.
							MarkHandshakeComplete();
							connectionState = 4;
							await CloseConnectionAsync(0, "OK");
						}
						else
						{
							FireError(1001, "Ignore HANDSHAKE_DONE frame sent by the client.");
						}
						break;
					default:
						break;
				}
			}

			// Every packet that gets this far is recorded for acknowledgement, even when some of
			// its frames were skipped. With a positive idle timeout, each received packet
			// refreshes lastActivity and arms the send-side refresh.
			ackTracker.ReceivePacket(packet);
			if (idleTimeoutMs > 0L)
			{
				lastActivity = MonotonicClock.NowMilliseconds();
				lastAckElicitingTicks = lastActivity;
			}
		}
		#endregion

		#region Diagnostics
		/// <summary>
		/// Raises the error event and also writes the message at info level.
		/// </summary>
		public void ReportError(int code, string message)
		{
			FireError(code, message);
			LogInfo("ERROR: " + message);
		}

		/// <summary>
		/// Log levels are 1 for info, 2 for verbose and 3 for debug. A message is written when the
		/// current level is at least its own.
		/// </summary>
		public void LogDebug(string message)
		{
			if (GetLogLevel() >= 3) WriteLog(3, message, "DEBUG");
		}

		public void LogVerbose(string message)
		{
			if (GetLogLevel() >= 2) WriteLog(2, message, "VERB");
		}

		public void LogInfo(string message)
		{
			if (GetLogLevel() >= 1) WriteLog(1, message, "INFO");
		}

		/// <summary>
		/// These checks read the logLevel field directly and need debug level 3 plus the matching
		/// option flag.
		/// </summary>
		public bool ShouldLogCongestion() { return logLevel >= 3 && LogCongestion; }
		public bool ShouldLogFlowControl() { return logLevel >= 3 && logFlowControl; }
		public bool ShouldLogRtt() { return logLevel >= 3 && logRtt; }
		public bool ShouldLogLoss() { return logLevel >= 3 && logLossDetection; }
		public bool ShouldLogReceived() { return logLevel >= 3 && logReceivedPackets; }
		#endregion

		#region Sender
		/// <summary>
		/// senderRunning is set before Task.Run, so WaitForSenderAsync cannot see false before the
		/// loop has started. The returned task is not kept.
		/// </summary>
		private void StartSenderTask()
		{
			senderRunning = true;
			Task.Run(new Func<Task>(RunSenderAsync));
		}

		/// <summary>
		/// Setting state 0 is what makes the sender loop exit after its current pass. This method
		/// then waits for the loop to clear pendingSend and senderRunning.
		/// </summary>
		private async Task WaitForSenderAsync()
		{
			connectionState = 0;
			while (pendingSend != null)
			{
				await k();
			}
			while (senderRunning)
			{
				await k();
			}
		}

		private async Task SenderLoopAsync()
		{
			while (connectionState != 0)
			{
				// A pass and the processing of a received datagram (ConnectionBase3) do not overlap; while a
				// datagram is processed, the loop checks the state again (a close received stops it).
				if (!await sendLock.WaitAsync(50)) continue;
				// Blocked notices, ACKs and any expired loss timer are handled before a packet is
				// chosen, so their frames or packets can go out in this same pass.
				QueueBlockedFrames();
				QueueAckFrames();
				CheckLossTimer();
				bool sent = false;
				switch (probeStage)
				{
					// In a normal pass, at most one packet goes out, in priority order: queued
					// Initial, queued Handshake, then a new 1-RTT packet, or before 1-RTT keys a
					// lone ACK.
					case 0:
						sent = await TrySendPacketAsync(0, false);
						if (!sent) sent = await TrySendPacketAsync(1, false);
						if (hasOneRttKeys)
						{
							if (!sent) sent = await TrySendPacketAsync(2, false);
						}
						else
						{
							if (!sent) sent = await TrySendAckAsync();
						}
						break;
					case 1:
						sent = await TrySendPacketAsync(0, true);
						break;
					case 2:
						sent = await TrySendPacketAsync(1, true);
						break;
					case 3:
						sent = await TrySendPacketAsync(2, true);
						break;
				}

				probeStage = 0;
				// Keep-alive sends a probe only in the last second before idle expiry. For
				// example, with a 30000 ms timeout, lastActivity at 100000 and now at 129500,
				// remaining is 500 and a ping goes out.
				if (!sent && idleTimeoutMs > 0L && lastActivity > 0L && keepAlive)
				{
					long remaining = idleTimeoutMs + lastActivity - MonotonicClock.NowMilliseconds();
					if (remaining > 0L && remaining < 1000L)
					{
						sent = await TrySendPacketAsync(2, true);
					}
				}

				// The lock is released before the idle wait, so a received datagram can be
				// processed while the loop sleeps.
				sendLock.Release();
				if (!sent)
				{
					int delay = GetIdleDelay();
					if (delay > 0)
					{
						await CollectionUtil.WaitAsync(awr, delay);
					}
				}
			}

			LogDebug("Sender thread exited.");
			pendingSend = null;
			senderRunning = false;
		}

		private async Task RunSenderAsync()
		{
			await SenderLoopAsync();
		}

		/// <summary>
		/// Before 1-RTT keys the delay is 0, so the loop passes again without waiting. After that
		/// it waits at most 20 ms, or until the ACK timer if that is sooner: a timer 5 ms away
		/// gives 5, and one 50 ms away gives 20.
		/// </summary>
		private int GetIdleDelay()
		{
			if (!hasOneRttKeys) return 0;
			long timer = ackTracker.GetNextAckTimer();
			if (timer == 0L) return 20;
			return Math.Min(20, (int)(timer - MonotonicClock.NowMilliseconds()));
		}

		/// <summary>
		/// Spaces 0 and 1 send the next queued packet, and space 2 builds a new application packet.
		/// For a probe, an empty queue is filled by a PING probe, so a probe call always returns
		/// true.
		/// </summary>
		private async Task<bool> TrySendPacketAsync(int space, bool probe)
		{
			bool sent = false;
			if (space == 0 || space == 1)
			{
				sent = await RetransmitPacketAsync(space, probe);
			}
			else if (space == 2)
			{
				sent = await SendNextFrameAsync();
			}

			if (sent) return true;
			if (!probe) return false;
			await SendProbeAsync(space);
			return true;
		}

		/// <summary>
		/// Takes only the newest queued ACK. BuildOneRttPacketFor may add the tracker's current
		/// application ACK to the same packet.
		/// </summary>
		private async Task<bool> TrySendAckAsync()
		{
			AckFrame2 ack = null;
			for (int index = pendingFrames.Count - 1; index >= 0; index--)
			{
				Frame2 frame = (Frame2)pendingFrames[index];
				if (frame is AckFrame2)
				{
					ack = (AckFrame2)frame;
					pendingFrames.RemoveAt(index);
					break;
				}
			}
			if (ack == null) return false;
			OneRttPacket packet = BuildOneRttPacketFor(ack);
			await TransmitPacketAsync(packet);
			return true;
		}

		private async Task<bool> RetransmitPacketAsync(int space, bool probe)
		{
			// When nothing is queued for the space, a probe resends the oldest unacknowledged
			// ack-eliciting packet of that space under a new packet number. Its last ACK frame is
			// dropped first, because acknowledgement state has moved on.
			int index = FindPacketIndex(sentPackets, space);
			if (index < 0)
			{
				if (!probe) return false;
				SentPacketInfo unacked = packetNumbers.TakeFirstAckElicitingPacket(space);
				if (unacked == null) return false;
				// index is taken before the Add, so it points at the rebuilt packet appended
				// below.
				index = sentPackets.Count;
				ObjectList2 frames = unacked.GetPacket().GetFrames();
				for (int i = frames.Count - 1; i >= 0; i--)
				{
					if (frames[i] is AckFrame2)
					{
						frames.RemoveAt(i);
						break;
					}
				}
				QuicPacket resent;
				// Any space other than 0 is rebuilt as a Handshake packet.
				if (space != 0) resent = BuildHandshakePacket(frames);
				else resent = BuildInitialPacket(frames);
				if (ShouldLogLoss())
				{
					LogDebug("PTO timeout during handshake, resent an unacked packet: " + unacked.GetPacket());
				}
				sentPackets.Add(resent);
			}

			QuicPacket packet = (QuicPacket)sentPackets[index];
			sentPackets.RemoveAt(index);
			await TransmitPacketAsync(packet);
			return true;
		}

		private async Task<bool> SendNextFrameAsync()
		{
			OneRttPacket packet = BuildNextAppPacket();
			if (packet == null) return false;
			await TransmitPacketAsync(packet);
			return true;
		}

		/// <summary>
		/// The size budget is 1200 bytes, reduced to the congestion window when that is smaller. A
		/// window of 0 or less allows only one ACK frame. For example, a window of 500 makes
		/// maxSize 500.
		/// </summary>
		private OneRttPacket BuildNextAppPacket()
		{
			int maxSize = 1200;
			int size = 0;
			ObjectList2 frames = new ObjectList2();
			bool ackOnly = false;
			long window = lossDetector.GetAvailableWindow();
			if (!(window > 0L))
			{
				ackOnly = true;
			}
			else if (window < maxSize)
			{
				maxSize = (int)window;
			}

			// Pending frames are taken newest first, and taking stops at the first frame that does
			// not fit, even if an older, smaller one would.
			for (int index = pendingFrames.Count - 1; index >= 0; index--)
			{
				Frame2 frame = (Frame2)pendingFrames[index];
				if (ackOnly && !(frame is AckFrame2)) continue;
				int frameSize = frame.GetEncodedLength();
				if (size + frameSize > maxSize) break;
				frames.Add(frame);
				size += frameSize;
				pendingFrames.RemoveAt(index);
				if (ackOnly) break;
			}

			if (flowController.GetSendCredit() > 0L && !ackOnly && sendStreams.Count > 0)
			{
				while (sendStreams.Count > 0)
				{
					// Stream data is added only while at least 128 bytes remain. For example, size
					// 1000 leaves 200, so TakeFrame(200) runs; size 1100 leaves 100, so the loop
					// stops.
					if (128 + size > maxSize) break;

					int streamIndex = 0;
					QuicStream stream = (QuicStream)sendStreams[streamIndex];
					// The first scheduled stream with stream-level credit is used; when none has
					// any, no stream data goes into this packet.
					if (stream.GetFlowController().GetSendCredit() == 0L)
					{
						while (stream.GetFlowController().GetSendCredit() == 0L)
						{
							streamIndex++;
							if (streamIndex >= sendStreams.Count) break;
							stream = (QuicStream)sendStreams[streamIndex];
						}
						if (streamIndex >= sendStreams.Count) break;
					}

					sendStreams.RemoveAt(streamIndex);
					StreamFrame2 streamFrame = stream.TakeFrame(maxSize - size);
					if (streamFrame != null)
					{
						frames.Add(streamFrame);
						size += ((Frame2)streamFrame).GetEncodedLength();
					}
					else if (stream.IsResetting())
					{
						ObjectList2 closingFrames = stream.GetResetFrames();
						for (int i = 0; i < closingFrames.Count; i++)
						{
							Frame2 closingFrame = (Frame2)closingFrames[i];
							frames.Add(closingFrame);
							size += closingFrame.GetEncodedLength();
						}
						OnStreamClosed(stream.GetId());
						streams.Remove(stream.GetId());
					}

					// A stream that still has data is put back at the end of the queue, giving
					// round-robin order; otherwise it is taken off the schedule map so
					// ScheduleStream can add it again later.
					if ((!stream.IsResetting() && stream.HasDataToSend()) || (stream.IsResetting() && streamFrame != null))
					{
						sendStreams.Add(stream);
					}
					else
					{
						pendingStreamMap.Remove(stream.GetId());
					}
				}
			}

			// null tells SendNextFrameAsync that nothing was sent, which lets the sender move on
			// to an ACK or an idle wait.
			if (frames.Count == 0) return null;
			return BuildOneRttPacket(frames);
		}

		/// <summary>
		/// A probe is a PING plus padding: 1199 bytes of padding in the Initial space, the same
		/// 1200 size the ClientHello path pads to, and 3 bytes in the other spaces.
		/// </summary>
		private async Task SendProbeAsync(int space)
		{
			ObjectList2 frames = new ObjectList2();
			frames.Add(new PingFrame3());
			QuicPacket packet = null;
			switch (space)
			{
				case 0:
					frames.Add(new PaddingFrame2(1199));
					packet = BuildInitialPacket(frames);
					break;
				case 1:
					frames.Add(new PaddingFrame2(3));
					packet = BuildHandshakePacket(frames);
					break;
				case 2:
					frames.Add(new PaddingFrame2(3));
					packet = BuildOneRttPacket(frames);
					break;
			}
			await TransmitPacketAsync(packet);
		}

		/// <summary>
		/// For the connection and for each scheduled stream whose flow controller reports it is
		/// blocked, a DATA_BLOCKED or STREAM_DATA_BLOCKED frame is queued carrying the blocked
		/// limit.
		/// </summary>
		private void QueueBlockedFrames()
		{
			if (flowController.TakeBlocked())
			{
				EnqueueFrame(new DataBlockedFrame2(flowController.GetBlockedLimit()));
			}
			for (int i = 0; i < sendStreams.Count; i++)
			{
				QuicStream stream = (QuicStream)sendStreams[i];
				if (stream.GetFlowController().TakeBlocked())
				{
					EnqueueFrame(new StreamDataBlockedFrame2(stream.GetId(), stream.GetFlowController().GetBlockedLimit()));
				}
			}
		}

		private void QueueAckFrames()
		{
			// Before 1-RTT keys, Initial and Handshake ACKs travel in their own packets and are
			// appended to the outgoing queue; the Initial one is padded to 1200.
			if (!hasOneRttKeys)
			{
				AckFrame2 initialAck = ackTracker.BuildAckFrameFor(0, true);
				if (initialAck != null)
				{
					sentPackets.Add(BuildInitialPacketFor(initialAck));
				}

				AckFrame2 handshakeAck = ackTracker.BuildAckFrameFor(1, true);
				if (handshakeAck != null)
				{
					sentPackets.Add(BuildHandshakePacketFor(handshakeAck));
				}
			}

			// The application ACK is queued as a frame and goes out with the next 1-RTT packet.
			AckFrame2 appAck = ackTracker.BuildAckFrameFor(2, true);
			if (appAck != null) EnqueueFrame(appAck);
		}

		private void CheckLossTimer()
		{
			// A timer of 0 or less means the loss timer is not armed.
			long timer = packetNumbers.lossDetectionTimer;
			if (timer > 0L && MonotonicClock.NowMilliseconds() > timer)
			{
				packetNumbers.OnLossDetectionTimeout();
			}
		}
		#endregion

		#region Write Methods
		/// <summary>
		/// Behaviour depends on connectionState. States 1 and 2 queue the ClientHello, state 3
		/// queues handshake data and state 4 sends an empty 1-RTT packet at once. handshakeData is
		/// read only in state 3.
		/// </summary>
		public async Task SendClientHelloAsync(byte[] handshakeData)
		{
			switch (connectionState)
			{
				case 1:
				case 2:
				{
					ObjectList2 frames = new ObjectList2();
					// The local connection id goes into the transport parameters, so it has to be
					// set before TLS builds the ClientHello.
					localParams.InitialSourceConnectionId = connectionIds.GetLocalId();
					LogVerbose("Transport Parameter: " + localParams);
					byte[] clientHello = await tls.BuildClientHelloAsync(localParams);
					CryptoFrame2 crypto = new CryptoFrame2(0L, clientHello);
					frames.Add(crypto);
					AckFrame2 ack = ackTracker.BuildAckFrameFor(0, true);
					if (ack != null)
					{
						frames.Add(ack);
					}
					// Padding brings the ClientHello plus the ACK up to 1200. For example, a
					// 300-byte hello with no ACK gets 900 bytes of padding.
					frames.Add(new PaddingFrame2(1200 - clientHello.Length - (ack == null ? 0 : ack.GetEncodedLength())));
					InitialPacket initial = BuildInitialPacket(frames);
					// The Initial keys are derived from the destination connection id of the
					// packet just built, so a Retry that changes the remote id leads to new keys.
					tls.SetInitialKeys(initial.GetDestinationConnectionId());
					sentPackets.Add(initial);
					break;
				}
				case 3:
				{
					ObjectList2 frames = new ObjectList2();
					CryptoFrame2 crypto = new CryptoFrame2(0L, handshakeData);
					frames.Add(crypto);
					AckFrame2 ack = ackTracker.BuildAckFrameFor(1, true);
					if (ack != null)
					{
						frames.Add(ack);
					}
					frames.Add(new PaddingFrame2(1200 - handshakeData.Length - (ack == null ? 0 : ack.GetEncodedLength())));
					HandshakePacket handshake = BuildHandshakePacket(frames);
					sentPackets.Add(handshake);
					// A client sending Handshake data discards the Initial space, which removes
					// queued and in-flight Initial packets.
					if (IsClient()) DiscardKeySpace(0);
					break;
				}
				case 4:
				{
					OneRttPacket packet = new OneRttPacket();
					packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
					packet.SetPacketNumber(packetNumbers.nextAppNumber++);
					packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
					await TransmitPacketAsync(packet);
					break;
				}
			}
		}

		/// <summary>
		/// Any failure, including a rethrown send error, is reported as error 508 and not thrown,
		/// so callers always continue. packetNumbers.OnPacketReceived is called with each packet
		/// after it is written into the shared buffer.
		/// </summary>
		private async Task TransmitPacketAsync(QuicPacket packet)
		{
			try
			{
				packetWriter.ResetBuffer();
				packet.WriteProtected(packetWriter, tls);
				packetNumbers.OnPacketReceived(packet);
				if (GetLogLevel() >= 2)
				{
					LogVerbose("==>" + packet);
				}

				if (options != null)
				{
					// In server mode the buffer is copied out with ToArray before the asynchronous
					// send, because the next packet reuses the buffer.
					var data = packetWriter.ToArray();
					await options.SendAsync(data, GetRemoteHost(), GetRemotePort());
				}
				else
				{
					while (true)
					{
						try
						{
							while (!canSend)
							{
								await k();
							}
							await SendSegmentAsync(packetWriter.GetArray(), 0, packetWriter.GetLength());
							break;
						}
						catch (ApiException ex)
						{
							// Error 135 pauses sending and the same bytes are retried after
							// EnableSending sets canSend again. Other ApiExceptions end the send.
							if (ex.GetCode() == 135)
							{
								canSend = false;
							}
							else
							{
								throw;
							}
						}
					}
				}

				// Only the first ack-eliciting send after a received packet refreshes
				// lastActivity; setting lastAckElicitingTicks to 0 disarms this until the next
				// receive.
				if (lastAckElicitingTicks > 0L && packet.IsAckEliciting())
				{
					lastActivity = MonotonicClock.NowMilliseconds();
					lastAckElicitingTicks = 0L;
				}
			}
			catch (Exception)
			{
				FireError(508, "Failed to send packet.");
			}
		}

		/// <summary>
		/// Returns the index of the first packet of the given space, or -1 when there is none. An
		/// unknown space value matches index 0 of any non-empty list.
		/// </summary>
		private int FindPacketIndex(ObjectList2 packets, int space)
		{
			if (packets == null || packets.Count == 0) return -1;
			int index = 0;
			while (index < packets.Count)
			{
				QuicPacket packet = (QuicPacket)packets[index];
				if (space == 0)
				{
					if (packet is InitialPacket) break;
				}
				else if (space == 1)
				{
					if (packet is HandshakePacket) break;
				}
				else if (space == 2)
				{
					if (packet is OneRttPacket) break;
				}
				else
				{
					break;
				}
				index++;
			}
			return index >= packets.Count ? -1 : index;
		}

		/// <summary>
		/// Pads to 1200 minus the frame's encoded length, the same size used for the ClientHello.
		/// </summary>
		private InitialPacket BuildInitialPacketFor(Frame2 frame)
		{
			ObjectList2 frames = new ObjectList2();
			frames.Add(frame);
			frames.Add(new PaddingFrame2(1200 - frame.GetEncodedLength()));
			return BuildInitialPacket(frames);
		}

		/// <summary>
		/// Each call consumes the next Initial packet number, even when the packet is later
		/// discarded.
		/// </summary>
		private InitialPacket BuildInitialPacket(ObjectList2 frames)
		{
			InitialPacket packet = new InitialPacket();
			packet.SetVersion(initialVersion);
			packet.SetSourceConnectionId(connectionIds.GetLocalId());
			packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
			packet.SetPacketNumber(packetNumbers.nextInitialNumber++);
			packet.SetRetryVersion(version);
			for (int i = 0; i < frames.Count; i++)
			{
				Frame2 frame = (Frame2)frames[i];
				packet.AddFrame(frame);
			}
			return packet;
		}

		private HandshakePacket BuildHandshakePacketFor(Frame2 frame)
		{
			ObjectList2 frames = new ObjectList2();
			frames.Add(frame);
			return BuildHandshakePacket(frames);
		}

		/// <summary>
		/// Each call consumes the next Handshake packet number.
		/// </summary>
		private HandshakePacket BuildHandshakePacket(ObjectList2 frames)
		{
			HandshakePacket packet = new HandshakePacket();
			packet.SetVersion(initialVersion);
			packet.SetSourceConnectionId(connectionIds.GetLocalId());
			packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
			packet.SetPacketNumber(packetNumbers.nextHandshakeNumber++);
			packet.SetSourceConnectionId(connectionIds.GetLocalId());
			packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
			for (int i = 0; i < frames.Count; i++)
			{
				Frame2 frame = (Frame2)frames[i];
				packet.AddFrame(frame);
			}
			return packet;
		}

		private OneRttPacket BuildOneRttPacketFor(Frame2 frame)
		{
			ObjectList2 frames = new ObjectList2();
			frames.Add(frame);
			return BuildOneRttPacket(frames);
		}

		/// <summary>
		/// The tracker's current application ACK is appended to the caller's frame list before the
		/// frames are copied into the packet, and each call consumes the next application packet
		/// number.
		/// </summary>
		private OneRttPacket BuildOneRttPacket(ObjectList2 frames)
		{
			AckFrame2 ack = ackTracker.BuildAckFrameFor(2, true);
			if (ack != null)
			{
				frames.Add(ack);
			}
			OneRttPacket packet = new OneRttPacket();
			packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
			packet.SetPacketNumber(packetNumbers.nextAppNumber++);
			packet.SetDestinationConnectionId(connectionIds.GetRemoteId());
			for (int i = 0; i < frames.Count; i++)
			{
				packet.AddFrame((Frame2)frames[i]);
			}
			return packet;
		}
		#endregion

		#region Properties
		public bool IsConnected() { return connectionState == 4; }
		public void LogHandshake(string message) { tls.Log(message); }
		public int GetAckDelayExponent() { return localParams.AckDelayExponent; }
		public long GetStreamWindow() { return initialStreamWindow; }
		public long GetMaxWindow() { return maxStreamWindow; }

		/// <summary>
		/// A client can send application data once it has 1-RTT keys or its Handshake packets have
		/// been acknowledged; a server always can.
		/// </summary>
		public bool IsAppDataReady()
		{
			if (IsClient()) return hasOneRttKeys || handshakeAcked;
			return true;
		}

		public bool IsOneRttKeyReady() { return hasOneRttKeys; }
		public bool CanSendPackets() { return canSend; }
		public TlsSession GetTls() { return tls; }
		public RttEstimator GetRttEstimator() { return rttEstimator; }
		public ConnectionFlowController GetFlowController() { return flowController; }
		public TransportParameters GetPeerParameters() { return peerParams; }

		/// <summary>
		/// The smaller of the congestion window and the connection send credit. For example, 12000
		/// and 5000 give 5000. It is 0 while sending is paused.
		/// </summary>
		public long GetAvailableWindow()
		{
			if (!CanSendPackets()) return 0L;
			return Math.Min(lossDetector.GetAvailableWindow(), flowController.GetSendCredit());
		}

		public bool IsSendingPaused()
		{
			return false;
		}
		#endregion

		#region Recovery Methods
		/// <summary>
		/// Passes the acknowledged packet's size to lossDetector.OnPacketSent.
		/// </summary>
		public void OnPacketAcked(SentPacketInfo info)
		{
			lossDetector.OnPacketSent(info.size);
		}

		/// <summary>
		/// The loss detector accounts for the whole batch first. Then, for 1-RTT packets only, each
		/// STREAM frame is confirmed to its stream and each ACK frame is logged; frames of removed
		/// streams are only logged.
		/// </summary>
		public void ProcessAckedPackets(ObjectList2 ackedPackets)
		{
			lossDetector.OnPacketsAcked(ackedPackets);
			for (int i = 0; i < ackedPackets.Count; i++)
			{
				SentPacketInfo info = (SentPacketInfo)ackedPackets[i];
				QuicPacket packet = info.GetPacket();
				if (packet is OneRttPacket)
				{
					ObjectList2 frames = packet.GetFrames();
					for (int j = 0; j < frames.Count; j++)
					{
						Frame2 frame = (Frame2)frames[j];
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
							ackTracker.LogAckFrame(packet.GetPacketNumberSpace(), (AckFrame2)frame);
						}
					}
				}
			}
		}

		/// <summary>
		/// Lost Initial and Handshake packets are renumbered and queued again whole. For lost 1-RTT
		/// packets, STREAM frames go back to their streams for a new send, and every other frame,
		/// ACKs included, is queued for a later packet.
		/// </summary>
		public void ProcessLostPackets(ObjectList2 lostPackets)
		{
			lossDetector.OnPacketsLost(lostPackets);
			for (int i = 0; i < lostPackets.Count; i++)
			{
				SentPacketInfo info = (SentPacketInfo)lostPackets[i];
				QuicPacket packet = info.GetPacket();
				long oldNumber = packet.GetPacketNumber();
				if (packet is InitialPacket)
				{
					packet.SetPacketNumber(packetNumbers.nextInitialNumber++);
					sentPackets.Add(packet);
					LogVerbose("Retransmit packet: OldPkNum(" + oldNumber + "), NewPkNum(" + packet.GetPacketNumber() + ")");
				}
				else if (packet is HandshakePacket)
				{
					packet.SetPacketNumber(packetNumbers.nextHandshakeNumber++);
					sentPackets.Add(packet);
					LogVerbose("Retransmit packet: OldPkNum(" + oldNumber + "), NewPkNum(" + packet.GetPacketNumber() + ")");
				}
				else if (packet is OneRttPacket)
				{
					ObjectList2 frames = packet.GetFrames();
					for (int j = 0; j < frames.Count; j++)
					{
						Frame2 frame = (Frame2)frames[j];
						if (frame is StreamFrame2)
						{
							StreamFrame2 streamFrame = (StreamFrame2)frame;
							QuicStream stream = streams.GetStream(streamFrame.StreamId);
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
					ReportError(-1, "Unhandled loss packet for: " + packet.GetTypeName());
				}
			}
		}

		/// <summary>
		/// Maps a space to probeStage 1 to 3, which the next sender pass uses once. A non-PTO
		/// request for space 2 is reported and ignored, while one for space 0 or 1 still sets a
		/// probe.
		/// </summary>
		public void SetPtoState(int space, bool isPto)
		{
			if (!isPto && space == 2)
			{
				ReportError(-1, "Error: Required to sending APP ack eliciting packet when it's not PTO timeout");
				return;
			}
			switch (space)
			{
				case 0:
					probeStage = 1;
					break;
				case 1:
					probeStage = 2;
					break;
				case 2:
					probeStage = 3;
					break;
			}
		}

		public void ResetProbeState()
		{
		}

		/// <summary>
		/// The send manager drops its unacknowledged packets of the space, and their bytes are
		/// returned to the loss detector. Queued packets of that space are removed, and the flags
		/// make ProcessFramesAsync drop later received packets of that type.
		/// </summary>
		public void DiscardKeySpace(int space)
		{
			ObjectList2 discarded = packetNumbers.DiscardPacketNumberSpace(space);
			lossDetector.OnPacketsDiscarded(discarded);
			for (int i = sentPackets.Count - 1; i >= 0; i--)
			{
				QuicPacket packet = (QuicPacket)sentPackets[i];
				if (packet.GetPacketNumberSpace() == space) sentPackets.RemoveAt(i);
			}

			if (space == 0)
			{
				initialKeyDiscarded = true;
				LogVerbose("Discard Initial Key");
			}
			else if (space == 1)
			{
				handshakeKeyDiscarded = true;
				LogVerbose("Discard Handshake Key");
			}
		}
		#endregion

		#region Flow Control and Handshake
		/// <summary>
		/// The new limit comes from UpdateReceiveLimit on the connection or on the stream's flow
		/// controller. The frame waits in pendingFrames for the next 1-RTT packet.
		/// </summary>
		public void QueueFlowControlUpdate(bool forStream, long streamId)
		{
			if (!forStream)
			{
				EnqueueFrame(new MaxDataFrame2(flowController.UpdateReceiveLimit()));
			}
			else
			{
				QuicStream stream = streams.GetStream(streamId);
				EnqueueFrame(new MaxStreamDataFrame2(streamId, stream.GetFlowController().UpdateReceiveLimit()));
			}
		}

		public void ApplyPeerTransportParameters()
		{
			peerParams = tls.GetPeerParameters();
			LogVerbose("Transport Parameter (Peer): " + peerParams);
			flowController.RaiseSendLimit(peerParams.MaxData);
			// When either side sets a non-zero idle timeout, the smaller of the two is used; for
			// example, 30000 from the peer and 60000 locally gives 30000.
			if (peerParams.MaxIdleTimeout != 0 || localParams.MaxIdleTimeout != 0)
			{
				idleTimeoutMs = peerParams.MaxIdleTimeout < localParams.MaxIdleTimeout ? peerParams.MaxIdleTimeout : localParams.MaxIdleTimeout;
			}
			else
			{
				idleTimeoutMs = 0L;
			}
			// Both the local and the peer stream limits for each direction are set from the
			// transport parameters, replacing any earlier values.
			streams.SetLocalBidiLimit(localParams.MaxStreamsBidi);
			streams.SetLocalUniLimit(localParams.MaxStreamsUni);
			streams.SetPeerBidiLimit(peerParams.MaxStreamsBidi);
			streams.SetPeerUniLimit(peerParams.MaxStreamsUni);
		}

		/// <summary>
		/// Replays queued application datagrams. Only a server marks the handshake complete here; a
		/// client waits for HANDSHAKE_DONE.
		/// </summary>
		public async Task FinishHandshakeAsync()
		{
			await DecryptPendingAsync(2);
			if (!IsClient())
			{
				MarkHandshakeComplete();
			}
		}

		/// <summary>
		/// Drops both crypto reassembly buffers and the Handshake key space along with its queued
		/// and in-flight packets.
		/// </summary>
		public void MarkHandshakeComplete()
		{
			hasOneRttKeys = true;
			initialCrypto.Reset();
			handshakeCrypto.Reset();
			DiscardKeySpace(1);
		}

		public void EnqueueFrame(Frame2 frame)
		{
			pendingFrames.Add(frame);
		}

		/// <summary>
		/// Each queued datagram is run through ProcessPacketAsync again. A failure is reported and
		/// the next datagram is still tried, and the list is cleared once the loop ends.
		/// </summary>
		public async Task DecryptPendingAsync(int keySpace)
		{
			if (keySpace == 1)
			{
				LogDebug("Handshake key is available");
				if (pendingHandshakePackets.Count > 0)
				{
					LogDebug("Pending Handshake packets count: " + pendingHandshakePackets.Count + ", try to decrypt them");
					for (int index = 0; index < pendingHandshakePackets.Count; index++)
					{
						try
						{
							await ProcessPacketAsync((byte[])pendingHandshakePackets[index], GetRemoteAddressString(), GetRemotePort());
							this.v();
						}
						catch (Exception ex)
						{
							ReportError(ApiException.ErrorCode(ex), "Failed to parse the queued handshake packet: " + ApiException.ErrorMessage(ex));
						}
					}
					pendingHandshakePackets.Clear();
				}
			}
			else if (keySpace == 2)
			{
				LogDebug("App key is available");
				if (pendingAppPackets.Count > 0)
				{
					LogDebug("Pending App packets count: " + pendingAppPackets.Count + ", try to decrypt them");
					for (int index = 0; index < pendingAppPackets.Count; index++)
					{
						try
						{
							await ProcessPacketAsync((byte[])pendingAppPackets[index], GetRemoteAddressString(), GetRemotePort());
							this.v();
						}
						catch (Exception ex)
						{
							ReportError(ApiException.ErrorCode(ex), "Failed to parse the queued App packet: " + ApiException.ErrorMessage(ex));
						}
					}
					pendingAppPackets.Clear();
				}
			}
		}

		/// <summary>
		/// Adds a stream to the send queue only when its id is not already in pendingStreamMap, so
		/// scheduling an already scheduled stream changes nothing.
		/// </summary>
		private void ScheduleStream(QuicStream stream)
		{
			if (CollectionUtil.Lookup(pendingStreamMap, stream.GetId()) == null)
			{
				CollectionUtil.Store(pendingStreamMap, stream.GetId(), stream.GetId());
				sendStreams.Add(stream);
			}
		}
		#endregion

		#region Reconnection Methods
		/// <summary>
		/// The TLS session object is reused and reset, while every other protocol manager and queue
		/// is created new. Option values, localParams and the window sizes are not touched here.
		/// </summary>
		private void InitializeState()
		{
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
			packetNumbers = new SendManager(this);
			ackTracker = new ReceiveManager(this);
			rttEstimator = new RttEstimator();
			lossDetector = new LossDetector(this);
			flowController = new ConnectionFlowController(this, initialMaxData, maxReceiveWindow);
			probeStage = 0;
			hasOneRttKeys = false;
			handshakeAcked = false;
			pendingStreamMap = new Hashtable();
			sendStreams = new ObjectList2();
			pendingFrames = new ObjectList2();
			sentPackets = new ObjectList2();
			initialKeyDiscarded = false;
			handshakeKeyDiscarded = false;
			idleTimeoutMs = -1L;
			lastAckElicitingTicks = -1L;
			lastActivity = -1L;
			version = ConnectionBase3.awa;
			initialCrypto.Reset();
			handshakeCrypto.Reset();
			pendingHandshakePackets.Clear();
			pendingAppPackets.Clear();
		}
		#endregion

		#region Events
		/// <summary>
		/// This and the other event methods below do nothing when sink is null.
		/// </summary>
		public virtual async Task CloseConnectionAsync(int code, string message)
		{
			if (sink != null) await sink.SendGoAwayAsync(code, message);
		}

		public virtual void OnProtocolError(string message, int code, string detail)
		{
			if (sink != null) sink.ReportMessage(message, code, detail);
		}

		public virtual async Task SendCloseFrameAsync(int code, string reason)
		{
			if (sink != null) await sink.CloseWithErrorAsync(code, reason);
		}

		public override void FireError(int code, string message)
		{
			if (sink != null) sink.RaiseError(code, message);
		}

		/// <summary>
		/// Clears the pause that TransmitPacketAsync waits on after a send failed with code 135.
		/// </summary>
		public override void EnableSending()
		{
			canSend = true;
		}

		public virtual void WriteLog(int level, string message, string category) { if (sink != null) sink.WriteQuicLog(level, message, category); }
		public virtual void OnStreamCreated(long streamId) { if (sink != null) sink.OnStreamCreated(streamId); }
		public virtual void OnStreamDataReceived(long streamId) { }

		public virtual async Task ReceiveStreamDataAsync(long streamId, byte[] data, int offset, int length)
		{
			if (sink != null) await sink.ProcessStreamDataAsync(streamId, data, offset, length);
		}

		public virtual void OnStreamClosed(long streamId) { if (sink != null) sink.OnStreamClosed(streamId); }
		public virtual void OnMessage(string message) { if (sink != null) sink.FireSSLStatus(message); }
		public virtual void OnHandshakeData(byte[] data, string label, string name, string value, bool[] accept) { if (sink != null) sink.FireSSLServerAuthentication(data, label, name, value, accept); }
		public virtual void OnTlsEvent(string name, byte[] data, string label, string value, string detail, bool[] accept) { }
		public virtual void OnSettingChanged(string name, string value) { }
		public virtual void OnConfigurationEvent(string name, string label, string value, int[] codes, string[] names, string[] values, string[] details) { }
		#endregion
	}
}
