using System;
using System.Security.Cryptography;
using System.Threading.Tasks;

// Shared contracts: the declarations and member signatures that the other
// parts call, taken from the callers in 001. Bodies that still throw are yet to be filled.
namespace CloudStorage {
	/// <summary>The HTTP component's base over the TCP client: form/upload state and the transfer events.</summary>
	internal abstract class FormUploader : ChatSession, ChatSession.IListener {
		/// <summary>The Range header value of the next request.</summary>
		protected internal TextBuffer2 RangeHeader = new TextBuffer2();
		/// <summary>LocalFile: the file that the response body is written to.</summary>
		protected internal string j = "";
		/// <summary>AttachedFile: the local file sent as the request body.</summary>
		protected internal string k = "";

		protected FormUploader(object owner, object parent) : base(owner, parent) {
		}

		/// <summary>Normalizes a request method name.</summary>
		public static string M(string method) { return method == null ? "" : method.Trim().ToUpperInvariant(); }

		/// <summary>True when the response body goes to a file or stream rather than to memory.</summary>
		public bool WritesResponseToTarget() { return j.Length > 0 || ResponseTarget != null; }
		/// <summary>LocalFile: the file that the response body is written to.</summary>
		public void a(object value) { j = value == null ? "" : value.ToString(); }
		/// <summary>The stream that the response body is written to (a caller's stream, or the LocalFile opened for it).</summary>
		public void SetResponseTarget(object value) { ResponseTarget = value as IAuthMethod; }
		protected internal IAuthMethod ResponseTarget;
		/// <summary>AttachedFile: the local file sent as the request body.</summary>
		public void SetAttachedFilePath(string value) { k = value ?? ""; }
		/// <summary>Sends text on the connection, in the component's charset; mode 1 protocol text, 2 body data.</summary>
		public Task p(string text, int mode) {
			byte[] data = awn.Encode(text ?? "");
			return J(data, 0, data.Length, mode);
		}

		/// <summary>The component's Reset action: back to the defaults.</summary>
		public virtual Task ExecuteBaseAsync() {
			ResetState();
			return Task.FromResult(0);
		}
		/// <summary>The last level of the transfer clients' config chain: the HTTP settings (G) and below.</summary>
		protected internal virtual Task<string> ExecuteBaseRequestAsync(CommandRequest request) { return G(request); }
		/// <summary>Interrupt: stops the running request and closes the connection.</summary>
		public virtual Task d() {
			Interrupt();
			return CloseAsync();
		}
		public virtual Task FireDoProgress(int streamId, string text) {
			FireLog(2, text, "Progress");
			return Task.FromResult(0);
		}
		public virtual void FireStartTransfer(int direction) {
			ICertificateHolder events = owner as ICertificateHolder;
			if (events != null) events.FireStartTransfer(direction);
		}
		public virtual void FireEndTransfer(int direction) {
			ICertificateHolder events = owner as ICertificateHolder;
			if (events != null) events.FireEndTransfer(direction);
		}
		public virtual void FireLog(int level, string message, string logType) {
			ICertificateHolder events = owner as ICertificateHolder;
			if (events != null) events.FireLog(level, message, logType);
		}
		/// <summary>The status line of a response (logged unless a subclass raises it as an event).</summary>
		public virtual void NotifyStatus(string httpVersion, int statusCode, string description) {
			FireLog(1, "HTTP/" + httpVersion + " " + statusCode + " " + description, "Status");
		}
		public virtual void NotifySetCookie(string name, string value, string expires, string domain, string path, bool secure) {
			FireLog(2, "Set-Cookie: " + name + "=" + value + "; expires=" + expires + "; domain=" + domain + "; path=" + path + (secure ? "; secure" : ""), "Info");
		}
		// The session's events reach the component itself first (HttpRequestSender reads its response from them);
		// what it does not take goes on to the owner when the owner listens.
		void ChatSession.IListener.n(int code, string description) { ListenerOf(owner)?.n(code, description); }
		void ChatSession.IListener.C(int code, string description) { ListenerOf(owner)?.C(code, description); }
		void ChatSession.IListener.u() { ListenerOf(owner)?.u(); }
		void ChatSession.IListener.q(byte[] data, bool endOfLine) { AsyncHelper.RunSync(OnDataInAsync(data, endOfLine)); }
		void ChatSession.IListener.Log(int level, string message, string logType) { FireLog(level, message, logType); }
		private ChatSession.IListener ListenerOf(object target) { return target == this ? null : target as ChatSession.IListener; }
		/// <summary>Data in (a line without its terminator in line mode).</summary>
		protected internal virtual Task OnDataInAsync(byte[] data, bool endOfLine) {
			ListenerOf(owner)?.q(data, endOfLine);
			return Task.FromResult(0);
		}

		/// <summary>A new request starts: an error kept from the last one is dropped.</summary>
		internal virtual void ResetCounters() { SetPendingError(null); }
		/// <summary>Clears the request's files, range and response target.</summary>
		public virtual void ResetState() {
			j = "";
			k = "";
			RangeHeader.Set("");
			ResponseTarget = null;
		}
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

	/// <summary>Dropbox list events (DropboxFolderLister hands them to its owner).</summary>
	internal interface IDropboxListing {
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FireResourceList(string id, string name, string path, int resourceType, string modifiedTime, long size, int flags, string revision, string hash, bool deleted);
		void FireSharedLinkList(string id, string name, string path, string url, int visibility, int access, string expires);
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

	/// <summary>The OAuth settings and tokens of a service client, handed to the public component.</summary>
	internal sealed class OAuthConfig {
		public string ClientId = "";
		public string ClientSecret = "";
		public string ServerAuthUrl = "";
		public string ServerTokenUrl = "";
		public string AuthorizationScope = "";
		public string ReturnUrl = "";
		public int GrantType;
		public int ClientProfile;
		public string AccessToken = "";
		public string RefreshToken = "";
		public long ExpiresIn;
		public bool AutomaticRefresh;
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
		public static MetadataEntry p(ObjectList2 headers, string name) {
			if (headers == null) return null;
			for (int i = 0; i < headers.Count; i++) {
				MetadataEntry header = headers[i] as MetadataEntry;
				if (header != null && string.Equals(header.GetName(), name, StringComparison.OrdinalIgnoreCase)) return header;
			}
			return null;
		}
		/// <summary>Adds the header lines of a block of text to a list.</summary>
		public static void Parse(ObjectList2 headers, string text) {
			HeaderParser2 lines = new HeaderParser2(text, "\r\n", false);
			lines.M(true);
			MetadataEntry header = null;
			while (lines.o()) {
				string line = lines.e();
				int colon = line.IndexOf(':');
				// A line that starts with white space, or has no colon, continues the previous
				// header's value; such lines before the first header are dropped.
				if (colon > 0 && line[0] != ' ' && line[0] != '\t') {
					header = new MetadataEntry(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim());
					headers.Add(header);
				} else if (header != null) {
					header.AppendValue(" " + line.Trim());
				}
			}
		}
		public static void v(ObjectList2 headers, string text) { Parse(headers, text); }

		private readonly HeaderParser2 lines = new HeaderParser2();

		public HeaderParser() {
		}

		public void Init(object source, string delimiter) { lines.C(source == null ? "" : source.ToString(), delimiter); }
		public void C(object source, string delimiter) { Init(source, delimiter); }
		public void C(bool skipEmpty) { SetSkipEmpty(skipEmpty); }
		public void SetSkipEmpty(bool skipEmpty) { lines.M(skipEmpty); }
		public bool MoveNext() { return lines.o(); }
		public bool q() { return MoveNext(); }
		public string GetCurrent() { return lines.e(); }
		public string p() { return GetCurrent(); }
	}

	/// <summary>One part of a Glacier multipart upload, as ListParts reports it. (CloudFileClient's B2 part
	/// record reads other members under the same letters, W() as a long: it gets its own type.)</summary>
	internal sealed class PartInfo {
		private string description = "";
		private string creationDate = "";
		private string uploadId = "";
		private string vaultArn = "";
		private string treeHash = "";
		private long size;
		private long start;

		public PartInfo() { }
		/// <summary>Archive description.</summary>
		public void SetDescription(object value) { description = value == null ? "" : value.ToString(); }
		public string GetDescription() { return description; }
		/// <summary>Creation date of the upload.</summary>
		public void SetCreationDate(object value) { creationDate = value == null ? "" : value.ToString(); }
		public string GetCreationDate() { return creationDate; }
		/// <summary>Multipart upload id.</summary>
		public void SetUploadId(object value) { uploadId = value == null ? "" : value.ToString(); }
		public string GetUploadId() { return uploadId; }
		/// <summary>Size of the part in bytes.</summary>
		public void SetSize(long value) { size = value; }
		public long GetSize() { return size; }
		/// <summary>First byte of the part in the archive.</summary>
		public void SetStart(long value) { start = value; }
		public long GetStart() { return start; }
		/// <summary>SHA-256 tree hash of the part, in hex.</summary>
		public void SetTreeHash(object value) { treeHash = value == null ? "" : value.ToString(); }
		public string GetTreeHash() { return treeHash; }
		/// <summary>ARN of the vault.</summary>
		public void SetVaultArn(object value) { vaultArn = value == null ? "" : value.ToString(); }
		public string GetVaultArn() { return vaultArn; }
	}

	/// <summary>Cipher and hash helpers of the transfer encryption (TransferBase).</summary>
	internal static class TransferCrypto {
		public static void SetMode(SymmetricAlgorithm algorithm, CipherMode mode) { algorithm.Mode = mode; }
		public static void SetPadding(SymmetricAlgorithm algorithm, PaddingMode padding) { algorithm.Padding = padding; }
		/// <summary>Sets the key from raw chars (one byte each).</summary>
		public static void SetKey(SymmetricAlgorithm algorithm, string key) { algorithm.Key = TextFormat.RawBytes(key); }
		public static int GetBlockSize(SymmetricAlgorithm algorithm) { return algorithm.BlockSize; }
		/// <summary>Sets the IV from raw chars (one byte each).</summary>
		public static void SetIV(SymmetricAlgorithm algorithm, string iv) { algorithm.IV = TextFormat.RawBytes(iv); }
		/// <summary>A hash algorithm by name; kind 1 the managed one, 2 the FIPS (CNG) one, 3 the platform's (CSP).</summary>
		public static HashAlgorithm CreateHash(string name, int kind) {
			switch ((name ?? "").Replace("-", "").ToLowerInvariant()) {
				case "md5": return kind == 2 ? new MD5Cng() : new MD5CryptoServiceProvider();
				case "sha1": return kind == 2 ? new SHA1Cng() : kind == 3 ? new SHA1CryptoServiceProvider() : new SHA1Managed();
				case "sha256": return kind == 2 ? new SHA256Cng() : kind == 3 ? new SHA256CryptoServiceProvider() : new SHA256Managed();
				case "sha384": return kind == 2 ? new SHA384Cng() : kind == 3 ? new SHA384CryptoServiceProvider() : new SHA384Managed();
				case "sha512": return kind == 2 ? new SHA512Cng() : kind == 3 ? new SHA512CryptoServiceProvider() : new SHA512Managed();
				default: throw new CryptographicException("Unsupported hash algorithm: " + name);
			}
		}
		/// <summary>A cipher by name; the ciphers that .NET does not carry are refused.</summary>
		public static SymmetricAlgorithm CreateCipher(string name) {
			switch ((name ?? "").ToLowerInvariant()) {
				case "aes": return Aes.Create();
				case "des": return DES.Create();
				case "rc2": return RC2.Create();
				case "3des": return TripleDES.Create();
				case "rijndael": return Rijndael.Create();
				default: throw new CryptographicException("Unsupported encryption algorithm: " + name);
			}
		}
		/// <summary>The digest of data (a string of raw chars or a byte array).</summary>
		public static byte[] ComputeHash(string algorithm, object data) {
			byte[] bytes = data as byte[] ?? TextFormat.RawBytes(data == null ? "" : data.ToString());
			using (HashAlgorithm hash = CreateHash(algorithm, 1)) return hash.ComputeHash(bytes);
		}
		public static int GetKeySize(SymmetricAlgorithm algorithm) { return algorithm.KeySize; }
		/// <summary>PBKDF2 with the named HMAC: length bytes from the password (raw chars or bytes) and salt.</summary>
		public static byte[] DeriveKey(int iterations, string prf, object password, byte[] salt, int length) {
			byte[] secret = password as byte[] ?? TextFormat.RawBytes(password == null ? "" : password.ToString());
			HashAlgorithmName hashName;
			switch ((prf ?? "").ToUpperInvariant()) {
				case "HMACSHA1": hashName = HashAlgorithmName.SHA1; break;
				case "HMACSHA384": hashName = HashAlgorithmName.SHA384; break;
				case "HMACSHA512": hashName = HashAlgorithmName.SHA512; break;
				default: hashName = HashAlgorithmName.SHA256; break;
			}
			using (Rfc2898DeriveBytes kdf = new Rfc2898DeriveBytes(secret, salt, iterations, hashName)) return kdf.GetBytes(length);
		}
	}
}
