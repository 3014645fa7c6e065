using System;
using System.Security.Cryptography;

namespace CloudStorage {
	/// <summary>
	/// A byte buffer read and written in network (big-endian) order, as TLS, HTTP/2 and QUIC frame it: writes go
	/// to the end, reads advance a read position. Base of PacketBuffer2.
	/// </summary>
	internal class ByteReader {
		protected byte[] buf;
		protected int fnu;   // bytes held
		protected int fnw;   // read position

		public ByteReader() { buf = new byte[0]; }
		/// <summary>An empty buffer with room for capacity bytes.</summary>
		public ByteReader(int capacity) { buf = new byte[capacity]; }
		public ByteReader(byte[] data) { SetBuffer(data); }
		/// <summary>Reads a copy of data[offset, offset+count).</summary>
		public ByteReader(byte[] data, int offset, int count) { SetBuffer(StringUtil2.Copy(data, offset, count)); }

		// ---- buffer ----
		public void SetBuffer(byte[] data) { buf = data ?? new byte[0]; fnu = buf.Length; fnw = 0; }
		public virtual void ResetBuffer() { fnu = 0; fnw = 0; }
		public int GetLength() { return fnu; }
		/// <summary>The buffer's own array (valid up to GetLength()).</summary>
		public byte[] GetArray() { return buf; }
		public byte[] ToArray() { return Slice(0, fnu); }
		public byte GetByteAt(int index) { return buf[index]; }
		/// <summary>The 16-bit number at position, without moving.</summary>
		public int GetUInt16At(int position) { return buf[position] << 8 | buf[position + 1]; }
		/// <summary>Goes back to reading from the start.</summary>
		public void Rewind() { fnw = 0; }
		public byte[] CopyFrom(int offset) { return Slice(offset, fnu - offset); }
		public byte[] CopyRange(int start, int length) { return Slice(start, length); }
		private byte[] Slice(int start, int length) {
			if (start < 0 || length < 0 || start + length > fnu) throw new ApiException(-1, "Read past the end of the buffer.");
			byte[] r = new byte[length]; Buffer.BlockCopy(buf, start, r, 0, length); return r;
		}

		// ---- read ----
		public int GetRemaining() { return fnu - fnw; }
		public int GetPosition() { return fnw; }
		public void SetPosition(int position) { fnw = position; }
		private void Need(int n) { if (n < 0 || fnw + n > fnu) throw new ApiException(-1, "Read past the end of the buffer."); }
		public byte ReadUInt8() { Need(1); return buf[fnw++]; }
		public int ReadByte() { return ReadUInt8(); }
		/// <summary>Reads a 16-bit number (signed, as the protocol code masks it where it matters).</summary>
		public short ReadInt16() { Need(2); int r = buf[fnw] << 8 | buf[fnw + 1]; fnw += 2; return (short)r; }
		public int ReadUInt16() { return ReadInt16() & 0xFFFF; }
		public int ReadUInt24() { Need(3); int r = buf[fnw] << 16 | buf[fnw + 1] << 8 | buf[fnw + 2]; fnw += 3; return r; }
		public int ReadInt32() { return (int)ReadBigEndian(4); }
		/// <summary>Skips count bytes.</summary>
		public void Skip(int count) { Need(count); fnw += count; }
		/// <summary>Reads an n-byte big-endian number.</summary>
		public long ReadBigEndian(int count) { Need(count); long r = 0; for (int i = 0; i < count; i++) r = r << 8 | buf[fnw++]; return r; }
		public byte[] ReadBytes(int count) { Need(count); byte[] r = Slice(fnw, count); fnw += count; return r; }
		/// <summary>Reads the rest of the buffer.</summary>
		public byte[] ReadRest() { return ReadBytes(fnu - fnw); }
		/// <summary>The 24-bit number at position, without moving.</summary>
		public int GetUInt24At(int position) { return buf[position] << 16 | buf[position + 1] << 8 | buf[position + 2]; }

		// ---- write ----
		private void Grow(int n) {
			if (fnu + n <= buf.Length) return;
			// Grows to exactly what is written, so that GetArray() of a buffer that was only written holds just its bytes.
			byte[] bigger = new byte[fnu + n];
			Buffer.BlockCopy(buf, 0, bigger, 0, fnu);
			buf = bigger;
		}
		private void Put(long value, int count) { Grow(count); for (int i = count - 1; i >= 0; i--) buf[fnu++] = (byte)(value >> (i * 8)); }
		public void WriteByte(byte value) { Put(value, 1); }
		public void WriteUInt8(int value) { Put(value, 1); }
		public void WriteUInt16(int value) { Put(value, 2); }
		public void WriteInt16(short value) { Put(value, 2); }
		public void WriteUInt24(int value) { Put(value, 3); }
		public void WriteInt32(int value) { Put(value, 4); }
		public void WriteUInt32(long value) { Put(value, 4); }
		public void WriteUInt64(long value) { Put(value, 8); }
		public void Write(byte[] data) { if (data != null) Write(data, 0, data.Length); }
		public void Write(byte[] data, int offset, int count) { Grow(count); Buffer.BlockCopy(data, offset, buf, fnu, count); fnu += count; }
		/// <summary>Writes count random bytes.</summary>
		public void WriteRandom(int count) {
			byte[] random = new byte[count];
			using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(random);
			Write(random);
		}
		/// <summary>Overwrites the 24-bit number at position.</summary>
		public void SetUInt24At(int position, int value) { buf[position] = (byte)(value >> 16); buf[position + 1] = (byte)(value >> 8); buf[position + 2] = (byte)value; }
		/// <summary>Overwrites the 16-bit number at position.</summary>
		public void SetUInt16At(int position, int value) { buf[position] = (byte)(value >> 8); buf[position + 1] = (byte)value; }
	}
}
