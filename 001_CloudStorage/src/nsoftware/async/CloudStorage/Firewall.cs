using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>The firewall (tunnel or SOCKS proxy) that the component's connections go through.</summary>
	public class Firewall {
		private readonly FirewallData data;

		internal Firewall(FirewallData data) { this.data = data; }
		public Firewall() : this(new FirewallData()) { }

		/// <summary>0 none, 1 tunnel, 3 SOCKS, 7 HTTP proxy (FirewallData's numbers).</summary>
		public int FirewallType { get { return data.GetFirewallType(); } set { data.l(value); } }
		public string Host { get { return data.GetHost(); } set { data.v(value); } }
		public int Port { get { return data.GetPort(); } set { data.q(value); } }
		public string User { get { return data.GetUser(); } set { data.D(value); } }
		public string Password { get { return data.GetPassword(); } set { data.a(value); } }
		public bool AutoDetect { get { return data.J(); } set { data.o(value); } }

		internal FirewallData Unwrap() { return data; }
	}
}
