using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>Azure Storage Shared Key signing (Blob and File services): the Authorization header of a request
	/// (W), a service SAS signature (J), and the path encoding of blob and file names (C).</summary>
	internal sealed class SharedKeySigner {
		private string account = "";
		private string key = "";
		private long contentLength = -1;
		private string lastStringToSign = "";

		public SharedKeySigner(object config) {
		}

		/// <summary>Forgets the content length and the last string to sign.</summary>
		public void K() {
			contentLength = -1;
			lastStringToSign = "";
		}

		/// <summary>The account name and its (base64) access key.</summary>
		public void R(string accountName, string accessKey) {
			account = accountName ?? "";
			key = accessKey ?? "";
		}

		/// <summary>The body length of the next signed request, when the body is not in the header list.</summary>
		public void n(long length) { contentLength = length; }

		/// <summary>The last string that was signed.</summary>
		public string r() { return lastStringToSign; }

		/// <summary>Appends a blob or file name to a URL, each path segment percent-encoded.</summary>
		public static void C(string name, TextBuffer2 url) {
			string[] parts = (name ?? "").Split('/');
			for (int i = 0; i < parts.Length; i++) {
				if (i > 0) url.Append('/');
				url.Append(Uri.EscapeDataString(parts[i]));
			}
		}

		/// <summary>Signs a request: adds x-ms-date to the headers when missing and writes
		/// "SharedKey account:signature" to output. url is the request's URL (its path is used), queryParams the
		/// query parameters, headers the request headers.</summary>
		public void W(string method, string url, ObjectList2 queryParams, ObjectList2 headers, TextBuffer2 output) {
			if (Find(headers, "x-ms-date") == null && Find(headers, "Date") == null)
				headers.Add(new Header("x-ms-date", DateTime.UtcNow.ToString("R", CultureInfo.InvariantCulture)));
			string length = Find(headers, "Content-Length");
			if (length == null && contentLength > 0) length = contentLength.ToString(CultureInfo.InvariantCulture);
			// The length set by n() is the next request's only.
			contentLength = -1;
			if (length == "0") length = "";
			StringBuilder s = new StringBuilder();
			s.Append(method.ToUpperInvariant()).Append('\n');
			s.Append(Find(headers, "Content-Encoding") ?? "").Append('\n');
			s.Append(Find(headers, "Content-Language") ?? "").Append('\n');
			s.Append(length ?? "").Append('\n');
			s.Append(Find(headers, "Content-MD5") ?? "").Append('\n');
			s.Append(Find(headers, "Content-Type") ?? "").Append('\n');
			s.Append(Find(headers, "Date") ?? "").Append('\n');
			s.Append(Find(headers, "If-Modified-Since") ?? "").Append('\n');
			s.Append(Find(headers, "If-Match") ?? "").Append('\n');
			s.Append(Find(headers, "If-None-Match") ?? "").Append('\n');
			s.Append(Find(headers, "If-Unmodified-Since") ?? "").Append('\n');
			s.Append(Find(headers, "Range") ?? "").Append('\n');
			// Canonicalized headers: the x-ms- headers, lower-case names in order, one "name:value" a line.
			SortedDictionary<string, string> msHeaders = new SortedDictionary<string, string>(StringComparer.Ordinal);
			for (int i = 0; i < headers.Count; i++) {
				QueryParam h = (QueryParam)headers[i];
				string name = h.GetName().Trim().ToLowerInvariant();
				if (!name.StartsWith("x-ms-", StringComparison.Ordinal)) continue;
				string value = h.GetValue().Trim();
				msHeaders[name] = msHeaders.ContainsKey(name) ? msHeaders[name] + "," + value : value;
			}
			foreach (KeyValuePair<string, string> h in msHeaders) s.Append(h.Key).Append(':').Append(h.Value).Append('\n');
			// Canonicalized resource: /account/path, then each query parameter "\nname:value" by name.
			s.Append('/').Append(account).Append(PathOf(url));
			SortedDictionary<string, List<string>> query = new SortedDictionary<string, List<string>>(StringComparer.Ordinal);
			if (queryParams != null) {
				for (int i = 0; i < queryParams.Count; i++) {
					QueryParam q = (QueryParam)queryParams[i];
					string name = q.GetName().ToLowerInvariant();
					if (!query.ContainsKey(name)) query[name] = new List<string>();
					query[name].Add(q.GetValue());
				}
			}
			foreach (KeyValuePair<string, List<string>> q in query) {
				q.Value.Sort(StringComparer.Ordinal);
				s.Append('\n').Append(q.Key).Append(':').Append(string.Join(",", q.Value.ToArray()));
			}
			output.Set("SharedKey " + account + ":" + Sign(s.ToString()));
		}

		/// <summary>The signature of a service SAS (version 2018-03-28) for a resource of a service ("blob", "file"):
		/// resource is "container/blob" or "share/path"; the SAS fields are read from queryParams.</summary>
		public void J(string service, string resource, ObjectList2 queryParams, TextBuffer2 output) {
			string res = (resource ?? "").TrimStart('/');
			StringBuilder s = new StringBuilder();
			s.Append(Param(queryParams, "sp")).Append('\n');
			s.Append(Param(queryParams, "st")).Append('\n');
			s.Append(Param(queryParams, "se")).Append('\n');
			s.Append('/').Append(service).Append('/').Append(account).Append('/').Append(res).Append('\n');
			s.Append(Param(queryParams, "si")).Append('\n');
			s.Append(Param(queryParams, "sip")).Append('\n');
			s.Append(Param(queryParams, "spr")).Append('\n');
			s.Append(Param(queryParams, "sv")).Append('\n');
			s.Append(Param(queryParams, "rscc")).Append('\n');
			s.Append(Param(queryParams, "rscd")).Append('\n');
			s.Append(Param(queryParams, "rsce")).Append('\n');
			s.Append(Param(queryParams, "rscl")).Append('\n');
			s.Append(Param(queryParams, "rsct"));
			output.Set(Sign(s.ToString()));
		}

		private string Sign(string stringToSign) {
			lastStringToSign = stringToSign;
			byte[] secret;
			try {
				secret = Convert.FromBase64String(key);
			} catch (FormatException) {
				throw new ApiException(603, "The access key is not a valid base64 string.");
			}
			using (HMACSHA256 hmac = new HMACSHA256(secret)) {
				return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(stringToSign)));
			}
		}

		private static string PathOf(string url) {
			string u = url ?? "";
			int q = u.IndexOf('?');
			if (q >= 0) u = u.Substring(0, q);
			int scheme = u.IndexOf("://", StringComparison.Ordinal);
			if (scheme >= 0) {
				int slash = u.IndexOf('/', scheme + 3);
				u = slash < 0 ? "/" : u.Substring(slash);
			}
			return u.Length == 0 ? "/" : u;
		}

		private static string Find(ObjectList2 list, string name) {
			if (list == null) return null;
			for (int i = 0; i < list.Count; i++) {
				QueryParam p = (QueryParam)list[i];
				if (string.Equals(p.GetName().Trim(), name, StringComparison.OrdinalIgnoreCase)) return p.GetValue().Trim();
			}
			return null;
		}

		private static string Param(ObjectList2 list, string name) { return Find(list, name) ?? ""; }
	}
}
