namespace CloudStorage {
	/// <summary>Receives DropboxApiClient's events.</summary>
	internal interface IDropboxComponent {
		void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt);
		void FireResourceList(string id, string name, string path, int type, string modifiedTime, long size, int sharing, string revision, string extra, bool deleted);
		void FireSharedLinkList(string expires, string id, string name, string path, int type, int visibility, string url);
	}

	/// <summary>The Dropbox account and its space (setters as ParseAccount/ParseSpaceUsage call them).</summary>
	internal sealed class AccountData {
		private string country = "", displayName = "", email = "", givenName = "", surname = "", accountId = "";
		private string homePath = "", homeNamespace = "", rootNamespace = "", teamId = "", teamMemberId = "", teamName = "";
		private int accountType;
		private long used, allocated, teamAllocated, teamUsed;
		/// <summary>Forgets everything.</summary>
		public void x() {
			country = displayName = email = givenName = surname = accountId = homePath = homeNamespace = rootNamespace = teamId = teamMemberId = teamName = "";
			accountType = 0; used = allocated = teamAllocated = teamUsed = 0;
		}
		public void U(string v) { country = v; } public string Country() { return country; }
		public void b(string v) { displayName = v; } public string DisplayName() { return displayName; }
		public void T(string v) { email = v; } public string Email() { return email; }
		public void l(string v) { givenName = v; } public string GivenName() { return givenName; }
		public void a(string v) { surname = v; } public string Surname() { return surname; }
		public void I(string v) { accountId = v; } public string AccountId() { return accountId; }
		public void v(string v) { homePath = v; } public string a() { return homePath; }
		public void r(string v) { homeNamespace = v; } public string K() { return homeNamespace; }
		public void x(string v) { rootNamespace = v; } public string n() { return rootNamespace; }
		public void W(string v) { teamId = v; } public string TeamId() { return teamId; }
		public void H(string v) { teamMemberId = v; } public string TeamMemberId() { return teamMemberId; }
		public void K(string v) { teamName = v; } public string TeamName() { return teamName; }
		public void Z(int v) { accountType = v; } public int AccountType() { return accountType; }
		public void NU(long v) { used = v; } public long Used() { return used; }
		/// <summary>The space allocated to the user.</summary>
		public void S(long v) { allocated = v; } public long jR() { return allocated; }
		public void Y(long v) { teamAllocated = v; } public long jI() { return teamAllocated; }
		public void J(long v) { teamUsed = v; } public long TeamUsed() { return teamUsed; }
	}

	/// <summary>A Dropbox file or folder entry (setters as ParseResource calls them, getters as the listing event reads them).</summary>
	internal sealed class ResourceMetadata {
		private string id = "", name = "", pathLower = "", sharedFolderId = "", parentSharedFolderId = "";
		private string clientModified = "", serverModified = "", exportAs = "", contentHash = "", revision = "";
		private int type, sharing;
		private long size;
		private bool deleted;
		public void PB(string v) { id = v; } public string H() { return id; }
		public void Pj(string v) { name = v; } public string I() { return name; }
		public void Pi(string v) { pathLower = v; } public string r() { return pathLower; }
		/// <summary>0 file, 1 folder.</summary>
		public void PQ(int v) { type = v; } public int XX() { return type; }
		public void Ps(string v) { clientModified = v; }
		public void PL(string v) { serverModified = v; }
		/// <summary>The modification time: the client's when it set one, else the server's.</summary>
		public string Y() { return clientModified.Length > 0 ? clientModified : serverModified; }
		public void Pm(long v) { size = v; } public long Xl() { return size; }
		/// <summary>0 none, 1 read-only, 2 traverse-only, 3 no access.</summary>
		public void PO(int v) { sharing = v; } public int C() { return sharing; }
		public void PR(string v) { revision = v; } public string n() { return revision; }
		public void PP(string v) { contentHash = v; } public string o() { return contentHash; }
		public void Pw(bool v) { deleted = v; } public bool F() { return deleted; }
		public void PN(string v) { exportAs = v; } public string a() { return exportAs; }
		public void Pf(string v) { sharedFolderId = v; }
		public void Ph(string v) { parentSharedFolderId = v; }
		public void PX(ResourceMetadata o) {
			id = o.id; name = o.name; pathLower = o.pathLower; sharedFolderId = o.sharedFolderId; parentSharedFolderId = o.parentSharedFolderId;
			clientModified = o.clientModified; serverModified = o.serverModified; exportAs = o.exportAs; contentHash = o.contentHash; revision = o.revision;
			type = o.type; sharing = o.sharing; size = o.size; deleted = o.deleted;
		}
	}

	/// <summary>A shared link (setters as ParseSharedLink calls them, getters as the listing event reads them).</summary>
	internal sealed class SharedLinkInfo {
		private string expires = "", id = "", name = "", path = "", url = "";
		private int type, visibility;
		private bool canRevoke;
		public void o(string v) { expires = v; } public string g() { return expires; }
		public void b(string v) { id = v; } public string I() { return id; }
		public void q(string v) { name = v; } public string b() { return name; }
		public void K(string v) { path = v; } public string x() { return path; }
		/// <summary>0 file, 1 folder.</summary>
		public void H(int v) { type = v; } public int S() { return type; }
		public void C(int v) { visibility = v; } public int e() { return visibility; }
		public void Y(string v) { url = v; } public string M() { return url; }
		public void S(bool v) { canRevoke = v; } public bool CanRevoke() { return canRevoke; }
	}
}
