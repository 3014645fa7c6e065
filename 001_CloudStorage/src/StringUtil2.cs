using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// The async family's static text/byte helpers: copies, splits, charsets, hex/base64/PEM, and the codec
	/// formats by number (1 base64, 3 URL percent, 6 MD5, 7 SHA-1, 8 hex, 14 base64url, 15 SHA-256).
	/// </summary>
	internal static partial class StringUtil2 {
		// ---- byte copies ----
		public static byte[] Copy(byte[] data, int offset, int count) {
			if (data == null) return new byte[0];
			byte[] r = new byte[count]; Buffer.BlockCopy(data, offset, r, 0, count); return r;
		}
		public static byte[] CopyOf(byte[] data, int offset, int count) { return Copy(data, offset, count); }
		public static byte[] CopyRange(byte[] data, int offset, int count) { return Copy(data, offset, count); }
		public static byte[] CopyAll(byte[] data) { return data == null ? new byte[0] : Copy(data, 0, data.Length); }
		public static byte[] EmptyIfNull(byte[] data) { return data ?? new byte[0]; }
		public static bool BytesEqual(byte[] a, byte[] b) { return ByteBuffer3.BytesEqual(a, b); }
		/// <summary>The big-endian number in data[offset, offset+count).</summary>
		public static int ReadBigEndian(byte[] data, int offset, int count) { int r = 0; for (int i = 0; i < count; i++) r = r << 8 | data[offset + i]; return r; }

		// ---- strings ----
		public static bool IsEmpty(string text) { return string.IsNullOrEmpty(text); }
		public static bool IsNullOrEmpty(string text) { return string.IsNullOrEmpty(text); }
		public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		/// <summary>The chars from start up to (not including) end.</summary>
		public static string Substring(string text, int start, int end) { return text.Substring(start, end - start); }
		public static string SubstringFrom(string text, int start) { return start >= text.Length ? "" : text.Substring(start); }
		public static string Normalize(string text) { return text == null ? "" : text.Trim(); }
		/// <summary>Splits on separator; trim trims the parts, and empty parts are kept only when keepEmpty.</summary>
		public static string[] SplitBy(string text, string separator, bool trim, bool keepEmpty) {
			if (string.IsNullOrEmpty(text)) return new string[0];
			var parts = new System.Collections.Generic.List<string>();
			foreach (string part in text.Split(new[] { separator }, StringSplitOptions.None)) {
				string p = trim ? part.Trim() : part;
				if (p.Length > 0 || keepEmpty) parts.Add(p);
			}
			return parts.ToArray();
		}
		public static string[] Split(string text, string separator, bool trim) { return SplitBy(text, separator, trim, false); }
		public static string[] Split(string text, string separator) { return SplitBy(text, separator, false, false); }
		public static long ParseLong(string text) { return TextFormat.ParseLong(text); }
		/// <summary>Parses a hexadecimal number (a yEnc CRC); throws when it is not one.</summary>
		public static long ParseHexLong(string text) { return long.Parse((text ?? "").Trim(), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture); }
		/// <summary>Parses a hexadecimal number (an XML "&#x41;" reference); throws when it is not one.</summary>
		public static int ParseHexInt(string text) { return int.Parse((text ?? "").Trim(), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture); }
		/// <summary>URL-decodes text.</summary>
		public static string UrlDecode(string text) { return TextFormat.UrlDecode(text); }
		/// <summary>True when every char is ASCII.</summary>
		public static bool IsAscii(string text) { foreach (char c in text ?? "") if (c > 127) return false; return true; }
		/// <summary>A host name in its ASCII (IDNA) form.</summary>
		public static string ToAsciiHost(string host) { return string.IsNullOrEmpty(host) ? "" : new IdnMapping().GetAscii(host); }

		/// <summary>True when text is raw chars (all below 256, some above 127) that form valid UTF-8.</summary>
		public static bool IsRawUtf8(string text) {
			bool high = false;
			foreach (char c in text ?? "") { if (c > 255) return false; if (c > 127) high = true; }
			if (!high) return false;
			try { new UTF8Encoding(false, true).GetString(TextFormat.RawBytes(text)); return true; } catch (ArgumentException) { return false; }
		}
		public static string Utf8FromRaw(string raw) { return Encoding.UTF8.GetString(TextFormat.RawBytes(raw)); }
		/// <summary>True when every byte is in the base64url alphabet.</summary>
		public static bool IsBase64Url(byte[] data) {
			foreach (byte b in data ?? new byte[0])
				if (!((b >= 'A' && b <= 'Z') || (b >= 'a' && b <= 'z') || (b >= '0' && b <= '9') || b == '-' || b == '_')) return false;
			return data != null && data.Length > 0;
		}
		/// <summary>value as a count-byte big-endian array.</summary>
		public static byte[] ToBigEndian(int value, int count) { byte[] r = new byte[count]; for (int i = count - 1; i >= 0; i--, value >>= 8) r[i] = (byte)value; return r; }

		// ---- charsets ----
		/// <summary>The system's default charset.</summary>
		public static Encoding DefaultEncoding() { return Encoding.Default; }
		/// <summary>A new random multipart boundary.</summary>
		public static string NewBoundary() { return "----------" + Guid.NewGuid().ToString("N"); }
		public static string RawText(byte[] data, int offset, int count) { return TextFormat.Raw(data, offset, count); }
		public static byte[] GetBytes(string text) { return Encoding.UTF8.GetBytes(text ?? ""); }
		public static string GetString(byte[] data) { return data == null ? "" : Encoding.UTF8.GetString(data); }
		public static string GetUtf8String(byte[] data) { return GetString(data); }
		public static string GetString(byte[] data, string charset) { return ByteEncoder.GetString(data, charset); }
		public static string GetString(byte[] data, int offset, int count) { return data == null ? "" : Encoding.UTF8.GetString(data, offset, count); }
		public static byte[] GetEncodedBytes(string text, string charset) { return ByteEncoder.ToBytes(text, charset); }
		public static byte[] ToCharsetBytes(string text, string charset) { return ByteEncoder.ToBytes(text, charset); }
		public static string DecodeBytes(byte[] data, string charset) { return ByteEncoder.GetString(data, charset); }
		public static string CharsetText(byte[] data, string charset) { return ByteEncoder.GetString(data, charset); }
		public static string ToText(byte[] data, string charset) { return ByteEncoder.GetString(data, charset); }
		/// <summary>Bytes and chars one for one (the raw wire text).</summary>
		public static byte[] GetRawBytes(string text) { return TextFormat.RawBytes(text); }
		public static byte[] ToRawBytes(string text) { return TextFormat.RawBytes(text); }
		public static byte[] RawBytes(string text) { return TextFormat.RawBytes(text); }
		public static string GetRawString(byte[] data) { return data == null ? "" : TextFormat.Raw(data, 0, data.Length); }
		public static string RawString(byte[] data) { return GetRawString(data); }
		/// <summary>A name as listed (store names of the registry): the text without surrounding blanks.</summary>
		public static string TrimName(string text) { return (text ?? "").Trim(); }
		public static string RawChars(byte[] data, int offset, int count) { return TextFormat.Raw(data, offset, count); }
		public static string RawSpan(byte[] data, int offset, int count) { return TextFormat.Raw(data, offset, count); }
		public static string RawPrefix(byte[] data, int count) { return TextFormat.Raw(data, 0, count); }
		/// <summary>True when data holds bytes other than printable ASCII, tab, CR and LF.</summary>
		public static bool HasBinary(byte[] data) {
			foreach (byte b in data ?? new byte[0]) if ((b < 32 && b != 9 && b != 10 && b != 13) || b > 126) return true;
			return false;
		}

		// ---- hex, base64, PEM ----
		public static string ToHex(byte[] data) { return data == null ? "" : TextFormat.Hex(data, 0, data.Length, false); }
		public static string HexString(byte[] data) { return ToHex(data); }
		public static byte[] FromHex(string hex) { return TextFormat.FromHex(hex); }
		public static string HexOf(int value) { return value.ToString("x"); }
		/// <summary>value in hex, 2*bytes digits wide.</summary>
		public static string ToHexPadded(int value, int bytes) { return value.ToString("x" + (bytes * 2)); }
		/// <summary>value in hex, digits wide (upper case when upper).</summary>
		/// <summary>value in hex, at least byteCount bytes (two digits each) long.</summary>
		public static string FormatHex(long value, int byteCount, bool upper) { return value.ToString((upper ? "X" : "x") + byteCount * 2); }
		public static string ToBase64(byte[] data) { return data == null ? "" : Convert.ToBase64String(data); }
		public static byte[] Base64Encode(byte[] data) { return Encoding.ASCII.GetBytes(ToBase64(data)); }
		/// <summary>Base64 (as ASCII bytes) of data.</summary>
		public static byte[] Base64Bytes(byte[] data) { return Base64Encode(data); }
		/// <summary>Base64 (as ASCII bytes), broken into 64-char lines when lineBreaks.</summary>
		public static byte[] Base64Lines(byte[] data, bool lineBreaks) {
			return Encoding.ASCII.GetBytes(Convert.ToBase64String(data ?? new byte[0], lineBreaks ? Base64FormattingOptions.InsertLineBreaks : Base64FormattingOptions.None));
		}
		public static string ToBase64Url(byte[] data) { return Convert.ToBase64String(data ?? new byte[0]).TrimEnd('=').Replace('+', '-').Replace('/', '_'); }
		/// <summary>Decodes base64url (padding optional).</summary>
		public static byte[] FromBase64Url(string text) {
			string s = (text ?? "").Replace('-', '+').Replace('_', '/');
			return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length % 4) % 4, '='));
		}
		/// <summary>Wraps base64 text (as bytes) in PEM lines with the label.</summary>
		public static byte[] PemEncode(byte[] base64, string label) {
			string text = Encoding.ASCII.GetString(base64 ?? new byte[0]).Replace("\r", "").Replace("\n", "");
			StringBuilder sb = new StringBuilder("-----BEGIN " + label + "-----\r\n");
			for (int i = 0; i < text.Length; i += 64) sb.Append(text, i, Math.Min(64, text.Length - i)).Append("\r\n");
			sb.Append("-----END " + label + "-----\r\n");
			return Encoding.ASCII.GetBytes(sb.ToString());
		}
		public static byte[] DerToPem(byte[] der, string label) { return PemEncode(Base64Encode(der), label); }

		// ---- codec formats by number ----
		/// <summary>Encodes data[offset, offset+count) in the codec format; urlSafe/line breaks as the format gives.</summary>
		public static byte[] Encode(int format, byte[] data, int offset, int count, bool lineBreaks) {
			byte[] part = Copy(data, offset, count);
			switch (format) {
			case 1: return Base64Lines(part, lineBreaks);
			case 3: return Encoding.ASCII.GetBytes(TextFormat.UrlEncode(TextFormat.Raw(part, 0, part.Length)));
			case 6: using (var h = MD5.Create()) return h.ComputeHash(part);
			case 7: using (var h = SHA1.Create()) return h.ComputeHash(part);
			case 8: return Encoding.ASCII.GetBytes(ToHex(part));
			case 14: return Encoding.ASCII.GetBytes(ToBase64Url(part));
			case 15: using (var h = SHA256.Create()) return h.ComputeHash(part);
			default: throw new ApiException(2, "Unsupported encoding format: " + format);
			}
		}
		public static byte[] Encode(int format, byte[] data) { data = data ?? new byte[0]; return Encode(format, data, 0, data.Length, false); }
		public static string EncodeAs(int format, string text) { return RawString(Encode(format, Encoding.UTF8.GetBytes(text ?? ""))); }
		public static string EncodeString(int format, string text) { return EncodeAs(format, text); }
		public static string EncodeToText(int format, string text) { return EncodeAs(format, text); }
	}
}
