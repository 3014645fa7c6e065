using System;
using System.Collections.Generic;
using System.Text;

// QUIC loss recovery and acknowledgement state (RFC 9000 section 13, RFC 9002): the RTT estimate,
// the ranges of received packet numbers, and the sent packets awaiting acknowledgement.
namespace CloudStorage {
	/// <summary>The round-trip time estimate of a QUIC connection (RFC 9002 section 5), in milliseconds.</summary>
	internal sealed class RttEstimator {
		private const long InitialRtt = 333;
		private const long Granularity = 1;
		private long latestRtt;
		private long minRtt;
		private long smoothedRtt = InitialRtt;
		private long rttVariance = InitialRtt / 2;
		private bool hasSample;

		public RttEstimator() {
		}

		/// <summary>Takes an RTT sample: the time from sending to acknowledgement and the peer's
		/// acknowledgement delay (already limited to its max_ack_delay).</summary>
		public void e(int latest, int ackDelay) {
			latestRtt = latest;
			if (!hasSample) {
				hasSample = true;
				minRtt = latest;
				smoothedRtt = latest;
				rttVariance = latest / 2;
				return;
			}
			minRtt = Math.Min(minRtt, latest);
			long adjusted = latest;
			if (latest >= minRtt + ackDelay) adjusted = latest - ackDelay;
			rttVariance = (3 * rttVariance + Math.Abs(smoothedRtt - adjusted)) / 4;
			smoothedRtt = (7 * smoothedRtt + adjusted) / 8;
		}

		/// <summary>The smoothed RTT.</summary>
		public long C() { return smoothedRtt; }
		/// <summary>The latest RTT sample.</summary>
		public long J() { return latestRtt; }

		/// <summary>The probe timeout: smoothed RTT + max(4 * variance, granularity) + the peer's max_ack_delay.</summary>
		public long U(long maxAckDelay) {
			return smoothedRtt + Math.Max(4 * rttVariance, Granularity) + maxAckDelay;
		}

		public override string ToString() {
			return "RTT: latest=" + latestRtt + "ms, min=" + minRtt + "ms, smoothed=" + smoothedRtt + "ms, variance=" + rttVariance + "ms";
		}
	}

	/// <summary>A run of consecutive packet numbers: v the smallest, i the largest.</summary>
	internal sealed class AckRange {
		internal long v;
		internal long i;

		public AckRange(long smallest, long largest) {
			v = smallest;
			i = largest;
		}

		/// <summary>How many packet numbers the range holds.</summary>
		public long p() { return i - v + 1; }
	}

	/// <summary>The packet numbers received in one packet number space, kept as ascending ranges.</summary>
	internal sealed class AckRangeSet {
		private readonly List<AckRange> ranges = new List<AckRange>();

		public AckRangeSet() {
		}

		/// <summary>True when no packet number is held.</summary>
		public bool g() { return ranges.Count == 0; }

		/// <summary>Adds a packet number; false when it was already held.</summary>
		public bool C(long number) {
			int index = 0;
			while (index < ranges.Count && ranges[index].i < number - 1) index++;
			if (index == ranges.Count) {
				ranges.Add(new AckRange(number, number));
				return true;
			}
			AckRange range = ranges[index];
			if (number >= range.v && number <= range.i) return false;
			if (number == range.i + 1) {
				range.i = number;
				if (index + 1 < ranges.Count && ranges[index + 1].v == number + 1) {
					range.i = ranges[index + 1].i;
					ranges.RemoveAt(index + 1);
				}
			} else if (number == range.v - 1) {
				range.v = number;
			} else {
				ranges.Insert(index, new AckRange(number, number));
			}
			return true;
		}

		/// <summary>The ranges, ascending.</summary>
		public ObjectList2 H() {
			ObjectList2 list = new ObjectList2();
			foreach (AckRange range in ranges) list.Add(range);
			return list;
		}

		/// <summary>The range holding the largest packet number, or null.</summary>
		public AckRange v() {
			return ranges.Count == 0 ? null : ranges[ranges.Count - 1];
		}

		/// <summary>Stops holding the packet numbers of the given [smallest, largest] pairs (an ACK frame's
		/// ranges that the peer has acknowledged, or ranges dropped from a frame); returns the pairs.</summary>
		public ObjectList2 l(long[] pairs) {
			ObjectList2 removed = new ObjectList2();
			for (int k = 0; k + 1 < pairs.Length; k += 2) {
				long low = Math.Min(pairs[k], pairs[k + 1]);
				long high = Math.Max(pairs[k], pairs[k + 1]);
				removed.Add(low);
				removed.Add(high);
				for (int index = ranges.Count - 1; index >= 0; index--) {
					AckRange range = ranges[index];
					if (range.i < low || range.v > high) continue;
					if (range.v < low && range.i > high) {
						ranges.Insert(index + 1, new AckRange(high + 1, range.i));
						range.i = low - 1;
					} else if (range.v < low) {
						range.i = low - 1;
					} else if (range.i > high) {
						range.v = high + 1;
					} else {
						ranges.RemoveAt(index);
					}
				}
			}
			return removed;
		}
	}

	/// <summary>A list of values kept in ascending order of a long key, walked node by node.</summary>
	internal class KeyOrderedList {
		/// <summary>One entry: Value the value, Next the next node (null at the end).</summary>
		internal sealed class PacketNode {
			internal object Value;
			internal PacketNode Next;
			internal PacketNode previous;
			internal long key;
		}

		private PacketNode head;
		private PacketNode tail;

		/// <summary>Inserts a value at its key's place (after any equal keys).</summary>
		public void Insert(long key, object value) {
			PacketNode node = new PacketNode();
			node.key = key;
			node.Value = value;
			PacketNode after = tail;
			while (after != null && after.key > key) after = after.previous;
			node.previous = after;
			node.Next = after == null ? head : after.Next;
			if (node.Next != null) node.Next.previous = node; else tail = node;
			if (after != null) after.Next = node; else head = node;
		}

		/// <summary>The first node, or null when empty.</summary>
		public PacketNode First() { return head; }

		/// <summary>Removes one node.</summary>
		public void Remove(PacketNode node) { RemoveRange(node, node); }

		/// <summary>Removes the nodes from first to last (inclusive; last follows first).</summary>
		public void RemoveRange(PacketNode first, PacketNode last) {
			PacketNode before = first.previous;
			PacketNode after = last.Next;
			if (before != null) before.Next = after; else head = after;
			if (after != null) after.previous = before; else tail = before;
			first.previous = null;
			last.Next = null;
		}

		/// <summary>The values, in key order.</summary>
		public ObjectList2 GetValues() {
			ObjectList2 values = new ObjectList2();
			for (PacketNode node = head; node != null; node = node.Next) values.Add(node.Value);
			return values;
		}
	}

	/// <summary>The sent packets of one packet number space awaiting acknowledgement, by packet number.</summary>
	internal sealed class SentPacketLinkedList : KeyOrderedList {
	}
}
