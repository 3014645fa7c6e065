using System;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The TCP connection under a ChatSession: connects to a host and port, writes,
	/// and reads in the background, handing what arrives to the session as raw blocks, in line mode as
	/// lines without their terminator, or in byte-count mode (yu) at most n bytes, keeping the rest for
	/// the next mode. Reading pauses while the session does not accept data; what arrives while the
	/// session is not receiving (yV) is kept until it is. HttpRequestSender's queue streams send and pump
	/// through it (IConnection).
	/// </summary>
	internal sealed class ConnectionBase : IConnection {
		private readonly ChatSession owner;
		private string host = "";
		private int port;
		private TcpClient client;
		private System.IO.Stream stream;
		private NetworkStream netStream;
		private volatile bool acceptData = true;
		private bool lineMode;
		private byte[] lineTerminator = CharsetHolder.Empty;
		private readonly object receiveLock = new object();
		private byte[] held = new byte[4096];
		private int heldCount;
		private bool receiving = true;
		private bool delivering;
		private int byteLimit;
		private bool limitReached;
		private readonly SemaphoreSlim writeLock = new SemaphoreSlim(1, 1);
		private int generation;
		/// <summary>The local address and port to bind before connecting (empty and 0: any).</summary>
		public string LocalHost = "";
		public int LocalPort;
		public bool KeepAlive;

		public ConnectionBase(ChatSession owner) { this.owner = owner; }

		public Task SetHostAsync(string value) {
			host = value ?? "";
			return Task.FromResult(0);
		}

		public void SetPort(int value) { port = value; }
		public string GetHost() { return host; }
		public int GetPort() { return port; }
		public bool IsOpen() { return client != null && client.Connected; }

		/// <summary>Whether received data is read and handed on (false pauses reading and keeps what was read).</summary>
		public Task SetFlagAsync(bool value) {
			acceptData = value;
			if (value) Pump();
			return Task.FromResult(0);
		}

		/// <summary>Operations wait for their result when the session has a timeout.</summary>
		public bool IsBlocking() { return owner.GetTimeout() > 0; }

		/// <summary>True while received bytes wait on the socket.</summary>
		public bool IsBusy() { return stream != null && netStream.DataAvailable; }

		public void SetLineMode(bool value) {
			lineMode = value;
			Pump();
		}
		public bool GetLineMode() { return lineMode; }
		/// <summary>The line terminator; empty means CR LF or a bare LF.</summary>
		public void SetLineTerminator(byte[] value) {
			lineTerminator = value ?? CharsetHolder.Empty;
			Pump();
		}

		/// <summary>Receiving a reply: while off, what arrives is kept and handed on once it is on again.</summary>
		public void SetReceiving(bool value) {
			receiving = value;
			Pump();
		}

		/// <summary>Byte-count mode (outside line mode): hands on at most count bytes in all, then keeps
		/// what follows until the mode changes; 0 hands on everything.</summary>
		public void SetByteLimit(int count) {
			byteLimit = count > 0 ? count : 0;
			limitReached = false;
			Pump();
		}

		/// <summary>Waits until the writes under way are out.</summary>
		public async Task FlushWritesAsync() {
			await writeLock.WaitAsync();
			try {
				System.IO.Stream target = stream;
				if (target != null) await target.FlushAsync();
			}
			finally {
				writeLock.Release();
			}
		}

		/// <summary>IConnection: sends part of data (option 1 protocol text, 2 body data) and waits until it is out.</summary>
		public void d(byte[] data, int offset, int count, int option) { AsyncHelper.RunSync(WriteChunkAsync(data, offset, count, option)); }

		/// <summary>IConnection: lets received data in again and hands on what was kept.</summary>
		public void GG() {
			acceptData = true;
			Pump();
		}
		public byte[] GetLineTerminator() { return lineTerminator; }

		public System.Net.IPEndPoint LocalEndPoint() { return client == null ? null : (System.Net.IPEndPoint)client.Client.LocalEndPoint; }

		/// <summary>
		/// open: connects and starts reading; the session hears of the result through its connected
		/// event. Otherwise closes the socket; the session hears of it through its disconnected event.
		/// </summary>
		public async Task ChangeStateAsync(bool open, bool forced) {
			if (!open) {
				Close(null);
				return;
			}
			Close(null);
			TcpClient connecting = new TcpClient(host.IndexOf(':') >= 0 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork);
			if (LocalHost.Length > 0 || LocalPort != 0) connecting.Client.Bind(new System.Net.IPEndPoint(LocalHost.Length > 0 ? System.Net.IPAddress.Parse(LocalHost) : System.Net.IPAddress.Any, LocalPort));
			connecting.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, KeepAlive);
			int current = Interlocked.Increment(ref generation);
			Task connect = ConnectAsync(connecting, current);
			if (forced) await connect;
		}

		private async Task ConnectAsync(TcpClient connecting, int current) {
			try {
				await connecting.ConnectAsync(host, port);
			}
			catch (Exception ex) {
				connecting.Close();
				owner.OnTransportConnected(new ApiException(ex is SocketException ? ((SocketException)ex).ErrorCode : 101, "Cannot connect to " + host + ":" + port + ": " + ex.Message));
				return;
			}
			netStream = connecting.GetStream();
			System.IO.Stream opened = netStream;
			if (owner.StartsTls()) {
				// Implicit TLS (https): the handshake runs before the session hears it is connected.
				try {
					System.Net.Security.SslStream tls = new System.Net.Security.SslStream(netStream, false, (sender, certificate, chain, errors) => owner.AcceptServerCertificate(certificate, errors));
					await tls.AuthenticateAsClientAsync(owner.GetRemoteHost());
					opened = tls;
				}
				catch (Exception ex) {
					connecting.Close();
					owner.OnTransportConnected(new ApiException(ex is System.Security.Authentication.AuthenticationException ? 270 : 271, "TLS handshake failed: " + ex.Message));
					return;
				}
			}
			client = connecting;
			stream = opened;
			lock (receiveLock) {
				heldCount = 0;
				limitReached = false;
			}
			owner.OnTransportConnected(null);
			Task reading = ReadLoopAsync(stream, current);
		}

		private async Task ReadLoopAsync(System.IO.Stream source, int current) {
			byte[] buffer = new byte[65536];
			ApiException error = null;
			try {
				while (true) {
					while (!acceptData && current == generation) await Task.Delay(10);
					int read = await source.ReadAsync(buffer, 0, buffer.Length);
					if (read <= 0) break;
					Deliver(buffer, read);
				}
			}
			catch (Exception ex) when (ex is System.IO.IOException || ex is ObjectDisposedException) {
				if (current == generation && client != null) error = new ApiException(ex is System.IO.IOException && ex.InnerException is SocketException ? ((SocketException)ex.InnerException).ErrorCode : 102, ex.Message);
			}
			if (current == generation) {
				// What arrived before the close is taken by the session before it hears of the close: while it
				// holds data in, the close waits (at most the session's timeout).
				long until = MonotonicClock.NowMilliseconds() + Math.Max(1, owner.GetTimeout()) * 1000L;
				while (current == generation && heldCount > 0 && !(receiving && acceptData && owner.IsAcceptingData()) && MonotonicClock.NowMilliseconds() < until) await Task.Delay(10);
				lock (receiveLock) {
					Pump();
					if (heldCount > 0 && receiving && acceptData && owner.IsAcceptingData() && !limitReached) {
						byte[] rest = StringUtil2.CopyOf(held, 0, heldCount);
						heldCount = 0;
						owner.DeliverData(rest, rest.Length);
					}
				}
				if (current == generation) Close(error);
			}
		}

		/// <summary>Keeps what arrived and hands on as much as the mode allows.</summary>
		private void Deliver(byte[] buffer, int count) {
			lock (receiveLock) {
				if (heldCount + count > held.Length) {
					byte[] larger = new byte[Math.Max(held.Length * 2, heldCount + count)];
					Buffer.BlockCopy(held, 0, larger, 0, heldCount);
					held = larger;
				}
				Buffer.BlockCopy(buffer, 0, held, heldCount, count);
				heldCount += count;
				Pump();
			}
		}

		/// <summary>
		/// Hands on kept bytes while the session receives: a line at a time in line mode, at most the
		/// byte count in byte-count mode, else all of them. The session may change the mode while it
		/// handles a delivery; the rest then goes out in the new mode.
		/// </summary>
		private void Pump() {
			lock (receiveLock) {
				if (delivering) return;
				delivering = true;
				try {
					while (receiving && acceptData && owner.IsAcceptingData() && heldCount > 0) {
						int used = DeliverNext();
						if (used == 0) break;
						heldCount -= used;
						Buffer.BlockCopy(held, used, held, 0, heldCount);
					}
				}
				finally {
					delivering = false;
				}
			}
		}

		/// <summary>Hands on the next piece of the kept bytes; returns how many bytes it took (0: none yet).</summary>
		private int DeliverNext() {
			if (lineMode) {
				for (int index = 0; index < heldCount; index++) {
					int cut = -1;
					if (lineTerminator.Length > 0) {
						if (index + 1 >= lineTerminator.Length && EndsWith(held, index + 1, lineTerminator)) cut = index + 1 - lineTerminator.Length;
					}
					else if (held[index] == 10) {
						cut = index >= 1 && held[index - 1] == 13 ? index - 1 : index;
					}
					if (cut >= 0) {
						owner.DeliverData(StringUtil2.CopyOf(held, 0, cut), cut);
						return index + 1;
					}
				}
				return 0;
			}
			int count = heldCount;
			if (byteLimit > 0) {
				if (limitReached) return 0;
				count = Math.Min(count, byteLimit);
				byteLimit -= count;
				if (byteLimit == 0) limitReached = true;
			}
			// With dataInBuffer the session takes the receive buffer itself, of which validByteCount bytes are valid.
			owner.DeliverData(owner.dataInBuffer ? (byte[])held.Clone() : StringUtil2.CopyOf(held, 0, count), count);
			return count;
		}

		private static bool EndsWith(byte[] data, int length, byte[] tail) {
			int start = length - tail.Length;
			for (int index = 0; index < tail.Length; index++) {
				if (data[start + index] != tail[index]) return false;
			}
			return true;
		}

		public async Task WriteAsync(byte[] data, int offset, int count) {
			System.IO.Stream target = stream;
			if (target == null) throw new ApiException(1117, "Action impossible while not connected.");
			await writeLock.WaitAsync();
			try {
				await target.WriteAsync(data, offset, count);
				await target.FlushAsync();
			}
			catch (System.IO.IOException ex) {
				throw new ApiException(ex.InnerException is SocketException ? ((SocketException)ex.InnerException).ErrorCode : 103, "Cannot send data: " + ex.Message);
			}
			finally {
				writeLock.Release();
			}
		}

		/// <summary>Writes part of the data; option tells the kind of data (1 protocol text, 2 body).</summary>
		public Task WriteChunkAsync(byte[] data, int offset, int count, int option) { return WriteAsync(data, offset, count); }

		public Task SendAsync(byte[] data) { return WriteAsync(data, 0, data.Length); }

		private void Close(ApiException error) {
			TcpClient closing = client;
			client = null;
			stream = null;
			netStream = null;
			Interlocked.Increment(ref generation);
			if (closing == null) return;
			try {
				closing.Close();
			}
			catch (Exception) {
			}
			owner.OnTransportClosed(error);
		}
	}
}
