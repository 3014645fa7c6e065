namespace CloudStorage {
	/// <summary>Receives DriveResourceRequest's events (OneDrive through Microsoft Graph).</summary>
	internal interface IResourceEvents {
		void FireDriveList(string id, string name, string description, int driveType, string ownerId, string ownerName);
		void FireFragmentComplete(int fragment, int count, bool[] cancel);
		void FireResourceList(string id, string name, string path, string description, int type, string createdTime, string modifiedTime, long size, string eTag, bool deleted);
	}

	/// <summary>A drive as listed (the setters are named as ReadDrive calls them, the getters as OnDriveList reads them).</summary>
	internal sealed class DriveInfo {
		private string id = "", name = "", description = "", ownerId = "", ownerName = "";
		private long deleted, remaining, total, used;
		private int state, driveType;
		public void r(string v) { id = v; } public string l() { return id; }
		public void K(string v) { name = v; } public string W() { return name; }
		public void D(string v) { description = v; } public string b() { return description; }
		public void b(int v) { driveType = v; } public int K() { return driveType; }
		public void e(string v) { ownerId = v; } public string U() { return ownerId; }
		public void W(string v) { ownerName = v; } public string p() { return ownerName; }
		public void n(long v) { deleted = v; } public long Deleted() { return deleted; }
		public void J(long v) { remaining = v; } public long Remaining() { return remaining; }
		public void I(long v) { total = v; } public long Total() { return total; }
		public void o(long v) { used = v; } public long Used() { return used; }
		public void C(int v) { state = v; } public int State() { return state; }
	}

	/// <summary>A drive item (file or folder) as read from Graph (setters as ReadResource calls them, getters as
	/// the listing events and uploads read them). S(i) picks the hash T() gives: 0 CRC32, 1 SHA-1, 2 QuickXor.</summary>
	internal sealed class ResourceItem {
		private string id = "", name = "", path = "", parentPath = "", parentId = "", driveId = "", description = "";
		private string created = "", modified = "", fsCreated = "", fsModified = "", eTag = "", mimeType = "", webUrl = "";
		private string crc32 = "", sha1 = "", quickXor = "";
		private long size;
		private int type, childCount, hashIndex;
		private bool deleted;
		public void U(string v) { id = v; } public string Z() { return id; }
		public void H(string v) { name = v; } public string pv() { return name; }
		public void ll(string v) { path = v; } public string pj() { return path; }
		public void lW(string v) { parentPath = v; } public string pa() { return parentPath; }
		public void D(string v) { parentId = v; } public string pc() { return parentId; }
		public void v(string v) { driveId = v; } public string DriveId() { return driveId; }
		public void Y(string v) { description = v; } public string U() { return description; }
		public void n(string v) { created = v; } public string l() { return created; }
		public void b(string v) { modified = v; } public string pp() { return modified; }
		/// <summary>The file-system times the client set (fileSystemInfo).</summary>
		public void l(string v) { fsCreated = v; } public string a() { return fsCreated; }
		public void p(string v) { fsModified = v; } public string q() { return fsModified; }
		public void M(string v) { eTag = v; } public string F() { return eTag; }
		public void q(string v) { mimeType = v; } public string MimeType() { return mimeType; }
		public void li(string v) { webUrl = v; } public string WebUrl() { return webUrl; }
		public void lE(long v) { size = v; } public long pN() { return size; }
		/// <summary>0 file, 1 folder.</summary>
		public void lJ(int v) { type = v; } public int pR() { return type; }
		public void W(int v) { childCount = v; } public int ChildCount() { return childCount; }
		public void g(bool v) { deleted = v; } public bool D() { return deleted; }
		public void J(string v) { crc32 = v; }
		public void lp(string v) { sha1 = v; }
		public void lt(string v) { quickXor = v; }
		public void S(int index) { hashIndex = index; }
		public string T() { return hashIndex == 0 ? crc32 : hashIndex == 1 ? sha1 : quickXor; }
	}
}
