// The second names under which the Google Drive client (DriveClient) reads and fills its
// records: a file (UploadRequest), a permission (UploadWindow) and the account's About data (FileLock).
namespace CloudStorage {
	internal sealed partial class UploadRequest {
		/// <summary>The name.</summary>
		public string Name() { return GetBucket(); }
		/// <summary>The md5Checksum.</summary>
		public string Md5Checksum() { return GetKey(); }
		/// <summary>The mimeType.</summary>
		public string MimeType() { return GetSecret(); }
		/// <summary>The name, as the title of an upload.</summary>
		public string GetTitle() { return GetBucket(); }
		/// <summary>The parents (comma separated), the folder of an upload.</summary>
		public string GetFolderId() { return GetNote(); }
	}

	internal sealed partial class UploadWindow {
		/// <summary>The permission id.</summary>
		public string PermissionId() { return GetNotes(); }
	}

	/// <summary>As the About record: locked canCreateDrives, offset usageInDrive, owner the user's emailAddress, name
	/// the displayName, key the permissionId, limit/length/cursor the storage limit, usage and usageInDriveTrash.</summary>
	internal sealed partial class FileLock {
		public void Clear() { Reset(); }
		public void SetCanCreateDrives(bool value) { SetLocked(value); }
		public void SetUsageInDrive(long value) { SetOffset(value); }
		public void SetEmailAddress(string value) { SetOwner(value); }
		public void SetDisplayName(string value) { SetName(value); }
		public void SetPermissionId(string value) { SetKey(value); }
		public void SetStorageLimit(long value) { SetLimit(value); }
		public void SetStorageUsage(long value) { SetLength(value); }
		public void SetUsageInDriveTrash(long value) { SetCursor(value); }
	}
}
