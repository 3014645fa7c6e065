namespace CloudStorage {
	/// <summary>A OneDrive drive as DriveBrowser reads it from Graph (/drives, /me/drive): id, name, description,
	/// drive type, owner and quota. Setters as ItemPropertiesReader calls them, getters as the drive list event reads them.</summary>
	internal sealed class DriveItemSink {
		private string id = "", name = "", description = "", ownerId = "", ownerName = "";
		private long deleted, remaining, total, used;
		private int quotaState, driveType;
		public void M(string v) { id = v ?? ""; } public string W() { return id; }
		public void H(string v) { name = v ?? ""; } public string x() { return name; }
		public void I(string v) { description = v ?? ""; } public string D() { return description; }
		public void n(int v) { driveType = v; } public int n() { return driveType; }
		public void C(string v) { ownerId = v ?? ""; } public string I() { return ownerId; }
		public void K(string v) { ownerName = v ?? ""; } public string b() { return ownerName; }
		public void x(long v) { deleted = v; }
		public void a(long v) { remaining = v; }
		public void T(long v) { total = v; }
		public void S(long v) { used = v; }
		/// <summary>Quota state: 0 normal, 1 nearing, 2 critical, 3 exceeded.</summary>
		public void p(int v) { quotaState = v; }
	}
}
