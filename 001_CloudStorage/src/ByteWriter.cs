using System.IO;

namespace CloudStorage {
	/// <summary>Builds a little-endian native structure in memory (the SChannel ALPN request).</summary>
	internal class ByteWriter {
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

namespace CloudStorage {
	/// <summary>The sync family's name for the little-endian structure builder (SslConnection's ALPN request).</summary>
	internal sealed class ByteBuilder : ByteWriter {
		public void H(byte value) { WriteByte(value); }
		public void M(byte[] value) { WriteBytes(value); }
		public void fE(int value) { WriteInt32(value); }
		public void D(int value) { WriteUInt16(value); }
		public byte[] K() { return ToArray(); }
	}
}
