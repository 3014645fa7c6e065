using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// Flow control of one stream (RFC 9000, section 4): the peer's limit for what this side sends (RaiseSendLimit sets it,
	/// GetSendCredit is the credit left, TakeBlocked/GetBlockedLimit report a block once) and the limit this side gives the peer (OnReceived counts what came
	/// in, IsWindowUpdateDue says the window is due for an update, UpdateReceiveLimit moves it on). A stream's counts also go to the connection's.
	/// </summary>
	internal class FlowController {
		protected readonly IQuicConnection connection;
		private readonly FlowController parent;
		/// <summary>The stream this limits (-1: the connection).</summary>
		private readonly long streamId;
		protected long sendLimit;
		protected long sent;
		private long blockedAt = -1;
		private bool blockedReported = true;
		protected long receiveLimit;
		protected long received;
		protected long window;
		private readonly long maxWindow;

		public FlowController(IQuicConnection connection, FlowController parent, long streamId, long sendLimit, long window, long maxWindow) {
			this.connection = connection;
			this.parent = parent;
			this.streamId = streamId;
			this.sendLimit = sendLimit;
			this.window = window;
			this.maxWindow = maxWindow;
			receiveLimit = window;
		}

		/// <summary>The peer raised its limit (MAX_DATA, MAX_STREAM_DATA, transport parameters).</summary>
		public void RaiseSendLimit(long limit) {
			if (limit > sendLimit) {
				sendLimit = limit;
				if (connection.ShouldLogFlowControl()) connection.LogDebug("[Flow Control] Send limit raised to " + limit);
			}
		}

		/// <summary>The send credit left (the connection's too, for a stream).</summary>
		public long GetSendCredit() {
			long credit = Math.Max(0L, sendLimit - sent);
			return parent == null ? credit : Math.Min(credit, parent.GetSendCredit());
		}

		/// <summary>Counts bytes sent.</summary>
		public void Consume(long count) {
			sent += count;
			if (parent != null) parent.Consume(count);
			if (sendLimit - sent <= 0 && blockedAt != sendLimit) {
				blockedAt = sendLimit;
				blockedReported = false;
			}
		}

		/// <summary>True once for each limit that sending ran into (a BLOCKED frame is due).</summary>
		public bool TakeBlocked() {
			if (blockedReported) return false;
			blockedReported = true;
			return true;
		}
		/// <summary>The limit that sending is blocked at.</summary>
		public long GetBlockedLimit() { return sendLimit; }

		/// <summary>Counts bytes received; once half the window is used, a MAX_STREAM_DATA (MAX_DATA) frame gives more.</summary>
		public void OnReceived(long count) {
			received += count;
			if (parent != null) parent.OnReceived(count);
			if (IsWindowUpdateDue()) connection.QueueFlowControlUpdate(streamId >= 0, streamId);
		}

		/// <summary>True when half the window given to the peer is used.</summary>
		public bool IsWindowUpdateDue() { return receiveLimit - received < window / 2; }

		/// <summary>Gives the peer a new window from what has come in (doubling the window up to its maximum).</summary>
		public long UpdateReceiveLimit() {
			if (window * 2 <= maxWindow) window *= 2;
			receiveLimit = received + window;
			if (connection.ShouldLogFlowControl()) connection.LogDebug("[Flow Control] Receive limit moved to " + receiveLimit);
			return receiveLimit;
		}
	}

	/// <summary>The connection's flow control (MAX_DATA, DATA_BLOCKED).</summary>
	internal sealed class ConnectionFlowController : FlowController {
		public ConnectionFlowController(IQuicConnection connection, long initialMaxData, long maxReceiveWindow)
			: base(connection, null, -1, 0, initialMaxData, maxReceiveWindow) {
		}
		/// <summary>True when the window given to the peer is due for an update.</summary>
		public bool IsMaxDataDue() { return IsWindowUpdateDue(); }
	}

	/// <summary>
	/// Congestion control (RFC 9002, section 7: NewReno): the bytes in flight against the congestion window.
	/// OnPacketSent counts a sent packet, OnPacketsAcked acknowledged ones (window growth), OnPacketsLost lost ones (window halved once per
	/// recovery period), OnPacketsDiscarded discarded ones; GetAvailableWindow is the window left.
	/// </summary>
	internal sealed class LossDetector {
		private const int MaxDatagramSize = 1200;
		private readonly IQuicConnection connection;
		private long congestionWindow = 10 * MaxDatagramSize;
		private long slowStartThreshold = long.MaxValue;
		private long bytesInFlight;
		private long recoveryStart;

		public LossDetector(IQuicConnection connection) { this.connection = connection; }

		public long GetAvailableWindow() { return congestionWindow - bytesInFlight; }

		public void OnPacketSent(int size) { bytesInFlight += size; }

		public void OnPacketsAcked(ObjectList2 acked) {
			for (int i = 0; i < acked.Count; i++) {
				SentPacketInfo info = (SentPacketInfo)acked[i];
				if (!info.inFlight) continue;
				bytesInFlight = Math.Max(0, bytesInFlight - info.size);
				if (info.timeSent <= recoveryStart) continue;
				if (congestionWindow < slowStartThreshold) congestionWindow += info.size;
				else congestionWindow += MaxDatagramSize * info.size / congestionWindow;
			}
			Log("acked");
		}

		public void OnPacketsLost(ObjectList2 lost) {
			long latest = 0;
			for (int i = 0; i < lost.Count; i++) {
				SentPacketInfo info = (SentPacketInfo)lost[i];
				if (!info.inFlight) continue;
				bytesInFlight = Math.Max(0, bytesInFlight - info.size);
				latest = Math.Max(latest, info.timeSent);
			}
			if (latest > recoveryStart) {
				recoveryStart = MonotonicClock.NowMilliseconds();
				congestionWindow = Math.Max(congestionWindow / 2, 2 * MaxDatagramSize);
				slowStartThreshold = congestionWindow;
			}
			Log("lost");
		}

		public void OnPacketsDiscarded(ObjectList2 discarded) {
			for (int i = 0; i < discarded.Count; i++) {
				SentPacketInfo info = (SentPacketInfo)discarded[i];
				if (info.inFlight) bytesInFlight = Math.Max(0, bytesInFlight - info.size);
			}
		}

		private void Log(string reason) {
			if (connection.ShouldLogCongestion()) connection.LogDebug("[Congestion Control] Packets " + reason + ": CWND(" + congestionWindow + "), BytesInFlight(" + bytesInFlight + "), SSThresh(" + slowStartThreshold + ")");
		}
	}

	/// <summary>
	/// One QUIC stream: the data this side sends (queued by Write, cut into STREAM frames by TakeFrame, handed back when
	/// lost, OnFrameLost), the data that comes in (Receive, in order) and its closing (RESET_STREAM, STOP_SENDING, FIN).
	/// </summary>
	internal sealed class QuicStream {
		private const int SendBufferSize = 1048576;
		private readonly long id;
		private readonly IQuicConnection connection;
		private readonly FlowController flow;
		private readonly MemoryStream unsent = new MemoryStream();
		private long sendOffset;
		private bool finQueued, finSent;
		private long ackedBytes;
		private readonly List<StreamFrame2> lost = new List<StreamFrame2>();
		private int lastAccepted;
		private bool resetting;
		private long resetCode;
		private long receiveOffset;
		private long finalSize = -1;
		private bool receiveClosed;
		private readonly SortedDictionary<long, byte[]> outOfOrder = new SortedDictionary<long, byte[]>();

		public QuicStream(long id, IQuicConnection connection, ConnectionFlowController connectionFlow) {
			this.id = id;
			this.connection = connection;
			TransportParameters peer = connection.GetPeerParameters();
			long sendLimit = peer == null ? 0 : (id & 2) != 0 ? peer.StreamDataUni : peer.StreamData;
			flow = new FlowController(connection, connectionFlow, id, sendLimit, connection.GetStreamWindow(), connection.GetMaxWindow());
			// A unidirectional stream opened by this side receives nothing; one opened by the peer sends nothing.
			if (IsUnidirectional()) {
				if (IsLocal()) receiveClosed = true;
				else finSent = true;
			}
		}

		public long GetId() { return id; }
		public FlowController GetFlowController() { return flow; }
		private bool IsUnidirectional() { return (id & 2) != 0; }
		private bool IsLocal() { return (id & 1) == (connection.IsClient() ? 0 : 1); }

		/// <summary>The stream's kind (RFC 9000 2.1): 0 client bidirectional, 1 server bidirectional, 2 client
		/// unidirectional, 3 server unidirectional.</summary>
		public int GetStreamType() { return (int)(id & 3); }
		/// <summary>True once the peer's data has all come (FIN) or the peer reset the stream.</summary>
		public bool IsReceiveClosed() { return receiveClosed; }

		/// <summary>Queues data (and the FIN); throws 135 while the send buffer is full. GetAcceptedCount() is the count taken.</summary>
		public void Write(byte[] data, int offset, int length, bool fin) {
			if (finQueued || resetting) throw new ApiException(202, "The stream " + id + " is closed for sending.");
			// The caller's thread queues, the sender's thread takes (TakeFrame).
			lock (unsent) {
				int room = SendBufferSize - (int)unsent.Length;
				if (room <= 0 && length > 0) {
					lastAccepted = 0;
					throw new ApiException(135, "Operation would block.");
				}
				lastAccepted = Math.Min(room, length);
				unsent.Write(data, offset, lastAccepted);
				if (fin && lastAccepted == length) finQueued = true;
			}
		}
		public int GetAcceptedCount() { return lastAccepted; }

		/// <summary>Closes the sending side with an error code (RESET_STREAM).</summary>
		public void Reset(long errorCode) {
			resetting = true;
			resetCode = errorCode;
		}

		/// <summary>True while the sending side is open (no FIN sent, no reset): closing it needs a RESET_STREAM.</summary>
		public bool IsSendOpen() { return !resetting && !finSent; }
		/// <summary>True when the stream is being reset.</summary>
		public bool IsResetting() { return resetting; }
		/// <summary>True while queued data waits to be sent.</summary>
		public bool HasQueuedData() { return unsent.Length > 0 || lost.Count > 0; }
		/// <summary>True when there is send buffer room.</summary>
		public bool HasBufferRoom() { return unsent.Length < SendBufferSize; }
		/// <summary>True while something (data or the FIN) is left to send.</summary>
		public bool HasDataToSend() { return HasQueuedData() || (finQueued && !finSent); }

		/// <summary>The next STREAM frame that fits in room bytes: lost data first, then new data within flow credit.</summary>
		public StreamFrame2 TakeFrame(int room) {
			if (resetting) return null;
			int header = 1 + 8 + 8 + 4;
			if (lost.Count > 0) {
				// Sent again at its own offset; a part that does not fit stays for the next packet.
				StreamFrame2 again = lost[0];
				int fit = Math.Max(1, room - header);
				if (again.Data.Length <= fit) {
					lost.RemoveAt(0);
					return again;
				}
				lost[0] = new StreamFrame2(id, again.StreamOffset + fit, again.Data.Length - fit, StringUtil2.Copy(again.Data, fit, again.Data.Length - fit), again.IsFinished());
				return new StreamFrame2(id, again.StreamOffset, fit, StringUtil2.Copy(again.Data, 0, fit), false);
			}
			long credit = flow.GetSendCredit();
			byte[] data;
			bool fin;
			lock (unsent) {
				int count = (int)Math.Min(Math.Min(unsent.Length, credit), Math.Max(0, room - header));
				fin = finQueued && count == unsent.Length;
				if (count == 0 && !(fin && !finSent)) return null;
				byte[] pending = unsent.ToArray();
				data = StringUtil2.Copy(pending, 0, count);
				unsent.SetLength(0);
				unsent.Write(pending, count, pending.Length - count);
			}
			int length = data.Length;
			StreamFrame2 frame = new StreamFrame2(id, sendOffset, length, data, fin);
			sendOffset += length;
			flow.Consume(length);
			if (fin) finSent = true;
			return frame;
		}

		/// <summary>The frames that close a stream being reset.</summary>
		public ObjectList2 GetResetFrames() {
			ObjectList2 closing = new ObjectList2();
			closing.Add(new ResetStreamFrame2(id, resetCode, sendOffset));
			return closing;
		}

		/// <summary>A STREAM frame of this stream was acknowledged.</summary>
		public void OnFrameAcked(StreamFrame2 frame) {
			ackedBytes += frame.Data.Length;
		}

		/// <summary>A STREAM frame of this stream was lost: it is sent again.</summary>
		public void OnFrameLost(StreamFrame2 frame) {
			if (!resetting) lost.Add(frame);
		}

		/// <summary>The peer reset its sending side.</summary>
		public void OnPeerReset(ResetStreamFrame2 reset) {
			finalSize = reset.FinalSize;
			receiveClosed = true;
			outOfOrder.Clear();
		}

		/// <summary>The peer asked this side to stop sending: the stream is reset with its code.</summary>
		public void OnStopSending(StopSendingFrame2 stop) {
			lock (unsent) unsent.SetLength(0);
			lost.Clear();
			Reset(stop.AppErrorCode);
		}

		/// <summary>Takes a STREAM frame; gives the bytes that are now in order (null when none).</summary>
		public byte[] Receive(StreamFrame2 frame) {
			long offset = frame.StreamOffset < 0 ? 0 : frame.StreamOffset;
			if (frame.IsFinished()) finalSize = offset + frame.Data.Length;
			if (offset > receiveOffset) {
				outOfOrder[offset] = frame.Data;
				return null;
			}
			MemoryStream output = new MemoryStream();
			Append(output, offset, frame.Data);
			bool more = true;
			while (more) {
				more = false;
				foreach (KeyValuePair<long, byte[]> entry in outOfOrder) {
					if (entry.Key > receiveOffset) break;
					outOfOrder.Remove(entry.Key);
					Append(output, entry.Key, entry.Value);
					more = true;
					break;
				}
			}
			if (finalSize >= 0 && receiveOffset >= finalSize) receiveClosed = true;
			return output.Length == 0 ? null : output.ToArray();
		}

		private void Append(MemoryStream output, long offset, byte[] data) {
			long skip = receiveOffset - offset;
			if (skip >= data.Length) return;
			output.Write(data, (int)skip, data.Length - (int)skip);
			receiveOffset += data.Length - skip;
		}
	}

	/// <summary>
	/// The streams of a connection: opening (OpenLocalStream, by this side, within the peer's MAX_STREAMS; OpenPeerStream, by the peer,
	/// within this side's), lookup (GetStream), removal (Remove) and the stream limits of both sides.
	/// </summary>
	internal sealed class StreamManager {
		private readonly IQuicConnection connection;
		private readonly Hashtable streams = new Hashtable();
		private readonly ObjectList2 order = new ObjectList2();
		private long peerBidiLimit = 0, peerUniLimit = 0;
		private long localBidiLimit = 100, localUniLimit = 100;
		private long openedBidi, openedUni;
		private readonly HashSet<long> removed = new HashSet<long>();

		public StreamManager(IQuicConnection connection) { this.connection = connection; }

		/// <summary>Opens a stream of this side (null when the peer's limit is reached).</summary>
		public QuicStream OpenLocalStream(bool bidirectional, bool isClient) {
			long count = bidirectional ? openedBidi : openedUni;
			if (count >= (bidirectional ? peerBidiLimit : peerUniLimit)) return null;
			long streamId = count * 4 + (bidirectional ? 0 : 2) + (isClient ? 0 : 1);
			if (bidirectional) openedBidi++; else openedUni++;
			return Add(streamId);
		}

		/// <summary>Opens a stream that the peer started (null beyond this side's limit).</summary>
		public QuicStream OpenPeerStream(long streamId) {
			long limit = (streamId & 2) == 0 ? localBidiLimit : localUniLimit;
			if (streamId / 4 >= limit) return null;
			QuicStream stream = Add(streamId);
			connection.OnStreamCreated(streamId);
			return stream;
		}

		private QuicStream Add(long streamId) {
			QuicStream stream = new QuicStream(streamId, connection, connection.GetFlowController());
			streams[streamId] = stream;
			order.Add(stream);
			return stream;
		}

		public QuicStream GetStream(long streamId) { return (QuicStream)streams[streamId]; }

		/// <summary>True for a stream that existed and was removed.</summary>
		public bool WasRemoved(long streamId) { return removed.Contains(streamId); }

		public void Remove(long streamId) {
			QuicStream stream = GetStream(streamId);
			if (stream == null) return;
			streams.Remove(streamId);
			removed.Add(streamId);
			for (int i = 0; i < order.Count; i++) {
				if (order[i] == stream) { order.RemoveAt(i); break; }
			}
		}

		/// <summary>The open streams.</summary>
		public ObjectList2 GetStreams() {
			ObjectList2 list = new ObjectList2();
			for (int i = 0; i < order.Count; i++) list.Add(order[i]);
			return list;
		}

		/// <summary>Drops every stream (the connection closes).</summary>
		public void Clear() {
			streams.Clear();
			order.Clear();
			removed.Clear();
		}

		/// <summary>The peer's bidirectional limit (MAX_STREAMS 0x12).</summary>
		public void SetPeerBidiLimit(long limit) { peerBidiLimit = limit; }
		public long GetPeerBidiLimit() { return peerBidiLimit; }
		/// <summary>The peer's unidirectional limit (MAX_STREAMS 0x13).</summary>
		public void SetPeerUniLimit(long limit) { peerUniLimit = limit; }
		public long GetPeerUniLimit() { return peerUniLimit; }
		/// <summary>This side's limits for the streams the peer opens.</summary>
		public void SetLocalBidiLimit(int limit) { localBidiLimit = limit; }
		public void SetLocalUniLimit(long limit) { localUniLimit = limit; }
	}

	/// <summary>How a server-side connection sends its datagrams (through its listener's socket).</summary>
	internal sealed class ConnectionOptions {
		private readonly Func<byte[], string, int, Task> send;
		public ConnectionOptions(Func<byte[], string, int, Task> send) { this.send = send; }
		public Task SendAsync(byte[] data, string host, int port) { return send(data, host, port); }
	}
}

namespace CloudStorage {
	internal partial class QuicConnection {
		/// <summary>A sent packet that loss detection stops tracking without an ACK or a loss (a PTO resend takes
		/// it): its bytes are no longer in flight.</summary>
		internal void OnPacketRemoved(SentPacketInfo info) {
			ObjectList2 removed = new ObjectList2();
			removed.Add(info);
			lossDetector.OnPacketsDiscarded(removed);
		}
	}

	internal sealed partial class SendManager {
		/// <summary>The connection whose sent packets this tracks.</summary>
		internal IQuicConnection C;
	}

	internal sealed partial class ReceiveManager {
		/// <summary>The connection whose received packets this acknowledges.</summary>
		internal IQuicConnection connection;
	}
}
