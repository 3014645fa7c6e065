/*
 * Carries the data of Sharefile's ItemList, LinkList, PermissionList, EndTransfer,
 * FragmentComplete, Header and Log events. Each public property returns an internal field that the
 * matching Fire method fills through an object initializer, so a handler sees the values the
 * client passed for that one event. Only FragmentComplete's Interrupt can be written, and
 * FireFragmentComplete copies it back to the caller after the handlers have run.
 */
namespace nsoftware.@async.CloudStorage {
	using System;

	/// <summary>An item of a listing, a search or an item's details.</summary>
	public class SharefileItemListEventArgs : EventArgs {
		/// <summary>
		/// Every field comes straight from FireItemList's arguments. Nothing here converts or
		/// checks them, so a null string stays null.
		/// </summary>
		public string ItemId { get { return _ItemId; } }
		public string Name { get { return _Name; } }
		public string ParentId { get { return _ParentId; } }
		public string Path { get { return _Path; } }
		public string CreatorFirstName { get { return _CreatorFirstName; } }
		/// <summary>0 file, 1 folder, 2 link, 3 note, 4 symbolic link.</summary>
		public int ItemType { get { return _ItemType; } }
		public string CreatorLastName { get { return _CreatorLastName; } }
		public string CreationDate { get { return _CreationDate; } }
		public string Description { get { return _Description; } }
		public string ExpirationDate { get { return _ExpirationDate; } }
		/// <summary>
		/// Passed through as a long, so a size beyond the int range keeps its full value.
		/// </summary>
		public long Size { get { return _Size; } }

		internal string Charset;
		internal string _ItemId, _Name, _ParentId, _Path, _CreatorFirstName, _CreatorLastName, _CreationDate, _Description, _ExpirationDate;
		internal int _ItemType;
		internal long _Size;
	}

	/// <summary>A share link of a listing or a new link.</summary>
	public class SharefileLinkListEventArgs : EventArgs {
		/// <summary>
		/// Filled by FireLinkList with the client's values, unchanged.
		/// </summary>
		public string LinkId { get { return _LinkId; } }
		public string Title { get { return _Title; } }
		public string Uri { get { return _Uri; } }
		public int ShareType { get { return _ShareType; } }
		public int AccessLevel { get { return _AccessLevel; } }
		public string ExpirationDate { get { return _ExpirationDate; } }
		public string CreationDate { get { return _CreationDate; } }
		public bool ViewOnly { get { return _ViewOnly; } }
		public int MaxDownloads { get { return _MaxDownloads; } }
		public int TotalDownloads { get { return _TotalDownloads; } }
		public bool NotifyOnUse { get { return _NotifyOnUse; } }

		internal string Charset;
		internal string _LinkId, _Title, _Uri, _ExpirationDate, _CreationDate;
		internal int _ShareType, _AccessLevel, _MaxDownloads, _TotalDownloads;
		internal bool _ViewOnly, _NotifyOnUse;
	}

	/// <summary>A user's permission on an item.</summary>
	public class SharefilePermissionListEventArgs : EventArgs {
		/// <summary>
		/// Each flag maps one-to-one to the FirePermissionList argument of the same name.
		/// </summary>
		public string ItemId { get { return _ItemId; } }
		public string UserId { get { return _UserId; } }
		public bool CanDelete { get { return _CanDelete; } }
		public bool CanDownload { get { return _CanDownload; } }
		public bool CanManagePermissions { get { return _CanManagePermissions; } }
		public bool CanUpload { get { return _CanUpload; } }
		public bool CanView { get { return _CanView; } }
		public bool IsOwner { get { return _IsOwner; } }
		public bool NotifyOnDownload { get { return _NotifyOnDownload; } }
		public bool NotifyOnUpload { get { return _NotifyOnUpload; } }

		internal string Charset;
		internal string _ItemId, _UserId;
		internal bool _CanDelete, _CanDownload, _CanManagePermissions, _CanUpload, _CanView, _IsOwner, _NotifyOnDownload, _NotifyOnUpload;
	}

	public class SharefileEndTransferEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }

		internal string Charset;
		internal int _Direction;
	}

	public class SharefileFragmentCompleteEventArgs : EventArgs {
		/// <summary>
		/// FragmentNumber and FragmentCount are the two counts handed to FireFragmentComplete,
		/// passed through unchanged.
		/// </summary>
		public int FragmentNumber { get { return _FragmentNumber; } }
		public int FragmentCount { get { return _FragmentCount; } }
		/// <summary>Set to stop the transfer after this fragment.</summary>
		public bool Interrupt { get { return _Interrupt; } set { _Interrupt = value; } }

		internal string Charset;
		internal int _FragmentNumber, _FragmentCount;
		internal bool _Interrupt;
	}

	/// <summary>
	/// One args object per header, built by FireHeader.
	/// </summary>
	public class SharefileHeaderEventArgs : EventArgs {
		public string Field { get { return _Field; } }
		public string Value { get { return _Value; } }

		internal string Charset;
		internal string _Field, _Value;
	}

	public class SharefileLogEventArgs : EventArgs {
		/// <summary>
		/// Built by FireLog, one per message.
		/// </summary>
		public int LogLevel { get { return _LogLevel; } }
		public string Message { get { return _Message; } }
		public string LogType { get { return _LogType; } }

		internal string Charset;
		internal int _LogLevel;
		internal string _Message, _LogType;
	}
}
