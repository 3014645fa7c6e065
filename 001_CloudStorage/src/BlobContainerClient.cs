/*
 * Holds the settings, result lists and header mapping for a client of the Azure Blob Storage REST
 * service. ResetDefaults fills every field, so the constructor and any later reset leave the
 * client in the same known state. The setters validate or normalise their input before storing it.
 * BuildBlobUri and WriteMetadataHeaders turn that state into outgoing request URIs and headers.
 * The Read* methods and the Parse* helpers go the other way, copying response headers into
 * property objects, and the Write* helpers turn integer codes back into the strings the service
 * uses.
 */
namespace CloudStorage {
  internal partial class BlobContainerClient : XmlResponseBase, IStorageComponent, ICertificateHolder, ICloudClient {
    /// <summary>
    /// lastOffset, leaseBreakPeriod and maxResults start at -1 in ResetDefaults, and -1 is one of the
    /// values ValidateMaxResults accepts.
    /// </summary>
    private long lastOffset;
    private bool autoAddBlocks;
    private bool encodeBlockIds;
    private bool includeSnapshots;
    private bool includeSoftDeleted;
    private bool includeUncommittedBlobs;
    private int leaseBreakPeriod;
    private bool listWithMetadata;
    private int maxResults;
    private bool sendMetadata;
    private bool sendMetadataOnCopy;
    private bool sendMetadataOnPutBlockList;
    private bool sendMetadataOnSnapshot;
    private long simpleUploadLimit;
    private bool storePrefixList;
    private bool useHttps;
    private SharedKeySigner requestSigner;
    private OAuthAuthorizer credentials;
    private ObjectList2 metadataList = new ObjectList2();
    private ObjectList2 blobs = new ObjectList2();
    private ObjectList2 blockList = new ObjectList2();
    private ObjectList2 containers = new ObjectList2();
    private ObjectList2 signedIdentifiers = new ObjectList2();
    private ObjectList2 pageRanges = new ObjectList2();
    private ObjectList2 rangeHeaders = new ObjectList2();
    private TextBuffer2 accountKey = new TextBuffer2();
    private TextBuffer2 accountHost = new TextBuffer2();
    private TextBuffer2 apiVersion = new TextBuffer2();
    private ByteBuffer2 contentBytes = new ByteBuffer2();
    private TextBuffer2 contentType = new TextBuffer2();
    private TextBuffer2 contentEncoding = new TextBuffer2();
    private TextBuffer2 blockListSeparator = new TextBuffer2();
    private TextBuffer2 containerName = new TextBuffer2();
    private TextBuffer2 blobMarker = new TextBuffer2();
    private TextBuffer2 copyId = new TextBuffer2();
    private TextBuffer2 copyProgress = new TextBuffer2();
    private TextBuffer2 containerMarker = new TextBuffer2();
    private TextBuffer2 copyStatus = new TextBuffer2();
    private TextBuffer2 copyStatusDescription = new TextBuffer2();
    private TextBuffer2 endpointSuffix = new TextBuffer2();
    private TextBuffer2 ifMatch = new TextBuffer2();
    private TextBuffer2 snapshotId = new TextBuffer2();
    private TextBuffer2 dateFormat = new TextBuffer2();
    private TextBuffer2 blobDelimiter = new TextBuffer2();
    private StringList2 valueList = new StringList2();
    private TextBuffer2 previousSnapshot = new TextBuffer2();
    private TextBuffer2 sharedAccessSignature = new TextBuffer2();
    private TextBuffer2 prefix = new TextBuffer2();
    private TextBuffer2 authorizationValue = new TextBuffer2();
    private TextBuffer2 otherHeaders = new TextBuffer2();
    private IStorageComponent fallbackClient = null;
    private TextBuffer2 leaseId = new TextBuffer2();
    public BlobContainerClient(object owner, object config) : base(owner, config) {
      // fallbackClient stays null unless the owner itself implements IStorageComponent.
      if (owner is IStorageComponent) fallbackClient = (IStorageComponent)owner;
      requestSigner = new SharedKeySigner(config);
      credentials = new OAuthAuthorizer(null, config, this);
      credentials.g("", "", "");
      // ResetDefaults runs last, after the signer and authorizer exist, because it calls
      // credentials.g again.
      ResetDefaults();
    }
    private void ResetDefaults() {
      lastOffset = -1L;
      autoAddBlocks = true;
      encodeBlockIds = true;
      // 104857600 is 100 × 1024 × 1024, so the default fragment buffer is 100 MiB.
      FragmentBufferSize = 104857600;
      includeSnapshots = false;
      includeSoftDeleted = false;
      includeUncommittedBlobs = false;
      leaseBreakPeriod = -1;
      listWithMetadata = false;
      maxResults = -1;
      valueList.Clear();
      DisableResume = true;
      sendMetadata = false;
      sendMetadataOnCopy = false;
      sendMetadataOnPutBlockList = false;
      sendMetadataOnSnapshot = false;
      // 268435456 is 256 × 1024 × 1024, so by default uploads up to 256 MiB fall under the simple
      // upload limit.
      simpleUploadLimit = 268435456L;
      storePrefixList = false;
      this.useHttps = true;
      accountKey.Clear();
      metadataList.Clear();
      accountHost.Clear();
      apiVersion.Set("2019-12-12");
      this.blobs.Clear();
      contentBytes.Reset();
      contentType.Clear();
      contentEncoding.Clear();
      blockList.Clear();
      // ApplyBlockList splits its input on this separator, so the default expects comma-separated
      // items.
      blockListSeparator.Set(",");
      containerName.Clear();
      this.containers.Clear();
      blobMarker.Clear();
      copyId.Clear();
      copyProgress.Clear();
      containerMarker.Clear();
      copyStatus.Clear();
      copyStatusDescription.Clear();
      dateFormat.Clear();
      endpointSuffix.Set(".core.windows.net");
      ifMatch.Clear();
      snapshotId.Clear();
      signedIdentifiers.Clear();
      leaseId.Clear();
      blobDelimiter.Clear();
      previousSnapshot.Clear();
      pageRanges.Clear();
      rangeHeaders.Clear();
      sharedAccessSignature.Clear();
      prefix.Clear();
      authorizationValue.Clear();
      otherHeaders.Clear();
      credentials.g("", "", "");
    }
    public string GetAccessKey() {
      return accountKey.GetText();
    }
    public void SetAccessKey(string value) {
      accountKey.Set(value);
    }
    public ObjectList2 GetMetadataList() {
      return metadataList;
    }
    public string GetAccountHost() {
      return accountHost.GetText();
    }
    public void SetAccountHost(string value) {
      accountHost.Set(value);
    }
    public string GetApiVersion() {
      return apiVersion.GetText();
    }
    public void SetApiVersion(string value) {
      apiVersion.Set(value);
    }
    public string GetAuthorizationProperty() {
      return authorizationValue.GetText();
    }
    public void SetAuthorizationProperty(string value) {
      authorizationValue.Set(value);
    }
    public ObjectList2 GetBlobs() {
      return this.blobs;
    }
    public byte[] GetContentBytes() {
      return contentBytes.GetBytes();
    }
    public void SetContentBytes(byte[] value) {
      contentBytes.Load(value);
    }
    public string GetContentType() {
      return contentType.GetText();
    }
    public void SetContentType(string value) {
      contentType.Set(value);
    }
    public string GetContentEncoding() {
      return contentEncoding.GetText();
    }
    public void SetContentEncoding(string value) {
      contentEncoding.Set(value);
    }
    public ObjectList2 GetBlockList() {
      return blockList;
    }
    public string GetSelectedContainer() {
      return containerName.GetText();
    }
    public void SetSelectedContainer(string value) {
      // Strips '/' characters before trimming, so " /data/ " becomes " data " and then "data".
      // This keeps the name from adding extra path segments in BuildBlobUri.
      containerName.Set(value);
      containerName.Replace("/", "");
      containerName.Trim();
    }
    public ObjectList2 GetContainers() {
      return this.containers;
    }
    public string GetBlobMarker() {
      return blobMarker.GetText();
    }
    public void SetBlobMarker(string value) {
      blobMarker.Set(value);
    }
    public string GetEndpointSuffix() {
      return endpointSuffix.GetText();
    }
    public void SetEndpointSuffix(string value) {
      // Trims the value first. A value left empty restores the default suffix, and a value ending
      // in "/" loses exactly one trailing slash, so ".core.example.net/" is stored as
      // ".core.example.net".
      endpointSuffix.Set(value);
      endpointSuffix.Trim();
      if (endpointSuffix.Length() == 0) {
        endpointSuffix.Set(".core.windows.net");
      } else if (endpointSuffix.EndsWith("/")) {
        endpointSuffix.KeepRange(0, endpointSuffix.Length() - 1);
      }
    }
    public string GetSnapshotId() {
      return snapshotId.GetText();
    }
    public void SetSnapshotId(string value) {
      snapshotId.Set(value);
    }
    private int GetMaxResults() {
      return maxResults;
    }
    private void ValidateMaxResults(int value) {
      // Accepts -1 or 1 through 5000 and throws code 202 otherwise. For example, 0 fails the first
      // test because it is neither -1 nor at least 1, 5001 fails the upper bound, and -2 fails
      // like 0.
      if (!(value == -1 || value >= 1) || value > 5000) throw new ApiException(202, "Valid values for MaxResults are -1 or 1-5000 (inclusive).");
      maxResults = value;
    }
    public ObjectList2 GetSignedIdentifiers() {
      return signedIdentifiers;
    }
    public string GetOtherHeaderText() {
      return otherHeaders.GetText();
    }
    public void SetOtherHeaderText(string value) {
      otherHeaders.Set(value);
    }
    public ObjectList2 GetResponseHeaders() {
      // Returns the pageRanges list, so callers get whatever that list holds.
      return pageRanges;
    }
    public string GetBlobDelimiter() {
      return blobDelimiter.GetText();
    }
    public void SetBlobDelimiter(string value) {
      blobDelimiter.Set(value);
    }
    public ObjectList2 GetRangeHeaders() {
      return rangeHeaders;
    }
    public string GetSasToken() {
      // Both SAS token accessors use the inherited RangeHeader buffer, not the
      // sharedAccessSignature field.
      return RangeHeader.GetText();
    }
    public void SetSasToken(string value) {
      RangeHeader.Set(value);
    }
    public string GetSharedAccessSignature() {
      return sharedAccessSignature.GetText();
    }
    public long GetSimpleUploadLimit() {
      return simpleUploadLimit;
    }
    public void SetSimpleUploadLimit(long value) {
      // 5368709120 is 5 × 1024³, so the limit runs from -1 up to 5 GiB. Any value below -1 throws
      // code 202.
      if (value < -1L || value > 5368709120L) throw new ApiException(202, "Invalid SimpleUploadLimit value.");
      simpleUploadLimit = value;
    }
    public string GetListPrefix() {
      return prefix.GetText();
    }
    public void SetListPrefix(string value) {
      prefix.Set(value);
    }
    public bool GetStorePrefixList() {
      return storePrefixList;
    }
    public void SetStorePrefixList(bool value) {
      storePrefixList = value;
    }
    public bool GetUseHttps() {
      return this.useHttps;
    }
    public void SetUseHttps(bool value) {
      this.useHttps = value;
    }
    public OAuthConfig GetRequestRunner() {
      return credentials.H();
    }
    public void AddBlockToList(string id, int listType) {
      // The id must be non-empty, and listType must be 0, 1 or 2. These are the same codes
      // WriteBlockListType turns into Committed, Uncommitted and Latest.
      this.CheckNotEmpty(id, "Id must be specified when calling this method.");
      if (listType < 0 || listType > 2) throw new ApiException(202, "BlockListType must be 0, 1, or 2.");
      ServiceFault entry = new ServiceFault();
      // The entry reuses ServiceFault as a holder, with the block id as its message and the list
      // type as its code.
      entry.SetMessage(id);
      entry.SetCode(listType);
      blockList.Add(entry);
    }
    private void WriteMetadataHeaders(ObjectList2 metadata) {
      HeaderEntry item;
      TextBuffer2 name = new TextBuffer2();
      for (int index = 0; index < metadata.Count; index++) {
        item = (HeaderEntry)metadata[index];
        name.Set(item.GetName());
        // Names that already carry the "x-ms-meta-" prefix are sent unchanged, and other names get
        // it prepended, so "color" is sent as "x-ms-meta-color". ReadMetadataHeaders strips the
        // same prefix on the way back.
        if (!name.StartsWith("x-ms-meta-")) {
          name.Set("x-ms-meta-");
          name.Append(item.GetName());
        }
        this.AddRequestHeader(name.GetText(), item.GetValue());
      }
    }
    private void BuildBlobUri(string container, string blob, TextBuffer2 uri) {
      // Code 603 is thrown before any URI is built, even when BlobServiceUrl would supply the
      // base.
      if (accountHost.Length() == 0) throw new ApiException(603, "Account must be set.");
      if (BlobServiceUrl().Length > 0) uri.Set(BlobServiceUrl()); else {
      uri.Set(this.useHttps ? "https://" : "http://");
      uri.Append(accountHost.GetText());
      uri.Append(".blob");
      uri.Append(endpointSuffix.GetText());
      }
      uri.Append('/');
      // The blob name is appended only when a container is present. With an empty container, the
      // URI ends at the service root "/".
      if (base.GetLength(container) > 0) {
        uri.Append(container);
        if (base.GetLength(blob) > 0) {
          uri.Append('/');
          SharedKeySigner.C(blob, uri);
        }
      }
      // The SAS query is added last, after the path is complete.
      this.AppendSasQuery(uri);
    }
    private void ApplyBlockList(string value) {
      // Empty input returns without touching the current block list.
      if (base.GetLength(value) == 0) return;
      StringList2 items = new StringList2();
      SplitValues(value, blockListSeparator.GetText(), items, false, false, true);
      if (items.Count() == 0) throw new ApiException(202, "Malformed block list string.");
      // The old list is cleared only after splitting yields at least one item. If a later item is
      // malformed, the exception leaves the list holding only the items already added.
      blockList.Clear();
      for (int index = 0; index < items.Count(); index++) {
        string item = items.Get(index);
        int listType;
        // Each item's branch sets its list type: "C:" gives 0, "U:" gives 1 and "L:" gives 2. Any
        // other start throws code 202.
        if (l("C:", item, 2) == 0) listType = 0; else if (l("U:", item, 2) == 0) listType = 1; else if (l("L:", item, 2) == 0) listType = 2; else throw new ApiException(202, "Malformed block list string; each item must begin with \"C:\", \"U:\", or \"L:\".");
        // An item must be longer than its two-character prefix, so "C:" alone throws. For
        // "C:abc,U:def", block abc is added with type 0 and def with type 1.
        if (!(base.GetLength(item) > 2)) throw new ApiException(202, "Malformed block string; each item must include a block Id.");
        this.AddBlockToList(StringUtil2.SubstringFrom(item, 2), listType);
      }
    }
    private RequestContext FindMatchingHeader(string name) {
      for (int index = 0; index < this.blobs.Count; index++) {
        RequestContext entry = (RequestContext)this.blobs[index];
        // Only entries with an empty prefix can match, and the first match by CompareNames is
        // returned. When nothing matches, the result is null.
        if (base.GetLength(entry.GetPrefix()) == 0 && CompareNames(name, entry.GetTag()) == 0) return entry;
      }
      return null;
    }
    private string ResolveRelativeUri(string value, string format, TextBuffer2 targetFormat) {
      // With no target format set, or an empty value, the header text is returned unchanged.
      // Otherwise the value is parsed with the given pattern and re-rendered in the target format.
      if (targetFormat.Length() == 0 || value.Length == 0) return value; else {
        PollEngine converter = new PollEngine(value, format);
        return converter.Format(targetFormat.GetText());
      }
    }
    private int ParseBlobType(string value) {
      // Any value other than AppendBlob or PageBlob, including an empty one, maps to 0.
      // WriteBlobType writes 0 as "BlockBlob".
      if (CompareNames(value, "AppendBlob") == 0) {
        return 2;
      } else if (CompareNames(value, "PageBlob") == 0) {
        return 1;
      } else return 0;
    }
    private void WriteBlobType(int blobType, TextBuffer2 output) {
      switch (blobType) {
      case 2:
        output.Set("AppendBlob");
        break;
      case 1:
        output.Set("PageBlob");
        break;
      default:
        output.Set("BlockBlob");
        break;
      }
    }
    private void WriteBlockListType(int listType, bool forQuery, TextBuffer2 output) {
      switch (listType) {
      case 2:
        // forQuery picks the lowercase query-string form. Type 2 is "all" in a query but "Latest"
        // in a block list body.
        output.Set(forQuery ? "all" : "Latest");
        break;
      case 1:
        output.Set(forQuery ? "uncommitted" : "Uncommitted");
        break;
      default:
        output.Set(forQuery ? "committed" : "Committed");
        break;
      }
    }
    private void WriteLeaseAction(int action, TextBuffer2 output) {
      switch (action) {
      case 4:
        output.Set("break");
        break;
      case 3:
        output.Set("release");
        break;
      case 2:
        output.Set("change");
        break;
      case 1:
        output.Set("renew");
        break;
      // 0 and any code not listed produce "acquire".
      default:
        output.Set("acquire");
        break;
      }
    }
    private int ParseLeaseState(string value) {
      // Checks run from "broken" down to "leased", and any other text, including empty, gives 0.
      if (CompareNames(value, "broken") == 0) return 4; else if (CompareNames(value, "breaking") == 0) return 3; else if (CompareNames(value, "expired") == 0) return 2; else if (CompareNames(value, "leased") == 0) return 1; else return 0;
    }
    private int ParsePublicAccess(string value) {
      // Only "container" and "blob" map to non-zero values, and everything else becomes 0.
      if (CompareNames(value, "container") == 0) return 2; else if (CompareNames(value, "blob") == 0) return 1; else return 0;
    }
    private void WriteIncrementOperation(int operation, TextBuffer2 output) {
      switch (operation) {
      case 3:
        output.Set("max");
        break;
      case 2:
        output.Set("update");
        break;
      case 1:
        output.Set("increment");
        break;
      default:
        // 0 or any unknown code clears the output rather than writing a word.
        output.Clear();
        break;
      }
    }
    private void ReadBlobProperties(string tag, string prefix, RequestContext properties) {
      // Reset runs first so no value from an earlier blob survives when a header is absent.
      properties.Reset();
      properties.SetTitle(GetHeaderValue("x-ms-access-tier"));
      properties.SetDescription(GetHeaderValue("x-ms-access-tier-change-time"));
      // The boolean fields are true only when CompareNamesExact reports a match: "true" for
      // tier-inferred, "locked" for lease status and "infinite" for lease duration.
      properties.SetActive(this.CompareNamesExact("true", GetHeaderValue("x-ms-access-tier-inferred")) == 0);
      properties.SetAuthor(GetHeaderValue("x-ms-archive-status"));
      properties.SetCategory(GetHeaderValue("Cache-Control"));
      // The endpoint records the currently selected container, not a value from the response.
      properties.SetEndpoint(containerName.GetText());
      properties.SetVersion(GetHeaderValue("Content-Disposition"));
      properties.SetSource(GetHeaderValue("Content-Encoding"));
      properties.SetLocale(GetHeaderValue("Content-Language"));
      properties.SetTimestamp(this.n(GetHeaderValue("Content-Length")));
      properties.SetToken(GetHeaderValue("Content-MD5"));
      properties.SetCulture(GetHeaderValue("Content-Type"));
      properties.SetSubject(GetHeaderValue("x-ms-creation-time"));
      properties.SetNote(GetHeaderValue("ETag"));
      properties.SetReady(this.CompareNamesExact("locked", GetHeaderValue("x-ms-lease-status")) == 0);
      properties.SetClosed(this.CompareNamesExact("infinite", GetHeaderValue("x-ms-lease-duration")) == 0);
      properties.SetRetries(ParseLeaseState(GetHeaderValue("x-ms-lease-state")));
      // Last-Modified is parsed with the HTTP date pattern and only reformatted when dateFormat is
      // set.
      properties.SetAlias(ResolveRelativeUri(GetHeaderValue("Last-Modified"), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
      properties.SetTag(tag);
      properties.SetPrefix(prefix);
      properties.SetLevel(ParseBlobType(GetHeaderValue("x-ms-blob-type")));
      // The sequence number is read only for level 1, which ParseBlobType gives to PageBlob.
      if (properties.GetLevel() == 1) {
        properties.SetOffset(this.n(GetHeaderValue("x-ms-blob-sequence-number")));
      }
    }
    private void ReadContainerProperties(string summary, ResponseDetails details) {
      // Reset clears values left from an earlier container before the headers are mapped in.
      details.Reset();
      details.SetBody(GetHeaderValue("ETag"));
      details.SetEnabled(this.CompareNamesExact("true", GetHeaderValue("x-ms-has-immutability-policy")) == 0);
      details.SetVisible(this.CompareNamesExact("true", GetHeaderValue("x-ms-has-legal-hold")) == 0);
      details.SetLocked(this.CompareNamesExact("locked", GetHeaderValue("x-ms-lease-status")) == 0);
      details.SetDirty(this.CompareNamesExact("infinite", GetHeaderValue("x-ms-lease-duration")) == 0);
      details.SetPriority(ParseLeaseState(GetHeaderValue("x-ms-lease-state")));
      details.SetDetail(ResolveRelativeUri(GetHeaderValue("Last-Modified"), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", dateFormat));
      details.SetSummary(summary);
      details.SetWeight(ParsePublicAccess(GetHeaderValue("x-ms-blob-public-access")));
    }
    private void ReadCopyProperties() {
      // Each call overwrites all four copy fields from the current response headers.
      copyId.Set(GetHeaderValue("x-ms-copy-id"));
      copyProgress.Set(GetHeaderValue("x-ms-copy-progress"));
      copyStatus.Set(GetHeaderValue("x-ms-copy-status"));
      copyStatusDescription.Set(GetHeaderValue("x-ms-copy-status-description"));
    }
    private void ReadMetadataHeaders(ObjectList2 metadata) {
      TextBuffer2 name = new TextBuffer2();
      // Walks every header in the list that tw() returns and keeps only the ones whose name starts
      // with "x-ms-meta-".
      ObjectList2 headers = tw();
      for (int index = 0; index < headers.Count; index++) {
        MetadataEntry header = (MetadataEntry)headers[index];
        name.Set(header.J());
        if (name.StartsWith("x-ms-meta-")) {
          // Drops the 10 characters of "x-ms-meta-", so "x-ms-meta-color" is stored as "color".
          name.RemoveStart(10);
          HeaderEntry item = new HeaderEntry();
          item.SetName(name.GetText());
          item.SetValue(header.p());
          // Items are appended without clearing the list first, so callers that want fresh results
          // must clear it themselves.
          metadata.Add(item);
        }
      }
    }
  }
}
