/*
 * Wraps a Dropbox API client: it keeps request options in fields, exposes async operations, and
 * turns options and paths into request text. Setters check each option against a fixed range, and
 * ResetProperties restores every option to its default. The public async methods either forward
 * their arguments to private runners or start a nested state-machine type through an async method
 * builder. Helper methods check and normalise paths, ids and revision strings, and convert integer
 * options into the strings the API expects. BuildRequestUrl rebuilds the final query string from
 * search filters, the URL's existing parameters and the AdditionalHeaders list.
 */
namespace CloudStorage {
    internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient {
        private bool busy;
        private bool pendingAuthorization;
        private bool legacyMode;
        /// <summary>
        /// Returned as-is by GetAccountInfo, so callers share this instance; ResetProperties calls
        /// its J method instead of replacing it.
        /// </summary>
        private UploadState accountInfo = new UploadState();
        /// <summary>
        /// Kept within 0-2 by its setter; FormatVisibility maps these numbers to visibility
        /// strings.
        /// </summary>
        private int createLinkVisibility;
        private int downloadType;
        private bool includeMediaInfo;
        private bool includeNonDownloadable;
        private int listRevisionsMode;
        /// <summary>
        /// -1 is the default here and in the two related limits below; the setters allow only -1 or
        /// a positive value up to their cap.
        /// </summary>
        private int maxResults;
        private int maxRevisionResults;
        private int maxSearchResults;
        private bool renameIfExists;
        private bool includeExplicitShared;
        private bool includePropertyGroups;
        private bool deleteEnabled;
        private int searchMode;
        private bool overwriteEnabled;
        private int thumbnailFormat;
        private int thumbnailMode;
        /// <summary>
        /// Index 0-8 into the sizes in FormatThumbnailSize; the default 1 has no case there and
        /// falls to the w64h64 branch.
        /// </summary>
        private int thumbnailSize;
        /// <summary>
        /// Each entry is cast to QueryParam in BuildRequestUrl and passed to AddHeader.
        /// </summary>
        private ObjectList2 searchFilters = new ObjectList2();
        /// <summary>
        /// Holds UploadPlan entries that FindPreviewEntry scans in order.
        /// </summary>
        private ObjectList2 previewEntries = new ObjectList2();
        private ObjectList2 tagList = new ObjectList2();
        private TextBuffer2 accessToken = new TextBuffer2();
        private TextBuffer2 filePath = new TextBuffer2();
        private TextBuffer2 workBuffer = new TextBuffer2();
        private TextBuffer2 tokenBuffer = new TextBuffer2();
        private TextBuffer2 cursor = new TextBuffer2();
        /// <summary>
        /// When not empty, must pass IsRevision, which SetRevisionId enforces.
        /// </summary>
        private TextBuffer2 revisionId = new TextBuffer2();
        /// <summary>
        /// Paired with filePath: setting either to a non-empty value clears the other.
        /// </summary>
        private TextBuffer2 fileId = new TextBuffer2();
        private ByteBuffer2 content = new ByteBuffer2();
        private TextBuffer2 searchQuery = new TextBuffer2();
        private TextBuffer2 folderScope = new TextBuffer2();
        private TextBuffer2 locale = new TextBuffer2();
        private TextBuffer2 linkPassword = new TextBuffer2();
        private TextBuffer2 rootNamespaceId = new TextBuffer2();
        private TextBuffer2 lastResponse = new TextBuffer2();
        private TextBuffer2 destinationPath = new TextBuffer2();
        private OAuthAuthorizer oauthFlow;
        /// <summary>
        /// These three per-transfer flags are cleared by ResetTransferState; rawRequest makes
        /// BuildRequestUrl return the trimmed URL untouched.
        /// </summary>
        private bool omitAuthorization;
        private bool omitContentType;
        private bool rawRequest;
        private int selectedIndex;
        private IDropboxListing listener = null;
        /// <summary>
        /// An owner that implements IDropboxListing becomes the listener; the OAuth authorizer gets
        /// this instance as its third argument.
        /// </summary>
        public DropboxFolderLister(object owner, object context): base(owner, context) {
            if (owner is IDropboxListing) listener = (IDropboxListing)owner;
            oauthFlow = new OAuthAuthorizer(null, context, this);
            // Passes the authorize and token endpoint addresses and an empty third argument to
            // oauthFlow.g; ResetProperties repeats the same call.
            oauthFlow.g("https://www.dropbox.com/oauth2/authorize", "https://api.dropboxapi.com/oauth2/token", "");
            this.ResetProperties();
        }
        /// <summary>
        /// Returns every option to its default. The non-zero defaults are includeNonDownloadable
        /// true, selectedIndex and the three result limits -1, thumbnailSize 1, and a JSON request
        /// content type.
        /// </summary>
        private void ResetProperties() {
            busy = false;
            pendingAuthorization = false;
            legacyMode = false;
            createLinkVisibility = 0;
            downloadType = 0;
            omitAuthorization = false;
            omitContentType = false;
            rawRequest = false;
            this.includeMediaInfo = false;
            this.includeNonDownloadable = true;
            selectedIndex = -1;
            listRevisionsMode = 0;
            this.maxResults = -1;
            maxRevisionResults = -1;
            maxSearchResults = -1;
            renameIfExists = false;
            includeExplicitShared = false;
            includePropertyGroups = false;
            deleteEnabled = false;
            searchMode = 0;
            overwriteEnabled = false;
            thumbnailFormat = 0;
            thumbnailMode = 0;
            thumbnailSize = 1;
            this.SetRequestContentType("application/json");
            accountInfo.J();
            filePath.Clear();
            workBuffer.Clear();
            tokenBuffer.Clear();
            cursor.Clear();
            revisionId.Clear();
            fileId.Clear();
            searchFilters.Clear();
            previewEntries.Clear();
            content.Reset();
            searchQuery.Clear();
            folderScope.Clear();
            locale.Clear();
            linkPassword.Clear();
            tagList.Clear();
            rootNamespaceId.Clear();
            lastResponse.Clear();
            destinationPath.Clear();
            accessToken.Clear();
            // Repeated so that a reset leaves the OAuth flow with the same endpoints the
            // constructor set.
            oauthFlow.g("https://www.dropbox.com/oauth2/authorize", "https://api.dropboxapi.com/oauth2/token", "");
        }
        public UploadState GetAccountInfo() {
            return accountInfo;
        }
        /// <summary>
        /// Keeps a local copy for GetAccessToken and also forwards the value to the base client.
        /// </summary>
        public override void SetAccessToken(string value) {
            accessToken.Set(value);
            base.SetAccessToken(value);
        }
        public override string GetAccessToken() {
            return accessToken.GetText();
        }
        public string GetFilePath() {
            return filePath.GetText();
        }
        /// <summary>
        /// A non-empty path clears any file id set earlier; an empty path leaves the id alone.
        /// Example: with id "id:abc" set, SetFilePath("/a") empties the id and stores "/a".
        /// </summary>
        public void SetFilePath(string value) {
            if (this.GetLength(value) > 0 && this.GetLength(GetFileId()) > 0) {
                SetFileId("");
            }
            filePath.Set(value);
        }
        public int GetCreateLinkVisibility() {
            return createLinkVisibility;
        }
        public void SetCreateLinkVisibility(int value) {
            if (value < 0 || value > 2) throw new ApiException(202, "CreateLinkVisibility must be set to 0, 1, or 2.");
            createLinkVisibility = value;
        }
        public int GetDownloadType() {
            return downloadType;
        }
        public void SetDownloadType(int value) {
            if (value < 0 || value > 2) throw new ApiException(202, "DownloadType must be set to 0, 1, or 2.");
            downloadType = value;
        }
        public string GetRevisionId() {
            return revisionId.GetText();
        }
        public void SetRevisionId(string value) {
            // The empty string is allowed so the value can be cleared. Otherwise IsRevision needs
            // more than four characters after the check, so "rev:" alone is rejected.
            if (this.GetLength(value) > 0 && !IsRevision(value)) throw new ApiException(202, "Invalid revision Id, must start with \"rev:\".");
            revisionId.Set(value);
        }
        public int GetListRevisionsMode() {
            return listRevisionsMode;
        }
        public void SetListRevisionsMode(int value) {
            if (value < 0 || value > 2) throw new ApiException(202, "ListRevisionsMode must be set to 0, 1, or 2.");
            listRevisionsMode = value;
        }
        public int GetMaxResults() {
            return this.maxResults;
        }
        public void SetMaxResults(int value) {
            // Accepts -1 or 1-2000. For 0, neither -1 nor >=1 holds, so it throws; for 2001 the
            // >2000 test throws.
            if (!(value == -1 || value >= 1) || value > 2000) throw new ApiException(202, "Valid values for MaxResults are -1 or 1-2000 (inclusive).");
            this.maxResults = value;
        }
        public int GetMaxRevisionResults() {
            return maxRevisionResults;
        }
        public void SetMaxRevisionResults(int value) {
            if (!(value == -1 || value >= 1) || value > 100) throw new ApiException(202, "Valid values for MaxRevisionResults are -1 or 1-100 (inclusive).");
            maxRevisionResults = value;
        }
        public int GetMaxSearchResults() {
            return maxSearchResults;
        }
        public void SetMaxSearchResults(int value) {
            if (!(value == -1 || value >= 1) || value > 1000) throw new ApiException(202, "Valid values for MaxSearchResults are -1 or 1-1000 (inclusive).");
            maxSearchResults = value;
        }
        public string GetFileId() {
            return fileId.GetText();
        }
        /// <summary>
        /// Mirrors SetFilePath. It calls SetFilePath with an empty string, which does not call back
        /// here, so there is no recursion.
        /// </summary>
        public void SetFileId(string value) {
            if (this.GetLength(value) > 0 && this.GetLength(GetFilePath()) > 0) {
                this.SetFilePath("");
            }
            fileId.Set(value);
        }
        /// <summary>
        /// Returns the live list; entries added here are read by BuildRequestUrl on each request.
        /// </summary>
        public ObjectList2 GetSearchFilters() {
            return searchFilters;
        }
        public bool IsDeleteEnabled() {
            return deleteEnabled;
        }
        public void SetDeleteEnabled(bool value) {
            deleteEnabled = value;
        }
        public byte[] GetContent() {
            return content.GetBytes();
        }
        public void SetContent(byte[] value) {
            content.Load(value);
        }
        public string GetSearchQuery() {
            return searchQuery.GetText();
        }
        public void SetSearchQuery(string value) {
            searchQuery.Set(value);
        }
        public ObjectList2 GetPreviewEntries() {
            return previewEntries;
        }
        public string GetFolderScope() {
            return folderScope.GetText();
        }
        public void SetFolderScope(string value) {
            folderScope.Set(value);
        }
        public string GetLocale() {
            return locale.GetText();
        }
        public void SetLocale(string value) {
            locale.Set(value);
        }
        public int GetSearchMode() {
            return searchMode;
        }
        public void SetSearchMode(int value) {
            if (value < 0 || value > 1) throw new ApiException(202, "SearchMode must be set to 0 or 1.");
            searchMode = value;
        }
        public string GetLinkPassword() {
            return linkPassword.GetText();
        }
        public void SetLinkPassword(string value) {
            linkPassword.Set(value);
        }
        public bool IsOverwriteEnabled() {
            return overwriteEnabled;
        }
        public void SetOverwriteEnabled(bool value) {
            overwriteEnabled = value;
        }
        public string GetRootNamespaceId() {
            return rootNamespaceId.GetText();
        }
        public void SetRootNamespaceId(string value) {
            rootNamespaceId.Set(value);
        }
        public ObjectList2 GetTagList() {
            return tagList;
        }
        public int GetThumbnailFormat() {
            return thumbnailFormat;
        }
        public void SetThumbnailFormat(int value) {
            if (value < 0 || value > 1) throw new ApiException(202, "ThumbnailFormat must be set to 0 or 1");
            thumbnailFormat = value;
        }
        public int GetThumbnailMode() {
            return thumbnailMode;
        }
        public void SetThumbnailMode(int value) {
            if (value < 0 || value > 2) throw new ApiException(202, "ThumbnailMode must be set to 0, 1, or 2.");
            thumbnailMode = value;
        }
        public int GetThumbnailSize() {
            return thumbnailSize;
        }
        public void SetThumbnailSize(int value) {
            if (value < 0 || value > 8) throw new ApiException(202, "ThumbnailSize must be set to a value in the range 0-8 (inclusive).");
            thumbnailSize = value;
        }
        public string GetDestinationPath() {
            return destinationPath.GetText();
        }
        public void SetDestinationPath(string value) {
            destinationPath.Set(value);
        }
        public OAuthConfig GetAuthSession() {
            return oauthFlow.H();
        }
        /// <summary>
        /// Creates a ReloadAccountStateMachine bound to this client with state -1.
        /// AsyncTaskMethodBuilder.Start runs it on the calling thread until its first incomplete
        /// await, and the returned Task completes when the machine finishes.
        /// </summary>
        public override System.Threading.Tasks.Task AuthorizeAsync() {
            DropboxFolderLister.ReloadAccountStateMachine machine = new DropboxFolderLister.ReloadAccountStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.owner = this;
            machine.state = -1;
            machine.builder.Start<DropboxFolderLister.ReloadAccountStateMachine>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// Same start pattern as AuthorizeAsync, but the request is stored on the machine and the
        /// builder is typed, so the Task yields a string.
        /// </summary>
        protected internal override System.Threading.Tasks.Task<string> ExecuteRequestAsync(CommandRequest request) {
            DropboxFolderLister.SendRequestBodyAsyncState machine = new DropboxFolderLister.SendRequestBodyAsyncState();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
            machine.owner = this;
            machine.request = request;
            machine.state = -1;
            machine.builder.Start<DropboxFolderLister.SendRequestBodyAsyncState>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// Both paths are passed unchanged to CopyResourceRunner.
        /// </summary>
        public System.Threading.Tasks.Task MoveAsync(string fromPath, string toPath) {
            return CopyResourceRunner(fromPath, toPath);
        }
        public System.Threading.Tasks.Task RevokeTokenAsync() {
            DropboxFolderLister.InitialSyncStateMachine machine = new DropboxFolderLister.InitialSyncStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.owner = this;
            machine.state = -1;
            machine.builder.Start<DropboxFolderLister.InitialSyncStateMachine>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// scope and redirectUri are stored in the machine's fromPath and toPath fields, in that
        /// order.
        /// </summary>
        public System.Threading.Tasks.Task<string> GetAuthUrlAsync(string scope, string redirectUri) {
            DropboxFolderLister.CopyResourceStateMachine machine = new DropboxFolderLister.CopyResourceStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
            machine.owner = this;
            machine.fromPath = scope;
            machine.toPath = redirectUri;
            machine.state = -1;
            machine.builder.Start<DropboxFolderLister.CopyResourceStateMachine>(ref machine);
            return machine.builder.Task;
        }
        public System.Threading.Tasks.Task<string> GetMetadataAsync(string path) {
            DropboxFolderLister.CreateFolderStateMachine machine = new DropboxFolderLister.CreateFolderStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
            machine.owner = this;
            machine.folderPath = path;
            machine.state = -1;
            machine.builder.Start<DropboxFolderLister.CreateFolderStateMachine>(ref machine);
            return machine.builder.Task;
        }
        public System.Threading.Tasks.Task<string> GetThumbnailAsync(string path) {
            DropboxFolderLister.CreateSharedLinkStateMachine machine = new DropboxFolderLister.CreateSharedLinkStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
            machine.owner = this;
            machine.resourcePath = path;
            machine.state = -1;
            machine.builder.Start<DropboxFolderLister.CreateSharedLinkStateMachine>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// This method and the ones that follow each return the task of a private method, passing
        /// their arguments unchanged; what each does is set by that target method.
        /// </summary>
        public System.Threading.Tasks.Task DeleteAsync(string path) {
            return DeleteResourceAsync(path);
        }
        public System.Threading.Tasks.Task CreateFolderAsync(string path) {
            return DownloadResourceAsync(path);
        }
        public System.Threading.Tasks.Task GetAccountInfoAsync() {
            return LoadAccountAsync();
        }
        public System.Threading.Tasks.Task CopyAsync(string path) {
            return GetLatestCursorAsync(path);
        }
        public System.Threading.Tasks.Task RestoreAsync(string path) {
            return ListResourceAsync(path);
        }
        public System.Threading.Tasks.Task SearchAsync(string path) {
            return FolderRequestAsync(path);
        }
        public System.Threading.Tasks.Task ListFolderAsync(string path) {
            return FolderOperationAsync(path);
        }
        public System.Threading.Tasks.Task GetSharedLinkAsync(string path) {
            return FileOperationAsync(path);
        }
        public System.Threading.Tasks.Task UnshareAsync(string path) {
            return PendingResourceStateMachine(path);
        }
        public System.Threading.Tasks.Task<string> DownloadFileAsync(string revision, string path) {
            return RevisionLookupRunner(revision, path);
        }
        public System.Threading.Tasks.Task GetRevisionsAsync(string url) {
            return RevokeSharedLinkRunner(url);
        }
        public System.Threading.Tasks.Task CreateSharedLinkAsync(string folderPath, string token) {
            return CreateFolderRunner(folderPath, token);
        }
        public System.Threading.Tasks.Task SaveFileAsync(string method, string requestPath, string token) {
            return SendRequestRunner(method, requestPath, token);
        }
        public System.Threading.Tasks.Task<string> GetFileLinkAsync(string fileName) {
            return UploadFileRunner(fileName);
        }
        /// <summary>
        /// Passes timeoutSeconds to LongPollRunner, whose Task&lt;bool&gt; is returned as-is.
        /// </summary>
        public System.Threading.Tasks.Task<bool> CheckQuotaAsync(int timeoutSeconds) {
            return LongPollRunner(timeoutSeconds);
        }
        /// <summary>
        /// Writes an accepted form of value into output or throws ApiException 604. Values that are
        /// empty, an id path, an id, or a revision are copied as-is when their flag allows. A
        /// relative path gets a leading slash and is then checked with IsValidPath. Example:
        /// "docs/" with only allowRelative becomes "docs", then "/docs", which passes.
        /// </summary>
        private void ValidatePath(string parameterName, string value, bool allowRelative, bool allowIdPath, bool allowId, bool allowRevision, bool allowEmpty, TextBuffer2 output) {
            TextBuffer2 text = new TextBuffer2();
            text.Set(value);
            // Only one trailing slash is removed, so "/" becomes empty and is then accepted only
            // when allowEmpty is set.
            if (text.Length() > 0 && text.CharAt(text.Length() - 1) == '/') {
                text.KeepRange(0, text.Length() - 1);
            }
            bool valid = (allowEmpty && text.Length() == 0)
                || (allowIdPath && IsIdPath(text.GetText()))
                || (allowId && IsId(text.GetText()))
                || (allowRevision && IsRevision(text.GetText()));
            if (valid) {
                output.Set(text.GetText());
            } else {
                if (allowRelative && text.Length() > 0) {
                    if (!(text.CharAt(0) == '/')) {
                        output.Set("/");
                    }
                    output.Append(text.GetText());
                    if (IsValidPath(output.GetText())) return;
                    // Cleared before throwing so a rejected path is not left in the caller's
                    // buffer.
                    output.Clear();
                }
                // Reuses text for the message; it quotes the value as given, not the trimmed form.
                text.Format("Invalid value \"%s\" provided for the '%s' parameter.", new object[] { value, parameterName });
                throw new ApiException(604, text.GetText());
            }
        }
        /// <summary>
        /// An empty key returns null. Otherwise it returns the first entry where the key matches
        /// entry.g() or entry.b() by CompareNames, or GetBody() by CompareNamesExact. The negated
        /// AND reduces to "either of the first two compares returns 0".
        /// </summary>
        private UploadPlan FindPreviewEntry(string key) {
            if (this.GetLength(key) == 0) return null; else {
                for (int index = 0; index < previewEntries.Count; index++) {
                    UploadPlan entry = (UploadPlan)previewEntries[index];
                    if (!(CompareNames(key, entry.g()) != 0 && this.CompareNamesExact(key, entry.GetBody()) != 0) || CompareNames(key, entry.b()) == 0) return entry;
                }
                return null;
            }
        }
        private System.Threading.Tasks.Task CacheEntryAsync(string name, UploadPlan entry) {
            return LoadCachedEntryAsync(name, entry);
        }
        /// <summary>
        /// Returns url unchanged when url, name or value is empty; otherwise it returns
        /// UrlBuilder's D result for the value.
        /// </summary>
        private string BuildQueryUrl(string url, string name, string value) {
            if (!(this.GetLength(url) != 0 && this.GetLength(name) != 0) || this.GetLength(value) == 0) return url; else {
                UrlBuilder builder = new UrlBuilder(url, name);
                return builder.D(value);
            }
        }
        /// <summary>
        /// "basic" gives 0 and "pro" gives 1; any other string, including an unknown one, gives 2.
        /// </summary>
        private int ParseAccountType(string value) {
            if (CompareNames(value, "basic") == 0) return 0; else if (CompareNames(value, "pro") == 0) return 1; else return 2;
        }
        /// <summary>
        /// Unrecognised strings give 4, which FormatVisibility writes back as "shared_folder_only".
        /// Example: "public" gives 0 and then "public" again, while "other" gives 4 and then
        /// "shared_folder_only".
        /// </summary>
        private int ParseVisibility(string value) {
            if (CompareNames(value, "public") == 0) return 0; else if (CompareNames(value, "team_only") == 0) return 1; else if (CompareNames(value, "password") == 0) return 2; else if (CompareNames(value, "team_and_password") == 0) return 3; else return 4;
        }
        /// <summary>
        /// 0 and any out-of-range number fall to the default branch and produce "public".
        /// </summary>
        private void FormatVisibility(int value, TextBuffer2 output) {
            switch (value) {
                case 1:
                    output.Set("team_only");
                    break;
                case 2:
                    output.Set("password");
                    break;
                case 3:
                    output.Set("team_and_password");
                    break;
                case 4:
                    output.Set("shared_folder_only");
                    break;
                default:
                    output.Set("public");
                    break;
            }
        }
        /// <summary>
        /// Only 1 and 2 map to strings. Value 0, which ResetProperties sets and
        /// SetListRevisionsMode accepts, throws 508 here.
        /// </summary>
        private void FormatRevisionsMode(int value, TextBuffer2 output) {
            if (value == 1) {
                output.Set("path");
            } else if (value == 2) {
                output.Set("id");
            } else throw new ApiException(508, "Invalid list revisions mode.");
        }
        /// <summary>
        /// Any value other than 1, including 0, is written as "active".
        /// </summary>
        private void FormatEntryState(int value, TextBuffer2 output) {
            if (value == 1) output.Set("deleted"); else output.Set("active");
        }
        /// <summary>
        /// Calls the two-argument GetMetadataAsync overload, not the public single-path method
        /// above.
        /// </summary>
        protected internal System.Threading.Tasks.Task ProcessEntryAsync(string path, UploadPlan options) {
            return GetMetadataAsync(path, options);
        }
        private void FormatThumbnailFormat(int value, TextBuffer2 output) {
            if (value == 1) output.Set("png"); else output.Set("jpeg");
        }
        private void FormatThumbnailMode(int value, TextBuffer2 output) {
            switch (value) {
                case 1:
                    output.Set("bestfit");
                    break;
                case 2:
                    output.Set("fitone_bestfit");
                    break;
                default:
                    output.Set("strict");
                    break;
            }
        }
        /// <summary>
        /// Value 1 has no case and falls to the default w64h64, along with anything outside 0-8.
        /// </summary>
        private void FormatThumbnailSize(int value, TextBuffer2 output) {
            switch (value) {
                case 0:
                    output.Set("w32h32");
                    break;
                case 2:
                    output.Set("w128h128");
                    break;
                case 3:
                    output.Set("w256h256");
                    break;
                case 4:
                    output.Set("w480h320");
                    break;
                case 5:
                    output.Set("w640h480");
                    break;
                case 6:
                    output.Set("w960h640");
                    break;
                case 7:
                    output.Set("w1024h768");
                    break;
                case 8:
                    output.Set("w2048h1536");
                    break;
                default:
                    output.Set("w64h64");
                    break;
            }
        }
        /// <summary>
        /// Empty is valid. Otherwise the value needs more than one character, a leading "/", and no
        /// "id:" anywhere. Examples: "/" fails on length, "/a" passes, and "/x/id:1" fails.
        /// </summary>
        private bool IsValidPath(string value) {
            int length = this.GetLength(value);
            return length == 0 || length > 1 && CompareStart("/", value, 1) == 0 && !value.Contains("id:");
        }
        /// <summary>
        /// Needs more than six characters, an "id:" prefix and a slash at index 4 or later. IndexOf
        /// from index 4 returns -1 or at least 4, so the test only rejects the case where no slash
        /// is found. Example: "id:abc/x" passes, "id:abcdef" fails.
        /// </summary>
        private bool IsIdPath(string value) {
            return this.GetLength(value) > 6 && CompareStart("id:", value, 3) == 0 && !(value.IndexOf('/', 4) < 4);
        }
        /// <summary>
        /// The no-slash rule makes this test and IsIdPath disjoint: "id:abc" is an id, and
        /// "id:abc/x" is only an id path.
        /// </summary>
        private bool IsId(string value) {
            return this.GetLength(value) > 3 && CompareStart("id:", value, 3) == 0 && value.IndexOf('/') == -1;
        }
        /// <summary>
        /// Needs the "rev:" prefix plus at least one more character.
        /// </summary>
        private bool IsRevision(string value) {
            return this.GetLength(value) > 4 && CompareStart("rev:", value, 4) == 0;
        }
        private System.Threading.Tasks.Task ListFolderInternalAsync(int mode, string path, string query) {
            return ListFolder(mode, path, query);
        }
        private System.Threading.Tasks.Task LoadSpaceAllocationAsync(UploadState sink) {
            return LoadSpaceUsageAsync(sink);
        }
        private System.Threading.Tasks.Task CheckPathAsync(TextBuffer2 source) {
            return NormalizeParentPathAsync(source);
        }
        private System.Threading.Tasks.Task UploadInternalAsync(string sourcePath, string targetPath) {
            return UploadFileAsync(sourcePath, targetPath);
        }
        private System.Threading.Tasks.Task StartSessionUploadAsync(long offset, string path) {
            return SessionUploadAsync(offset, path);
        }
        /// <summary>
        /// Forwards the chunk and its offset unchanged to UploadChunkAsync.
        /// </summary>
        protected internal override System.Threading.Tasks.Task WriteChunkAsync(ByteBuffer2 chunk, long offset) {
            return UploadChunkAsync(chunk, offset);
        }
        /// <summary>
        /// Trims the URL into output. Unless rawRequest is set, it passes each search filter to
        /// AddHeader, then strips the URL's query and passes each of its parts to AddHeader. It
        /// then appends every AdditionalHeaders entry as a URL-encoded query parameter.
        /// </summary>
        private void BuildRequestUrl(string url, TextBuffer2 output) {
            output.Set(url);
            output.Trim();
            if (rawRequest) return;
            int queryStart;
            for (int index = 0; index < searchFilters.Count; index++) {
                QueryParam param = (QueryParam)searchFilters[index];
                AddHeader(param.GetName(), param.GetValue());
            }
            queryStart = output.IndexOf('?');
            if (queryStart > -1) {
                StringList2 parts = new StringList2();
                ParseValues(output.SubstringFrom(queryStart + 1), "&", parts);
                // The query is cut off here so that only the rebuilt parameters follow the base
                // URL.
                output.KeepRange(0, queryStart);
                TextBuffer2 name = new TextBuffer2();
                TextBuffer2 value = new TextBuffer2();
                int partIndex = 0;
                while (partIndex < parts.Count()) {
                    name.Set(parts.Get(partIndex));
                    int separator = name.IndexOf('=');
                    // A part with no '=' or ending in '=' is passed whole as the name with an
                    // empty value; for example "a" gives name "a" and value "".
                    if (separator < 0 || !(separator < name.Length() - 1)) {
                        value.Clear();
                        AddHeader(name.GetText(), value.GetText());
                    } else if (separator > 0) {
                        value.Set(name.SubstringFrom(separator + 1));
                        name.KeepRange(0, separator);
                        AddHeader(name.GetText(), value.GetText());
                    }
                    partIndex++;
                }
            }
            for (int index = 0; index < AdditionalHeaders.Count; index++) {
                QueryParam param = (QueryParam)AdditionalHeaders[index];
                // The first parameter gets '?' and each later one '&'; there is only one '?'
                // because the original query was removed above.
                output.Append(index > 0 ? '&' : '?');
                output.AppendUrlEncoded(param.GetName());
                output.Append('=');
                output.AppendUrlEncoded(param.GetValue());
            }
        }
        /// <summary>
        /// Clears the three per-transfer flags before the base class resets its own transfer state.
        /// </summary>
        protected internal override void ResetTransferState() {
            omitAuthorization = false;
            omitContentType = false;
            rawRequest = false;
            base.ResetTransferState();
        }
        protected internal override System.Threading.Tasks.Task HandleRemoteErrorAsync(TextBuffer2 error) {
            return ReportErrorAsync(error);
        }
    }
}
