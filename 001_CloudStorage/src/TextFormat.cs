/*
 * Turns printf-style format strings into text and converts between strings, URL escapes, hex and
 * raw bytes. Printf walks the format once, copying plain characters and replacing each directive
 * with the next argument. The other helpers are independent conversions and share no state.
 */
using System;
using System.Globalization;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// The printf-style formatting that the text buffers' Format/AppendFormat members take ("%s", "%d", "%lld",
	/// "%x", "%%", with an optional '-'/'0' flag and width), and the URL/hex/base64 text helpers they share.
	/// </summary>
	internal static class TextFormat {
		/// <summary>
		/// Each directive takes the next argument in order. Once the arguments run out it gets
		/// null, which prints as 0 for numeric directives and as empty text otherwise. A null
		/// format gives an empty string.
		/// </summary>
		public static string Printf(string format, params object[] args) {
			if (format == null) return "";
			if (args == null) args = new object[0];
			StringBuilder sb = new StringBuilder();
			int argIndex = 0;
			for (int i = 0; i < format.Length; i++) {
				char c = format[i];
				// A '%' that is the last character is copied as is.
				if (c != '%' || i + 1 >= format.Length) { sb.Append(c); continue; }
				int j = i + 1;
				if (format[j] == '%') { sb.Append('%'); i = j; continue; }
				bool left = false, zero = false;
				// The '+' and ' ' flags are accepted but change nothing; only '-' (pad on the
				// right) and '0' (pad with zeros) are kept.
				while (j < format.Length && (format[j] == '-' || format[j] == '0' || format[j] == '+' || format[j] == ' ')) {
					if (format[j] == '-') left = true; else if (format[j] == '0') zero = true;
					j++;
				}
				int width = 0;
				while (j < format.Length && char.IsDigit(format[j])) width = width * 10 + (format[j++] - '0');
				int precision = -1;
				if (j < format.Length && format[j] == '.') {
					j++; precision = 0;
					while (j < format.Length && char.IsDigit(format[j])) precision = precision * 10 + (format[j++] - '0');
				}
				while (j < format.Length && (format[j] == 'l' || format[j] == 'h' || format[j] == 'I' || format[j] == '6' || format[j] == '4')) j++;
				// Length modifiers were skipped just above, so "%lld" and "%I64d" act as "%d".
				// When a directive runs off the end of the format, its text from the '%' on is
				// copied literally and parsing stops.
				if (j >= format.Length) { sb.Append(format, i, format.Length - i); break; }
				char conv = format[j];
				object arg = argIndex < args.Length ? args[argIndex++] : null;
				string text;
				switch (conv) {
				case 'd': case 'i': case 'u':
					// Numbers go through Convert.ToInt64 with the invariant culture, so a string
					// argument such as "12" also prints.
					text = Convert.ToInt64(arg ?? 0, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture); break;
				// Hex is taken of the 64-bit value, so -1 prints as sixteen 'f's.
				case 'x': text = Convert.ToInt64(arg ?? 0, CultureInfo.InvariantCulture).ToString("x"); break;
				case 'X': text = Convert.ToInt64(arg ?? 0, CultureInfo.InvariantCulture).ToString("X"); break;
				case 'c': text = arg is char ch ? ch.ToString() : ((char)Convert.ToInt32(arg ?? 0)).ToString(); break;
				case 'f':
					// 'f' gets six decimals unless a precision is given: "%.2f" of 3.14159 gives
					// "3.14".
					text = Convert.ToDouble(arg ?? 0, CultureInfo.InvariantCulture).ToString("F" + (precision < 0 ? 6 : precision), CultureInfo.InvariantCulture); break;
				default:
					text = arg == null ? "" : Convert.ToString(arg, CultureInfo.InvariantCulture);
					// For 's' and any unknown letter, a precision cuts the text: "%.3s" of
					// "abcdef" gives "abc".
					if (precision >= 0 && text.Length > precision) text = text.Substring(0, precision);
					break;
				}
				// Width only pads and never truncates. "%05d" of 42 gives "00042", "%-4s" of "ab"
				// gives "ab  ", and the '0' flag is ignored for 's'.
				if (text.Length < width) text = left ? text.PadRight(width) : text.PadLeft(width, zero && conv != 's' ? '0' : ' ');
				sb.Append(text);
				i = j;
			}
			return sb.ToString();
		}

		/// <summary>Percent-encodes everything but the RFC 3986 unreserved characters, over the UTF-8 bytes.</summary>
		public static string UrlEncode(string value) {
			if (string.IsNullOrEmpty(value)) return "";
			StringBuilder sb = new StringBuilder();
			foreach (byte b in Encoding.UTF8.GetBytes(value)) {
				// Only A-Z, a-z, 0-9 and "-_.~" pass through; every other UTF-8 byte becomes %XX
				// in upper case, so "a b" gives "a%20b".
				if ((b >= 'A' && b <= 'Z') || (b >= 'a' && b <= 'z') || (b >= '0' && b <= '9') || b == '-' || b == '_' || b == '.' || b == '~')
					sb.Append((char)b);
				else
					sb.Append('%').Append(b.ToString("X2"));
			}
			return sb.ToString();
		}

		/// <summary>Decodes %XX escapes (as UTF-8) and '+' as a space.</summary>
		public static string UrlDecode(string value) {
			if (string.IsNullOrEmpty(value)) return "";
			var bytes = new System.Collections.Generic.List<byte>();
			for (int i = 0; i < value.Length; i++) {
				char c = value[i];
				// An escape needs two hex digits after the '%'; anything else, such as "%zz", is
				// kept literally. Bytes are gathered first so that a multi-byte escape like
				// "%C3%A9" decodes to one character.
				if (c == '%' && i + 2 < value.Length && IsHex(value[i + 1]) && IsHex(value[i + 2])) {
					bytes.Add(Convert.ToByte(value.Substring(i + 1, 2), 16)); i += 2;
				} else if (c == '+') bytes.Add((byte)' ');
				else bytes.AddRange(Encoding.UTF8.GetBytes(c.ToString()));
			}
			return Encoding.UTF8.GetString(bytes.ToArray());
		}

		static bool IsHex(char c) { return (c >= '0' && c <= '9') || (c >= 'a' && c <= 'f') || (c >= 'A' && c <= 'F'); }

		public static string Hex(byte[] data, int offset, int count, bool upper) {
			if (data == null) return "";
			StringBuilder sb = new StringBuilder(count * 2);
			for (int i = offset; i < offset + count; i++) sb.Append(data[i].ToString(upper ? "X2" : "x2"));
			return sb.ToString();
		}

		public static byte[] FromHex(string hex) {
			if (hex == null) return new byte[0];
			// Spaces and colons are dropped, so "0a:ff" and "0A FF" both give { 0x0A, 0xFF }. An
			// odd last digit is ignored.
			hex = hex.Replace(" ", "").Replace(":", "");
			byte[] result = new byte[hex.Length / 2];
			for (int i = 0; i < result.Length; i++) result[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
			return result;
		}

		/// <summary>Bytes to chars one for one (ISO-8859-1), as the raw wire text is kept.</summary>
		public static string Raw(byte[] data, int offset, int count) {
			if (data == null) return "";
			char[] chars = new char[count];
			// Each byte maps to the char with the same code (0-255), so RawBytes reverses it
			// exactly.
			for (int i = 0; i < count; i++) chars[i] = (char)data[offset + i];
			return new string(chars);
		}

		public static byte[] RawBytes(string text) {
			if (text == null) return new byte[0];
			byte[] result = new byte[text.Length];
			// Chars above 255 keep only their low byte.
			for (int i = 0; i < text.Length; i++) result[i] = (byte)text[i];
			return result;
		}

		public static long ParseLong(string text) {
			long value;
			// Null, blank or non-numeric text gives 0.
			return long.TryParse((text ?? "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : 0L;
		}
	}
}
