using System;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;

// Socket helpers of the listener and the UDP component.
namespace CloudStorage {
	/// <summary>One reusable socket operation: its SocketAsyncEventArgs and the task of its current run.</summary>
	internal sealed class AsyncSendOperation {
		public readonly SocketAsyncEventArgs Args;
		private TaskCompletionSource<SocketAsyncEventArgs> pending;

		public AsyncSendOperation(SocketAsyncEventArgs args) {
			Args = args;
			Args.Completed += (sender, e) => pending.TrySetResult(e);
		}

		/// <summary>Runs an operation: start returns false when it finished at once.</summary>
		public Task<SocketAsyncEventArgs> Run(Func<SocketAsyncEventArgs, bool> start) {
			pending = new TaskCompletionSource<SocketAsyncEventArgs>();
			if (!start(Args)) pending.TrySetResult(Args);
			return pending.Task;
		}
	}

	/// <summary>Accepts and sends through an AsyncSendOperation; a socket error becomes a SocketException.</summary>
	internal static class AsyncOperationFactory {
		public static async Task<Socket> AcceptAsync(Socket listener, AsyncSendOperation operation) {
			SocketAsyncEventArgs done = await operation.Run(listener.AcceptAsync);
			if (done.SocketError != SocketError.Success) throw new SocketException((int)done.SocketError);
			return done.AcceptSocket;
		}

		public static async Task<int> SendToAsync(Socket socket, AsyncSendOperation operation) {
			SocketAsyncEventArgs done = await operation.Run(socket.SendToAsync);
			if (done.SocketError != SocketError.Success) throw new SocketException((int)done.SocketError);
			return done.BytesTransferred;
		}
	}

	/// <summary>The address a server binds to when its own family's wildcard cannot be had.</summary>
	internal static class AddressHelper {
		public static IPAddress GetFallbackAddress() { return Socket.OSSupportsIPv4 ? IPAddress.Any : IPAddress.IPv6Any; }
	}

	/// <summary>Trace output of the socket components.</summary>
	internal static class DebugLog {
		public static void Log(string message) { System.Diagnostics.Trace.WriteLine(message, "CloudStorage"); }
	}
}
