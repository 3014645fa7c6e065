using System.Text.RegularExpressions;

namespace CloudStorage {
	/// <summary>Regular-expression helpers of the sync family.</summary>
	internal sealed partial class PatternMatcher {
		/// <summary>Replaces each match of pattern in text by replacement ($1.. for groups).</summary>
		public static string Replace(string text, string pattern, string replacement) { return Regex.Replace(text, pattern, replacement); }
	}
}
