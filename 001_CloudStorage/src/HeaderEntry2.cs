namespace CloudStorage {
	/// <summary>A request header read from "Name: value" text lines; a continuation line extends the value.</summary>
	internal sealed class HeaderEntry2 : NameValuePair {
		/// <summary>The name is the first count chars of line.</summary>
		public void SetName(string line, int count) { SetName((line ?? "").Substring(0, System.Math.Min(count, (line ?? "").Length)).Trim()); }
		public void AppendValue(string text) { SetValue(GetValue() + text); }
	}
}
