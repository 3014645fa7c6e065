// Pending for part AB (issue 17): written by part TLSW (issue 18) for CertificateManager; AB's own version replaces it.
namespace CloudStorage {
	internal static partial class PlatformInfo {
		/// <summary>The platform's name and version (for messages).</summary>
		public static string I() {
			string runtime = System.Type.GetType("Mono.Runtime") != null ? "Mono " : "";
			return runtime + System.Environment.OSVersion.ToString();
		}
	}
}
