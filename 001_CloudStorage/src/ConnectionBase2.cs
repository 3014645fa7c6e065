using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace CloudStorage {
	/// <summary>
	/// The sync family's component whose socket can be active (IsActive()): the base of the sync UDP connection.
	/// </summary>
	internal abstract class ConnectionLifecycle : ITimeoutSettings {
		private bool active;

		protected ConnectionLifecycle(object owner) : base(owner) {
		}

		/// <summary>Whether the socket is open.</summary>
		public bool IsActive() { return active; }
		protected void SetActive(bool value) { active = value; }
	}

	/// <summary>
	/// The UDP connection base of QuicConnection2 (the sync twin of ConnectionBase3): one UDP socket, a receive
	/// thread that hands each datagram to ProcessDatagram under syncLock, the remote host and port, the log level,
	/// and the error that the receive side keeps for the next wait step (Ok) to throw.
	/// </summary>
	internal abstract class ConnectionBase2 : ConnectionLifecycle {
		/// <summary>Held by the sender thread, by the actions and by the processing of a received datagram.</summary>
		protected internal readonly object syncLock = new object();
		/// <summary>0 none, 1 info, 2 verbose, 3 debug (the LogLevel setting).</summary>
		protected internal int logLevel = 1;
		/// <summary>Whether the sender thread is a background thread (the component does not keep the process up).</summary>
		protected internal bool senderIsBackground = true;
		/// <summary>The component that the connection runs for (its second owner).</summary>
		protected internal object context;
		private Socket socket;
		private Thread receiver;
		private string remoteHost = "";
		private string hostName = "";
		private int remotePort;

		protected ConnectionBase2(object owner, object context) : base(owner) {
			this.context = context;
		}

		public int GetLogLevel() { return logLevel; }
		/// <summary>Clears the error kept from an earlier operation.</summary>
		public void ClearPendingError() { SetPendingError(null); }
		/// <summary>Sets the remote host: the name that a connect gives (while the socket is closed), then the address
		/// that each datagram comes from.</summary>
		public void SetRemoteHost(string host) {
			remoteHost = host ?? "";
			if (!IsActive()) hostName = remoteHost;
		}
		/// <summary>The host name given to the connect (the TLS server name).</summary>
		public string GetRemoteHostName() { return hostName; }
		public void SetRemotePort(int port) { remotePort = port; }
		public string GetRemoteHost() { return remoteHost; }
		public int GetRemotePort() { return remotePort; }
		public string jC() { return remoteHost; }
		/// <summary>The local port of the socket (0 while it is closed).</summary>
		public int GetLocalPort() {
			Socket s = socket;
			return s == null ? 0 : ((IPEndPoint)s.LocalEndPoint).Port;
		}

		/// <summary>Opens (true) or closes (false) the UDP socket; an open socket gets a receive thread.</summary>
		public void SetSocketOpen(bool value) {
			if (value) {
				if (IsActive()) throw new ServiceException(104, "Control is already Active.");
				IPAddress address = ResolveRemote();
				socket = new Socket(address.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
				socket.Bind(new IPEndPoint(address.AddressFamily == AddressFamily.InterNetworkV6 ? IPAddress.IPv6Any : IPAddress.Any, 0));
				SetActive(true);
				receiver = new Thread(ReceiveLoop);
				receiver.IsBackground = true;
				receiver.Name = "QUIC-Receive-Thread";
				receiver.Start(socket);
			}
			else if (IsActive()) {
				SetActive(false);
				Socket s = socket;
				socket = null;
				if (s != null) s.Close();
			}
		}

		private IPAddress ResolveRemote() {
			IPAddress address;
			if (IPAddress.TryParse(remoteHost, out address)) return address;
			IPAddress[] addresses = Dns.GetHostAddresses(remoteHost);
			foreach (IPAddress candidate in addresses) {
				if (candidate.AddressFamily == AddressFamily.InterNetwork) return candidate;
			}
			if (addresses.Length == 0) throw new ServiceException(303, "Cannot resolve the host name: " + remoteHost);
			return addresses[0];
		}

		/// <summary>Sends one datagram to the remote host and port.</summary>
		public void J(byte[] data, int offset, int length) {
			Socket s = socket;
			if (s == null) throw new ServiceException(1006, "Action impossible while not connected.");
			try {
				s.SendTo(data, offset, length, SocketFlags.None, new IPEndPoint(ResolveRemote(), remotePort));
			}
			catch (SocketException error) {
				if (error.SocketErrorCode == SocketError.WouldBlock || error.SocketErrorCode == SocketError.NoBufferSpaceAvailable)
					throw new ServiceException(135, "The send would block.");
				throw new ServiceException(error.ErrorCode, error.Message);
			}
		}

		private void ReceiveLoop(object state) {
			Socket s = (Socket)state;
			byte[] buffer = new byte[65535];
			while (IsActive() && socket == s) {
				EndPoint from = new IPEndPoint(s.AddressFamily == AddressFamily.InterNetworkV6 ? IPAddress.IPv6Any : IPAddress.Any, 0);
				int length;
				try {
					length = s.ReceiveFrom(buffer, ref from);
				}
				catch (ObjectDisposedException) {
					break;
				}
				catch (SocketException error) {
					if (!IsActive() || socket != s) break;
					// A port-unreachable answer to an earlier send is not fatal for UDP.
					if (error.SocketErrorCode == SocketError.ConnectionReset) continue;
					SetPendingError(new ServiceException(error.ErrorCode, error.Message));
					break;
				}
				byte[] datagram = new byte[length];
				Buffer.BlockCopy(buffer, 0, datagram, 0, length);
				IPEndPoint remote = (IPEndPoint)from;
				lock (syncLock) {
					ProcessDatagram(datagram, remote.Address.ToString(), remote.Port);
					Monitor.PulseAll(syncLock);
				}
			}
		}

		/// <summary>One step of a wait: throws the error kept by the receive side, then lets the sender and
		/// receive threads take syncLock for a moment.</summary>
		public void Ok() {
			CheckIdleTimeout(0);
			if (Monitor.IsEntered(syncLock)) Monitor.Wait(syncLock, 10);
			else Thread.Sleep(10);
		}

		/// <summary>Throws the error that the receive side kept.</summary>
		internal virtual void CheckIdleTimeout(int timeout) { S(); }

		public virtual void ResetForReconnect() { Reset(); }

		protected internal override string GetOrSetConfig(ConfigLine setting) { return GetOrSetOption(setting); }

		/// <summary>The connection's own settings; LogLevel here, the rest (Timeout, Charset) below.</summary>
		protected internal virtual string GetOrSetOption(ConfigLine setting) {
			if (setting.Is("LogLevel")) {
				if (setting.IsGet()) return logLevel.ToString();
				logLevel = setting.GetIntValue();
				return "";
			}
			return VX(setting);
		}

		public abstract void ProcessDatagram(byte[] datagram, string remoteHost, int remotePort);
		/// <summary>Lets paused sends go on.</summary>
		public abstract void ResumeSending();
	}
}
