/*
 * Wraps the client's item, link and permission data objects in public classes whose properties
 * read and write the wrapped object directly, and exposes lists of them as Collection<T>. Each
 * list gives ListView a pair of lambdas. One casts a stored element to its data type and wraps it;
 * the other returns the data object inside a wrapper. A wrapper keeps the reference it is given,
 * so setting a property on it writes into the very object it wraps. The public parameterless
 * constructors start from a fresh data object.
 */
using System.Collections.ObjectModel;
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>A ShareFile item (file, folder, link, note) of a listing.</summary>
	public class ShareFileItem {
		/// <summary>
		/// Internal rather than private so that ShareFileItemList's lambda can read it; the other
		/// wrappers expose Unwrap instead.
		/// </summary>
		internal readonly ItemDetailWriter item;
		internal ShareFileItem(ItemDetailWriter item) { this.item = item; }
		/// <summary>
		/// Starts from a new ItemDetailWriter. Path, CreationDate, the creator names, ItemType and
		/// Size have no setter, so this class cannot change them.
		/// </summary>
		public ShareFileItem() : this(new ItemDetailWriter()) { }
		public string Id { get { return item.GetId(); } set { item.SetId(value); } }
		public string Name { get { return item.W(); } set { item.SetName(value); } }
		public string ParentId { get { return item.U(); } set { item.SetParentId(value); } }
		public string Path { get { return item.GetPath(); } }
		public string Description { get { return item.H(); } set { item.SetDescription(value); } }
		public string ExpirationDate { get { return item.C(); } set { item.SetExpirationDate(value); } }
		public string CreationDate { get { return item.GetCreationDate(); } }
		public string CreatorFirstName { get { return item.GetCreatorFirstName(); } }
		public string CreatorLastName { get { return item.GetCreatorLastName(); } }
		/// <summary>0 file, 1 folder, 2 link, 3 note, 4 symbolic link.</summary>
		public int ItemType { get { return item.GetItemType(); } }
		public long Size { get { return item.GetSize(); } }
	}

	public class ShareFileItemList : Collection<ShareFileItem> {
		/// <summary>
		/// The cast in the first lambda throws InvalidCastException if an element is not an
		/// ItemDetailWriter; readOnly is passed to ListView as given.
		/// </summary>
		internal ShareFileItemList(ObjectList2 items, bool readOnly)
			: base(new ListView<ShareFileItem>(items, readOnly, o => new ShareFileItem((ItemDetailWriter)o), i => i.item)) { }
	}

	/// <summary>A share link: the settings of a new one (CreateLinkOptions) or one of a listing.</summary>
	public class ShareFileLink {
		private readonly LinkOptionsData item;
		internal ShareFileLink(LinkOptionsData item) { this.item = item; }
		public ShareFileLink() : this(new LinkOptionsData()) { }
		/// <summary>
		/// Returns the held object itself, not a copy, so changes made through this wrapper and
		/// through the returned object are the same changes.
		/// </summary>
		internal LinkOptionsData Unwrap() { return item; }
		/// <summary>
		/// Id, Uri, CreationDate and TotalDownloads have no setter here.
		/// </summary>
		public string Id { get { return item.GetId(); } }
		public string Uri { get { return item.GetUri(); } }
		public string Title { get { return item.S(); } set { item.SetTitle(value); } }
		public string CreationDate { get { return item.GetCreationDate(); } }
		public string ExpirationDate { get { return item.r(); } set { item.SetExpirationDate(value); } }
		/// <summary>0 Anonymous, 1 RequireUserInfo, 2 RequireLoginEmployeesAndClients, 3 RequireLoginEmployeesOnly.</summary>
		public int AccessLevel { get { return item.q(); } set { item.SetAccessLevel(value); } }
		/// <summary>-1: no limit.</summary>
		public int MaxDownloads { get { return item.v(); } set { item.SetMaxDownloads(value); } }
		public int TotalDownloads { get { return item.GetTotalDownloads(); } }
		/// <summary>0 send, 1 request.</summary>
		public int ShareType { get { return item.GetShareType(); } set { item.SetShareType(value); } }
		public bool ViewOnly { get { return item.K(); } set { item.SetViewOnly(value); } }
		public bool NotifyOnUse { get { return item.o(); } set { item.SetNotifyOnUse(value); } }
	}

	public class ShareFileLinkList : Collection<ShareFileLink> {
		internal ShareFileLinkList(ObjectList2 items, bool readOnly)
			: base(new ListView<ShareFileLink>(items, readOnly, o => new ShareFileLink((LinkOptionsData)o), l => l.Unwrap())) { }
	}

	/// <summary>A user's permission on an item: the settings of a new one (CreatePermissionOptions) or one of a listing.</summary>
	public class ShareFilePermission {
		private readonly PermissionOptionsData item;
		internal ShareFilePermission(PermissionOptionsData item) { this.item = item; }
		public ShareFilePermission() : this(new PermissionOptionsData()) { }
		internal PermissionOptionsData Unwrap() { return item; }
		public string UserId { get { return item.GetUserId(); } set { item.SetUserId(value); } }
		public string ItemId { get { return item.GetItemId(); } set { item.SetItemId(value); } }
		public bool CanUpload { get { return item.CanUpload(); } set { item.SetCanUpload(value); } }
		public bool CanDownload { get { return item.CanDownload(); } set { item.SetCanDownload(value); } }
		public bool CanView { get { return item.CanView(); } set { item.SetCanView(value); } }
		public bool CanDelete { get { return item.CanDelete(); } set { item.SetCanDelete(value); } }
		public bool CanManagePermissions { get { return item.CanManagePermissions(); } set { item.SetCanManagePermissions(value); } }
		public bool NotifyOnUpload { get { return item.NotifyOnUpload(); } set { item.SetNotifyOnUpload(value); } }
		public bool NotifyOnDownload { get { return item.NotifyOnDownload(); } set { item.SetNotifyOnDownload(value); } }
		/// <summary>
		/// IsOwner has no setter; the other flags can be set on a permission built with the public
		/// constructor.
		/// </summary>
		public bool IsOwner { get { return item.IsOwner(); } }
	}

	public class ShareFilePermissionList : Collection<ShareFilePermission> {
		internal ShareFilePermissionList(ObjectList2 items, bool readOnly)
			: base(new ListView<ShareFilePermission>(items, readOnly, o => new ShareFilePermission((PermissionOptionsData)o), p => p.Unwrap())) { }
	}
}
