using System;
using System.IO;

namespace CloudStorage {
	/// <summary>
	/// The sync family's stream over a System.IO.Stream: AN/Os/Read/OB read (Os fills the whole buffer and gives -1
	/// at the end), Aw/OO write, OL tells how many bytes are left to read, OP/Close close it.
	/// </summary>
	internal class Stream2 {
		protected Stream inner;

		public Stream2() { }
		public Stream2(Stream stream) { inner = stream; }

		/// <summary>The underlying stream.</summary>
		public Stream H { get { return inner; } }

		public virtual int AN(byte[] buffer, int offset, int count) { return inner.Read(buffer, offset, count); }
		public int Read(byte[] buffer) { return AN(buffer, 0, buffer.Length); }
		public virtual int Os(byte[] buffer) {
			int total = 0;
			while (total < buffer.Length) {
				int read = AN(buffer, total, buffer.Length - total);
				if (read <= 0) break;
				total += read;
			}
			return total == 0 ? -1 : total;
		}
		public virtual int OB() { return inner.ReadByte(); }
		/// <summary>The bytes left to read (0 when unknown).</summary>
		public virtual int OL() { return inner.CanSeek ? (int)Math.Min(int.MaxValue, inner.Length - inner.Position) : 0; }
		/// <summary>The .NET stream underneath (hash and copy functions take it).</summary>
		public static implicit operator Stream(Stream2 stream) { return stream == null ? null : stream.H; }
		public virtual void Aw(byte[] buffer, int offset, int count) { inner.Write(buffer, offset, count); }
		public void OO(int b) { inner.WriteByte((byte)b); }
		public void OO(char c) { OO((int)c); }
		public void OO(byte[] data) { inner.Write(data, 0, data.Length); }
		public virtual void Close() { if (inner != null) inner.Close(); }
		public void OP() { Close(); }
	}
}
