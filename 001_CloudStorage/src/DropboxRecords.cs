/*
 * Plain record types that hold the fields of a Dropbox account, a file or folder entry and a
 * shared link, plus an interface for receiving fragment, resource and shared-link events. Each
 * record is filled one field at a time through its setters and read back through matching getters.
 * No setter validates or converts its input. Every string field starts as "" and every number or
 * flag as zero or false, so a new record reads as empty until something is stored.
 */
namespace CloudStorage {
	/// <summary>Receives DropboxApiClient's events.</summary>
	internal interface IDropboxComponent {
		/// <summary>
		/// Because the bool array is passed as a reference, a handler can write into its elements
		/// and the caller can read those values after the call returns.
		/// </summary>
		void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt);
		void FireResourceList(string id, string name, string path, int type, string modifiedTime, long size, int sharing, string revision, string extra, bool deleted);
		void FireSharedLinkList(string expires, string id, string name, string path, int type, int visibility, string url);
	}

	/// <summary>The Dropbox account and its space (setters as ParseAccount/ParseSpaceUsage call them).</summary>
	internal sealed class AccountData {
		/// <summary>
		/// The strings start empty, so getters return "" rather than null on a fresh object; a
		/// setter stores whatever it is given, including null.
		/// </summary>
		private string country = "", displayName = "", email = "", givenName = "", surname = "", accountId = "";
		private string homePath = "", homeNamespace = "", rootNamespace = "", teamId = "", teamMemberId = "", teamName = "";
		private int accountType;
		/// <summary>
		/// Space figures are long, so totals above int's limit of about 2.1 billion still fit.
		/// </summary>
		private long used, allocated, teamAllocated, teamUsed;
		/// <summary>Forgets everything.</summary>
		public void Clear() {
			// Clear sets each of the twelve strings back to "" and each of the five numbers back
			// to 0, matching the initial values, so a cleared object reads the same as a new one.
			country = displayName = email = givenName = surname = accountId = homePath = homeNamespace = rootNamespace = teamId = teamMemberId = teamName = "";
			accountType = 0; used = allocated = teamAllocated = teamUsed = 0;
		}
		public void SetCountry(string v) { country = v; } public string Country() { return country; }
		public void SetDisplayName(string v) { displayName = v; } public string DisplayName() { return displayName; }
		public void SetEmail(string v) { email = v; } public string Email() { return email; }
		public void SetGivenName(string v) { givenName = v; } public string GivenName() { return givenName; }
		public void SetSurname(string v) { surname = v; } public string Surname() { return surname; }
		public void SetAccountId(string v) { accountId = v; } public string AccountId() { return accountId; }
		public void SetHomePath(string v) { homePath = v; } public string HomePath() { return homePath; }
		public void SetHomeNamespace(string v) { homeNamespace = v; } public string HomeNamespace() { return homeNamespace; }
		public void SetRootNamespace(string v) { rootNamespace = v; } public string RootNamespace() { return rootNamespace; }
		public void SetTeamId(string v) { teamId = v; } public string TeamId() { return teamId; }
		public void SetTeamMemberId(string v) { teamMemberId = v; } public string TeamMemberId() { return teamMemberId; }
		public void SetTeamName(string v) { teamName = v; } public string TeamName() { return teamName; }
		public void SetAccountType(int v) { accountType = v; } public int AccountType() { return accountType; }
		public void SetUsed(long v) { used = v; } public long Used() { return used; }
		/// <summary>The space allocated to the user.</summary>
		public void SetAllocated(long v) { allocated = v; } public long Allocated() { return allocated; }
		public void SetTeamAllocated(long v) { teamAllocated = v; } public long TeamAllocated() { return teamAllocated; }
		public void SetTeamUsed(long v) { teamUsed = v; } public long TeamUsed() { return teamUsed; }
	}

	/// <summary>A Dropbox file or folder entry (setters as ParseResource calls them, getters as the listing event reads them).</summary>
	internal sealed class ResourceMetadata {
		/// <summary>
		/// As in AccountData, every string starts empty and every number at zero, so unset fields
		/// read as "" or 0 rather than null.
		/// </summary>
		private string id = "", name = "", pathLower = "", sharedFolderId = "", parentSharedFolderId = "";
		private string clientModified = "", serverModified = "", exportAs = "", contentHash = "", revision = "";
		private int type, sharing;
		private long size;
		private bool deleted;
		public void SetId(string v) { id = v; } public string Id() { return id; }
		public void SetName(string v) { name = v; } public string Name() { return name; }
		public void SetPathLower(string v) { pathLower = v; } public string PathLower() { return pathLower; }
		/// <summary>0 file, 1 folder.</summary>
		public void SetItemType(int v) { type = v; } public int ItemType() { return type; }
		/// <summary>
		/// These two setters have no matching getters; their values are read back only through
		/// ModifiedTime and CopyFrom.
		/// </summary>
		public void SetClientModified(string v) { clientModified = v; }
		/// <summary>
		/// ModifiedTime prefers the client time: with clientModified "" and serverModified set, it
		/// returns serverModified, and with both empty it returns "".
		/// </summary>
		public void SetServerModified(string v) { serverModified = v; }
		/// <summary>The modification time: the client's when it set one, else the server's.</summary>
		public string ModifiedTime() { return clientModified.Length > 0 ? clientModified : serverModified; }
		public void SetSize(long v) { size = v; } public long Size() { return size; }
		/// <summary>0 none, 1 read-only, 2 traverse-only, 3 no access.</summary>
		public void SetSharing(int v) { sharing = v; } public int Sharing() { return sharing; }
		public void SetRevision(string v) { revision = v; } public string Revision() { return revision; }
		public void SetContentHash(string v) { contentHash = v; } public string ContentHash() { return contentHash; }
		public void SetDeleted(bool v) { deleted = v; } public bool Deleted() { return deleted; }
		public void SetExportAs(string v) { exportAs = v; } public string ExportAs() { return exportAs; }
		/// <summary>
		/// The shared folder ids have setters only, so within this class they are carried along
		/// solely by CopyFrom.
		/// </summary>
		public void SetSharedFolderId(string v) { sharedFolderId = v; }
		public void SetParentSharedFolderId(string v) { parentSharedFolderId = v; }
		/// <summary>
		/// CopyFrom copies all fourteen fields of o, reading its private fields directly. Strings
		/// are immutable, so the copy shares no changeable state with o.
		/// </summary>
		public void CopyFrom(ResourceMetadata o) {
			id = o.id; name = o.name; pathLower = o.pathLower; sharedFolderId = o.sharedFolderId; parentSharedFolderId = o.parentSharedFolderId;
			clientModified = o.clientModified; serverModified = o.serverModified; exportAs = o.exportAs; contentHash = o.contentHash; revision = o.revision;
			type = o.type; sharing = o.sharing; size = o.size; deleted = o.deleted;
		}
	}

	/// <summary>A shared link (setters as ParseSharedLink calls them, getters as the listing event reads them).</summary>
	internal sealed class SharedLinkInfo {
		/// <summary>
		/// The fields start empty or zero, so a link whose fields were never set reads as blank
		/// strings with type and visibility 0.
		/// </summary>
		private string expires = "", id = "", name = "", path = "", url = "";
		private int type, visibility;
		/// <summary>
		/// canRevoke is false until SetCanRevoke stores true, so a link whose value was never set
		/// reads as not revocable.
		/// </summary>
		private bool canRevoke;
		public void SetExpires(string v) { expires = v; } public string Expires() { return expires; }
		public void SetId(string v) { id = v; } public string Id() { return id; }
		public void SetName(string v) { name = v; } public string Name() { return name; }
		public void SetPath(string v) { path = v; } public string Path() { return path; }
		/// <summary>0 file, 1 folder.</summary>
		public void SetItemType(int v) { type = v; } public int ItemType() { return type; }
		public void SetVisibility(int v) { visibility = v; } public int Visibility() { return visibility; }
		public void SetUrl(string v) { url = v; } public string Url() { return url; }
		public void SetCanRevoke(bool v) { canRevoke = v; } public bool CanRevoke() { return canRevoke; }
	}
}
