/*
 * Parses a URL into one-element slots that also carry the previous request's scheme, host, port
 * and path, so a relative redirect reuses them. The fragment is dropped first. Next the authority
 * is split into credentials, host and port. The scheme is then checked, a relative path is
 * resolved against the old path, dot segments are removed and the path and query are
 * percent-encoded.
 */
using System;
using System.Text;

namespace CloudStorage {
	internal static partial class StringUtil2 {
		/// <summary>
		/// Splits a URL into scheme, host, path, query, user, password and port (one-element result slots).
		/// A relative URL (a redirect's Location) keeps the scheme, host and port already in the slots and is
		/// resolved against the path slot. secure is set for the https scheme; the port defaults by scheme.
		/// encodeUrl escapes the path (on a redirect only with encodeRedirect), encodeQuery the query, in charset.
		/// </summary>
		public static void C(string url, string[] scheme, string[] host, string[] path, string[] query, string[] user, string[] password,
			int[] port, bool[] secure, bool redirect, bool encodeUrl, bool encodeQuery, bool encodeRedirect,
			string httpScheme, int httpPort, string httpsScheme, int httpsPort, string charset, object codec) {
			string rest = url ?? "";
			int hash = rest.IndexOf('#');
			if (hash >= 0) rest = rest.Substring(0, hash);
			int schemeEnd = rest.IndexOf("://", StringComparison.Ordinal);
			int firstSlash = rest.IndexOf('/');
			string basePath = path[0] ?? "";
			bool absolute = schemeEnd > 0 && (firstSlash < 0 || schemeEnd < firstSlash);
			// A "//host/path" reference keeps the scheme already in the slot.
			if (absolute || rest.StartsWith("//", StringComparison.Ordinal)) {
				if (absolute) {
					scheme[0] = rest.Substring(0, schemeEnd).ToLowerInvariant();
					rest = rest.Substring(schemeEnd + 3);
				} else {
					rest = rest.Substring(2);
				}
				// For "user:pw@host:8080/a?b", the authority is "user:pw@host:8080" and rest is
				// "/a?b".
				int authorityEnd = rest.IndexOfAny(new[] { '/', '?' });
				string authority = authorityEnd < 0 ? rest : rest.Substring(0, authorityEnd);
				rest = authorityEnd < 0 ? "" : rest.Substring(authorityEnd);
				int at = authority.LastIndexOf('@');
				if (at >= 0) {
					string credentials = authority.Substring(0, at);
					authority = authority.Substring(at + 1);
					int colon = credentials.IndexOf(':');
					user[0] = Uri.UnescapeDataString(colon < 0 ? credentials : credentials.Substring(0, colon));
					password[0] = colon < 0 ? "" : Uri.UnescapeDataString(credentials.Substring(colon + 1));
				}
				int portStart = authority.LastIndexOf(':');
				// In "[::1]:443" the last colon follows ']' and marks a port. In "[::1]" the ']'
				// comes after the last colon, so there is no port.
				if (authority.StartsWith("[", StringComparison.Ordinal) && authority.IndexOf(']') > portStart) portStart = -1;
				port[0] = EqualsIgnoreCase(scheme[0], httpsScheme) ? httpsPort : httpPort;
				if (portStart >= 0) {
					int value;
					if (!int.TryParse(authority.Substring(portStart + 1), out value)) throw new ApiException(153, "Invalid port in URL: " + url);
					port[0] = value;
					authority = authority.Substring(0, portStart);
				}
				host[0] = authority.Trim('[', ']');
				basePath = "/";
			}
			// The scheme is checked after parsing, so a relative URL also fails here when the
			// scheme slot holds anything other than the two schemes.
			if (!EqualsIgnoreCase(scheme[0], httpScheme) && !EqualsIgnoreCase(scheme[0], httpsScheme)) throw new ApiException(153, "Specified URLScheme (" + scheme[0] + ") is invalid.");
			secure[0] = EqualsIgnoreCase(scheme[0], httpsScheme);
			int question = rest.IndexOf('?');
			string pathPart = question < 0 ? rest : rest.Substring(0, question);
			string queryPart = question < 0 ? "" : rest.Substring(question + 1);
			// With a base of "/dir/file?old" and the URL "?new", the path becomes "/dir/file" and
			// the query becomes "new".
			if (pathPart.Length == 0) {
				pathPart = absolute ? "/" : (basePath.Length == 0 ? "/" : StripQuery(basePath));
			} else if (!pathPart.StartsWith("/", StringComparison.Ordinal)) {
				string directory = StripQuery(basePath);
				int lastSlash = directory.LastIndexOf('/');
				pathPart = (lastSlash < 0 ? "/" : directory.Substring(0, lastSlash + 1)) + pathPart;
			}
			pathPart = RemoveDotSegments(pathPart);
			Encoding encoding = GetCharsetEncoding(charset);
			// The query's kept set also includes '?'; bytes outside both sets become %XX.
			if (encodeUrl && (!redirect || encodeRedirect)) pathPart = EscapeUnsafe(pathPart, encoding, "/%:@!$&'()*+,;=-._~");
			if (encodeQuery) queryPart = EscapeUnsafe(queryPart, encoding, "/%:@!$&'()*+,;=-._~?");
			path[0] = pathPart;
			query[0] = queryPart;
		}

		/// <summary>Text in an encoding.</summary>
		public static byte[] GetBytes(string text, Encoding encoding) { return (encoding ?? Encoding.UTF8).GetBytes(text ?? ""); }

		private static string StripQuery(string path) {
			int question = path.IndexOf('?');
			return question < 0 ? path : path.Substring(0, question);
		}

		/// <summary>
		/// "/a/b/../c/./d" becomes "/a/c/d". The Count &gt; 1 check keeps the leading empty
		/// segment, so "/../x" gives "/x". A trailing "." or ".." adds "", so "/a/b/.." gives
		/// "/a/".
		/// </summary>
		private static string RemoveDotSegments(string path) {
			if (path.IndexOf("/.", StringComparison.Ordinal) < 0) return path;
			string[] segments = path.Split('/');
			System.Collections.Generic.List<string> output = new System.Collections.Generic.List<string>();
			for (int i = 0; i < segments.Length; i++) {
				string segment = segments[i];
				if (segment == ".") {
					if (i == segments.Length - 1) output.Add("");
				} else if (segment == "..") {
					if (output.Count > 1) output.RemoveAt(output.Count - 1);
					if (i == segments.Length - 1) output.Add("");
				} else {
					output.Add(segment);
				}
			}
			string result = string.Join("/", output.ToArray());
			return result.StartsWith("/", StringComparison.Ordinal) ? result : "/" + result;
		}

		/// <summary>
		/// An unknown charset name falls back to UTF-8 and does not throw.
		/// </summary>
		private static Encoding GetCharsetEncoding(string charset) {
			try {
				return string.IsNullOrEmpty(charset) ? Encoding.UTF8 : Encoding.GetEncoding(charset);
			} catch (ArgumentException) {
				return Encoding.UTF8;
			}
		}

		/// <summary>Percent-encodes every byte that is not a letter, digit or one of the kept characters.</summary>
		private static string EscapeUnsafe(string text, Encoding encoding, string keep) {
			StringBuilder result = new StringBuilder();
			// The text is encoded byte by byte, so "é" in UTF-8 becomes "%C3%A9" and a space
			// becomes "%20". The hex digits are upper case.
			foreach (byte b in encoding.GetBytes(text)) {
				char c = (char)b;
				if (b < 128 && (char.IsLetterOrDigit(c) || keep.IndexOf(c) >= 0)) result.Append(c);
				else result.Append('%').Append(b.ToString("X2"));
			}
			return result.ToString();
		}
	}
}
