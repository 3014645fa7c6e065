using System;
using System.Globalization;

namespace CloudStorage {
	/// <summary>An HTTP cookie of the HTTP component: sent in the Cookie header as "name=value" and
	/// read from Set-Cookie response headers.</summary>
	internal sealed class Cookie {
		private string name = "";
		private string value = "";
		private string domain = "";
		private string path = "";
		private string expires = "";
		private bool secure;
		private bool enabled = true;

		public Cookie() {
		}

		public Cookie(string name, string value, string domain, string path, string expires, bool secure, bool enabled) {
			this.name = name ?? "";
			this.value = value ?? "";
			this.domain = domain ?? "";
			this.path = path ?? "";
			this.expires = expires ?? "";
			this.secure = secure;
			this.enabled = enabled;
		}

		/// <summary>Name.</summary>
		public string GetName() { return name; }
		/// <summary>Value.</summary>
		public string GetValue() { return value; }
		/// <summary>Domain.</summary>
		public string GetDomain() { return domain; }
		/// <summary>Path.</summary>
		public string GetPath() { return path; }
		/// <summary>Expiry date as the server sent it ("" for a session cookie).</summary>
		public string GetExpires() { return expires; }
		/// <summary>Secure flag.</summary>
		public bool IsSecure() { return secure; }

		/// <summary>True while the cookie is still valid: a session cookie, or an expiry date not yet passed.</summary>
		public bool IsValid() {
			if (expires.Length == 0) return true;
			DateTime when;
			if (!DateTime.TryParse(expires, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out when)) return true;
			return when > DateTime.UtcNow;
		}

		/// <summary>Parses a Set-Cookie header value; null when it has no name.</summary>
		public static Cookie Parse(string header) {
			if (header == null) return null;
			string[] parts = header.Split(';');
			int eq = parts[0].IndexOf('=');
			if (eq <= 0) return null;
			Cookie cookie = new Cookie(parts[0].Substring(0, eq).Trim(), parts[0].Substring(eq + 1).Trim(), "", "", "", false, true);
			for (int i = 1; i < parts.Length; i++) {
				string attribute = parts[i].Trim();
				int sep = attribute.IndexOf('=');
				string key = (sep < 0 ? attribute : attribute.Substring(0, sep)).Trim().ToLowerInvariant();
				string val = sep < 0 ? "" : attribute.Substring(sep + 1).Trim();
				switch (key) {
					case "domain": cookie.domain = val; break;
					case "path": cookie.path = val; break;
					case "expires": cookie.expires = val; break;
					case "max-age":
						long seconds;
						if (long.TryParse(val, NumberStyles.Integer, CultureInfo.InvariantCulture, out seconds))
							cookie.expires = DateTime.UtcNow.AddSeconds(seconds).ToString("R", CultureInfo.InvariantCulture);
						break;
					case "secure": cookie.secure = true; break;
				}
			}
			return cookie;
		}

		/// <summary>Two cookies are the same cookie when name, domain and path match.</summary>
		public override bool Equals(object obj) {
			Cookie other = obj as Cookie;
			return other != null && other.name == name && string.Equals(other.domain, domain, StringComparison.OrdinalIgnoreCase) && other.path == path;
		}

		public override int GetHashCode() {
			return name.GetHashCode();
		}

		/// <summary>The cookie as the Cookie request header carries it.</summary>
		public override string ToString() {
			return name + "=" + value;
		}
	}
}
