using System.IO;

namespace CloudStorage {
	/// <summary>Builds a little-endian native structure in memory (the SChannel ALPN request).</summary>
	internal sealed class ByteWriter {
		private readonly MemoryStream data = new MemoryStream();
		private readonly BinaryWriter writer;
		public ByteWriter() { writer = new BinaryWriter(data); }
		public void WriteByte(byte value) { writer.Write(value); }
		public void WriteBytes(byte[] value) { writer.Write(value); }
		public void WriteInt32(int value) { writer.Write(value); }
		public void WriteUInt16(int value) { writer.Write((ushort)value); }
		public byte[] ToArray() { writer.Flush(); return data.ToArray(); }
	}
}
