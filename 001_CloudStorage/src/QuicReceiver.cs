/*
 * Tracks QUIC packets sent and received in three packet number spaces, and reads and writes the
 * frames those packets carry. On the send side, SendManager routes each ack-eliciting packet into
 * a PacketNumberSpace. The space keeps the packet until an ACK frame covers it, or until it is
 * declared lost by the time or packet-count threshold. After each change, the one loss-detection
 * timer is re-armed from the earliest loss time, or else from the probe timeout. On the receive
 * side, ReceiveManager passes each packet to the AckState of its space, which decides through a
 * queued flag or a deadline when an ACK is owed and then builds it. PacketBuffer2 supplies QUIC
 * variable-length integers, and the Frame2 subclasses use it to read and write each frame type
 * picked by Frame2.CreateFrame.
 */
using System;
namespace CloudStorage
{
	/// <summary>
	/// Per-space record of sent packets still awaiting an ACK, kept in packet number order. The ACK
	/// and loss walks below rely on that ascending order to stop early.
	/// </summary>
	internal sealed class PacketNumberSpace
	{
		internal SentPacketLinkedList SentPackets = new SentPacketLinkedList();

		/// <summary>
		/// Starts at -1 so the first ACK frame always raises it. It only grows, even when later ACK
		/// frames report a smaller largest number.
		/// </summary>
		internal long LargestAcked = -1;

		internal long LargestSent = -1;

		/// <summary>
		/// Earliest moment at which a packet that is not yet lost would pass the time threshold,
		/// set by DetectLostPackets. Zero means no such packet, and GetEarliestLossTime treats zero
		/// as unset.
		/// </summary>
		internal long LossTime2 = 0;

		/// <summary>
		/// Send time of the newest ack-eliciting in-flight packet. GetPtoTimeAndSpace uses it as
		/// the base of the probe timeout.
		/// </summary>
		internal long LastAckElicitingSentTime = 0;

		private SendManager sendManager = null;

		/// <summary>
		/// Reused result buffers. Each detection call clears its list, so a caller must finish with
		/// a returned list before the next call on the same space.
		/// </summary>
		private ObjectList2 ackedPackets = new ObjectList2();

		private ObjectList2 lostPackets = new ObjectList2();

		public PacketNumberSpace(SendManager c)
		{
			this.sendManager = c;
		}

		/// <summary>
		/// Records the packet under its number with the current monotonic time, and advances
		/// LargestSent. Only in-flight packets move LastAckElicitingSentTime and are reported to
		/// the connection.
		/// </summary>
		public void OnPacketSent(QuicPacket c)
		{
			long u = c.GetPacketNumber();
			SentPacketInfo p1 = new SentPacketInfo(c, MonotonicClock.NowMilliseconds());
			this.SentPackets.Insert(u, p1);
			if (u > this.LargestSent)
			{
				this.LargestSent = u;
			}
			if (p1.inFlight)
			{
				if (p1.ackEliciting)
				{
					this.LastAckElicitingSentTime = p1.timeSent;
				}
				this.sendManager.C.OnPacketAcked(p1);
			}
		}

		/// <summary>
		/// Takes the ACK frame and the time it arrived. It removes the newly acknowledged packets
		/// and may feed an RTT sample to the estimator. It then runs loss detection and hands both
		/// lists to the connection. It returns false, without touching loss state, when the frame
		/// acknowledges nothing still tracked.
		/// </summary>
		public bool OnAckReceived(AckFrame2 p, long l)
		{
			long u = p.GetLargestAcked();
			if (u > this.LargestAcked)
			{
				this.LargestAcked = u;
			}
			ObjectList2 l1 = this.DetectAckedPackets(p);
			if (l1.Count == 0)
			{
				return false;
			}
			SentPacketInfo p1 = (SentPacketInfo)l1[l1.Count - 1];
			// An RTT sample is taken only when the highest newly acknowledged packet is the
			// frame's largest acknowledged number and at least one acknowledged packet was
			// ack-eliciting. This keeps samples from being taken from older packets or from
			// ACK-only packets.
			if ((l1.Count > 0) && p1.packetNumber == p.GetLargestAcked() && this.HasAckEliciting(l1))
			{
				int i = 0;
				if (p1.IsApplicationData())
				{
					// The wire delay is converted back to milliseconds with the peer's exponent
					// and capped at the peer's MaxAckDelay. For example, 1250 with exponent 3
					// gives 1250*8/1000 = 10 ms. Non-application packets keep a delay of 0.
					long s = AckFrame2.ScaleDelayFromWire(p.AckDelay, this.sendManager.C.GetAckDelayExponent());
					i = (int)Math.Min(s, sendManager.C.GetPeerParameters().MaxAckDelay);
				}
				this.sendManager.congestionController.e((int)(l - p1.timeSent), i);
				if (this.sendManager.C.ShouldLogRtt())
				{
					this.sendManager.C.LogDebug(this.sendManager.congestionController.ToString());
				}
			}
			ObjectList2 j;
			// Loss detection runs after LargestAcked has been raised, so the packet threshold is
			// measured against the new largest number.
			j = this.DetectLostPackets();
			if (j.Count > 0)
			{
				this.sendManager.C.ProcessLostPackets(j);
			}
			this.sendManager.C.ProcessAckedPackets(l1);
			this.LogPackets("On receive ACK", l1, j);
			return l1.Count > 0;
		}

		/// <summary>
		/// Removes and returns the lowest-numbered ack-eliciting packet, or null when there is
		/// none. Packets that do not elicit ACKs are skipped and stay in the list.
		/// </summary>
		public SentPacketInfo DequeueFirstAckEliciting()
		{
			KeyOrderedList.PacketNode node;
			node = this.SentPackets.First();
			while (node != null)
			{
				SentPacketInfo pO1 = (SentPacketInfo)node.Value;
				if (!pO1.ackEliciting)
				{
					node = node.Next;
					continue;
				}
				else
				{
					this.SentPackets.Remove(node);
					// The packet leaves the loss accounting here (it is sent again under a new number).
					this.sendManager.C.OnPacketRemoved(pO1);
					return pO1;
				}
			}
			return null;
		}

		/// <summary>
		/// Both lists are ascending in effect. Sent packets run from low to high, and AckRanges
		/// holds (low, high) pairs from highest to lowest, so the walk starts at the last pair and
		/// moves i down by two toward higher ranges.
		/// </summary>
		public ObjectList2 DetectAckedPackets(AckFrame2 p)
		{
			this.ackedPackets.Clear();
			KeyOrderedList.PacketNode node;
			node = this.SentPackets.First();
			if (node == null)
			{
				return this.ackedPackets;
			}
			SentPacketInfo pO1 = (SentPacketInfo)node.Value;
			// i indexes the low bound of a pair. A frame with one pair starts at 0, and a negative
			// i means every range has been used.
			int i = p.AckRanges.Length - 2;
			while (node != null && !(i < 0))
			{
				long rangeStart = p.AckRanges[i];
				long rangeEnd = p.AckRanges[i + 1];
				if (pO1.packetNumber <= rangeEnd && !(pO1.packetNumber < rangeStart))
				{
					KeyOrderedList.PacketNode first = node;
					KeyOrderedList.PacketNode last = node;
					while (node != null && !(pO1.packetNumber > rangeEnd))
					{
						this.ackedPackets.Add(pO1);
						last = node;
						node = node.Next;
						if (node != null)
						{
							pO1 = (SentPacketInfo)node.Value;
						}
					}
					// The whole run of consecutive covered nodes is unlinked at once. first and
					// last are the first and final nodes added for this range.
					this.SentPackets.RemoveRange(first, last);
					i -= 2;
				}
				else if (pO1.packetNumber > rangeEnd)
				{
					// The current packet lies above this range, so the next higher range is tried
					// with the same packet.
					i -= 2;
				}
				else
				{
					// Packets below the range were not acknowledged by it and stay in the list.
					// The walk just moves past them.
					while (node != null && pO1.packetNumber < rangeStart)
					{
						node = node.Next;
						if (node != null)
						{
							pO1 = (SentPacketInfo)node.Value;
						}
					}
				}
			}
			return this.ackedPackets;
		}

		/// <summary>
		/// Declares a packet lost when it was sent at least one time threshold ago, or when
		/// LargestAcked is 3 or more above it. Packets that do not meet either test set LossTime2
		/// to the earliest time one of them would expire.
		/// </summary>
		public ObjectList2 DetectLostPackets()
		{
			this.lostPackets.Clear();
			this.LossTime2 = 0;
			// The threshold is TimeThreshold times the larger of the two estimator values, and it
			// is at least 1 ms. For example, 1.125 * max(80, 100) = 112 ms.
			long timeThreshold = (long)(PacketNumberSpace.TimeThreshold * Math.Max(this.sendManager.congestionController.C(), this.sendManager.congestionController.J()));
			timeThreshold = Math.Max(timeThreshold, 1L);
			long lossTime = MonotonicClock.NowMilliseconds() - timeThreshold;
			KeyOrderedList.PacketNode node;
			node = this.SentPackets.First();
			while (node != null)
			{
				KeyOrderedList.PacketNode pO1 = node;
				SentPacketInfo pV = (SentPacketInfo)pO1.Value;
				node = node.Next;
				// Packets above LargestAcked cannot be judged yet. In ascending order, every later
				// packet is above it too.
				if (pV.packetNumber > this.LargestAcked)
				{
					break;
				}
				// Example with LargestAcked 10: packet 7 fails 10 < 10 and is lost by count, while
				// packet 8 passes 10 < 11 and is lost only if it was sent at or before lossTime.
				if (!(pV.timeSent > lossTime) || !(this.LargestAcked < pV.packetNumber + 3))
				{
					this.SentPackets.Remove(pO1);
					this.lostPackets.Add(pV);
					if (!(pV.timeSent > lossTime))
					{
						if (this.sendManager.C.ShouldLogLoss())
						{
							this.sendManager.LogSendManager("Packet lost detected: PktNum(" + pV.packetNumber.ToString() + "), Reason: Time threshold exceed. SendTime(" + pV.timeSent.ToString() + "), LossTime(" + lossTime.ToString() + ")");
						}
					}
					else
					{
						if (this.sendManager.C.ShouldLogLoss())
						{
							this.sendManager.LogSendManager("Packet lost detected: PktNum(" + pV.packetNumber.ToString() + "), Reason: Packet threshold exceed. CurrentAckedPacketNum(" + this.LargestAcked.ToString() + ")");
						}
					}
				}
				else
				{
					// Keeps the minimum expiry over all surviving packets at or below
					// LargestAcked.
					if (this.LossTime2 == 0)
					{
						this.LossTime2 = pV.timeSent + timeThreshold;
					}
					else
					{
						this.LossTime2 = Math.Min(this.LossTime2, pV.timeSent + timeThreshold);
					}
				}
			}
			return this.lostPackets;
		}

		public bool HasUnackedPackets()
		{
			return this.SentPackets.First() != null;
		}

		/// <summary>
		/// Removes and returns every sent application packet that carries a STREAM frame for the
		/// given stream id. Each packet is taken once, even if it holds several frames for that
		/// stream.
		/// </summary>
		public ObjectList2 TakePacketsForStream(long l)
		{
			ObjectList2 involved = new ObjectList2();
			KeyOrderedList.PacketNode node;
			node = this.SentPackets.First();
			while (node != null)
			{
				KeyOrderedList.PacketNode pO1 = node;
				// The next node is read before the current one may be unlinked, so the walk can
				// continue after the removal.
				node = node.Next;
				SentPacketInfo pV = (SentPacketInfo)pO1.Value;
				ObjectList2 x1 = pV.GetPacket().GetFrames();
				for (int i = 0; i < x1.Count; i++)
				{
					Frame2 pX1 = (Frame2)x1[i];
					if (pX1 is StreamFrame2)
					{
						StreamFrame2 pL1 = (StreamFrame2)pX1;
						if (pL1.StreamId == l)
						{
							involved.Add(pV);
							this.SentPackets.Remove(pO1);
							break;
						}
					}
				}
			}
			return involved;
		}

		private bool HasAckEliciting(ObjectList2 c)
		{
			for (int i = 0; i < c.Count; i++)
			{
				SentPacketInfo p = (SentPacketInfo)c[i];
				if (p.ackEliciting)
				{
					return true;
				}
			}
			return false;
		}

		private void LogPackets(string c, ObjectList2 acked, ObjectList2 loss)
		{
			if (!this.sendManager.C.ShouldLogLoss())
			{
				return;
			}
			string t = c;
			t = t + ", Acked Packets: [" + this.FormatPacketNumbers(acked) + "]";
			t = t + ", Loss Packets: [" + this.FormatPacketNumbers(loss) + "]";
			t = t + ", UnAcked Packets: [" + this.FormatPacketNumbers(this.SentPackets.GetValues()) + "]";
			this.sendManager.LogSendManager(t);
		}

		private string FormatPacketNumbers(ObjectList2 l)
		{
			if (l == null || l.Count == 0)
			{
				return "EMPTY";
			}
			string c = "";
			for (int i = 0; i < l.Count; i++)
			{
				SentPacketInfo p = (SentPacketInfo)l[i];
				if (i > 0)
				{
					c = c + ",";
				}
				c = c + p.packetNumber.ToString();
			}
			return c;
		}

		/// <summary>
		/// Multiplier applied to the estimator value in DetectLostPackets.
		/// </summary>
		public static double TimeThreshold = 1.125;
	}
	internal sealed partial class SendManager
	{
		/// <summary>
		/// Indexed by packet number space. Index 2 is the application space, which
		/// DiscardPacketNumberSpace refuses to drop and which GetPtoTimeAndSpace gates on the 1-RTT
		/// key.
		/// </summary>
		private PacketNumberSpace[] spaces = null;

		public long nextInitialNumber = 0;

		public long nextHandshakeNumber = 0;

		public long nextAppNumber = 0;

		internal RttEstimator congestionController = null;

		/// <summary>
		/// Count of consecutive probe timeouts. Each one doubles the PTO duration, and it is reset
		/// by ACK progress once app data is ready and by a space discard.
		/// </summary>
		internal int ptoCount = 0;

		/// <summary>
		/// Absolute monotonic time of the next loss-detection deadline. Zero means the timer is
		/// off.
		/// </summary>
		internal long lossDetectionTimer = 0;

		public SendManager(IQuicConnection a)
		{
			this.spaces = new PacketNumberSpace[3];
			this.nextInitialNumber = 0;
			this.nextHandshakeNumber = 0;
			this.nextAppNumber = 0;
			this.C = null;
			this.congestionController = null;
			this.ptoCount = 0;
			this.lossDetectionTimer = 0;
			this.C = a;
			this.congestionController = this.C.GetRttEstimator();
			this.spaces[0] = new PacketNumberSpace(this);
			this.spaces[1] = new PacketNumberSpace(this);
			this.spaces[2] = new PacketNumberSpace(this);
		}

		/// <summary>
		/// Despite its name, this handles a packet being sent. Only ack-eliciting packets with a
		/// valid space index are stored, so every entry in a space elicits an ACK. Only in-flight
		/// ones re-arm the timer.
		/// </summary>
		public void OnPacketReceived(QuicPacket c)
		{
			if (!c.IsAckEliciting() || c.GetPacketNumberSpace() < 0)
			{
				return;
			}
			this.spaces[c.GetPacketNumberSpace()].OnPacketSent(c);
			if (c.IsInFlight())
			{
				this.UpdateLossDetectionTimer();
			}
		}

		/// <summary>
		/// Takes the space index, the ACK frame and the time it arrived. When nothing new is
		/// acknowledged, it returns without passing anything to TLS or touching the timer.
		/// </summary>
		public void OnAckFrameReceived(int n, AckFrame2 pr, long l)
		{
			bool b = this.spaces[n].OnAckReceived(pr, l);
			if (!b)
			{
				return;
			}
			// Passes the space's largest acknowledged number to TLS. The true flag marks the send
			// direction, and ReceiveManager passes false.
			this.C.GetTls().UpdateLargestPacketNumber(n, true, this.spaces[n].LargestAcked);
			// The PTO backoff is reset only once app data is ready. Before that it keeps growing
			// across handshake ACKs.
			if (this.C.IsAppDataReady())
			{
				this.ptoCount = 0;
			}
			this.UpdateLossDetectionTimer();
		}

		public SentPacketInfo TakeFirstAckElicitingPacket(int a)
		{
			return this.spaces[a].DequeueFirstAckEliciting();
		}

		/// <summary>
		/// Chooses between three cases. A pending time-threshold loss time wins. With no
		/// unacknowledged packets after app data is ready, the timer is cleared. Otherwise the
		/// timer is set to the earliest probe timeout.
		/// </summary>
		public void UpdateLossDetectionTimer()
		{
			long[] i = this.GetEarliestLossTime();
			long l = i[0];
			if (l != 0)
			{
				this.lossDetectionTimer = l;
				if (this.C.ShouldLogLoss())
				{
					this.LogSendManager("Update the LossDetectionTimer to " + this.lossDetectionTimer.ToString() + "(Time Threshold Loss Detection)");
				}
			}
			else if (!this.HasAckElicitingInFlight() && this.C.IsAppDataReady())
			{
				// A zero timer means OnLossDetectionTimeout should not be driven until a new
				// packet is sent.
				this.lossDetectionTimer = 0;
			}
			else
			{
				long[] ptoTime = this.GetPtoTimeAndSpace();
				this.lossDetectionTimer = ptoTime[0];
				if (this.C.ShouldLogLoss())
				{
					this.LogSendManager("Update the LossDetectionTimer to " + this.lossDetectionTimer.ToString() + "(PTO count(" + this.ptoCount.ToString() + "))");
				}
			}
		}

		/// <summary>
		/// Handles the timer firing. When a loss time is pending, its space is rescanned, and that
		/// scan must find a loss. Otherwise a probe is requested from the connection and ptoCount
		/// grows before the timer is re-armed.
		/// </summary>
		public void OnLossDetectionTimeout()
		{
			long[] i = this.GetEarliestLossTime();
			long l = i[0];
			int n = (int)i[1];
			if (l != 0)
			{
				ObjectList2 lossDetected = this.spaces[n].DetectLostPackets();
				// The earliest loss time came from a packet that has now passed the threshold, so
				// an empty result breaks the timer invariant and is raised as an error.
				if (lossDetected.Count == 0)
				{
					throw new ApiException("BUG: lossPackets.size() == 0");
				}
				this.C.ProcessLostPackets(lossDetected);
				if (this.C.ShouldLogLoss())
				{
					this.LogSendManager("Packets lost detected, Reason: Time threshold exceed.");
				}
				this.UpdateLossDetectionTimer();
			}
			else
			{
				// With nothing in flight before app data is ready, a probe is still needed. It
				// goes to space 1 when any handshake keys exist and otherwise to space 0, and the
				// false flag is passed.
				if (!this.HasAckElicitingInFlight())
				{
					if (this.C.IsAppDataReady())
					{
						throw new ApiException("BUG: peerCompletedAddressValidation");
					}
					if (this.HasHandshakeKeys())
					{
						this.C.SetPtoState(1, false);
					}
					else
					{
						this.C.SetPtoState(0, false);
					}
				}
				else
				{
					if (this.C.ShouldLogLoss())
					{
						this.LogSendManager("PTO timeout, Try to send one/two more packets");
					}
					long[] b = this.GetPtoTimeAndSpace();
					this.C.SetPtoState((int)b[1], true);
				}
				// The increment comes before re-arming, so the next PTO computed by
				// GetPtoTimeAndSpace is doubled.
				this.ptoCount++;
				this.UpdateLossDetectionTimer();
			}
		}

		/// <summary>
		/// Drops every tracked packet of a non-application space and returns them to the caller. It
		/// also clears that space's timing state and the PTO count, then re-arms the timer from the
		/// remaining spaces.
		/// </summary>
		public ObjectList2 DiscardPacketNumberSpace(int a)
		{
			if (a == 2)
			{
				throw new ApiException("BUG: discard APP Packet Number Space");
			}
			PacketNumberSpace space = this.spaces[a];
			ObjectList2 sent = space.SentPackets.GetValues();
			space.SentPackets = new SentPacketLinkedList();
			space.LastAckElicitingSentTime = 0;
			space.LossTime2 = 0;
			this.ptoCount = 0;
			this.UpdateLossDetectionTimer();
			return sent;
		}

		/// <summary>
		/// Returns {time, space}. The time is the smallest non-zero LossTime2 across the spaces.
		/// Example: values 0, 50 and 40 give {40, 2}. When all three are zero the result is {0, 2},
		/// and callers check only the time.
		/// </summary>
		private long[] GetEarliestLossTime()
		{
			int spaceIndex = 0;
			long cur = this.spaces[0].LossTime2;
			PacketNumberSpace p = this.spaces[1];
			if ((cur == 0) || ((p.LossTime2 != 0) && (p.LossTime2 < cur)))
			{
				spaceIndex = 1;
				cur = p.LossTime2;
			}
			PacketNumberSpace v = this.spaces[2];
			if ((cur == 0) || ((v.LossTime2 != 0) && (v.LossTime2 < cur)))
			{
				spaceIndex = 2;
				cur = v.LossTime2;
			}
			return new long[]
			{
				cur,
				spaceIndex
			};
		}

		/// <summary>
		/// Returns {deadline, space} for the probe timeout. It uses the earliest base send time
		/// plus the backed-off duration, looking only at spaces that still have unacknowledged
		/// packets. With nothing in flight it returns now plus the duration in space 1 or 0.
		/// </summary>
		private long[] GetPtoTimeAndSpace()
		{
			PacketNumberSpace i = this.spaces[0];
			PacketNumberSpace m = this.spaces[1];
			PacketNumberSpace z = this.spaces[2];
			// Exponential backoff. An estimator value of 200 with ptoCount 2 gives 200 * 4 = 800
			// ms.
			long dur = this.congestionController.U(0) * (1 << this.ptoCount);
			if (!this.HasAckElicitingInFlight())
			{
				if (this.C.IsAppDataReady())
				{
					throw new ApiException("BUG: peerCompletedAddressValidation");
				}
				if (this.HasHandshakeKeys())
				{
					return new long[]
					{
						MonotonicClock.NowMilliseconds() + dur,
						1
					};
				}
				return new long[]
				{
					MonotonicClock.NowMilliseconds() + dur,
					0
				};
			}
			else
			{
				long y1 = 0;
				int x1 = 0;
				if (i.HasUnackedPackets())
				{
					long t = i.LastAckElicitingSentTime + dur;
					// While y1 is still 0, the first qualifying space is taken without comparison.
					// Later spaces replace it only with a positive, earlier deadline.
					if ((y1 == 0) || ((t > 0) && (t < y1)))
					{
						y1 = t;
						x1 = 0;
					}
				}
				if (m.HasUnackedPackets())
				{
					long u = m.LastAckElicitingSentTime + dur;
					if ((y1 == 0) || ((u > 0) && (u < y1)))
					{
						y1 = u;
						x1 = 1;
					}
				}
				if (this.C.IsOneRttKeyReady() && z.HasUnackedPackets())
				{
					// The application space also waits the peer's MaxAckDelay, scaled by the same
					// backoff factor. It is considered only once the 1-RTT key is ready.
					long w = z.LastAckElicitingSentTime + dur + this.C.GetPeerParameters().MaxAckDelay * (1 << this.ptoCount);
					if ((y1 == 0) || ((w > 0) && (w < y1)))
					{
						y1 = w;
						x1 = 2;
					}
				}
				return new long[]
				{
					y1,
					x1
				};
			}
		}

		private bool HasHandshakeKeys()
		{
			return this.C.GetTls().GetHandshakeWriteKeys() != null || this.C.GetTls().GetHandshakeReadKeys() != null;
		}

		/// <summary>
		/// True when any space still holds a sent packet. Because OnPacketReceived stores only
		/// ack-eliciting packets, this matches its name.
		/// </summary>
		public bool HasAckElicitingInFlight()
		{
			return this.spaces[0].HasUnackedPackets() || this.spaces[1].HasUnackedPackets() || this.spaces[2].HasUnackedPackets();
		}

		public ObjectList2 TakeAppPacketsForStream(long a)
		{
			return this.spaces[2].TakePacketsForStream(a);
		}

		public void LogSendManager(string a)
		{
			this.C.LogDebug("[Send Manager] " + a);
		}
	}
	/// <summary>
	/// Receive-side ACK bookkeeping for one packet number space. It records which numbers arrived
	/// and decides, through ackNeeded, ackQueued and ackTimerDeadline, when BuildAckFrame should
	/// produce an ACK.
	/// </summary>
	internal sealed class AckState
	{
		internal AckRangeSet ackRanges = new AckRangeSet();

		internal long maxAckDelay = 0;

		internal int ackDelayExponent = 3;

		internal long largestReceivedPacket = 0;

		internal long largestReceivedTime = 0;

		/// <summary>
		/// Packet numbers below this are ignored on receipt and are never treated as missing.
		/// </summary>
		internal long ignoreBelow = 0;

		internal bool ackNeeded = false;

		internal bool ackQueued = false;

		/// <summary>
		/// Number of ack-eliciting packets counted since the last ACK was built while no ACK was
		/// queued. A count of 2 forces an ACK.
		/// </summary>
		internal int receivedSinceLastAck = 0;

		/// <summary>
		/// Absolute time by which a delayed ACK must go out. Zero means no timer is set, and
		/// ReceiveManager.GetNextAckTimer skips zero.
		/// </summary>
		internal long ackTimerDeadline = 0;

		/// <summary>
		/// The most recent ACK built for this space. Null until the first one, which makes the
		/// first ack-eliciting packet queue an ACK at once.
		/// </summary>
		internal AckFrame2 lastSentAck = null;

		private ReceiveManager receiveManager = null;

		public AckState(ReceiveManager a)
		{
			this.receiveManager = a;
		}

		/// <summary>
		/// Registers one received packet. An ack-eliciting packet marks an ACK as needed only when
		/// the range set reports the number as new, while the queue and timer update runs for every
		/// ack-eliciting packet, duplicates included.
		/// </summary>
		public void OnPacketReceived(QuicPacket a)
		{
			long packetNumber = a.GetPacketNumber();
			if (packetNumber < this.ignoreBelow)
			{
				return;
			}
			// Missing is computed against the last sent ACK before the largest number changes,
			// because the result depends only on that ACK.
			bool missing = this.IsMissingPacket(packetNumber);
			// Equal numbers also refresh the receive time, which BuildAckFrame uses to compute the
			// reported delay.
			if (!(packetNumber < this.largestReceivedPacket))
			{
				this.largestReceivedPacket = packetNumber;
				this.largestReceivedTime = MonotonicClock.NowMilliseconds();
			}
			bool added = this.ackRanges.C(packetNumber);
			bool h = a.IsAckEliciting();
			if ((added & h))
			{
				this.ackNeeded = true;
			}
			if (h)
			{
				this.UpdateAckQueue(this.largestReceivedTime, missing);
			}
		}

		public void LogAckRanges(long[] t)
		{
			ObjectList2 ranges = this.ackRanges.l(t);
			if (this.receiveManager.connection.ShouldLogReceived())
			{
				System.Text.StringBuilder b1 = new System.Text.StringBuilder();
				b1.Append("Acked Packets: ");
				for (int b2 = 0; b2 < ranges.Count; b2 += 2)
				{
					b1.Append("[" + ranges[b2] + ", " + ranges[b2 + 1] + "]");
				}
				this.LogState(b1.ToString());
			}
		}

		/// <summary>
		/// Takes the arrival time of the largest packet and whether this packet fills a hole the
		/// last ACK reported. Once an ACK is queued, further packets change nothing until
		/// BuildAckFrame resets the state.
		/// </summary>
		private void UpdateAckQueue(long l, bool missing)
		{
			if (this.lastSentAck == null)
			{
				if (!this.ackQueued)
				{
					this.receiveManager.LogReceiveManager("Queueing ACK because the first packet should be acknowledged.");
				}
				this.ackQueued = true;
			}
			else
			{
				if (this.ackQueued)
				{
					return;
				}
				this.receivedSinceLastAck++;
				if (missing)
				{
					this.ackQueued = true;
				}
				// The second ack-eliciting packet since the last ACK queues one immediately. Only
				// the first starts the delay timer.
				if (!(this.receivedSinceLastAck < 2))
				{
					this.receiveManager.LogReceiveManager("Queueing ACK because we have " + this.receivedSinceLastAck.ToString() + " received after the last ACK");
					this.ackQueued = true;
				}
				else if (this.ackTimerDeadline == 0)
				{
					// With maxAckDelay 25 and arrival at 1000 the deadline is 1025. The default
					// maxAckDelay of 0 makes the deadline the arrival time itself.
					this.ackTimerDeadline = l + maxAckDelay;
					this.receiveManager.LogReceiveManager("Set ACK Alarm to " + this.ackTimerDeadline.ToString());
				}
				if (this.HasNewGap())
				{
					this.ackQueued = true;
				}
				if (this.ackQueued)
				{
					this.ackTimerDeadline = 0;
				}
			}
		}

		/// <summary>
		/// Returns null when no ACK is needed. When the flag is true, it also returns null unless
		/// an ACK is queued or the deadline has passed. When the flag is false, an ACK is built
		/// whenever one is needed. Building one resets all the delay state.
		/// </summary>
		public AckFrame2 BuildAckFrame(bool a)
		{
			if (!this.ackNeeded)
			{
				return null;
			}
			long now = MonotonicClock.NowMilliseconds();
			if (a)
			{
				// Example: not queued and deadline 1025. At now = 1020 the result is null, and at
				// 1025 or later the ACK is built.
				if (!this.ackQueued && (this.ackTimerDeadline == 0 || this.ackTimerDeadline > now))
				{
					return null;
				}
				if (!this.ackQueued && this.ackTimerDeadline != 0)
				{
					this.receiveManager.LogReceiveManager("Sending ACK because the ACK timer expired");
				}
			}
			AckFrame2 ack = new AckFrame2();
			// The delay since the largest packet arrived is converted to the wire unit. For
			// example, 4 ms with exponent 3 gives 4*1000/8 = 500.
			ack.AckDelay = (int)AckFrame2.ScaleDelayToWire(now - this.largestReceivedTime, this.ackDelayExponent);
			ack.AckRanges = this.BuildAckRanges(ack.AckDelay);
			this.lastSentAck = ack;
			this.ackTimerDeadline = 0;
			this.ackQueued = false;
			this.ackNeeded = false;
			this.receivedSinceLastAck = 0;
			return ack;
		}

		/// <summary>
		/// True when a number below the last ACK's largest acknowledged arrives but is not in that
		/// ACK. Example: with ACK ranges [6,9] and [1,3], packet 5 is missing.
		/// </summary>
		private bool IsMissingPacket(long pktNum)
		{
			if ((this.lastSentAck == null) || (pktNum < this.ignoreBelow))
			{
				return false;
			}
			return pktNum < this.lastSentAck.GetLargestAcked() && !this.lastSentAck.ContainsPacket(pktNum);
		}

		/// <summary>
		/// Compares the range set's latest range with the last ACK's largest acknowledged number
		/// plus one, to detect a hole just above what was reported.
		/// </summary>
		private bool HasNewGap()
		{
			if (this.lastSentAck == null)
			{
				return false;
			}
			AckRange latestRecvRange = this.ackRanges.v();
			if (latestRecvRange == null)
			{
				return false;
			}
			return latestRecvRange.v > this.lastSentAck.GetLargestAcked() + 1 && latestRecvRange.p() == 1;
		}

		/// <summary>
		/// Turns the range set into AckFrame2 pairs, highest first, and keeps only as many pairs as
		/// CountAckRangesFitting allows for the given delay. The pairs that do not fit are passed
		/// back to the range set and logged. An empty set yields an empty array.
		/// </summary>
		private long[] BuildAckRanges(long a)
		{
			if (this.ackRanges.g())
			{
				return new long[0];
			}
			ObjectList2 r = this.ackRanges.H();
			long[] x = new long[r.Count * 2];
			int i = 0;
			// The list is reversed so that its last range becomes the first pair, which is the
			// order AckFrame2 writes and GetLargestAcked reads.
			for (int h = r.Count - 1; !(h < 0); h--)
			{
				AckRange p = (AckRange)r[h];
				x[i++] = p.v;
				x[i++] = p.i;
			}
			int c = AckFrame2.CountAckRangesFitting(x, a);
			if (c * 2 == x.Length)
			{
				return x;
			}
			long[] r1 = new long[c * 2];
			long[] r2 = new long[x.Length - 2 * c];
			Array.Copy(x, 0, r1, 0, c * 2);
			Array.Copy(x, c * 2, r2, 0, x.Length - c * 2);
			this.ackRanges.l(r2);
			this.receiveManager.LogReceiveManager("The number of Ack ranges are too large, drop the Ack ranges below " + r2[1].ToString());
			return r1;
		}

		private void LogState(string a)
		{
			if (!this.receiveManager.connection.ShouldLogReceived())
			{
				return;
			}
			System.Text.StringBuilder s = new System.Text.StringBuilder();
			if (a.Length > 0)
			{
				s.Append(a + ", ");
			}
			s.Append("LargestPacketNum: " + this.largestReceivedPacket + ", ");
			s.Append("LargestPacketRecvTime: " + this.largestReceivedTime + ", ");
			s.Append("Packet Num Ranges: ");
			ObjectList2 i = this.ackRanges.H();
			for (int j = 0; j < i.Count; j++)
			{
				AckRange p = (AckRange)i[j];
				s.Append("[" + p.v + ", " + p.i + "]");
			}
			s.Append(",");
			this.receiveManager.LogReceiveManager(s.ToString());
		}
	}
	internal sealed partial class ReceiveManager
	{
		/// <summary>
		/// One AckState per packet number space, using the same indices as SendManager's spaces.
		/// </summary>
		private AckState[] ackStates = null;

		public ReceiveManager(IQuicConnection a)
		{
			this.ackStates = new AckState[3];
			this.connection = null;
			this.connection = a;
			this.ackStates[0] = new AckState(this);
			this.ackStates[1] = new AckState(this);
			this.ackStates[2] = new AckState(this);
		}

		/// <summary>
		/// Packets with a negative space index are ignored. Otherwise the space's largest received
		/// number is passed to TLS with the false flag.
		/// </summary>
		public void ReceivePacket(QuicPacket a)
		{
			if (a.GetPacketNumberSpace() < 0)
			{
				return;
			}
			this.ackStates[a.GetPacketNumberSpace()].OnPacketReceived(a);
			this.connection.GetTls().UpdateLargestPacketNumber(a.GetPacketNumberSpace(), false, this.ackStates[a.GetPacketNumberSpace()].largestReceivedPacket);
		}

		public AckFrame2 BuildAckFrameFor(int a, bool c)
		{
			AckFrame2 p = this.ackStates[a].BuildAckFrame(c);
			return p;
		}

		/// <summary>
		/// Returns the earliest non-zero ACK deadline across the three spaces, or 0 when none is
		/// set. Example: deadlines 0, 1030 and 1025 give 1025.
		/// </summary>
		public long GetNextAckTimer()
		{
			long a = this.ackStates[0].ackTimerDeadline;
			long c = this.ackStates[1].ackTimerDeadline;
			long a3 = this.ackStates[2].ackTimerDeadline;
			long temp = long.MaxValue;
			if (a > 0 && a < temp)
			{
				temp = a;
			}
			if (c > 0 && c < temp)
			{
				temp = c;
			}
			if (a3 > 0 && a3 < temp)
			{
				temp = a3;
			}
			return temp == long.MaxValue ? 0 : temp;
		}

		public void LogAckFrame(int a, AckFrame2 c)
		{
			this.ackStates[a].LogAckRanges(c.AckRanges);
		}

		public void LogReceiveManager(string a)
		{
			this.connection.LogDebug("[Receive Manager] " + a);
		}
	}
	/// <summary>
	/// Byte buffer with QUIC variable-length integer support. The two top bits of the first byte
	/// select a total length of 1, 2, 4 or 8 bytes.
	/// </summary>
	internal sealed class PacketBuffer2 : ByteReader
	{
		public PacketBuffer2()
		{
		}

		public PacketBuffer2(byte[] d) : base(d)
		{
		}

		/// <summary>
		/// Returns the encoded size in bytes. It throws for negative values and returns -1 above
		/// the 8-byte limit.
		/// </summary>
		public static int GetVarIntLength(long d)
		{
			if (d < 0L)
			{
				throw new ApiException(-1, "Failed to write variable length integer: " + d.ToString());
			}
			if (d <= 63L)
			{
				return 1;
			}
			if (d <= 16383L)
			{
				return 2;
			}
			if (d <= 1073741823L)
			{
				return 4;
			}
			if (d <= 4611686018427387903L)
			{
				return 8;
			}
			return -1;
		}

		/// <summary>
		/// Writes the value big-endian, with the length tag in the first byte. Example: 300 becomes
		/// 0x41 0x2C, because 300 &gt;&gt; 8 = 1, OR 0x40, and 300 &amp; 0xFF = 0x2C.
		/// </summary>
		public void WriteVarInt(long d)
		{
			if (d >= 0L && d <= 63L)
			{
				this.WriteByte((byte)d);
			}
			else if (d >= 0L && d <= 16383L)
			{
				this.WriteUInt8((int)(d >> 8 | 64L));
				this.WriteUInt8((int)(d & 255L));
			}
			else if (d >= 0L && d <= 1073741823L)
			{
				this.WriteUInt8((int)(d >> 24 & 255L | 128L));
				this.WriteUInt8((int)(d >> 16 & 255L));
				this.WriteUInt8((int)(d >> 8 & 255L));
				this.WriteUInt8((int)(d & 255L));
			}
			else if (d >= 0L && d <= 4611686018427387903L)
			{
				this.WriteUInt8((int)(d >> 56 & 255L | 192L));
				this.WriteUInt8((int)(d >> 48 & 255L));
				this.WriteUInt8((int)(d >> 40 & 255L));
				this.WriteUInt8((int)(d >> 32 & 255L));
				this.WriteUInt8((int)(d >> 24 & 255L));
				this.WriteUInt8((int)(d >> 16 & 255L));
				this.WriteUInt8((int)(d >> 8 & 255L));
				this.WriteUInt8((int)(d & 255L));
			}
			else
			{
				throw new ApiException(-1, "Failed to write variable length integer.");
			}
		}

		/// <summary>
		/// Writes the encoded byte count as its own varint, then the value. For example, 300 is
		/// written as 0x02 0x41 0x2C. ReadLengthPrefixedVarInt reads this form back.
		/// </summary>
		public void WriteVarIntWithLength(long d)
		{
			int r = 8;
			if (d >= 0L && d <= 63L)
			{
				r = 1;
			}
			else if (d >= 0L && d <= 16383L)
			{
				r = 2;
			}
			else if (d >= 0L && d <= 1073741823L)
			{
				r = 4;
			}
			else if (d >= 0L && d <= 4611686018427387903L)
			{
				r = 8;
			}
			else
			{
				throw new ApiException(-1, "Invalid variable length integer.");
			}
			this.WriteVarInt(r);
			this.WriteVarInt(d);
		}

		/// <summary>
		/// Reads one varint and, when an array is supplied, stores its encoded byte count in
		/// element 0.
		/// </summary>
		public long ReadVarIntAndLength(int[] W)
		{
			long a = this.ReadUInt8() & 255L;
			// The top two bits n give a length of 1 << n bytes: 0, 1, 2 and 3 map to 1, 2, 4 and
			// 8. The remaining six bits are the high bits of the value.
			int b = 1 << ((int)(a & 192L) >> 6);
			a &= 63L;
			if (W != null && W.Length != 0)
			{
				W[0] = b;
			}
			if (b == 1)
			{
				return a;
			}
			else if (b == 2)
			{
				return a << 8 | this.ReadUInt8() & 255L;
			}
			else if (b == 4)
			{
				return a << 24 | this.ReadUInt24();
			}
			else if (b == 8)
			{
				return a << 56 | this.ReadBigEndian(7);
			}
			else
			{
				throw new ApiException(-1, "Failed to decode variable length integer.");
			}
		}

		public long ReadVarInt()
		{
			return this.ReadVarIntAndLength(null);
		}

		/// <summary>
		/// Rejects input in which the prefixed byte count differs from the length actually used by
		/// the following varint.
		/// </summary>
		public long ReadLengthPrefixedVarInt()
		{
			int length = (int)this.ReadVarInt();
			int[] read = new int[1];
			long val = this.ReadVarIntAndLength(read);
			if (length != read[0])
			{
				throw new ApiException(-1, "Failed to decode length and variable length integer.");
			}
			return val;
		}

		public void WriteVarIntPair(long d, long b)
		{
			this.WriteVarInt(d);
			this.WriteVarIntWithLength(b);
		}

		/// <summary>
		/// Writes the byte count as a varint, followed by the bytes. An empty array writes only a
		/// single 0 byte.
		/// </summary>
		public void WriteBytesWithLength(byte[] d)
		{
			this.WriteVarInt(d.Length);
			if (d.Length != 0)
			{
				this.Write(d);
			}
		}

		public override void ResetBuffer()
		{
			this.fnw = 0;
			this.fnu = 0;
		}
	}
	/// <summary>
	/// Base frame. It writes nothing, reads nothing and elicits an ACK by default. An unknown type
	/// byte becomes a plain Frame2 that keeps only its type.
	/// </summary>
	internal class Frame2
	{
		public int GetFrameType()
		{
			return this.frameType;
		}

		public virtual bool IsAckEliciting()
		{
			return true;
		}

		public virtual void ReadFrom(PacketBuffer2 a)
		{
		}

		public virtual void WriteTo(PacketBuffer2 a)
		{
		}

		/// <summary>
		/// The size is measured by writing the frame into a scratch buffer, so it includes whatever
		/// type byte the subclass writes.
		/// </summary>
		public virtual int GetEncodedLength()
		{
			PacketBuffer2 b = new PacketBuffer2();
			this.WriteTo(b);
			return b.GetLength();
		}

		/// <summary>
		/// Maps a one-byte frame type to a frame object and then stamps the exact type onto it.
		/// That lets variants such as 3, 19, 23 and 8 through 15 keep their flag bits for ReadFrom.
		/// </summary>
		public static Frame2 CreateFrame(int a)
		{
			Frame2 f = null;
			switch (a)
			{
			case 0:
				f = new PaddingFrame2();
				break;
			case 1:
				f = new PingFrame3();
				break;
			case 2:
				f = new AckFrame2();
				break;
			case 4:
				f = new ResetStreamFrame2();
				break;
			case 5:
				f = new StopSendingFrame2();
				break;
			case 6:
				f = new CryptoFrame2();
				break;
			case 7:
				f = new NewTokenFrame();
				break;
			case 16:
				f = new MaxDataFrame2();
				break;
			case 17:
				f = new MaxStreamDataFrame2();
				break;
			case 18:
				f = new MaxStreamsFrame2();
				break;
			case 20:
				f = new DataBlockedFrame2();
				break;
			case 21:
				f = new StreamDataBlockedFrame2();
				break;
			case 22:
				f = new StreamsBlockedFrame();
				break;
			case 24:
				f = new NewConnectionIdFrame2();
				break;
			case 25:
				f = new RetireConnectionIdFrame();
				break;
			case 26:
				f = new PathChallengeFrame();
				break;
			case 27:
				f = new PathResponseFrame();
				break;
			case 29:
				f = new ConnectionError(29);
				break;
			case 28:
				f = new ConnectionError(28);
				break;
			case 30:
				f = new HandshakeDoneFrame();
				break;
			}
			// Types 8 to 15 are STREAM frames, whose low three bits carry the offset, length and
			// FIN flags.
			if (f == null && a >= 8 && a <= 15)
			{
				f = new StreamFrame2();
			}
			if (f == null && a == 3)
			{
				f = new AckFrame2();
			}
			if (f == null && a >= 18 && a <= 19)
			{
				f = new MaxStreamsFrame2();
			}
			if (f == null && a >= 22 && a <= 23)
			{
				f = new StreamsBlockedFrame();
			}
			if (f == null)
			{
				f = new Frame2();
			}
			// Set after construction, so this overrides the default type a subclass constructor
			// assigns.
			f.frameType = a;
			return f;
		}

		/// <summary>
		/// Splits a plaintext payload into frames. Each type is read as a single byte, not a
		/// varint. An unrecognised type consumes only that byte, so the next byte is read as
		/// another type.
		/// </summary>
		public static ObjectList2 ParseFrames(byte[] a)
		{
			ObjectList2 d = new ObjectList2();
			PacketBuffer2 b = new PacketBuffer2(a);
			while (b.GetRemaining() > 0)
			{
				int c = b.ReadUInt8();
				Frame2 e = Frame2.CreateFrame(c);
				e.ReadFrom(b);
				d.Add(e);
			}
			return d;
		}

		protected internal int frameType = -1;

		public Frame2()
		{
		}
	}
	/// <summary>
	/// Padding frame. The type byte is itself a zero byte, so the count covers the whole run of
	/// zeros.
	/// </summary>
	internal sealed class PaddingFrame2 : Frame2
	{
		public int PaddingLength;

		public PaddingFrame2()
		{
			this.PaddingLength = 1;
			this.frameType = 0;
		}

		public PaddingFrame2(int a)
		{
			this.PaddingLength = a;
			this.frameType = 0;
		}

		public override bool IsAckEliciting()
		{
			return false;
		}

		/// <summary>
		/// Counts the consecutive zero bytes after the already consumed type byte. A type byte
		/// followed by three zeros gives a PaddingLength of 3.
		/// </summary>
		public override void ReadFrom(PacketBuffer2 a)
		{
			int px = a.GetPosition();
			int x = px;
			while (x < a.GetLength() && a.GetByteAt(x) == 0)
			{
				x++;
			}
			a.SetPosition(x);
			this.PaddingLength = x - px;
		}

		/// <summary>
		/// Writes PaddingLength zero bytes with no separate type byte, so the first zero acts as
		/// the type. The default length of 1 yields a single byte.
		/// </summary>
		public override void WriteTo(PacketBuffer2 a)
		{
			byte[] p2 = new byte[this.PaddingLength];
			for (int i = 0; i < p2.Length; i++)
			{
				p2[i] = 0;
			}
			a.Write(p2);
		}

		public override string ToString()
		{
			return "PADDING: (" + this.PaddingLength.ToString() + ")";
		}
	}
	internal sealed class PingFrame3 : Frame2
	{
		public PingFrame3()
		{
			this.frameType = 1;
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(1);
		}

		public override string ToString()
		{
			return "PING:";
		}
	}
	/// <summary>
	/// ACK frame. It does not elicit an ACK itself, and it keeps its ranges as (low, high) pairs
	/// ordered from the highest range down.
	/// </summary>
	internal sealed class AckFrame2 : Frame2
	{
		public int AckDelay;

		/// <summary>
		/// Even indices hold low bounds and odd indices hold high bounds. AckRanges[1] is the
		/// largest acknowledged number.
		/// </summary>
		public long[] AckRanges;

		public AckFrame2()
		{
			this.frameType = 2;
		}

		public override bool IsAckEliciting()
		{
			return false;
		}

		/// <summary>
		/// Rebuilds absolute ranges from the wire's gaps and lengths. Example: largest 100 with
		/// first length 5 gives [95,100]. A next gap of 1 and length of 2 then give high = 95-1-2 =
		/// 92 and low = 90.
		/// </summary>
		public override void ReadFrom(PacketBuffer2 a)
		{
			long g = a.ReadVarInt();
			this.AckDelay = (int)a.ReadVarInt();
			long rangeCount = a.ReadVarInt();
			int k = (int)a.ReadVarInt();
			// Each extra range needs at least two bytes, so a count above half of the remaining
			// bytes cannot be valid and is rejected before the array is allocated.
			if (rangeCount < 0L || rangeCount > a.GetRemaining() / 2)
			{
				throw new ApiException(-1, "Failed to decode ACK frame.");
			}
			int j = (int)rangeCount;
			this.AckRanges = new long[2 + j * 2];
			long l = g - k;
			this.AckRanges[0] = l;
			this.AckRanges[1] = g;
			for (int i = 1; !(i > j); i++)
			{
				int m = (int)a.ReadVarInt();
				int n = (int)a.ReadVarInt();
				g = l - m - 2;
				l = g - n;
				this.AckRanges[i * 2] = l;
				this.AckRanges[i * 2 + 1] = g;
			}
			// Type 3 carries three trailing varints after the ranges. They are read and discarded.
			if (this.frameType == 3)
			{
				a.ReadVarInt();
				a.ReadVarInt();
				a.ReadVarInt();
			}
		}

		/// <summary>
		/// Encodes the inverse of ReadFrom and always uses type 2. Each gap is the previous low
		/// minus the current high minus 2, so [95,100] followed by [90,92] gives gap 1 and length
		/// 2.
		/// </summary>
		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(2);
			a.WriteVarInt(this.AckRanges[1]);
			a.WriteVarInt(AckDelay);
			a.WriteVarInt(this.AckRanges.Length / 2 - 1);
			a.WriteVarInt((int)(this.AckRanges[1] - this.AckRanges[0]));
			for (int i = 2; i < this.AckRanges.Length; i += 2)
			{
				long g = this.AckRanges[i - 2] - this.AckRanges[i + 1] - 2L;
				long j = this.AckRanges[i + 1] - this.AckRanges[i];
				a.WriteVarInt(g);
				a.WriteVarInt(j);
			}
		}

		public override string ToString()
		{
			string s = "";
			if (this.AckRanges.Length != 0)
			{
				for (int i = 0; i < this.AckRanges.Length; i += 2)
				{
					s = s + "[" + this.AckRanges[i] + "," + this.AckRanges[i + 1] + "] ";
				}
			}
			return "ACK: (AckDelay: " + this.AckDelay.ToString() + ", AckRangeCount:" + (this.AckRanges.Length / 2).ToString() + ", AckRanges:" + s + ")";
		}

		/// <summary>
		/// Estimates how many leading pairs fit under 1200 bytes. The first pair always counts, and
		/// the header estimate uses the frame's largest, delay and first-range varint sizes. Later
		/// pairs add their gap and length sizes until the total reaches 1200.
		/// </summary>
		public static int CountAckRangesFitting(long[] a, long c)
		{
			int l = 1 + PacketBuffer2.GetVarIntLength(a[1]) + PacketBuffer2.GetVarIntLength(c) + 8 + PacketBuffer2.GetVarIntLength((int)(a[1] - a[0]));
			int i = 1;
			for (int n = 2; n < a.Length; n += 2)
			{
				long g = a[n - 2] - a[n + 1] - 2L;
				long h = a[n + 1] - a[n];
				l += PacketBuffer2.GetVarIntLength(g);
				l += PacketBuffer2.GetVarIntLength(h);
				if (!(l < 1200))
				{
					break;
				}
				i++;
			}
			return i;
		}

		/// <summary>
		/// Requires at least one pair and returns the high bound of the highest range.
		/// </summary>
		public long GetLargestAcked()
		{
			return this.AckRanges[1];
		}

		/// <summary>
		/// Converts milliseconds to wire units of 2^exponent microseconds, rounding down. FromWire
		/// does the reverse, so 10 ms at exponent 3 becomes 1250 and then 10 again.
		/// </summary>
		public static long ScaleDelayToWire(long a, int c)
		{
			return a * 1000L / (1 << c);
		}

		public static long ScaleDelayFromWire(long a, int c)
		{
			return a * (1 << c) / 1000L;
		}

		/// <summary>
		/// Relies on the descending pair order. Once the number is above a pair's high bound, no
		/// lower pair can contain it. Example: 5 against [6,9] and [1,3] returns false at the
		/// second pair.
		/// </summary>
		public bool ContainsPacket(long a)
		{
			for (int i = 0; i < this.AckRanges.Length; i += 2)
			{
				long p2 = this.AckRanges[i];
				long q = this.AckRanges[i + 1];
				if (a >= p2 && !(a > q))
				{
					return true;
				}
				if (a > q)
				{
					return false;
				}
			}
			return false;
		}
	}
	internal sealed class ResetStreamFrame2 : Frame2
	{
		public long StreamId;

		public long AppErrorCode;

		public long FinalSize;

		public ResetStreamFrame2()
		{
			this.frameType = 4;
		}

		public ResetStreamFrame2(long a, long c, long d)
		{
			this.frameType = 4;
			this.StreamId = a;
			this.AppErrorCode = c;
			this.FinalSize = d;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.StreamId = a.ReadVarInt();
			this.AppErrorCode = a.ReadVarInt();
			this.FinalSize = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(4);
			a.WriteVarInt(this.StreamId);
			a.WriteVarInt(this.AppErrorCode);
			a.WriteVarInt(this.FinalSize);
		}

		public override string ToString()
		{
			return "RESET_STREAM: (StreamId: " + this.StreamId.ToString() + ", AppErrorCode: " + this.AppErrorCode.ToString() + ", FinalSize: " + this.FinalSize.ToString() + ")";
		}
	}
	internal sealed class StopSendingFrame2 : Frame2
	{
		public long StreamId;

		public long AppErrorCode;

		public StopSendingFrame2()
		{
			this.frameType = 5;
		}

		public StopSendingFrame2(long a, long c)
		{
			this.frameType = 5;
			this.StreamId = a;
			this.AppErrorCode = c;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.StreamId = a.ReadVarInt();
			this.AppErrorCode = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(5);
			a.WriteVarInt(this.StreamId);
			a.WriteVarInt(this.AppErrorCode);
		}

		public override string ToString()
		{
			return "STOP_SENDING: (StreamId: " + this.StreamId.ToString() + ", AppErrorCode: " + this.AppErrorCode.ToString() + ")";
		}
	}
	internal sealed class CryptoFrame2 : Frame2
	{
		public long Offset;

		public byte[] Data;

		public CryptoFrame2()
		{
			this.frameType = 6;
		}

		public CryptoFrame2(long a, byte[] c)
		{
			this.frameType = 6;
			this.Offset = a;
			this.Data = c;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.Offset = a.ReadVarInt();
			long length = a.ReadVarInt();
			// The declared length must fit in the bytes left, which rejects a truncated or
			// oversized CRYPTO frame before it is read.
			if (length < 0L || length > a.GetRemaining())
			{
				throw new ApiException(-1, "Failed to decode CRYPTO frame.");
			}
			this.Data = a.ReadBytes((int)length);
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(6);
			a.WriteVarInt(this.Offset);
			a.WriteBytesWithLength(this.Data);
		}

		public override string ToString()
		{
			return "CRYPTO: (Offset: " + this.Offset.ToString() + ", Length: " + this.Data.Length.ToString() + ")";
		}
	}
	internal sealed class NewTokenFrame : Frame2
	{
		public byte[] Token;

		public NewTokenFrame()
		{
			this.frameType = 7;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			long tokenLength = a.ReadVarInt();
			if (tokenLength < 0L || tokenLength > a.GetRemaining())
			{
				throw new ApiException(-1, "Failed to decode NEW_TOKEN frame.");
			}
			int length = (int)tokenLength;
			this.Token = a.ReadBytes(length);
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(7);
			a.WriteBytesWithLength(this.Token);
		}

		public override string ToString()
		{
			return "NEW_TOKEN: (TokenLen: " + this.Token.Length.ToString() + ", Token: " + PacketHeaderFactory.ToHex(this.Token) + ")";
		}
	}
	/// <summary>
	/// STREAM frame. Its type byte is 8 plus flags: 4 when an offset is present, 2 when a length is
	/// present and 1 for FIN.
	/// </summary>
	internal sealed class StreamFrame2 : Frame2
	{
		public long StreamId;

		public long StreamOffset;

		public int DataLength;

		public byte[] Data;

		public StreamFrame2()
		{
			this.frameType = 8;
		}

		/// <summary>
		/// A negative offset or length leaves out its field and its flag bit, and WriteTo then
		/// skips that field too.
		/// </summary>
		public StreamFrame2(long a, long c, int d, byte[] g, bool h)
		{
			this.StreamId = a;
			this.frameType = 8;
			if (!(c < 0L))
			{
				this.frameType |= 4;
			}
			if (!(d < 0))
			{
				this.frameType |= 2;
			}
			if (h)
			{
				this.frameType |= 1;
			}
			this.StreamOffset = c;
			this.DataLength = d;
			this.Data = g;
		}

		/// <summary>
		/// Hides the base method and reports whether the offset flag (4) is set.
		/// </summary>
		public bool GetFrameType()
		{
			return (this.frameType & 4) > 0;
		}

		/// <summary>
		/// Hides the base method and reports whether the length flag (2) is set.
		/// </summary>
		public bool GetEncodedLength()
		{
			return (this.frameType & 2) > 0;
		}

		public bool IsFinished()
		{
			return (this.frameType & 1) > 0;
		}

		public void SetFinished(bool a)
		{
			if (a)
			{
				this.frameType |= 1;
			}
			else
			{
				// -2 clears only the lowest bit, the FIN flag, and leaves the offset and length
				// flags.
				this.frameType &= -2;
			}
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.StreamId = a.ReadVarInt();
			this.StreamOffset = this.GetFrameType() ? a.ReadVarInt() : 0L;
			if (this.GetEncodedLength())
			{
				long length = a.ReadVarInt();
				if (length < 0L || length > a.GetRemaining())
				{
					throw new ApiException(-1, "Failed to decode STREAM frame.");
				}
				this.DataLength = (int)length;
			}
			else
			{
				this.DataLength = -1;
			}
			if (this.DataLength >= 0)
			{
				this.Data = a.ReadBytes(this.DataLength);
			}
			else
			{
				// Without a length field, the data runs to the end of the buffer, so such a frame
				// must be the last one in its payload.
				this.Data = a.ReadRest();
			}
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(this.frameType);
			a.WriteVarInt(this.StreamId);
			if (!(this.StreamOffset < 0L))
			{
				a.WriteVarInt(this.StreamOffset);
			}
			if (!(this.DataLength < 0))
			{
				a.WriteVarInt(DataLength);
			}
			a.Write(this.Data);
		}

		public override string ToString()
		{
			return "STREAM: (StreamID: " + this.StreamId.ToString() + (this.StreamId + this.StreamOffset >= 0L ? ", Offset: " + this.StreamOffset.ToString() : "") + ", Length: " + this.Data.Length.ToString() + (this.IsFinished() ? ", Finished" : "") + ")";
		}
	}
	internal sealed class MaxDataFrame2 : Frame2
	{
		public long MaxData;

		public MaxDataFrame2()
		{
			this.frameType = 16;
		}

		public MaxDataFrame2(long a)
		{
			this.frameType = 16;
			this.MaxData = a;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.MaxData = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(16);
			a.WriteVarInt(this.MaxData);
		}

		public override string ToString()
		{
			return "MAX_DATA: (MaxData: " + this.MaxData.ToString() + ")";
		}
	}
	internal sealed class MaxStreamDataFrame2 : Frame2
	{
		public long StreamId;

		public long MaxStreamData;

		public MaxStreamDataFrame2()
		{
			this.frameType = 17;
		}

		public MaxStreamDataFrame2(long a, long c)
		{
			this.frameType = 17;
			this.StreamId = a;
			this.MaxStreamData = c;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.StreamId = a.ReadVarInt();
			this.MaxStreamData = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(17);
			a.WriteVarInt(this.StreamId);
			a.WriteVarInt(this.MaxStreamData);
		}

		public override string ToString()
		{
			return "MAX_STREAM_DATA: (StreamID: " + this.StreamId.ToString() + ", MaxStreamData: " + this.MaxStreamData.ToString() + ")";
		}
	}
	internal sealed class MaxStreamsFrame2 : Frame2
	{
		public long MaxStreams;

		public MaxStreamsFrame2()
		{
			this.frameType = 18;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.MaxStreams = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			// Writes its stored type, so both type 18 and type 19 stream limits round-trip.
			a.WriteUInt8(this.frameType);
			a.WriteVarInt(this.MaxStreams);
		}

		public override string ToString()
		{
			return "MAX_STREAMS: (MaxStreams: " + this.MaxStreams.ToString() + ")";
		}
	}
	internal sealed class DataBlockedFrame2 : Frame2
	{
		public long DataLimit;

		public DataBlockedFrame2()
		{
			this.frameType = 20;
		}

		public DataBlockedFrame2(long a)
		{
			this.frameType = 20;
			this.DataLimit = a;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.DataLimit = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(20);
			a.WriteVarInt(this.DataLimit);
		}

		public override string ToString()
		{
			return "DATA_BLOCKED: (Maximum Data: " + this.DataLimit.ToString() + ")";
		}
	}
	internal sealed class StreamDataBlockedFrame2 : Frame2
	{
		public long StreamId;

		public long MaxStreamData;

		public StreamDataBlockedFrame2()
		{
			this.frameType = 21;
		}

		public StreamDataBlockedFrame2(long a, long c)
		{
			this.frameType = 21;
			this.StreamId = a;
			this.MaxStreamData = c;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.StreamId = a.ReadVarInt();
			this.MaxStreamData = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(21);
			a.WriteVarInt(this.StreamId);
			a.WriteVarInt(this.MaxStreamData);
		}

		public override string ToString()
		{
			return "STREAM_DATA_BLOCKED: (StreamID: " + this.StreamId.ToString() + ", MaxStreamData: " + this.MaxStreamData.ToString() + ")";
		}
	}
	internal sealed class StreamsBlockedFrame : Frame2
	{
		public long MaxStreams;

		public StreamsBlockedFrame()
		{
			this.frameType = 22;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.MaxStreams = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(22);
			a.WriteVarInt(this.MaxStreams);
		}

		public override string ToString()
		{
			// Reports bidirectional only for type 22, so a parsed type 23 frame shows False.
			return "STREAMS_BLOCKED: (MaxStreams: " + this.MaxStreams.ToString() + ", Bidirectional: " + (this.frameType == 22).ToString() + ")";
		}
	}
	internal sealed class NewConnectionIdFrame2 : Frame2
	{
		public long SequenceNumber;

		public long RetirePriorTo;

		public byte[] ConnectionId;

		public byte[] StatelessResetToken;

		public NewConnectionIdFrame2()
		{
			this.frameType = 24;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.SequenceNumber = a.ReadVarInt();
			this.RetirePriorTo = a.ReadVarInt();
			// The connection id length is a single byte rather than a varint, and the reset token
			// that follows is a fixed 16 bytes.
			int i = a.ReadUInt8() & 255;
			this.ConnectionId = a.ReadBytes(i);
			this.StatelessResetToken = a.ReadBytes(16);
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(24);
			a.WriteVarInt(this.SequenceNumber);
			a.WriteVarInt(this.RetirePriorTo);
			a.WriteUInt8(this.ConnectionId.Length);
			a.Write(this.ConnectionId);
			a.Write(this.StatelessResetToken);
		}

		public override string ToString()
		{
			return "NEW_CONN_ID: (SeqNum: " + this.SequenceNumber.ToString() + ", RetirePriorTo: " + this.RetirePriorTo.ToString() + ", ConnId: " + PacketHeaderFactory.ToHex(this.ConnectionId) + ")";
		}
	}
	internal sealed class RetireConnectionIdFrame : Frame2
	{
		public long SequenceNumber;

		public RetireConnectionIdFrame()
		{
			this.frameType = 25;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.SequenceNumber = a.ReadVarInt();
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(25);
			a.WriteVarInt(this.SequenceNumber);
		}

		public override string ToString()
		{
			return "RETIRE_CONN_ID: (PkNum: " + this.SequenceNumber.ToString() + ")";
		}
	}
	internal sealed class PathChallengeFrame : Frame2
	{
		public byte[] Data;

		public PathChallengeFrame()
		{
			this.frameType = 26;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			// The challenge payload is a fixed 8 bytes with no length field. PATH_RESPONSE below
			// uses the same layout.
			this.Data = a.ReadBytes(8);
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(26);
			a.Write(this.Data);
		}

		public override string ToString()
		{
			return "PATH_CHALLENGE: (Data: " + PacketHeaderFactory.ToHex(this.Data) + ")";
		}
	}
	internal sealed class PathResponseFrame : Frame2
	{
		public byte[] Data;

		public PathResponseFrame()
		{
			this.frameType = 27;
		}

		public override void ReadFrom(PacketBuffer2 a)
		{
			this.Data = a.ReadBytes(8);
		}

		public override void WriteTo(PacketBuffer2 a)
		{
			a.WriteUInt8(27);
			a.Write(this.Data);
		}

		public override string ToString()
		{
			return "PATH_RESPONSE: (Data: " + PacketHeaderFactory.ToHex(this.Data) + ")";
		}
	}
}
