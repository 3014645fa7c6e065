/*
 * Provides the pieces the HTTP layers use to code headers and bodies: an HPACK Huffman coder, a
 * 1-based HPACK header table and an inflater fed in pieces. HuffmanCoder packs each byte's code
 * most significant bit first and pads the last byte with ones. Decode peels whole codes off a bit
 * accumulator and throws ApiException code 1 on EOS or bad padding. HeaderTable keeps a running
 * byte count of its dynamic entries so that Add and SetMaxSize can evict the oldest. ZlibInflater
 * appends fed bytes to a memory stream behind the read position of a DeflateStream that Read
 * drains.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;

// HPACK (RFC 7541) and zlib helpers of the HTTP/2 frames and the content decoder in gzip.cs.
namespace CloudStorage {
	/// <summary>The HPACK Huffman code (RFC 7541, appendix B): C encodes a string, q decodes bytes.</summary>
	internal static class HuffmanCoder {
		/// <summary>
		/// Indexed by symbol: 0 to 255 are byte values and 256 is EOS. Each code sits right-aligned
		/// in a uint, and its bit width is read from Lengths at the same index.
		/// </summary>
		private static readonly uint[] Codes = {
			0x1ff8, 0x7fffd8, 0xfffffe2, 0xfffffe3, 0xfffffe4, 0xfffffe5, 0xfffffe6, 0xfffffe7,
			0xfffffe8, 0xffffea, 0x3ffffffc, 0xfffffe9, 0xfffffea, 0x3ffffffd, 0xfffffeb, 0xfffffec,
			0xfffffed, 0xfffffee, 0xfffffef, 0xffffff0, 0xffffff1, 0xffffff2, 0x3ffffffe, 0xffffff3,
			0xffffff4, 0xffffff5, 0xffffff6, 0xffffff7, 0xffffff8, 0xffffff9, 0xffffffa, 0xffffffb,
			0x14, 0x3f8, 0x3f9, 0xffa, 0x1ff9, 0x15, 0xf8, 0x7fa,
			0x3fa, 0x3fb, 0xf9, 0x7fb, 0xfa, 0x16, 0x17, 0x18,
			0x0, 0x1, 0x2, 0x19, 0x1a, 0x1b, 0x1c, 0x1d,
			0x1e, 0x1f, 0x5c, 0xfb, 0x7ffc, 0x20, 0xffb, 0x3fc,
			0x1ffa, 0x21, 0x5d, 0x5e, 0x5f, 0x60, 0x61, 0x62,
			0x63, 0x64, 0x65, 0x66, 0x67, 0x68, 0x69, 0x6a,
			0x6b, 0x6c, 0x6d, 0x6e, 0x6f, 0x70, 0x71, 0x72,
			0xfc, 0x73, 0xfd, 0x1ffb, 0x7fff0, 0x1ffc, 0x3ffc, 0x22,
			0x7ffd, 0x3, 0x23, 0x4, 0x24, 0x5, 0x25, 0x26,
			0x27, 0x6, 0x74, 0x75, 0x28, 0x29, 0x2a, 0x7,
			0x2b, 0x76, 0x2c, 0x8, 0x9, 0x2d, 0x77, 0x78,
			0x79, 0x7a, 0x7b, 0x7ffe, 0x7fc, 0x3ffd, 0x1ffd, 0xffffffc,
			0xfffe6, 0x3fffd2, 0xfffe7, 0xfffe8, 0x3fffd3, 0x3fffd4, 0x3fffd5, 0x7fffd9,
			0x3fffd6, 0x7fffda, 0x7fffdb, 0x7fffdc, 0x7fffdd, 0x7fffde, 0xffffeb, 0x7fffdf,
			0xffffec, 0xffffed, 0x3fffd7, 0x7fffe0, 0xffffee, 0x7fffe1, 0x7fffe2, 0x7fffe3,
			0x7fffe4, 0x1fffdc, 0x3fffd8, 0x7fffe5, 0x3fffd9, 0x7fffe6, 0x7fffe7, 0xffffef,
			0x3fffda, 0x1fffdd, 0xfffe9, 0x3fffdb, 0x3fffdc, 0x7fffe8, 0x7fffe9, 0x1fffde,
			0x7fffea, 0x3fffdd, 0x3fffde, 0xfffff0, 0x1fffdf, 0x3fffdf, 0x7fffeb, 0x7fffec,
			0x1fffe0, 0x1fffe1, 0x3fffe0, 0x1fffe2, 0x7fffed, 0x3fffe1, 0x7fffee, 0x7fffef,
			0xfffea, 0x3fffe2, 0x3fffe3, 0x3fffe4, 0x7ffff0, 0x3fffe5, 0x3fffe6, 0x7ffff1,
			0x3ffffe0, 0x3ffffe1, 0xfffeb, 0x7fff1, 0x3fffe7, 0x7ffff2, 0x3fffe8, 0x1ffffec,
			0x3ffffe2, 0x3ffffe3, 0x3ffffe4, 0x7ffffde, 0x7ffffdf, 0x3ffffe5, 0xfffff1, 0x1ffffed,
			0x7fff2, 0x1fffe3, 0x3ffffe6, 0x7ffffe0, 0x7ffffe1, 0x3ffffe7, 0x7ffffe2, 0xfffff2,
			0x1fffe4, 0x1fffe5, 0x3ffffe8, 0x3ffffe9, 0xffffffd, 0x7ffffe3, 0x7ffffe4, 0x7ffffe5,
			0xfffec, 0xfffff3, 0xfffed, 0x1fffe6, 0x3fffe9, 0x1fffe7, 0x1fffe8, 0x7ffff3,
			0x3fffea, 0x3fffeb, 0x1ffffee, 0x1ffffef, 0xfffff4, 0xfffff5, 0x3ffffea, 0x7ffff4,
			0x3ffffeb, 0x7ffffe6, 0x3ffffec, 0x3ffffed, 0x7ffffe7, 0x7ffffe8, 0x7ffffe9, 0x7ffffea,
			0x7ffffeb, 0xffffffe, 0x7ffffec, 0x7ffffed, 0x7ffffee, 0x7ffffef, 0x7fffff0, 0x3ffffee,
			0x3fffffff,
		};
		/// <summary>
		/// Bit widths for Codes, index by index. No width exceeds 30, which keeps the 64-bit
		/// accumulators in Encode and Decode from losing pending bits.
		/// </summary>
		private static readonly byte[] Lengths = {
			13, 23, 28, 28, 28, 28, 28, 28, 28, 24, 30, 28, 28, 30, 28, 28,
			28, 28, 28, 28, 28, 28, 30, 28, 28, 28, 28, 28, 28, 28, 28, 28,
			6, 10, 10, 12, 13, 6, 8, 11, 10, 10, 8, 11, 8, 6, 6, 6,
			5, 5, 5, 6, 6, 6, 6, 6, 6, 6, 7, 8, 15, 6, 12, 10,
			13, 6, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7,
			7, 7, 7, 7, 7, 7, 7, 7, 8, 7, 8, 13, 19, 13, 14, 6,
			15, 5, 6, 5, 6, 5, 6, 6, 6, 5, 7, 7, 6, 6, 6, 5,
			6, 7, 6, 5, 5, 6, 7, 7, 7, 7, 7, 15, 11, 14, 13, 28,
			20, 22, 20, 20, 22, 22, 22, 23, 22, 23, 23, 23, 23, 23, 24, 23,
			24, 24, 22, 23, 24, 23, 23, 23, 23, 21, 22, 23, 22, 23, 23, 24,
			22, 21, 20, 22, 22, 23, 23, 21, 23, 22, 22, 24, 21, 22, 23, 23,
			21, 21, 22, 21, 23, 22, 23, 23, 20, 22, 22, 22, 23, 22, 22, 23,
			26, 26, 20, 19, 22, 23, 22, 25, 26, 26, 26, 27, 27, 26, 24, 25,
			19, 21, 26, 27, 27, 26, 27, 24, 21, 21, 26, 26, 28, 27, 27, 27,
			20, 24, 20, 21, 22, 21, 21, 23, 22, 22, 25, 25, 24, 24, 26, 23,
			26, 27, 26, 26, 27, 27, 27, 27, 27, 28, 27, 27, 27, 27, 27, 26,
			30,
		};

		/// <summary>The Huffman encoding of the string's bytes (ISO-8859-1), padded with ones.</summary>
		public static byte[] Encode(string text) {
			MemoryStream output = new MemoryStream();
			// Only the low count bits of bits are still unwritten; higher bits are stale and are
			// cut off by the byte casts.
			ulong bits = 0;
			int count = 0;
			// A null string encodes to an empty array.
			foreach (char ch in text ?? "") {
				// Only the low eight bits of a char select its symbol, so a char above U+00FF is
				// coded as its low byte.
				int symbol = ch & 0xFF;
				bits = (bits << Lengths[symbol]) | Codes[symbol];
				count += Lengths[symbol];
				// Emits every whole byte at once. For example, a 5-bit code then a 6-bit code make
				// count 11, so the top 8 of those bits go out and 3 remain.
				while (count >= 8) {
					count -= 8;
					output.WriteByte((byte)(bits >> count));
				}
			}
			// The partial last byte is left-aligned and filled with ones, a prefix of EOS. For
			// example, count 3 with pending bits 101 gives 10111111.
			if (count > 0) output.WriteByte((byte)((bits << (8 - count)) | (0xFFu >> count)));
			return output.ToArray();
		}

		/// <summary>Decodes Huffman-coded bytes to a string (one char a byte).</summary>
		public static string Decode(byte[] data) {
			StringBuilder text = new StringBuilder();
			ulong bits = 0;
			int count = 0;
			// A null array decodes to an empty string.
			foreach (byte b in data ?? new byte[0]) {
				bits = (bits << 8) | b;
				count += 8;
				// After each input byte, decodes as many whole codes as the pending bits hold;
				// Match returning -1 means the next byte is needed.
				while (true) {
					int symbol = Match(bits, count);
					if (symbol < 0) break;
					// EOS inside the data is rejected rather than appended.
					if (symbol == 256) throw new ApiException(1, "COMPRESSION_ERROR: EOS in a Huffman-coded string.");
					text.Append((char)symbol);
					count -= Lengths[symbol];
					// Keeps only the count bits not yet consumed.
					bits &= count == 0 ? 0 : (1UL << count) - 1;
				}
			}
			// Leftover bits must number fewer than eight and all be ones. Three leftover bits 111
			// pass; 110, or eight leftover bits, throw.
			if (count > 7 || (count > 0 && bits != (1UL << count) - 1)) throw new ApiException(1, "COMPRESSION_ERROR: invalid Huffman padding.");
			return text.ToString();
		}

		/// <summary>
		/// Scans all symbols in order for one whose code equals the top Lengths[symbol] pending
		/// bits. The code is prefix-free, so at most one symbol matches.
		/// </summary>
		private static int Match(ulong bits, int count) {
			for (int symbol = 0; symbol < Codes.Length; symbol++) {
				int length = Lengths[symbol];
				if (length <= count && ((bits >> (count - length)) & ((1UL << length) - 1)) == Codes[symbol]) return symbol;
			}
			return -1;
		}
	}

	/// <summary>
	/// An HPACK header table: the 61 static entries, then the dynamic ones (newest first), evicted
	/// down to the size limit (each entry counts its name and value length plus 32).
	/// </summary>
	internal sealed class HeaderTable {
		/// <summary>
		/// The positions here are the wire indices 1 to 61 through GetEntry, so the order must not
		/// change.
		/// </summary>
		private static readonly HeaderField[] Static = {
			new HeaderField(":authority", ""),
			new HeaderField(":method", "GET"),
			new HeaderField(":method", "POST"),
			new HeaderField(":path", "/"),
			new HeaderField(":path", "/index.html"),
			new HeaderField(":scheme", "http"),
			new HeaderField(":scheme", "https"),
			new HeaderField(":status", "200"),
			new HeaderField(":status", "204"),
			new HeaderField(":status", "206"),
			new HeaderField(":status", "304"),
			new HeaderField(":status", "400"),
			new HeaderField(":status", "404"),
			new HeaderField(":status", "500"),
			new HeaderField("accept-charset", ""),
			new HeaderField("accept-encoding", "gzip, deflate"),
			new HeaderField("accept-language", ""),
			new HeaderField("accept-ranges", ""),
			new HeaderField("accept", ""),
			new HeaderField("access-control-allow-origin", ""),
			new HeaderField("age", ""),
			new HeaderField("allow", ""),
			new HeaderField("authorization", ""),
			new HeaderField("cache-control", ""),
			new HeaderField("content-disposition", ""),
			new HeaderField("content-encoding", ""),
			new HeaderField("content-language", ""),
			new HeaderField("content-length", ""),
			new HeaderField("content-location", ""),
			new HeaderField("content-range", ""),
			new HeaderField("content-type", ""),
			new HeaderField("cookie", ""),
			new HeaderField("date", ""),
			new HeaderField("etag", ""),
			new HeaderField("expect", ""),
			new HeaderField("expires", ""),
			new HeaderField("from", ""),
			new HeaderField("host", ""),
			new HeaderField("if-match", ""),
			new HeaderField("if-modified-since", ""),
			new HeaderField("if-none-match", ""),
			new HeaderField("if-range", ""),
			new HeaderField("if-unmodified-since", ""),
			new HeaderField("last-modified", ""),
			new HeaderField("link", ""),
			new HeaderField("location", ""),
			new HeaderField("max-forwards", ""),
			new HeaderField("proxy-authenticate", ""),
			new HeaderField("proxy-authorization", ""),
			new HeaderField("range", ""),
			new HeaderField("referer", ""),
			new HeaderField("refresh", ""),
			new HeaderField("retry-after", ""),
			new HeaderField("server", ""),
			new HeaderField("set-cookie", ""),
			new HeaderField("strict-transport-security", ""),
			new HeaderField("transfer-encoding", ""),
			new HeaderField("user-agent", ""),
			new HeaderField("vary", ""),
			new HeaderField("via", ""),
			new HeaderField("www-authenticate", ""),
		};
		/// <summary>
		/// The newest entry is at position 0, so index 62 is the newest and the largest valid index
		/// is the oldest.
		/// </summary>
		private readonly System.Collections.Generic.List<HeaderField> dynamic = new System.Collections.Generic.List<HeaderField>();
		/// <summary>
		/// Sum of EntrySize over dynamic, compared with maxSize (4096 until SetMaxSize) to decide
		/// evictions.
		/// </summary>
		private int size;
		private int maxSize = 4096;

		public HeaderTable() { }

		/// <summary>The entry at an index (1-based: static, then dynamic).</summary>
		public HeaderField GetEntry(int index) {
			// With two dynamic entries, index 62 gives dynamic[0] and 63 gives dynamic[1]; 0,
			// negative values or 64 throw ApiException code 1.
			if (index >= 1 && index <= Static.Length) return Static[index - 1];
			int position = index - Static.Length - 1;
			if (position >= 0 && position < dynamic.Count) return dynamic[position];
			throw new ApiException(1, "COMPRESSION_ERROR: header table index " + index + " is out of range.");
		}

		/// <summary>Empties the dynamic table.</summary>
		public void Clear() {
			dynamic.Clear();
			// Resetting size with the list keeps the byte count in step with the entries.
			size = 0;
		}

		/// <summary>Adds an entry at the front of the dynamic table.</summary>
		public void Add(string name, string value) {
			HeaderField field = new HeaderField(name, value);
			// Inserting at the front moves every older entry's index up by one.
			dynamic.Insert(0, field);
			size += EntrySize(field);
			// Reapplies the current limit. An entry bigger than the limit is added and then
			// evicted after all the others, leaving the table empty.
			SetMaxSize(maxSize);
		}

		/// <summary>Sets the size limit and evicts the oldest entries over it.</summary>
		public void SetMaxSize(int limit) {
			// A lower limit evicts at once and 0 empties the table; raising it keeps every entry.
			maxSize = limit;
			while (size > maxSize && dynamic.Count > 0) {
				// Evicts from the end, the oldest entry, subtracting its size before removal.
				size -= EntrySize(dynamic[dynamic.Count - 1]);
				dynamic.RemoveAt(dynamic.Count - 1);
			}
		}

		/// <summary>The index of an entry with this name and value, or -1.</summary>
		public int IndexOf(HeaderField field) {
			// Walks static indices before dynamic ones, so the smallest matching index wins: a
			// static match beats a dynamic one, and among dynamic entries the newest wins.
			for (int index = 1; index <= Static.Length + dynamic.Count; index++) {
				HeaderField entry = GetEntry(index);
				// Both b() and n() must be equal as strings.
				if (entry.b() == field.b() && entry.n() == field.n()) return index;
			}
			return -1;
		}

		/// <summary>The index of an entry with this name, or -1.</summary>
		public int IndexOfName(string name) {
			for (int index = 1; index <= Static.Length + dynamic.Count; index++) {
				// Same search order as IndexOf, comparing b() alone.
				if (GetEntry(index).b() == name) return index;
			}
			return -1;
		}

		/// <summary>
		/// Counts chars through Length plus 32; b() of 4 chars and n() of 5 chars cost 41.
		/// </summary>
		private static int EntrySize(HeaderField field) { return field.b().Length + field.n().Length + 32; }
	}

	/// <summary>Inflates a deflate stream fed in pieces (the content decoder's zlib body after its header).</summary>
	internal sealed class ZlibInflater {
		/// <summary>
		/// The DeflateStream's source: Position marks its next read, and the end is where Feed
		/// appends.
		/// </summary>
		private readonly MemoryStream input = new MemoryStream();
		/// <summary>
		/// DeflateStream reads raw deflate data only, so any zlib header must already be stripped
		/// before feeding.
		/// </summary>
		private readonly DeflateStream inflater;
		private int lastRead;

		public ZlibInflater() { inflater = new DeflateStream(input, CompressionMode.Decompress); }

		/// <summary>Adds compressed bytes.</summary>
		public void Feed(byte[] data, int offset, int count) {
			// Saves the read position, appends at the end and restores it, so the new bytes follow
			// the unread ones and none are skipped.
			long position = input.Position;
			input.Seek(0, SeekOrigin.End);
			input.Write(data, offset, count);
			input.Position = position;
			// After a nonzero Feed, GetLastRead reports more may follow until a Read returns 0.
			lastRead = count;
		}

		/// <summary>Reads inflated bytes; 0 when the input so far is used up.</summary>
		public int Read(byte[] buffer, int offset, int count) {
			// Returns 0 once the DeflateStream finds no more usable input.
			lastRead = inflater.Read(buffer, offset, count);
			return lastRead;
		}

		/// <summary>More inflated bytes may follow (the last read was not empty).</summary>
		public int GetLastRead() { return lastRead; }
	}

	/// <summary>The connection under a blocking body stream: sends data (option 1 text, 2 body) and pumps its events.</summary>
	internal interface IConnection {
		void d(byte[] data, int offset, int count, int option);
		void GG();
	}
}
