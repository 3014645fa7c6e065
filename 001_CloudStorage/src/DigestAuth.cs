/*
 * Implements HTTP Digest authentication. ReadChallenge parses a challenge header into a
 * case-insensitive map, and SetCredentials stores the user and password. BuildAuthorization hashes
 * the credentials with the challenge fields into the value that GetAuthorization returns. The
 * nonce count carries over between builds and restarts only on Reset or when a new challenge
 * brings a different nonce. Call ReadChallenge and SetCredentials before BuildAuthorization; any
 * challenge field that is absent reads as "".
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>HTTP Digest authentication (RFC 7616) of the HTTP component: reads the server's (or
	/// proxy's) challenge, then builds the Authorization value for a request.</summary>
	internal sealed class DigestAuth {
		private readonly Dictionary<string, string> challenge = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private string user = "";
		private string password = "";
		private string authorization = "";
		/// <summary>
		/// Incremented before each build, so the first request after a reset sends nc=00000001.
		/// </summary>
		private int nonceCount;

		public DigestAuth() {
		}

		/// <summary>Forgets the challenge and the last value.</summary>
		public void Reset() {
			challenge.Clear();
			authorization = "";
			nonceCount = 0;
		}

		/// <summary>Reads a "Digest realm=..., nonce=..., qop=..." challenge.</summary>
		public void ReadChallenge(string header) {
			// The previous nonce is taken before the map is cleared, so the check after parsing
			// can tell whether the server sent the same nonce again.
			string lastNonce;
			challenge.TryGetValue("nonce", out lastNonce);
			challenge.Clear();
			string text = (header ?? "").Trim();
			// Strips the six-letter scheme name, matched in any case.
			if (text.StartsWith("digest", StringComparison.OrdinalIgnoreCase)) text = text.Substring(6);
			int i = 0;
			while (i < text.Length) {
				while (i < text.Length && (text[i] == ',' || char.IsWhiteSpace(text[i]))) i++;
				int eq = text.IndexOf('=', i);
				if (eq < 0) break;
				string key = text.Substring(i, eq - i).Trim();
				i = eq + 1;
				string value;
				// A quoted value runs to the next quote, so commas inside it stay in the value;
				// with no closing quote it takes the rest of the text.
				if (i < text.Length && text[i] == '"') {
					int close = text.IndexOf('"', i + 1);
					if (close < 0) close = text.Length;
					value = text.Substring(i + 1, close - i - 1);
					i = close + 1;
				} else {
					// An unquoted value ends at the next comma and is trimmed.
					int comma = text.IndexOf(',', i);
					if (comma < 0) comma = text.Length;
					value = text.Substring(i, comma - i).Trim();
					i = comma;
				}
				// A key that appears twice keeps its last value.
				challenge[key] = value;
			}
			string nonce;
			// The count restarts when the nonce is missing or differs from the previous one.
			if (!challenge.TryGetValue("nonce", out nonce) || nonce != lastNonce) nonceCount = 0;
		}

		/// <summary>The user and password to answer with.</summary>
		public void SetCredentials(string user, string password) {
			this.user = user ?? "";
			this.password = password ?? "";
		}

		/// <summary>Builds the value for a request: its method, its URI and its body (for qop=auth-int).</summary>
		public void BuildAuthorization(string method, string uri, byte[] body) {
			string realm = Value("realm");
			string nonce = Value("nonce");
			string opaque = Value("opaque");
			string algorithm = Value("algorithm");
			if (algorithm.Length == 0) algorithm = "MD5";
			string qop = "";
			// "auth" is preferred over "auth-int" wherever it appears, so "auth-int, auth" gives
			// auth; an empty qop list leaves qop empty.
			foreach (string option in Value("qop").Split(',')) {
				string candidate = option.Trim().ToLowerInvariant();
				if (candidate == "auth") { qop = "auth"; break; }
				if (candidate == "auth-int") qop = "auth-int";
			}
			bool session = algorithm.EndsWith("-sess", StringComparison.OrdinalIgnoreCase);
			// Any algorithm not starting with SHA-256 is hashed with MD5.
			string hashName = algorithm.StartsWith("SHA-256", StringComparison.OrdinalIgnoreCase) ? "SHA256" : "MD5";
			// The client nonce is the first 16 hex characters of the hash of a fresh GUID.
			string cnonce = Hash(hashName, Guid.NewGuid().ToString()).Substring(0, 16);
			// Eight-digit lowercase hex, so the third build sends "00000003".
			string nc = (++nonceCount).ToString("x8");

			string ha1 = Hash(hashName, user + ":" + realm + ":" + password);
			// For -sess algorithms, HA1 becomes H(H(user:realm:password):nonce:cnonce).
			if (session) ha1 = Hash(hashName, ha1 + ":" + nonce + ":" + cnonce);
			string a2 = (method ?? "") + ":" + (uri ?? "");
			// With auth-int, A2 also carries the body's hash, and a null body is hashed as empty.
			if (qop == "auth-int") a2 += ":" + Hash(hashName, body ?? new byte[0]);
			string ha2 = Hash(hashName, a2);
			// With a qop, the response also covers nc, cnonce and qop; without one, it is
			// H(HA1:nonce:HA2).
			string response = qop.Length > 0
				? Hash(hashName, ha1 + ":" + nonce + ":" + nc + ":" + cnonce + ":" + qop + ":" + ha2)
				: Hash(hashName, ha1 + ":" + nonce + ":" + ha2);

			StringBuilder value = new StringBuilder("Digest ");
			value.Append("username=\"").Append(user).Append("\", realm=\"").Append(realm).Append("\", nonce=\"").Append(nonce);
			value.Append("\", uri=\"").Append(uri).Append("\", response=\"").Append(response).Append("\", algorithm=").Append(algorithm);
			if (opaque.Length > 0) value.Append(", opaque=\"").Append(opaque).Append('"');
			if (qop.Length > 0) value.Append(", qop=").Append(qop).Append(", nc=").Append(nc).Append(", cnonce=\"").Append(cnonce).Append('"');
			authorization = value.ToString();
		}

		/// <summary>The Authorization value that BuildAuthorization built.</summary>
		public string GetAuthorization() {
			return authorization;
		}

		private string Value(string key) {
			string value;
			return challenge.TryGetValue(key, out value) ? value : "";
		}

		private static string Hash(string name, string text) {
			return Hash(name, Encoding.UTF8.GetBytes(text));
		}

		private static string Hash(string name, byte[] data) {
			using (HashAlgorithm hash = name == "SHA256" ? SHA256.Create() : MD5.Create()) {
				StringBuilder hex = new StringBuilder();
				// Lowercase hex with two characters per byte: 32 for MD5 and 64 for SHA-256.
				foreach (byte b in hash.ComputeHash(data)) hex.Append(b.ToString("x2"));
				return hex.ToString();
			}
		}
	}
}
