namespace CloudStorage {
	/// <summary>The firewall (proxy tunnel) settings of a connection: type (0 none, 1 tunnel, 3 SOCKS,
	/// 4 and 5 SOCKS/NTLM variants, 7 HTTP proxy, 8 tunnel through a named host), host, port, user,
	/// password, the user agent and target sent with a tunnel request, auto-detection and whether it
	/// applies to the current host (not bypassed).</summary>
	internal sealed class FirewallData {
		private int type;
		private string host = "";
		private int port;
		private string user = "";
		private string password = "";
		private string userAgent = "";
		private string target = "";
		private bool autoDetect;
		private bool enabled = true;
		private bool connected;

		public FirewallData() { }

		/// <summary>Type.</summary>
		public void SetFirewallType(int value) { type = value; }
		public int GetFirewallKind() { return type; }
		public int GetFirewallType() { return type; }
		/// <summary>Host.</summary>
		public void SetHost(string value) { host = value ?? ""; }
		public string GetFirewallHost() { return host; }
		public string GetHost() { return host; }
		/// <summary>Port.</summary>
		public void SetPort(int value) { port = value; }
		public int GetFirewallPort() { return port; }
		public int GetPort() { return port; }
		/// <summary>User.</summary>
		public void SetUser(string value) { user = value ?? ""; }
		public string GetFirewallUser() { return user; }
		public string GetUser() { return user; }
		/// <summary>Password.</summary>
		public void SetPassword(string value) { password = value ?? ""; }
		public string GetFirewallPassword() { return password; }
		public string GetPassword() { return password; }
		/// <summary>User agent sent with the tunnel request.</summary>
		public void SetUserAgent(string value) { userAgent = value ?? ""; }
		public string GetUserAgent() { return userAgent; }
		/// <summary>The connection through the firewall is up.</summary>
		public void SetConnected(bool value) { connected = value; }
		public bool IsConnected() { return connected; }
		/// <summary>Target named in the tunnel request (type 8).</summary>
		public void SetTarget(string value) { target = value ?? ""; }
		/// <summary>The firewall was found by proxy auto-detection.</summary>
		public void SetAutoDetect(bool value) { autoDetect = value; }
		public bool GetAutoDetect() { return autoDetect; }
		public bool IsAutoDetect() { return autoDetect; }
		/// <summary>The firewall applies to the current host (it is not bypassed).</summary>
		public void SetEnabled(bool value) { enabled = value; }
	}
}
