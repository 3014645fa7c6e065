// The second names under which the Google Drive client (DriveClient) reads and fills its
// records: a file (UploadRequest), a permission (UploadWindow) and the account's About data (FileLock).
namespace CloudStorage {
	internal sealed partial class UploadRequest {
		/// <summary>The name.</summary>
		public string W() { return GetBucket(); }
		/// <summary>The md5Checksum.</summary>
		public string a() { return GetKey(); }
		/// <summary>The mimeType.</summary>
		public string e() { return GetSecret(); }
		/// <summary>The name, as the title of an upload.</summary>
		public string GetTitle() { return GetBucket(); }
		/// <summary>The parents (comma separated), the folder of an upload.</summary>
		public string GetFolderId() { return GetNote(); }
	}

	internal sealed partial class UploadWindow {
		/// <summary>The permission id.</summary>
		public string e() { return GetNotes(); }
	}

	/// <summary>As the About record: locked canCreateDrives, offset usageInDrive, owner the user's emailAddress, name
	/// the displayName, key the permissionId, limit/length/cursor the storage limit, usage and usageInDriveTrash.</summary>
	internal sealed partial class FileLock {
		public void K() { Reset(); }
		public void p(bool value) { SetLocked(value); }
		public void v(long value) { SetOffset(value); }
		public void a(string value) { SetOwner(value); }
		public void q(string value) { SetName(value); }
		public void l(string value) { SetKey(value); }
		public void D(long value) { SetLimit(value); }
		public void U(long value) { SetLength(value); }
		public void o(long value) { SetCursor(value); }
	}
}
