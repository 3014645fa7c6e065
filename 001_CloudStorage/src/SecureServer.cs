using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// A small TCP server (the OAuth client's embedded web server): listens on a local host and port, reads each
	/// connection's data (whole lines in line mode) and hands it to OnDataAsync on the thread that pumps it (k),
	/// and answers or closes a connection by its id. TLS is not offered (en() false).
	/// </summary>
	internal class SecureServer {
		private sealed class Connection {
			public TcpClient Client;
			public NetworkStream Stream;
			public DateTime LastActivity = DateTime.UtcNow;
		}

		protected readonly object owner;
		private readonly object syncRoot;
		private readonly Dictionary<string, Connection> connections = new Dictionary<string, Connection>();
		private readonly ConcurrentQueue<KeyValuePair<string, byte[]>> received = new ConcurrentQueue<KeyValuePair<string, byte[]>>();
		private TcpListener listener;
		private string localHost = "";
		private int localPort;
		private bool lineMode;
		private int bufferSize = 65536;
		private bool enabled;
		private bool accepting;
		private bool acceptData = true;
		private int nextId;

		public SecureServer(object owner, object context) {
			this.owner = owner;
			syncRoot = context ?? new object();
		}

		/// <summary>Deliver data in lines (true) or as it arrives.</summary>
		public void JB(bool value) { lineMode = value; }
		/// <summary>The read buffer size.</summary>
		public void oS(int size) { bufferSize = Math.Max(1024, size); }
		/// <summary>Drops what the last session left: queued data and closed connections.</summary>
		public void G() {
			KeyValuePair<string, byte[]> item;
			while (received.TryDequeue(out item)) { }
		}
		public void SetLocalHost(string host) { localHost = host ?? ""; }
		public string GetLocalHost() { return localHost.Length > 0 ? localHost : "localhost"; }
		public void SetLocalPort(int port) { localPort = port; }
		public int GetLocalPort() { return listener == null ? localPort : ((IPEndPoint)listener.LocalEndpoint).Port; }
		/// <summary>The port the server listens on.</summary>
		public int Af() { return GetLocalPort(); }
		public void SetEnabled(bool value) { enabled = value; }
		/// <summary>TLS on the server's connections (not offered).</summary>
		public bool en() { return false; }
		/// <summary>True while listening.</summary>
		public bool M() { return listener != null; }
		/// <summary>Requests are being waited for: listening and accepting.</summary>
		public bool x() { return listener != null && accepting; }
		public void J(bool value) { accepting = value; }
		/// <summary>Data is delivered to OnDataAsync (false holds it).</summary>
		public Task oh(bool value) {
			acceptData = value;
			return Task.FromResult(0);
		}
		/// <summary>No connection is open.</summary>
		public bool td() {
			lock (connections) return connections.Count == 0;
		}

		/// <summary>Listens on host:port (port 0: any free port).</summary>
		public async Task K(string host, int port) {
			await ListenAsync(false);
			SetLocalHost(host);
			localPort = port;
			SetEnabled(true);
			await ListenAsync(true);
		}

		/// <summary>Starts (true) or stops (false) listening; stopping closes every connection.</summary>
		public Task ListenAsync(bool listen) {
			if (!listen) {
				if (listener != null) {
					listener.Stop();
					listener = null;
				}
				List<string> ids;
				lock (connections) ids = new List<string>(connections.Keys);
				foreach (string id in ids) Close(id);
				return Task.FromResult(0);
			}
			if (listener != null) return Task.FromResult(0);
			IPAddress address;
			if (!IPAddress.TryParse(GetLocalHost() == "localhost" ? "127.0.0.1" : GetLocalHost(), out address)) {
				IPAddress[] addresses = Dns.GetHostAddresses(GetLocalHost());
				address = addresses.Length > 0 ? addresses[0] : IPAddress.Loopback;
			}
			try {
				listener = new TcpListener(address, localPort);
				listener.Start();
			} catch (SocketException error) {
				listener = null;
				throw new ApiException(error, 107, "Cannot listen on " + GetLocalHost() + ":" + localPort + ": " + error.Message);
			}
			TcpListener current = listener;
			Task.Run(() => AcceptLoopAsync(current));
			return Task.FromResult(0);
		}

		private async Task AcceptLoopAsync(TcpListener current) {
			while (true) {
				TcpClient client;
				try {
					client = await current.AcceptTcpClientAsync();
				} catch (Exception) {
					return;
				}
				IPEndPoint remote = (IPEndPoint)client.Client.RemoteEndPoint;
				bool[] accept = { enabled && HasConnectionSlot() };
				OnConnectionAttempt(remote.Address.ToString(), remote.Port, accept);
				if (!accept[0]) {
					client.Close();
					continue;
				}
				string id;
				Connection connection = new Connection { Client = client, Stream = client.GetStream() };
				lock (connections) {
					id = (++nextId).ToString();
					connections[id] = connection;
				}
				Task.Run(() => ReadLoopAsync(id, connection));
			}
		}

		private async Task ReadLoopAsync(string id, Connection connection) {
			byte[] buffer = new byte[bufferSize];
			List<byte> line = new List<byte>();
			try {
				while (true) {
					int read = await connection.Stream.ReadAsync(buffer, 0, buffer.Length);
					if (read <= 0) break;
					connection.LastActivity = DateTime.UtcNow;
					if (!lineMode) {
						byte[] data = new byte[read];
						Buffer.BlockCopy(buffer, 0, data, 0, read);
						received.Enqueue(new KeyValuePair<string, byte[]>(id, data));
						continue;
					}
					for (int i = 0; i < read; i++) {
						if (buffer[i] == 10) {
							if (line.Count > 0 && line[line.Count - 1] == 13) line.RemoveAt(line.Count - 1);
							received.Enqueue(new KeyValuePair<string, byte[]>(id, line.ToArray()));
							line.Clear();
						} else {
							line.Add(buffer[i]);
						}
					}
				}
			} catch (Exception) {
			}
			Close(id);
		}

		/// <summary>Hands the data received so far to OnDataAsync, on the calling thread.</summary>
		public async Task k() {
			KeyValuePair<string, byte[]> item;
			bool any = false;
			while (acceptData && received.TryDequeue(out item)) {
				any = true;
				await OnDataAsync(item.Key, item.Value, true);
			}
			if (!any) await Task.Delay(10);
		}

		/// <summary>Pumps until the server stops listening.</summary>
		public async Task I() {
			while (listener != null) await k();
		}

		/// <summary>Closes connections idle for more than a minute, after waiting up to ms.</summary>
		public async Task ReapIdleConnectionsAsync(int ms) {
			await Task.Delay(ms);
			List<string> idle = new List<string>();
			lock (connections) {
				foreach (KeyValuePair<string, Connection> entry in connections) {
					if (DateTime.UtcNow - entry.Value.LastActivity > TimeSpan.FromMinutes(1)) idle.Add(entry.Key);
				}
			}
			foreach (string id in idle) Close(id);
		}

		/// <summary>Closes the server's connections and stops listening (f of the TCP client).</summary>
		public Task f(bool force, bool wait) { return ListenAsync(false); }

		/// <summary>After an answer: the server stops waiting and listening.</summary>
		public Task RestartAsync() {
			accepting = false;
			return ListenAsync(false);
		}

		public async Task SendDataAsync(string connectionId, byte[] data) {
			Connection connection;
			lock (connections) connections.TryGetValue(connectionId, out connection);
			if (connection == null) throw new ApiException(1117, "Connection " + connectionId + " is not open.");
			await connection.Stream.WriteAsync(data, 0, data.Length);
			await connection.Stream.FlushAsync();
		}

		public Task CloseConnectionAsync(string connectionId) {
			Close(connectionId);
			return Task.FromResult(0);
		}

		private void Close(string id) {
			Connection connection;
			lock (connections) {
				if (!connections.TryGetValue(id, out connection)) return;
				connections.Remove(id);
			}
			try {
				connection.Client.Close();
			} catch (Exception) {
			}
		}

		/// <summary>A line or block of a connection's data; without a handler, a request is answered 404 and closed.</summary>
		protected internal virtual async Task OnDataAsync(string clientId, byte[] data, bool isLine) {
			if (isLine && data.Length == 0) {
				await SendDataAsync(clientId, System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 404 Not Found\r\nContent-Length: 0\r\nConnection: close\r\n\r\n"));
				Close(clientId);
			}
		}
		protected internal virtual bool HasConnectionSlot() { lock (connections) return connections.Count < 64; }
		/// <summary>A connection from host:port; accept[0] false refuses it (a disabled server refuses all).</summary>
		protected internal virtual void OnConnectionAttempt(string host, int port, bool[] accept) { accept[0] = accept[0] && enabled; }
	}
}
