/*
 * Holds plain records for ShareFile items, links, permissions and users, and the listener
 * interface that receives them as events. Each record keeps its values in private fields behind
 * Get/Set pairs. String setters turn null into an empty string, so string getters never return
 * null, and Reset puts every field back to its starting value. Each listener method takes the
 * fields of one record as separate arguments, in the order the record declares them, so a caller
 * can unpack a record field by field into the matching event.
 */
namespace CloudStorage {
	/// <summary>Receives SharingClient's events (ShareFile).</summary>
	internal interface IShareListener {
		/// <summary>
		/// completed is an array so that a value the listener writes into it can be read back by
		/// the code that fires the event.
		/// </summary>
		void FireFragmentComplete(int fragment, int count, bool[] completed);
		/// <summary>
		/// The arguments follow SearchItem's fields in order, from id to size; no record object is
		/// passed, only its values.
		/// </summary>
		void FireItemList(string id, string name, string path, string creationDate, string creatorFirstName, int itemType, string parentId, string description, string expirationDate, string creatorLastName, long size);
		/// <summary>
		/// Matches ShareLink's fields one to one, with viewOnly passed as the value of IsViewOnly.
		/// </summary>
		void FireLinkList(string id, string title, string uri, int shareType, int accessLevel, string expirationDate, string creationDate, bool viewOnly, int maxDownloads, int totalDownloads, bool notifyOnUse);
		/// <summary>
		/// Matches SharePermission's ten fields in order: item id and principal id first, then the
		/// eight flags.
		/// </summary>
		void FirePermissionList(string itemId, string principalId, bool canDelete, bool canDownload, bool canManagePermissions, bool canUpload, bool canView, bool isOwner, bool notifyOnDownload, bool notifyOnUpload);
		/// <summary>
		/// Matches UserRecord's six text fields in order.
		/// </summary>
		void FireUserList(string id, string firstName, string lastName, string company, string email, string createdDate);
	}

	/// <summary>An item (file, folder, link...) of a ShareFile listing or search.</summary>
	internal sealed class SearchItem {
		/// <summary>
		/// Every string field starts as an empty string rather than null, matching what its setter
		/// stores for a null value.
		/// </summary>
		private string id = "";
		private string name = "";
		private string path = "";
		private string creationDate = "";
		private string creatorFirstName = "";
		/// <summary>
		/// itemType and size start at zero, and their setters store any value, including negative
		/// ones.
		/// </summary>
		private int itemType;
		private string parentId = "";
		private string description = "";
		private string expirationDate = "";
		private string creatorLastName = "";
		private long size;
		public string GetId() { return id; }
		/// <summary>
		/// A null id is stored as "", so SetId(null) followed by GetId() returns "".
		/// </summary>
		public void SetId(string value) { id = value ?? ""; }
		public string GetName() { return name; }
		public void SetName(string value) { name = value ?? ""; }
		public string GetPath() { return path; }
		public void SetPath(string value) { path = value ?? ""; }
		public string GetCreationDate() { return creationDate; }
		public void SetCreationDate(string value) { creationDate = value ?? ""; }
		public string GetCreatorFirstName() { return creatorFirstName; }
		public void SetCreatorFirstName(string value) { creatorFirstName = value ?? ""; }
		public int GetItemType() { return itemType; }
		public void SetItemType(int value) { itemType = value; }
		public string GetParentId() { return parentId; }
		public void SetParentId(string value) { parentId = value ?? ""; }
		public string GetDescription() { return description; }
		public void SetDescription(string value) { description = value ?? ""; }
		public string GetExpirationDate() { return expirationDate; }
		public void SetExpirationDate(string value) { expirationDate = value ?? ""; }
		public string GetCreatorLastName() { return creatorLastName; }
		public void SetCreatorLastName(string value) { creatorLastName = value ?? ""; }
		public long GetSize() { return size; }
		public void SetSize(long value) { size = value; }
		/// <summary>
		/// Clears a record for reuse: after Reset, every getter returns what a new SearchItem
		/// returns, "" for text and 0 for itemType and size.
		/// </summary>
		public void Reset() { id = ""; name = ""; path = ""; creationDate = ""; creatorFirstName = ""; itemType = 0; parentId = ""; description = ""; expirationDate = ""; creatorLastName = ""; size = 0; }
	}

	/// <summary>A ShareFile share (link), also the draft of a new one.</summary>
	internal sealed class ShareLink {
		private string id = "";
		private string title = "";
		private string uri = "";
		/// <summary>
		/// shareType and accessLevel are stored as given; nothing here checks their range.
		/// </summary>
		private int shareType;
		private int accessLevel;
		private string expirationDate = "";
		private string creationDate = "";
		private bool viewOnly;
		/// <summary>
		/// maxDownloads and totalDownloads are separate counters; neither setter compares them.
		/// </summary>
		private int maxDownloads;
		private int totalDownloads;
		private bool notifyOnUse;
		public string GetId() { return id; }
		public void SetId(string value) { id = value ?? ""; }
		public string GetTitle() { return title; }
		public void SetTitle(string value) { title = value ?? ""; }
		public string GetUri() { return uri; }
		public void SetUri(string value) { uri = value ?? ""; }
		public int GetShareType() { return shareType; }
		public void SetShareType(int value) { shareType = value; }
		public int GetAccessLevel() { return accessLevel; }
		public void SetAccessLevel(int value) { accessLevel = value; }
		public string GetExpirationDate() { return expirationDate; }
		public void SetExpirationDate(string value) { expirationDate = value ?? ""; }
		public string GetCreationDate() { return creationDate; }
		public void SetCreationDate(string value) { creationDate = value ?? ""; }
		public bool IsViewOnly() { return viewOnly; }
		public void SetViewOnly(bool value) { viewOnly = value; }
		public int GetMaxDownloads() { return maxDownloads; }
		public void SetMaxDownloads(int value) { maxDownloads = value; }
		public int GetTotalDownloads() { return totalDownloads; }
		public void SetTotalDownloads(int value) { totalDownloads = value; }
		public bool GetNotifyOnUse() { return notifyOnUse; }
		public void SetNotifyOnUse(bool value) { notifyOnUse = value; }
		/// <summary>
		/// Restores a draft to the state of a new ShareLink, so a link read earlier leaves no id,
		/// uri or counts behind in the next one.
		/// </summary>
		public void Reset() { id = ""; title = ""; uri = ""; shareType = 0; accessLevel = 0; expirationDate = ""; creationDate = ""; viewOnly = false; maxDownloads = 0; totalDownloads = 0; notifyOnUse = false; }
	}

	/// <summary>A principal's permissions on a ShareFile item, also the draft of a new one.</summary>
	internal sealed class SharePermission {
		private string itemId = "";
		private string principalId = "";
		/// <summary>
		/// A fresh permission has every flag false until a setter sets it.
		/// </summary>
		private bool canDelete;
		private bool canDownload;
		private bool canManagePermissions;
		private bool canUpload;
		private bool canView;
		private bool isOwner;
		private bool notifyOnDownload;
		private bool notifyOnUpload;
		public string GetItemId() { return itemId; }
		public void SetItemId(string value) { itemId = value ?? ""; }
		public string GetPrincipalId() { return principalId; }
		public void SetPrincipalId(string value) { principalId = value ?? ""; }
		public bool GetCanDelete() { return canDelete; }
		public void SetCanDelete(bool value) { canDelete = value; }
		public bool GetCanDownload() { return canDownload; }
		public void SetCanDownload(bool value) { canDownload = value; }
		public bool GetCanManagePermissions() { return canManagePermissions; }
		public void SetCanManagePermissions(bool value) { canManagePermissions = value; }
		public bool GetCanUpload() { return canUpload; }
		public void SetCanUpload(bool value) { canUpload = value; }
		public bool GetCanView() { return canView; }
		public void SetCanView(bool value) { canView = value; }
		public bool GetIsOwner() { return isOwner; }
		public void SetIsOwner(bool value) { isOwner = value; }
		public bool GetNotifyOnDownload() { return notifyOnDownload; }
		public void SetNotifyOnDownload(bool value) { notifyOnDownload = value; }
		public bool GetNotifyOnUpload() { return notifyOnUpload; }
		public void SetNotifyOnUpload(bool value) { notifyOnUpload = value; }
		/// <summary>
		/// Returns both ids to "" and all eight flags to false, the same state as a new
		/// SharePermission.
		/// </summary>
		public void Reset() { itemId = ""; principalId = ""; canDelete = false; canDownload = false; canManagePermissions = false; canUpload = false; canView = false; isOwner = false; notifyOnDownload = false; notifyOnUpload = false; }
	}

	/// <summary>A ShareFile user (client), also the draft of a new one.</summary>
	internal sealed class UserRecord {
		private string id = "";
		private string firstName = "";
		private string lastName = "";
		private string company = "";
		private string email = "";
		/// <summary>
		/// createdDate is kept as text, exactly as set; no date parsing happens here.
		/// </summary>
		private string createdDate = "";
		public string GetId() { return id; }
		public void SetId(string value) { id = value ?? ""; }
		public string GetFirstName() { return firstName; }
		public void SetFirstName(string value) { firstName = value ?? ""; }
		public string GetLastName() { return lastName; }
		public void SetLastName(string value) { lastName = value ?? ""; }
		public string GetCompany() { return company; }
		public void SetCompany(string value) { company = value ?? ""; }
		public string GetEmail() { return email; }
		public void SetEmail(string value) { email = value ?? ""; }
		public string GetCreatedDate() { return createdDate; }
		public void SetCreatedDate(string value) { createdDate = value ?? ""; }
		/// <summary>
		/// Sets all six text fields back to "", the value a new UserRecord starts with.
		/// </summary>
		public void Reset() { id = ""; firstName = ""; lastName = ""; company = ""; email = ""; createdDate = ""; }
	}

}
