using System;
using nsoftware.Sys.Internal.Public;

namespace CloudStorage {
	internal sealed partial class SecureChannel {
		/// <summary>Refuses to send on a channel that was never connected or that the peer has closed.</summary>
		private void EnsureOpen() {
			if (this.buffer == null || this.halfClosed) throw new ApiException(284, "The secure channel is not open.");
		}

		/// <summary>Reports an error and drops the security context: the channel can no longer be used.</summary>
		private void CloseFromError(Exception error) {
			this.handshaking = false;
			this.handshakeCompleted = this.contextOpen = false;
			ReportError(error);
			Cleanup();
		}
	}
}
