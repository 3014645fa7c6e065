using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// BucketClient's second names for the B2Api calls and settings it uses: the bucket list
	/// (l, pV), a file's versions deleted (r), a download by name (p), a listing's delimiter (e), prefix (g) and
	/// cursor (U, o, ph), the file list (K) and its pages (pA names, pI unfinished large files), a bucket created (t)
	/// or deleted (pO), an upload (H), an unfinished large file cancelled (pq), a file version deleted (pe), and
	/// whether a file is there (F).
	/// </summary>
	internal sealed partial class BucketClient {
		private ObjectList2 l() { return GetBuckets(); }
		private Task pV() { return RunListBucketsAsync(); }
		private Task r(string bucketId, string fileName) { return RunDeleteAllFileVersionsAsync(bucketId, fileName); }
		private new Task p(string bucketName, string fileName) { return RunDownloadFileByNameAsync(bucketName, fileName); }
		private new void e(string value) { delimiter.Set(value); }
		private new void g(string value) { prefix.Set(value); }
		private new void U(string value) { nameCursor.Set(value); }
		private new string o() { return nameCursor.GetText(); }
		private string ph() { return nameCursor.GetText(); }
		private ObjectList2 K() { return GetFiles(); }
		private Task pA(string bucketId) { return RunListNamesAsync(bucketId); }
		private Task pI(string bucketId) { return RunListUnfinishedFilesAsync(bucketId); }
		private new Task<string> t(string bucketName, string bucketType) { return RunCreateBucketAsync(bucketName, bucketType); }
		private Task<string> H(string bucketId, string fileName) { return RunUploadFileAsync(bucketId, fileName); }
		private Task pq(string fileId) { return RunCancelLargeFileAsync(fileId); }
		private Task pe(string fileId) { return DeleteFileVersion(fileId); }
		private Task pO(string bucketId) { return RunDeleteBucketAsync(bucketId); }
		private Task<bool> F(string bucketName, string fileName) { return RunFileExistsAsync(bucketName, fileName); }
	}
}
