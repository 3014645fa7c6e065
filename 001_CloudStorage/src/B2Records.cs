/*
 * Declares the event sink that a B2 client raises its listings through, and the plain records
 * those listings fill: an authorized account, a file version, a large-file part, an application
 * key, a bucket and an info name/value pair. Each record keeps its fields behind one short setter
 * and one short getter. These often share a name but not a field, so the argument list decides
 * which field a call touches. String fields start as "", and the setters store whatever they are
 * given, null included.
 */
namespace CloudStorage {
	/// <summary>Receives CloudFileClient's events (Backblaze B2 native API).</summary>
	internal interface IClientEvents {
		/// <summary>
		/// Raised once for each listed key by the b2_list_keys reader, with the capabilities joined
		/// by commas and an expiration of 0 when expirationTimestamp is missing or not a whole
		/// number.
		/// </summary>
		void FireAppKeyList(string keyId, string keyName, string capabilities, string bucketId, string namePrefix, long expiration);
		void FireBucketList(string bucketId, string bucketName, string bucketType, long revision);
		void FireFileList(string fileId, string fileName, string bucketId, long size, string sha1, long uploadTime, long lastModified, string contentType, string action);
		/// <summary>
		/// cancel is an array, so a value a handler writes into it is seen by the raiser after the
		/// call returns.
		/// </summary>
		void FireFragmentComplete(int fragment, int count, bool[] cancel);
		void FireMetadataList(string bucketId, string fileName, string name, string value);
		void FirePartList(int partNumber, string md5, long size, long uploadTime, string sha1);
	}

	/// <summary>The B2 account after authorization (setters as ParseAuthorizeResponse calls them).</summary>
	internal sealed class AccountInfo2 {
		private string accountId = "", bucketId = "", bucketName = "", namePrefix = "", token = "", capabilities = "";
		private long minPartSize, partSize;
		/// <summary>
		/// Empties every string and zeroes both part sizes, returning all fields to their initial
		/// values.
		/// </summary>
		public void C() { accountId = bucketId = bucketName = namePrefix = token = capabilities = ""; minPartSize = partSize = 0; }
		public void PO(string v) { accountId = v; } public string p() { return accountId; }
		public void Ps(string v) { bucketId = v; } public string U() { return bucketId; }
		public void Pw(string v) { bucketName = v; } public string BucketName() { return bucketName; }
		public void PN(string v) { namePrefix = v; } public string x() { return namePrefix; }
		public void PP(string v) { token = v; } public string Token() { return token; }
		public void PB(string v) { capabilities = v; } public string Capabilities() { return capabilities; }
		public void PL(long v) { minPartSize = v; } public long MinimumPartSize() { return minPartSize; }
		public void Pj(long v) { partSize = v; } public long RecommendedPartSize() { return partSize; }
	}

	/// <summary>A B2 file version (its own name: FileInfo is the library's local-file record).</summary>
	internal sealed class B2FileInfo {
		private string bucketId = "", contentType = "", fileId = "", action = "", md5 = "", fileName = "", sha1 = "";
		private long uploadTime, lastModified, size;
		/// <summary>
		/// Overloads pair by argument, not by field: C(v) stores bucketId while C() returns
		/// lastModified, b(v) stores fileId while b() returns action, and W(v) stores md5 while W()
		/// returns fileId.
		/// </summary>
		public void C(string v) { bucketId = v; } public string v() { return bucketId; }
		public void p(string v) { contentType = v; } public string q() { return contentType; }
		public void U(long v) { uploadTime = v; } public long S() { return uploadTime; }
		public void b(string v) { fileId = v; } public string W() { return fileId; }
		public void x(string v) { action = v; } public string b() { return action; }
		public void W(string v) { md5 = v; } public string Md5() { return md5; }
		public void l(long v) { lastModified = v; } public long C() { return lastModified; }
		public void M(string v) { fileName = v; } public string T() { return fileName; }
		public void Y(string v) { sha1 = v; } public string H() { return sha1; }
		public void S(long v) { size = v; } public long I() { return size; }
	}

	/// <summary>A part of a B2 large file (its own name: PartInfo is the Glacier part).</summary>
	internal sealed class B2PartInfo {
		private string md5 = "", sha1 = "";
		private long size, uploadTime;
		private int partNumber;
		/// <summary>
		/// p is the only pair here that works on a single field (uploadTime); the others store
		/// through one name and read through another, such as g and W for size or H and b for
		/// partNumber.
		/// </summary>
		public void g(long v) { size = v; } public long W() { return size; }
		public void p(long v) { uploadTime = v; } public long p() { return uploadTime; }
		public void v(string v) { md5 = v; } public string U() { return md5; }
		public void H(int v) { partNumber = v; } public int b() { return partNumber; }
		public void S(string v) { sha1 = v; } public string x() { return sha1; }
	}

	/// <summary>An application key as listed.</summary>
	internal sealed class KeyInfo {
		private string bucketId = "", namePrefix = "", capabilities = "", keyId = "", keyName = "";
		private long expiration;
		public void n(string v) { bucketId = v; } public string b() { return bucketId; }
		public void D(string v) { namePrefix = v; } public string T() { return namePrefix; }
		/// <summary>
		/// r(v) stores the capabilities text, but r() returns the expiration; the key lister reads
		/// capabilities back through l().
		/// </summary>
		public void r(string v) { capabilities = v; } public string l() { return capabilities; }
		public void K(long v) { expiration = v; } public long r() { return expiration; }
		public void e(string v) { keyId = v; } public string v() { return keyId; }
		public void W(string v) { keyName = v; } public string I() { return keyName; }
	}

	/// <summary>A bucket as listed.</summary>
	internal sealed class BucketInfo {
		private string bucketId = "", bucketType = "", bucketName = "";
		private long revision;
		public void l(string v) { bucketId = v; } public string e() { return bucketId; }
		public void C(string v) { bucketType = v; } public string M() { return bucketType; }
		public void q(string v) { bucketName = v; } public string a() { return bucketName; }
		/// <summary>
		/// l() returns the revision, not the bucketId that l(v) stores; read bucketId through e().
		/// </summary>
		public void F(long v) { revision = v; } public long l() { return revision; }
	}

	/// <summary>A name/value of a B2 file's or bucket's info.</summary>
	internal sealed class FileInfoEntry {
		private string name = "", value = "";
		public void J(string v) { name = v; } public string g() { return name; }
		public void p(string v) { value = v; } public string v() { return value; }
	}
}
