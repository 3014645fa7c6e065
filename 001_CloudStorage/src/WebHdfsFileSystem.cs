/*
 * Implements a WebHDFS client on top of ClientBase. Each public operation builds a URL from the
 * base path and a file path, queues the WebHDFS op and its arguments as query parameters, sends
 * the request with an HTTP method code, and reads the JSON reply by selecting paths such as
 * /json/boolean or /json/FileStatus. Uploads and appends run in two steps: the server is first
 * asked for a data-node Location with noredirect=true, then the data goes to that URL with
 * useLocationUrl set so BuildRequestUrl leaves it untouched. Listings and status lookups fill the
 * shared fileStatuses list and pass each entry to the owner when it implements
 * IFileSystemListener. Authentication settings are reapplied to the base class whenever the user
 * name, password, service principal or mechanism changes.
 */
namespace CloudStorage
{
	using System;
	using System.Threading.Tasks;

	internal class WebHdfsFileSystem : ClientBase, IFileSystemListener, ICertificateHolder, ICloudClient
	{
		// Instance Data Declarations
		private bool useLocationUrl;
		/// <summary>
		/// Valid range 0 to 5, enforced by SetAuthMechanism. 0 and 1 share one auth scheme, and 1
		/// also adds user.name to each rebuilt URL.
		/// </summary>
		private int authMechanism;
		private ContentSummary contentSummary = new ContentSummary();
		/// <summary>
		/// User-supplied parameters added by AddRequestParamAsync. BuildRequestUrl appends them to
		/// every request that is not sent to a data-node Location.
		/// </summary>
		private ObjectList2 requestParams = new ObjectList2();
		/// <summary>
		/// Filled by GetFileStatusAsync with one entry and by ListDirectoryAsync with one entry per
		/// child. DownloadFileAsync reuses these entries instead of asking the server again.
		/// </summary>
		private ObjectList2 fileStatuses = new ObjectList2();
		/// <summary>
		/// -1 means no length parameter is sent with OPEN, so the rest of the file is read.
		/// recursiveDelete starts true and becomes the recursive parameter of DELETE.
		/// </summary>
		private long readLength;		private bool recursiveDelete;
		private TextBuffer2 createPermission = new TextBuffer2();
		private TextBuffer2 userName = new TextBuffer2();
		private TextBuffer2 password = new TextBuffer2();
		private TextBuffer2 basePath = new TextBuffer2();
		private TextBuffer2 servicePrincipal = new TextBuffer2();
		private ByteBuffer2 contentBuffer = new ByteBuffer2();

		/// <summary>
		/// Stays null when the owner does not implement IFileSystemListener, and then
		/// FireResourceList drops every event.
		/// </summary>
		IFileSystemListener listener = null;

		public WebHdfsFileSystem(Object owner, Object context) : base(owner, context)
		{
			if (owner is IFileSystemListener)
				listener = (IFileSystemListener) owner;

			// Defaults are applied after the listener is captured, so the same reset can run again
			// from ReinitializeAsync.
			InitializeDefaults();
		}
		// Methods
		private void InitializeDefaults()
		{
			useLocationUrl = false;
			authMechanism = 0;
			readLength = -1L;
			recursiveDelete = true;
			// Auth scheme 3 is the one ApplyAuthMechanism picks for mechanism 0, which keeps the
			// scheme in step with authMechanism after a reset.
			this.SelectAuthScheme(3);
			createPermission.Clear();
			this.contentSummary.C();
			userName.Clear();
			password.Clear();
			basePath.Clear();
			servicePrincipal.Clear();
			contentBuffer.Reset();
			requestParams.Clear();
			fileStatuses.Clear();
		}

		public String GetUserName() {
			return userName.GetText();
		}

		public void SetUserName(String value) {
			// The comparison ignores case, so a new value that differs only in letter case is
			// neither stored nor reapplied.
			if (!userName.EqualsIgnoreCase(value)) {
				userName.Set(value);
				ApplyAuthMechanism();
			}
		}

		public override int GetAuthMechanism()
		{
			return authMechanism;
		}

		public void SetAuthMechanism(int value)
		{
			// Rejects values outside 0 to 5 with error 202 before anything changes. Setting the
			// current value again does not re-run ApplyAuthMechanism.
			if (value < 0 || value > 5) {
				throw new ApiException(202,
				                    "AuthMechanism must be set to 0, 1, 2, 3, 4, or 5.");
			}
			if (authMechanism != value) {
				authMechanism = value;
				ApplyAuthMechanism();
			}
		}

		public ContentSummary GetContentSummary() {
			return contentSummary;
		}

		public String GetPassword() {
			return password.GetText();
		}

		public void SetPassword(String value)
		{
			if (!password.EqualsIgnoreCase(value)) {
				password.Set(value);
				ApplyAuthMechanism();
			}
		}

		public ObjectList2 GetRequestParams() {
			return requestParams;
		}

		public long GetReadLength()
		{
			return readLength;
		}

		/// <summary>
		/// Any negative value other than -1 also keeps the length parameter off, because
		/// OpenStreamAsync only sends it when the value is above -1. A value of 0 is sent as
		/// length=0.
		/// </summary>
		public void SetReadLength(long value)
		{
			readLength = value;
		}

		public Byte[] GetContentBuffer() {
			return contentBuffer.GetBytes();
		}

		public void SetContentBuffer(Byte[] value) {
			contentBuffer.Load(value);
		}

		public ObjectList2 GetFileStatuses()
		{
			return fileStatuses;
		}

		public String GetBasePath()
		{
			return basePath.GetText();
		}

		/// <summary>
		/// Removes one trailing slash, so a base ending in "/" does not double up with the leading
		/// slash BuildOperationUrl puts before each path.
		/// </summary>
		public void SetBasePath(String value) {
			basePath.Set(value);
			if (basePath.Length() > 0) {
				if (basePath.EndsWith("/")) {
					basePath.KeepRange(0, basePath.Length() - 1);
				}

				if (!basePath.Contains("")) {
					basePath.Append("");
				}
			}
		}

		public String GetServicePrincipal() {
			return servicePrincipal.GetText();
		}

		public void SetServicePrincipal(String value)
		{
			if (!servicePrincipal.EqualsIgnoreCase(value)) {
				servicePrincipal.Set(value);
				ApplyAuthMechanism();
			}
		}

		public async override Task ReinitializeAsync() {
			// The base state is reset first, then this class's own fields go back to their
			// defaults.
			await base.ReinitializeAsync();
			InitializeDefaults();
		}

		/// <summary>
		/// Handles three setting names locally and sends everything else to the base class. A query
		/// returns the current value, a set stores the value and returns "". A HomeDir set is not a
		/// query, so it falls through to the base handler.
		/// </summary>
		protected internal async override Task<string> GetConfigValueAsync(CommandRequest request) {
			String result;
			if (request.Matches("CreatePermission")) {
				if (request.IsQuery()) {
					result = createPermission.GetText();
					return result;
				}
				createPermission.Set(request.GetValue());
			}
			else if (request.Matches("HomeDir") && request.IsQuery()) {
				// Reading HomeDir sends a live GETHOMEDIRECTORY request and returns the Path from
				// the reply. The value is not cached.
				await this.GetHomeDirectoryAsync(ExtraBuffer);
				result = ExtraBuffer.GetText();
				return result;
			}
			else if (request.Matches("RecursiveDelete")) {
				if (request.IsQuery()) {
					result = (recursiveDelete ? "True" : "False");
					return result;
				}
				recursiveDelete = request.GetBool();
			}
			else {
				String baseResult = await base.GetConfigValueAsync(request);
				result = baseResult;
				return result;
			}
			result = "";
			return result;
		}

		public async Task AddRequestParamAsync(String name, String value)
		{
			// The parameter is only stored here. It goes out on later requests when
			// BuildRequestUrl calls AddRequestParams.
			SetHeaderIn(requestParams, name, value, false);
		}

		public async Task OpenFileAsync(String filePath) {
			ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
			// Sends APPEND (the append flag is true) for the given path, with the encryption step
			// turned off.
			await this.WriteFileAsync(filePath, true, false);
		}

		public async Task DeleteAsync(String path) {
			ThrowIfEmpty(path, "Path must be specified when calling this method.", true);
			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("DELETE", path, url);
			// With recursiveDelete left at its default, a non-empty directory is deleted together
			// with its contents.
			AddHeader("recursive", (this.recursiveDelete ? "true" : "false"));
			await this.SendCommandAsync(url.GetText(), 6, "");
		}

		public async Task DownloadFileAsync(String filePath)
		{
			ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
			FileStatus status = new FileStatus();
			// Takes the status from the last listing when the path is found there, and otherwise
			// asks the server, so a listing done first saves one round trip.
			await this.EnsureFileStatusAsync(filePath, status);
			if (status.J() == 1)
				throw new ApiException(607, "The specified resource is a folder and cannot be downloaded");
			await this.OpenStreamAsync(filePath);
		}

		public async Task SendRequestAsync(String httpMethod, String path, String op) {
			CheckNotEmpty(op, "Op must be specified when calling this method.");
			int method;
			// Only codes 1, 2, 5 and 6 get through. They are the codes this class uses for GET,
			// POST, PUT and DELETE.
			method = ParseHttpMethod(httpMethod, 1);
			if (method != 1 &&
			          method != 2 &&
			          method != 5 &&
			          method != 6)
			{
				throw new ApiException(202,
				                    "HttpMethod must be GET, POST, PUT, or DELETE.");
			}
			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl(op, path, url);
			await this.SendCommandAsync(url.GetText(), method, "");

			// When the response check passes, the reply body is read as text and handed to
			// SendBodyAsync.
			if (this.IsResponseTrue()) {
				TextBuffer2 body = new TextBuffer2();
				ReadBodyText(body);
				await SendBodyAsync(body);
			}
		}

		public async Task GetContentSummaryAsync(String path)
		{
			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("GETCONTENTSUMMARY", path, url);
			await this.SendCommandAsync(url.GetText(), 1, "");
			contentSummary.C();
			await FillContentSummaryAsync(contentSummary);
		}

		public async Task GetFileStatusAsync(String path) {
			// Cleared first, so after this call the list holds exactly the one status fetched
			// here.
			fileStatuses.Clear();

			FileStatus status = new FileStatus();
			await FetchFileStatusAsync(path, status);
			fileStatuses.Add(status);
			FireResourceList(status.I(), status.x(), status.J(),
			                 status.v(), status.b(), status.K(), status.W(), status.a(),
			                 status.r(), status.H());
		}

		public async Task ConcatAsync(String targetFilePath, String sourceFilePaths) {
			ThrowIfEmpty(targetFilePath, "TargetFilePath must be specified when calling this method", true);
			ThrowIfEmpty(sourceFilePaths, "SourceFilePaths must be specified when calling this method", true);

			TextBuffer2 target = new TextBuffer2();
			StringList2 sources = new StringList2();

			// Both the target and every source path get a leading slash when they lack one. For
			// example, target "t" with sources "a,/b" becomes "/t" with sources "/a,/b".
			if (CompareStart("/", targetFilePath, 1) != 0) {
				target.Append('/');
			}

			target.Append(targetFilePath);

			SplitValues(sourceFilePaths, ",", sources, true, false, true);
			// Throws 202 when the split leaves no path at all, for example for ",,".
			if (sources.Count() == 0) {
				throw new ApiException(202,
				                    "Invalid SourceFilePaths value; must contain at least one non-empty path.");
			}

			for (int index = 0; index < sources.Count(); index++) {
				if (CompareStart("/", sources.Get(index), 1) != 0) {
					ExtraBuffer.Set("/");
					ExtraBuffer.Append(sources.Get(index));
					sources.SetItem(index, ExtraBuffer.GetText());
				}
			}

			// ExtraBuffer is shared scratch space, and it is rewritten here with the comma-joined,
			// slash-prefixed list sent as the sources parameter.
			WriteJoinedValues(sources, ",", ExtraBuffer);

			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("CONCAT", target.GetText(), url);
			AddHeader("sources", ExtraBuffer.GetText());
			await this.SendCommandAsync(url.GetText(), 2, "");
		}

		public async Task ListDirectoryAsync(String path) {
			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("LISTSTATUS", path, url);
			await this.SendCommandAsync(url.GetText(), 1, "");

			// The reply is already in hand when the list is cleared, so a failed request leaves
			// the previous listing in place.
			fileStatuses.Clear();
			await this.ListStatusesAsync(path);
		}

		public async Task<String> CreateDirectoryAsync(String newDirPath) {
			ThrowIfEmpty(newDirPath, "NewDirPath must be specified when calling this method.", true);

			// For example, "logs/" becomes "/logs". This normalized path is also the return value.
			NormalizePath(newDirPath, ExtraBuffer);

			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("MKDIRS", ExtraBuffer.GetText(), url);
			AddHeaderIfValue("permission", createPermission.GetText());

			await this.SendCommandAsync(url.GetText(), 5, "");
			// Throws 600 when the server answers false, so the method only returns after a
			// confirmed MKDIRS.
			CheckBooleanResult();
			return ExtraBuffer.GetText();
		}

		public async Task RenameAsync(String fromPath, String toPath) {
			ThrowIfEmpty(fromPath, "FromPath must be specified when calling this method.", true);
			ThrowIfEmpty(toPath, "ToPath must be specified when calling this method.", true);

			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("RENAME", fromPath, url);
			AddHeader("destination", toPath);
			await SendCommandAsync(url.GetText(), 5, "");
			CheckBooleanResult();
		}

		public async Task SetReplicationAsync(String filePath, int replication)
		{
			ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
			if (replication < 0 || replication > 32767) {
				throw new ApiException(202,
				                    "Replication must be a value in the range 0-32767 (inclusive).");
			}

			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("SETREPLICATION", filePath, url);
			// A replication of 0 passes the range check but sends no replication parameter.
			if (replication > 0) {
				AddHeaderInt("replication", replication);
			}

			await SendCommandAsync(url.GetText(), 5, "");
			CheckBooleanResult();
		}

		public async Task SetOwnerAsync(String path, String owner, String group) {
			ThrowIfEmpty(path, "Path must be specified when calling this method.", true);
			// No request is made when both owner and group are empty. An empty one of the two is
			// left out of the query.
			if (!(GetLength(owner) == 0 && GetLength(group) == 0)) {
				TextBuffer2 url = new TextBuffer2();
				BuildOperationUrl("SETOWNER", path, url);
				AddHeaderIfValue("owner", owner);
				AddHeaderIfValue("group", group);
				await SendCommandAsync(url.GetText(), 5, "");
			}
		}

		public async Task SetPermissionAsync(String path, String permission) {
			ThrowIfEmpty(path, "Path must be specified when calling this method.", true);
			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("SETPERMISSION", path, url);
			AddHeaderIfValue("permission", permission);
			await SendCommandAsync(url.GetText(), 5, "");
		}

		public async Task SetTimesAsync(String path, long modificationTime, long accessTime) {
			ThrowIfEmpty(path, "Path must be specified when calling this method.", true);
			// Negative times are left out of the query, and no request is made when both are
			// negative.
			if (!(modificationTime < 0 && accessTime < 0)) {
				TextBuffer2 url = new TextBuffer2();
				BuildOperationUrl("SETTIMES", path, url);
				if (modificationTime >= 0) {
					AddHeaderLong("modificationtime", modificationTime);
				}
				if (accessTime >= 0) {
					AddHeaderLong("accesstime", accessTime);
				}
				await SendCommandAsync(url.GetText(), 5, "");
			}
		}

		public async Task<bool> TruncateAsync(String filePath, long newSize) {
			ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
			if (newSize < 0) {
				throw new ApiException(202,
				                    "NewSize must be greater than or equal to 0.");
			}

			TextBuffer2 url = new TextBuffer2();
			BuildOperationUrl("TRUNCATE", filePath, url);
			AddHeaderLong("newlength", newSize);
			// Unlike the MKDIRS and RENAME paths, a false answer is returned to the caller instead
			// of raising an error.
			await SendCommandAsync(url.GetText(), 2, "");
			SelectPath("/json/boolean");
			return IsSelectedTrue();
		}

		public async Task<String> PrepareUploadAsync(String newFilePath) {
			ThrowIfEmpty(newFilePath, "NewFilePath must be specified when calling this method.", true);
			NormalizePath(newFilePath, ExtraBuffer);
			// Sends CREATE (the append flag is false) with encryption allowed, and returns the
			// normalized path that was used.
			await WriteFileAsync(ExtraBuffer.GetText(), false, true);

			return ExtraBuffer.GetText();
		}

		/// <summary>
		/// Builds the basePath plus a leading slash when needed plus the URL-encoded path, with
		/// encoded slashes turned back into "/" so path separators survive. For example, base B and
		/// path "a/b" give "B/a/b". The op value is queued as a query parameter.
		/// </summary>
		private void BuildOperationUrl(String op, String path, TextBuffer2 url)
		{
			TextBuffer2 encodedPath = new TextBuffer2();
			encodedPath.Set(path);

			url.Set(basePath.GetText());

			if (CompareStart("/", path, 1) != 0) {
				url.Append('/');
			}

			url.AppendUrlEncoded(encodedPath.GetText());

			url.Replace("%2F", "/");
			AddHeader("op", op);
		}

		/// <summary>
		/// Adds a leading slash and drops one trailing slash, but never reduces the result below
		/// "/". For example, "x/y/" becomes "/x/y", while "" and "/" both become "/".
		/// </summary>
		private void NormalizePath(String path, TextBuffer2 result) {
			result.Clear();
			if (CompareStart("/", path, 1) != 0) {
				result.Append('/');
			}

			result.Append(path);

			if (result.Length() > 1 && result.EndsWith("/")) {
				result.KeepRange(0, result.Length() - 1);
			}
		}

		private async Task OpenStreamAsync(String path) {
			try
			{
				TextBuffer2 url = new TextBuffer2();
				BuildOperationUrl("OPEN", path, url);

				ResumeIfNeeded(true);

				// offset is only sent for a positive StartByte, and length only when readLength is
				// above -1. Otherwise the server returns the file from its start to its end.
				if (StartByte > 0L) {
					AddHeaderLong("offset", StartByte);
				}

				if (readLength > -1L) {
					AddHeaderLong("length", readLength);
				}

				BeginTransfer(true);
				// A redirect limit of 1 lets OPEN follow one redirect, from the name node to a
				// data node. ResetTransfer sets the limit back to 0.
				SetRedirectLimit(1);
				await SendRequestAsync2(url.GetText(), 1, "", false);
			}
			finally
			{
				// FinishTransfer runs even when the request throws. StartUploadAsync is only
				// reached after a successful request.
				FinishTransfer();
			}

			await StartUploadAsync(contentBuffer, true);
		}

		/// <summary>
		/// Linear search of the last listing. It returns the first entry that CompareNames matches
		/// against path, or null when none does.
		/// </summary>
		private FileStatus FindCachedFileStatus(String path) {
			for (int index = 0; index < fileStatuses.Count; index++) {
				FileStatus status = (FileStatus)fileStatuses[index];
				if (CompareNames(path, status.x()) == 0) {
					return status;
				}
			}
			return null;
		}

		private async Task EnsureFileStatusAsync(String path, FileStatus status) {
			FileStatus cached = FindCachedFileStatus(path);
			if (cached != null) {
				// A cached entry is copied into the caller's object rather than returned, so the
				// caller's instance is the one that gets filled.
				status.ee(cached);
				return;
			}

			await FetchFileStatusAsync(path, status);
		}

		private async Task GetHomeDirectoryAsync(TextBuffer2 result) {
			TextBuffer2 url = new TextBuffer2();

			BuildOperationUrl("GETHOMEDIRECTORY", "", url);
			await SendCommandAsync(url.GetText(), 1, "");
			SelectPath("/json/Path");
			result.Set(GetResponseText());
		}

		protected internal async Task FetchFileStatusAsync(String path, FileStatus status) {
			TextBuffer2 normalizedPath = new TextBuffer2();
			TextBuffer2 url;

			NormalizePath(path, normalizedPath);
			BuildOperationUrl("GETFILESTATUS", normalizedPath.GetText(), url = new TextBuffer2());

			await SendCommandAsync(url.GetText(), 1, "");
			await FillFileStatusAsync("/json/FileStatus", status);

			// The status gets the full normalized path, and for anything longer than "/" also the
			// text after the last slash. For example, "/a/b" yields "b".
			status.W(normalizedPath.GetText());

			if (normalizedPath.Length() > 1) {
				int slash = normalizedPath.LastIndexOf('/');
				if (slash > -1) {
					normalizedPath.RemoveStart(slash + 1);
					status.H(normalizedPath.GetText());
				}
			}
		}

		private async Task FillContentSummaryAsync(ContentSummary summary) {
			// Each field is set only when its key is present in the reply, so missing keys keep
			// whatever the summary already held.
			if (await TrySelectAsync("/json/ContentSummary/directoryCount")) {
				summary.J(GetResponseLong());
			}

			if (await TrySelectAsync("/json/ContentSummary/fileCount")) {
				summary.C(GetResponseLong());
			}

			if (await TrySelectAsync("/json/ContentSummary/quota")) {
				summary.q(GetResponseLong());
			}

			if (await TrySelectAsync("/json/ContentSummary/length")) {
				summary.D(GetResponseLong());
			}

			if (await TrySelectAsync("/json/ContentSummary/spaceQuota")) {
				summary.r(GetResponseLong());
			}

			if (await TrySelectAsync("/json/ContentSummary/spaceConsumed")) {
				summary.e(GetResponseLong());
			}

			String typeQuotaPath = "/json/ContentSummary/typeQuota";
			if (await TrySelectAsync(typeQuotaPath))
			{
				// Children are addressed from 1. For each child, its text, quota and consumed
				// values are read and passed on together.
				int count = GetChildCount();
				int index = 1;
				while (index <= count)
				{
					TextBuffer2 item = new TextBuffer2();
					SelectChild(typeQuotaPath, index);
					item.Set(GetResponseText());
					SelectUnderChild(typeQuotaPath, index, "/quota");
					long quota = GetResponseLong();
					SelectUnderChild(typeQuotaPath, index, "/consumed");
					long consumed = GetResponseLong();

					summary.R(quota, item.GetText(), consumed);

					item = null;
					index++;
				}
			}
		}

		private async Task ListStatusesAsync(String path) {
			TextBuffer2 parentPath = new TextBuffer2();

			int count;
			// Builds the slash-wrapped parent path given to every child. For example, "data"
			// becomes "/data/" and "" becomes "/".
			if (CompareStart("/", path, 1) != 0) {
				parentPath.Append('/');
			}
			parentPath.Append(path);
			if (!parentPath.EndsWith("/")) {
				parentPath.Append('/');
			}

			SelectPath("/json/FileStatuses/FileStatus");
			count = GetChildCount();

			TextBuffer2 itemPath = new TextBuffer2();

			int index;
			for (index = 1; index <= count; index++)
			{
				FileStatus status = new FileStatus();
				// Children are addressed with 1-based indexes such as
				// /json/FileStatuses/FileStatus/[1].
				itemPath.Format("/json/FileStatuses/FileStatus/[%d]", index);

				await FillFileStatusAsync(itemPath.GetText(), status);

				status.J(parentPath.GetText());
				fileStatuses.Add(status);
				FireResourceList(status.I(), status.x(), status.J(),
				                 status.v(), status.b(),
				                 status.K(), status.W(),
				                 status.a(), status.r(), status.H());
			}
		}

		private async Task FillFileStatusAsync(String jsonPath, FileStatus status) {
			// Every key is optional, and an absent key leaves that field of the status unchanged.
			if (await TrySelectAsync(jsonPath, "/accessTime")) {
				status.e(GetResponseLong());
			}

			if (await TrySelectAsync(jsonPath, "/blockSize")) {
				status.K(GetResponseLong());
			}

			if (await TrySelectAsync(jsonPath, "/childrenNum")) {
				status.p(GetResponseLong());
			}

			if (await TrySelectAsync(jsonPath, "/group")) {
				status.C(GetResponseText());
			}

			if (await TrySelectAsync(jsonPath, "/modificationTime")) {
				status.T(GetResponseLong());
			}

			if (await TrySelectAsync(jsonPath, "/pathSuffix")) {
				TextBuffer2 suffix = new TextBuffer2();

				suffix.Set(GetResponseText());
				status.H(suffix.GetText());
			}

			if (await TrySelectAsync(jsonPath, "/owner")) {
				status.r(GetResponseText());
			}

			if (await TrySelectAsync(jsonPath, "/permission")) {
				status.U(GetResponseText());
			}

			if (await TrySelectAsync(jsonPath, "/replication")) {
				status.S(GetResponseInt());
			}

			if (await TrySelectAsync(jsonPath, "/length")) {
				status.q(GetResponseLong());
			}

			if (await TrySelectAsync(jsonPath, "/symlink")) {
				status.Z(GetResponseText());
			}

			if (await TrySelectAsync(jsonPath, "/type")) {
				// DIRECTORY maps to 1 and SYMLINK to 2. Any other type string, such as FILE, maps
				// to 0.
				if (CompareNamesExact("DIRECTORY", GetResponseText()) == 0) {
					status.eX(1);
				}
				else if (CompareNamesExact("SYMLINK", GetResponseText()) == 0) {
					status.eX(2);
				}
				else {
					status.eX(0);
				}
			}
		}

		protected internal async Task GetCreateLocationAsync(String path, String op, TextBuffer2 location) {
			// CREATE goes out with method 5 and OPEN with 1. Anything else, such as APPEND, goes
			// out with 2.
			int method = 2;
			if (CompareNames(op, "CREATE") == 0)
				method = 5;
			else if (CompareNames(op, "OPEN") == 0)
				method = 1;

			BuildOperationUrl(op, path, location);
			if (CompareNames(op, "CREATE") == 0) {
				AddHeader("overwrite", (Overwrite ? "true" : "false"));
				AddHeaderIfValue("permission", createPermission.GetText());
			}
			// noredirect=true makes the server return the data-node URL as JSON Location instead
			// of redirecting. The location buffer first holds the request URL and is then
			// overwritten with that Location.
			AddHeader("noredirect", "true");
			await SendCommandAsync(location.GetText(), method, "");

			bool found = await TryReadValueAsync("/json/Location", location);
			// A missing or empty Location raises error 600, so callers always get a non-empty URL.
			if (!found || location.Length() == 0) {
				throw new ApiException(600, "Server didn't redirect to a data node.");
			}
		}

		private async Task WriteFileAsync(String path, bool append, bool allowEncryption) {
			ValidateLocalFileReadable();

			TextBuffer2 tempPath = new TextBuffer2();
			bool tempCreated = false;
			long size = GetUploadSize(contentBuffer);
			// The content is first processed into a temporary file only when encryption is
			// allowed, there is something to send and encryption is configured. The progress size
			// then comes from that file.
			if (allowEncryption && (size > 0L || UploadStream != null) && IsEncryptionConfigured())
			{
				GenerateTempPath(tempPath);
				await ProcessFileAsync(tempPath.GetText(), true, contentBuffer, UploadStream);
				tempCreated = true;
				size = GetFileSize(tempPath.GetText());
			}
			
			try
			{
				// Logging is kept on across both requests of the upload, and turned off again in
				// the finally block.
				LogRequestResponse = true;
				TextBuffer2 location = new TextBuffer2();
				ClearLogs();
				await GetCreateLocationAsync(path, (append ? "APPEND" : "CREATE"), location);

				bool sendBuffer = await CanSkipUploadAsync(tempPath.GetText());

				int method = (append ? 2 : 5);
				// Set after the Location request, so that request still gets its op and query
				// parameters, while the data request goes to the Location URL unchanged.
				useLocationUrl = true;
				BeginNestedProgress(size);
				// When CanSkipUploadAsync returns true, the bytes in contentBuffer are written
				// directly. Otherwise the request goes through SendCommandAsync.
				if (sendBuffer) {
					await WriteBytesAsync(location.GetText(), method, contentBuffer.GetBytes(), contentBuffer.GetLength(), true);
				} else {
					await SendCommandAsync(location.GetText(), method, "");
				}
			}
			finally
			{
				LogRequestResponse = false;
				EndProgress();
				// The temporary file is deleted only if this call created it, even when the upload
				// fails.
				if (tempCreated)
					DeleteFileQuietly(tempPath.GetText());

				ResetTransfer();
			}
		}

		private void CheckBooleanResult() {
			SelectPath("/json/boolean");
			if (!IsSelectedTrue()) {
				throw new ApiException(600, "The operation failed for an unspecified reason (the server returned 'false')");
			}
		}

		private void ApplyAuthMechanism() {
			// Mechanisms 0 and 1 only pick a scheme. Mechanism 5 passes the user name as the
			// authorization value. Mechanisms 2 to 4 pick a scheme and then pass the service
			// principal and password to the base class.
			if (authMechanism == 0 || authMechanism == 1) {
				SelectAuthScheme(3);
			}
			else if (authMechanism == 5) {
				SelectAuthScheme(6);
				base.SetAuthorizationValue(userName.GetText());
			}
			else {
				if (authMechanism == 2) {
					SelectAuthScheme(0);
				}
				else if (authMechanism == 3) {
					SelectAuthScheme(4);
				}
				else if (authMechanism == 4) {
					SelectAuthScheme(5);
				}
				else {
					throw new ApiException(202, "Unknown AuthMechanism.");
				}
				base.SetUser(servicePrincipal.GetText());
				base.@in(password.GetText());
			}
		}

		private void AddRequestParams(bool skipExisting) {
			for (int index = 0; index < requestParams.Count; index++) {
				QueryParam param = (QueryParam)requestParams[index];
				// When skipExisting is true, a name already present in AdditionalHeaders is not
				// added twice. The only caller here passes false.
				if (skipExisting && ContainsHeader(AdditionalHeaders, param.GetName())) {
					continue;
				}
				AddHeader(param.GetName(), param.GetValue());
			}
		}

		private void BuildRequestUrl(String url, TextBuffer2 result) {
			result.Set(url);
			result.Trim();
			// Data-node Location URLs are used as given, with no parameters added.
			if (useLocationUrl)
				return;

			if (authMechanism == 1 && servicePrincipal.Length() > 0) {
				AddHeader("user.name", servicePrincipal.GetText());
			}
			this.AddRequestParams(false);

			// An existing query string is removed from the URL and its pairs are re-queued, so
			// they are written out again below together with the op and other parameters.
			int queryStart = result.IndexOf('?');
			if (queryStart > -1) {
				StringList2 pairs = new StringList2();
				ParseValues(result.SubstringFrom(queryStart + 1), "&", pairs);
				result.KeepRange(0, queryStart);
				TextBuffer2 name = new TextBuffer2();
				TextBuffer2 value = new TextBuffer2();
				for (int index = 0; index < pairs.Count(); index++) {
					name.Set(pairs.Get(index));
					int equals = name.IndexOf('=');
					// A pair with no '=' or nothing after it keeps its whole text as the name with
					// an empty value. A pair that starts with '=' is skipped. For example,
					// "a=1&=z&b" yields a=1 and b with an empty value.
					if (equals < 0 || equals >= name.Length() - 1) {
						value.Clear();
					}
					else if (equals > 0) {
						value.Set(name.SubstringFrom(equals + 1));
						name.KeepRange(0, equals);
					}
					else {
						continue;
					}
					AddHeader(name.GetText(), value.GetText());
				}
			}

			// Every queued entry is URL-encoded and appended, with '?' before the first entry and
			// '&' before each one after it.
			for (int index = 0; index < AdditionalHeaders.Count; index++) {
				QueryParam param = (QueryParam)AdditionalHeaders[index];
				result.Append(index > 0 ? '&' : '?');
				result.AppendUrlEncoded(param.GetName());
				result.Append('=');
				result.AppendUrlEncoded(param.GetValue());
			}
		}

		protected internal override async Task WriteBytesAsync(String url, int method, Byte[] data, int length, bool retry) {
			// A negative length means the whole data array.
			if (length < 0)
				length = data.Length;

			TextBuffer2 requestUrl = new TextBuffer2();
			try
			{
				BuildRequestUrl(url, requestUrl);
				// The EncodeURL setting depends on the built URL: FALSE when it is plain ASCII,
				// TRUE otherwise.
				await J(StringUtil2.IsAscii(requestUrl.GetText()) ? "EncodeURL=FALSE" : "EncodeURL=TRUE");

				base.SetTargetUrl(requestUrl.GetText());
				SetBodyBytes(data, 0, length);
				await SendWithRetryAsync(method, retry);
			}
			finally
			{
				// Logs are kept when a surrounding upload turned LogRequestResponse on, and
				// cleared otherwise. The transfer state is reset on every exit.
				if (!LogRequestResponse)
					ClearLogs();
				LogTransfer();
				ResetTransfer();
			}
		}

		protected internal override void ResetTransfer() {
			// Clears the data-node flag and the redirect limit before the base reset, so the next
			// request is built and sent as a normal request.
			useLocationUrl = false;
			SetRedirectLimit(0);
			base.ResetTransfer();
		}

		/// <summary>
		/// Always throws. With a JSON RemoteException the message reads "Server Error [exception]:
		/// message". If parsing fails, the raw response text is used.
		/// </summary>
		protected internal override async Task HandleRemoteErrorAsync(TextBuffer2 response) {
			TextBuffer2 message = new TextBuffer2();
			ClearResponse();

			try
			{
				JsonDocument.Load(response.GetText());
				await JsonDocument.ParseAsync();
				JsonDocument.SelectPath("/json/RemoteException/exception");
				message.Format("Server Error [%s]", GetResponseText());
				if (await TrySelectAsync("/json/RemoteException/message")) {
					message.Append(": ");
					message.Append(GetResponseText());
				}
			}
			catch (Exception)
			{
				message.Append(response.GetText());
			}

			// Security or access-control failures get code 603, and every other server error gets
			// 600.
			if (message.Contains("SecurityException") || message.Contains("AccessControlException")) {
				throw new ApiException(603, message.GetText());
			}
			throw new ApiException(600, message.GetText());
		}

		public void FireResourceList(String name, String path, int resourceType, long size, long modifiedTime, long accessedTime, String owner, String group, String permission, int replication) {
			// Events are only forwarded when the owner passed to the constructor implements
			// IFileSystemListener.
			if (listener != null) {
				listener.FireResourceList(name, path, resourceType, size, modifiedTime, accessedTime, owner, group, permission, replication);
			}
		}
	}
}
