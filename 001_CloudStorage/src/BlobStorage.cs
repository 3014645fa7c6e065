/*
 * Drives the blob service behind the default .core.windows.net endpoint through one stateful
 * object. Callers set properties such as account, container, lease, snapshot, metadata and flags,
 * then call an operation. The operation builds its URL with BuildUrl, queues query parameters and
 * headers, and sends through SendTextRequest, UploadData or SendRequestBody. SendRequestBody
 * merges the custom query parameters, rebuilds the URL, parses the extra header text and picks the
 * authorization before the request goes out, and it resets the request state in every case.
 * Responses refill the shared collections (blobs, containers, blocks, pageRanges, metadata,
 * signedIdentifiers) and fire listener events. Block-blob uploads over the size limit pass through
 * UploadInBlocks, SendBufferedContent and PutBlock, and end in CommitBlockList.
 */
using System;

namespace CloudStorage {
	/// <summary>
	/// Most operations take few arguments and read the fields below, so a call's result depends on
	/// the properties set before it. Each parsed list is also reported through the Fire methods.
	/// Those calls reach the owner only when the owner implements IBlobListener.
	/// </summary>
	internal class BlobStorage : StorageOperation, IBlobListener, IBlobSettings, IBlobEvents {
		/// <summary>
		/// Stays -1 until FetchBlobProperties reads x-ms-blob-committed-block-count. It can only be
		/// read, through the "AppendedBlockCount" setting in VX.
		/// </summary>
		private long appendedBlockCount;
		private bool autoAddBlocks;
		private bool encodeBlockIds;
		private bool includeSnapshots;
		private bool includeSoftDeleted;
		private bool includeUncommittedBlobs;
		/// <summary>
		/// Holds -1 unless the last LeaseBlob call was a break (action 4). In that case it holds
		/// the x-ms-lease-time value from the response.
		/// </summary>
		private int leaseBreakPeriod;
		private bool listWithMetadata;
		/// <summary>
		/// -1 means no maxresults parameter is sent, because ListBlobs and ListContainers add it
		/// only when the value is above 0.
		/// </summary>
		private int maxResults;
		private bool sendMetadata;
		private bool sendMetadataOnCopy;
		private bool sendMetadataOnPutBlockList;
		private bool sendMetadataOnSnapshot;
		/// <summary>
		/// Block-blob data larger than this many bytes is uploaded as blocks by CreateBlob. -1
		/// turns block splitting off, and direct uploads are then capped at 5 GB.
		/// </summary>
		private long simpleUploadLimit;
		/// <summary>
		/// When true, ListBlobs keeps BlobPrefix names in prefixList so they can be read through
		/// the "Prefix" and "PrefixCount" settings. When false, prefixes are only reported through
		/// FirePrefixList.
		/// </summary>
		private bool storePrefixList;
		private bool useHttps;
		private AuthSigner signer;
		private OAuthClient2 oauth;
		/// <summary>
		/// Each ConnectionInfo entry reuses its fields for one access policy: Server holds Id, User
		/// holds Start, Password holds Expiry and Database holds Permission. ParseSignedIdentifiers
		/// and SetContainerAccessPolicy must keep this mapping the same.
		/// </summary>
		private ObjectList signedIdentifiers = new ObjectList();
		private ObjectList blobs = new ObjectList();
		/// <summary>
		/// Holds BlockEntry items with Id and list type. ParseBlockListString and the auto-add in
		/// PutBlock fill it, ParseBlockList refills it from a response, and CommitBlockList writes
		/// it out in order.
		/// </summary>
		private ObjectList blocks = new ObjectList();
		private ObjectList containers = new ObjectList();
		private ObjectList metadata = new ObjectList();
		private ObjectList pageRanges = new ObjectList();
		private ObjectList queryParameters = new ObjectList();
		private TextBuffer accessKey = new TextBuffer();
		private TextBuffer account = new TextBuffer();
		private TextBuffer apiVersion = new TextBuffer();
		private ByteBuffer blobData = new ByteBuffer();
		private TextBuffer delimiter = new TextBuffer();
		/// <summary>
		/// Paging cursor for ListBlobs. A non-empty value continues from the previous page, and the
		/// value is cleared when the response has no NextMarker.
		/// </summary>
		private TextBuffer blobMarker = new TextBuffer();
		/// <summary>
		/// Splits the block list string given to CommitBlockList. With the default ",", "C:a,U:b"
		/// yields two items.
		/// </summary>
		private TextBuffer blockListSeparator = new TextBuffer();
		private TextBuffer container = new TextBuffer();
		private TextBuffer containerMarker = new TextBuffer();
		private TextBuffer copyId = new TextBuffer();
		private TextBuffer copyProgress = new TextBuffer();
		private TextBuffer copySourceUrl = new TextBuffer();
		private TextBuffer copyStatus = new TextBuffer();
		private TextBuffer copyStatusDesc = new TextBuffer();
		private TextBuffer endpoint = new TextBuffer();
		private TextBuffer ifMatch = new TextBuffer();
		private TextBuffer leaseId = new TextBuffer();
		private TextBuffer dateFormat = new TextBuffer();
		private TextBuffer prefix = new TextBuffer();
		private StringList prefixList = new StringList();
		private TextBuffer previousSnapshot = new TextBuffer();
		private TextBuffer sharedAccessSignature = new TextBuffer();
		private TextBuffer snapshot = new TextBuffer();
		private TextBuffer authorization = new TextBuffer();
		/// <summary>
		/// Raw header text in "Name: value" lines separated by CRLF. AddRequestHeaders parses it
		/// into the outgoing headers, and CommitBlockList checks it for caller-set x-ms-blob-
		/// headers.
		/// </summary>
		private TextBuffer otherHeaders = new TextBuffer();
		/// <summary>
		/// Set only when the owner implements IBlobListener. Otherwise every Fire method does
		/// nothing.
		/// </summary>
		private IBlobListener listener = null;
		/// <summary>
		/// Names the blob for SendBufferedContent while UploadInBlocks runs. The finally block of
		/// UploadInBlocks clears it.
		/// </summary>
		private TextBuffer uploadBlobName = new TextBuffer();
		/// <summary>
		/// The owner becomes the event listener when it implements IBlobListener. The signer and
		/// the OAuth client are built from the same settings object before the fields get their
		/// defaults.
		/// </summary>
		public BlobStorage (object owner, object settings) : base(owner, settings) {
			if (owner is IBlobListener) listener = (IBlobListener) owner;
			signer = new AuthSigner (settings);
			oauth = new OAuthClient2 (null, settings, this);
			oauth.ConfigureParams ("", "", "");
			this.InitializeFields ();
		}

		/// <summary>
		/// Shared by the constructor and Reset, so both leave the object in the same default state.
		/// Collections, buffers and flags are cleared, and the API version, separator and endpoint
		/// get their starting values.
		/// </summary>
		private void InitializeFields () {
			appendedBlockCount = -1L;
			autoAddBlocks = true;
			this.encodeBlockIds = true;
			base.E = 104857600;
			includeSnapshots = false;
			includeSoftDeleted = false;
			includeUncommittedBlobs = false;
			leaseBreakPeriod = -1;
			listWithMetadata = false;
			this.maxResults = -1;
			this.prefixList.Clear ();
			rde = true;
			sendMetadata = false;
			sendMetadataOnCopy = false;
			sendMetadataOnPutBlockList = false;
			sendMetadataOnSnapshot = false;
			// 268435456 bytes (256 MiB). CreateBlob switches to block upload above this size
			// unless the limit is -1.
			simpleUploadLimit = 268435456L;
			storePrefixList = false;
			useHttps = true;
			accessKey.Clear ();
			signedIdentifiers.Clear ();
			account.Clear ();
			apiVersion.Set ("2019-12-12");
			blobs.Clear ();
			blobData.Clear ();
			delimiter.Clear ();
			blobMarker.Clear ();
			blocks.Clear ();
			blockListSeparator.Set (",");
			container.Clear ();
			containers.Clear ();
			containerMarker.Clear ();
			this.copyId.Clear ();
			copyProgress.Clear ();
			copySourceUrl.Clear ();
			this.copyStatus.Clear ();
			copyStatusDesc.Clear ();
			dateFormat.Clear ();
			endpoint.Set (".core.windows.net");
			ifMatch.Clear ();
			leaseId.Clear ();
			metadata.Clear ();
			uploadBlobName.Clear ();
			prefix.Clear ();
			previousSnapshot.Clear ();
			pageRanges.Clear ();
			this.queryParameters.Clear ();
			sharedAccessSignature.Clear ();
			this.snapshot.Clear ();
			authorization.Clear ();
			this.otherHeaders.Clear ();
			oauth.ConfigureParams ("", "", "");
		}

		public string GetAccessKey () {
			return accessKey.GetText ();
		}

		public void SetAccessKey (string value) {
			accessKey.Set (value);
		}

		public ObjectList GetSignedIdentifiers () {
			return signedIdentifiers;
		}

		public string GetAccount () {
			return account.GetText ();
		}

		public void SetAccount (string value) {
			account.Set (value);
		}

		public string GetApiVersion () {
			return apiVersion.GetText ();
		}

		public void SetApiVersion (string value) {
			apiVersion.Set (value);
		}

		public string GetAuthorization () {
			return authorization.GetText ();
		}

		public void SetAuthorization (string value) {
			authorization.Set (value);
		}

		public ObjectList GetBlobs () {
			return blobs;
		}

		public byte[] GetBlobData () {
			return blobData.ToArray ();
		}

		public void SetBlobData (byte[] value) {
			blobData.Set (value);
		}

		public string GetDelimiter () {
			return delimiter.GetText ();
		}

		public void SetDelimiter (string value) {
			delimiter.Set (value);
		}

		public string GetBlobMarker () {
			return blobMarker.GetText ();
		}

		public void SetBlobMarker (string value) {
			blobMarker.Set (value);
		}

		public ObjectList GetBlocks () {
			return blocks;
		}

		public string GetContainer () {
			return container.GetText ();
		}

		/// <summary>
		/// Every "/" is removed before trimming, so "docs/" and "/docs" both become "docs". A
		/// container name can therefore never add a path segment in BuildUrl.
		/// </summary>
		public void SetContainer (string value) {
			container.Set (value);
			container.Replace ("/", "");
			container.Trim ();
		}

		public ObjectList GetContainers () {
			return containers;
		}

		public string GetContainerMarker () {
			return containerMarker.GetText ();
		}

		public void SetContainerMarker (string value) {
			containerMarker.Set (value);
		}

		public string GetEndpoint () {
			return endpoint.GetText ();
		}

		/// <summary>
		/// An empty or blank value falls back to ".core.windows.net". One trailing slash is
		/// dropped, because BuildUrl appends its own "/" after the endpoint. For example,
		/// ".example.net/" becomes ".example.net".
		/// </summary>
		public void SetEndpoint (string value) {
			endpoint.Set (value);
			endpoint.Trim ();
			if (endpoint.Length () == 0) {
				endpoint.Set (".core.windows.net");
			} else if (endpoint.EndsWith ("/")) {
				endpoint.KeepRange (0, endpoint.Length () - 1);
			}
		}

		public string GetLeaseId () {
			return leaseId.GetText ();
		}

		public void SetLeaseId (string value) {
			leaseId.Set (value);
		}

		private int GetMaxResults () {
			return this.maxResults;
		}

		/// <summary>
		/// Accepts only -1 or 1 through 5000. For example, 0, -2 and 5001 all throw 202. This
		/// setter is private and is reached only through the "MaxResults" setting in VX.
		/// </summary>
		private void SetMaxResults (int value) {
			if (! (value == - 1 || value >= 1) || value > 5000) throw new ServiceException (202, "Valid values for MaxResults are -1 or 1-5000 (inclusive).");
			this.maxResults = value;
		}

		public ObjectList GetMetadata () {
			return metadata;
		}

		public string GetResponseHeaders () {
			return this.otherHeaders.GetText ();
		}

		public void SetResponseHeaders (string value) {
			this.otherHeaders.Set (value);
		}

		public ObjectList GetPageRanges () {
			return pageRanges;
		}

		public string GetPrefix () {
			return prefix.GetText ();
		}

		public void SetPrefix (string value) {
			prefix.Set (value);
		}

		public ObjectList GetQueryParameters () {
			return this.queryParameters;
		}

		public string GetRange () {
			return byteRange.GetText ();
		}

		public void SetRange (string value) {
			byteRange.Set (value);
		}

		public string GetSharedAccessSignature () {
			return sharedAccessSignature.GetText ();
		}

		public long GetSimpleUploadLimit () {
			return simpleUploadLimit;
		}

		/// <summary>
		/// The range is -1 through 5368709120. Any other value throws 202, and the stored limit
		/// stays unchanged.
		/// </summary>
		public void SetSimpleUploadLimit (long value) {
			if (value < - 1L || value > 5368709120L) throw new ServiceException (202, "Invalid SimpleUploadLimit value.");
			simpleUploadLimit = value;
		}

		public string GetSnapshot () {
			return this.snapshot.GetText ();
		}

		public void SetSnapshot (string value) {
			this.snapshot.Set (value);
		}

		public bool GetStorePrefixList () {
			return storePrefixList;
		}

		public void SetStorePrefixList (bool value) {
			storePrefixList = value;
		}

		public bool GetUseHttps () {
			return useHttps;
		}

		public void SetUseHttps (bool value) {
			useHttps = value;
		}

		public ClientProfile GetLogStream () {
			return oauth.GetParameters ();
		}

		/// <summary>
		/// The base state is reset first, then this class restores its own defaults and
		/// reconfigures the OAuth client.
		/// </summary>
		public override void Reset () {
			base.Reset ();
			this.InitializeFields ();
		}

		/// <summary>
		/// Dispatches a named setting by name. A get returns the text value. A set stores the value
		/// and falls through to return "". Read-only names are matched only when IsGet is true. A
		/// set with such a name skips its branch and continues down the chain to the OAuth client
		/// or the base class.
		/// </summary>
		protected internal override string VX (ConfigLine setting) {
			if (setting.Is ("APIVersion")) {
				if (setting.IsGet ()) return GetApiVersion ();
				SetApiVersion (setting.GetValue ());
			} else if (setting.Is ("AppendedBlockCount") && setting.IsGet ()) {
				return appendedBlockCount.ToString () ?? "";
			} else if (setting.Is ("AutoAddBlocks")) {
				if (setting.IsGet ()) return autoAddBlocks ? "True" : "False";
				autoAddBlocks = setting.BoolValue ();
			} else if (setting.Is ("BlobAccessTier") && setting.IsGet ()) {
				int index = setting.getIndex ();
				// Indexed settings read from the current blobs collection. With 3 items, indexes 0
				// to 2 are valid, and -1 or 3 throws 605.
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				return ((BlobItem) blobs [index]).GetAccessTier ();
			} else if (setting.Is ("BlobAccessTierChanged") && setting.IsGet ()) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				return ((BlobItem) blobs [index]).GetAccessTierChangeTime ();
			} else if (setting.Is ("BlobAccessTierInferred") && setting.IsGet ()) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				return ((BlobItem) blobs [index]).GetAccessTierInferred () ? "True" : "False";
			} else if (setting.Is ("BlobArchiveStatus") && setting.IsGet ()) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				return ((BlobItem) blobs [index]).GetArchiveStatus ();
			} else if (setting.Is ("BlobCacheControl")) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				BlobItem item = (BlobItem) blobs [index];
				if (setting.IsGet ()) return item.GetCacheControl ();
				item.SetCacheControl (setting.GetValue ());
			} else if (setting.Is ("BlobContentLanguage")) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				BlobItem item = (BlobItem) blobs [index];
				if (setting.IsGet ()) return item.GetContentLanguage ();
				item.SetContentLanguage (setting.GetValue ());
			} else if (setting.Is ("BlobRetentionDaysLeft") && setting.IsGet ()) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				return ((BlobItem) blobs [index]).GetRetentionDays ().ToString () ?? "";
			} else if (setting.Is ("BlobSoftDeleteTime") && setting.IsGet ()) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < blobs.Count)) throw new ServiceException (605, "Invalid index.");
				return ((BlobItem) blobs [index]).GetDeletedTime ();
			} else if (setting.Is ("BlockListStringSeparator")) {
				if (setting.IsGet ()) return blockListSeparator.GetText ();
				blockListSeparator.Set (setting.GetValue ());
			} else if (setting.Is ("CopyId") && setting.IsGet ()) {
				return this.copyId.GetText ();
			} else if (setting.Is ("CopyProgress") && setting.IsGet ()) {
				return copyProgress.GetText ();
			} else if (setting.Is ("CopyStatus") && setting.IsGet ()) {
				return this.copyStatus.GetText ();
			} else if (setting.Is ("CopySourceURL")) {
				if (setting.IsGet ()) return copySourceUrl.GetText ();
				copySourceUrl.Set (setting.GetValue ());
			} else if (setting.Is ("CopyStatusDesc") && setting.IsGet ()) {
				return copyStatusDesc.GetText ();
			} else if (setting.Is ("EncodeBlockIds")) {
				if (setting.IsGet ()) return this.encodeBlockIds ? "True" : "False";
				this.encodeBlockIds = setting.BoolValue ();
			} else if (setting.Is ("Endpoint")) {
				if (setting.IsGet ()) return GetEndpoint ();
				this.SetEndpoint (setting.GetValue ());
			} else if (setting.Is ("IfMatch")) {
				if (setting.IsGet ()) return ifMatch.GetText ();
				ifMatch.Set (setting.GetValue ());
			} else if (setting.Is ("IncludeSnapshots")) {
				if (setting.IsGet ()) return includeSnapshots ? "True" : "False";
				includeSnapshots = setting.BoolValue ();
			} else if (setting.Is ("IncludeSoftDeleted")) {
				if (setting.IsGet ()) return includeSoftDeleted ? "True" : "False";
				includeSoftDeleted = setting.BoolValue ();
			} else if (setting.Is ("IncludeUncommittedBlobs")) {
				if (setting.IsGet ()) return includeUncommittedBlobs ? "True" : "False";
				includeUncommittedBlobs = setting.BoolValue ();
			} else if (setting.Is ("LastStringToSign") && setting.IsGet ()) {
				return signer.n ();
			} else if (setting.Is ("LeaseBreakPeriod") && setting.IsGet ()) {
				return leaseBreakPeriod.ToString () ?? "";
			} else if (setting.Is ("ListWithMetadata")) {
				if (setting.IsGet ()) return listWithMetadata ? "True" : "False";
				listWithMetadata = setting.BoolValue ();
			} else if (setting.Is ("MaxResults")) {
				if (setting.IsGet ()) return GetMaxResults ().ToString () ?? "";
				this.SetMaxResults (setting.IntValue ());
			} else if (setting.Is ("PageRangeCleared") && setting.IsGet ()) {
				int index = setting.getIndex ();
				if (index < 0 || ! (index < pageRanges.Count)) throw new ServiceException (605, "Invalid index.");
				return ((PageRange) pageRanges [index]).GetCleared () ? "True" : "False";
			} else if (setting.Is ("Prefix") && setting.IsGet ()) {
				int index = setting.getIndex ();
				// Reads from prefixList, which is filled only when StorePrefixList is on. With it
				// off, PrefixCount is 0 and any index throws 605.
				if (index < 0 || ! (index < this.prefixList.GetCount ())) throw new ServiceException (605, "Invalid index.");
				return this.prefixList.Get (index);
			} else if (setting.Is ("PrefixCount") && setting.IsGet ()) {
				return this.prefixList.GetCount ().ToString () ?? "";
			} else if (setting.Is ("PreviousSnapshot")) {
				if (setting.IsGet ()) return previousSnapshot.GetText ();
				previousSnapshot.Set (setting.GetValue ());
			} else if (setting.Is ("SendMetadata")) {
				if (setting.IsGet ()) return sendMetadata ? "True" : "False";
				sendMetadata = setting.BoolValue ();
			} else if (setting.Is ("SendMetadataOnCopy")) {
				if (setting.IsGet ()) return sendMetadataOnCopy ? "True" : "False";
				sendMetadataOnCopy = setting.BoolValue ();
			} else if (setting.Is ("SendMetadataOnPutBlockList")) {
				if (setting.IsGet ()) return sendMetadataOnPutBlockList ? "True" : "False";
				sendMetadataOnPutBlockList = setting.BoolValue ();
			} else if (setting.Is ("SendMetadataOnSnapshot")) {
				if (setting.IsGet ()) return sendMetadataOnSnapshot ? "True" : "False";
				sendMetadataOnSnapshot = setting.BoolValue ();
			} else if (setting.Is ("SharedAccessSignature")) {
				if (setting.IsGet ()) return sharedAccessSignature.GetText ();
				sharedAccessSignature.Set (setting.GetValue ());
			} else if (setting.Is ("SimpleUploadLimit")) {
				if (setting.IsGet ()) return GetSimpleUploadLimit ().ToString () ?? "";
				this.SetSimpleUploadLimit (setting.LongValue ());
			} else if (setting.Is ("StorePrefixList")) {
				if (setting.IsGet ()) return GetStorePrefixList () ? "True" : "False";
				this.SetStorePrefixList (setting.BoolValue ());
			} else if (setting.Is ("DateFormat")) {
				if (setting.IsGet ()) return dateFormat.GetText ();
				dateFormat.Set (setting.GetValue ());
			} else if (oauth != null && oauth.IsUnknownProperty (setting)) {
				return oauth.ProcessSetting (setting);
			} else if (setting.Is ("LogLevel")) {
				if (setting.IsGet ()) return base.VX (setting);
				oauth.ProcessSetting (setting);
				return base.VX (setting);
			} else return base.VX (setting);
			// Reached only after a set branch has stored its value.
			return "";
		}

		/// <summary>
		/// Sends comp=copy with the given copy Id and the abort action. The lease Id is added when
		/// one is set, because a leased destination blob needs it.
		/// </summary>
		public void AbortCopyBlob (string destBlob, string copyIdValue) {
			CheckContainer ();
			this.RequireValue (destBlob, "DestBlob must be specified when calling this method.", true);
			RequireValue (copyIdValue, "CopyId must be specified when calling this method.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), destBlob, url);
			AddParam ("comp", "copy");
			AddParam ("copyid", copyIdValue);
			this.AddHeader ("x-ms-copy-action", "abort");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// Types 0, 1 and 2 are written by BlockListTypeToString as Committed, Uncommitted and
		/// Latest elements in CommitBlockList. Entries are appended, so duplicates stay in the
		/// list.
		/// </summary>
		public void AddBlockToList (string id, int blockListType) {
			RequireValue (id, "Id must be specified when calling this method.");
			if (blockListType < 0 || blockListType > 2) throw new ServiceException (202, "BlockListType must be 0, 1, or 2.");
			BlockEntry entry = new BlockEntry ();
			entry.SetId (id);
			entry.SetListType (blockListType);
			blocks.Add (entry);
		}

		/// <summary>
		/// Entries are appended, so adding the same name twice keeps both entries. Whether a name
		/// gets the x-ms-meta- prefix is decided later, in AddMetadataHeaders.
		/// </summary>
		public void AddMetadata (string name, string value) {
			MetadataEntry2 entry = new MetadataEntry2 ();
			entry.SetName (name);
			entry.SetValue (value);
			metadata.Add (entry);
		}

		public void AddQueryParameter (string name, string value) {
			this.SetNameValue (this.queryParameters, name, value, false);
		}

		/// <summary>
		/// The body comes from blobData or the upload stream through UploadData, with no temp-file
		/// staging. IfMatch is passed as If-Match so the append can be made conditional.
		/// </summary>
		public void AppendBlock (string appendBlob) {
			CheckContainer ();
			this.RequireValue (appendBlob, "AppendBlob must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), appendBlob, url);
			AddParam ("comp", "appendblock");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			UploadData (url.GetText (), false);
		}

		/// <summary>
		/// Forces a token fetch through FetchAccessToken(true) and installs the result as the base
		/// auth token right away.
		/// </summary>
		public void FlushLogs () {
			oauth.FetchAccessToken (true);
			base.SetAuthToken (oauth.GetAccessToken ());
		}

		/// <summary>
		/// Page ranges are inclusive byte spans. For byteOffset 1024 and pageCount 2, end = 1024 +
		/// 2*512 - 1 = 2047, and the header is "bytes=1024-2047". A byteOffset of 1000 throws
		/// because it is not a multiple of 512.
		/// </summary>
		public void ClearPages (string pageBlob, long byteOffset, long pageCount) {
			CheckContainer ();
			this.RequireValue (pageBlob, "PageBlob must be specified when calling this method.", true);
			if (byteOffset < 0 || byteOffset % 512 != 0) throw new ServiceException (202, "ByteOffset must be greater than or equal to 0, and a multiple of 512.");
			if (pageCount < 1) throw new ServiceException (202, "PageCount must be greater than or equal to 1.");
			TextBuffer url = new TextBuffer ();
			long end = byteOffset + pageCount * 512 - 1;
			this.BuildUrl (container.GetText (), pageBlob, url);
			AddParam ("comp", "page");
			this.AddHeader ("x-ms-page-write", "clear");
			scratchText.Format ("bytes=%lld-%lld", new object[] { byteOffset, end});
			this.AddHeader ("x-ms-range", scratchText.GetText ());
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());

			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// With no CopySourceURL, the source is srcBlob in Container, so both must be set. With
		/// CopySourceURL set, only a destination container is needed, from either Container or
		/// destContainer.
		/// </summary>
		public string StartCopyBlob (string srcBlob, string destBlob, string destContainer) {
			if (copySourceUrl.Length () == 0) {
				CheckContainer ();
				this.RequireValue (srcBlob, "SrcBlob must be specified when calling this method.", true);
			} else if (container.Length () == 0 && GetLength (destContainer) == 0) throw new ServiceException (202, "The destination container must be specified using the Container property or DestContainer when CopySourceURL is set.");
			this.RequireValue (destBlob, "DestBlob must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer ();

			if (copySourceUrl.Length () > 0) {
				this.AddHeader ("x-ms-copy-source", copySourceUrl.GetText ());
			} else {
				// The source URL is always built with https, whatever UseHttps says. The finally
				// block restores the caller's setting even if BuildUrl throws for a missing
				// account.
				bool oldUseHttps = useHttps;
				useHttps = true;
				try {
					this.BuildUrl (container.GetText (), srcBlob, url);
				} finally {
					useHttps = oldUseHttps;
				}
				if (this.snapshot.Length () > 0) {
					// BuildUrl may already have appended a shared access signature query. In that
					// case the snapshot joins it with "&" instead of starting a new "?".
					url.Append (url.IndexOf ('?') == - 1 ? "?snapshot=" : "&snapshot=" );
					url.AppendUrlEncoded (this.snapshot.GetText ());
				}

				this.AddHeader ("x-ms-copy-source", url.GetText ());
			}

			// A non-empty destContainer overrides Container for the destination only. The same url
			// buffer is overwritten here, after the source URL has been copied into the
			// x-ms-copy-source header.
			scratchText.Set (GetLength (destContainer) > 0 ? destContainer : container.GetText ());
			scratchText.Trim ();
			this.BuildUrl (scratchText.GetText (), destBlob, url);
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			if (sendMetadataOnCopy) {
				this.AddMetadataHeaders (metadata);
			}
			// Same overwrite rule as CreateBlob: without overwriteAllowed, an existing destination makes the
			// copy fail.
			if (! overwriteAllowed) {
				this.AddHeader ("If-None-Match", "*");
			} else {
				AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			}

			SendTextRequest (url.GetText (), 5, "");
			ReadCopyHeaders ();
			// Copy details are read from the response headers. The copy Id is returned only while
			// the status is "pending", for example for a later AbortCopyBlob. A copy that finished
			// synchronously returns "".
			return this.copyStatus.EqualsIgnoreCase ("pending") ? this.copyId.GetText () : "";
		}

		/// <summary>
		/// blobType 0, 1 and 2 map through BlobTypeToString to BlockBlob, PageBlob and AppendBlob.
		/// A page blob needs a size that is a multiple of 512, such as 1536. A size of 1000 throws.
		/// Only block blobs carry data from blobData or the upload stream.
		/// </summary>
		public void CreateBlob (string blob, int blobType, long pageBlobSize) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			if (blobType < 0 || blobType > 2) throw new ServiceException (202, "BlobType must be 0, 1, or 2.");
			if (blobType == 1 && (pageBlobSize < 0 || pageBlobSize % 512 != 0)) throw new ServiceException (202, "When creating a page blob, PageBlobSize must be greater than or equal to 0, and a multiple of 512.");
			long dataSize = 0L;
			if (blobType == 0) {
				this.ForgetUploadFile ();
				dataSize = GetUploadSize (blobData);
				// With the limit at -1, no block upload happens, so a direct upload over
				// 5368709120 bytes is refused before anything is sent.
				if (simpleUploadLimit == -1 && dataSize > 5368709120L) {
					TextBuffer message = new TextBuffer ();
					message.Set ("When performing a direct upload,  upload data size cannot be greater than ");
					message.Append (5L);
					message.Append (" GB.");
					throw new ServiceException (202, message.GetText ());
				}

				// A non-zero transferOffset means blocks were already sent under this object.
				// UploadInBlocks keeps the block list in that case, so the call goes straight
				// there without re-creating the blob.
				if (transferOffset > 0) {
					UploadInBlocks (blob, dataSize);
					return;
				}
			}
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			BlobTypeToString (blobType, scratchText);
			this.AddHeader ("x-ms-blob-type", scratchText.GetText ());
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			if (blobType == 1) {
				base.AddHeaderLong ("x-ms-blob-content-length", pageBlobSize);
			}

			if (sendMetadata) {
				this.AddMetadataHeaders (metadata);
			}
			// Without overwriteAllowed, If-None-Match "*" makes the create fail when the blob already exists.
			// With overwriteAllowed, overwriting is allowed, conditioned on IfMatch when it is set.
			if (! overwriteAllowed) {
				this.AddHeader ("If-None-Match", "*");
			} else {
				AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			}

			if (blobType == 0) {
				// Example with the default limit: 300000000 bytes exceeds 268435456, so a create
				// request without data goes out first, then the data follows as blocks. With the
				// limit at -1, or with data at or under the limit, the whole body goes in one
				// request.
				if (dataSize > simpleUploadLimit && ! (simpleUploadLimit == - 1)) {
					SendTextRequest (url.GetText (), 5, "");
					UploadInBlocks (blob, dataSize);
				} else {
					UploadData (url.GetText (), true);
				}

			} else {
				// Page and append blobs are created empty. Their content is added later through
				// WritePages or AppendBlock.
				SendTextRequest (url.GetText (), 5, "");
			}

		}

		/// <summary>
		/// Targets the container itself through restype=container. Metadata headers are added only
		/// when SendMetadata is on.
		/// </summary>
		public void CreateContainer () {
			CheckContainer ();
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), "", url);
			AddParam ("restype", "container");
			if (sendMetadata) {
				this.AddMetadataHeaders (metadata);
			}
			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// Returns the x-ms-snapshot response header. That value can be set as Snapshot to address
		/// the new snapshot in later calls.
		/// </summary>
		public string CreateSnapshot (string blob) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParam ("comp", "snapshot");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			if (sendMetadataOnSnapshot) {
				this.AddMetadataHeaders (metadata);
			}

			SendTextRequest (url.GetText (), 5, "");
			return GetResponseHeader ("x-ms-snapshot");
		}

		/// <summary>
		/// deleteAction 0 sends no snapshot header, 1 sends "only" and 2 sends "include". When
		/// Snapshot is set, that one snapshot is deleted through the query, and deleteAction is
		/// neither checked nor sent.
		/// </summary>
		public void DeleteBlob (string blob, int deleteAction) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			if (this.snapshot.Length () == 0 && (deleteAction < 0 || deleteAction > 2)) throw new ServiceException (202, "DeleteAction must be 0, 1, or 2.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			if (this.snapshot.Length () > 0) {
				AddParam ("snapshot", this.snapshot.GetText ());
			} else if (! (deleteAction < 1)) {
				this.AddHeader ("x-ms-delete-snapshots", deleteAction == 1 ? "only" : "include");
			}

			SendTextRequest (url.GetText (), 6, "");
		}

		public void DeleteContainer () {
			CheckContainer ();
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), "", url);
			AddParam ("restype", "container");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			SendTextRequest (url.GetText (), 6, "");
		}

		/// <summary>
		/// The range header comes from FormatRangeHeader and is sent only when it is non-empty. The
		/// finally block ends download mode even when the request fails. The body is copied into
		/// blobData only after a successful request.
		/// </summary>
		public void DownloadBlob (string blob) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer ();
			TextBuffer range = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParamIfSet ("snapshot", this.snapshot.GetText ());
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			FormatRangeHeader (range);
			AddHeaderIfSet ("x-ms-range", range.GetText ());

			try {
				SetDownloadMode (true);
				SetFollowRedirects (true);
				this.SendTextRequest (url.GetText (), 1, "", false);
			} finally {
				this.EndDownload ();
			}

			this.StoreResponseBody (blobData, true);
		}

		/// <summary>
		/// The lease Id is sent only for the base blob, not when a Snapshot is set. After the
		/// request, blobs and metadata each hold just this one blob's data, and one blob event
		/// fires, followed by one metadata event per entry.
		/// </summary>
		public void FetchBlobProperties (string blob) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			if (this.snapshot.Length () == 0) {
				AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			}
			BlobItem item = new BlobItem ();
			this.FetchBlobHeaders (blob, this.snapshot.GetText (), item);
			ReadCopyHeaders ();
			// Only meaningful for append blobs. The header value is parsed into the field that the
			// "AppendedBlockCount" setting returns.
			appendedBlockCount = ParseLong (GetResponseHeader ("x-ms-blob-committed-block-count"));
			blobs.Clear ();
			blobs.Add (item);
			metadata.Clear ();
			this.ReadMetadataHeaders (metadata);
			FireBlobList (item.GetName (), item.GetContainerName (), item.GetBlobType (), item.GetSnapshot (), item.GetContentLength (), item.GetContentType (), item.GetCreationTime (), item.GetLastModified (), item.GetETag (), item.GetDeleted (), item.GetLeased (), item.GetLeaseState ());
			MetadataEntry2 entry = null;
			for (int i = 0; i < metadata.Count; i ++) {
				entry = (MetadataEntry2) metadata [i];
				FireMetadataList (container.GetText (), item.GetName (), item.GetSnapshot (), entry.GetName (), entry.GetValue ());
			}

		}

		/// <summary>
		/// Replaces signedIdentifiers with the parsed policies. The return value comes from
		/// x-ms-blob-public-access: "container" gives 2, "blob" gives 1, and a missing or other
		/// value gives 0.
		/// </summary>
		public int GetContainerAccessPolicy () {
			CheckContainer ();
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), "", url);
			AddParam ("restype", "container");
			AddParam ("comp", "acl");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			SendTextRequest (url.GetText (), 1, "");
			signedIdentifiers.Clear ();
			ParseSignedIdentifiers ();
			return this.ParsePublicAccess (GetResponseHeader ("x-ms-blob-public-access"));
		}

		/// <summary>
		/// Reads the container's response headers into a single ContainerItem. containers and
		/// metadata are replaced with just this container's data before the events fire.
		/// </summary>
		public void FetchContainerProperties () {
			CheckContainer ();
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), "", url);
			AddParam ("restype", "container");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			SendTextRequest (url.GetText (), 3, "");
			ContainerItem item = new ContainerItem ();
			ReadContainerHeaders (container.GetText (), item);
			containers.Clear ();
			metadata.Clear ();
			containers.Add (item);
			this.ReadMetadataHeaders (metadata);
			FireContainerList (item.GetName (), item.GetETag (), item.GetLastModified (), item.GetLeased (), item.GetPublicAccess ());
			MetadataEntry2 entry = null;
			for (int i = 0; i < metadata.Count; i ++) {
				entry = (MetadataEntry2) metadata [i];
				FireMetadataList (item.GetName (), "", "", entry.GetName (), entry.GetValue ());
			}

		}

		/// <summary>
		/// Builds a signed URL locally, with no network call. The account and access key must be
		/// set. Permissions and expiry may be left out only when a custom "si" query parameter with
		/// a non-empty value names a stored policy.
		/// </summary>
		public string CreateSharedAccessSignature (string blob, string permissions, string startTime, string expiryTime) {
			CheckContainer ();
			RequireValue (account.GetText (), "The Account property must be set before calling this method.");
			RequireValue (accessKey.GetText (), "The AccessKey property must be set before calling this method.");
			int identifierIndex = IndexOfParam (this.queryParameters, "si");
			if (identifierIndex < 0 || GetLength (((NameValuePair) this.queryParameters [identifierIndex]).GetValue ()) == 0) {
				RequireValue (permissions, "Permissions must be specified when calling this method unless a non-empty \"si\" query parameter is present.");
				RequireValue (expiryTime, "ExpiryTime must be specified when calling this method unless a non-empty \"si\" query parameter is present.");
			}

			scratchText.Clear ();
			try {
				TextBuffer resource = new TextBuffer ();
				AddParam ("sv", apiVersion.GetText ());
				AddParamIfSet ("sp", permissions);
				AddParamIfSet ("st", startTime);
				AddParamIfSet ("se", expiryTime);
				// sr is "bs" for a blob snapshot, "b" for a blob and "c" for the whole container
				// when blob is empty.
				if (GetLength (blob) > 0) {
					if (this.snapshot.Length () > 0) {
						AddParam ("snapshot", this.snapshot.GetText ());
						AddParam ("sr", "bs");
					} else {
						AddParam ("sr", "b");
					}
				} else {
					AddParam ("sr", "c");
				}

				resource.Set (container.GetText ());
				if (GetLength (blob) > 0) {
					resource.Append ('/');
					resource.Append (blob);
				}

				// skipExisting is true, so a custom query parameter with the same name as one
				// already queued, such as sv or sp, does not override it.
				this.AddCustomQueryParameters (true);
				signer.W (account.GetText (), accessKey.GetText ());
				signer.AB ("blob", resource.GetText (), pendingParams, scratchText);
				AddParam ("sig", scratchText.GetText ());
				// The resource buffer is reused for the full URL. BuildRequestUrl then moves any
				// existing query into the pending parameters and writes the final URL, including
				// sig, into scratchText.
				this.BuildUrl (container.GetText (), blob, resource);
				BuildRequestUrl (resource.GetText (), scratchText);
			} finally {
				// The queued parameters belong only to this signature, so the request is reset
				// even on failure. Otherwise they would leak into the next operation.
				ResetRequest ();
			}

			return scratchText.GetText ();
		}

		/// <summary>
		/// Always throws 601, whatever the arguments.
		/// </summary>
		public void ReservedOperation (string name, string value) {
			throw new ServiceException (601, "This method is not implemented; it is reserved for future use.");
		}

		/// <summary>
		/// leaseAction 0 acquires, 1 renews, 2 changes, 3 releases and 4 breaks. An empty blob
		/// targets the container lease through restype=container. For an acquire, duration -1 means
		/// infinite; otherwise it must be 15 to 60, so 10 throws.
		/// </summary>
		public void LeaseBlob (string blob, int leaseAction, string newLeaseId, int duration) {
			if (leaseAction < 0 || leaseAction > 4) throw new ServiceException (202, "LeaseAction must be 0, 1, 2, 3, or 4.");
			if (leaseAction >= 1 && leaseAction <= 3 && leaseId.Length () == 0) throw new ServiceException (202, "The LeaseId property must be set before calling this method with a LeaseAction of 1, 2, or 3.");
			if (leaseAction == 2 && GetLength (newLeaseId) == 0) throw new ServiceException (202, "When LeaseAction is 2, NewLeaseId must be specified.");
			if (leaseAction == 0 && duration != - 1 && (duration < 15 || duration > 60)) throw new ServiceException (202, "When LeaseAction is 0, Duration must be -1 (infinite), or a number of seconds in the range 15 to 60.");
			if (leaseAction == 4 && duration != - 1 && (duration < 0 || duration > 60)) throw new ServiceException (202, "When LeaseAction is 4, Duration must be -1 (unspecified), or a number of seconds in the range 0 to 60.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParam ("comp", "lease");
			LeaseActionToString (leaseAction, scratchText);
			this.AddHeader ("x-ms-lease-action", scratchText.GetText ());
			if (GetLength (blob) == 0) {
				AddParam ("restype", "container");
			} else {
				AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			}

			// Renew, change and release (1 to 3) must name the current lease, which comes from the
			// LeaseId property checked above.
			if (leaseAction >= 1 && ! (leaseAction > 3)) {
				this.AddHeader ("x-ms-lease-id", leaseId.GetText ());
			}

			if (leaseAction == 0 || leaseAction == 2) {
				AddHeaderIfSet ("x-ms-proposed-lease-id", newLeaseId);
			}

			if (leaseAction == 0) {
				this.AddHeaderInt ("x-ms-lease-duration", duration);
			}

			if (leaseAction == 4 && ! (duration == - 1)) {
				this.AddHeaderInt ("x-ms-lease-break-period", duration);
			}

			SendTextRequest (url.GetText (), 5, "");
			// Afterwards LeaseId tracks the lease. Acquire and renew take it from the response,
			// change takes newLeaseId, release clears it, and break leaves it unchanged.
			if (! (leaseAction > 1)) {
				leaseId.Set (GetResponseHeader ("x-ms-lease-id"));
			} else if (leaseAction == 2) {
				leaseId.Set (newLeaseId);
			} else if (leaseAction == 3) {
				leaseId.Clear ();
			}

			leaseBreakPeriod = leaseAction == 4 ? this.ToInt (GetResponseHeader ("x-ms-lease-time")) : - 1;
		}

		/// <summary>
		/// Builds the list query from Prefix, Delimiter, MaxResults and the include flags. Each
		/// flag adds one include value: deleted, metadata, snapshots or uncommittedblobs.
		/// </summary>
		public void ListBlobs () {
			CheckContainer ();
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), "", url);
			AddParam ("restype", "container");
			AddParam ("comp", "list");
			AddParamIfSet ("marker", blobMarker.GetText ());
			AddParamIfSet ("prefix", prefix.GetText ());
			AddParamIfSet ("delimiter", delimiter.GetText ());
			AddParamIntIf ((this.maxResults > 0), "maxresults", this.maxResults);
			StringList include = new StringList ();
			if (includeSoftDeleted) {
				include.Add ("deleted");
			}
			if (listWithMetadata) {
				include.Add ("metadata");
			}
			if (includeSnapshots) {
				include.Add ("snapshots");
			}
			if (includeUncommittedBlobs) {
				include.Add ("uncommittedblobs");
			}

			this.T (include, ",", scratchText);
			AddParamIfSet ("include", scratchText.GetText ());
			SendTextRequest (url.GetText (), 1, "");
			// Results are appended only when AccumulatePages is on and this call continues from a
			// marker. A first page always starts with an empty collection.
			if (! base.AccumulatePages || blobMarker.Length () == 0) {
				blobs.Clear ();
			}
			if (! storePrefixList || blobMarker.Length () == 0) this.prefixList.Clear ();
			ParseBlobList ();
			// A missing NextMarker clears the marker. An empty BlobMarker after the call therefore
			// means the listing is complete.
			if (! TryRead ("/EnumerationResults/NextMarker", blobMarker)) {
				blobMarker.Clear ();
			}
		}

		/// <summary>
		/// Requests the blob's block list with a GET-style comp=blocklist query and replaces blocks
		/// with the parsed result. With Snapshot set, the snapshot's list is read, and
		/// blockListType is not checked.
		/// </summary>
		public void PutBlockList (string blockBlob, int blockListType) {
			CheckContainer ();
			this.RequireValue (blockBlob, "BlockBlob must be specified when calling this method.", true);
			if (this.snapshot.Length () == 0 && (blockListType < 0 || blockListType > 2)) throw new ServiceException (202, "BlockListType must be 0, 1, or 2.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blockBlob, url);
			AddParam ("comp", "blocklist");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			if (this.snapshot.Length () > 0) {
				AddParam ("snapshot", this.snapshot.GetText ());
			} else {
				BlockListTypeToString (blockListType, true, scratchText);
				AddParam ("blocklisttype", scratchText.GetText ());
			}

			SendTextRequest (url.GetText (), 1, "");
			ParseBlockList ();
		}

		/// <summary>
		/// Lists at the account root, so no container is needed. MaxResults and the metadata
		/// include work as in ListBlobs, and ContainerMarker pages the same way BlobMarker does.
		/// </summary>
		public void ListContainers () {
			TextBuffer url = new TextBuffer ();
			this.BuildUrl ("", "", url);
			AddParam ("comp", "list");
			AddParamIfSet ("marker", containerMarker.GetText ());
			AddParamIfSet ("prefix", prefix.GetText ());
			AddParamIntIf ((this.maxResults > 0), "maxresults", this.maxResults);
			AddParamIf (listWithMetadata, "include", "metadata");
			SendTextRequest (url.GetText (), 1, "");
			if (! base.AccumulatePages || containerMarker.Length () == 0) {
				containers.Clear ();
			}

			ParseContainerList ();
			if (! TryRead ("/EnumerationResults/NextMarker", containerMarker)) {
				containerMarker.Clear ();
			}

		}

		/// <summary>
		/// With PreviousSnapshot set, the request asks for the page-list difference since that
		/// snapshot. A Range such as "0-511" is sent as "bytes=0-511".
		/// </summary>
		public void ListPageRanges (string pageBlob) {
			CheckContainer ();
			this.RequireValue (pageBlob, "PageBlob must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), pageBlob, url);
			AddParam ("comp", "pagelist");
			AddParamIfSet ("snapshot", this.snapshot.GetText ());
			AddParamIfSet ("prevsnapshot", previousSnapshot.GetText ());
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			if (byteRange.Length () > 0) {
				scratchText.Set ("bytes=");
				scratchText.Append (byteRange.GetText ());
				AddHeaderIfSet ("x-ms-range", scratchText.GetText ());
			}

			SendTextRequest (url.GetText (), 1, "");
			ParsePageList ();
		}

		/// <summary>
		/// Uploads blobData or the upload stream as one block through PutBlock and returns the
		/// block Id as it was sent. With EncodeBlockIds on, that is the Base64 form. With
		/// AutoAddBlocks on, the Id also joins blocks as Uncommitted.
		/// </summary>
		public string BuildBlockUrl (string blockBlob, string blockId) {
			CheckContainer ();
			this.RequireValue (blockBlob, "BlockBlob must be specified when calling this method.", true);
			RequireValue (blockId, "BlockId must be specified when calling this method.");
			PutBlock (blockBlob, blockId, scratchText, null);
			return scratchText.GetText ();
		}

		/// <summary>
		/// Commits blocks as the blob's content. The existing blob is read first so its ETag,
		/// metadata, lease state and content properties carry over into the commit. A non-empty
		/// blockListString replaces blocks before the body is written.
		/// </summary>
		public void CommitBlockList (string blockBlob, string blockListString) {
			CheckContainer ();
			this.RequireValue (blockBlob, "BlockBlob must be specified when calling this method.", true);
			try {
				// Inside UploadInBlocks, base N is already set and the pending parameters have
				// already been cleared, so this step runs only for a direct call.
				if (! base.N) {
					base.N = true;
					this.ClearParams ();
				}
				TextBuffer savedHeaders = new TextBuffer ();
				BlobItem item = new BlobItem ();
				ObjectList existingMetadata = new ObjectList ();
				AddHeaderIfSet ("If-Match", ifMatch.GetText ());
				// The caller's extra headers are held back during the property read so they are
				// not sent with it. They are restored before the commit request is built.
				savedHeaders.CopyFrom (this.otherHeaders);
				this.otherHeaders.Clear ();
				// A failed read, such as for a blob that does not exist yet, is swallowed. item
				// then keeps an empty name, and the commit proceeds as for a new blob.
				try {
					this.FetchBlobHeaders (blockBlob, "", item);
					this.ReadMetadataHeaders (existingMetadata);
				} catch (Exception) {
				}

				this.otherHeaders.CopyFrom (savedHeaders);
				// Only an existing blob of another type is refused. A missing blob passes because
				// its name is empty.
				if (GetLength (item.GetName ()) > 0 && item.GetBlobType () != 0) {
					throw new ServiceException (604, "The specified blob is not a block blob.");
				}

				this.ParseBlockListString (blockListString);
				TextBuffer url = new TextBuffer ();
				this.BuildUrl (container.GetText (), blockBlob, url);
				AddParam ("comp", "blocklist");
				// The ETag just read takes precedence over IfMatch, so the commit applies only if
				// the blob is unchanged since the read.
				AddHeaderIfSet ("If-Match", GetLength (item.GetETag ()) > 0 ? item.GetETag () : ifMatch.GetText ());
				// Unless SendMetadataOnPutBlockList is on, the metadata read from the blob is sent
				// back, so a commit keeps it.
				this.AddMetadataHeaders (sendMetadataOnPutBlockList ? metadata : existingMetadata);
				if (item.GetLeased ()) {
					AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
				}

				// Any caller header starting with x-ms-blob- turns off all six copied properties,
				// not only the matching one.
				if (! this.otherHeaders.Contains ("x-ms-blob-")) {
					AddHeaderIfSet ("x-ms-blob-cache-control", item.GetCacheControl ());
					AddHeaderIfSet ("x-ms-blob-content-disposition", item.GetContentDisposition ());
					AddHeaderIfSet ("x-ms-blob-content-encoding", item.GetContentEncoding ());
					AddHeaderIfSet ("x-ms-blob-content-language", item.GetContentLanguage ());
					AddHeaderIfSet ("x-ms-blob-content-md5", item.GetContentMD5 ());
					AddHeaderIfSet ("x-ms-blob-content-type", item.GetContentType ());
				}

				this.StartXmlBody ();
				xmlBody.Open ("BlockList", "");
				TextBuffer elementName = new TextBuffer ();
				// Each block becomes one element named after its list type, in the order of
				// blocks. With EncodeBlockIds on, the element holds the encoded Id from
				// CopyEncodedId.
				for (int i = 0; i < blocks.Count; i ++) {
					BlockEntry block = (BlockEntry) blocks [i];
					BlockListTypeToString (block.GetListType (), false, elementName);
					if (this.encodeBlockIds) {
						block.CopyEncodedId (scratchText);
						base.WriteElement (elementName.GetText (), scratchText.GetText ());
					} else {
						base.WriteElement (elementName.GetText (), block.GetId ());
					}
				}

				xmlBody.Close ();
				xmlBody.CloseAll ();
				SendTextRequest (url.GetText (), 5, xmlBody.GetText ());
			} finally {
				base.N = false;
				ResetRequest ();
			}
		}

		/// <summary>
		/// The range end is offset + size - 1. For writeOffset 512 and 1024 bytes of data, the
		/// header is "bytes=512-1535". The data goes out through UploadData without temp-file
		/// staging.
		/// </summary>
		public void WritePages (string pageBlob, long writeOffset) {
			CheckContainer ();
			this.RequireValue (pageBlob, "PageBlob must be specified when calling this method.", true);
			if (writeOffset < 0 || writeOffset % 512 != 0) throw new ServiceException (202, "WriteOffset must be greater than or equal to 0, and a multiple of 512.");
			this.ForgetUploadFile ();
			long dataSize = GetUploadSize (blobData);
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), pageBlob, url);
			AddParam ("comp", "page");
			this.AddHeader ("x-ms-page-write", "update");
			scratchText.Format ("bytes=%lld-%lld", new object[] { writeOffset, writeOffset + dataSize - 1});
			this.AddHeader ("x-ms-range", scratchText.GetText ());
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());

			UploadData (url.GetText (), false);
		}

		/// <summary>
		/// Sends a custom request to the account, the container or a blob, depending on which names
		/// are set. Snapshot applies only when a blob is given. The response body always goes to
		/// blobData, and an XML response is also passed to OnResponseText.
		/// </summary>
		public void SendRequest (string httpMethod, string blob, string body) {
			if (container.Length () == 0 && GetLength (blob) > 0) throw new ServiceException (202, "The Container property must be set if Blob is non-empty.");
			int method = GetMethodCode (httpMethod, 1);
			if (method != 1 && method != 3 && method != 2 && method != 5 && ! (method == 6)) throw new ServiceException (202, "HttpMethod must be GET, HEAD, POST, PUT, or DELETE.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			if (GetLength (blob) > 0) {
				AddParamIfSet ("snapshot", this.snapshot.GetText ());
			}

			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			PrepareRequest (false, - 1L, false);

			this.SendTextRequest (url.GetText (), method, body, false);
			this.StoreResponseBody (blobData, false);
			if (base.IsXmlResponse ()) {
				TextBuffer response = new TextBuffer ();
				ReadBodyText (response);
				OnResponseText (response);
			}
		}

		/// <summary>
		/// publicAccess 0 sends no public-access header, 1 sends "blob" and 2 sends "container".
		/// The XML body is rebuilt from signedIdentifiers, so an empty collection sends an empty
		/// SignedIdentifiers element.
		/// </summary>
		public void SetContainerAccessPolicy (int publicAccess) {
			CheckContainer ();
			if (publicAccess < 0 || publicAccess > 2) throw new ServiceException (202, "PublicAccess must be 0, 1, or 2.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), "", url);
			AddParam ("restype", "container");
			AddParam ("comp", "acl");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			if (publicAccess > 0) {
				this.AddHeader ("x-ms-blob-public-access", publicAccess == 1 ? "blob" : "container");
			}

			this.StartXmlBody ();
			xmlBody.Open ("SignedIdentifiers", "");
			// Start, Expiry and Permission come from the reused ConnectionInfo fields described at
			// signedIdentifiers.
			for (int i = 0; i < signedIdentifiers.Count; i ++) {
				ConnectionInfo identifier = (ConnectionInfo) signedIdentifiers [i];
				xmlBody.Open ("SignedIdentifier", "");
				base.WriteElement ("Id", identifier.GetServer ());
				xmlBody.Open ("AccessPolicy", "");
				base.WriteElement ("Start", identifier.GetUser ());
				base.WriteElement ("Expiry", identifier.GetPassword ());
				base.WriteElement ("Permission", identifier.GetDatabase ());
				xmlBody.Close ();
				xmlBody.Close ();
			}

			xmlBody.Close ();
			xmlBody.CloseAll ();
			SendTextRequest (url.GetText (), 5, xmlBody.GetText ());
		}

		/// <summary>
		/// Sends comp=undelete for the named blob.
		/// </summary>
		public void UndeleteBlob (string blob) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParam ("comp", "undelete");
			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// The properties come from the matching non-snapshot entry in blobs, so
		/// FetchBlobProperties or ListBlobs must load it first. If no entry matches, 604 is thrown
		/// before any request is built.
		/// </summary>
		public void SetBlobProperties (string blob) {
			CheckContainer ();
			this.RequireValue (blob, "Blob must be specified when calling this method.", true);
			BlobItem item = this.FindBlob (blob);
			if (item == null) {
				TextBuffer message = new TextBuffer ();
				message.Set ("Could not find an item in the Blob");
				message.Append ("s collection property");
				message.Append (" with the specified blob name.");
				throw new ServiceException (604, message.GetText ());
			}

			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParam ("comp", "properties");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			AddHeaderIfSet ("x-ms-blob-cache-control", item.GetCacheControl ());
			AddHeaderIfSet ("x-ms-blob-content-disposition", item.GetContentDisposition ());
			AddHeaderIfSet ("x-ms-blob-content-encoding", item.GetContentEncoding ());
			AddHeaderIfSet ("x-ms-blob-content-language", item.GetContentLanguage ());
			AddHeaderIfSet ("x-ms-blob-content-md5", item.GetContentMD5 ());
			AddHeaderIfSet ("x-ms-blob-content-type", item.GetContentType ());

			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// An empty blob name targets the container through restype=container. The whole metadata
		/// collection is sent each time, so an empty collection still sends the request, with no
		/// metadata headers.
		/// </summary>
		public void SetBlobMetadata (string blob) {
			CheckContainer ();
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParamIf (GetLength (blob) == 0, "restype", "container");
			AddParam ("comp", "metadata");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());

			this.AddMetadataHeaders (metadata);

			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// newSize -1 leaves the size unchanged. Otherwise it must be a multiple of 512, so 1000
		/// throws. sequenceNumAction 0 sends no sequence headers, 1 increments, 2 updates and 3
		/// takes the max. Actions 2 and 3 also send newSequenceNum.
		/// </summary>
		public void SetPageBlobProperties (string pageBlob, long newSize, int sequenceNumAction, long newSequenceNum) {
			CheckContainer ();
			this.RequireValue (pageBlob, "PageBlob must be specified when calling this method.", true);
			if (newSize != - 1 && (newSize < 0 || newSize % 512 != 0)) throw new ServiceException (202, "NewSize must be -1, or a value that is greater than or equal to 0 and a multiple of 512.");
			if (sequenceNumAction < 0 || sequenceNumAction > 3) throw new ServiceException (202, "SequenceNumAction must be 0, 1, 2, or 3.");
			if (sequenceNumAction >= 2 && newSequenceNum < 0) throw new ServiceException (202, "When SequenceNumAction is 2 or 3, NewSequenceNum must be a value in the range 0 to 2^63 - 1.");
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), pageBlob, url);
			AddParam ("comp", "properties");
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			AddHeaderIfSet ("If-Match", ifMatch.GetText ());
			if (! (newSize == - 1)) {
				base.AddHeaderLong ("x-ms-blob-content-length", newSize);
			}

			if (sequenceNumAction != 0) {
				this.SequenceNumActionToString (sequenceNumAction, scratchText);
				this.AddHeader ("x-ms-sequence-number-action", scratchText.GetText ());
				if (! (sequenceNumAction < 2)) {
					base.AddHeaderLong ("x-ms-blob-sequence-number", newSequenceNum);
				}
			}

			SendTextRequest (url.GetText (), 5, "");
		}

		/// <summary>
		/// A name gets the x-ms-meta- prefix only if it lacks it. For example, "owner" becomes
		/// "x-ms-meta-owner", and "x-ms-meta-owner" is kept as is.
		/// </summary>
		private void AddMetadataHeaders (ObjectList entries) {
			TextBuffer headerName = new TextBuffer ();
			for (int i = 0; i < entries.Count; i ++) {
				MetadataEntry2 entry = (MetadataEntry2) entries [i];
				headerName.Set (entry.GetName ());
				if (! headerName.StartsWith ("x-ms-meta-")) {
					headerName.Set ("x-ms-meta-");
					headerName.Append (entry.GetName ());
				}

				this.AddHeader (headerName.GetText (), entry.GetValue ());
			}
		}

		private void BuildUrl (string containerName, string blob, TextBuffer url) {
			if (account.Length () == 0) throw new ServiceException (603, "Account must be set.");
			url.Set (useHttps ? "https://" : "http://");
			url.Append (account.GetText ());
			url.Append (".blob");
			url.Append (endpoint.GetText ());
			url.Append ('/');
			if (GetLength (containerName) > 0) {
				url.Append (containerName);
				if (GetLength (blob) > 0) {
					url.Append ('/');
					AuthSigner.n (blob, url);
				}
			}

			this.AppendSharedAccessSignature (url);
		}

		/// <summary>
		/// An empty string leaves blocks untouched. Otherwise blocks is cleared and rebuilt. For
		/// example, "C:a,L:b" gives a as Committed and b as Latest.
		/// </summary>
		private void ParseBlockListString (string blockListString) {
			if (GetLength (blockListString) == 0) return;
			StringList items = new StringList ();
			SplitText (blockListString, blockListSeparator.GetText (), items, false, false, true);
			if (items.GetCount () == 0) throw new ServiceException (202, "Malformed block list string.");
			blocks.Clear ();
			for (int i = 0; i < items.GetCount (); i ++) {
				string item = items.Get (i);
				int blockListType;
				// Each item needs a C:, U: or L: prefix. "X:a" throws, and so does "C:", because
				// nothing follows the prefix.
				if (CompareStart ("C:", item, 2) == 0) blockListType = 0;
				else if (CompareStart ("U:", item, 2) == 0) blockListType = 1;
				else if (CompareStart ("L:", item, 2) == 0) blockListType = 2;
				else throw new ServiceException (202, "Malformed block list string; each item must begin with \"C:\", \"U:\", or \"L:\".");
				if (! (GetLength (item) > 2)) throw new ServiceException (202, "Malformed block string; each item must include a block Id.");
				AddBlockToList (ByteArrayHelper.SubstringFrom (item, 2), blockListType);
			}

		}

		/// <summary>
		/// Only base blobs match, so a snapshot entry with the same name is skipped. Returns null
		/// when nothing matches.
		/// </summary>
		private BlobItem FindBlob (string name) {
			for (int i = 0; i < blobs.Count; i ++) {
				BlobItem item = (BlobItem) blobs [i];
				if (GetLength (item.GetSnapshot ()) == 0 && Compare (name, item.GetName ()) == 0) return item;
			}

			return null;
		}

		/// <summary>
		/// Returns the value unchanged when DateFormat is empty or the value is empty. Otherwise it
		/// parses the value with inputFormat and rewrites it in DateFormat.
		/// </summary>
		private string FormatDate (string value, string inputFormat, TextBuffer outputFormat) {
			if (outputFormat.Length () == 0 || value.Length == 0) return value;
			else {
				DateValue date = new DateValue (value, inputFormat);
				return date.Format (outputFormat.GetText ());
			}
		}

		/// <summary>
		/// Sends a bodiless request with method code 3, adding the snapshot when given, and fills
		/// item from the response headers. It shares the pending headers queued by the caller, such
		/// as If-Match and the lease Id.
		/// </summary>
		protected internal void FetchBlobHeaders (string blob, string snapshotTime, BlobItem item) {
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParamIfSet ("snapshot", snapshotTime);
			SendTextRequest (url.GetText (), 3, "");
			ReadBlobHeaders (blob, snapshotTime, item);
		}

		/// <summary>
		/// The inverse of BlobTypeToString. An unknown or empty value falls back to 0, the block
		/// blob.
		/// </summary>
		private int ParseBlobType (string value) {
			if (Compare (value, "AppendBlob") == 0) {
				return 2;
			} else if (Compare (value, "PageBlob") == 0) {
				return 1;
			} else return 0;
		}

		private void BlobTypeToString (int blobType, TextBuffer result) {
			switch (blobType) {
			case 2:
				result.Set ("AppendBlob");
				break;
			case 1:
				result.Set ("PageBlob");
				break;
			default:
				result.Set ("BlockBlob");
				break;
			}

		}

		/// <summary>
		/// forQuery picks the lowercase query values (committed, uncommitted, all). Otherwise it
		/// picks the XML element names used by CommitBlockList (Committed, Uncommitted, Latest).
		/// </summary>
		private void BlockListTypeToString (int blockListType, bool forQuery, TextBuffer result) {
			switch (blockListType) {
			case 2:
				result.Set (forQuery ? "all" : "Latest");
				break;
			case 1:
				result.Set (forQuery ? "uncommitted" : "Uncommitted");
				break;
			default:
				result.Set (forQuery ? "committed" : "Committed");
				break;
			}

		}

		private void LeaseActionToString (int leaseAction, TextBuffer result) {
			switch (leaseAction) {
			case 4:
				result.Set ("break");
				break;
			case 3:
				result.Set ("release");
				break;
			case 2:
				result.Set ("change");
				break;
			case 1:
				result.Set ("renew");
				break;
			default:
				result.Set ("acquire");
				break;
			}

		}

		/// <summary>
		/// broken gives 4, breaking 3, expired 2 and leased 1. Anything else, including "available"
		/// or an empty value, gives 0.
		/// </summary>
		private int ParseLeaseState (string value) {
			if (Compare (value, "broken") == 0) return 4;
			else if (Compare (value, "breaking") == 0) return 3;
			else if (Compare (value, "expired") == 0) return 2;
			else if (Compare (value, "leased") == 0) return 1;
			else return 0;
		}

		private int ParsePublicAccess (string value) {
			if (Compare (value, "container") == 0) return 2;
			else if (Compare (value, "blob") == 0) return 1;
			else return 0;
		}

		/// <summary>
		/// Action 0 leaves the result empty. SetPageBlobProperties calls this only for non-zero
		/// actions.
		/// </summary>
		private void SequenceNumActionToString (int action, TextBuffer result) {
			switch (action) {
			case 3:
				result.Set ("max");
				break;
			case 2:
				result.Set ("update");
				break;
			case 1:
				result.Set ("increment");
				break;
			default:
				result.Clear ();
				break;
			}

		}

		/// <summary>
		/// Children are counted from 1. Each policy must have an Id, while Start, Expiry and
		/// Permission are read only when present. Entries are appended, so callers clear the
		/// collection first.
		/// </summary>
		private void ParseSignedIdentifiers () {
			if (base.TryMoveTo ("/SignedIdentifiers")) {
				for (int count = base.CountChildren (), i = 1; ! (i > count); i ++) {
					ConnectionInfo identifier = new ConnectionInfo ();
					MoveToChildPath ("/SignedIdentifiers", i, "/Id");
					identifier.SetServer (this.S ());
					if (TryMoveToChildPath ("/SignedIdentifiers", i, "/AccessPolicy/Expiry")) {
						identifier.SetPassword (this.S ());
					}

					if (TryMoveToChildPath ("/SignedIdentifiers", i, "/AccessPolicy/Permission")) {
						identifier.SetDatabase (this.S ());
					}

					if (TryMoveToChildPath ("/SignedIdentifiers", i, "/AccessPolicy/Start")) {
						identifier.SetUser (this.S ());
					}

					signedIdentifiers.Add (identifier);
				}

			}

		}

		/// <summary>
		/// Clears item first, so a header missing from this response leaves that property empty
		/// instead of stale. The sequence number is read only for page blobs.
		/// </summary>
		private void ReadBlobHeaders (string blob, string snapshotTime, BlobItem item) {
			item.Clear ();
			item.SetAccessTier (GetResponseHeader ("x-ms-access-tier"));
			item.SetAccessTierChangeTime (GetResponseHeader ("x-ms-access-tier-change-time"));
			item.SetAccessTierInferred (Compare ("true", GetResponseHeader ("x-ms-access-tier-inferred")) == 0);
			item.SetArchiveStatus (GetResponseHeader ("x-ms-archive-status"));
			item.SetCacheControl (GetResponseHeader ("Cache-Control"));
			item.SetContainerName (container.GetText ());
			item.SetContentDisposition (GetResponseHeader ("Content-Disposition"));
			item.SetContentEncoding (GetResponseHeader ("Content-Encoding"));
			item.SetContentLanguage (GetResponseHeader ("Content-Language"));
			item.SetContentLength (ParseLong (GetResponseHeader ("Content-Length")));
			item.SetContentMD5 (GetResponseHeader ("Content-MD5"));
			item.SetContentType (GetResponseHeader ("Content-Type"));
			item.SetCreationTime (GetResponseHeader ("x-ms-creation-time"));
			item.SetETag (GetResponseHeader ("ETag"));
			item.SetLeased (Compare ("locked", GetResponseHeader ("x-ms-lease-status")) == 0);
			item.SetInfiniteLease (Compare ("infinite", GetResponseHeader ("x-ms-lease-duration")) == 0);
			item.SetLeaseState (this.ParseLeaseState (GetResponseHeader ("x-ms-lease-state")));
			item.SetLastModified (FormatDate (GetResponseHeader ("Last-Modified"), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
			item.SetName (blob);
			item.SetSnapshot (snapshotTime);
			item.SetBlobType (this.ParseBlobType (GetResponseHeader ("x-ms-blob-type")));
			if (item.GetBlobType () == 1) {
				item.SetSequenceNumber (ParseLong (GetResponseHeader ("x-ms-blob-sequence-number")));
			}

		}

		/// <summary>
		/// Walks the children of Blobs in order. Each Blob element becomes a BlobItem and fires one
		/// event. Each BlobPrefix element fires a prefix event and is stored only when
		/// StorePrefixList is on.
		/// </summary>
		private void ParseBlobList () {
			TextBuffer containerName = new TextBuffer ();
			// Older responses may omit ContainerName, so the Container property is used instead.
			if (! TryReadChild ("/EnumerationResults", "ContainerName", containerName)) {
				containerName.CopyFrom (container);
			}

			base.MoveTo ("/EnumerationResults/Blobs");
			int count = base.CountChildren ();
			TextBuffer path = new TextBuffer ();
			for (int i = 1; ! (i > count); i ++) {
				MoveToChild ("/EnumerationResults/Blobs", i);
				if (Compare ("Blob", GetElementName ()) == 0) {
					path.Set (base.I ());
					BlobItem item = new BlobItem ();
					item.SetContainerName (containerName.GetText ());
					if (TryMoveTo (path.GetText (), "/Properties/AccessTier")) {
						item.SetAccessTier (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/AccessTierChangeTime")) {
						item.SetAccessTierChangeTime (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/AccessTierInferred")) {
						item.SetAccessTierInferred (ReadBool ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/ArchiveStatus")) {
						item.SetArchiveStatus (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Cache-Control")) {
						item.SetCacheControl (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Content-Disposition")) {
						item.SetContentDisposition (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Content-Encoding")) {
						item.SetContentEncoding (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Content-Language")) {
						item.SetContentLanguage (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Content-Length")) {
						item.SetContentLength (this.ReadLong ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Content-MD5")) {
						item.SetContentMD5 (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Content-Type")) {
						item.SetContentType (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Creation-Time")) {
						item.SetCreationTime (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Etag")) {
						item.SetETag (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/LeaseStatus")) {
						item.SetLeased (Compare ("locked", this.S ()) == 0);
					}

					if (TryMoveTo (path.GetText (), "/Properties/LeaseDuration")) {
						item.SetInfiniteLease (Compare ("infinite", this.S ()) == 0);
					}

					if (TryMoveTo (path.GetText (), "/Properties/LeaseState")) {
						item.SetLeaseState (this.ParseLeaseState (this.S ()));
					}

					if (TryMoveTo (path.GetText (), "/Properties/RemainingRetentionDays")) {
						item.SetRetentionDays (base.C ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/Last-Modified")) {
						item.SetLastModified (FormatDate (this.S (), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
					}

					if (TryMoveTo (path.GetText (), "/Name")) {
						item.SetName (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/x-ms-blob-sequence-number")) {
						item.SetSequenceNumber (this.ReadLong ());
					}

					if (TryMoveTo (path.GetText (), "/Snapshot")) {
						item.SetSnapshot (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Deleted")) {
						item.SetDeleted (ReadBool ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/DeletedTime")) {
						item.SetDeletedTime (this.S ());
					}

					if (TryMoveTo (path.GetText (), "/Properties/BlobType")) {
						item.SetBlobType (this.ParseBlobType (this.S ()));
					}

					blobs.Add (item);
					FireBlobList (item.GetName (), item.GetContainerName (), item.GetBlobType (), item.GetSnapshot (), item.GetContentLength (), item.GetContentType (), item.GetCreationTime (), item.GetLastModified (), item.GetETag (), item.GetDeleted (), item.GetLeased (), item.GetLeaseState ());
					// Metadata is reported only through events and is not stored on the item.
					// Entries named x-ms-invalid-name are skipped. path is overwritten here, but
					// the next iteration sets it again.
					if (listWithMetadata && TryMoveTo (path.GetText (), "/Metadata") && base.CountChildren () > 0) {
						path.Set (base.I ());
						int metadataCount = base.CountChildren ();
						for (int j = 1; ! (j > metadataCount); j ++) {
							MoveToChild (path.GetText (), j);
							if (Compare ("x-ms-invalid-name", GetElementName ()) != 0) {
								FireMetadataList (item.GetContainerName (), item.GetName (), item.GetSnapshot (), GetElementName (), this.S ());
							}

						}

					}

				} else if (Compare ("BlobPrefix", GetElementName ()) == 0) {
					// Moves to the Name element of the prefix entry, and the value read there
					// feeds both prefixList and the prefix event.
					MoveToChildPath ("/EnumerationResults/Blobs", i, "/Name");
					if (storePrefixList) {
						this.prefixList.Add (this.S ());
					}

					FirePrefixList (this.S ());
				}

			}

		}

		/// <summary>
		/// Committed blocks are added before uncommitted ones, each with its list type, 0 or 1.
		/// </summary>
		private void ParseBlockList () {
			blocks.Clear ();
			this.ParseBlocks ("/BlockList/CommittedBlocks", 0);
			this.ParseBlocks ("/BlockList/UncommittedBlocks", 1);
		}

		private void ParseBlocks (string path, int blockListType) {
			if (base.TryMoveTo (path)) {
				for (int count = base.CountChildren (), i = 1; ! (i > count); i ++) {
					BlockEntry block = new BlockEntry ();
					MoveToChildPath (path, i, "/Name");
					// With EncodeBlockIds on, the Base64 name is decoded, so the Ids match the raw
					// Ids the caller passed to PutBlock or CommitBlockList.
					if (this.encodeBlockIds) {
						scratchText.Set (this.S ());
						scratchText.Base64Decode ();
						block.SetId (scratchText.GetText ());
					} else {
						block.SetId (this.S ());
					}

					MoveToChildPath (path, i, "/Size");
					block.SetSize (base.C ());
					block.SetListType (blockListType);
					blocks.Add (block);
					FireBlockList (block.GetId (), block.GetListType (), block.GetSize ());
				}

			}

		}

		/// <summary>
		/// Mirrors ReadBlobHeaders for a container. The item is cleared first, and flags are true
		/// only when a header has exactly the expected text.
		/// </summary>
		private void ReadContainerHeaders (string name, ContainerItem item) {
			item.Clear ();
			item.SetETag (GetResponseHeader ("ETag"));
			item.SetImmutability (Compare ("true", GetResponseHeader ("x-ms-has-immutability-policy")) == 0);
			item.SetLegalHold (Compare ("true", GetResponseHeader ("x-ms-has-legal-hold")) == 0);
			item.SetLeased (Compare ("locked", GetResponseHeader ("x-ms-lease-status")) == 0);
			item.SetInfiniteLease (Compare ("infinite", GetResponseHeader ("x-ms-lease-duration")) == 0);
			item.SetLeaseState (this.ParseLeaseState (GetResponseHeader ("x-ms-lease-state")));
			item.SetLastModified (FormatDate (GetResponseHeader ("Last-Modified"), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
			item.SetName (name);
			item.SetPublicAccess (this.ParsePublicAccess (GetResponseHeader ("x-ms-blob-public-access")));
		}

		/// <summary>
		/// Appends to containers, which ListContainers clears first unless pages accumulate. Each
		/// container fires one event, then one metadata event per entry when ListWithMetadata is
		/// on.
		/// </summary>
		private void ParseContainerList () {
			base.MoveTo ("/EnumerationResults/Containers");
			int count = base.CountChildren ();
			TextBuffer path = new TextBuffer ();
			for (int i = 1; ! (i > count); i ++) {
				MoveToChild ("/EnumerationResults/Containers", i);
				path.Set (base.I ());
				ContainerItem item = new ContainerItem ();
				if (TryMoveTo (path.GetText (), "/Properties/Etag")) {
					item.SetETag (this.S ());
				}

				if (TryMoveTo (path.GetText (), "/Properties/HasImmutabilityPolicy")) {
					item.SetImmutability (ReadBool ());
				}

				if (TryMoveTo (path.GetText (), "/Properties/HasLegalHold")) {
					item.SetLegalHold (ReadBool ());
				}

				if (TryMoveTo (path.GetText (), "/Properties/LeaseStatus")) {
					item.SetLeased (Compare ("locked", this.S ()) == 0);
				}

				if (TryMoveTo (path.GetText (), "/Properties/LeaseDuration")) {
					item.SetInfiniteLease (Compare ("infinite", this.S ()) == 0);
				}

				if (TryMoveTo (path.GetText (), "/Properties/LeaseState")) {
					item.SetLeaseState (this.ParseLeaseState (this.S ()));
				}

				if (TryMoveTo (path.GetText (), "/Properties/Last-Modified")) {
					item.SetLastModified (FormatDate (this.S (), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
				}

				if (TryMoveTo (path.GetText (), "/Name")) {
					item.SetName (this.S ());
				}

				if (TryMoveTo (path.GetText (), "/Properties/PublicAccess")) {
					item.SetPublicAccess (this.ParsePublicAccess (this.S ()));
				}

				containers.Add (item);
				FireContainerList (item.GetName (), item.GetETag (), item.GetLastModified (), item.GetLeased (), item.GetPublicAccess ());
				if (listWithMetadata && TryMoveTo (path.GetText (), "/Metadata") && base.CountChildren () > 0) {
					path.Set (base.I ());
					int metadataCount = base.CountChildren ();
					for (int j = 1; ! (j > metadataCount); j ++) {
						MoveToChild (path.GetText (), j);
						if (Compare ("x-ms-invalid-name", GetElementName ()) != 0) {
							FireMetadataList (item.GetName (), "", "", GetElementName (), this.S ());
						}

					}

				}

			}

		}

		/// <summary>
		/// Overwrites all four copy fields from the last response. A response without copy headers
		/// therefore leaves them empty.
		/// </summary>
		private void ReadCopyHeaders () {
			this.copyId.Set (GetResponseHeader ("x-ms-copy-id"));
			copyProgress.Set (GetResponseHeader ("x-ms-copy-progress"));
			this.copyStatus.Set (GetResponseHeader ("x-ms-copy-status"));
			copyStatusDesc.Set (GetResponseHeader ("x-ms-copy-status-description"));
		}

		/// <summary>
		/// Keeps only x-ms-meta- headers and strips those 10 characters, so x-ms-meta-owner becomes
		/// owner. Entries are appended, and callers clear the list first when needed.
		/// </summary>
		private void ReadMetadataHeaders (ObjectList entries) {
			TextBuffer headerName = new TextBuffer ();
			ObjectList headers = GetResponseHeaderList ();
			for (int i = 0; i < headers.Count; i ++) {
				ResponseHeader header = (ResponseHeader) headers [i];
				headerName.Set (header.GetName ());
				if (headerName.StartsWith ("x-ms-meta-")) {
					headerName.RemoveStart (10);

					MetadataEntry2 entry = new MetadataEntry2 ();
					entry.SetName (headerName.GetText ());
					entry.SetValue (header.GetValue ());
					entries.Add (entry);
				}

			}

		}

		/// <summary>
		/// ClearRange elements are marked cleared. Other range elements count as written pages.
		/// Start and End are read as numbers for each element.
		/// </summary>
		private void ParsePageList () {
			pageRanges.Clear ();
			base.MoveTo ("/PageList");
			for (int count = base.CountChildren (), i = 1; ! (i > count); i ++) {
				PageRange range = new PageRange ();
				MoveToChild ("/PageList", i);
				range.SetCleared (Compare ("ClearRange", GetElementName ()) == 0);
				MoveToChildPath ("/PageList", i, "/Start");
				range.SetStart (this.ReadLong ());
				MoveToChildPath ("/PageList", i, "/End");
				range.SetEnd (this.ReadLong ());
				pageRanges.Add (range);
			}

		}

		/// <summary>
		/// Uploads one block under blockId, Base64-encoded when EncodeBlockIds is on. The encoded
		/// form is left in encodedId for the caller. Non-null data is sent directly. Otherwise
		/// blobData or the upload stream goes through UploadData, without temp-file staging.
		/// </summary>
		private void PutBlock (string blob, string blockId, TextBuffer encodedId, ByteBuffer data) {
			TextBuffer url = new TextBuffer ();
			this.BuildUrl (container.GetText (), blob, url);
			AddParam ("comp", "block");
			encodedId.Clear ();
			if (this.encodeBlockIds) {
				encodedId.Set (Convert.ToBase64String (TextFormat.RawBytes (blockId)));
			} else {
				encodedId.Set (blockId);
			}

			AddParam ("blockid", encodedId.GetText ());
			AddHeaderIfSet ("x-ms-lease-id", leaseId.GetText ());
			if (data != null) {
				SendRequestBody (url.GetText (), 5, data.ToArray (), data.Length (), false);
			} else {
				UploadData (url.GetText (), false);
			}

			// The raw Id, not the encoded one, is added as Uncommitted. CommitBlockList encodes it
			// again when it writes the list.
			if (autoAddBlocks) {
				AddBlockToList (blockId, 1);
			}

		}

		/// <summary>
		/// Sends blobData, or the source behind CurrentUploadStream, as the body. With allowTempFile and EncryptionEnabled() true,
		/// the data is first staged to a temp file and the size is re-read from it. The temp file
		/// is deleted in finally even if sending fails.
		/// </summary>
		private void UploadData (string url, bool allowTempFile) {
			this.ForgetUploadFile ();
			TextBuffer tempFile = new TextBuffer ();
			bool tempFileCreated = false;
			long dataSize = GetUploadSize (blobData);
			// Staging happens only when there is something to send. Empty data with no stream goes
			// out as-is even when encryption is on.
			if (allowTempFile && (dataSize > 0 || CurrentUploadStream != null) && this.EncryptionEnabled ()) {
				MakeTempFile (tempFile);
				ApplyEncryption (tempFile.GetText (), true, blobData, CurrentUploadStream);
				tempFileCreated = true;
				dataSize = GetFileSize (tempFile.GetText ());
			}

			// SendsBufferedData decides, given the temp file name, whether blobData goes out as
			// the body. Otherwise only the upload length is set, and the body is read from the
			// file or stream.
			bool sendBuffer = SendsBufferedData (tempFile.GetText ());
			try {
				SetUploadLength (dataSize);
				if (sendBuffer) {
					SendRequestBody (url, 5, blobData.ToArray (), blobData.Length (), false);
				} else {
					signer.K (dataSize);
					SendTextRequest (url, 5, "");
				}

			} finally {
				this.ClearUploadFile ();
				if (tempFileCreated) RemoveTempFile (tempFile.GetText ());
			}
		}

		/// <summary>
		/// Sends the data as blocks through UploadInFragments, then commits them. transferOffset
		/// returns to 0 only after a successful commit, so a failure leaves it showing how far the
		/// upload got.
		/// </summary>
		private void UploadInBlocks (string blob, long dataSize) {
			TextBuffer tempFile = new TextBuffer ();
			bool tempFileCreated = false;
			bool oldSendMetadataOnPutBlockList = sendMetadataOnPutBlockList;
			bool oldEncodeBlockIds = this.encodeBlockIds;
			try {
				// N marks that a multi-request upload is in progress. CommitBlockList checks it
				// and leaves N to this method.
				base.N = true;
				this.ClearParams ();
				// When transferOffset has already reached dataSize, no block is sent and only the
				// commit runs. A fresh upload at offset 0 starts with an empty block list.
				if (transferOffset < dataSize) {
					if (transferOffset == 0) {
						blocks.Clear ();
					}

					if ((dataSize > 0 || CurrentUploadStream != null) && this.EncryptionEnabled ()) {
						MakeTempFile (tempFile);
						ApplyEncryption (tempFile.GetText (), true, blobData, CurrentUploadStream);
						tempFileCreated = true;
						dataSize = GetFileSize (tempFile.GetText ());
					}

					uploadBlobName.Set (blob);
					this.UploadInFragments (dataSize, blobData, tempFile.GetText ());
				}

				// The commit inside this upload sends metadata only when SendMetadata is set, the
				// same rule a single-request create follows. The caller's
				// SendMetadataOnPutBlockList is put back in finally. Its block Ids are encoded, as
				// SendBufferedContent sent them, and the caller's EncodeBlockIds is put back too.
				sendMetadataOnPutBlockList = sendMetadata;
				this.encodeBlockIds = true;
				CommitBlockList (blob, "");
				transferOffset = 0;
			} finally {
				// Every temporary change is undone here even on failure: the metadata flag, the Id
				// encoding, the N flag, the upload name and the temp file. The request state is reset too.
				sendMetadataOnPutBlockList = oldSendMetadataOnPutBlockList;
				this.encodeBlockIds = oldEncodeBlockIds;
				base.N = false;
				uploadBlobName.Clear ();
				if (tempFileCreated) RemoveTempFile (tempFile.GetText ());
				ResetRequest ();
			}
		}

		private void CheckContainer () {
			if (container.Length () == 0) throw new ServiceException (604, "The Container property must be set before calling this method.");
		}

		/// <summary>
		/// Called once per buffered chunk of a block upload. Each chunk becomes a block with an Id
		/// from NewBlockId. Auto-add and Id encoding are forced on, so every block lands in the list that
		/// CommitBlockList later writes, whatever the caller configured.
		/// </summary>
		protected internal override void SendBufferedContent (ByteBuffer buffer, long offset) {
			bool oldAutoAddBlocks = autoAddBlocks;
			bool oldEncodeBlockIds = this.encodeBlockIds;
			autoAddBlocks = this.encodeBlockIds = true;
			try {
				TextBuffer blockId = new TextBuffer ();
				NewBlockId (blockId);
				PutBlock (uploadBlobName.GetText (), blockId.GetText (), scratchText, buffer);
				// Advances by the bytes in this chunk. This is the count CreateBlob and
				// UploadInBlocks use to tell a continued upload from a new one.
				transferOffset += buffer.Length ();
			} finally {
				autoAddBlocks = oldAutoAddBlocks;
				this.encodeBlockIds = oldEncodeBlockIds;
			}

		}

		/// <summary>
		/// With skipExisting false, every custom parameter is added even if one with the same name
		/// is already pending. CreateSharedAccessSignature passes true to skip such names.
		/// </summary>
		private void AddCustomQueryParameters (bool skipExisting) {
			for (int i = 0; i < this.queryParameters.Count; i ++) {
				NameValuePair parameter = (NameValuePair) this.queryParameters [i];
				if (!(skipExisting && HasParam (pendingParams, parameter.GetName ()))) {
					AddParam (parameter.GetName (), parameter.GetValue ());
				}
			}

		}

		/// <summary>
		/// Only the part after the first "?" is kept, so "?sv=x&amp;sig=y" and a full URL both
		/// contribute "sv=x&amp;sig=y". It is joined with "?" or "&amp;" depending on whether url
		/// already has a query.
		/// </summary>
		private void AppendSharedAccessSignature (TextBuffer url) {
			if (GetLength (GetSharedAccessSignature ()) > 0) {
				TextBuffer signature = new TextBuffer ();
				signature.Set (GetSharedAccessSignature ());
				int index = signature.IndexOf ('?');
				if (index > - 1) {
					signature.RemoveStart (index + 1);
				}

				index = url.IndexOf ('?');
				if (index == - 1) {
					url.Append ("?" );
				} else {
					url.Append ("&" );
				}

				url.Append (signature.GetText ());
			}

		}

		/// <summary>
		/// Moves any query in url into the request parameters (pendingParams) and rebuilds the query from
		/// them. A pair without a value, or with an empty value, keeps an empty value. A pair with
		/// an empty name is dropped.
		/// </summary>
		private void BuildRequestUrl (string url, TextBuffer result) {
			result.Set (url);
			result.Trim ();
			int queryStart = result.IndexOf ('?');
			if (queryStart > - 1) {
				StringList pairs = new StringList ();
				J (result.SubstringFrom (queryStart + 1), "&", pairs);
				result.KeepRange (0, queryStart);
				TextBuffer name = new TextBuffer ();
				TextBuffer value = new TextBuffer ();
				for (int i = 0; i < pairs.GetCount (); i ++) {
					name.Set (pairs.Get (i));
					int separator = name.IndexOf ('=');
					// With no "=", the whole pair becomes a name with an empty value. "a=b%20c"
					// splits into name a and the URL-decoded value "b c". A pair starting with "="
					// is skipped.
					if (separator < 0 || ! (separator < name.Length () - 1)) {
						value.Clear ();
					} else if (separator > 0) {
						value.Set (name.SubstringFrom (separator + 1));
						value.UrlDecode ();
						name.KeepRange (0, separator);
					} else continue;

					AddParam (name.GetText (), value.GetText ());
				}

			}

			// The rebuilt query follows the order of pendingParams, so parameters added earlier appear
			// first.
			for (int i = 0; i < pendingParams.Count; i ++) {
				NameValuePair parameter = (NameValuePair) pendingParams [i];
				result.Append (i > 0 ? '&' : '?');
				result.AppendUrlEncoded (parameter.GetName ());
				result.Append ('=');
				result.AppendUrlEncoded (parameter.GetValue ());
			}

		}

		/// <summary>
		/// x-ms-version is always added from ApiVersion. Each "Name: value" line of the extra
		/// header text becomes a header with a trimmed value. A line without a colon continues the
		/// previous header after one space, and is dropped if no header came before it.
		/// </summary>
		private void AddRequestHeaders () {
			TextBuffer line = new TextBuffer ();
			this.AddHeader ("x-ms-version", apiVersion.GetText ());
			HeaderParser parser = new HeaderParser ();
			HeaderEntry2 header = null;
			parser.C (this.otherHeaders.GetText (), "\r\n");
			parser.C (true);
			while (parser.q ()) {
				line.Set (parser.p ());
				int colon = line.IndexOf (':');
				if (! (colon < 0)) {
					header = new HeaderEntry2 ();
					header.SetName (line.GetText (), colon);
					line.RemoveStart (colon + 1);
					line.Trim ();
					header.SetValue (line.GetText ());
					pendingHeaders.Add (header);
				} else if (header != null) {
					line.Trim ();
					header.AppendValue (" " );
					header.AppendValue (line.GetText ());
				}

			}

		}

		/// <summary>
		/// Precedence: an explicit Authorization value, then an OAuth access token, then a
		/// shared-key signature. The signer is given the account, the key, the method name, the
		/// final URL, pendingParams and pendingHeaders.
		/// </summary>
		private void SetAuthorizationHeader (int method, string url) {
			if (authorization.Length () == 0) {
				if (GetLength (oauth.GetAccessToken ()) > 0) {
					base.SetAuthToken (oauth.GetAccessToken ());
				} else {
					TextBuffer methodName = new TextBuffer ();
					TextBuffer signature = new TextBuffer ();
					GetMethodName (method, methodName);
					signer.W (account.GetText (), accessKey.GetText ());
					signer.J (methodName.GetText (), url, pendingParams, pendingHeaders, signature);
					base.SetAuthToken (signature.GetText ());
				}

			} else {
				base.SetAuthToken (authorization.GetText ());
			}

		}

		/// <summary>
		/// Writes every pending header as "Name: value" followed by CRLF, in list order, and passes
		/// the text to the base class.
		/// </summary>
		private void BuildHeaderString () {
			TextBuffer headers = new TextBuffer ();
			NameValuePair header = null;
			for (int i = 0; i < pendingHeaders.Count; i ++) {
				header = (NameValuePair) pendingHeaders [i];
				headers.Append (header.GetName ());
				headers.Append (": ");
				headers.Append (header.GetValue ());
				headers.Append ("\r\n");
			}

			base.SetOtherHeaders (headers.GetText ());
		}

		/// <summary>
		/// A negative length means the whole array. The steps run in order: custom parameters, the
		/// rebuilt URL, the request headers, the upload length, and only then the authorization.
		/// That order lets SetAuthorizationHeader see the final parameters and headers.
		/// </summary>
		protected internal override void SendRequestBody (string url, int method, byte[] data, int length, bool flag) {
			if (length < 0) length = data.Length;
			// The token is refreshed only for OAuth with automatic refresh and with no explicit
			// Authorization or access key. Those two credentials take precedence in
			// SetAuthorizationHeader.
			if (oauth.HasAccessToken () && oauth.IsAutomaticRefresh () && authorization.Length () == 0 && accessKey.Length () == 0) {
				oauth.FetchAccessToken (false);
				base.SetAuthToken (oauth.GetAccessToken ());
			}

			try {
				TextBuffer requestUrl = new TextBuffer ();
				this.AddCustomQueryParameters (false);
				BuildRequestUrl (url, requestUrl);
				AddRequestHeaders ();
				if (length > 0) {
					signer.K (length);
				}

				SetAuthorizationHeader (method, requestUrl.GetText ());
				BuildHeaderString ();
				base.SetRequestUrl (requestUrl.GetText ());
				this.SetPostData (data, 0, length);
				PerformRequest (method, flag);
			} finally {
				// The query parameters belong to this request alone, also during a block upload
				// (base N true), so the next block does not send them again. UploadInBlocks and
				// CommitBlockList clear N and reset the request themselves in their own finally blocks.
				this.ClearParams ();
				this.ClearPostData ();
				ResetRequest ();
			}
		}

		/// <summary>
		/// Besides the base reset, the auth token, content type, extra headers and authorization
		/// value are emptied, so no credential carries over to the next request.
		/// </summary>
		protected internal override void ResetRequest () {
			base.ResetRequest ();
			base.SetAuthToken ("");
			base.SetRequestContentType ("");
			base.SetOtherHeaders ("");
			base.SetAuthorizationValue ("");
		}

		/// <summary>
		/// Does nothing when x-ms-error-code is absent or empty. An error code containing
		/// AuthenticationFailed throws 603, and any other code throws 600. For example, code
		/// BlobNotFound gives "Server Error [BlobNotFound]: " followed by the reason phrase.
		/// </summary>
		protected internal override void CheckServerError () {
			string errorCode = GetResponseHeader ("x-ms-error-code");
			if (! (GetLength (errorCode) > 0)) return;
			TextBuffer message = new TextBuffer ();
			try {
				message.Format ("Server Error [%s]: ", new object[] {
					errorCode});
				message.Append (GetReasonPhrase (GetStatusCodeText ()));
			} catch (Exception) {
			}

			if (message.Length () > 0) {
				if (message.Contains ("AuthenticationFailed")) {
					throw new ServiceException (603, message.GetText ());
				} else {
					throw new ServiceException (600, message.GetText ());
				}

			}

		}

		/// <summary>
		/// Always throws. The message is built from Code and, when present, Message, Reason,
		/// HeaderName and QueryParameterName. If the XML cannot be parsed, the raw response text is
		/// appended instead. Messages containing AuthenticationFailed throw 603, and others throw
		/// 600.
		/// </summary>
		protected internal override void ThrowXmlError (TextBuffer response) {
			TextBuffer message = new TextBuffer ();
			base.ResetResponseTree ();
			try {
				base.f.AppendText (response.GetText ());
				base.f.Finish ();
				base.MoveTo ("/Error/Code");
				message.Format ("Server Error [%s]", new object[] {
					this.S ()});
				if (base.TryMoveTo ("/Error/Message")) {
					message.Append (": ");
					message.Append (this.S ());
				}

				if (base.TryMoveTo ("/Error/Reason")) {
					message.Append (" (Reason: ");
					message.Append (this.S ());
					message.Append (')');
				}

				if (base.TryMoveTo ("/Error/HeaderName")) {
					message.Append (" (HeaderName: ");
					message.Append (this.S ());
					message.Append (')');
				}

				if (base.TryMoveTo ("/Error/QueryParameterName")) {
					message.Append (" (QueryParameterName: ");
					message.Append (this.S ());
					message.Append (')');
				}

			} catch (Exception) {
				message.Append (response.GetText ());
			}

			if (message.Contains ("AuthenticationFailed")) {
				throw new ServiceException (603, message.GetText ());
			} else {
				throw new ServiceException (600, message.GetText ());
			}

		}

		/// <summary>
		/// Each Fire method forwards its arguments unchanged to the listener and does nothing when
		/// the owner is not an IBlobListener.
		/// </summary>
		public void FireBlobList (string name, string containerName, int blobType, string snapshotTime, long contentLength, string contentType, string creationTime, string lastModified, string eTag, bool deleted, bool leased, int leaseState) {
			if (listener != null) {
				listener.FireBlobList (name, containerName, blobType, snapshotTime, contentLength, contentType, creationTime, lastModified, eTag, deleted, leased, leaseState);
			}
		}

		public void FireBlockList (string blockId, int blockListType, int size) {
			if (listener != null) {
				listener.FireBlockList (blockId, blockListType, size);
			}
		}

		public void FireContainerList (string name, string eTag, string lastModified, bool leased, int publicAccess) {
			if (listener != null) {
				listener.FireContainerList (name, eTag, lastModified, leased, publicAccess);
			}
		}

		/// <summary>
		/// Overrides the base notification. An upload still reports fragment progress, with its
		/// interrupt array, to the same listener.
		/// </summary>
		public override void FireFragmentComplete (int fragment, int fragmentCount, bool[] interrupt) {
			if (listener != null) {
				listener.FireFragmentComplete (fragment, fragmentCount, interrupt);
			}
		}

		public void FireMetadataList (string containerName, string blobName, string snapshotTime, string name, string value) {
			if (listener != null) {
				listener.FireMetadataList (containerName, blobName, snapshotTime, name, value);
			}
		}

		public void FirePrefixList (string value) {
			if (listener != null) {
				listener.FirePrefixList (value);
			}
		}
	}
}
