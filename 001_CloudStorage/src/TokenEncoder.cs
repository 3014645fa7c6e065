using System;

namespace CloudStorage {
	/// <summary>Tells the kind of an HTTP Negotiate token.</summary>
	internal static class TokenEncoder {
		private static readonly byte[] NtlmSignature = { (byte)'N', (byte)'T', (byte)'L', (byte)'M', (byte)'S', (byte)'S', (byte)'P', 0 };

		/// <summary>True when the base64 token is a Kerberos/SPNEGO token, false for an NTLMSSP message or text that is not base64.</summary>
		public static bool IsKerberos(string token) {
			byte[] data;
			try {
				data = Convert.FromBase64String(token ?? "");
			} catch (FormatException) {
				return false;
			}
			if (data.Length == 0) return false;
			return ByteBuffer3.IndexOf(data, NtlmSignature) < 0;
		}
	}
}
