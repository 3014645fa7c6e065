using System;
using System.Collections.Generic;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// The async family's mutable string: one text under the many names that its callers use (set, append, test,
	/// cut, encode). Index results are -1 when not found; lengths are in chars.
	/// </summary>
	internal sealed class TextBuffer2 {
		private readonly StringBuilder sb = new StringBuilder();

		public TextBuffer2() { }
		public TextBuffer2(string text) { sb.Append(text); }

		public override string ToString() { return sb.ToString(); }

		// ---- read ----
		public string GetText() { return sb.ToString(); }
		public string GetValue() { return sb.ToString(); }
		public string Value() { return sb.ToString(); }
		public string AsString() { return sb.ToString(); }
		public string ToText() { return sb.ToString(); }
		public string GetRaw() { return sb.ToString(); }
		public int Length() { return sb.Length; }
		public int GetLength() { return sb.Length; }
		public char CharAt(int index) { return sb[index]; }
		public string SubstringFrom(int start) { return start >= sb.Length ? "" : sb.ToString(start, sb.Length - start); }
		/// <summary>The text as a number (0 when it is not one).</summary>
		public long ToLong() { return TextFormat.ParseLong(sb.ToString()); }
		/// <summary>The text's UTF-8 bytes.</summary>
		public byte[] ToBytes() { return Encoding.UTF8.GetBytes(sb.ToString()); }
		/// <summary>The text after mode 4 (trimmed), as sent in a request.</summary>
		public string Normalize(int mode) { Trim(); return sb.ToString(); }

		// ---- set ----
		public void Set(string text) { sb.Clear(); sb.Append(text); }
		public void SetText(string text) { Set(text); }
		public void Assign(string text) { Set(text); }
		public void MakeString(string text) { Set(text); }
		/// <summary>Sets the text to raw chars (bytes) read as UTF-8.</summary>
		public void SetUtf8FromRaw(string raw) { Set(StringUtil2.Utf8FromRaw(raw)); }
		/// <summary>Sets the text to the first count chars of text.</summary>
		public void Set(string text, int count) { Set(text == null ? "" : text.Substring(0, Math.Max(0, Math.Min(count, text.Length)))); }
		public void CopyFrom(TextBuffer2 other) { Set(other == null ? "" : other.GetText()); }
		public void AssignBytes(byte[] data) { Set(data == null ? "" : Encoding.UTF8.GetString(data)); }
		public void Set(long value) { Set(value.ToString()); }
		public void Format(string format, params object[] args) { Set(TextFormat.Printf(format, args)); }
		public void SetFormat(string format, params object[] args) { Set(TextFormat.Printf(format, args)); }
		/// <summary>Fills the text with count copies of c (used to mask a secret of that length).</summary>
		public void Fill(int count, char c) { Set(new string(c, Math.Max(0, count))); }
		public void Clear() { sb.Clear(); }
		public void Reset() { sb.Clear(); }

		// ---- append ----
		public void Append(char c) { sb.Append(c); }
		public void Append(long value) { sb.Append(value); }
		public void Append(object value) { sb.Append(value); }
		public void AppendText(string text) { sb.Append(text); }
		public void Cat(string text) { sb.Append(text); }
		public void Cat(char c) { sb.Append(c); }
		public void Append(string text) { sb.Append(text); }
		/// <summary>Appends the first count chars of text.</summary>
		public void Append(string text, int count) { text = text ?? ""; sb.Append(text, 0, Math.Max(0, Math.Min(count, text.Length))); }
		public void AppendChar(char c) { sb.Append(c); }
		public void AppendInt(int value) { sb.Append(value); }
		public void AppendNumber(long value) { sb.Append(value); }
		public void AppendEncoded(string text) { sb.Append(TextFormat.UrlEncode(text)); }
		public void AppendUrlEncoded(string text) { sb.Append(TextFormat.UrlEncode(text)); }
		public void CatEncoded(string text) { sb.Append(TextFormat.UrlEncode(text)); }
		public void AppendFormat(string format, params object[] args) { sb.Append(TextFormat.Printf(format, args)); }
		public void Write(string format, params object[] args) { sb.Append(TextFormat.Printf(format, args)); }
		public void Write(object value) { sb.Append(value); }
		/// <summary>Appends count bytes as chars one for one.</summary>
		public void AppendBytes(byte[] data, int count) { sb.Append(TextFormat.Raw(data, 0, count)); }
		public void AppendBytes(byte[] data) { if (data != null) AppendBytes(data, data.Length); }
		/// <summary>Appends the bytes in base64.</summary>
		public void AppendBase64(byte[] data) { if (data != null) sb.Append(Convert.ToBase64String(data)); }
		/// <summary>Appends a hex dump of the bytes, 16 to a line.</summary>
		public void AppendHexDump(byte[] data) {
			if (data == null) return;
			for (int i = 0; i < data.Length; i += 16) {
				int n = Math.Min(16, data.Length - i);
				for (int k = 0; k < n; k++) sb.Append(data[i + k].ToString("X2")).Append(' ');
				sb.Append("\r\n");
			}
		}
		/// <summary>printf-style formatting to a new string.</summary>
		public static string Printf(string format, long first, long second) { return TextFormat.Printf(format, first, second); }

		// ---- search and compare ----
		public bool Contains(string text) { return sb.ToString().IndexOf(text, StringComparison.Ordinal) >= 0; }
		public bool ContainsText(string text) { return sb.ToString().IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0; }
		public int IndexOf(string text) { return sb.ToString().IndexOf(text, StringComparison.Ordinal); }
		public int IndexOf(string text, int start) { return start > sb.Length ? -1 : sb.ToString().IndexOf(text, start, StringComparison.Ordinal); }
		public int LastIndexOf(string text) { return sb.ToString().LastIndexOf(text, StringComparison.Ordinal); }
		public int IndexOf(char c) { return sb.ToString().IndexOf(c); }
		public int LastIndexOf(char c) { return sb.ToString().LastIndexOf(c); }
		public bool StartsWith(string prefix) { return sb.ToString().StartsWith(prefix, StringComparison.Ordinal); }
		public bool EndsWith(string suffix) { return sb.ToString().EndsWith(suffix, StringComparison.Ordinal); }
		public bool IsEqual(string text) { return sb.ToString() == text; }
		public bool EqualsIgnoreCase(string text) { return string.Equals(sb.ToString(), text, StringComparison.OrdinalIgnoreCase); }
		public bool EqualsText(string text) { return EqualsIgnoreCase(text); }
		public bool Matches(string text) { return EqualsIgnoreCase(text); }

		// ---- change in place ----
		/// <summary>Drops the first count chars.</summary>
		public void RemoveStart(int count) { sb.Remove(0, Math.Min(Math.Max(0, count), sb.Length)); }
		/// <summary>Keeps the chars from start up to (not including) end.</summary>
		public void KeepRange(int start, int end) {
			string s = sb.ToString();
			start = Math.Max(0, Math.Min(start, s.Length));
			end = Math.Max(start, Math.Min(end, s.Length));
			Set(s.Substring(start, end - start));
		}
		/// <summary>Cuts the text to length chars.</summary>
		public void Truncate(int length) { if (length >= 0 && length < sb.Length) sb.Length = length; }
		/// <summary>Trims the text (the clients call it on a URL before they split its query).</summary>
		public void Trim() { Set(sb.ToString().Trim()); }
		/// <summary>Lower case (callers compare lower-cased copies).</summary>
		public void ToLower() { Set(sb.ToString().ToLowerInvariant()); }
		/// <summary>Replaces every occurrence of text with replacement (URL placeholders, path separators).</summary>
		public void Replace(string text, string replacement) {
			if (!string.IsNullOrEmpty(text)) sb.Replace(text, replacement ?? "");
		}
		/// <summary>URL-decodes the text in place.</summary>
		public void UrlDecode() { Set(TextFormat.UrlDecode(sb.ToString())); }
	}
}
