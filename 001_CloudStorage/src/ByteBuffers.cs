/*
 * Provides growable byte buffers that keep an array plus a count of bytes in use. ByteArrayBuilder
 * doubles its array when an append outgrows it, and ByteBuffer2 and ByteBuffer extend it with
 * UTF-8 text appends and copy-out getters. ByteBuffer3 repeats the same growth logic on its own
 * fields and overrides Write, WriteByte and Length so data written through it is collected. Reads
 * copy out [0, count), except GetBuffer, which hands out the live array. Reset and Clear only set
 * the count to zero, so the grown capacity is kept.
 */
using System;
using System.IO;
using System.Text;

namespace CloudStorage {
	/// <summary>A growable byte array; the base of the families' byte buffers (data in [0, Count)).</summary>
	internal class ByteArrayBuilder {
		protected byte[] data;
		/// <summary>
		/// data.Length is the capacity; bytes at or after count are leftovers and not part of the
		/// content.
		/// </summary>
		protected int count;

		public ByteArrayBuilder() : this(256) { }
		/// <summary>
		/// Capacity is at least 16, so 0 or a negative value still gives a 16-byte array.
		/// </summary>
		public ByteArrayBuilder(int capacity) { data = new byte[Math.Max(16, capacity)]; }

		protected void Ensure(int size) {
			if (size <= data.Length) return;
			// Growth at least doubles: with capacity 16 and count 10, appending 10 bytes needs 20
			// and allocates max(20, 32) = 32, while appending 100 needs 110 and allocates 110.
			byte[] bigger = new byte[Math.Max(size, data.Length * 2)];
			Buffer.BlockCopy(data, 0, bigger, 0, count);
			data = bigger;
		}
		public void Append(byte[] bytes, int offset, int length) {
			// A null array or a length of zero or less is ignored; a bad offset is not checked
			// here, and BlockCopy throws for it.
			if (bytes == null || length <= 0) return;
			Ensure(count + length);
			Buffer.BlockCopy(bytes, offset, data, count, length);
			count += length;
		}
		public void Append(byte[] bytes) { if (bytes != null) Append(bytes, 0, bytes.Length); }
		public void AppendByte(byte b) { Ensure(count + 1); data[count++] = b; }
		/// <summary>
		/// Replaces the content, copying no more than bytes.Length bytes even when length is
		/// larger.
		/// </summary>
		public void SetBytes(byte[] bytes, int length) { count = 0; if (bytes != null) Append(bytes, 0, Math.Min(length, bytes.Length)); }
		public void ClearBytes() { count = 0; }
		public byte[] Copy() { byte[] r = new byte[count]; Buffer.BlockCopy(data, 0, r, 0, count); return r; }
		public byte[] CopyFrom(int offset) {
			// The offset is clamped to [0, count], so an offset of 15 on 10 bytes gives an empty
			// array and a negative offset copies everything.
			offset = Math.Max(0, Math.Min(offset, count));
			byte[] r = new byte[count - offset]; Buffer.BlockCopy(data, offset, r, 0, r.Length); return r;
		}
		/// <summary>Drops the first n bytes.</summary>
		public void RemoveStart(int n) {
			n = Math.Max(0, Math.Min(n, count));
			// BlockCopy handles the overlap within one array; with count 10 and n 3, the last 7
			// bytes move to the front.
			Buffer.BlockCopy(data, n, data, 0, count - n);
			count -= n;
		}
	}

	/// <summary>The async family's request/response body buffer of the service clients.</summary>
	internal sealed class ByteBuffer2 : ByteArrayBuilder {
		public ByteBuffer2() { }

		public byte[] GetBytes() { return Copy(); }
		/// <summary>The buffer's own array (valid up to GetLength()).</summary>
		public byte[] GetBuffer() { return data; }
		public int GetLength() { return count; }
		public int Size() { return count; }
		/// <summary>
		/// Null text appends nothing.
		/// </summary>
		public void Append(string text) { Append(Encoding.UTF8.GetBytes(text ?? "")); }
		public void SetText(string text) { count = 0; Append(text); }
		public void Load(byte[] bytes) { SetBytes(bytes, bytes == null ? 0 : bytes.Length); }
		public void Append(byte[] bytes, int length) { Append(bytes, 0, length); }
		/// <summary>Makes the buffer length bytes long (zeroed), to be filled in place through GetBuffer().</summary>
		public void SetZeroed(int length) { count = 0; Ensure(length); Array.Clear(data, 0, length); count = length; }
		public void Reset() { count = 0; }
	}

	/// <summary>The async family's byte buffer of the codec, gzip and HTTP code; also a stream that collects what is
	/// written to it (the gzip compressor's and the transfer cipher's output).</summary>
	internal sealed class ByteBuffer3 : IAuthMethod {
		private byte[] data;
		private int count;

		public ByteBuffer3() : this(256) { }
		public ByteBuffer3(int capacity) { data = new byte[Math.Max(16, capacity)]; }

		private void Ensure(int size) {
			if (size <= data.Length) return;
			byte[] bigger = new byte[Math.Max(size, data.Length * 2)];
			Buffer.BlockCopy(data, 0, bigger, 0, count);
			data = bigger;
		}
		public void Append(byte[] bytes, int offset, int length) {
			if (bytes == null || length <= 0) return;
			Ensure(count + length);
			Buffer.BlockCopy(bytes, offset, data, count, length);
			count += length;
		}
		public void Append(byte[] bytes) { if (bytes != null) Append(bytes, 0, bytes.Length); }
		public void AppendByte(byte b) { Ensure(count + 1); data[count++] = b; }
		private byte[] Copy() { byte[] r = new byte[count]; Buffer.BlockCopy(data, 0, r, 0, count); return r; }
		private byte[] CopyFrom(int offset) {
			offset = Math.Max(0, Math.Min(offset, count));
			byte[] r = new byte[count - offset]; Buffer.BlockCopy(data, offset, r, 0, r.Length); return r;
		}
		/// <summary>
		/// Writes through the stream interface land in the same buffer as Append, and Length
		/// reports the count.
		/// </summary>
		public override void Write(byte[] buffer, int offset, int length) { Append(buffer, offset, length); }
		public override void WriteByte(byte value) { AppendByte(value); }
		public override long Length { get { return count; } }

		/// <summary>
		/// The Put methods return the buffer itself so calls can be chained.
		/// </summary>
		public ByteBuffer3 Put(byte[] bytes, int offset, int length) { Append(bytes, offset, length); return this; }
		public ByteBuffer3 Put(byte[] bytes) { Append(bytes); return this; }
		public ByteBuffer3 PutAll(byte[] bytes) { Append(bytes); return this; }
		public void Reset() { count = 0; }
		/// <summary>Makes room for at least capacity bytes.</summary>
		public void EnsureCapacity(int capacity) { Ensure(capacity); }
		/// <summary>
		/// The cast keeps only the low 8 bits, so 0x1FF is stored as 0xFF.
		/// </summary>
		public void AppendLowByte(int b) { AppendByte((byte)b); }
		public int GetCount() { return count; }
		/// <summary>
		/// The index is checked only against the array, not against count, so indexes between count
		/// and capacity return leftover bytes.
		/// </summary>
		public byte GetByteAt(int index) { return data[index]; }
		public byte[] ToArray() { return Copy(); }
		public byte[] ToArrayFrom(int offset) { return CopyFrom(offset); }
		/// <summary>The bytes as chars one for one.</summary>
		public string ToRawString() { return TextFormat.Raw(data, 0, count); }

		/// <summary>True when data starts with prefix.</summary>
		public static bool StartsWith(byte[] data, byte[] prefix) {
			if (data == null || prefix == null || data.Length < prefix.Length) return false;
			for (int i = 0; i < prefix.Length; i++) if (data[i] != prefix[i]) return false;
			return true;
		}
		/// <summary>The first index of pattern in data, or -1.</summary>
		public static int IndexOf(byte[] data, byte[] pattern) {
			if (data == null || pattern == null) return -1;
			// An empty pattern matches at index 0; a pattern longer than data finds nothing.
			for (int i = 0; i + pattern.Length <= data.Length; i++) {
				int k = 0;
				while (k < pattern.Length && data[i + k] == pattern[k]) k++;
				if (k == pattern.Length) return i;
			}
			return -1;
		}
		public static bool BytesEqual(byte[] a, byte[] b) {
			// Two nulls are equal; exactly one null is unequal.
			if (a == null || b == null) return a == b;
			if (a.Length != b.Length) return false;
			for (int i = 0; i < a.Length; i++) if (a[i] != b[i]) return false;
			return true;
		}
	}

	/// <summary>The sync family's byte buffer (request bodies).</summary>
	internal sealed class ByteBuffer : ByteArrayBuilder {
		public ByteBuffer() { }

		public void Append(string text) { Append(Encoding.UTF8.GetBytes(text ?? "")); }
		/// <summary>
		/// The number is written as decimal text, so 1234 appends four bytes.
		/// </summary>
		public void AppendNumber(long value) { Append(value.ToString()); }
		public void Set(byte[] bytes) { SetBytes(bytes, bytes == null ? 0 : bytes.Length); }
		public void SetData(byte[] bytes) { Set(bytes); }
		/// <summary>
		/// Replaces the content, unlike Append, which adds to it.
		/// </summary>
		public void SetText(string text) { count = 0; Append(text); }
		public void Clear() { count = 0; }
		public int Length() { return count; }
		/// <summary>
		/// Both getters return copies, so changing the result leaves the buffer alone.
		/// </summary>
		public byte[] ToArray() { return Copy(); }
		public byte[] GetData() { return Copy(); }
	}
}
