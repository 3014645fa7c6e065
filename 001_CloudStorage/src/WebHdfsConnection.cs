/*
 * Issues WebHDFS REST operations against a base URL. Each public operation builds a URL with
 * BuildUrl, queues the op and its other parameters, sends the request, and then reads the JSON
 * reply as a boolean result, a content summary or a list of file statuses. Parsed statuses are
 * stored in fileStatuses and reported one by one to an owner that implements IResourceListener.
 * Uploads take two requests: the name node is first asked for a data node location, and the body
 * is then sent there, with the redirected flag telling BuildRequestUrl to send that location
 * unchanged. Changing the user name, password, delegation token or mechanism reapplies the
 * authentication scheme.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
namespace CloudStorage {
	internal class WebHdfsConnection : TreeNodeBase, IResourceListener, IBlobSettings, IBlobEvents {
		/// <summary>
		/// Ranges from 0 to 5. ApplyAuthMechanism maps 0 and 1 to scheme 3, 2 to 0, 3 to 4, 4 to 5,
		/// and 5 to 6 together with the delegation token. Only mechanism 1 adds user.name to the
		/// query.
		/// </summary>
		private int authMechanism; // AuthMechanism.
		/// <summary>
		/// A value of -1 means OPEN is sent without a length parameter.
		/// </summary>
		private long readLength; // Length.
		private bool recursiveDelete; // RecursiveDelete.
		/// <summary>
		/// True only from the point UploadFile has the data node location until EndWrite runs.
		/// While it is set, BuildRequestUrl adds no parameters.
		/// </summary>
		private bool redirected;
		private ContentSummary2 contentSummary = new ContentSummary2(); // GetContentSummary results
		/// <summary>
		/// Pairs recorded by AppendPath. BuildRequestUrl adds all of them to every request that is
		/// not redirected.
		/// </summary>
		private ObjectList customParams = new ObjectList();
		/// <summary>
		/// Filled by ListStatus and GetFileStatus, and cleared before each of them. It also serves
		/// as the cache that LookupFileStatus searches before asking the server.
		/// </summary>
		private ObjectList fileStatuses = new ObjectList(); // ListStatus results
		private TextBuffer createPermission = new TextBuffer(); // CreatePermission.
		private TextBuffer delegationToken = new TextBuffer();
		private TextBuffer password = new TextBuffer();
		private TextBuffer baseUrl = new TextBuffer();
		private TextBuffer userName = new TextBuffer();
		private ByteBuffer fileData = new ByteBuffer();
		private IResourceListener listener = null;
		#region Constructors
		public WebHdfsConnection(object owner, object context) : base(owner, context) {
			if (owner is IResourceListener) listener = (IResourceListener)owner;
			this.InitializeState();
		}
		#endregion
		#region Private Methods
		/// <summary>
		/// Shared by the constructor and ResetRequest. It leaves mechanism 0 with scheme 3,
		/// readLength at -1 and recursive delete on, and empties every buffer and list. The field
		/// is written directly, so ApplyAuthMechanism does not run here.
		/// </summary>
		private void InitializeState() {
			redirected = false;
			authMechanism = 0;
			readLength = -1L;
			recursiveDelete = true;
			SetAuthScheme(3);
			this.createPermission.Clear();
			contentSummary.Reset(); // GetContentSummary results
			delegationToken.Clear();
			password.Clear();
			baseUrl.Clear();
			this.userName.Clear();
			fileData.Clear();
			customParams.Clear();
			fileStatuses.Clear();
		}
		#endregion
		#region Properties
		public string ChildNodes() { return delegationToken.GetText(); }
		/// <summary>
		/// The comparison ignores case, so a token that differs only in letter case is not stored
		/// and does not reapply authentication; SetPassword and SetUserName behave the same way.
		/// </summary>
		public void SetDelegationToken(string value) {
			if (!delegationToken.EqualsIgnoreCase(value)) {
				delegationToken.Set(value);
				ApplyAuthMechanism();
			}
		}
		public override int GetAuthMechanism() { return authMechanism; }
		public void SetAuthMechanism(int value) {
			if (value < 0 || value > 5) throw new ServiceException(202, "AuthMechanism must be set to 0, 1, 2, 3, 4, or 5.");
			if (authMechanism != value) {
				authMechanism = value;
				ApplyAuthMechanism();
			}
		}
		public ContentSummary2 NodePath() { return contentSummary; }
		public string ChildCount() { return password.GetText(); }
		public void SetPassword(string value) {
			if (!password.EqualsIgnoreCase(value)) {
				password.Set(value);
				ApplyAuthMechanism();
			}
		}
		public ObjectList GetExtraParameters() { return customParams; }
		public long GetReadLength() { return readLength; }
		public void SetReadLength(long value) { readLength = value; }
		public byte[] ElementName() { return fileData.ToArray(); }
		public void SetWriteBuffer(byte[] value) {
			fileData.Set(value);
		}
		public ObjectList GetFileStatuses() { return fileStatuses; }
		public string SubTree() { return baseUrl.GetText(); }
		/// <summary>
		/// One trailing slash is dropped because BuildUrl always inserts a slash before the path;
		/// for example, ".../webhdfs/v1/" becomes ".../webhdfs/v1".
		/// </summary>
		public void SetBasePath(string value) {
			baseUrl.Set(value);
			if (baseUrl.Length() > 0) {
				if (baseUrl.EndsWith("/")) {
					baseUrl.KeepRange(0, baseUrl.Length() - 1);
				}
				if (!baseUrl.Contains("")) baseUrl.Append(""); // Remove any query-string.
			}
		}
		public string GetUserName() { return this.userName.GetText(); }

		public void SetUserName(string value) {
			if (!this.userName.EqualsIgnoreCase(value)) {
				this.userName.Set(value);
				ApplyAuthMechanism();
			}
		}
		#endregion
		#region Methods
		public override void ResetRequest() {
			base.ResetRequest();
			this.InitializeState();
		}
		/// <summary>
		/// Three names are handled here and all others go to the base class. Setting
		/// CreatePermission or RecursiveDelete falls through to return "". HomeDir is read-only and
		/// sends a GETHOMEDIRECTORY request on each read, while a set on HomeDir is passed to the
		/// base class.
		/// </summary>
		protected override internal string GetOrSetProperty(ConfigLine line) {
			if (line.Is("CreatePermission")) {
				if (line.IsGet()) return this.createPermission.GetText();
				this.createPermission.Set(line.GetValue());
			}
			else if (line.Is("HomeDir") && line.IsGet()) {
				this.GetHomeDirectory(scratchText);
				return scratchText.GetText();
			}
			else if (line.Is("RecursiveDelete")) {
				if (line.IsGet()) return recursiveDelete ? "True" : "False";
				recursiveDelete = line.BoolValue();
			}
			else {
				return base.GetOrSetProperty(line);
			}
			return "";
		}
		/// <summary>
		/// Records the pair in customParams so that BuildRequestUrl adds it to each later request
		/// that is not redirected.
		/// </summary>
		public void AppendPath(string name, string value) {
			this.SetNameValue(customParams, name, value, false);
		}
		/// <summary>
		/// Unlike CreateFile, the path is not normalized and no encryption temp file is allowed.
		/// </summary>
		public void Append(string filePath) {
			this.RequireValue(filePath, "FilePath must be specified when calling this method.", true);
			UploadFile(filePath, true, false);
		}
		/// <summary>
		/// The recursive parameter is always sent. It comes from the RecursiveDelete setting, which
		/// starts as true.
		/// </summary>
		public void Delete(string path) {
			this.RequireValue(path, "Path must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer();
			BuildUrl("DELETE", path, url);
			AddParam("recursive", recursiveDelete ? "true" : "false");
			SendTextRequest(url.GetText(), 6, ""); // DELETE
		}
		/// <summary>
		/// The folder check reuses a status from the last listing when one has the same path, so no
		/// extra request is made in that case.
		/// </summary>
		public void OpenFile(string filePath) {
			this.RequireValue(filePath, "FilePath must be specified when calling this method.", true);

			// First, verify they're not attempting to download a folder:
			FileStatus2 status = new FileStatus2(); // resource for given filePath
			LookupFileStatus(filePath, status);
			if (status.GetFileType() == 1) throw new ServiceException(607, "The specified resource is a folder and cannot be downloaded");

			ReadFile(filePath);
		}
		/// <summary>
		/// Only the codes 1, 2, 5 and 6 are accepted, which the other calls in this class mark as
		/// GET, POST, PUT and DELETE. The response body is read and passed to OnResponseText only
		/// when the reply is JSON.
		/// </summary>
		public void InvokeOperation(string httpMethod, string path, string op) {
			RequireValue(op, "Op must be specified when calling this method.");
			int method = GetMethodCode(httpMethod, 1);
			if (method != 1 && method != 2 && method != 5 && method != 6) throw new ServiceException(202, "HttpMethod must be GET, POST, PUT, or DELETE.");
			TextBuffer url = new TextBuffer();
			BuildUrl(op, path, url);
			SendTextRequest(url.GetText(), method, "");
			if (base.IsJsonContent()) {
				TextBuffer response = new TextBuffer();
				ReadBodyText(response);
				OnResponseText(response);
			}
		}
		/// <summary>
		/// Sends GETCONTENTSUMMARY. The summary is reset only after SendTextRequest returns, so if
		/// that call throws, the previous results stay.
		/// </summary>
		public void PathExists(string path) {
			TextBuffer url = new TextBuffer();
			BuildUrl("GETCONTENTSUMMARY", path, url);
			SendTextRequest(url.GetText(), 1, ""); // GET
			contentSummary.Reset(); // Reset ContentSummary results.
			ParseContentSummary(contentSummary);
		}
		/// <summary>
		/// Always asks the server. The cache is replaced with this single entry, which is also
		/// reported to the listener.
		/// </summary>
		public void GetFileStatus(string path) {
			fileStatuses.Clear();
			FileStatus2 status = new FileStatus2();
			FetchFileStatus(path, status);
			fileStatuses.Add(status);
			FireResourceList(status.GetPathSuffix(), status.GetPath(), status.GetFileType(), status.GetModificationTime(), status.GetAccessTime(), status.GetLength(), status.GetPermission(), status.GetOwner(), status.GetGroup(), status.GetReplication());
		}
		/// <summary>
		/// Both paths get a leading slash if they lack one, and the sources are split on commas
		/// before being joined back into the sources parameter.
		/// </summary>
		public void Concat(string targetPath, string sourcePaths) {
			this.RequireValue(targetPath, "TargetFilePath must be specified when calling this method", true);
			this.RequireValue(sourcePaths, "SourceFilePaths must be specified when calling this method", true);
			TextBuffer target = new TextBuffer();
			StringList sources = new StringList();
			if (CompareStart("/", targetPath, 1) != 0) {
				target.Append('/');
			}
			target.Append(targetPath);
			SplitText(sourcePaths, ",", sources, true, false, true);
			// Throws when the split leaves no entries.
			if (sources.GetCount() == 0) throw new ServiceException(202, "Invalid SourceFilePaths value; must contain at least one non-empty path.");
			for (int i = 0; i < sources.GetCount(); i++) {
				if (CompareStart("/", sources.Get(i), 1) != 0) {
					scratchText.Set("/");
					scratchText.Append(sources.Get(i));
					sources.Insert(i, scratchText.GetText());
				}
			}
			T(sources, ",", scratchText);
			TextBuffer url;
			url = new TextBuffer();
			BuildUrl("CONCAT", target.GetText(), url);
			AddParam("sources", scratchText.GetText());
			SendTextRequest(url.GetText(), 2, ""); // POST
		}
		/// <summary>
		/// The cache is cleared only after the request returns. ParseFileStatuses then refills it
		/// and reports each entry to the listener.
		/// </summary>
		public void ListStatus(string path) {
			TextBuffer url = new TextBuffer();
			BuildUrl("LISTSTATUS", path, url);
			SendTextRequest(url.GetText(), 1, ""); // GET
			fileStatuses.Clear();
			ParseFileStatuses(path);
		}
		/// <summary>
		/// Returns the normalized path, with a leading slash and no trailing slash. scratchText is
		/// an inherited buffer, so its text is returned before any other call can reuse it.
		/// </summary>
		public string CreateDirectory(string dirPath) {
			this.RequireValue(dirPath, "NewDirPath must be specified when calling this method.", true);
			NormalizePath(dirPath, scratchText);
			TextBuffer url = new TextBuffer();
			BuildUrl("MKDIRS", scratchText.GetText(), url);
			AddParamIfSet("permission", this.createPermission.GetText());
			SendTextRequest(url.GetText(), 5, ""); // PUT
			// Throws 600 when the server answers false.
			CheckBooleanResult();
			return scratchText.GetText();
		}
		public void Rename(string fromPath, string toPath) {
			this.RequireValue(fromPath, "FromPath must be specified when calling this method.", true);
			this.RequireValue(toPath, "ToPath must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer();
			BuildUrl("RENAME", fromPath, url);
			AddParam("destination", toPath);
			SendTextRequest(url.GetText(), 5, ""); // PUT
			CheckBooleanResult();
		}
		/// <summary>
		/// Zero passes the range check but sends no replication parameter.
		/// </summary>
		public void SetReplication(string filePath, int replication) {
			this.RequireValue(filePath, "FilePath must be specified when calling this method.", true);
			if (replication < 0 || replication > 32767) throw new ServiceException(202, "Replication must be a value in the range 0-32767 (inclusive).");
			TextBuffer url = new TextBuffer();
			BuildUrl("SETREPLICATION", filePath, url);
			if (replication > 0) {
				AddParamInt("replication", replication);
			}
			SendTextRequest(url.GetText(), 5, ""); // PUT
			CheckBooleanResult();
		}
		/// <summary>
		/// Returns without sending a request when both owner and group are empty.
		/// </summary>
		public void SetOwner(string path, string owner, string group) {
			this.RequireValue(path, "Path must be specified when calling this method.", true);
			if (GetLength(owner) == 0 && GetLength(group) == 0) return; // no change
			TextBuffer url = new TextBuffer();
			BuildUrl("SETOWNER", path, url);
			AddParamIfSet("owner", owner);
			AddParamIfSet("group", group);
			SendTextRequest(url.GetText(), 5, ""); // PUT
		}
		public void SetPermission(string path, string permission) {
			this.RequireValue(path, "Path must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer();
			BuildUrl("SETPERMISSION", path, url);
			AddParamIfSet("permission", permission);
			SendTextRequest(url.GetText(), 5, ""); // PUT
		}
		/// <summary>
		/// A negative time means "leave unchanged": that value is not sent, and when both are
		/// negative no request is made. For example, SetTimes(p, 1000, -1) sends only
		/// modificationtime=1000.
		/// </summary>
		public void SetTimes(string path, long modificationTime, long accessTime) {
			this.RequireValue(path, "Path must be specified when calling this method.", true);
			if (modificationTime < 0L && accessTime < 0L) return; // No change.
			TextBuffer url = new TextBuffer();
			BuildUrl("SETTIMES", path, url);
			if (modificationTime >= 0L) {
				AddParamLong("modificationtime", modificationTime);
			}
			if (accessTime >= 0L) {
				AddParamLong("accesstime", accessTime);
			}
			SendTextRequest(url.GetText(), 5, ""); // PUT
		}
		/// <summary>
		/// Unlike Rename or CreateDirectory, a false answer is returned rather than thrown.
		/// </summary>
		public bool Truncate(string filePath, long newSize) {
			this.RequireValue(filePath, "FilePath must be specified when calling this method.", true);
			if (newSize < 0L) throw new ServiceException(202, "NewSize must be greater than or equal to 0.");
			TextBuffer url = new TextBuffer();
			BuildUrl("TRUNCATE", filePath, url);
			AddParamLong("newlength", newSize);
			SendTextRequest(url.GetText(), 2, ""); // POST
			this.SetPath("/json/boolean");
			return IsTrue();
		}
		/// <summary>
		/// Normalizes the path, allows the encryption temp file, and returns the normalized path.
		/// </summary>
		public string CreateFile(string filePath) {
			this.RequireValue(filePath, "NewFilePath must be specified when calling this method.", true);
			NormalizePath(filePath, scratchText);
			UploadFile(scratchText.GetText(), false, true);
			return scratchText.GetText();
		}
		/// <summary>
		/// Builds the base URL, a slash if the path lacks one, and the URL-encoded path, then turns
		/// each encoded "%2F" back into "/" so separators survive; "dir/x" gives base + "/dir/x".
		/// The op is queued as a pending parameter, which BuildRequestUrl appends when the request
		/// is sent.
		/// </summary>
		private void BuildUrl(string op, string path, TextBuffer url) {
			TextBuffer encodedPath = new TextBuffer();
			encodedPath.Set(path);
			url.Set(baseUrl.GetText());
			if (CompareStart("/", path, 1) != 0) url.Append('/');
			url.AppendUrlEncoded(encodedPath.GetText());
			url.Replace("%2F", "/");
			AddParam("op", op);
		}
		/// <summary>
		/// Adds a leading slash when it is missing and drops one trailing slash unless the result
		/// is just "/". For example, "a/b/" becomes "/a/b", and "/" stays "/".
		/// </summary>
		private void NormalizePath(string path, TextBuffer result) {
			result.Clear();
			if (CompareStart("/", path, 1) != 0) {
				result.Append('/');
			}
			result.Append(path);
			if (result.Length() > 1 && result.EndsWith("/")) {
				result.KeepRange(0, result.Length() - 1);
			}
		}
		/// <summary>
		/// An offset is added only when it is positive, and a length only when readLength is not
		/// -1. Redirects are followed here instead of going through GetWriteLocation. EndDownload
		/// runs even if the request throws, but the body is stored in fileData only after the
		/// request succeeds.
		/// </summary>
		private void ReadFile(string filePath) {
			try {
				TextBuffer url = new TextBuffer();
				BuildUrl("OPEN", filePath, url);
				SetDownloadMode(true);
				if (transferOffset > 0L) AddParamLong("offset", transferOffset);
				if (readLength > -1L) AddParamLong("length", readLength);
				SetFollowRedirects(true);
				SetResponseMode(1);
				this.SendTextRequest(url.GetText(), 1, "", false); // GET
			}
			finally {
				this.EndDownload();
			}
			this.StoreResponseBody(fileData, true);
		}
		/// <summary>
		/// Returns the first cached status whose path compares equal to the given one, or null.
		/// </summary>
		private FileStatus2 FindCachedStatus(string path) {
			for (int i = 0; i < fileStatuses.Count; i++) {
				FileStatus2 status = (FileStatus2) fileStatuses[i];
				if (Compare(path, status.GetPath()) == 0) return status;
			}
			return null;
		}
		private void LookupFileStatus(string path, FileStatus2 status) {
			FileStatus2 cached = FindCachedStatus(path);
			if (cached != null) {
				status.CopyFrom(cached);
			}
			else {
				FetchFileStatus(path, status);
			}
		}
		/// <summary>
		/// Reads the /json/Path node of the reply into result.
		/// </summary>
		private void GetHomeDirectory(TextBuffer result) {
			TextBuffer url = new TextBuffer();
			BuildUrl("GETHOMEDIRECTORY", "", url);
			SendTextRequest(url.GetText(), 1, ""); // GET
			this.SetPath("/json/Path");
			result.Set(NodeText());
		}
		/// <summary>
		/// The stored path is the normalized request path. The suffix is overwritten with the text
		/// after the last slash; "/a/b" gives "b". For "/" the suffix is left as parsed.
		/// </summary>
		protected internal void FetchFileStatus(string path, FileStatus2 status) {
			TextBuffer normalized = new TextBuffer();
			TextBuffer url = new TextBuffer();
			NormalizePath(path, normalized);
			BuildUrl("GETFILESTATUS", normalized.GetText(), url);
			SendTextRequest(url.GetText(), 1, ""); // GET
			this.ParseFileStatus("/json/FileStatus", status);
			status.SetPath(normalized.GetText());
			int slash;
			if (normalized.Length() > 1 && (slash = normalized.LastIndexOf('/')) > -1) {
				normalized.RemoveStart(slash + 1);
				status.SetPathSuffix(normalized.GetText());
			}
		}
		/// <summary>
		/// A field is read only when its node exists, so missing fields keep their Reset defaults.
		/// Each typeQuota child, counted from 1, gives its own text as the type name and quota and
		/// consumed from its subnodes, which are appended in child order.
		/// </summary>
		private void ParseContentSummary(ContentSummary2 summary) {
			if (base.PathExists("/json/ContentSummary/directoryCount")) {
				summary.SetDirectoryCount(ReadLong());
			}
			if (base.PathExists("/json/ContentSummary/fileCount")) {
				summary.SetFileCount(ReadLong());
			}
			if (base.PathExists("/json/ContentSummary/quota")) {
				summary.SetQuota(ReadLong());
			}
			if (base.PathExists("/json/ContentSummary/length")) {
				summary.SetLength(ReadLong());
			}
			if (base.PathExists("/json/ContentSummary/spaceQuota")) {
				summary.SetSpaceQuota(ReadLong());
			}
			if (base.PathExists("/json/ContentSummary/spaceConsumed")) {
				summary.SetSpaceConsumed(ReadLong());
			}
			if (base.PathExists("/json/ContentSummary/typeQuota")) {
				int count = base.ChildCount();
				for (int i = 1; i <= count; i++) {
					TextBuffer typeName = new TextBuffer();
					this.AppendIndex("/json/ContentSummary/typeQuota", i);
					typeName.Set(NodeText());
					AppendIndexed("/json/ContentSummary/typeQuota", i, "/quota");
					long quota = ReadLong();
					AppendIndexed("/json/ContentSummary/typeQuota", i, "/consumed");
					long consumed = ReadLong();
					summary.AddTypeQuota(quota, typeName.GetText(), consumed);
				}
			}
		}
		/// <summary>
		/// The prefix always has a leading and a trailing slash; "data" becomes "/data/". Each
		/// entry's path is therefore the prefix plus its pathSuffix. Entries are addressed by a
		/// 1-based index.
		/// </summary>
		private void ParseFileStatuses(string path) {
			TextBuffer prefix = new TextBuffer();
			if (CompareStart("/", path, 1) != 0) {
				prefix.Append('/');
			}
			prefix.Append(path);
			if (!prefix.EndsWith("/")) {
				prefix.Append('/');
			}
			TextBuffer node = new TextBuffer();
			this.SetPath("/json/FileStatuses/FileStatus");
			int count = base.ChildCount();
			for (int i = 1; i <= count; i++) {
				FileStatus2 status = new FileStatus2();
				node.Format("/json/FileStatuses/FileStatus/[%d]", new object[] {
					i
				});
				this.ParseFileStatus(node.GetText(), status);
				status.ApplyPathSuffix(prefix.GetText());
				fileStatuses.Add(status);
				FireResourceList(status.GetPathSuffix(), status.GetPath(), status.GetFileType(), status.GetModificationTime(), status.GetAccessTime(), status.GetLength(), status.GetPermission(), status.GetOwner(), status.GetGroup(), status.GetReplication());
			}
		}
		/// <summary>
		/// Fields missing from the node keep their current values, which is why callers pass a
		/// fresh instance. When the type node is missing, the file type is left unchanged.
		/// </summary>
		private void ParseFileStatus(string node, FileStatus2 status) {
			if (this.PathExistsWithSuffix(node, "/accessTime")) {
				status.SetAccessTime(ReadLong());
			}
			if (this.PathExistsWithSuffix(node, "/blockSize")) {
				status.SetBlockSize(ReadLong());
			}
			if (this.PathExistsWithSuffix(node, "/childrenNum")) {
				status.SetChildrenNum(ReadLong());
			}
			if (this.PathExistsWithSuffix(node, "/group")) {
				status.SetGroup(NodeText());
			}
			if (this.PathExistsWithSuffix(node, "/modificationTime")) {
				status.SetModificationTime(ReadLong());
			}
			if (this.PathExistsWithSuffix(node, "/pathSuffix")) {
				TextBuffer suffix = new TextBuffer();
				suffix.Set(NodeText());
				status.SetPathSuffix(suffix.GetText());
			}
			if (this.PathExistsWithSuffix(node, "/owner")) {
				status.SetOwner(NodeText());
			}
			if (this.PathExistsWithSuffix(node, "/permission")) {
				status.SetPermission(NodeText());
			}
			if (this.PathExistsWithSuffix(node, "/replication")) {
				status.SetReplication(ReadInt());
			}
			if (this.PathExistsWithSuffix(node, "/length")) {
				status.SetLength(ReadLong());
			}
			if (this.PathExistsWithSuffix(node, "/symlink")) {
				status.SetSymlink(NodeText());
			}
			if (this.PathExistsWithSuffix(node, "/type")) {
				if (Compare("DIRECTORY", NodeText()) == 0) {
					status.SetFileType(1);
				}
				else if (Compare("SYMLINK", NodeText()) == 0) {
					status.SetFileType(2);
				}
				else {
					status.SetFileType(0);
				}
			}
		}
		/// <summary>
		/// The method is PUT for CREATE, GET for OPEN and POST for anything else, such as APPEND.
		/// noredirect=true asks the name node to return the data node URL in JSON instead of
		/// redirecting. That URL is read into location, and a missing or empty value throws 600.
		/// </summary>
		protected internal void GetWriteLocation(string path, string op, TextBuffer location) {
			int method = 2;
			if (Compare(op, "CREATE") == 0) method = 5; else if (Compare(op, "OPEN") == 0) method = 1;
			BuildUrl(op, path, location);
			if (Compare(op, "CREATE") == 0) {
				AddParam("overwrite", this.overwriteAllowed ? "true" : "false");
				AddParamIfSet("permission", this.createPermission.GetText());
			}
			AddParam("noredirect", "true");
			SendTextRequest(location.GetText(), method, "");
			if (!TryGetValue("/json/Location", location) || location.Length() == 0) throw new ServiceException(600, "Server didn't redirect to a data node.");
		}
		/// <summary>
		/// When encryption is on and there is data, the payload is first written encrypted to a
		/// temp file, and that file's size becomes the content length; the temp file is removed in
		/// finally. N stays true for the whole upload, and WriteBody skips ClearParams while it is
		/// true. ClearParams runs first so that parameters left from earlier calls do not reach the
		/// location request.
		/// </summary>
		private void UploadFile(string path, bool append, bool allowTempFile) {
			this.ForgetUploadFile();
			TextBuffer tempPath = new TextBuffer();
			bool tempCreated = false;
			long contentLength = GetUploadSize(fileData);
			if (allowTempFile && (contentLength > 0L || this.CurrentUploadStream != null) && this.EncryptionEnabled()) {
				MakeTempFile(tempPath);
				ApplyEncryption(tempPath.GetText(), true, fileData, this.CurrentUploadStream);
				tempCreated = true;
				contentLength = GetFileSize(tempPath.GetText());
			}
			try {
				this.N = true;
				TextBuffer location = new TextBuffer();
				this.ClearParams();
				GetWriteLocation(path, append ? "APPEND" : "CREATE", location);
				bool useFile = SendsBufferedData(tempPath.GetText());
				int method = (append ? 2 : 5);
				// Set only after the location request, so only the data node request skips
				// parameter building in BuildRequestUrl.
				this.redirected = true;
				SetUploadLength(contentLength);
				if (useFile) {
					WriteBody(location.GetText(), method, fileData.ToArray(), fileData.Length(), true);
				}
				else {
					SendTextRequest(location.GetText(), method, "");
				}
			}
			finally {
				this.N = false;
				this.ClearUploadFile();
				if (tempCreated) this.RemoveTempFile(tempPath.GetText());
				EndWrite();
			}
		}
		private void CheckBooleanResult() {
			this.SetPath("/json/boolean");
			if (!IsTrue()) throw new ServiceException(600, "The operation failed for an unspecified reason (the server returned 'false')");
		}
		/// <summary>
		/// Mechanisms 2 to 4 pass the user name and password to the base class, and 5 passes only
		/// the token. Mechanisms 0 and 1 pass no credentials, and 1 adds user.name to the query
		/// instead. The final else cannot be reached through SetAuthMechanism.
		/// </summary>
		private void ApplyAuthMechanism() {
			if (authMechanism == 0 || authMechanism == 1) {
				SetAuthScheme(3);
			}
			else if (authMechanism == 5) {
				SetAuthScheme(6);
				base.SetAuthToken(delegationToken.GetText());
			}
			else {
				if (authMechanism == 2) {
					SetAuthScheme(0);
				}
				else if (authMechanism == 3) {
					SetAuthScheme(4);
				}
				else if (authMechanism == 4) {
					SetAuthScheme(5);
				}
				else {
					throw new ServiceException(202, "Unknown AuthMechanism.");
				}
				base.SetAuthUser(this.userName.GetText());
				base.SetAuthPassword(password.GetText());
			}
		}
		/// <summary>
		/// When skipExisting is false, as BuildRequestUrl passes it, every custom pair is added
		/// even if a pending parameter already has that name.
		/// </summary>
		private void AddCustomParams(bool skipExisting) {
			int i = 0;
			while (i < customParams.Count) {
				NameValuePair param = (NameValuePair) customParams[i];
				if (!skipExisting || !HasParam(pendingParams, param.GetName())) AddParam(param.GetName(), param.GetValue());
				i++;
			}
		}
		/// <summary>
		/// Parameters are added in this order: user.name, the custom pairs, then any query already
		/// on the URL, split into pairs and re-added. All pending parameters are then appended
		/// URL-encoded after "?", joined by "&amp;". For example, "a=1" gives a and 1, "=1" is
		/// dropped, and "flag" or "x=" keep the whole text as the name with an empty value.
		/// </summary>
		private void BuildRequestUrl(string url, TextBuffer result) {
			result.Set(url);
			result.Trim();
			if (this.redirected) return; // Redirected to DataNode URL, rather than NameNode.
			if (authMechanism == 1 && this.userName.Length() > 0) {
				this.AddParam("user.name", this.userName.GetText());
			}
			this.AddCustomParams(false);
			int queryStart = result.IndexOf('?');
			if (queryStart > -1) {
				StringList pairs;
				pairs = new StringList();
				J(result.SubstringFrom(queryStart + 1), "&", pairs);
				result.KeepRange(0, queryStart);
				TextBuffer name = new TextBuffer();
				TextBuffer value = new TextBuffer();
				int i = 0;
				while (i < pairs.GetCount()) {
					name.Set(pairs.Get(i));
					int separator = name.IndexOf('=');
					if (separator >= 0 && separator < name.Length() - 1) {
						if (separator == 0) {
							i++;
							continue;
						}
						value.Set(name.SubstringFrom(separator + 1));
						name.KeepRange(0, separator);
					} else value.Clear();
					AddParam(name.GetText(), value.GetText());
					i++;
				}
			}
			for (int j = 0; j < pendingParams.Count; j++) {
				NameValuePair param = (NameValuePair) pendingParams[j];
				result.Append(j > 0 ? '&' : '?');
				result.AppendUrlEncoded(param.GetName());
				result.Append('=');
				result.AppendUrlEncoded(param.GetValue());
			}
		}
		/// <summary>
		/// A negative length means the whole array. EncodeURL is set to FALSE when the built URL is
		/// all ASCII and TRUE otherwise. Parameters are cleared afterwards unless N is true, and
		/// EndWrite always runs.
		/// </summary>
		protected internal override void WriteBody(string url, int method, byte[] data, int length, bool finish) {
			if (length < 0) length = data.Length;
			TextBuffer requestUrl = new TextBuffer();
			try {
				BuildRequestUrl(url, requestUrl);
				this.ApplyConfig(ByteArrayHelper.IsAscii(requestUrl.GetText()) ? "EncodeURL=FALSE" : "EncodeURL=TRUE");
				SetRequestUrl(requestUrl.GetText());
				SetPostData(data, 0, length);
				PerformRequest(method, finish);
			}
			finally {
				if (!this.N) ClearParams();
				this.ClearPostData();
				EndWrite();
			}
		}
		/// <summary>
		/// Clears redirected and resets the response mode that ReadFile set before the base cleanup
		/// runs, so the next request is built as a normal one.
		/// </summary>
		protected internal override void EndWrite() {
			this.redirected = false;
			SetResponseMode(0);
			base.EndWrite();
		}
		/// <summary>
		/// Builds "Server Error [exception]: message" from the RemoteException JSON. If parsing
		/// throws, the raw response is appended to whatever text was already built. Messages
		/// containing SecurityException or AccessControlException raise code 603 and all others
		/// raise 600, so this method never returns normally.
		/// </summary>
		protected internal override void ThrowRemoteException(TextBuffer response) {
			TextBuffer message = new TextBuffer();
			ResetContentWriter();
			try {
				ContentWriter.AppendInput(response.GetText());
				ContentWriter.Parse();
				ContentWriter.SelectPath("/json/RemoteException/exception");
				message.Format("Server Error [%s]", new Object[] {
					NodeText()
				});
				if (base.PathExists("/json/RemoteException/message")) {
					message.Append(": ");
					message.Append(NodeText());
				}
			}
			catch (System.Exception) {
				message.Append(response.GetText());
			}
			if (message.Contains("SecurityException") || message.Contains("AccessControlException")) {
				throw new ServiceException(603, message.GetText());
			}
			throw new ServiceException(600, message.GetText());
		}
		#region Public Methods for Async Calls
		/// <summary>
		/// Forwards to the owner only when it implements IResourceListener; otherwise results are
		/// kept only in fileStatuses.
		/// </summary>
		public void FireResourceList(string pathSuffix, string path, int fileType, long modificationTime, long accessTime, long length, string permission, string owner, string group, int replication) {
			if (listener != null) {
				listener.FireResourceList(pathSuffix, path, fileType, modificationTime, accessTime, length, permission, owner, group, replication);
			}
		}
		#endregion
		#endregion
	}
}
