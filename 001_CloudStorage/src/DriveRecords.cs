/*
 * Declares the event sink for Graph drive listings and two plain record classes, one for a drive
 * and one for a drive item, that carry values between the parsing code and the events. Each setter
 * only stores its value and each getter only returns it, so a record holds whatever was last set,
 * with no checks or conversion. ResourceItem holds three hash strings side by side, and a stored
 * index decides which one Hash() returns.
 */
namespace CloudStorage {
	/// <summary>Receives DriveResourceRequest's events (OneDrive through Microsoft Graph).</summary>
	internal interface IResourceEvents {
		/// <summary>
		/// The arguments are the same fields DriveInfo stores for a drive, apart from its counters
		/// and state.
		/// </summary>
		void FireDriveList(string id, string name, string description, int driveType, string ownerId, string ownerName);
		/// <summary>
		/// Because cancel is an array, the receiver can write into its element and the caller can
		/// read that value once the call returns.
		/// </summary>
		void FireFragmentComplete(int fragment, int count, bool[] cancel);
		/// <summary>
		/// Times arrive as text, and size and the deleted flag arrive typed, as ResourceItem holds
		/// them.
		/// </summary>
		void FireResourceList(string id, string name, string path, string description, int type, string createdTime, string modifiedTime, long size, string eTag, bool deleted);
	}

	/// <summary>A drive as listed (the setters are named as ReadDrive calls them, the getters as OnDriveList reads them).</summary>
	internal sealed class DriveInfo {
		/// <summary>
		/// Every string starts as "", so a getter never returns null for a field that was never
		/// set.
		/// </summary>
		private string id = "", name = "", description = "", ownerId = "", ownerName = "";
		/// <summary>
		/// These counters start at zero until ReadDrive-style setters fill them.
		/// </summary>
		private long deleted, remaining, total, used;
		private int state, driveType;
		public void SetId(string v) { id = v; } public string Id() { return id; }
		public void SetName(string v) { name = v; } public string Name() { return name; }
		public void SetDescription(string v) { description = v; } public string Description() { return description; }
		public void SetDriveType(int v) { driveType = v; } public int DriveType() { return driveType; }
		public void SetOwnerId(string v) { ownerId = v; } public string OwnerId() { return ownerId; }
		public void SetOwnerName(string v) { ownerName = v; } public string OwnerName() { return ownerName; }
		public void SetDeleted(long v) { deleted = v; } public long Deleted() { return deleted; }
		public void SetRemaining(long v) { remaining = v; } public long Remaining() { return remaining; }
		public void SetTotal(long v) { total = v; } public long Total() { return total; }
		public void SetUsed(long v) { used = v; } public long Used() { return used; }
		public void SetState(int v) { state = v; } public int State() { return state; }
	}

	/// <summary>A drive item (file or folder) as read from Graph (setters as ReadResource calls them, getters as
	/// the listing events and uploads read them). SelectHash(i) picks the hash Hash() gives: 0 CRC32, 1 SHA-1, 2 QuickXor.</summary>
	internal sealed class ResourceItem {
		private string id = "", name = "", path = "", parentPath = "", parentId = "", driveId = "", description = "";
		private string created = "", modified = "", fsCreated = "", fsModified = "", eTag = "", mimeType = "", webUrl = "";
		private string crc32 = "", sha1 = "", quickXor = "";
		private long size;
		/// <summary>
		/// hashIndex starts at 0, so Hash() returns the CRC32 text until SelectHash is called.
		/// </summary>
		private int type, childCount, hashIndex;
		private bool deleted;
		public void SetId(string v) { id = v; } public string Id() { return id; }
		public void SetName(string v) { name = v; } public string Name() { return name; }
		public void SetPath(string v) { path = v; } public string Path() { return path; }
		public void SetParentPath(string v) { parentPath = v; } public string ParentPath() { return parentPath; }
		public void SetParentId(string v) { parentId = v; } public string ParentId() { return parentId; }
		public void SetDriveId(string v) { driveId = v; } public string DriveId() { return driveId; }
		public void SetDescription(string v) { description = v; } public string Description() { return description; }
		public void SetCreated(string v) { created = v; } public string Created() { return created; }
		public void SetModified(string v) { modified = v; } public string Modified() { return modified; }
		/// <summary>The file-system times the client set (fileSystemInfo).</summary>
		public void SetFileSystemCreated(string v) { fsCreated = v; } public string FileSystemCreated() { return fsCreated; }
		public void SetFileSystemModified(string v) { fsModified = v; } public string FileSystemModified() { return fsModified; }
		public void SetETag(string v) { eTag = v; } public string ETag() { return eTag; }
		public void SetMimeType(string v) { mimeType = v; } public string MimeType() { return mimeType; }
		public void SetWebUrl(string v) { webUrl = v; } public string WebUrl() { return webUrl; }
		public void SetSize(long v) { size = v; } public long Size() { return size; }
		/// <summary>0 file, 1 folder.</summary>
		public void SetItemType(int v) { type = v; } public int ItemType() { return type; }
		public void SetChildCount(int v) { childCount = v; } public int ChildCount() { return childCount; }
		public void SetDeleted(bool v) { deleted = v; } public bool Deleted() { return deleted; }
		public void SetCrc32(string v) { crc32 = v; }
		public void SetSha1(string v) { sha1 = v; }
		public void SetQuickXor(string v) { quickXor = v; }
		/// <summary>
		/// The index is stored without any range check.
		/// </summary>
		public void SelectHash(int index) { hashIndex = index; }
		/// <summary>
		/// Any index other than 0 or 1 falls through to QuickXor; for example, SelectHash(5) makes
		/// Hash() return quickXor.
		/// </summary>
		public string Hash() { return hashIndex == 0 ? crc32 : hashIndex == 1 ? sha1 : quickXor; }
	}
}
