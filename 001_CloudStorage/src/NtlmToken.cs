using System;

namespace CloudStorage {
	/// <summary>Splits text into tokens at any of a set of delimiter chars (white space unless given),
	/// skipping empty tokens: the status line, an auth challenge ("NTLM token"), proxy lists.</summary>
	internal sealed class NtlmToken {
		private readonly string text;
		private readonly string delimiters;
		private int position;

		public NtlmToken(string text) : this(text, " \t\r\n\f") {
		}

		public NtlmToken(string text, string delimiters) {
			this.text = text ?? "";
			this.delimiters = delimiters ?? "";
		}

		private void SkipDelimiters() {
			while (position < text.Length && delimiters.IndexOf(text[position]) >= 0) position++;
		}

		/// <summary>True while another token follows.</summary>
		public bool HasMoreTokens() {
			SkipDelimiters();
			return position < text.Length;
		}

		/// <summary>The next token; throws when there is none.</summary>
		public string NextToken() {
			if (!HasMoreTokens()) throw new InvalidOperationException("No more tokens.");
			int start = position;
			while (position < text.Length && delimiters.IndexOf(text[position]) < 0) position++;
			return text.Substring(start, position - start);
		}
	}
}
