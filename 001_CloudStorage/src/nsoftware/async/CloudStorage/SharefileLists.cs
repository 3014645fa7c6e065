using System.Collections.ObjectModel;
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>A ShareFile item (file, folder, link, note) of a listing.</summary>
	public class ShareFileItem {
		internal readonly ItemDetailWriter item;
		internal ShareFileItem(ItemDetailWriter item) { this.item = item; }
		public ShareFileItem() : this(new ItemDetailWriter()) { }
		public string Id { get { return item.r(); } set { item.K(value); } }
		public string Name { get { return item.W(); } set { item.a(value); } }
		public string ParentId { get { return item.U(); } set { item.p(value); } }
		public string Path { get { return item.K(); } }
		public string Description { get { return item.H(); } set { item.H(value); } }
		public string ExpirationDate { get { return item.C(); } set { item.C(value); } }
		public string CreationDate { get { return item.T(); } }
		public string CreatorFirstName { get { return item.p(); } }
		public string CreatorLastName { get { return item.J(); } }
		/// <summary>0 file, 1 folder, 2 link, 3 note, 4 symbolic link.</summary>
		public int ItemType { get { return item.q(); } }
		public long Size { get { return item.S(); } }
	}

	public class ShareFileItemList : Collection<ShareFileItem> {
		internal ShareFileItemList(ObjectList2 items, bool readOnly)
			: base(new ListView<ShareFileItem>(items, readOnly, o => new ShareFileItem((ItemDetailWriter)o), i => i.item)) { }
	}

	/// <summary>A share link: the settings of a new one (CreateLinkOptions) or one of a listing.</summary>
	public class ShareFileLink {
		private readonly LinkOptionsData item;
		internal ShareFileLink(LinkOptionsData item) { this.item = item; }
		public ShareFileLink() : this(new LinkOptionsData()) { }
		internal LinkOptionsData Unwrap() { return item; }
		public string Id { get { return item.J(); } }
		public string Uri { get { return item.x(); } }
		public string Title { get { return item.S(); } set { item.J(value); } }
		public string CreationDate { get { return item.n(); } }
		public string ExpirationDate { get { return item.r(); } set { item.a(value); } }
		/// <summary>0 Anonymous, 1 RequireUserInfo, 2 RequireLoginEmployeesAndClients, 3 RequireLoginEmployeesOnly.</summary>
		public int AccessLevel { get { return item.q(); } set { item.H(value); } }
		/// <summary>-1: no limit.</summary>
		public int MaxDownloads { get { return item.v(); } set { item.e(value); } }
		public int TotalDownloads { get { return item.Y(); } }
		/// <summary>0 send, 1 request.</summary>
		public int ShareType { get { return item.p(); } set { item.Z(value); } }
		public bool ViewOnly { get { return item.K(); } set { item.U(value); } }
		public bool NotifyOnUse { get { return item.o(); } set { item.T(value); } }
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
		public string UserId { get { return item.r(); } set { item.b(value); } }
		public string ItemId { get { return item.b(); } set { item.n(value); } }
		public bool CanUpload { get { return item.l(); } set { item.a(value); } }
		public bool CanDownload { get { return item.M(); } set { item.e(value); } }
		public bool CanView { get { return item.I(); } set { item.l(value); } }
		public bool CanDelete { get { return item.e(); } set { item.v(value); } }
		public bool CanManagePermissions { get { return item.a(); } set { item.M(value); } }
		public bool NotifyOnUpload { get { return item.n(); } set { item.S(value); } }
		public bool NotifyOnDownload { get { return item.S(); } set { item.J(value); } }
		public bool IsOwner { get { return item.J(); } }
	}

	public class ShareFilePermissionList : Collection<ShareFilePermission> {
		internal ShareFilePermissionList(ObjectList2 items, bool readOnly)
			: base(new ListView<ShareFilePermission>(items, readOnly, o => new ShareFilePermission((PermissionOptionsData)o), p => p.Unwrap())) { }
	}
}
