/*
 * Connects the client's alias members to its real fields and helpers, starts the hand-built async
 * state machines, and reads list, block-list and error answers. Container and blob operations
 * first check their names, then build the resource URI with BuildBlobUri. Next they add query and
 * header values from the client's shared state: lease id, snapshot, If-Match and metadata. Finally
 * they send through SendCommandAsync, SendRequestAsync2 or D. Each launcher fills a machine's
 * owner and inputs, gives it a fresh builder and state -1, and lets Run start it. The list readers
 * walk 1-based child indexes and append to the client's lists while raising events.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
  /// <summary>
  /// BlobContainerClient's other half: the second names under which its other files reach the
  /// fields and methods of BlobContainerClient.cs/.2 (clw the container, cmi the lease id, cmv the snapshot, cmo the
  /// previous snapshot, clx/clu the container/blob list markers, cmm the prefix, clt the list delimiter, cmy the
  /// other headers, m/O the blob/container lists, k the metadata, clm the block list, cls the blob data, cna the
  /// signer, cnb the OAuth state, cmx the Authorization, clo the shared access signature), the launchers of the
  /// state machines of BlobContainerClient.5, and the list, block list and error readers.
  /// </summary>
  internal partial class BlobContainerClient {
    /// <summary>
    /// This one writer holds every XML request body, and BeginXmlAsync resets it, so only one body
    /// can be built at a time.
    /// </summary>
    private readonly RequestXmlWriter xmlWriter = new RequestXmlWriter();
    private readonly TextBuffer2 F = new TextBuffer2();

    // Fields under their second names.
    private TextBuffer2 clw { get { return containerName; } }
    /// <summary>
    /// clw and container both return containerName; most aliases have only a getter, so code that
    /// must replace a value writes the underlying field.
    /// </summary>
    private TextBuffer2 container { get { return containerName; } }
    private TextBuffer2 cmi { get { return leaseId; } }
    private TextBuffer2 cmv { get { return snapshotId; } }
    private TextBuffer2 snapshot { get { return snapshotId; } }
    private TextBuffer2 cmo { get { return previousSnapshot; } }
    private TextBuffer2 clx { get { return containerMarker; } }
    private TextBuffer2 clu { get { return blobMarker; } }
    private TextBuffer2 cmm { get { return prefix; } }
    private TextBuffer2 clt { get { return blobDelimiter; } }
    private TextBuffer2 cmy { get { return otherHeaders; } }
    private TextBuffer2 cmx { get { return authorizationValue; } }
    private TextBuffer2 clo { get { return sharedAccessSignature; } }
    private TextBuffer2 cml { get { return dateFormat; } }
    /// <summary>
    /// The new modifier hides an inherited member of the same name, so inside this class a means
    /// ifMatch rather than the base member.
    /// </summary>
    private new TextBuffer2 a { get { return ifMatch; } }
    private new RequestXmlWriter X { get { return xmlWriter; } }
    private ObjectList2 m { get { return blobs; } }
    private ObjectList2 O { get { return containers; } }
    private new ObjectList2 k { get { return metadataList; } }
    private ObjectList2 metadata { get { return metadataList; } }
    private ObjectList2 clm { get { return blockList; } }
    private StringList2 cmn { get { return valueList; } }
    private StringList2 prefixes { get { return valueList; } }
    private ByteBuffer2 cls { get { return contentBytes; } }
    private ByteBuffer2 transferStream { get { return contentBytes; } }
    private SharedKeySigner cna { get { return requestSigner; } }
    private OAuthAuthorizer cnb { get { return credentials; } }
    private int cmk { get { return maxResults; } }
    private bool cmj { get { return listWithMetadata; } }
    private bool cmf { get { return includeSoftDeleted; } }
    private bool cme { get { return includeSnapshots; } }
    private bool cmg { get { return includeUncommittedBlobs; } }
    private bool cmw { get { return storePrefixList; } }
    /// <summary>
    /// Only cmc, clr, cmr and cmh have setters, so these four settings can be changed through their
    /// aliases and the rest only through their fields.
    /// </summary>
    private bool cmc { get { return encodeBlockIds; } set { encodeBlockIds = value; } }
    private bool clr { get { return autoAddBlocks; } set { autoAddBlocks = value; } }
    private bool cmr { get { return sendMetadataOnPutBlockList; } set { sendMetadataOnPutBlockList = value; } }
    private bool cmp { get { return sendMetadata; } }
    private int cmh { get { return leaseBreakPeriod; } set { leaseBreakPeriod = value; } }

    // Methods under their second names.
    private void fk() { EnsureContainerSet(); }
    private void PrepareRequest() { EnsureContainerSet(); }
    /// <summary>
    /// This also hides an inherited U; calls to U inside this class build a blob URI through
    /// BuildBlobUri.
    /// </summary>
    private new void U(string containerName, string blob, TextBuffer2 uri) { BuildBlobUri(containerName, blob, uri); }
    private void BuildResourceUrl(string containerName, string blob, TextBuffer2 uri) { BuildBlobUri(containerName, blob, uri); }
    /// <summary>
    /// The two M overloads are told apart by their parameter count: three arguments write a
    /// block-list type, two write a lease action.
    /// </summary>
    private void M(int listType, bool forQuery, TextBuffer2 output) { WriteBlockListType(listType, forQuery, output); }
    private void M(int action, TextBuffer2 output) { WriteLeaseAction(action, output); }
    private void FormatSequenceNumberAction(int action, TextBuffer2 output) { WriteIncrementOperation(action, output); }
    private void py(string value) { ApplyBlockList(value); }
    private void pm(ObjectList2 list) { WriteMetadataHeaders(list); }
    private void AddMetadataHeaders(ObjectList2 list) { WriteMetadataHeaders(list); }
    private void pX(ObjectList2 list) { ReadMetadataHeaders(list); }
    private RequestContext FindBlob(string name) { return FindMatchingHeader(name); }
    private string Y(string value, string format, TextBuffer2 targetFormat) { return ResolveRelativeUri(value, format, targetFormat); }
    private int pr(string value) { return ParseLeaseState(value); }
    private int pt(string value) { return ParsePublicAccess(value); }
    private int P(string value) { return (int)this.n(value); }
    private void fO() { LoadPageRanges(); }
    private void pv(bool skipExisting) { SendParameters(skipExisting); }
    private void z(string url, TextBuffer2 result) { BuildQueryString(url, result); }
    private void fj() { BuildRequestHeaders(); }
    private void fC(int method, string url) { SignAndSend(method, url); }
    private void fd() { WriteMetadataHeaders(); }
    /// <summary>
    /// The explicit base call skips any override in this class and goes straight to the inherited
    /// setter, as pN does on the next line.
    /// </summary>
    private void pZ(string url) { base.SetTargetUrl(url); }
    private void pN(string authorization) { base.SetAuthorizationValue(authorization); }
    private new Task h(string blobName, string snapshotId, RequestContext blob) { return GetBlobPropertiesAsync(blobName, snapshotId, blob); }
    private new Task p(string blobName, string sourceName) { return UploadBlockBlobAsync(blobName, sourceName); }
    private Task f(string id, int blockListType) { return AddBlockListEntryAsync(id, blockListType); }
    /// <summary>
    /// The forceWrite flag passes unchanged to D, which stores it on the FileUploadMachine it
    /// starts.
    /// </summary>
    private Task ExecuteRequestAsync(string url, bool forceWrite) { return D(url, forceWrite); }

    /// <summary>Starts the XML body of a request.</summary>
    private Task BeginXmlAsync() {
      xmlWriter.Reset();
      // Resetting finishes at once, so an already-completed task lets callers await this step like
      // the other writer steps.
      return Task.FromResult(0);
    }
    private Task K() { return BeginXmlAsync(); }
    /// <summary>
    /// The start tag, text and end tag are awaited in turn so that one element's parts never
    /// interleave; ("Id", "x") writes an Id element holding x, with an empty namespace.
    /// </summary>
    private async Task WriteElementAsync(string name, string value) {
      await xmlWriter.WriteStartElementAsync(name, "");
      await xmlWriter.WriteStringAsync(value);
      await xmlWriter.WriteEndElementAsync();
    }
    private Task S(string name, string value) { return WriteElementAsync(name, value); }

    // Launchers of the state machines.
    private static Task Run<TMachine>(TMachine machine, ref AsyncTaskMethodBuilder builder) where TMachine : IAsyncStateMachine {
      // Start runs MoveNext at once, up to the first await that has not completed. Because the
      // builder comes by ref from the machine's own field, the returned Task is the one the
      // machine later completes or faults.
      builder.Start(ref machine);
      return builder.Task;
    }

    /// <summary>Uploads the blob data or the local file to a URL in one request (FileUploadMachine).</summary>
    private Task D(string url, bool forceWrite) {
      FileUploadMachine machine = new FileUploadMachine();
      machine.owner = this;
      machine.url = url;
      machine.forceWrite = forceWrite;
      machine.Builder = AsyncTaskMethodBuilder.Create();
      // State -1 tells MoveNext that this is its first entry; every launcher sets it after
      // creating the builder and before Run.
      machine.State = -1;
      return Run(machine, ref machine.Builder);
    }

    /// <summary>Puts one block (comp=block) of a block blob: its id into blockList (encoded when EncodeBlockIds is
    /// on), its bytes from source (BlockListCommitMachine).</summary>
    private Task q(string blobName, string blockId, TextBuffer2 blockList, ByteBuffer2 source) {
      // The blockList buffer comes from the caller, so the machine can fill in the id that goes
      // with this block.
      BlockListCommitMachine machine = new BlockListCommitMachine();
      machine.owner = this;
      machine.blobName = blobName;
      machine.blockId = blockId;
      machine.blockList = blockList;
      machine.source = source;
      machine.Builder = AsyncTaskMethodBuilder.Create();
      machine.State = -1;
      return Run(machine, ref machine.Builder);
    }

    /// <summary>Sends a request with a body (BlockWriteMachine).</summary>
    protected internal override Task SendChunkAsync(string url, int method, byte[] data, int length, bool readBody) {
      BlockWriteMachine machine = new BlockWriteMachine();
      machine.owner = this;
      machine.url = url;
      machine.method = method;
      machine.buffer = data;
      machine.bufferLength = length;
      // readBody goes to the machine unchanged along with the method code, buffer and length.
      machine.readBody = readBody;
      machine.Builder = AsyncTaskMethodBuilder.Create();
      machine.State = -1;
      return Run(machine, ref machine.Builder);
    }

    /// <summary>Uploads one fragment of a chunked upload as a block that is added to the block list (AppendBlockMachine).</summary>
    protected internal override Task SendFragmentAsync(ByteBuffer2 fragment, long totalLength) {
      AppendBlockMachine machine = new AppendBlockMachine();
      machine.owner = this;
      machine.source = fragment;
      // The total length of the chunked upload is stored as chunkLength next to this fragment.
      machine.chunkLength = totalLength;
      machine.Builder = AsyncTaskMethodBuilder.Create();
      machine.State = -1;
      return Run(machine, ref machine.Builder);
    }

    /// <summary>Turns an error answer into an ApiException (FaultReaderStateMachine).</summary>
    protected internal override Task ReportErrorAsync(TextBuffer2 body) {
      FaultReaderStateMachine machine = new FaultReaderStateMachine();
      machine.Owner = this;
      // Request holds the raw answer body, which FaultReaderStateMachine also appends when the
      // body cannot be read as an error document.
      machine.Request = body;
      machine.Builder = AsyncTaskMethodBuilder.Create();
      machine.State = -1;
      return Run(machine, ref machine.Builder);
    }

    /// <summary>Reads the containers of a list answer (ContainerListMachine).</summary>
    private Task fm() {
      ContainerListMachine machine = new ContainerListMachine();
      machine.Owner = this;
      machine.Builder = AsyncTaskMethodBuilder.Create();
      machine.State = -1;
      return Run(machine, ref machine.Builder);
    }

    /// <summary>Reads the blobs and prefixes of a list answer into m and cmn, raising BlobList, PrefixList and
    /// MetadataList.</summary>
    private async Task mZ() {
      // The child count read right after this selection sets the upper bound of the 1-based loop
      // below.
      base.SelectPath("/EnumerationResults/Blobs");
      int count = base.C();
      for (int index = 1; index <= count; index++) {
        // For index 2 this builds "/EnumerationResults/Blobs/[2]", the base path for that child's
        // Name, Snapshot and Properties lookups.
        string item = "/EnumerationResults/Blobs/[" + index + "]";
        SelectChild("/EnumerationResults/Blobs", index);
        // A BlobPrefix child adds its name to the prefix list and raises PrefixList; continue then
        // skips the blob steps, so prefixes never enter m.
        if (CompareNames("BlobPrefix", base.q()) == 0) {
          if (await n(item, "/Name")) {
            cmn.Add(GetNodeText());
            FirePrefixList(GetNodeText());
          }
          continue;
        }
        // Each blob entry gets a new RequestContext whose endpoint is the current container name.
        RequestContext blob = new RequestContext();
        blob.SetEndpoint(containerName.GetText());
        if (await n(item, "/Name")) blob.SetTag(GetNodeText());
        if (await n(item, "/Snapshot")) blob.SetPrefix(GetNodeText());
        // The && skips v() when there is no Deleted node. The flag is kept only for the event
        // below and is not stored on the blob.
        bool deleted = await n(item, "/Deleted") && v();
        string properties = item + "/Properties";
        if (await n(properties, "/AccessTier")) blob.SetTitle(GetNodeText());
        if (await n(properties, "/AccessTierChangeTime")) blob.SetDescription(GetNodeText());
        if (await n(properties, "/AccessTierInferred")) blob.SetActive(v());
        if (await n(properties, "/ArchiveStatus")) blob.SetAuthor(GetNodeText());
        if (await n(properties, "/Cache-Control")) blob.SetCategory(GetNodeText());
        if (await n(properties, "/Content-Disposition")) blob.SetVersion(GetNodeText());
        if (await n(properties, "/Content-Encoding")) blob.SetSource(GetNodeText());
        if (await n(properties, "/Content-Language")) blob.SetLocale(GetNodeText());
        if (await n(properties, "/Content-Length")) blob.SetTimestamp(g());
        if (await n(properties, "/Content-MD5")) blob.SetToken(GetNodeText());
        if (await n(properties, "/Content-Type")) blob.SetCulture(GetNodeText());
        if (await n(properties, "/Creation-Time")) blob.SetSubject(GetNodeText());
        if (await n(properties, "/Etag")) blob.SetNote(GetNodeText());
        // Only the exact text "locked" marks the blob as leased, and only "infinite" marks an
        // infinite lease on the next line; any other text gives false.
        if (await n(properties, "/LeaseStatus")) blob.SetReady(CompareNames("locked", GetNodeText()) == 0);
        if (await n(properties, "/LeaseDuration")) blob.SetClosed(CompareNames("infinite", GetNodeText()) == 0);
        if (await n(properties, "/LeaseState")) blob.SetRetries(ParseLeaseState(GetNodeText()));
        // Last-Modified is read with the HTTP-date pattern given here and rewritten into the
        // client's dateFormat.
        if (await n(properties, "/Last-Modified")) blob.SetAlias(ResolveRelativeUri(GetNodeText(), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
        if (await n(properties, "/BlobType")) blob.SetLevel(ParseBlobType(GetNodeText()));
        if (await n(properties, "/x-ms-blob-sequence-number")) blob.SetOffset(g());
        if (await n(properties, "/DeletedTime")) blob.SetSuffix(GetNodeText());
        if (await n(properties, "/RemainingRetentionDays")) blob.SetIndex((int)g());
        // The blob is added to m before BlobList is raised, so a handler already finds it in the
        // list.
        m.Add(blob);
        FireBlobList(blob.GetTag(), blob.GetPrefix(), blob.GetLevel(), blob.GetCulture(), blob.GetTimestamp(), blob.GetAlias(), blob.GetNote(), blob.C(), blob.GetSuffix(), deleted, blob.IsActive(), blob.GetIndex());
        // Metadata is read only when listing with metadata is on and the blob has a Metadata node;
        // entries named x-ms-invalid-name are skipped.
        if (cmj && await n(item, "/Metadata")) {
          int entries = base.C();
          for (int entry = 1; entry <= entries; entry++) {
            SelectChild(item + "/Metadata", entry);
            if (CompareNames("x-ms-invalid-name", base.q()) != 0) FireMetadataList(containerName.GetText(), blob.GetTag(), blob.GetPrefix(), base.q(), GetNodeText());
          }
        }
      }
    }

    /// <summary>Reads the committed and uncommitted blocks of a block list answer into clm, raising BlockList for each
    /// (type 0 committed, 1 uncommitted; ids decoded when EncodeBlockIds is on).</summary>
    private async Task fg() {
      // Clearing first means the answer replaces any block list kept from an earlier call instead
      // of adding to it.
      clm.Clear();
      string[] lists = { "/BlockList/CommittedBlocks", "/BlockList/UncommittedBlocks" };
      for (int type = 0; type < lists.Length; type++) {
        // A missing CommittedBlocks or UncommittedBlocks section is skipped, and the other section
        // is still read.
        if (!await SelectNodeAsync(lists[type])) continue;
        int count = base.C();
        for (int index = 1; index <= count; index++) {
          // A block without a Name or Size node is still added, with id "" or size 0.
          string id = "";
          int size = 0;
          if (await SelectNodeAsync(lists[type], index, "/Name")) id = GetNodeText();
          if (await SelectNodeAsync(lists[type], index, "/Size")) size = (int)g();
          if (cmc) {
            try {
              // A Name that is not valid base64 throws FormatException, which is caught, so the id
              // stays as the service sent it.
              id = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(id));
            } catch (FormatException) {
            }
          }
          // The block is held in a ServiceFault: the message carries the id and the code carries
          // the type, 0 or 1.
          ServiceFault block = new ServiceFault();
          block.SetMessage(id);
          block.SetCode(type);
          clm.Add(block);
          FireBlockList(id, type, size);
        }
      }
    }

    /// <summary>The Blob service's address when the setting CloudStorageAzureBlobURL names one (environment variable,
    /// else appSettings key; path style, e.g. "http://127.0.0.1:10000/devstoreaccount1" for Azurite), else "".</summary>
    private static string BlobServiceUrl() {
      string setting = S3RestClient.Setting("CloudStorageAzureBlobURL");
      return string.IsNullOrEmpty(setting) ? "" : setting.TrimEnd('/');
    }

    // The calls and settings of the public Azureblob component that its other files do not hold.
    internal string GetContainerMarker() { return containerMarker.GetText(); }
    internal void SetContainerMarker(string value) { containerMarker.Set(value); }
    internal string GetLeaseId() { return leaseId.GetText(); }
    internal void SetLeaseId(string value) { leaseId.Set(value); }
    /// <summary>One page of the account's containers (ContainerMarker continues a listing).</summary>
    internal Task ListContainersPageAsync() { return ListContainersAsync(); }

    /// <summary>Creates a container (PUT ?restype=container), with the metadata that is set.</summary>
    internal async Task CreateContainerAsync(string containerName) {
      // The name is checked before the URI is built, so an empty container throws before any
      // header is added or any request is sent.
      ThrowIfEmpty(containerName, "Container must be specified when calling this method.", true);
      TextBuffer2 uri = new TextBuffer2();
      BuildBlobUri(containerName, "", uri);
      AddHeader("restype", "container");
      // The metadata headers come from metadataList, so whatever metadata was set before this call
      // goes with the new container.
      WriteMetadataHeaders(metadataList);
      await this.SendCommandAsync(uri.GetText(), 5, "");
    }

    /// <summary>Deletes a container (DELETE ?restype=container).</summary>
    internal async Task DeleteContainerAsync(string containerName) {
      ThrowIfEmpty(containerName, "Container must be specified when calling this method.", true);
      TextBuffer2 uri = new TextBuffer2();
      BuildBlobUri(containerName, "", uri);
      AddHeader("restype", "container");
      // The lease header is sent only when a lease id is set, so a container without a lease is
      // deleted without it.
      AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
      await this.SendCommandAsync(uri.GetText(), 6, "");
    }

    /// <summary>Uploads a block blob in one request: the local file when one is set, else the blob data.</summary>
    internal async Task PutBlobAsync(string blobName) {
      // The container check runs before the blob-name check, so a missing container is reported
      // first.
      EnsureContainerSet();
      ThrowIfEmpty(blobName, "Blob must be specified when calling this method.", true);
      TextBuffer2 uri = new TextBuffer2();
      BuildBlobUri(containerName.GetText(), blobName, uri);
      // The blob type is always sent, while the content type, content encoding and lease id are
      // sent only when set.
      this.AddRequestHeader("x-ms-blob-type", "BlockBlob");
      AddRequestHeaderIfNotEmpty("x-ms-blob-content-type", contentType.GetText());
      AddRequestHeaderIfNotEmpty("x-ms-blob-content-encoding", contentEncoding.GetText());
      AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
      WriteMetadataHeaders(metadataList);
      // D gets true for forceWrite and picks the local file or the blob data as the body.
      await D(uri.GetText(), true);
    }

    /// <summary>Downloads a blob to the local file when one is set, else into the blob data; its properties are read
    /// from the answer's headers.</summary>
    internal async Task GetBlobAsync(string blobName) {
      EnsureContainerSet();
      ThrowIfEmpty(blobName, "Blob must be specified when calling this method.", true);
      TextBuffer2 uri = new TextBuffer2();
      BuildBlobUri(containerName.GetText(), blobName, uri);
      AddHeaderIfValue("snapshot", snapshotId.GetText());
      AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
      // contentBytes is reset before the download that fills it.
      contentBytes.Reset();
      // BeginTransfer is paired with FinishTransfer in the finally block, so the transfer is
      // closed even when the request or the read throws.
      BeginTransfer(true);
      try {
        await this.SendRequestAsync2(uri.GetText(), 1, "", false);
        await StartUploadAsync(contentBytes, true);
      } finally {
        FinishTransfer();
      }
      RequestContext properties = new RequestContext();
      ReadBlobProperties(blobName, snapshotId.GetText(), properties);
      // This runs only when the download succeeded; blobs then holds exactly one entry, built from
      // the answer's headers.
      blobs.Clear();
      blobs.Add(properties);
    }

    /// <summary>Deletes a blob (DELETE), or the snapshot that is set.</summary>
    internal async Task DeleteBlobAsync(string blobName) {
      EnsureContainerSet();
      ThrowIfEmpty(blobName, "Blob must be specified when calling this method.", true);
      TextBuffer2 uri = new TextBuffer2();
      BuildBlobUri(containerName.GetText(), blobName, uri);
      // The snapshot query is added only when a snapshot id is set; without it the DELETE targets
      // the base blob.
      AddHeaderIfValue("snapshot", snapshotId.GetText());
      AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
      await this.SendCommandAsync(uri.GetText(), 6, "");
    }

    private sealed partial class ContainerListMachine {
      // Locals.
      private TextBuffer2 buffer;
      private ResponseDetails container;
      private int containerCount;
      private int containerIndex;
      private int listingIndex;
      private int listingLimit;
      private bool hasContainerName, hasImmutabilityPolicy, hasLegalHold, hasLeaseInfo, hasInfiniteLease, hasDeleted;
      private bool hasAccessTier, hasBlobType, hasCopyInfo, hasContentInfo, hasMetadata, hasFlags;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public BlobContainerClient Owner;
      // Awaiters.
      private TaskAwaiter<bool> pendingAwaiter;
    }

    private sealed partial class FaultReaderStateMachine {
      /// <summary>Builds "Server Error [code]: message (Reason: ...) (HeaderName: ...) (QueryParameterName: ...)"
      /// from the error answer in Request (its raw text when it is not XML) and throws it: 603 for
      /// AuthenticationFailed, else 600.</summary>
      void IAsyncStateMachine.MoveNext() {
        // Each stage is guarded by state < n, so a resumed call skips the finished stages.
        // Resuming with State 2 skips the first two blocks and enters the third, where
        // TakeBoolResult collects the /Error/Reason lookup.
        int state = State;
        try {
          if (state < 0) {
            // innerContext and capturedException are set only on first entry, so a resume keeps
            // the message built so far.
            innerContext = new TextBuffer2();
            Owner.r();
            capturedException = null;
          }
          try {
            if (state < 0) {
              Owner.iev.p(Request.GetText());
              // When the task has not finished, Suspend records state 0 and MoveNext returns; the
              // builder calls MoveNext again once the task completes.
              if (Suspend(Owner.iev.b(), 0)) return;
            }
            if (state < 1) {
              // Only a resume from state 0 collects the awaited result; a failure there is caught
              // by the inner catch.
              if (state == 0) TakeResult();
              Owner.SelectPath("/Error/Code");
              // An error code X gives "Server Error [X]"; the later stages append ": message" and
              // the parenthesised parts to it.
              innerContext.Format("Server Error [%s]", new object[] { Owner.GetNodeText() });
              if (Suspend(Owner.T("/Error/Message"), 1)) return;
            }
            if (state < 2) {
              // hasCode holds the result of the /Error/Message lookup, and the message text is
              // appended only when that node exists.
              hasCode = TakeBoolResult();
              if (hasCode) {
                innerContext.Append(": ");
                innerContext.Append(Owner.GetNodeText());
              }
              if (Suspend(Owner.T("/Error/Reason"), 2)) return;
            }
            if (state < 3) {
              hasReason = TakeBoolResult();
              if (hasReason) {
                innerContext.Append(" (Reason: ");
                innerContext.Append(Owner.GetNodeText());
                innerContext.Append(')');
              }
              if (Suspend(Owner.T("/Error/HeaderName"), 3)) return;
            }
            if (state < 4) {
              hasHeader = TakeBoolResult();
              if (hasHeader) {
                innerContext.Append(" (HeaderName: ");
                innerContext.Append(Owner.GetNodeText());
                innerContext.Append(')');
              }
              if (Suspend(Owner.T("/Error/QueryParameterName"), 4)) return;
            }
            // The QueryParameterName lookup is the last stage, so its result is collected with no
            // further suspension.
            hasQueryName = TakeBoolResult();
            if (hasQueryName) {
              innerContext.Append(" (QueryParameterName: ");
              innerContext.Append(Owner.GetNodeText());
              innerContext.Append(')');
            }
          } catch (Exception ex) {
            // An answer that cannot be read as an error document is reported as its raw text.
            capturedException = ex;
            // The raw text follows whatever was already built: if reading failed before the code
            // was formatted, the message is the raw text alone; otherwise it comes after the
            // "Server Error [...]" part.
            innerContext.Append(Request.GetText());
          }
          string message = innerContext.GetText();
          innerContext = null;
          // The check looks at the whole message, raw text included, so "AuthenticationFailed"
          // anywhere selects 603. The throw falls to the outer catch, so the task always ends
          // faulted.
          throw new ApiException(message.Contains("AuthenticationFailed") ? 603 : 600, message);
        } catch (Exception ex) {
          // State -2 marks the machine as finished before the exception is passed to the builder.
          State = -2;
          Builder.SetException(ex);
        }
      }

      private bool Suspend(Task task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        // An awaiter that has already completed returns false, so the caller goes straight on to
        // the next stage in the same call.
        if (pendingAwaiter.IsCompleted) return false;
        State = resumeState;
        // AwaitUnsafeOnCompleted takes both arguments by ref, so the awaiter and the machine are
        // first copied into locals.
        TaskAwaiter awaiter = pendingAwaiter;
        FaultReaderStateMachine machine = this;
        Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private bool Suspend(Task<bool> task, int resumeState) {
        boolAwaiter = task.GetAwaiter();
        if (boolAwaiter.IsCompleted) return false;
        State = resumeState;
        TaskAwaiter<bool> awaiter = boolAwaiter;
        FaultReaderStateMachine machine = this;
        Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      /// <summary>
      /// The stored awaiter is cleared and State set back to -1 before GetResult, so a rethrown
      /// failure leaves the machine in its running state.
      /// </summary>
      private void TakeResult() {
        TaskAwaiter awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter);
        State = -1;
        awaiter.GetResult();
      }
      private bool TakeBoolResult() {
        TaskAwaiter<bool> awaiter = boolAwaiter;
        boolAwaiter = default(TaskAwaiter<bool>);
        State = -1;
        return awaiter.GetResult();
      }
      /// <summary>
      /// Nothing is stored here, because the builder already holds this same instance of the class.
      /// </summary>
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }
  }
}

namespace CloudStorage {
  /// <summary>The block id encoding of BlobContainerClient's block uploads (EncodeBlockIds).</summary>
  internal static class BlockIdEncoding {
    /// <summary>Sets the buffer to the base64 form of the first length characters of text (UTF-8).</summary>
    public static void Z(this TextBuffer2 buffer, string text, int length) {
      // A null text counts as "", and length is clamped between 0 and the text's length. With
      // "abcdef", length 3 keeps "abc", length 10 keeps all six characters, and length -2 keeps
      // "".
      string id = (text ?? "").Substring(0, Math.Min(Math.Max(0, length), (text ?? "").Length));
      // The kept text is UTF-8 encoded and then base64 encoded, so "abc" becomes "YWJj"; fg
      // reverses both steps when block ids are encoded.
      buffer.Set(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(id)));
    }
  }
}
