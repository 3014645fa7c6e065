using System;
using System.Net;

namespace CloudStorage {
	/// <summary>The proxy settings' names that the HTTP component calls, and the system proxy look-ups.</summary>
	internal sealed partial class ProxyData {
		public void SetAuthScheme(int scheme) { authScheme = scheme; }
		/// <summary>The Proxy-Authorization value (set directly, or built from the credentials).</summary>
		public string GetAuthorization() { return authorizationValue; }
		public void SetAuthorization(string value) { authorizationValue = value ?? ""; }
		public int GetSslMode() { return sslMode; }
		public void SetSslMode(int mode) { sslMode = mode; }
		public void SetServicePrincipal(string spn) { servicePrincipal = spn ?? ""; }

		/// <summary>True when a system proxy list is configured.</summary>
		public static bool HasProxyList(object proxyList) { return proxyList != null && proxyList.ToString().Length > 0; }
		/// <summary>The system proxy list ("http=host:port;https=host:port" or "host:port").</summary>
		public static string GetProxyListText(object proxyList) { return proxyList == null ? "" : proxyList.ToString(); }

		/// <summary>
		/// The proxy that the system's proxy configuration (auto-config included, where the platform runs it)
		/// gives for a URL, as "host:port" or "https://host:port"; "" when the URL goes direct. Each step is
		/// written to log.
		/// </summary>
		public static string FindSystemProxy(string url, TextBuffer2 log) {
			try {
				Uri target = new Uri(url);
				IWebProxy system = WebRequest.GetSystemWebProxy();
				Uri proxy = system.GetProxy(target);
				if (proxy == null || proxy == target || system.IsBypassed(target)) {
					log.Append("Proxy auto-config: DIRECT for " + url + "\r\n");
					return "";
				}
				string entry = (proxy.Scheme == Uri.UriSchemeHttps ? "https://" : "") + proxy.Host + ":" + proxy.Port;
				log.Append("Proxy auto-config: PROXY " + entry + " for " + url + "\r\n");
				return entry;
			} catch (Exception error) {
				log.Append("Proxy auto-config failed: " + error.Message + "\r\n");
				return "";
			}
		}

		/// <summary>True when the system proxy configuration sends the host straight, not through the proxy.</summary>
		public static bool IsSystemBypassed(string host, int port, string scheme) {
			try {
				Uri target = new Uri((string.IsNullOrEmpty(scheme) ? "http" : scheme.ToLowerInvariant()) + "://" + host + ":" + port + "/");
				return WebRequest.GetSystemWebProxy().IsBypassed(target);
			} catch (Exception) {
				return true;
			}
		}
	}
}
