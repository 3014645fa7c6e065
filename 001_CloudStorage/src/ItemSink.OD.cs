namespace CloudStorage {
	/// <summary>ItemSink is also the OneDrive drive item (file or folder) that DriveBrowser reads from Graph: the
	/// names under which it sets the item's fields and reads them for uploads, downloads and the resource list event.
	/// Issuer is the id, certificate the name, subject the path (parent path + name), nonce the parent path,
	/// user name the parent id, password the drive id, scope the description, redirect URI the created time,
	/// audience the modified time, signature and public key the file-system created and modified times, private key
	/// the eTag, salt the MIME type, client secret the web URL; the three hashes are CRC32 (SHA-256 slot), SHA-1
	/// (client id slot) and QuickXor (SHA-512 slot), chosen by the hash algorithm; timestamp is the size, key size the
	/// type (0 file, 1 folder), iterations the child count and the salt flag the deleted mark.</summary>
	internal partial class ItemSink {
		public void SetId(string v) { SetIssuer(v); } public string Id() { return GetIssuer(); }
		public void SetName(string v) { SetCertificate(v); } public string Name() { return GetCertificate(); }
		public void SetPath(string v) { SetSubject(v); } public string Path() { return GetSubject(); }
		public void SetParentPath(string v) { SetNonce(v); } public string ParentPath() { return GetNonce(); }
		public void SetParentId(string v) { SetUserName(v); } public string ParentId() { return GetUserName(); }
		public void SetDriveId(string v) { SetPassword(v); }
		public void SetDescription(string v) { SetScope(v); } public string Description() { return GetScope(); }
		public void SetCreated(string v) { SetRedirectUri(v); } public string Created() { return GetRedirectUri(); }
		public void SetModified(string v) { SetAudience(v); } public string Modified() { return GetAudience(); }
		public void SetFileSystemCreated(string v) { SetSignature(v); }
		public void SetFileSystemModified(string v) { SetPublicKey(v); }
		public void SetETag(string v) { SetPrivateKey(v); } public string ETag() { return GetPrivateKey(); }
		public void SetMimeType(string v) { SetSalt(v); }
		public void SetWebUrl(string v) { SetClientSecret(v); }
		public void SetCrc32(string v) { SetSha256Hash(v); }
		public void SetSha1(string v) { SetClientId(v); }
		public void SetQuickXor(string v) { SetSha512Hash(v); }
		/// <summary>Chooses the hash Hash() gives: 0 CRC32, 1 SHA-1, 2 QuickXor.</summary>
		public void SelectHash(int v) { SetHashAlgorithm(v); } public string Hash() { return GetHashValue(); }
		public void SetSize(long v) { SetTimestamp(v); } public long Size() { return GetTimestamp(); }
		public void SetItemType(int v) { SetKeySize(v); } public int ItemType() { return GetKeySize(); }
		public void SetChildCount(int v) { SetIterations(v); }
		public void SetDeleted(bool v) { SetUseSalt(v); } public bool Deleted() { return IsUseSalt(); }
	}
}
