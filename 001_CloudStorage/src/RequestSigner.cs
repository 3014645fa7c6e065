/*
 * Signs requests with AWS Signature Version 4. Sign builds the canonical request from the method,
 * path, sorted encoded query and sorted lower-case headers, hashes it into the string to sign,
 * derives a signing key by chaining HMAC-SHA256 over the scope parts, and writes the Authorization
 * value into the given TextBuffer. It changes the caller's header list in place, so the request
 * must be sent with exactly those headers. SetCredentials must run before Sign. The canonical
 * request and string to sign stay readable afterwards through the getters.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>Signs AWS REST requests with Signature Version 4 (AWS4-HMAC-SHA256): the canonical request,
	/// the string to sign and the Authorization header value. Digests travel in TextBuffers as raw chars
	/// (one char a byte), hex where the protocol wants hex.</summary>
	internal sealed class RequestSigner {
		private readonly object context;
		private string accessKey = "", secretKey = "", service = "";
		private string canonicalRequest = "", stringToSign = "";

		public RequestSigner(object context) { this.context = context; }

		public void Reset() { accessKey = secretKey = service = canonicalRequest = stringToSign = ""; }
		public void SetCredentials(string accessKeyId, string secretAccessKey, string serviceName) {
			accessKey = accessKeyId ?? ""; secretKey = secretAccessKey ?? ""; service = serviceName ?? "";
		}
		public string GetCanonicalRequest() { return canonicalRequest; }
		public string GetStringToSign() { return stringToSign; }

		/// <summary>Adds x-amz-date (and, for S3, x-amz-content-sha256) to headers and returns the Authorization
		/// value. The query is taken from queryParams; the host and path from url. With unsignedPayload the
		/// payload is not hashed (UNSIGNED-PAYLOAD).</summary>
		public void Sign(bool unsignedPayload, string method, string region, string url, ObjectList queryParams, ObjectList headers, string payloadHash, TextBuffer authorization) {
			Uri uri = new Uri(url);
			// Basic ISO 8601 form in UTC; its first eight chars become the date part of the scope.
			string now = DateTime.UtcNow.ToString("yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture);
			// An empty or null payloadHash stands for an empty body and becomes the hex SHA-256 of
			// zero bytes; any other value is used as given.
			string payload = unsignedPayload ? "UNSIGNED-PAYLOAD" : (string.IsNullOrEmpty(payloadHash) ? Hex(Hash(new byte[0])) : payloadHash);
			SetHeader(headers, "x-amz-date", now);
			// Both headers are added before canonicalization, so they are part of what gets
			// signed.
			if (service == "s3") SetHeader(headers, "x-amz-content-sha256", payload);

			SortedDictionary<string, string> canonicalHeaders = new SortedDictionary<string, string>(StringComparer.Ordinal);
			// The host is always signed and comes from url; a non-default port is kept, giving for
			// example host:8443.
			canonicalHeaders["host"] = uri.IsDefaultPort ? uri.Host : uri.Host + ":" + uri.Port;
			for (int i = 0; i < headers.Count; i++) {
				NameValuePair h = (NameValuePair)headers[i];
				string name = h.GetName().Trim().ToLowerInvariant();
				// These names never appear in SignedHeaders, so their values can differ without
				// breaking the signature.
				if (name == "authorization" || name == "content-length" || name == "expect" || name == "user-agent") continue;
				// Trims the value and collapses runs of spaces, so "a   b " becomes "a b"; only
				// the space char is treated this way.
				string value = string.Join(" ", (h.GetValue() ?? "").Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
				// A repeated name keeps one entry, with its values joined by commas in list order.
				canonicalHeaders[name] = canonicalHeaders.ContainsKey(name) ? canonicalHeaders[name] + "," + value : value;
			}
			List<string> query = new List<string>();
			if (queryParams != null)
				for (int i = 0; i < queryParams.Count; i++) {
					NameValuePair q = (NameValuePair)queryParams[i];
					query.Add(Encode(q.GetName()) + "=" + Encode(q.GetValue()));
				}
			// Sorting happens after encoding, so the order follows the encoded names and values.
			query.Sort(StringComparer.Ordinal);

			string path = uri.AbsolutePath.Length == 0 ? "/" : uri.AbsolutePath;
			// For services other than s3, each path segment is encoded again on top of Uri's
			// escaping; splitting on '/' keeps the slashes themselves.
			if (service != "s3") {
				string[] segments = path.Split('/');
				for (int i = 0; i < segments.Length; i++) segments[i] = Encode(segments[i]);
				path = string.Join("/", segments);
			}
			StringBuilder canonical = new StringBuilder();
			canonical.Append(method).Append('\n').Append(path).Append('\n').Append(string.Join("&", query)).Append('\n');
			foreach (KeyValuePair<string, string> h in canonicalHeaders) canonical.Append(h.Key).Append(':').Append(h.Value).Append('\n');
			string signedHeaders = string.Join(";", canonicalHeaders.Keys);
			// The blank line ends the header block, as the canonical form requires.
			canonical.Append('\n').Append(signedHeaders).Append('\n').Append(payload);
			canonicalRequest = canonical.ToString();

			string scope = now.Substring(0, 8) + "/" + region + "/" + service + "/aws4_request";
			stringToSign = "AWS4-HMAC-SHA256\n" + now + "\n" + scope + "\n" + Hex(Hash(Encoding.UTF8.GetBytes(canonicalRequest)));
			byte[] key = Encoding.UTF8.GetBytes("AWS4" + secretKey);
			// The scope splits into date, region, service and aws4_request, so the key is HMAC'd
			// four times in that order, starting from "AWS4" plus the secret.
			foreach (string part in scope.Split('/')) key = Hmac(key, part);
			authorization.SetText("AWS4-HMAC-SHA256 Credential=" + accessKey + "/" + scope + ", SignedHeaders=" + signedHeaders
				+ ", Signature=" + Hex(Hmac(key, stringToSign)));
		}

		private static void SetHeader(ObjectList headers, string name, string value) {
			for (int i = 0; i < headers.Count; i++) {
				NameValuePair h = (NameValuePair)headers[i];
				if (string.Equals(h.GetName(), name, StringComparison.OrdinalIgnoreCase)) { h.SetValue(value); return; }
			}
			headers.Add(new NameValuePair(name, value));
		}

		/// <summary>RFC 3986 percent-encoding of a value (unreserved chars stay).</summary>
		private static string Encode(string value) { return TextFormat.UrlEncode(value); }
		public static void UrlEncode(string value, TextBuffer result) { result.SetText(Encode(value)); }

		/// <summary>
		/// A text whose chars are all at most 0xFF is read one byte per char, which is how raw
		/// digests are stored; any wider char switches the whole text to UTF-8.
		/// </summary>
		private static byte[] Bytes(TextBuffer text) {
			string s = text.GetText();
			foreach (char c in s) if (c > 0xFF) return Encoding.UTF8.GetBytes(s);
			return TextFormat.RawBytes(s);
		}
		private static byte[] Hash(byte[] data) { using (SHA256 sha = SHA256.Create()) return sha.ComputeHash(data); }
		private static byte[] Hmac(byte[] key, string text) { using (HMACSHA256 h = new HMACSHA256(key)) return h.ComputeHash(Encoding.UTF8.GetBytes(text)); }
		internal static string Hex(byte[] data) {
			StringBuilder sb = new StringBuilder(data.Length * 2);
			foreach (byte b in data) sb.Append(b.ToString("x2"));
			return sb.ToString();
		}

		/// <summary>The SHA-256 digest of the text's bytes, as raw chars.</summary>
		public static void Sha256(TextBuffer data, TextBuffer result) { byte[] d = Hash(Bytes(data)); result.SetText(TextFormat.Raw(d, 0, d.Length)); }
		/// <summary>The SHA-256 digest of the text's bytes, in lower-case hex.</summary>
		public static void Sha256Hex(TextBuffer data, TextBuffer result) { result.SetText(Hex(Hash(Bytes(data)))); }
		public static void ToHex(TextBuffer raw, TextBuffer result) { result.SetText(Hex(Bytes(raw))); }
		/// <summary>
		/// Reads pairs of hex digits after trimming; an odd last digit is dropped, so "abc" gives
		/// the single byte 0xab, and a non-hex pair makes byte.Parse throw.
		/// </summary>
		public static void FromHex(TextBuffer hex, TextBuffer result) {
			string h = hex.GetText().Trim();
			byte[] d = new byte[h.Length / 2];
			for (int i = 0; i < d.Length; i++) d[i] = byte.Parse(h.Substring(i * 2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
			result.SetText(TextFormat.Raw(d, 0, d.Length));
		}
	}
}
