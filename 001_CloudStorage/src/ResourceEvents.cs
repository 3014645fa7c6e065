namespace CloudStorage {
	/// <summary>Receives the WebHDFS client's listing events, one per file status.</summary>
	internal interface IResourceListener {
		void FireResourceList(string pathSuffix, string path, int fileType, long modificationTime, long accessTime, long length, string permission, string owner, string group, int replication);
	}

	/// <summary>Marks the sync service clients that take the shared connection settings (no member is called through it).</summary>
	internal interface IBlobSettings {
	}
}
