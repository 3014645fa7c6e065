using System;
using nsoftware.Sys.Internal.Public;

namespace CloudStorage {
	internal sealed partial class SslConnection {
		/// <summary>Reports an error and drops the security context: the connection can no longer be used.</summary>
		private void J(Exception error) {
			handshaking = false;
			decrypting = encrypting = false;
			ReportError(error);
			DeleteContext();
		}
	}

}
