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
		public ByteReader(byte[] data, int offset, int count) { SetBuffer(StringUtil2.U(data, offset, count)); }

		// ---- buffer ----
		public void SetBuffer(byte[] data) { buf = data ?? new byte[0]; fnu = buf.Length; fnw = 0; }
		public void C(byte[] data) { SetBuffer(data); }
		public virtual void ResetBuffer() { fnu = 0; fnw = 0; }
		public void dz() { ResetBuffer(); }
		public int v() { return fnu; }
		/// <summary>The buffer's own array (valid up to v()).</summary>
		public byte[] I() { return buf; }
		public byte[] l() { return Slice(0, fnu); }
		public byte l(int index) { return buf[index]; }
		/// <summary>The 16-bit number at position, without moving.</summary>
		public int v(int position) { return buf[position] << 8 | buf[position + 1]; }
		/// <summary>Goes back to reading from the start.</summary>
		public void M() { fnw = 0; }
		public byte[] Y(int offset) { return Slice(offset, fnu - offset); }
		public byte[] W(int start, int length) { return Slice(start, length); }
		private byte[] Slice(int start, int length) {
			if (start < 0 || length < 0 || start + length > fnu) throw new ApiException(-1, "Read past the end of the buffer.");
			byte[] r = new byte[length]; Buffer.BlockCopy(buf, start, r, 0, length); return r;
		}

		// ---- read ----
		public int a() { return fnu - fnw; }
		public int e() { return fnw; }
		public int GetPosition() { return fnw; }
		public void W(int position) { fnw = position; }
		private void Need(int n) { if (n < 0 || fnw + n > fnu) throw new ApiException(-1, "Read past the end of the buffer."); }
		public byte n() { Need(1); return buf[fnw++]; }
		public int ReadByte() { return n(); }
		/// <summary>Reads a 16-bit number (signed, as the protocol code masks it where it matters).</summary>
		public short b() { Need(2); int r = buf[fnw] << 8 | buf[fnw + 1]; fnw += 2; return (short)r; }
		public int ReadUInt16() { return b() & 0xFFFF; }
		public int r() { Need(3); int r = buf[fnw] << 16 | buf[fnw + 1] << 8 | buf[fnw + 2]; fnw += 3; return r; }
		public int ReadUInt24() { return this.r(); }
		public int p() { return (int)fs(4); }
		/// <summary>Skips count bytes.</summary>
		public void p(int count) { Need(count); fnw += count; }
		/// <summary>Reads an n-byte big-endian number.</summary>
		public long fs(int count) { Need(count); long r = 0; for (int i = 0; i < count; i++) r = r << 8 | buf[fnw++]; return r; }
		public byte[] fj(int count) { Need(count); byte[] r = Slice(fnw, count); fnw += count; return r; }
		public byte[] ReadBytes(int count) { return fj(count); }
		/// <summary>Reads the rest of the buffer.</summary>
		public byte[] J() { return fj(fnu - fnw); }
		/// <summary>The 24-bit number at position, without moving.</summary>
		public int T(int position) { return buf[position] << 16 | buf[position + 1] << 8 | buf[position + 2]; }

		// ---- write ----
		private void Grow(int n) {
			if (fnu + n <= buf.Length) return;
			// Grows to exactly what is written, so that I() of a buffer that was only written holds just its bytes.
			byte[] bigger = new byte[fnu + n];
			Buffer.BlockCopy(buf, 0, bigger, 0, fnu);
			buf = bigger;
		}
		private void Put(long value, int count) { Grow(count); for (int i = count - 1; i >= 0; i--) buf[fnu++] = (byte)(value >> (i * 8)); }
		public void H(byte value) { Put(value, 1); }
		public void q(int value) { Put(value, 1); }
		public void D(int value) { Put(value, 2); }
		public void fC(short value) { Put(value, 2); }
		public void ff(int value) { Put(value, 3); }
		public void fE(int value) { Put(value, 4); }
		public void fu(long value) { Put(value, 4); }
		public void fl(long value) { Put(value, 8); }
		public void M(byte[] data) { if (data != null) c(data, 0, data.Length); }
		public void c(byte[] data, int offset, int count) { Grow(count); Buffer.BlockCopy(data, offset, buf, fnu, count); fnu += count; }
		/// <summary>Writes count random bytes.</summary>
		public void fI(int count) {
			byte[] random = new byte[count];
			using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(random);
			M(random);
		}
		/// <summary>Overwrites the 24-bit number at position.</summary>
		public void S(int position, int value) { buf[position] = (byte)(value >> 16); buf[position + 1] = (byte)(value >> 8); buf[position + 2] = (byte)value; }
		/// <summary>Overwrites the 16-bit number at position.</summary>
		public void X(int position, int value) { buf[position] = (byte)(value >> 8); buf[position + 1] = (byte)value; }
	}
}
