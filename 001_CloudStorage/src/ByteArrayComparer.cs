namespace CloudStorage {
	/// <summary>Searches byte arrays.</summary>
	internal static class ByteArrayComparer {
		/// <summary>The first index in [start, end) where pattern starts and fits before end, or -1.</summary>
		public static int IndexOf(byte[] data, byte[] pattern, int start, int end) {
			if (data == null || pattern == null || pattern.Length == 0) return -1;
			end = System.Math.Min(end, data.Length);
			for (int i = System.Math.Max(0, start); i + pattern.Length <= end; i++) {
				int k = 0;
				while (k < pattern.Length && data[i + k] == pattern[k]) k++;
				if (k == pattern.Length) return i;
			}
			return -1;
		}
	}
}
