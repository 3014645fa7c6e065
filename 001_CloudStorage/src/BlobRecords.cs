/*
 * Defines the callback interface that reports blob, block, container, metadata and prefix listings
 * as events, and the plain records those listings fill in: blobs, containers, blocks, metadata
 * name/value pairs and page ranges. Each record keeps its values in private fields and exposes
 * them through Set and Get method pairs rather than properties. Text fields start as empty
 * strings, flags as false and numbers as zero. Clear on BlobItem and ContainerItem puts every
 * field back to those starting values, so one instance can be refilled for the next entry.
 */
namespace CloudStorage {
	/// <summary>Receives BlobStorage's events (Azure Blob).</summary>
	internal interface IBlobListener {
		/// <summary>
		/// The arguments carry BlobItem-style values flattened into one call, with blob type and
		/// lease state passed as integer codes and every time passed as text.
		/// </summary>
		void FireBlobList(string name, string containerName, int blobType, string snapshotTime, long contentLength, string contentType, string creationTime, string lastModified, string eTag, bool deleted, bool leased, int leaseState);
		void FireBlockList(string blockId, int blockListType, int size);
		void FireContainerList(string name, string eTag, string lastModified, bool leased, int publicAccess);
		/// <summary>
		/// Because interrupt is an array, the receiver can change its elements and the caller sees
		/// the change after the call returns.
		/// </summary>
		void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt);
		/// <summary>
		/// Each call carries one name/value pair, placed by container, blob and snapshot, so a blob
		/// with several metadata entries raises several calls.
		/// </summary>
		void FireMetadataList(string containerName, string blobName, string snapshotTime, string name, string value);
		void FirePrefixList(string value);
	}

	/// <summary>A blob's properties (setters as ReadBlobHeaders and ParseBlobList call them, getters as the
	/// events and the copy of content headers read them).</summary>
	internal sealed class BlobItem {
		/// <summary>
		/// Text fields start as empty strings, not null, so getters on a new or cleared item return
		/// empty text.
		/// </summary>
		private string accessTier = "", accessTierChangeTime = "", archiveStatus = "", cacheControl = "", containerName = "", contentDisposition = "";
		private string contentEncoding = "", contentLanguage = "", contentMD5 = "", contentType = "", creationTime = "", eTag = "", lastModified = "";
		private string name = "", snapshot = "", deletedTime = "";
		private bool accessTierInferred, leased, infiniteLease, deleted;
		private int leaseState, blobType, retentionDays;
		/// <summary>
		/// Length and sequence number are longs, so values past the int range fit.
		/// </summary>
		private long contentLength, sequenceNumber;
		/// <summary>Forgets every property.</summary>
		public void Clear() {
			// Clear must reset every field declared above to its starting value; a field added to
			// the class but left out here would carry its old value into the next entry.
			accessTier = accessTierChangeTime = archiveStatus = cacheControl = containerName = contentDisposition = "";
			contentEncoding = contentLanguage = contentMD5 = contentType = creationTime = eTag = lastModified = name = snapshot = deletedTime = "";
			accessTierInferred = leased = infiniteLease = deleted = false; leaseState = blobType = retentionDays = 0; contentLength = sequenceNumber = 0;
		}
		/// <summary>
		/// These setters store whatever they are given, null included, unlike BlockEntry and
		/// MetadataEntry2, which turn null into an empty string.
		/// </summary>
		public void SetAccessTier(string v) { accessTier = v; } public string GetAccessTier() { return accessTier; }
		public void SetAccessTierChangeTime(string v) { accessTierChangeTime = v; } public string GetAccessTierChangeTime() { return accessTierChangeTime; }
		public void SetAccessTierInferred(bool v) { accessTierInferred = v; } public bool GetAccessTierInferred() { return accessTierInferred; }
		public void SetArchiveStatus(string v) { archiveStatus = v; } public string GetArchiveStatus() { return archiveStatus; }
		public void SetCacheControl(string v) { cacheControl = v; } public string GetCacheControl() { return cacheControl; }
		public void SetContainerName(string v) { containerName = v; } public string GetContainerName() { return containerName; }
		public void SetContentDisposition(string v) { contentDisposition = v; } public string GetContentDisposition() { return contentDisposition; }
		public void SetContentEncoding(string v) { contentEncoding = v; } public string GetContentEncoding() { return contentEncoding; }
		public void SetContentLanguage(string v) { contentLanguage = v; } public string GetContentLanguage() { return contentLanguage; }
		public void SetContentLength(long v) { contentLength = v; } public long GetContentLength() { return contentLength; }
		public void SetContentMD5(string v) { contentMD5 = v; } public string GetContentMD5() { return contentMD5; }
		public void SetContentType(string v) { contentType = v; } public string GetContentType() { return contentType; }
		public void SetCreationTime(string v) { creationTime = v; } public string GetCreationTime() { return creationTime; }
		public void SetETag(string v) { eTag = v; } public string GetETag() { return eTag; }
		public void SetLeased(bool v) { leased = v; } public bool GetLeased() { return leased; }
		public void SetInfiniteLease(bool v) { infiniteLease = v; }
		public void SetLeaseState(int v) { leaseState = v; } public int GetLeaseState() { return leaseState; }
		public void SetLastModified(string v) { lastModified = v; } public string GetLastModified() { return lastModified; }
		public void SetName(string v) { name = v; } public string GetName() { return name; }
		public void SetSnapshot(string v) { snapshot = v; } public string GetSnapshot() { return snapshot; }
		public void SetBlobType(int v) { blobType = v; } public int GetBlobType() { return blobType; }
		public void SetSequenceNumber(long v) { sequenceNumber = v; }
		public void SetRetentionDays(int v) { retentionDays = v; } public int GetRetentionDays() { return retentionDays; }
		public void SetDeleted(bool v) { deleted = v; } public bool GetDeleted() { return deleted; }
		public void SetDeletedTime(string v) { deletedTime = v; } public string GetDeletedTime() { return deletedTime; }
	}

	/// <summary>A container's properties.</summary>
	internal sealed class ContainerItem {
		private string eTag = "", lastModified = "", name = "";
		private bool immutability, legalHold, leased, infiniteLease;
		private int leaseState, publicAccess;
		/// <summary>Forgets every property.</summary>
		public void Clear() { eTag = lastModified = name = ""; immutability = legalHold = leased = infiniteLease = false; leaseState = publicAccess = 0; }
		public void SetETag(string v) { eTag = v; } public string GetETag() { return eTag; }
		public void SetImmutability(bool v) { immutability = v; }
		public void SetLegalHold(bool v) { legalHold = v; }
		public void SetLeased(bool v) { leased = v; } public bool GetLeased() { return leased; }
		public void SetInfiniteLease(bool v) { infiniteLease = v; }
		public void SetLeaseState(int v) { leaseState = v; }
		public void SetLastModified(string v) { lastModified = v; } public string GetLastModified() { return lastModified; }
		public void SetName(string v) { name = v; } public string GetName() { return name; }
		public void SetPublicAccess(int v) { publicAccess = v; } public int GetPublicAccess() { return publicAccess; }
	}

	/// <summary>A block of a block blob: its id (raw), list type (0 committed, 1 uncommitted, 2 latest) and size.</summary>
	internal sealed class BlockEntry {
		private string id = "";
		private int listType, size;
		/// <summary>
		/// A null id is stored as an empty string, so GetId and CopyEncodedId never see null.
		/// </summary>
		public void SetId(string v) { id = v ?? ""; } public string GetId() { return id; }
		public void SetListType(int v) { listType = v; } public int GetListType() { return listType; }
		public void SetSize(int v) { size = v; } public int GetSize() { return size; }
		/// <summary>The id base64-encoded, as sent.</summary>
		public void CopyEncodedId(TextBuffer result) { result.SetText(System.Convert.ToBase64String(TextFormat.RawBytes(id))); }
	}

	/// <summary>A name/value of a blob's or container's metadata.</summary>
	internal sealed class MetadataEntry2 {
		private string name = "", value = "";
		/// <summary>
		/// Null name or value becomes an empty string, so later text handling never meets null.
		/// </summary>
		public void SetName(string n) { name = n ?? ""; } public string GetName() { return name; }
		public void SetValue(string val) { value = val ?? ""; } public string GetValue() { return value; }
	}

	/// <summary>A page range of a page blob.</summary>
	internal sealed class PageRange {
		private bool cleared;
		/// <summary>
		/// Offsets are longs so ranges beyond 2 GB fit; the setters do not check that start is at
		/// most end.
		/// </summary>
		private long start, end;
		public void SetCleared(bool v) { cleared = v; } public bool GetCleared() { return cleared; }
		public void SetStart(long v) { start = v; } public long Start() { return start; }
		public void SetEnd(long v) { end = v; } public long End() { return end; }
	}
}
