using System;
using System.Text;

namespace CloudStorage {
	/// <summary>Text to bytes and back in a named charset (an empty or unknown name means UTF-8).</summary>
	internal static class ByteEncoder {
		public static Encoding Get(string charset) {
			if (string.IsNullOrEmpty(charset)) return new UTF8Encoding(false);
			try { return Encoding.GetEncoding(charset); } catch (ArgumentException) { return new UTF8Encoding(false); }
		}
		/// <summary>Bytes to text in charset (null gives "").</summary>
		public static string GetString(byte[] data, string charset) { return data == null ? "" : Get(charset).GetString(data); }
		/// <summary>Text to bytes in charset (null gives an empty array).</summary>
		public static byte[] ToBytes(string text, string charset) { return text == null ? new byte[0] : Get(charset).GetBytes(text); }
		public static byte[] GetBytes(string text, string charset) { return ToBytes(text, charset); }
	}
}
