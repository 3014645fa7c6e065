/*
 * Gathers static helpers for text, bytes and numbers, most of which forward unchanged to
 * StringUtil2, TextFormat, ByteEncoder, Convert or Encoding. Several are just other names for one
 * call: the nine text/byte wrappers from ToBytes to DecodeText all go to StringUtil2.GetBytes or
 * StringUtil2.GetString. EncodeBase64 and Base64Decode add their own line-breaking and trimming.
 * The file also declares small shared holders of constants, empty arrays, a Windows check, JSON
 * body encoding and array copies.
 */
using System;
using System.Text;

namespace CloudStorage {
	/// <summary>The sync family's static text/byte helpers (the counterpart of StringUtil2; the same codec format numbers).</summary>
	internal static class ByteArrayHelper {
		public static byte[] Copy(byte[] data, int offset, int count) { return StringUtil2.Copy(data, offset, count); }
		public static byte[] CopyAll(byte[] data) { return StringUtil2.CopyAll(data); }
		public static int ReadBigEndian(byte[] data, int offset, int count) { return StringUtil2.ReadBigEndian(data, offset, count); }
		/// <summary>value as a count-byte big-endian array.</summary>
		public static byte[] ToBigEndian(int value, int count) { return StringUtil2.ToBigEndian(value, count); }

		/// <summary>
		/// IsEmpty and IsNullOrEmpty behave the same: both are true for null and for "".
		/// </summary>
		public static bool IsEmpty(string text) { return string.IsNullOrEmpty(text); }
		public static bool IsNullOrEmpty(string text) { return string.IsNullOrEmpty(text); }
		/// <summary>
		/// String == compares by value, ordinally, and two nulls count as equal.
		/// </summary>
		public static bool AreEqual(string a, string b) { return a == b; }
		/// <summary>The system's default charset (the target of DecodeUtf8).</summary>
		public static Encoding DefaultEncoding() { return Encoding.Default; }
		public static bool IsRawUtf8(string text) { return StringUtil2.IsRawUtf8(text); }
		/// <summary>Base64 of data[offset, offset+count), broken every lineLength chars when lineBreaks.</summary>
		public static byte[] EncodeBase64(byte[] data, int offset, int count, bool lineBreaks, int lineLength) {
			// Convert.ToBase64String throws when offset and count fall outside data; 5 input bytes
			// give 8 characters.
			string b64 = Convert.ToBase64String(data, offset, count);
			if (lineBreaks && lineLength > 0) {
				var sb = new StringBuilder();
				// Every line, the last included, ends with CRLF; a 10-character string with
				// lineLength 4 becomes "abcd", "efgh" and "ij", each followed by CRLF. A
				// lineLength of zero or less leaves the text unbroken.
				for (int i = 0; i < b64.Length; i += lineLength) sb.Append(b64, i, Math.Min(lineLength, b64.Length - i)).Append("\r\n");
				b64 = sb.ToString();
			}
			// Base64 text is all ASCII, so each character becomes exactly one byte.
			return Encoding.ASCII.GetBytes(b64);
		}
		public static bool IsAscii(string text) { return StringUtil2.IsAscii(text); }
		public static string SubstringFrom(string text, int start) { return StringUtil2.SubstringFrom(text, start); }
		public static string Substring(string text, int start, int end) { return StringUtil2.Substring(text, start, end); }
		public static long ParseLong(string text) { return TextFormat.ParseLong(text); }
		/// <summary>
		/// The long result is narrowed to int; in the default unchecked context, values outside the
		/// int range wrap.
		/// </summary>
		public static int ParseInt(string text) { return (int)TextFormat.ParseLong(text); }
		public static string[] SplitBy(string text, string separator, bool trim, bool keepEmpty) { return StringUtil2.SplitBy(text, separator, trim, keepEmpty); }
		/// <summary>
		/// This overload and Split and SplitOn all pass keepEmpty false; Split and SplitOn also
		/// pass trim false.
		/// </summary>
		public static string[] SplitBy(string text, string separator, bool trim) { return StringUtil2.SplitBy(text, separator, trim, false); }
		public static string[] Split(string text, string separator) { return StringUtil2.SplitBy(text, separator, false, false); }
		public static string[] SplitOn(string text, string separator) { return StringUtil2.SplitBy(text, separator, false, false); }

		public static byte[] ToBytes(string text) { return StringUtil2.GetBytes(text); }
		public static byte[] Utf8Encode(string text) { return StringUtil2.GetBytes(text); }
		public static byte[] GetBytes(string text) { return StringUtil2.GetBytes(text); }
		public static byte[] GetUtf8Bytes(string text) { return StringUtil2.GetBytes(text); }
		public static byte[] EncodeText(string text) { return StringUtil2.GetBytes(text); }
		public static string ToText(byte[] data) { return StringUtil2.GetString(data); }
		public static string GetString(byte[] data) { return StringUtil2.GetString(data); }
		public static string GetUtf8String(byte[] data) { return StringUtil2.GetString(data); }
		public static string DecodeText(byte[] data) { return StringUtil2.GetString(data); }
		public static string ToRawString(byte[] data) { return StringUtil2.GetRawString(data); }
		public static string RawText(byte[] data, int offset, int count) { return TextFormat.Raw(data, offset, count); }
		public static string DecodeBytes(byte[] data, string charset) { return ByteEncoder.GetString(data, charset); }
		public static byte[] GetEncodedBytes(string text, string charset) { return ByteEncoder.ToBytes(text, charset); }

		public static string Base64Encode(byte[] data) { return StringUtil2.ToBase64(data); }
		/// <summary>
		/// Null is treated as "", which decodes to an empty array. Surrounding whitespace is
		/// trimmed first, and any other invalid text makes FromBase64String throw FormatException.
		/// </summary>
		public static byte[] Base64Decode(string text) { return Convert.FromBase64String((text ?? "").Trim()); }
		/// <summary>A copy of data.</summary>
		public static byte[] CopyOf(byte[] data) { return StringUtil2.CopyAll(data); }
		public static byte[] PemEncode(byte[] der, string label) { return StringUtil2.PemEncode(der, label); }
		public static string ToHex(long value, int digits, bool upper) { return StringUtil2.FormatHex(value, digits, upper); }
		public static byte[] Encode(int format, byte[] data) { return StringUtil2.Encode(format, data); }
	}

	/// <summary>The sync family's shared constants and platform flags (the root component StringUtil's statics).</summary>
	internal partial class StringUtil {
		public const char CR = '\r';
		public const char f = '\n';
		/// <summary>
		/// readonly fixes only the reference, so any caller can still change the elements of this
		/// shared array, and of the empty arrays below.
		/// </summary>
		public static readonly byte[] N = { 13, 10 };
		public static readonly byte[] EmptyBytes = new byte[0];
		/// <summary>True on Windows, where the platform's certificate functions can be used.</summary>
		public static bool IsWindows { get { return Environment.OSVersion.Platform == PlatformID.Win32NT; } }
	}

	internal static class Constants {
		public static readonly byte[] EmptyBytes = new byte[0];
		public static readonly byte[] NoBytes = new byte[0];
	}

	internal static class JsonEncoder {
		/// <summary>JSON text as the UTF-8 bytes of a request body.</summary>
		public static byte[] ToBytes(string json) { return StringUtil2.GetBytes(json); }
	}

	internal static class TextConverter {
		public static string GetString(byte[] data) { return StringUtil2.GetString(data); }
		public static byte[] GetBytes(string text) { return StringUtil2.GetBytes(text); }
	}

	internal static class ArrayUtil {
		/// <summary>
		/// Array.Copy copies overlapping ranges correctly when src and dst are the same array.
		/// </summary>
		public static void C(byte[] src, int srcOffset, byte[] dst, int dstOffset, int count) { Array.Copy(src, srcOffset, dst, dstOffset, count); }
		public static void C(bool[] src, int srcOffset, bool[] dst, int dstOffset, int count) { Array.Copy(src, srcOffset, dst, dstOffset, count); }
		/// <summary>The current time in milliseconds.</summary>
		public static long NowMilliseconds() { return MonotonicClock.NowMilliseconds(); }
	}
}
