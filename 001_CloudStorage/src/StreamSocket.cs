using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace CloudStorage {
	/// <summary>The sync family's listening socket: accepts connections on the local host and port, asks the
	/// subclass whether to take each one, and hands it every received line (bytes with endOfLine). When a
	/// request's header block ends, the owning WebServer's response is written back and the connection closed.</summary>
	internal abstract class StreamSocket {
		private readonly WebServer owner;
		private readonly object syncRoot;
		private TcpListener listener;
		private Thread acceptThread;
		private readonly List<TcpClient> clients = new List<TcpClient>();
		private string localHost = "127.0.0.1";
		private int localPort;
		private int bufferSize = 4096;
		private bool serverMode, running, acceptData, closed = true;

		protected StreamSocket(WebServer owner, object syncRoot) { this.owner = owner; this.syncRoot = syncRoot ?? new object(); }

		public void SetServerMode(bool value) { serverMode = value; }
		public void SetBufferSize(int value) { bufferSize = Math.Max(256, value); }
		public void SetLocalHost(string host) { localHost = host; }
		public void SetLocalPort(int port) { localPort = port; }
		/// <summary>The bound port (the one the system chose when 0 was asked).</summary>
		public int GetLocalPort() { return localPort; }
		public void SetRunning(bool value) { running = value; }
		public void SetAcceptData(bool value) { acceptData = value; }
		public bool IsClosed() { return closed; }
		public void Sleep(int milliseconds) { Thread.Sleep(milliseconds); }
		public void Reset() { localHost = "127.0.0.1"; acceptData = false; running = false; }

		/// <summary>Starts (true) or stops (false) listening.</summary>
		public void SetListening(bool value) {
			if (!value) { Close(false, false); return; }
			listener = new TcpListener(IPAddress.Parse(Dns.GetHostAddresses(localHost)[0].ToString()), localPort);
			listener.Start();
			localPort = ((IPEndPoint)listener.LocalEndpoint).Port;
			closed = false;
			acceptThread = new Thread(AcceptLoop) { IsBackground = true };
			acceptThread.Start();
		}

		/// <summary>Stops listening and drops the open connections.</summary>
		public void Close(bool wait, bool force) {
			TcpListener l = listener;
			listener = null;
			if (l != null) l.Stop();
			lock (clients) { foreach (TcpClient c in clients) c.Close(); clients.Clear(); }
			if (wait && acceptThread != null) acceptThread.Join(1000);
			closed = true;
		}

		private void AcceptLoop() {
			TcpListener l = listener;
			while (l != null && !closed) {
				TcpClient client;
				try { client = l.AcceptTcpClient(); } catch (Exception) { break; }
				IPEndPoint remote = (IPEndPoint)client.Client.RemoteEndPoint;
				bool[] allowed = { false };
				MarkAllowed(remote.Address.ToString(), remote.Port, allowed);
				if (!allowed[0] || !running) { client.Close(); continue; }
				lock (clients) clients.Add(client);
				new Thread(() => Serve(client, remote.ToString())) { IsBackground = true }.Start();
			}
		}

		private void Serve(TcpClient client, string host) {
			try {
				NetworkStream stream = client.GetStream();
				byte[] buffer = new byte[bufferSize];
				List<byte> line = new List<byte>();
				bool done = false;
				while (!done) {
					int n = stream.Read(buffer, 0, buffer.Length);
					if (n <= 0) break;
					for (int i = 0; i < n && !done; i++) {
						if (buffer[i] != (byte)'\n') { if (buffer[i] != (byte)'\r') line.Add(buffer[i]); continue; }
						if (line.Count == 0) { done = true; break; }
						if (acceptData && AcceptsData()) lock (syncRoot) OnDataReceived(host, line.ToArray(), true);
						line.Clear();
					}
				}
				byte[] body = Encoding.UTF8.GetBytes(owner == null ? "" : owner.ResponseText);
				byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Type: text/html; charset=utf-8\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
				stream.Write(head, 0, head.Length);
				stream.Write(body, 0, body.Length);
			} catch (Exception) {
				// the browser went away: nothing to answer
			} finally {
				lock (clients) clients.Remove(client);
				client.Close();
			}
		}

		protected internal abstract void OnDataReceived(string host, byte[] data, bool endOfLine);
		protected internal virtual bool AcceptsData() { return acceptData; }
		protected internal virtual void MarkAllowed(string host, int port, bool[] allowed) { allowed[0] = serverMode; }
	}

	/// <summary>The local web server of an interactive OAuth sign-in: listens on the loopback host, takes the
	/// browser's redirect (GET /path?code=...) and keeps the request target it was sent.</summary>
	internal sealed class WebServer {
		private readonly object syncRoot = new object();
		private readonly HttpSession session;
		private string lastTarget = "";
		public string ResponseText = "<html><body>Sign-in complete. You may close this window.</body></html>";

		public WebServer() { session = new HttpSession(this, syncRoot); }

		/// <summary>Starts listening on host:port (port 0: any free port) and returns the port.</summary>
		public int Start(string host, int port) {
			session.SetLocalPort(port);
			session.Start(host, port);
			session.SetActive(true);
			return session.GetLocalPort();
		}
		public void Stop() { session.Shutdown(); }

		/// <summary>Lets other work run while the caller waits (the listener runs on its own threads).</summary>
		public void DoEvents() { lock (syncRoot) Monitor.PulseAll(syncRoot); }
		public void FireRequest(string host, string target) {
			lock (syncRoot) { lastTarget = target; Monitor.PulseAll(syncRoot); }
		}

		/// <summary>Waits for the next request target; "" after the timeout.</summary>
		public string WaitForRequest(int timeoutMilliseconds) {
			lock (syncRoot) {
				DateTime end = DateTime.UtcNow.AddMilliseconds(timeoutMilliseconds);
				while (lastTarget.Length == 0) {
					int left = (int)(end - DateTime.UtcNow).TotalMilliseconds;
					if (left <= 0) break;
					Monitor.Wait(syncRoot, left);
				}
				string t = lastTarget;
				lastTarget = "";
				return t;
			}
		}
	}
}
