namespace CloudStorage {
	/// <summary>UploadState is also the Dropbox account record (users/get_current_account, users/get_space_usage):
	/// the setters DropboxFolderLister calls that the class lacked, on its unused text fields (country in path, email in
	/// url, given name in revision, home namespace id in checksum, team id in tag), and the getters of the Account*
	/// settings: home namespace, home path (etag) and root namespace (owner).</summary>
	internal sealed partial class UploadState {
		public void SetCountry(string value) { SetPath(value); }
		public void SetEmail(string value) { SetUrl(value); }
		public void SetGivenName(string value) { SetRevision(value); }
		public void SetHomeNamespaceId(string value) { SetChecksum(value); }
		public void SetTeamId(string value) { SetTag(value); }
		public void J() { Reset(); }
		public string e() { return GetChecksum(); }
		public string T() { return GetEtag(); }
		public string I() { return GetOwner(); }
	}
}
