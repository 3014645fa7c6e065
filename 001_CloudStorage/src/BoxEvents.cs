namespace CloudStorage {
	/// <summary>Box list events: StorageClient forwards them to a host that implements this interface.</summary>
	internal interface IFileResource {
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireMetadataList(string resourceId, string scope, int index, string template, string key, string value);
		void FireResourceList(string id, string name, string parentId, int resourceType, string createdTime, string modifiedTime, long size, string ownerId, string sharedLink, string etag, bool isTrashed, string description);
	}

	/// <summary>Receives the fields of a Box user (GET /users/me) as StorageClient.LoadUserInfo reads them.</summary>
	internal interface IUserInfoSink {
		void U(string address);
		void b(string createdAt);
		void T(string login);
		void l(string enterpriseId);
		void r(string id);
		void v(long maxUploadSize);
		void I(string modifiedAt);
		void a(string name);
		void x(string phone);
		void W(int role);
		void H(int status);
		void K(string tags);
		void Y(long spaceAmount);
		void J(long spaceUsed);
	}

	/// <summary>The Box client as the download component's metadata sink sees it: listing is suppressed while a probe runs.</summary>
	internal interface IMetadataOwner {
		bool IsFlagged { get; }
	}

	/// <summary>The Dropbox client as the download component's shared-link sink sees it.</summary>
	internal interface ISharedLinkOwner {
		bool IsTransferring();
	}

	/// <summary>The Google Drive client as the download component's drive sink sees it.</summary>
	internal interface IDriveOwner {
		bool IsFlagged { get; }
		bool IsTransferring();
		ObjectList2 GetResources();
	}

	/// <summary>The HDFS client as the download component's list sink sees it: it turns a numeric time into text.</summary>
	internal interface IResourceTranslator {
		bool IsTransferring();
		string FormatTime(long time);
	}

	/// <summary>The OneDrive client as the download component's drive list sink sees it.</summary>
	internal interface IDriveSource {
		bool IsTransferring();
	}
}
