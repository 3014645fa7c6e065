using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// Stand-in for the HTTP component's internal Kerberos client (UseInternalKerberos): it keeps the
	/// Kerberos settings (KDC hosts and ports, realm, keytab, cache, service principal, user, password) and
	/// the config names handed to it, but a ticket is a sign-in service's answer and is not rebuilt here:
	/// asking for one (RequestTicketAsync) fails with error 161, so the request goes on without a Negotiate token.
	/// </summary>
	internal sealed class ConnectionPool : CharsetHolder {
		private readonly Dictionary<string, string> settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private string password = "";
		private string servicePrincipal = "";
		private string user = "";
		private string kdcHost = "";
		private string cacheFile = "";
		private string tgsKdcHost = "";
		private string realm = "";
		private int tgsKdcPort = 88;
		private int kdcPort = 88;
		private int maxAuthRetries = 1;
		private bool useTcp;
		private bool autoRefresh;
		private bool mutualAuth;
		private byte[] token = new byte[0];

		public ConnectionPool(object listener, object lockObject, HttpRequestSender sender) : base(listener) {
		}

		/// <summary>True while a Kerberos token is held for the session (the user and referer survive a reset).</summary>
		public bool HasAutoRefreshToken() { return token.Length > 0 && autoRefresh; }
		/// <summary>Drops the token.</summary>
		public void ClearToken() { token = new byte[0]; }
		public void Dispose() { ClearToken(); u(true); }

		public string GetKeytabFile() { return cacheFile.Length > 0 ? cacheFile : settings.ContainsKey("KeytabFile") ? settings["KeytabFile"] : ""; }
		public string GetCacheFile() { return cacheFile; }
		public void SetCacheFile(string value) { cacheFile = value ?? ""; }
		public void SetPassword(string value) { password = value ?? ""; }
		public void SetServicePrincipal(string spn) { servicePrincipal = spn ?? ""; }
		public void SetUser(string value) { user = value ?? ""; }
		public void SetKdcHost(string host) { kdcHost = host ?? ""; }
		public void SetMutualAuth(bool mutual) { mutualAuth = mutual; }
		public bool GetUseTcp() { return useTcp; }
		public void SetUseTcp(bool value) { useTcp = value; }
		public string GetTgsKdcHost() { return tgsKdcHost; }
		public void SetTgsKdcHost(string value) { tgsKdcHost = value ?? ""; }
		public int GetTgsKdcPort() { return tgsKdcPort; }
		public void SetTgsKdcPort(int value) { tgsKdcPort = value; }
		public string GetRealm() { return realm; }
		public void SetRealm(string value) { realm = value ?? ""; }
		public int GetKdcPort() { return kdcPort; }
		public void SetKdcPort(int value) { kdcPort = value; }
		public void SetAutoRefresh(bool value) { autoRefresh = value; }
		public int GetMaxAuthRetries() { return maxAuthRetries; }
		public void SetMaxAuthRetries(int value) { maxAuthRetries = value; }
		/// <summary>The Negotiate token of the last ticket.</summary>
		public byte[] GetToken() { return token; }

		/// <summary>Asks the KDC for a service ticket: not available in this build.</summary>
		public Task RequestTicketAsync() {
			string kdc = kdcHost.Length > 0 ? kdcHost : "(no KDC)";
			throw new ApiException(161, "Kerberos authentication for " + servicePrincipal + " at " + kdc + ":" + kdcPort + " is not available: the internal Kerberos client is not part of this build.");
		}

		/// <summary>The Kerberos config names the HTTP component hands on: stored, and read back.</summary>
		protected internal override Task<string> G(CommandRequest request) {
			string name = request.GetName();
			if (name.StartsWith("Kerberos", StringComparison.OrdinalIgnoreCase)) name = name.Substring(8);
			if (request.IsQuery()) {
				string value;
				return Task.FromResult(settings.TryGetValue(name, out value) ? value : "");
			}
			settings[name] = request.GetValue();
			return Task.FromResult("");
		}
	}
}
