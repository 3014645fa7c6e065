using System;
using System.IO;

namespace CloudStorage {
	/// <summary>
	/// The sync family's stream over a System.IO.Stream: Read/ReadFully/ReadByte read (ReadFully fills the whole buffer
	/// and gives -1 at the end), Write writes, Available tells how many bytes are left to read, Close closes it.
	/// </summary>
	internal class Stream2 {
		protected Stream inner;

		public Stream2() { }
		public Stream2(Stream stream) { inner = stream; }

		/// <summary>The underlying stream.</summary>
		public Stream BaseStream { get { return inner; } }

		public virtual int Read(byte[] buffer, int offset, int count) { return inner.Read(buffer, offset, count); }
		public int Read(byte[] buffer) { return Read(buffer, 0, buffer.Length); }
		public virtual int ReadFully(byte[] buffer) {
			int total = 0;
			while (total < buffer.Length) {
				int read = Read(buffer, total, buffer.Length - total);
				if (read <= 0) break;
				total += read;
			}
			return total == 0 ? -1 : total;
		}
		public virtual int ReadByte() { return inner.ReadByte(); }
		/// <summary>The bytes left to read (0 when unknown).</summary>
		public virtual int Available() { return inner.CanSeek ? (int)Math.Min(int.MaxValue, inner.Length - inner.Position) : 0; }
		/// <summary>The .NET stream underneath (hash and copy functions take it).</summary>
		public static implicit operator Stream(Stream2 stream) { return stream == null ? null : stream.BaseStream; }
		public virtual void Write(byte[] buffer, int offset, int count) { inner.Write(buffer, offset, count); }
		public void Write(int b) { inner.WriteByte((byte)b); }
		public void Write(char c) { Write((int)c); }
		public void Write(byte[] data) { inner.Write(data, 0, data.Length); }
		public virtual void Close() { if (inner != null) inner.Close(); }
	}
}
