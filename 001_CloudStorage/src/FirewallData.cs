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
		public void l(int value) { type = value; }
		public int U() { return type; }
		public int GetFirewallType() { return type; }
		/// <summary>Host.</summary>
		public void v(string value) { host = value ?? ""; }
		public string q() { return host; }
		public string GetHost() { return host; }
		/// <summary>Port.</summary>
		public void q(int value) { port = value; }
		public int n() { return port; }
		public int GetPort() { return port; }
		/// <summary>User.</summary>
		public void D(string value) { user = value ?? ""; }
		public string e() { return user; }
		public string GetUser() { return user; }
		/// <summary>Password.</summary>
		public void a(string value) { password = value ?? ""; }
		public string a() { return password; }
		public string GetPassword() { return password; }
		/// <summary>User agent sent with the tunnel request.</summary>
		public void T(string value) { userAgent = value ?? ""; }
		public string GetUserAgent() { return userAgent; }
		/// <summary>The connection through the firewall is up.</summary>
		public void Z(bool value) { connected = value; }
		public bool T() { return connected; }
		/// <summary>Target named in the tunnel request (type 8).</summary>
		public void F(string value) { target = value ?? ""; }
		/// <summary>The firewall was found by proxy auto-detection.</summary>
		public void o(bool value) { autoDetect = value; }
		public bool J() { return autoDetect; }
		public bool IsAutoDetect() { return autoDetect; }
		/// <summary>The firewall applies to the current host (it is not bypassed).</summary>
		public void e(bool value) { enabled = value; }
	}
}
