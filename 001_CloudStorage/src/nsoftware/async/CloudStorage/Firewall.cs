using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>The firewall (tunnel or SOCKS proxy) that the component's connections go through.</summary>
	public class Firewall {
		private readonly FirewallData data;

		internal Firewall(FirewallData data) { this.data = data; }
		public Firewall() : this(new FirewallData()) { }

		/// <summary>0 none, 1 tunnel, 3 SOCKS, 7 HTTP proxy (FirewallData's numbers).</summary>
		public int FirewallType { get { return data.GetFirewallType(); } set { data.SetFirewallType(value); } }
		public string Host { get { return data.GetHost(); } set { data.SetHost(value); } }
		public int Port { get { return data.GetPort(); } set { data.SetPort(value); } }
		public string User { get { return data.GetUser(); } set { data.SetUser(value); } }
		public string Password { get { return data.GetPassword(); } set { data.SetPassword(value); } }
		public bool AutoDetect { get { return data.GetAutoDetect(); } set { data.SetAutoDetect(value); } }

		internal FirewallData Unwrap() { return data; }
	}
}
