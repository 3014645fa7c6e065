namespace CloudStorage {
	/// <summary>The LocalFile setting of a transfer client: the path of the local file to upload from
	/// or download to ("" when a stream or data is used instead).</summary>
	internal sealed class LocalFileHolder {
		private string path = "";

		public LocalFileHolder() { }
		/// <summary>Sets the path.</summary>
		public void J(string value) { path = value ?? ""; }
		/// <summary>The path.</summary>
		public string VA() { return path; }
		/// <summary>Length of the path (0 when none is set).</summary>
		public int uz() { return path.Length; }
		/// <summary>Clears the path.</summary>
		public void Vk() { path = ""; }
		/// <summary>Takes the path of another holder.</summary>
		public void C(LocalFileHolder other) { path = other == null ? "" : other.path; }
		public string Vy() { return path; }
		public int Size() { return path.Length; }
		/// <summary>Appends text to the path (an extension, for Dropbox's exports).</summary>
		public void q(string text) { path += text ?? ""; }
	}
}
