using System;
using System.Collections.Generic;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// An HTTP/3 frame (RFC 9114, section 7): type and length as variable-length integers, then the payload.
	/// dc reads the next whole frame of a stream's buffer (null while it is incomplete) and drops its bytes from
	/// the buffer; dm writes the frame.
	/// </summary>
	internal class Http3Frame {
		protected long frameType;
		protected byte[] payload = new byte[0];

		protected Http3Frame(long type) { frameType = type; }

		protected virtual byte[] GetPayload() { return payload; }
		protected virtual void SetPayload(byte[] data) { payload = data; }

		public void dm(PacketBuffer2 output) {
			byte[] data = GetPayload();
			output.WriteVarInt(frameType);
			output.WriteVarInt(data.Length);
			output.Write(data);
		}

		public static Http3Frame dc(PacketBuffer2 buffer) {
			int start = buffer.GetPosition();
			try {
				long type = buffer.ReadVarInt();
				long length = buffer.ReadVarInt();
				if (length > buffer.GetRemaining()) {
					buffer.SetPosition(start);
					return null;
				}
				byte[] data = buffer.ReadBytes((int)length);
				Http3Frame frame;
				switch (type) {
					case 0x0: frame = new Http3Connection.DataFrame(); break;
					case 0x1: frame = new Http3Connection.HeadersFrame(); break;
					case 0x4: frame = new Http3Connection.SettingsFrame(); break;
					case 0x5: frame = new Http3Connection.PushPromiseFrame(); break;
					case 0xD: frame = new MaxPushIdFrame(); break;
					default: frame = new Http3Frame(type); break;
				}
				frame.SetPayload(data);
				QpackContext.Compact(buffer);
				return frame;
			}
			catch (ApiException) {
				// The type or length varint is cut off.
				buffer.SetPosition(start);
				return null;
			}
		}

		public override string ToString() { return "Frame(type: 0x" + frameType.ToString("x") + ", length: " + GetPayload().Length + ")"; }
	}

	/// <summary>MAX_PUSH_ID: the largest push id the server may use.</summary>
	internal sealed class MaxPushIdFrame : Http3Frame {
		private long pushId;
		public MaxPushIdFrame() : base(0xD) { }
		public void H(long value) { pushId = value; }
		protected override byte[] GetPayload() { PacketBuffer2 b = new PacketBuffer2(); b.WriteVarInt(pushId); return b.ToArray(); }
		protected override void SetPayload(byte[] data) { pushId = new PacketBuffer2(data).ReadVarInt(); }
		public override string ToString() { return "MAX_PUSH_ID(" + pushId + ")"; }
	}

	internal sealed partial class Http3Connection {
		// The HTTP/3 frames that share their names with the HTTP/2 frames of gzip.cs.
		/// <summary>DATA: body bytes (S sets, p gives).</summary>
		internal sealed class DataFrame : Http3Frame {
			public DataFrame() : base(0x0) { }
			public void S(byte[] data) { payload = data; }
			public byte[] p() { return payload; }
			public override string ToString() { return "DATA(length: " + payload.Length + ")"; }
		}

		/// <summary>HEADERS: a QPACK field section (v).</summary>
		internal sealed class HeadersFrame : Http3Frame {
			public HeadersFrame() : base(0x1) { }
			public void v(byte[] block) { payload = block; }
			public byte[] v() { return payload; }
			public override string ToString() { return "HEADERS(length: " + payload.Length + ")"; }
		}

		/// <summary>SETTINGS: QPACK_MAX_TABLE_CAPACITY (v, r) and QPACK_BLOCKED_STREAMS (e, p).</summary>
		internal sealed class SettingsFrame : Http3Frame {
			private readonly SortedDictionary<long, long> values = new SortedDictionary<long, long>();
			public SettingsFrame() : base(0x4) { }
			public void v(long capacity) { values[0x01] = capacity; }
			public long v() { return r(); }
			public void e(long blockedStreams) { values[0x07] = blockedStreams; }
			public long r() { long value; return values.TryGetValue(0x01, out value) ? value : 0; }
			public long p() { long value; return values.TryGetValue(0x07, out value) ? value : 0; }
			protected override byte[] GetPayload() {
				PacketBuffer2 b = new PacketBuffer2();
				foreach (KeyValuePair<long, long> entry in values) { b.WriteVarInt(entry.Key); b.WriteVarInt(entry.Value); }
				return b.ToArray();
			}
			protected override void SetPayload(byte[] data) {
				PacketBuffer2 b = new PacketBuffer2(data);
				while (b.GetRemaining() > 0) { long id = b.ReadVarInt(); values[id] = b.ReadVarInt(); }
			}
			public override string ToString() {
				StringBuilder text = new StringBuilder("SETTINGS(");
				foreach (KeyValuePair<long, long> entry in values) text.Append("0x" + entry.Key.ToString("x") + "=" + entry.Value + " ");
				return text.ToString().TrimEnd() + ")";
			}
		}

		/// <summary>PUSH_PROMISE: the push id and the promised request's field section (b).</summary>
		internal sealed class PushPromiseFrame : Http3Frame {
			private long pushId;
			private byte[] block = new byte[0];
			public PushPromiseFrame() : base(0x5) { }
			public byte[] b() { return block; }
			protected override byte[] GetPayload() { PacketBuffer2 b = new PacketBuffer2(); b.WriteVarInt(pushId); b.Write(block); return b.ToArray(); }
			protected override void SetPayload(byte[] data) { PacketBuffer2 b = new PacketBuffer2(data); pushId = b.ReadVarInt(); block = b.ReadRest(); }
			public override string ToString() { return "PUSH_PROMISE(push id: " + pushId + ", length: " + block.Length + ")"; }
		}
	}

	/// <summary>
	/// QPACK (RFC 9204): the field sections of the HTTP/3 session. This side encodes with the static table and
	/// literals only (no encoder instructions); it decodes the peer's sections with the static table and the
	/// dynamic table that the peer's encoder stream builds, and acknowledges them on the decoder stream.
	/// </summary>
	internal sealed class QpackContext {
		private readonly Http3Connection session;
		private readonly List<KeyValuePair<string, string>> dynamicTable = new List<KeyValuePair<string, string>>();
		private long insertCount;
		private long reportedInsertCount;
		private long tableSize;
		private long capacity;
		private long maxCapacity;
		private long peerCapacity, peerBlockedStreams;
		private readonly List<long> blockedStreams = new List<long>();

		public QpackContext(Http3Connection session) { this.session = session; }

		/// <summary>The table limits: this side's decoder limits (decoder true) or the peer's (from its SETTINGS).</summary>
		public void v(bool decoder, long maxTableCapacity, long blockedStreams) {
			if (decoder) maxCapacity = maxTableCapacity;
			else { peerCapacity = maxTableCapacity; peerBlockedStreams = blockedStreams; }
		}

		// ---- encoding ----
		/// <summary>Encodes name/value pairs into a field section (headerBlock); no encoder instructions.</summary>
		public void g(ObjectList2 headers, ByteReader encoderInstructions, ByteReader headerBlock) {
			headerBlock.WriteUInt8(0);
			headerBlock.WriteUInt8(0);
			for (int i = 0; i + 1 < headers.Count; i += 2) {
				string name = ((string)headers[i]).ToLowerInvariant();
				string value = (string)headers[i + 1];
				int exact = -1, nameOnly = -1;
				for (int k = 0; k < StaticTable.Length / 2; k++) {
					if (StaticTable[2 * k] != name) continue;
					if (nameOnly < 0) nameOnly = k;
					if (StaticTable[2 * k + 1] == value) { exact = k; break; }
				}
				if (exact >= 0) {
					WriteInteger(headerBlock, 0xC0, 6, exact);
				}
				else if (nameOnly >= 0) {
					WriteInteger(headerBlock, 0x50, 4, nameOnly);
					WriteString(headerBlock, 0, 7, value);
				}
				else {
					byte[] nameBytes = Encoding.UTF8.GetBytes(name);
					WriteInteger(headerBlock, 0x20, 3, nameBytes.Length);
					headerBlock.Write(nameBytes);
					WriteString(headerBlock, 0, 7, value);
				}
			}
		}

		// ---- decoding ----
		/// <summary>The peer's encoder stream: table instructions; Insert Count Increment goes to decoderInstructions.</summary>
		public void C(PacketBuffer2 encoderStream, ByteReader decoderInstructions) {
			long before = insertCount;
			while (encoderStream.GetRemaining() > 0) {
				int start = encoderStream.GetPosition();
				try {
					int first = encoderStream.GetByteAt(start);
					if ((first & 0x80) != 0) {
						bool isStatic = (first & 0x40) != 0;
						long index = ReadInteger(encoderStream, 6);
						string value = ReadString(encoderStream, 7);
						string name = isStatic ? StaticTable[2 * index] : Relative(index).Key;
						Insert(name, value);
					}
					else if ((first & 0x40) != 0) {
						string name = ReadString(encoderStream, 5);
						string value = ReadString(encoderStream, 7);
						Insert(name, value);
					}
					else if ((first & 0x20) != 0) {
						capacity = ReadInteger(encoderStream, 5);
						if (capacity > maxCapacity) throw new ApiException(0x201, "QPACK_ENCODER_STREAM_ERROR: table capacity " + capacity + " over " + maxCapacity + ".");
						Evict(0);
					}
					else {
						KeyValuePair<string, string> entry = Relative(ReadInteger(encoderStream, 5));
						Insert(entry.Key, entry.Value);
					}
				}
				catch (ApiException ex) {
					// -1: the instruction is cut off; the rest comes with the next data.
					if (ex.GetCode() != -1) throw;
					encoderStream.SetPosition(start);
					break;
				}
			}
			Compact(encoderStream);
			if (insertCount > before) {
				// The streams waiting for these entries go on first (their Section Acknowledgments go out first).
				foreach (long streamId in blockedStreams.ToArray()) {
					blockedStreams.Remove(streamId);
					AsyncHelper.RunSync(session.ProcessStreamDataAsync(streamId, CharsetHolder.Empty, 0, 0));
				}
				if (insertCount > reportedInsertCount) WriteInteger(decoderInstructions, 0x00, 6, insertCount - reportedInsertCount);
				reportedInsertCount = insertCount;
			}
		}

		/// <summary>True when the next frame in a request stream's buffer is a whole HEADERS frame whose field section
		/// refers to table entries not received yet (RFC 9204 2.1.2); the stream is taken up again when they come.</summary>
		public bool IsBlocked(PacketBuffer2 buffer, long streamId) {
			int start = buffer.GetPosition();
			try {
				if (buffer.ReadVarInt() != 0x1) return false;
				long length = buffer.ReadVarInt();
				if (length < 1 || length > buffer.GetRemaining()) return false;
				if (RequiredInsertCount(ReadInteger(buffer, 8)) <= insertCount) return false;
				if (!blockedStreams.Contains(streamId)) blockedStreams.Add(streamId);
				return true;
			}
			catch (ApiException ex) {
				if (ex.GetCode() != -1) throw;
				return false;
			}
			finally {
				buffer.SetPosition(start);
			}
		}

		private long RequiredInsertCount(long encodedInsertCount) {
			if (encodedInsertCount == 0) return 0;
			long maxEntries = maxCapacity / 32;
			long fullRange = 2 * maxEntries;
			long maxValue = insertCount + maxEntries;
			long maxWrapped = (maxValue / fullRange) * fullRange;
			long required = maxWrapped + encodedInsertCount - 1;
			if (required > maxValue) required -= fullRange;
			return required;
		}

		/// <summary>The peer's decoder stream: acknowledgements of what this side encoded (no dynamic entries are used, so they are read and dropped).</summary>
		public void C(PacketBuffer2 decoderStream) {
			while (decoderStream.GetRemaining() > 0) {
				int start = decoderStream.GetPosition();
				try {
					int first = decoderStream.GetByteAt(start);
					ReadInteger(decoderStream, (first & 0x80) != 0 ? 7 : 6);
				}
				catch (ApiException ex) {
					if (ex.GetCode() != -1) throw;
					decoderStream.SetPosition(start);
					break;
				}
			}
			Compact(decoderStream);
		}

		/// <summary>Decodes a field section into name/value pairs; a section that used the dynamic table is acknowledged.</summary>
		public void C(byte[] block, ObjectList2 headers, long streamId, ByteReader decoderInstructions) {
			PacketBuffer2 input = new PacketBuffer2(block);
			long requiredInsertCount = RequiredInsertCount(ReadInteger(input, 8));
			if (requiredInsertCount > insertCount) throw new ApiException(0x200, "QPACK: the field section of stream " + streamId + " needs table entries not yet received.");
			bool negative = (input.GetByteAt(input.GetPosition()) & 0x80) != 0;
			long deltaBase = ReadInteger(input, 7);
			long baseIndex = negative ? requiredInsertCount - deltaBase - 1 : requiredInsertCount + deltaBase;
			while (input.GetRemaining() > 0) {
				int first = input.GetByteAt(input.GetPosition());
				if ((first & 0x80) != 0) {
					bool isStatic = (first & 0x40) != 0;
					long index = ReadInteger(input, 6);
					if (isStatic) Add(headers, StaticTable[2 * index], StaticTable[2 * index + 1]);
					else { KeyValuePair<string, string> entry = Absolute(baseIndex - 1 - index); Add(headers, entry.Key, entry.Value); }
				}
				else if ((first & 0x40) != 0) {
					bool isStatic = (first & 0x10) != 0;
					long index = ReadInteger(input, 4);
					string name = isStatic ? StaticTable[2 * index] : Absolute(baseIndex - 1 - index).Key;
					Add(headers, name, ReadString(input, 7));
				}
				else if ((first & 0x20) != 0) {
					string name = ReadString(input, 3);
					Add(headers, name, ReadString(input, 7));
				}
				else if ((first & 0x10) != 0) {
					KeyValuePair<string, string> entry = Absolute(baseIndex + ReadInteger(input, 4));
					Add(headers, entry.Key, entry.Value);
				}
				else {
					long index = ReadInteger(input, 3);
					string name = Absolute(baseIndex + index).Key;
					Add(headers, name, ReadString(input, 7));
				}
			}
			if (requiredInsertCount > 0) {
				WriteInteger(decoderInstructions, 0x80, 7, streamId);
				// The acknowledgment tells the peer these entries came: the next Insert Count Increment counts from here.
				if (requiredInsertCount > reportedInsertCount) reportedInsertCount = requiredInsertCount;
			}
		}

		private static void Add(ObjectList2 headers, string name, string value) { headers.Add(name); headers.Add(value); }

		private void Insert(string name, string value) {
			long size = 32 + Encoding.UTF8.GetByteCount(name) + Encoding.UTF8.GetByteCount(value);
			if (size > capacity) throw new ApiException(0x201, "QPACK_ENCODER_STREAM_ERROR: entry larger than the table.");
			Evict(size);
			dynamicTable.Add(new KeyValuePair<string, string>(name, value));
			tableSize += size;
			insertCount++;
		}

		private void Evict(long room) {
			while (dynamicTable.Count > 0 && tableSize + room > capacity) {
				KeyValuePair<string, string> oldest = dynamicTable[0];
				tableSize -= 32 + Encoding.UTF8.GetByteCount(oldest.Key) + Encoding.UTF8.GetByteCount(oldest.Value);
				dynamicTable.RemoveAt(0);
			}
		}

		/// <summary>An entry by absolute index (0 the first ever inserted).</summary>
		private KeyValuePair<string, string> Absolute(long index) {
			long dropped = insertCount - dynamicTable.Count;
			if (index < dropped || index >= insertCount) throw new ApiException(0x200, "QPACK: invalid dynamic table index " + index + ".");
			return dynamicTable[(int)(index - dropped)];
		}
		/// <summary>An entry by relative index of an encoder instruction (0 the newest).</summary>
		private KeyValuePair<string, string> Relative(long index) { return Absolute(insertCount - 1 - index); }

		// ---- primitives (RFC 7541 5.1, 5.2) ----
		private static void WriteInteger(ByteReader output, int flags, int prefixBits, long value) {
			int max = (1 << prefixBits) - 1;
			if (value < max) { output.WriteUInt8(flags | (int)value); return; }
			output.WriteUInt8(flags | max);
			value -= max;
			while (value >= 128) { output.WriteUInt8((int)(value % 128 + 128)); value /= 128; }
			output.WriteUInt8((int)value);
		}

		private static long ReadInteger(PacketBuffer2 input, int prefixBits) {
			int max = (1 << prefixBits) - 1;
			long value = input.ReadUInt8() & max;
			if (value < max) return value;
			int shift = 0;
			int b;
			do {
				b = input.ReadUInt8();
				value += (long)(b & 127) << shift;
				shift += 7;
			} while ((b & 128) != 0);
			return value;
		}

		private static void WriteString(ByteReader output, int flags, int prefixBits, string value) {
			byte[] data = Encoding.UTF8.GetBytes(value ?? "");
			WriteInteger(output, flags, prefixBits, data.Length);
			output.Write(data);
		}

		private static string ReadString(PacketBuffer2 input, int prefixBits) {
			bool huffman = (input.GetByteAt(input.GetPosition()) & (1 << prefixBits)) != 0;
			int length = (int)ReadInteger(input, prefixBits);
			byte[] data = input.ReadBytes(length);
			return huffman ? HuffmanCoder.Decode(data) : Encoding.UTF8.GetString(data);
		}

		/// <summary>Drops the bytes read so far from a stream buffer; the rest waits for more data.</summary>
		internal static void Compact(PacketBuffer2 buffer) {
			byte[] rest = buffer.CopyFrom(buffer.GetPosition());
			buffer.ResetBuffer();
			buffer.Write(rest);
			buffer.Rewind();
		}

		/// <summary>The QPACK static table (RFC 9204, appendix A): names and values.</summary>
		private static readonly string[] StaticTable = {
			":authority", "", ":path", "/", "age", "0", "content-disposition", "", "content-length", "0", "cookie", "",
			"date", "", "etag", "", "if-modified-since", "", "if-none-match", "", "last-modified", "", "link", "",
			"location", "", "referer", "", "set-cookie", "", ":method", "CONNECT", ":method", "DELETE", ":method", "GET",
			":method", "HEAD", ":method", "OPTIONS", ":method", "POST", ":method", "PUT", ":scheme", "http", ":scheme", "https",
			":status", "103", ":status", "200", ":status", "304", ":status", "404", ":status", "503", "accept", "*/*",
			"accept", "application/dns-message", "accept-encoding", "gzip, deflate, br", "accept-ranges", "bytes",
			"access-control-allow-headers", "cache-control", "access-control-allow-headers", "content-type",
			"access-control-allow-origin", "*", "cache-control", "max-age=0", "cache-control", "max-age=2592000",
			"cache-control", "max-age=604800", "cache-control", "no-cache", "cache-control", "no-store",
			"cache-control", "public, max-age=31536000", "content-encoding", "br", "content-encoding", "gzip",
			"content-type", "application/dns-message", "content-type", "application/javascript", "content-type", "application/json",
			"content-type", "application/x-www-form-urlencoded", "content-type", "image/gif", "content-type", "image/jpeg",
			"content-type", "image/png", "content-type", "text/css", "content-type", "text/html; charset=utf-8",
			"content-type", "text/plain", "content-type", "text/plain;charset=utf-8", "range", "bytes=0-",
			"strict-transport-security", "max-age=31536000", "strict-transport-security", "max-age=31536000; includesubdomains",
			"strict-transport-security", "max-age=31536000; includesubdomains; preload", "vary", "accept-encoding", "vary", "origin",
			"x-content-type-options", "nosniff", "x-xss-protection", "1; mode=block", ":status", "100", ":status", "204",
			":status", "206", ":status", "302", ":status", "400", ":status", "403", ":status", "421", ":status", "425",
			":status", "500", "accept-language", "", "access-control-allow-credentials", "FALSE",
			"access-control-allow-credentials", "TRUE", "access-control-allow-headers", "*", "access-control-allow-methods", "get",
			"access-control-allow-methods", "get, post, options", "access-control-allow-methods", "options",
			"access-control-expose-headers", "content-length", "access-control-request-headers", "content-type",
			"access-control-request-method", "get", "access-control-request-method", "post", "alt-svc", "clear",
			"authorization", "", "content-security-policy", "script-src 'none'; object-src 'none'; base-uri 'none'",
			"early-data", "1", "expect-ct", "", "forwarded", "", "if-range", "", "origin", "", "purpose", "prefetch", "server", "",
			"timing-allow-origin", "*", "upgrade-insecure-requests", "1", "user-agent", "", "x-forwarded-for", "",
			"x-frame-options", "deny", "x-frame-options", "sameorigin"
		};
	}
}
