namespace CloudStorage {
	/// <summary>Receives BlobStorage's events (Azure Blob).</summary>
	internal interface IBlobListener {
		void FireBlobList(string name, string containerName, int blobType, string snapshotTime, long contentLength, string contentType, string creationTime, string lastModified, string eTag, bool deleted, bool leased, int leaseState);
		void FireBlockList(string blockId, int blockListType, int size);
		void FireContainerList(string name, string eTag, string lastModified, bool leased, int publicAccess);
		void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt);
		void FireMetadataList(string containerName, string blobName, string snapshotTime, string name, string value);
		void FirePrefixList(string value);
	}

	/// <summary>A blob's properties (setters as ReadBlobHeaders and ParseBlobList call them, getters as the
	/// events and the copy of content headers read them).</summary>
	internal sealed class BlobItem {
		private string accessTier = "", accessTierChangeTime = "", archiveStatus = "", cacheControl = "", containerName = "", contentDisposition = "";
		private string contentEncoding = "", contentLanguage = "", contentMD5 = "", contentType = "", creationTime = "", eTag = "", lastModified = "";
		private string name = "", snapshot = "", deletedTime = "";
		private bool accessTierInferred, leased, infiniteLease, deleted;
		private int leaseState, blobType, retentionDays;
		private long contentLength, sequenceNumber;
		/// <summary>Forgets every property.</summary>
		public void q() {
			accessTier = accessTierChangeTime = archiveStatus = cacheControl = containerName = contentDisposition = "";
			contentEncoding = contentLanguage = contentMD5 = contentType = creationTime = eTag = lastModified = name = snapshot = deletedTime = "";
			accessTierInferred = leased = infiniteLease = deleted = false; leaseState = blobType = retentionDays = 0; contentLength = sequenceNumber = 0;
		}
		public void Y(string v) { accessTier = v; } public string r() { return accessTier; }
		public void J(string v) { accessTierChangeTime = v; } public string n() { return accessTierChangeTime; }
		public void o(bool v) { accessTierInferred = v; } public bool g() { return accessTierInferred; }
		public void g(string v) { archiveStatus = v; } public string U() { return archiveStatus; }
		public void K(string v) { cacheControl = v; } public string M() { return cacheControl; }
		public void T(string v) { containerName = v; } public string a() { return containerName; }
		public void W(string v) { contentDisposition = v; } public string S() { return contentDisposition; }
		public void r(string v) { contentEncoding = v; } public string K() { return contentEncoding; }
		public void D(string v) { contentLanguage = v; } public string Y() { return contentLanguage; }
		public void q(long v) { contentLength = v; } public long C() { return contentLength; }
		public void S(string v) { contentMD5 = v; } public string W() { return contentMD5; }
		public void Z(string v) { contentType = v; } public string T() { return contentType; }
		public void JY(string v) { creationTime = v; } public string F() { return creationTime; }
		public void JJ(string v) { eTag = v; } public string LP() { return eTag; }
		public void Jo(bool v) { leased = v; } public bool LL() { return leased; }
		public void Jm(bool v) { infiniteLease = v; }
		public void JV(int v) { leaseState = v; } public int Lq() { return leaseState; }
		public void Jg(string v) { lastModified = v; } public string Lr() { return lastModified; }
		public void JK(string v) { name = v; } public string Ln() { return name; }
		public void Jf(string v) { snapshot = v; } public string LU() { return snapshot; }
		public void JW(int v) { blobType = v; } public int Lh() { return blobType; }
		public void JB(long v) { sequenceNumber = v; }
		public void JX(int v) { retentionDays = v; } public int LE() { return retentionDays; }
		public void Jc(bool v) { deleted = v; } public bool Ld() { return deleted; }
		public void JT(string v) { deletedTime = v; } public string LV() { return deletedTime; }
	}

	/// <summary>A container's properties.</summary>
	internal sealed class ContainerItem {
		private string eTag = "", lastModified = "", name = "";
		private bool immutability, legalHold, leased, infiniteLease;
		private int leaseState, publicAccess;
		/// <summary>Forgets every property.</summary>
		public void J() { eTag = lastModified = name = ""; immutability = legalHold = leased = infiniteLease = false; leaseState = publicAccess = 0; }
		public void x(string v) { eTag = v; } public string I() { return eTag; }
		public void I(bool v) { immutability = v; }
		public void M(bool v) { legalHold = v; }
		public void H(bool v) { leased = v; } public bool e() { return leased; }
		public void C(bool v) { infiniteLease = v; }
		public void K(int v) { leaseState = v; }
		public void a(string v) { lastModified = v; } public string p() { return lastModified; }
		public void p(string v) { name = v; } public string S() { return name; }
		public void T(int v) { publicAccess = v; } public int U() { return publicAccess; }
	}

	/// <summary>A block of a block blob: its id (raw), list type (0 committed, 1 uncommitted, 2 latest) and size.</summary>
	internal sealed class BlockEntry {
		private string id = "";
		private int listType, size;
		public void p(string v) { id = v ?? ""; } public string p() { return id; }
		public void b(int v) { listType = v; } public int q() { return listType; }
		public void U(int v) { size = v; } public int C() { return size; }
		/// <summary>The id base64-encoded, as sent.</summary>
		public void C(TextBuffer result) { result.SetText(System.Convert.ToBase64String(TextFormat.RawBytes(id))); }
	}

	/// <summary>A name/value of a blob's or container's metadata.</summary>
	internal sealed class MetadataEntry2 {
		private string name = "", value = "";
		public void v(string n) { name = n ?? ""; } public string v() { return name; }
		public void e(string val) { value = val ?? ""; } public string e() { return value; }
	}

	/// <summary>A page range of a page blob.</summary>
	internal sealed class PageRange {
		private bool cleared;
		private long start, end;
		public void x(bool v) { cleared = v; } public bool p() { return cleared; }
		public void I(long v) { start = v; } public long Start() { return start; }
		public void M(long v) { end = v; } public long End() { return end; }
	}
}
