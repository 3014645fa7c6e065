/*
 * Argument classes for the events whose Fire methods appear in Azureblob.Client: blob, block and
 * container listings, end of transfer, fragment completion, headers and logs. Each Fire method
 * fills one with an object initializer over these internal fields. Handlers see read-only
 * properties, except Interrupt.
 */
namespace nsoftware.@async.CloudStorage {
	using System;

	/// <summary>A blob of a ListBlobs answer.</summary>
	public class AzureblobBlobListEventArgs : EventArgs {
		public string Name { get { return _Name; } }
		public string Snapshot { get { return _Snapshot; } }
		/// <summary>0 block blob, 1 page blob, 2 append blob.</summary>
		public int BlobType { get { return _BlobType; } }
		public string ContentType { get { return _ContentType; } }
		/// <summary>
		/// A long, as FireBlobList passes it, so blob sizes beyond int's range keep their value.
		/// </summary>
		public long ContentLength { get { return _ContentLength; } }
		public string LastModified { get { return _LastModified; } }
		public string ETag { get { return _ETag; } }
		public string AccessTier { get { return _AccessTier; } }
		public string DeletedTime { get { return _DeletedTime; } }
		public bool Deleted { get { return _Deleted; } }
		public bool AccessTierInferred { get { return _AccessTierInferred; } }
		public int RetentionDaysLeft { get { return _RetentionDaysLeft; } }

		internal string Charset;
		/// <summary>
		/// FireBlobList sets each of these fields. A field left unset would read as null, 0 or
		/// false.
		/// </summary>
		internal string _Name, _Snapshot, _ContentType, _LastModified, _ETag, _AccessTier, _DeletedTime;
		internal int _BlobType, _RetentionDaysLeft;
		internal long _ContentLength;
		internal bool _Deleted, _AccessTierInferred;
	}

	/// <summary>A block of a block blob's block list.</summary>
	public class AzureblobBlockListEventArgs : EventArgs {
		public string BlockId { get { return _BlockId; } }
		/// <summary>0 committed, 1 uncommitted.</summary>
		public int BlockType { get { return _BlockType; } }
		public int Size { get { return _Size; } }

		internal string Charset;
		internal string _BlockId;
		internal int _BlockType, _Size;
	}

	/// <summary>A container of a ListContainers answer.</summary>
	public class AzureblobContainerListEventArgs : EventArgs {
		public string Name { get { return _Name; } }
		public string LastModified { get { return _LastModified; } }
		public string ETag { get { return _ETag; } }
		public bool Locked { get { return _Locked; } }
		/// <summary>0 available, 1 leased, 2 expired, 3 breaking, 4 broken.</summary>
		public int LeaseState { get { return _LeaseState; } }

		internal string Charset;
		/// <summary>
		/// FireContainerList fills these from its name, lastModified and eTag parameters, together
		/// with _Locked and _LeaseState.
		/// </summary>
		internal string _Name, _LastModified, _ETag;
		internal bool _Locked;
		internal int _LeaseState;
	}

	public class AzureblobEndTransferEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }

		internal string Charset;
		internal int _Direction;
	}

	public class AzureblobFragmentCompleteEventArgs : EventArgs {
		public int FragmentNumber { get { return _FragmentNumber; } }
		public int FragmentCount { get { return _FragmentCount; } }
		/// <summary>Set to stop the transfer after this fragment.</summary>
		public bool Interrupt { get { return _Interrupt; } set { _Interrupt = value; } }

		internal string Charset;
		internal int _FragmentNumber, _FragmentCount;
		/// <summary>
		/// _Interrupt starts as the caller's interrupt[0]. FireFragmentComplete reads Interrupt
		/// back after the handlers run, so this is how a handler's setting reaches the caller.
		/// </summary>
		internal bool _Interrupt;
	}

	public class AzureblobHeaderEventArgs : EventArgs {
		public string Field { get { return _Field; } }
		public string Value { get { return _Value; } }

		internal string Charset;
		/// <summary>
		/// FireHeader sets both fields once per response header.
		/// </summary>
		internal string _Field, _Value;
	}

	public class AzureblobLogEventArgs : EventArgs {
		public int LogLevel { get { return _LogLevel; } }
		public string Message { get { return _Message; } }
		public string LogType { get { return _LogType; } }

		internal string Charset;
		internal int _LogLevel;
		internal string _Message, _LogType;
	}
}
