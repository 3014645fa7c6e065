using System.IO;

namespace CloudStorage {
	/// <summary>Receives TextCodec's progress (percent done).</summary>
	internal interface ProgressSink {
		void OnProgress(int percent);
	}

	/// <summary>Bytes to read from memory.</summary>
	internal sealed class ByteSource : Stream2 {
		public ByteSource(byte[] data) : base(new MemoryStream(data ?? StringUtil.EmptyBytes, false)) { }
		public ByteSource(byte[] data, int offset, int count) : base(new MemoryStream(data ?? StringUtil.EmptyBytes, offset, count, false)) { }
	}

	/// <summary>Bytes written to memory.</summary>
	internal sealed class ByteCollector : Stream2 {
		public ByteCollector() : base(new MemoryStream()) { }
		/// <summary>The bytes written.</summary>
		public byte[] Y() { return ((MemoryStream)BaseStream).ToArray(); }
		/// <summary>Starts over, empty.</summary>
		public void M() { ((MemoryStream)BaseStream).SetLength(0); }
	}

	/// <summary>A local file to read.</summary>
	internal sealed class FileInput : Stream2 {
		public FileInput(string path) : base(File.OpenRead(path)) { }
	}

	/// <summary>A local file to write (created or replaced).</summary>
	internal sealed class FileOutput : Stream2 {
		public FileOutput(string path) : base(File.Create(path)) { }
	}

	internal sealed class BufferedInput : Stream2 {
		public BufferedInput(Stream2 inner) : base(new BufferedStream(inner.BaseStream)) { }
	}

	internal sealed class BufferedOutput : Stream2 {
		public BufferedOutput(Stream2 inner) : base(new BufferedStream(inner.BaseStream)) { }
	}

	/// <summary>An encoded file to decode, counting the bytes read.</summary>
	internal sealed class HeaderReader : Stream2 {
		private int read;
		public HeaderReader(string path) : base(new BufferedStream(File.OpenRead(path))) { }
		public override int Read(byte[] buffer, int offset, int count) { int n = base.Read(buffer, offset, count); if (n > 0) read += n; return n; }
		public override int ReadByte() { int b = base.ReadByte(); if (b >= 0) read++; return b; }
		/// <summary>The bytes read so far.</summary>
		public int BytesRead() { return read; }
	}

	/// <summary>A file to write decoded data to: refused when it exists and overwriting is off, and when it
	/// would grow past the size limit (0: none). Counts the bytes written.</summary>
	internal sealed class FileSink : Stream2 {
		private readonly long limit;
		private int written;
		public FileSink(string path, long sizeLimit, bool overwrite) : base(Open(path, overwrite)) { limit = sizeLimit; }
		private static Stream Open(string path, bool overwrite) {
			if (!overwrite && File.Exists(path)) throw new ServiceException(8, "File \"" + path + "\" exists and Overwrite is set to false.");
			return new BufferedStream(File.Create(path));
		}
		public override void Write(byte[] buffer, int offset, int count) {
			if (limit > 0 && written + count > limit) throw new ServiceException(18, "The output exceeds the file size limit.");
			base.Write(buffer, offset, count);
			written += count;
		}
		/// <summary>The bytes written so far.</summary>
		public int BytesWritten() { return written; }
	}

	/// <summary>A running CRC-32 (IEEE, as yEnc uses it).</summary>
	internal sealed class CrcState {
		private static readonly uint[] Table = MakeTable();
		private uint crc = 0xFFFFFFFF;
		private static uint[] MakeTable() {
			uint[] t = new uint[256];
			for (uint i = 0; i < 256; i++) { uint c = i; for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1; t[i] = c; }
			return t;
		}
		/// <summary>Adds one byte.</summary>
		public void Add(int value) { crc = Table[(crc ^ (uint)value) & 0xFF] ^ (crc >> 8); }
		/// <summary>The CRC of the bytes added.</summary>
		public long Value() { return crc ^ 0xFFFFFFFF; }
		public void Reset() { crc = 0xFFFFFFFF; }
	}
}
