using System;
using System.Security.Cryptography;
using System.Threading.Tasks;

// Shared contracts of part AH (issue 17): the declarations and member signatures that the other
// parts call, taken from the callers in 001. Bodies that still throw are filled by part AH.
namespace CloudStorage {
	/// <summary>The HTTP component's base over the TCP client: form/upload state and the transfer events.</summary>
	internal abstract class FormUploader : ChatSession {
		/// <summary>The Range header value of the next request.</summary>
		protected internal TextBuffer2 RangeHeader = new TextBuffer2();
		/// <summary>Post data of the request.</summary>
		protected internal string j = "";
		/// <summary>Local file to upload as the request body.</summary>
		protected internal string k = "";

		protected FormUploader(object owner, object parent) : base(owner, parent) {
		}

		/// <summary>Normalizes a request method name.</summary>
		public static string M(string method) { throw new NotImplementedException(); } // body: part AH (issue 17)

		/// <summary>True when the request has a body (post data or upload file).</summary>
		public bool n() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void a(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void r(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Sets the target of the request.</summary>
		public void U(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Sends text on the connection.</summary>
		public Task p(string text, int mode) { throw new NotImplementedException(); } // body: part AH (issue 17)

		public virtual Task ExecuteBaseAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ExecuteBaseRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task d() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task FireDoProgress(int streamId, string text) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void FireStartTransfer(int direction) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void FireEndTransfer(int direction) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void FireLog(int level, string message, string logType) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void NotifyStatus(string httpVersion, int statusCode, string description) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void NotifySetCookie(string name, string value, string expires, string domain, string path, bool secure) { throw new NotImplementedException(); } // body: part AH (issue 17)
		internal virtual void ResetCounters() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void ResetState() { throw new NotImplementedException(); } // body: part AH (issue 17)
	}

	/// <summary>Receives the transfer events of an async client (the public component or an event sink).</summary>
	internal interface ICertificateHolder {
		void FireEndTransfer(int direction);
		void FireError(int errorCode, string description);
		void FireHeader(string field, string value);
		void FireLog(int logLevel, string message, string logType);
		void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone);
		void FireStartTransfer(int direction);
		void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
	}

	/// <summary>B2 list events.</summary>
	internal interface IUploadSource {
		void FireAppKeyList(string keyId, string keyName, string capabilities, string bucketId, string namePrefix, long expirationTime);
		void FireBucketList(string bucketId, string bucketName, string bucketType, long revision);
		void FireFileList(string fileId, string fileName, string contentType, long contentLength, string action, long uploadTimestamp, long srcLastModified, string contentSha1, string fileInfo);
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireMetadataList(string fileId, string fileName, string name, string value);
		void FirePartList(int partNumber, string fileId, long contentLength, long uploadTimestamp, string contentSha1);
	}

	/// <summary>Google Drive list events.</summary>
	internal interface IDriveFileOperations {
		void FireChangeList(string changeType, string time, bool removed, string resourceId, int kind);
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FirePermissionList(string id, int role, int type, string email, string domain, bool allowDiscovery);
		void FireResourceList(string id, string name, string mimeType, string parentIds, int type, string createdTime, string modifiedTime, string description, long size, bool starred);
		void FireSharedDriveList(string id, string name, string createdTime, bool hidden, int colorRgb, int capabilities);
	}

	/// <summary>OneDrive list events.</summary>
	internal interface IRemoteItem {
		void FireDriveList(string id, string name, string owner, int type, string quotaState, string description);
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireResourceList(string id, string name, string path, string parentId, int type, string createdTime, string modifiedTime, long size, string eTag, bool deleted);
	}

	/// <summary>Dropbox list events (no member is called through the interface itself).</summary>
	internal interface IDropboxListing {
	}

	/// <summary>ShareFile list events.</summary>
	internal interface IItemOperations {
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireItemList(string id, string name, string type, string parentId, string description, int kind, string createdTime, string modifiedTime, string creator, string hash, long size);
		void FireLinkList(string id, string uri, string title, int accessLevel, int maxDownloads, string expirationDate, string message, bool notifyOnUse, int downloadCount, int useCount, bool requireLogin);
		void FirePermissionList(string itemId, string userId, bool canView, bool canDownload, bool canUpload, bool canDelete, bool canManagePermissions, bool notifyOnUpload, bool notifyOnDownload, bool isOwner);
		void FireUserList(string id, string email, string firstName, string lastName, string company, string phone);
	}

	/// <summary>Azure Blob list events.</summary>
	internal interface IStorageComponent {
		void FireBlobList(string name, string snapshot, int blobType, string contentType, long contentLength, string lastModified, string eTag, string leaseState, string tier, bool deleted, bool isCurrentVersion, int leaseStatus);
		void FireBlockList(string id, int size, int type);
		void FireContainerList(string name, string lastModified, string eTag, bool locked, int leaseState);
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireMetadataList(string container, string blob, string snapshot, string name, string value);
		void FirePrefixList(string prefix);
	}

	/// <summary>Azure File list events.</summary>
	internal interface IFileEvents {
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireResourceList(string name, string path, string lastModified, int type, string eTag, long size, string parentPath);
		void FireShareList(string name, string lastModified, string eTag, int quota);
	}

	/// <summary>HDFS list events.</summary>
	internal interface IFileSystemListener {
		void FireResourceList(string name, string path, int type, long size, long accessTime, long modificationTime, string owner, string group, string permission, int replication);
	}

	/// <summary>The OAuth result handed to the public component (members: part AH).</summary>
	internal sealed class OAuthConfig {
	}

	/// <summary>Splits text into parts at a delimiter (header lines, value lists).</summary>
	internal sealed class HeaderParser2 {
		private string text = "";
		private string delimiter = "";
		private bool anyChar;
		private bool skipEmpty;
		private int position;
		private string current = "";

		public HeaderParser2() {
		}

		public HeaderParser2(string text, string delimiter, bool anyChar) {
			this.anyChar = anyChar;
			C(text, delimiter);
		}

		/// <summary>Starts over on new text.</summary>
		public void C(string text, string delimiter) {
			this.text = text ?? "";
			this.delimiter = delimiter ?? "";
			position = 0;
			current = "";
		}

		/// <summary>Skip empty parts.</summary>
		public void M(bool skipEmpty) {
			this.skipEmpty = skipEmpty;
		}

		/// <summary>Moves to the next part; false at the end.</summary>
		public bool o() {
			while (position <= text.Length) {
				int end;
				int next;
				if (delimiter.Length == 0) {
					end = -1;
				} else if (anyChar) {
					end = text.IndexOfAny(delimiter.ToCharArray(), position);
				} else {
					end = text.IndexOf(delimiter, position, StringComparison.Ordinal);
				}
				if (end < 0) {
					end = text.Length;
					next = text.Length + 1;
				} else {
					next = end + (anyChar ? 1 : delimiter.Length);
				}
				current = text.Substring(position, end - position);
				position = next;
				if (skipEmpty && current.Length == 0) continue;
				return true;
			}
			current = "";
			return false;
		}

		/// <summary>The current part.</summary>
		public string e() {
			return current;
		}
	}

	/// <summary>Header lines: "Name: value" splitting (static) and a line reader (instance).</summary>
	internal sealed class HeaderParser {
		/// <summary>The name of a header line (text before the colon).</summary>
		public static string GetName(string line) {
			if (line == null) return "";
			int colon = line.IndexOf(':');
			return (colon < 0 ? line : line.Substring(0, colon)).Trim();
		}

		/// <summary>The value of a header line (text after the colon).</summary>
		public static string GetValue(string line) {
			if (line == null) return "";
			int colon = line.IndexOf(':');
			return colon < 0 ? "" : line.Substring(colon + 1).Trim();
		}

		public static string q(string line) { return GetName(line); }
		public static string I(string line) { return GetValue(line); }
		/// <summary>Finds a header by name in a list of headers.</summary>
		public static MetadataEntry p(ObjectList2 headers, string name) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Adds the header lines of a block of text to a list.</summary>
		public static void Parse(ObjectList2 headers, string text) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public static void v(ObjectList2 headers, string text) { Parse(headers, text); }

		public HeaderParser() {
		}

		public void Init(object source, string delimiter) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void C(object source, string delimiter) { Init(source, delimiter); }
		public void C(bool skipEmpty) { SetSkipEmpty(skipEmpty); }
		public void SetSkipEmpty(bool skipEmpty) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool MoveNext() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool q() { return MoveNext(); }
		public string GetCurrent() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string p() { return GetCurrent(); }
	}

	/// <summary>One part of a multipart upload (Glacier, B2 sync).</summary>
	internal sealed class PartInfo {
		public PartInfo() { }
		public string b() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void b(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void C(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void g(long value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void H(int value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public int I() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public long l() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void l(long value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string p() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void p(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void S(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string T() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string U() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void U(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string v() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void v(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public long W() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void W(long value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string x() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void x(object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public long Y() { throw new NotImplementedException(); } // body: part AH (issue 17)
	}

	/// <summary>Cipher and hash helpers of the transfer encryption (TransferBase).</summary>
	internal static class Aj {
		public static void f(SymmetricAlgorithm algorithm, CipherMode mode) { algorithm.Mode = mode; }
		public static void R(SymmetricAlgorithm algorithm, PaddingMode padding) { algorithm.Padding = padding; }
		public static void H(SymmetricAlgorithm algorithm, string key) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public static int H(SymmetricAlgorithm algorithm) { return algorithm.BlockSize; }
		public static void M(SymmetricAlgorithm algorithm, string iv) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public static HashAlgorithm p(string name, int size) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public static SymmetricAlgorithm T(string name) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public static byte[] T(string text, object encoding) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public static int v(SymmetricAlgorithm algorithm) { return algorithm.KeySize; }
		public static byte[] Y(int iterations, string password, object salt, byte[] data, int length) { throw new NotImplementedException(); } // body: part AH (issue 17)
	}
}
