using System.Collections;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading.Tasks;

namespace CloudStorage {
	// The UDP component's state that its file reads but does not declare.
	internal partial class DatagramSocketControl {
		/// <summary>A host lookup still running (dropped when a new host is set).</summary>
		private Task<IPHostEntry> pendingLookup;
		/// <summary>The lock that a receive paused by ReceiveEnabled waits on.</summary>
		private readonly object syncRoot = new object();
		private bool absoluteTimeout;
		private long bytesTransferred;

		private void ClearPendingLookup() { pendingLookup = null; }

		/// <summary>Counts the bytes sent and received.</summary>
		private void UpdateByteCount(int count) { bytesTransferred += count; }
		public long GetBytesTransferred() { return bytesTransferred; }

		/// <summary>Whether the timeout counts from the start of an operation rather than from its last activity.</summary>
		public void SetAbsoluteTimeout(bool value) { absoluteTimeout = value; }
		public bool GetAbsoluteTimeout() { return absoluteTimeout; }

		/// <summary>Reports an error of the receive loop through ReportError.</summary>
		protected void ReportException(ApiException error) { ReportError(error.GetCode(), error.GetMessage()); }
	}

	/// <summary>The major version of the operating system.</summary>
	internal static partial class PlatformInfo {
		public static int GetMajorVersion() { return System.Environment.OSVersion.Version.Major; }
		/// <summary>The platform's name and version (for messages).</summary>
		public static string I() {
			string runtime = System.Type.GetType("Mono.Runtime") != null ? "Mono " : "";
			return runtime + System.Environment.OSVersion.ToString();
		}
	}

	/// <summary>Closes a native handle that a component holds, and clears it.</summary>
	internal static class HandleHelper {
		public static void CloseHandle(ref System.IntPtr handle) {
			new Microsoft.Win32.SafeHandles.SafeWaitHandle(handle, true).Dispose();
			handle = System.IntPtr.Zero;
		}
	}

	/// <summary>The IP addresses of this machine's network interfaces.</summary>
	internal static class AddressCollector {
		public static ArrayList GetLocalAddresses(bool includeIPv6) {
			ArrayList addresses = new ArrayList();
			foreach (NetworkInterface adapter in NetworkInterface.GetAllNetworkInterfaces()) {
				foreach (UnicastIPAddressInformation unicast in adapter.GetIPProperties().UnicastAddresses) {
					if (unicast.Address.AddressFamily == AddressFamily.InterNetwork || (includeIPv6 && unicast.Address.AddressFamily == AddressFamily.InterNetworkV6)) addresses.Add(unicast.Address);
				}
			}
			return addresses;
		}
	}
}
