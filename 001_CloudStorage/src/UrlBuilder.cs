using System;

namespace CloudStorage {
	/// <summary>Adds one query parameter to a URL (Dropbox's BuildQueryUrl): "name=value", the value
	/// percent-encoded, after '?' or, when the URL already has a query, after '&amp;'.</summary>
	internal sealed class UrlBuilder {
		private readonly string url;
		private readonly string name;

		public UrlBuilder(string url, string name) {
			this.url = url ?? "";
			this.name = name ?? "";
		}

		/// <summary>The URL with the parameter set to value.</summary>
		public string D(string value) {
			string separator = url.IndexOf('?') < 0 ? "?" : (url.EndsWith("?", StringComparison.Ordinal) || url.EndsWith("&", StringComparison.Ordinal) ? "" : "&");
			return url + separator + Uri.EscapeDataString(name) + "=" + Uri.EscapeDataString(value ?? "");
		}
	}
}
