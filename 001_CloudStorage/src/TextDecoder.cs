namespace CloudStorage {
	/// <summary>A component's charset: text to bytes (Encode) and bytes to text (Decode).</summary>
	internal sealed class TextDecoder {
		private string charset;

		public TextDecoder(string charset) { this.charset = charset ?? ""; }

		/// <summary>The charset's name.</summary>
		public string GetCharset() { return charset; }
		/// <summary>Sets the charset.</summary>
		public void SetCharset(string name) { charset = name ?? ""; }
		public void SetName(string name) { SetCharset(name); }
		public byte[] Encode(string text) { return ByteEncoder.ToBytes(text, charset); }
		public string Decode(byte[] data) { return ByteEncoder.GetString(data, charset); }
		/// <summary>The charset's .NET encoding (UTF-8 when the name is unknown).</summary>
		public System.Text.Encoding GetEncoding() {
			try {
				return System.Text.Encoding.GetEncoding(charset);
			} catch (System.ArgumentException) {
				return System.Text.Encoding.UTF8;
			}
		}
		/// <summary>Decodes count bytes of data from offset.</summary>
		public string Decode(byte[] data, int offset, int count) {
			byte[] part = new byte[count];
			System.Buffer.BlockCopy(data, offset, part, 0, count);
			return Decode(part);
		}
	}
}
