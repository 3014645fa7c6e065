using System;
using System.Text;

namespace CloudStorage {
	/// <summary>The async family's plain char builder (codec, XML and HTTP header text).</summary>
	internal sealed class TextBuilder {
		private readonly StringBuilder sb;

		public TextBuilder() { sb = new StringBuilder(); }
		public TextBuilder(int capacity) { sb = new StringBuilder(Math.Max(0, capacity)); }
		public TextBuilder(string text) { sb = new StringBuilder(text); }

		public TextBuilder Append(string text) { sb.Append(text); return this; }
		public TextBuilder Append(char c) { sb.Append(c); return this; }
		/// <summary>Inserts chars at index.</summary>
		public void Insert(int index, char[] chars) { sb.Insert(index, chars); }
		public void SetLength(int length) { sb.Length = length; }
		public int GetLength() { return sb.Length; }
		public string GetText() { return sb.ToString(); }
		public override string ToString() { return sb.ToString(); }
	}

	/// <summary>The sync family's plain char builder.</summary>
	internal sealed class CharBuffer {
		private readonly StringBuilder sb;

		public CharBuffer() { sb = new StringBuilder(); }
		public CharBuffer(int capacity) { sb = new StringBuilder(Math.Max(0, capacity)); }
		public CharBuffer(string text) { sb = new StringBuilder(text); }

		public void Append(string text) { sb.Append(text); }
		public void Append(char c) { sb.Append(c); }
		/// <summary>Inserts chars at index.</summary>
		public void Insert(int index, char[] chars) { sb.Insert(index, chars); }
		/// <summary>Sets the length (0 empties it).</summary>
		public void SetLength(int length) { sb.Length = length; }
		public int GetLength() { return sb.Length; }
		public string GetText() { return sb.ToString(); }
		public override string ToString() { return sb.ToString(); }
	}

	/// <summary>A name/value pair of the sync family (headers and query parameters).</summary>
	internal class NameValuePair {
		private string name = "";
		private string value = "";

		public NameValuePair() { }
		public NameValuePair(string name, string value) { this.name = name ?? ""; this.value = value ?? ""; }

		public string GetName() { return name; }
		public string GetValue() { return value; }
		public void SetName(string text) { name = text ?? ""; }
		public void SetValue(string text) { value = text ?? ""; }
		/// <summary>Orders by name, then value (ordinal; case-insensitive unless caseSensitive).</summary>
		public int CompareParts(NameValuePair other, bool caseSensitive) {
			StringComparison how = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
			int r = string.Compare(name, other.name, how);
			return r != 0 ? r : string.Compare(value, other.value, how);
		}
	}

	/// <summary>A name/value pair of the async family (headers and query parameters); base of Header.</summary>
	internal class QueryParam {
		private string name = "";
		private string value = "";

		public QueryParam() { }
		public QueryParam(string name, string value) { this.name = name ?? ""; this.value = value ?? ""; }

		public string GetName() { return name; }
		public string GetValue() { return value; }
		public void SetName(string text) { name = text ?? ""; }
		public void SetValue(string text) { value = text ?? ""; }
		public void SetValue(int number) { value = number.ToString(); }
		/// <summary>Takes "name: value" from a header line split at colon (both trimmed).</summary>
		public void SetFromLine(string line, int colon) { name = line.Substring(0, colon).Trim(); value = line.Substring(colon + 1).Trim(); }
		/// <summary>Appends to the value (a folded header's continuation).</summary>
		public void AppendValue(string text) { value += text; }
		public void SetValue(long number) { value = number.ToString(); }
	}
}
