using System;

namespace CloudStorage {
	/// <summary>Platform flags of the sync family's root component (certificates and dates).</summary>
	internal partial class StringUtil {
		/// <summary>True where the Windows registry and CryptoAPI are missing (not Windows).</summary>
		public static bool I() { return !IsWindows; }
		/// <summary>True where the platform offers CNG key storage (Windows Vista or later).</summary>
		public static bool HasCngKeyStorage { get { return IsWindows && Environment.OSVersion.Version.Major >= 6; } }
	}
}
