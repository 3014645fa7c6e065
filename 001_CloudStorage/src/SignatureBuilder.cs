using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>AWS Signature Version 4 of the Glacier client: signs a request (method, absolute URL,
	/// query pairs, extra headers, payload hash) and keeps the last canonical request and string to
	/// sign; its static helpers hash, hex-code and URI-encode the raw text buffers of the client.</summary>
	internal sealed class SignatureBuilder {
		private readonly object owner;
		private string accessKey = "";
		private string secretKey = "";
		private string service = "";
		private string canonicalRequest = "";
		private string stringToSign = "";

		public SignatureBuilder(object owner) {
			this.owner = owner;
		}

		/// <summary>Forgets the keys and the last signature.</summary>
		public void x() {
			accessKey = secretKey = service = "";
			canonicalRequest = stringToSign = "";
		}

		/// <summary>Sets the access key, the secret key and the service name ("glacier").</summary>
		public void C(string accessKey, string secretKey, string service) {
			this.accessKey = accessKey ?? "";
			this.secretKey = secretKey ?? "";
			this.service = service ?? "";
		}

		/// <summary>The canonical request of the last signature.</summary>
		public string M() { return canonicalRequest; }
		/// <summary>The string to sign of the last signature.</summary>
		public string H() { return stringToSign; }

		/// <summary>Signs a request: adds its x-amz-date header to headers and puts the Authorization
		/// value in authorization. The path is URI-encoded once more unless encodedOnce (S3's rule).</summary>
		public void n(bool encodedOnce, string method, string region, string url, ObjectList2 query, ObjectList2 headers, string payloadHash, TextBuffer2 authorization) {
			Uri uri = new Uri(url);
			DateTime now = DateTime.UtcNow;
			string amzDate = now.ToString("yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture);
			string date = now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
			headers.Add(new Header("x-amz-date", amzDate));

			// Canonical URI: every path segment encoded (again).
			StringBuilder path = new StringBuilder();
			string rawPath = uri.AbsolutePath.Length == 0 ? "/" : uri.AbsolutePath;
			string[] segments = rawPath.Split('/');
			for (int i = 0; i < segments.Length; i++) {
				if (i > 0) path.Append('/');
				path.Append(encodedOnce ? segments[i] : Encode(segments[i]));
			}

			// Canonical query: the pairs URI-encoded, sorted by name, then value.
			List<KeyValuePair<string, string>> pairs = new List<KeyValuePair<string, string>>();
			if (query != null) {
				foreach (object item in query) {
					QueryParam param = item as QueryParam;
					if (param != null) pairs.Add(new KeyValuePair<string, string>(Encode(param.GetName()), Encode(param.GetValue())));
				}
			}
			pairs.Sort((a, b) => {
				int byName = string.CompareOrdinal(a.Key, b.Key);
				return byName != 0 ? byName : string.CompareOrdinal(a.Value, b.Value);
			});
			StringBuilder canonicalQuery = new StringBuilder();
			foreach (KeyValuePair<string, string> pair in pairs) {
				if (canonicalQuery.Length > 0) canonicalQuery.Append('&');
				canonicalQuery.Append(pair.Key).Append('=').Append(pair.Value);
			}

			// Canonical headers: host and the listed headers, lower-case names, sorted, values trimmed.
			SortedDictionary<string, string> signed = new SortedDictionary<string, string>(StringComparer.Ordinal);
			signed["host"] = uri.IsDefaultPort ? uri.Host : uri.Host + ":" + uri.Port.ToString(CultureInfo.InvariantCulture);
			foreach (object item in headers) {
				QueryParam header = item as QueryParam;
				if (header == null) continue;
				string name = header.GetName().Trim().ToLowerInvariant();
				string value = string.Join(" ", header.GetValue().Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
				string existing;
				signed[name] = signed.TryGetValue(name, out existing) ? existing + "," + value : value;
			}
			StringBuilder canonicalHeaders = new StringBuilder();
			foreach (KeyValuePair<string, string> header in signed) canonicalHeaders.Append(header.Key).Append(':').Append(header.Value).Append('\n');
			string signedHeaders = string.Join(";", new List<string>(signed.Keys).ToArray());

			if (string.IsNullOrEmpty(payloadHash)) payloadHash = Hex(Sha256(new byte[0]));
			canonicalRequest = method + "\n" + path + "\n" + canonicalQuery + "\n" + canonicalHeaders + "\n" + signedHeaders + "\n" + payloadHash;
			string scope = date + "/" + region + "/" + service + "/aws4_request";
			stringToSign = "AWS4-HMAC-SHA256\n" + amzDate + "\n" + scope + "\n" + Hex(Sha256(Encoding.UTF8.GetBytes(canonicalRequest)));

			byte[] key = Hmac(Encoding.UTF8.GetBytes("AWS4" + secretKey), date);
			key = Hmac(key, region);
			key = Hmac(key, service);
			key = Hmac(key, "aws4_request");
			string signature = Hex(Hmac(key, stringToSign));
			authorization.Set("AWS4-HMAC-SHA256 Credential=" + accessKey + "/" + scope + ", SignedHeaders=" + signedHeaders + ", Signature=" + signature);
		}

		/// <summary>Appends value URI-encoded as one path segment or query part (RFC 3986 unreserved chars kept).</summary>
		public static void W(string value, TextBuffer2 output) {
			output.Append(Encode(value));
		}

		/// <summary>result = the raw SHA-256 digest of the raw text of data.</summary>
		public static void r(TextBuffer2 data, TextBuffer2 result) {
			result.Clear();
			result.AppendBytes(Sha256(TextFormat.RawBytes(data.GetText())));
		}

		/// <summary>result = the lower-case hex of the raw text of data.</summary>
		public static void I(TextBuffer2 data, TextBuffer2 result) {
			result.Set(Hex(TextFormat.RawBytes(data.GetText())));
		}

		/// <summary>result = the raw bytes of the hex text in data.</summary>
		public static void U(TextBuffer2 hex, TextBuffer2 result) {
			result.Clear();
			result.AppendBytes(TextFormat.FromHex(hex.GetText()));
		}

		/// <summary>result = the lower-case hex SHA-256 of the raw text of data.</summary>
		public static void S(TextBuffer2 data, TextBuffer2 result) {
			result.Set(Hex(Sha256(TextFormat.RawBytes(data.GetText()))));
		}

		private static string Encode(string value) {
			StringBuilder encoded = new StringBuilder();
			foreach (byte b in Encoding.UTF8.GetBytes(value ?? "")) {
				char c = (char)b;
				if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9') || c == '-' || c == '_' || c == '.' || c == '~') encoded.Append(c);
				else encoded.Append('%').Append(b.ToString("X2"));
			}
			return encoded.ToString();
		}

		private static byte[] Sha256(byte[] data) {
			using (SHA256 hash = SHA256.Create()) return hash.ComputeHash(data);
		}

		private static byte[] Hmac(byte[] key, string text) {
			using (HMACSHA256 hmac = new HMACSHA256(key)) return hmac.ComputeHash(Encoding.UTF8.GetBytes(text));
		}

		private static string Hex(byte[] data) {
			StringBuilder hex = new StringBuilder(data.Length * 2);
			foreach (byte b in data) hex.Append(b.ToString("x2"));
			return hex.ToString();
		}
	}
}
