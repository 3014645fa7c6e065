using System;

namespace CloudStorage {
	/// <summary>
	/// The HTTP proxy settings of the async family: server, port, credentials, authorization scheme
	/// (0 Basic, 1 Digest, 2 Proprietary, 3 None, 4 NTLM, 5 Negotiate) and SSL mode (0 automatic, 1 always,
	/// 2 never, 3 tunnel); authorizationValue holds a ready Proxy-Authorization value.
	/// </summary>
	internal sealed partial class ProxyData {
		private static readonly string[] SchemeNames = { "Basic", "Digest", "Proprietary", "None", "NTLM", "Negotiate" };
		private string server = "";
		private int port = 80;
		private string user = "";
		private string password = "";
		private int authScheme;
		private int sslMode;
		private bool autoDetect;
		private bool enabled = true;
		private string servicePrincipal = "";
		public string authorizationValue = "";

		public string GetServer() { return server; }
		public string GetProxyServer() { return server; }
		public void SetServer(string value) { server = value ?? ""; }
		public int GetPort() { return port; }
		public int GetProxyPort() { return port; }
		public void SetPort(int value) { port = value; }
		public string GetUser() { return user; }
		public string GetProxyUser() { return user; }
		public void SetUser(string value) { user = value ?? ""; }
		public string GetPassword() { return password; }
		public string GetProxyPassword() { return password; }
		public void SetPassword(string value) { password = value ?? ""; }
		public bool IsAutoDetect() { return autoDetect; }
		public bool GetAutoDetect() { return autoDetect; }
		public int GetAuthScheme() { return authScheme; }
		/// <summary>The authorization scheme's name.</summary>
		public string GetAuthSchemeName() { return authScheme >= 0 && authScheme < SchemeNames.Length ? SchemeNames[authScheme] : authScheme.ToString(); }
		/// <summary>The SSL mode for a request; automatic means a tunnel for https and plain for http.</summary>
		public int GetRequestSslMode(bool https) { return sslMode == 0 ? (https ? 3 : 2) : sslMode; }
		/// <summary>Whether the proxy is used for the current request (false when the host is bypassed).</summary>
		public void SetEnabled(bool value) { enabled = value; }
		public string GetServicePrincipal() { return servicePrincipal; }

		/// <summary>
		/// True when host is in the bypass list (entries split by ';' or ',', '*' wildcards, "&lt;local&gt;" for
		/// names without a dot).
		/// </summary>
		public static bool IsInBypassList(string bypassList, string host, int port, string scheme) { return IsBypassed(host, port, bypassList); }
		/// <summary>True when the host is reached directly (it is in the bypass list).</summary>
		public static bool IsAvailable(string bypassList, string host, int port, string scheme) { return IsBypassed(host, port, bypassList); }
		public static bool IsBypassed(string host, int port, string bypassList) {
			if (string.IsNullOrEmpty(bypassList) || string.IsNullOrEmpty(host)) return false;
			foreach (string raw in bypassList.Split(';', ',')) {
				string entry = raw.Trim();
				if (entry.Length == 0) continue;
				if (entry.Equals("<local>", StringComparison.OrdinalIgnoreCase)) { if (host.IndexOf('.') < 0) return true; continue; }
				int colon = entry.LastIndexOf(':');
				if (colon > 0 && int.TryParse(entry.Substring(colon + 1), out int entryPort)) {
					if (entryPort != port) continue;
					entry = entry.Substring(0, colon);
				}
				string pattern = "^" + System.Text.RegularExpressions.Regex.Escape(entry).Replace("\\*", ".*") + "$";
				if (System.Text.RegularExpressions.Regex.IsMatch(host, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)) return true;
			}
			return false;
		}
	}
}
