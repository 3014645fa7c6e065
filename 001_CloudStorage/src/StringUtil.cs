using System;

namespace CloudStorage {
	/// <summary>The instance half of the sync family's root component: the owner it was made for,
	/// the error a callback left pending, the charset, and the string helpers its subclasses call.</summary>
	internal partial class StringUtil {
		protected internal readonly object ownerArg;
		private Exception pendingError;
		private string charset = "utf-8";
		/// <summary>Serializes the start of the components' operations.</summary>
		protected internal static readonly object StartLock = new object();
		/// <summary>The path separator a folder name ends with.</summary>
		public static readonly string DirectorySeparator = System.IO.Path.DirectorySeparatorChar.ToString();

		/// <summary>Length of a string, 0 for null.</summary>
		public int GetLength(string text) { return text == null ? 0 : text.Length; }
		public int LengthOf(string text) { return GetLength(text); }
		public int TextLength(string text) { return GetLength(text); }
		/// <summary>The text as an int (0 when it is none).</summary>
		public int ToInt(string text) { return (int)ByteArrayHelper.ParseLong((text ?? "").Trim()); }
		/// <summary>Ordinal comparison; null sorts as "".</summary>
		public int Compare(string a, string b) { return string.CompareOrdinal(a ?? "", b ?? ""); }
		public int CompareStrings(string a, string b) { return Compare(a, b); }
		public int CompareNoCase(string a, string b) { return string.Compare(a ?? "", b ?? "", StringComparison.OrdinalIgnoreCase); }
		public int CompareIgnoreCase(string a, string b) { return CompareNoCase(a, b); }

		/// <summary>Runs a "name" or "name=value" config request through the component's whole chain.</summary>
		public string ApplyConfig(string line) {
			ConfigLine setting = new ConfigLine(line);
			ITimeoutSettings component = this as ITimeoutSettings;
			return component != null ? component.GetOrSetConfig(setting) : GetProperty(setting);
		}

		/// <summary>The charset that text is read and written in.</summary>
		public string GetCharset() { return charset; }
		public void SetCharset(string value) { charset = string.IsNullOrEmpty(value) ? "utf-8" : value; }
		/// <summary>Leaves an error for the next S() to throw (null clears it).</summary>
		public void SetPendingError(Exception error) { pendingError = error; }
		/// <summary>Throws the error a callback left pending, once.</summary>
		public void S() {
			Exception error = pendingError;
			pendingError = null;
			if (error != null) throw error is ServiceException ? error : new ServiceException(error);
		}
	}
}
