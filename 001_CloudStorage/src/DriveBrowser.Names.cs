using System.Runtime.CompilerServices;
using System.Threading.Tasks;

// DriveBrowser's (OneDrive over Microsoft Graph) second names: the short names under which its files reach its own
// fields and steps, the launchers of its async steps, and the public download entry that FileDownloader calls.
namespace CloudStorage {
	internal partial class DriveBrowser : IDriveSource {
		bool IDriveSource.IsTransferring() { return IsTransferring(); }

		// Paging state: continuation links of the delta, children, search and drive listings.
		private TextBuffer2 deltaNextLink = new TextBuffer2();
		private TextBuffer2 deltaLink = new TextBuffer2();
		private TextBuffer2 childrenNextLink = new TextBuffer2();
		private TextBuffer2 searchNextLink = new TextBuffer2();
		private TextBuffer2 drivesNextLink = new TextBuffer2();
		/// <summary>Listing kind of the last page request (see PagedDeltaSyncMachine); pages accumulate with AccumulatePages.</summary>
		private int lastListingKind = -1;
		private bool accumulateResults { get { return AccumulatePages; } }
		/// <summary>List the items shared with the user (their remoteItem) rather than a folder's children.</summary>
		private bool listSharedItems;
		// Upload session: its URL (ResumeURL) and the file-system times sent with the item.
		private TextBuffer2 uploadSessionUrl = new TextBuffer2();
		private TextBuffer2 fileSystemCreated = new TextBuffer2();
		private TextBuffer2 fileSystemModified = new TextBuffer2();
		// Copy monitor: status URL (CopyStatusURL), percent done, status and the new resource's id.
		private TextBuffer2 copyStatusUrl = new TextBuffer2();
		private TextBuffer2 copyPercentDone = new TextBuffer2();
		private TextBuffer2 copyStatus = new TextBuffer2();
		private TextBuffer2 copiedResourceId = new TextBuffer2();

		private TextBuffer2 baseUrl { get { return baseUrlValue; } }
		private TextBuffer2 groupId { get { return groupIdValue; } }
		private TextBuffer2 siteId { get { return siteIdValue; } }
		private TextBuffer2 userId { get { return userIdValue; } }
		private TextBuffer2 itemName { get { return itemNameValue; } }
		private TextBuffer2 remoteId { get { return remoteIdValue; } }
		private TextBuffer2 remotePath { get { return remotePathValue; } }
		private TextBuffer2 expiration { get { return expirationValue; } }
		private TextBuffer2 accessTokenSetting { get { return accessTokenValue; } }
		private ByteBuffer2 chunk { get { return chunkBuffer; } }
		private OAuthAuthorizer authorizer { get { return authClient; } }
		private int drivesScope { get { return listDrivesScope; } }
		private int maxResults { get { return maxResultsValue; } }
		/// <summary>Query values of a full URL given by the caller are decoded before they are written back.</summary>
		private bool decodeQuery { get { return decodeQueryValues; } set { decodeQueryValues = value; } }
		/// <summary>The request goes to a pre-authenticated URL: no Authorization header.</summary>
		private bool preAuthenticatedUrl { get { return skipAuthorization; } set { skipAuthorization = value; } }
		/// <summary>The URL is complete: no base URL and API version in front of it.</summary>
		private bool completeUrl { get { return omitApiVersion; } set { omitApiVersion = value; } }
		private bool skipQuery { get { return skipQueryParams; } set { skipQueryParams = value; } }

		private void SetDeltaNextLink(string value) { deltaNextLink.Set(value); }
		private void SetDeltaLink(string value) { deltaLink.Set(value); }
		private void SetChildrenNextLink(string value) { childrenNextLink.Set(value); }
		private void SetSearchNextLink(string value) { searchNextLink.Set(value); }
		private void SetDrivesNextLink(string value) { drivesNextLink.Set(value); }

		private string jf() { return GetRemoteId(); }
		private string jR() { return GetRemotePath(); }
		private void II() { ValidateResourceSelected(); }
		private void Ij() { SetConflictBehavior(); }
		private void Ix() { ParseUploadResponse(); }
		private void ct(TextBuffer2 url) { AppendDriveRoot(url); }
		private void X(string action, string extraPath, TextBuffer2 url) { AppendItemPath(action, extraPath, url); }
		private void H(string action, string itemId, string path, TextBuffer2 url) { AppendItemPathWithRoot(action, itemId, path, url); }
		private void i(string path, TextBuffer2 url) { AppendQueryString(path, url); }
		private void q(long first, long last, long total) { SetContentRange(first, last, total); }
		private int x(string method, int defaultMethod) { return ParseHttpMethod(method, defaultMethod); }
		private ItemSink c(string id, string name) { return FindResource(id, name); }
		private int cI(string value) { return ParseRiskLevel(value); }
		private int cO(string value) { return ParseAccountType(value); }
		private void dO() { ClearEntries(); }
		private void Gf(SessionInfo drive) { AddEntry(drive); }
		private void ds() { ClearResources(); }
		private void Gm(ItemSink item) { AddResource(item); }
		private void u(string id, string name, string description, int driveType, string ownerId, string ownerName) { RaiseDriveList(id, name, description, driveType, ownerId, ownerName); }

		private Task a(int listing, string searchText) { return PagedDeltaSyncMachine(listing, searchText); }
		/// <summary>The changes since the delta token ("latest" after SelectLatest).</summary>
		private Task ju() { return PagedDeltaSyncMachine(0, ""); }
		private Task jS() { return ItemListLoader(); }
		private Task jz() { return RemoteItemListLoader(); }
		private Task R(string prefix, SessionInfo target) { return ItemPropertiesReader(prefix, target); }
		private Task cV(ItemSink item) { return MetadataUpdater(item); }
		private Task D(ItemSink item, bool isNewUpload) { return ContentReader(item, isNewUpload); }
		private Task U(long length, string tempFile) { return ChunkRangeUploader(length, tempFile); }

		// TransferBase's and ClientBase's steps, as DriveBrowser does them.
		protected internal override Task WriteBytesAsync(string url, int method, byte[] data, int length, bool retry) { return ContentWriter(url, method, data, length, retry); }
		protected internal override Task HandleRemoteErrorAsync(TextBuffer2 response) { return ThrowServerErrorAsync(response); }
		protected internal override Task SendFragmentAsync(ByteBuffer2 fragment, long totalLength) { return FragmentUploader(fragment, totalLength); }

		/// <summary>Reads the item at prefix of the response ("/json" or a list element) into item.</summary>
		private Task ReadItemAsync(string prefix, ItemSink item) {
			FetchStateMachine machine = new FetchStateMachine();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			machine.ItemId = prefix;
			machine.Sink = item;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		/// <summary>Creates the upload session of an item (its URL into uploadSessionUrl); isOverwrite: a new item by name.</summary>
		private Task CreateUploadSessionAsync(ItemSink item, bool isOverwrite) {
			UploadSessionCreator machine = new UploadSessionCreator();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			machine.Sink = item;
			machine.isOverwrite = isOverwrite;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		/// <summary>Turns the folder id "root" into the drive root's real id.</summary>
		private Task ResolveRootIdAsync(TextBuffer2 folderId) {
			RootIdReader machine = new RootIdReader();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			machine.Buffer = folderId;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		/// <summary>Reads an item's metadata (GET of the item by id, else by path, else by name under the root) into item.</summary>
		private async Task ReadItemMetadataAsync(string id, string path, string name, ItemSink item) {
			TextBuffer2 url = new TextBuffer2();
			BuildItemPath("", id, path, name, "", url);
			await SendCommandAsync(url.GetText(), 1, "");
			await ReadItemAsync("/json", item);
		}

		/// <summary>Downloads the selected item's content (GET .../content, which redirects to the file), size bytes,
		/// from StartByte on, to the download stream or local file.</summary>
		private async Task DownloadContentAsync(long size) {
			TextBuffer2 url = new TextBuffer2();
			TextBuffer2 headers = new TextBuffer2();
			TextBuffer2 saved = new TextBuffer2();
			X("content", "", url);
			ResumeIfNeeded(true);
			saved.Set(GetOtherHeaders());
			try {
				if (StartByte > 0) {
					headers.Set(saved.GetText());
					if (headers.Length() > 0 && !headers.EndsWith("\r\n")) headers.Append("\r\n");
					headers.Append("Range: bytes=");
					headers.Append(StartByte);
					headers.Append("-\r\n");
					SetOtherHeaders(headers.GetText());
				}
				BeginTransferAt(true, size);
				await SendRequestAsync2(url.GetText(), 1, "", false);
			} finally {
				SetOtherHeaders(saved.GetText());
				FinishTransfer();
			}
			await StartUploadAsync(chunkBuffer, true);
		}

		/// <summary>Moves the selected item under parentId (PATCH parentReference), or copies it there (POST .../copy;
		/// the copy runs on the service and its status URL is kept for MonitorCopyStatus), renamed when newName is set.</summary>
		private async Task MoveOrCopyAsync(string parentId, string newName, bool copy) {
			TextBuffer2 url = new TextBuffer2();
			TextBuffer2 id = new TextBuffer2();
			id.Set(parentId);
			await ResolveRootIdAsync(id);
			X(copy ? "copy" : "", "", url);
			Ij();
			this.StartNewRequest();
			await JsonBody.BeginObjectAsync();
			await JsonBody.WriteNameAsync("parentReference");
			await JsonBody.BeginObjectAsync();
			await JsonBody.WritePropertyAsync("id", id.GetText(), 2);
			await JsonBody.EndObjectAsync();
			await JsonBody.WritePropertyAsync("name", newName, 2);
			if (!copy) await JsonBody.WritePropertyAsync("@microsoft.graph.conflictBehavior", conflictBehavior.GetText(), 2);
			else AddHeader("@microsoft.graph.conflictBehavior", conflictBehavior.GetText());
			await JsonBody.EndObjectAsync();
			await SendCommandAsync(url.GetText(), copy ? 2 : 7, JsonBody.ToJson());
			if (copy) copyStatusUrl.Set(GetHeaderValue("Location"));
		}

		/// <summary>Downloads the file at path (FileDownloader's entry): resolves the item, then streams its content.</summary>
		public Task DownloadFileAsync(string path) {
			SetRemoteId("");
			SetRemotePath(path);
			DownloadItemStateMachine machine = new DownloadItemStateMachine();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.owner = this;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		private sealed partial class FetchStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveBrowser Owner;
			public string ItemId;
			public ItemSink Sink;
			private TextBuffer2 pathBuilder;
			private TaskAwaiter<bool> pendingAwaiter;
			private int loopIndex;
			private ItemSink sharedItem;
			private ItemSink fileSink;
			private bool hasChildCount, hasCreatedTime, hasFolder, hasCrc32, hasCreated, hasSearch, hasChildren, hasDeleted, hasETag, hasId;
			private bool hasMimeType, hasLastModified, hasDescription, hasId2, hasParentPath, hasParent, hasDrive, hasSize, hasRemote, hasCreated2;
		}
	}
}
