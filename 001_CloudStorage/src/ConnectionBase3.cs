using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// The UDP connection base of QuicConnection: a DatagramSocketControl whose received datagrams go to
	/// ProcessPacketAsync, whose config names go first to GetOptionAsync, and whose socket, once writable
	/// again, lets paused sends go on (EnableSending).
	/// </summary>
	internal class ConnectionBase3 : DatagramSocketControl {
		/// <summary>The component that the connection runs for (its second owner).</summary>
		protected internal object asyncOwner;
		/// <summary>The QUIC version this side speaks (1, RFC 9000); CharsetHolder's awa is its empty byte array.</summary>
		public new const int awa = 1;

		public ConnectionBase3(object syncObject, object asyncObject) : base(syncObject) {
			asyncOwner = asyncObject;
		}

		public virtual Task ResetAsync() { return ResetStateAsync(); }

		/// <summary>Throws the error that the receive side kept, or an interruption.</summary>
		internal virtual Task CheckIdleAsync(int timeout) {
			v();
			if (IsInterrupted()) throw new ApiException(1005, "Operation interrupted.");
			return Task.FromResult(0);
		}

		public virtual void EnableSending() { }
		public override void OnConnected() { EnableSending(); }

		/// <summary>The connection's own config names; the rest go to the UDP level (base.ExecuteCommandAsync).</summary>
		protected internal virtual Task<string> GetOptionAsync(CommandRequest request) { return ExecuteCommandAsync(request); }
		protected internal override Task<string> ProcessOptionAsync(CommandRequest request) { return ExecuteCommandAsync(request); }

		// A config request goes to GetOptionAsync first; the names it hands back down come here again and go on to
		// the UDP level.
		private readonly System.Threading.AsyncLocal<bool> inOption = new System.Threading.AsyncLocal<bool>();
		protected internal override async Task<string> ExecuteCommandAsync(CommandRequest request) {
			if (inOption.Value) return await base.ExecuteCommandAsync(request);
			inOption.Value = true;
			try {
				return await GetOptionAsync(request);
			}
			finally {
				inOption.Value = false;
			}
		}

		public virtual Task ProcessPacketAsync(byte[] data, string host, int port) { return Task.FromResult(0); }
		/// <summary>Held by the sender's pass, by the processing of a received datagram and by a caller's write to a stream:
		/// all change the connection's packet, frame and stream queues.</summary>
		protected internal readonly System.Threading.SemaphoreSlim sendLock = new System.Threading.SemaphoreSlim(1, 1);
		public override async Task HandleDataAsync(byte[] data, string host, int port) {
			await sendLock.WaitAsync();
			try {
				await ProcessPacketAsync(data, host, port);
			}
			finally {
				sendLock.Release();
			}
		}

		/// <summary>Clears the error kept from an earlier operation.</summary>
		protected void G() { SetPendingError(null); }
		/// <summary>One polling step of a wait: throws the error kept by the receive side first.</summary>
		protected async Task k() {
			await CheckIdleAsync(0);
			await DelayAsync();
		}
		/// <summary>The timeout in seconds.</summary>
		public new int o() { return GetTimeout(); }
	}
}
