using System;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// The sync family's mutable string, under all the names its callers use (also the Java-style ones of
	/// CloudTransferClient). Index results are -1 when not found.
	/// </summary>
	internal sealed class TextBuffer {
		private readonly StringBuilder sb = new StringBuilder();

		public TextBuffer() { }
		public TextBuffer(string text) { sb.Append(text); }
		public override string ToString() { return sb.ToString(); }

		// ---- read ----
		public string GetText() { return sb.ToString(); }
		public string getValue() { return sb.ToString(); }
		public string ToText() { return sb.ToString(); }
		public int Length() { return sb.Length; }
		public int GetLength() { return sb.Length; }
		public int getLength() { return sb.Length; }
		public char CharAt(int index) { return sb[index]; }
		public string SubstringFrom(int start) { return start >= sb.Length ? "" : sb.ToString(start, sb.Length - start); }
		public string Substring(int start) { return SubstringFrom(start); }
		public string Substring(int start, int length) {
			start = Math.Max(0, Math.Min(start, sb.Length));
			return sb.ToString(start, Math.Max(0, Math.Min(length, sb.Length - start)));
		}
		public long ToLong() { return TextFormat.ParseLong(sb.ToString()); }
		public int ToInt() { return (int)ToLong(); }
		/// <summary>The text's bytes: one byte a char (the form Base64Decode leaves), UTF-8 when a char is wider.</summary>
		public byte[] ToByteArray() { string s = sb.ToString(); foreach (char c in s) if (c > 0xFF) return Encoding.UTF8.GetBytes(s); return TextFormat.RawBytes(s); }
		/// <summary>The text trimmed, as sent.</summary>
		public string Normalize() { return sb.ToString().Trim(); }

		// ---- set ----
		public void Set(string text) { sb.Clear(); sb.Append(text); }
		public void SetText(string text) { Set(text); }
		public void setValue(string text) { Set(text); }
		public void SetCString(string text) { Set(text == null ? "" : text.Split('\0')[0]); }
		public void CopyFrom(TextBuffer other) { Set(other == null ? "" : other.GetText()); }
		/// <summary>Sets the text to UTF-8 bytes decoded, or, when they are not UTF-8 (a binary key), one char a byte.</summary>
		public void SetBytes(byte[] data) {
			if (data == null) { Set(""); return; }
			try { Set(new UTF8Encoding(false, true).GetString(data)); } catch (DecoderFallbackException) { Set(TextFormat.Raw(data, 0, data.Length)); }
		}
		public void Assign(byte[] data, int count) { Set(data == null ? "" : Encoding.UTF8.GetString(data, 0, count)); }
		/// <summary>Sets the text to the first count chars of text.</summary>
		public void Assign(string text, int count) { Set(text, count); }
		public void Set(string text, int count) { Set(text == null ? "" : text.Substring(0, Math.Max(0, Math.Min(count, text.Length)))); }
		/// <summary>Ends the text at its first NUL char (as a C string would).</summary>
		public void MakeString() { int nul = sb.ToString().IndexOf('\0'); if (nul >= 0) sb.Length = nul; }
		/// <summary>Sets the text to raw chars (bytes) read as UTF-8.</summary>
		public void SetUtf8FromRaw(string raw) { Set(StringUtil2.Utf8FromRaw(raw)); }
		/// <summary>Sets the text to the formatted string (callers build each path afresh with it).</summary>
		public void Format(string format, params object[] args) { Set(TextFormat.Printf(format, args)); }
		public void Clear() { sb.Clear(); }
		public void clear() { sb.Clear(); }
		/// <summary>Base64-decodes the text in place, one char a byte (a key stays binary).</summary>
		public void Base64Decode() { byte[] d = Convert.FromBase64String(sb.ToString().Trim()); Set(TextFormat.Raw(d, 0, d.Length)); }

		// ---- append ----
		public void Append(string text) { sb.Append(text); }
		public void Append(char c) { sb.Append(c); }
		public void Append(long value) { sb.Append(value); }
		/// <summary>Appends the first count chars of text.</summary>
		public void Append(string text, int count) { sb.Append(text ?? "", 0, Math.Min(count, (text ?? "").Length)); }
		public void Append(byte[] data) { if (data != null) sb.Append(TextFormat.Raw(data, 0, data.Length)); }
		public void append(string text) { sb.Append(text); }
		public void append(object value) { sb.Append(value); }
		public void AppendChar(char c) { sb.Append(c); }
		public void AppendInt(int value) { sb.Append(value); }
		public void AppendLong(long value) { sb.Append(value); }
		public void AppendNumber(long value) { sb.Append(value); }
		public void AppendBytes(byte[] data, int count) { sb.Append(TextFormat.Raw(data, 0, count)); }
		public void AppendRange(string text, int start, int count) { sb.Append(text, start, count); }
		public void AppendRange(string text, int start) { sb.Append(text, start, text.Length - start); }
		public void AppendEncoded(string text) { sb.Append(TextFormat.UrlEncode(text)); }
		public void AppendUrlEncoded(string text) { sb.Append(TextFormat.UrlEncode(text)); }
		public void AppendFormat(string format, params object[] args) { sb.Append(TextFormat.Printf(format, args)); }
		/// <summary>Appends uri with each char percent-encoded where encode[c] is true (chars below 128), and suffix.</summary>
		public void FormatUri(string uri, bool[] encode, string suffix) {
			foreach (byte b in Encoding.UTF8.GetBytes(uri ?? "")) {
				if (b < 128 && (encode == null || b >= encode.Length || !encode[b])) sb.Append((char)b);
				else sb.Append('%').Append(b.ToString("X2"));
			}
			sb.Append(suffix);
		}

		// ---- search and compare ----
		public int IndexOf(char c) { return sb.ToString().IndexOf(c); }
		public int IndexOf(string text) { return sb.ToString().IndexOf(text, StringComparison.Ordinal); }
		public int IndexOf(string text, int start) { return start > sb.Length ? -1 : sb.ToString().IndexOf(text, start, StringComparison.Ordinal); }
		public int IndexOfChar(char c) { return IndexOf(c); }
		public int LastIndexOf(char c) { return sb.ToString().LastIndexOf(c); }
		public int LastIndexOf(string text) { return sb.ToString().LastIndexOf(text, StringComparison.Ordinal); }
		public bool Contains(string text) { return IndexOf(text) >= 0; }
		public bool contains(string text) { return Contains(text); }
		public bool StartsWith(string prefix) { return sb.ToString().StartsWith(prefix, StringComparison.Ordinal); }
		public bool startsWith(string prefix) { return StartsWith(prefix); }
		public bool EndsWith(string suffix) { return sb.ToString().EndsWith(suffix, StringComparison.Ordinal); }
		public bool endsWith(string suffix) { return EndsWith(suffix); }
		public bool EqualsText(string text) { return sb.ToString() == text; }
		public bool equalsText(string text) { return EqualsText(text); }
		public bool EqualsIgnoreCase(string text) { return string.Equals(sb.ToString(), text, StringComparison.OrdinalIgnoreCase); }
		public bool Is(string text) { return EqualsIgnoreCase(text); }

		// ---- change in place ----
		public void RemoveStart(int count) { sb.Remove(0, Math.Min(Math.Max(0, count), sb.Length)); }
		public void Skip(int count) { RemoveStart(count); }
		public void KeepFrom(int start) { RemoveStart(start); }
		/// <summary>Keeps the chars from start up to (not including) end.</summary>
		public void KeepRange(int start, int end) {
			string s = sb.ToString();
			start = Math.Max(0, Math.Min(start, s.Length));
			end = Math.Max(start, Math.Min(end, s.Length));
			Set(s.Substring(start, end - start));
		}
		public void Keep(int start, int end) { KeepRange(start, end); }
		public void SetRange(int start, int end) { KeepRange(start, end); }
		/// <summary>Moves the start to position start: the chars before it are dropped (AuthSigner strips scheme and host so).</summary>
		public void SetPos(int start) { if (start > 0) RemoveStart(start); }
		public void Trim() { Set(sb.ToString().Trim()); }
		public void TrimSpaces() { Set(sb.ToString().Trim(' ')); }
		public void TrimChar(char c) { Set(sb.ToString().Trim(c)); }
		public void ToLower() { Set(sb.ToString().ToLowerInvariant()); }
		public void ToLowerCase() { ToLower(); }
		/// <summary>URL-decodes the text in place.</summary>
		public void UrlDecode() { Set(TextFormat.UrlDecode(sb.ToString())); }
		/// <summary>Replaces every occurrence (callers turn "%2F" back into "/", "\\" into "/").</summary>
		public void Replace(string oldText, string newText) { if (!string.IsNullOrEmpty(oldText)) sb.Replace(oldText, newText ?? ""); }
		public void replace(string oldText, string newText) { Replace(oldText, newText); }
	}
}
