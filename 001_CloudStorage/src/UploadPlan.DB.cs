namespace CloudStorage {
	/// <summary>UploadPlan is also the Dropbox entry (file or folder metadata): the getters under which
	/// DropboxFolderLister reports and looks up an entry. The id is in folder, the sharing level in index, the
	/// revision ("rev:...") in footer and the deleted mark in finished.</summary>
	internal sealed partial class UploadPlan {
		public string GetName() { return GetFolder(); }
		public string g() { return GetFolder(); }
		public string W() { return GetFolder(); }
		public int GetModifiedTime() { return GetIndex(); }
		public int x() { return GetIndex(); }
		public string GetContentHash() { return GetFooter(); }
		public string b() { return GetFooter(); }
		public bool U() { return IsFinished(); }
	}
}
