/*
 * Wraps a ProxyData holding an HTTP proxy's server, port and credentials. Each property reads and
 * writes it directly, and Unwrap hands the same object to the library.
 */
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>The HTTP proxy that the component's requests go through.</summary>
	public class Proxy {
		private readonly ProxyData data;

		internal Proxy(ProxyData data) { this.data = data; }
		public Proxy() : this(new ProxyData()) { }
		/// <summary>
		/// Sets Server, then Port, onto a fresh ProxyData.
		/// </summary>
		public Proxy(string server, int port) : this() { Server = server; Port = port; }

		public string Server { get { return data.GetServer(); } set { data.SetServer(value); } }
		public int Port { get { return data.GetPort(); } set { data.SetPort(value); } }
		public string User { get { return data.GetUser(); } set { data.SetUser(value); } }
		public string Password { get { return data.GetPassword(); } set { data.SetPassword(value); } }

		internal ProxyData Unwrap() { return data; }
	}
}
