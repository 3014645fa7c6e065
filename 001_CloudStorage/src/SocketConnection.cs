using System;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The TCP connection under a ChatSession (part AB, issue 17): connects to a host and port, writes,
	/// and reads in the background, handing what arrives to the session as raw blocks or, in line mode,
	/// as lines without their terminator. Reading pauses while the session does not accept data.
	/// </summary>
	internal sealed class SocketConnection {
		private readonly ChatSession owner;
		private string host = "";
		private int port;
		private TcpClient client;
		private NetworkStream stream;
		private volatile bool acceptData = true;
		private bool lineMode;
		private byte[] lineTerminator = CharsetHolder.Empty;
		private readonly ByteBuffer3 pendingLine = new ByteBuffer3();
		private readonly SemaphoreSlim writeLock = new SemaphoreSlim(1, 1);
		private int generation;
		/// <summary>The local address and port to bind before connecting (empty and 0: any).</summary>
		public string LocalHost = "";
		public int LocalPort;
		public bool KeepAlive;

		public SocketConnection(ChatSession owner) { this.owner = owner; }

		public Task SetHostAsync(string value) {
			host = value ?? "";
			return Task.FromResult(0);
		}

		public void SetPort(int value) { port = value; }
		public string GetHost() { return host; }
		public int GetPort() { return port; }
		public bool IsOpen() { return client != null && client.Connected; }

		/// <summary>Whether received data is read and handed on (false pauses reading).</summary>
		public Task SetFlagAsync(bool value) {
			acceptData = value;
			return Task.FromResult(0);
		}

		/// <summary>Operations wait for their result when the session has a timeout.</summary>
		public bool IsBlocking() { return owner.GetTimeout() > 0; }

		/// <summary>True while received bytes wait on the socket.</summary>
		public bool IsBusy() { return stream != null && stream.DataAvailable; }

		public void SetLineMode(bool value) { lineMode = value; }
		public bool GetLineMode() { return lineMode; }
		/// <summary>The line terminator; empty means CR LF or a bare LF.</summary>
		public void SetLineTerminator(byte[] value) { lineTerminator = value ?? CharsetHolder.Empty; }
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
			client = connecting;
			stream = client.GetStream();
			pendingLine.x();
			owner.OnTransportConnected(null);
			Task reading = ReadLoopAsync(stream, current);
		}

		private async Task ReadLoopAsync(NetworkStream source, int current) {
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
				if (lineMode && pendingLine.H() > 0) {
					owner.DeliverData(pendingLine.M());
					pendingLine.x();
				}
				Close(error);
			}
		}

		private void Deliver(byte[] buffer, int count) {
			if (!lineMode) {
				owner.DeliverData(StringUtil2.CopyOf(buffer, 0, count));
				return;
			}
			for (int index = 0; index < count; index++) {
				pendingLine.n(buffer[index]);
				int length = pendingLine.H();
				int cut = -1;
				if (lineTerminator.Length > 0) {
					if (length >= lineTerminator.Length && EndsWith(pendingLine, lineTerminator)) cut = length - lineTerminator.Length;
				}
				else if (buffer[index] == 10) {
					cut = length >= 2 && pendingLine.Z(length - 2) == 13 ? length - 2 : length - 1;
				}
				if (cut >= 0) {
					byte[] line = StringUtil2.CopyOf(pendingLine.M(), 0, cut);
					pendingLine.x();
					owner.DeliverData(line);
				}
			}
		}

		private static bool EndsWith(ByteBuffer3 data, byte[] tail) {
			int start = data.H() - tail.Length;
			for (int index = 0; index < tail.Length; index++) {
				if (data.Z(start + index) != tail[index]) return false;
			}
			return true;
		}

		public async Task WriteAsync(byte[] data, int offset, int count) {
			NetworkStream target = stream;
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
