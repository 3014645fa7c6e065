/*
 * Forwards listing and progress events to a fallback client when one is set, reads page ranges
 * from an XML response, answers named property get/set requests, and builds, signs and checks blob
 * REST requests. ExecuteRequestAsync walks a fixed chain of name checks where the first match
 * wins, and hands anything unmatched to the credentials object and then to the base class. A
 * request is built in steps: BuildQueryString moves any query pairs in the URL into
 * AdditionalHeaders through AddHeader and writes them back encoded, and BuildRequestHeaders splits
 * otherHeaders into ico. SignAndSend then passes both lists to the signer, and
 * WriteMetadataHeaders turns ico back into header text. CheckServerError turns an x-ms-error-code
 * response header into an ApiException.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
internal partial class BlobContainerClient : XmlResponseBase, IStorageComponent, ICertificateHolder, ICloudClient
{
  /// <summary>
  /// Passes every argument unchanged to fallbackClient; with no fallback client set the event is
  /// dropped without error, as in the other Fire methods below.
  /// </summary>
  public void FireBlobList(string blob, string accessTier, int archiveStatus, string contentMD5, long contentLength, string metadata, string eTag, string lastModified, string deletedTime, bool deleted, bool deletedGA, int retentionDaysLeft)
  {
    if (fallbackClient != null) {
      fallbackClient.FireBlobList(blob, accessTier, archiveStatus, contentMD5, contentLength, metadata, eTag, lastModified, deletedTime, deleted, deletedGA, retentionDaysLeft);
    }

  }

  public void FireBlockList(string blockName, int blockValid, int blockSize)
  {
    if (fallbackClient != null) {
      fallbackClient.FireBlockList(blockName, blockValid, blockSize);
    }

  }

  public void FireContainerList(string container, string contentMD5, string lastModified, bool hasMD, int duration)
  {
    if (fallbackClient != null) {
      fallbackClient.FireContainerList(container, contentMD5, lastModified, hasMD, duration);
    }
  }

  /// <summary>
  /// Unlike its neighbours this overrides a base method, so the base implementation is replaced
  /// rather than called.
  /// </summary>
  public override void FireFragmentComplete(int transfered, int total, bool[] aborted)
  {
    if (fallbackClient != null) {
      fallbackClient.FireFragmentComplete(transfered, total, aborted);
    }
  }
  public void FireMetadataList(string metadataName, string metadataValue, string visibility, string ifMatch, string ifNoneMatch)
  {
    if (fallbackClient != null) {
      fallbackClient.FireMetadataList(metadataName, metadataValue, visibility, ifMatch, ifNoneMatch);
    }
  }

  public void FirePrefixList(string prefix)
  {
    if (fallbackClient != null) {
      fallbackClient.FirePrefixList(prefix);
    }
  }

  /// <summary>
  /// Rebuilds pageRanges from the /PageList element: each child becomes a ByteRange flagged as
  /// cleared when its name compares equal to "ClearRange", with start and end read from its /Start
  /// and /End nodes.
  /// </summary>
  private void LoadPageRanges()
  {
    // Cleared first so a second parse replaces the earlier list instead of appending to it;
    // PageRangeCleared indexes this list.
    pageRanges.Clear();

    base.SelectPath("/PageList");
    // The child count j is read once and children are numbered from 1, so with 3 children i takes
    // 1, 2, 3; with none the loop body never runs and the list stays empty.
    for (int j = base.C(), i = 1; i <= j; i++) {
      ByteRange pr = new ByteRange();
      SelectChild("/PageList", i);
      pr.W(CompareNames("ClearRange", base.q()) == 0);

      U("/PageList", i, "/Start");
      pr.l(base.GetNodeNumber());

      U("/PageList", i, "/End");
      pr.p(base.GetNodeNumber());
      pageRanges.Add(pr);
    }
  }

  protected internal override async Task CreateBlobAsync()
  {
    // ResetDefaults runs only after the base call completes; if that call throws, the exception
    // propagates and the reset is skipped.
    await base.ExecuteBaseAsync();

    ResetDefaults();
  }

  /// <summary>
  /// For settable names a query returns the current value and a set stores request.GetValue() and
  /// returns an empty string; booleans come back as "True" or "False". Read-only names also require
  /// IsQuery, so a set on them falls through to later checks and finally to the base handler.
  /// </summary>
  protected internal override async Task<string> ExecuteRequestAsync(CommandRequest request)
  {
    if (request.Matches("APIVersion")) {
      if (request.IsQuery()) {
        return GetApiVersion();
      }
      SetApiVersion(request.GetValue());
      return "";
    }
    if (request.Matches("AppendedBlockCount") && request.IsQuery()) {
      return lastOffset.ToString();
    }
    if (request.Matches("AutoAddBlocks")) {
      if (request.IsQuery()) {
        return autoAddBlocks ? "True" : "False";
      }
      autoAddBlocks = request.GetBool();
      return "";
    }
    if (request.Matches("BlobAccessTier") && request.IsQuery()) {
      // Indexed lookups accept 0 to blobs.Count - 1; with 2 blobs an index of 2 or -1 throws
      // ApiException 605.
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      return ((RequestContext)blobs[index]).C();
    }
    if (request.Matches("BlobAccessTierChanged") && request.IsQuery()) {
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      return ((RequestContext)blobs[index]).GetDescription();
    }
    if (request.Matches("BlobAccessTierInferred") && request.IsQuery()) {
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      return ((RequestContext)blobs[index]).IsActive() ? "True" : "False";
    }
    if (request.Matches("BlobArchiveStatus") && request.IsQuery()) {
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      return ((RequestContext)blobs[index]).GetAuthor();
    }
    if (request.Matches("BlobCacheControl")) {
      // Here the index is checked before the query test, so setting the value also needs a valid
      // blob index.
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      RequestContext blob = (RequestContext)blobs[index];
      if (request.IsQuery()) {
        return blob.GetCategory();
      }
      blob.SetCategory(request.GetValue());
      return "";
    }
    if (request.Matches("BlobContentLanguage")) {
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      RequestContext blob = (RequestContext)blobs[index];
      if (request.IsQuery()) {
        return blob.GetLocale();
      }
      blob.SetLocale(request.GetValue());
      return "";
    }
    if (request.Matches("BlobRetentionDaysLeft") && request.IsQuery()) {
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      return ((RequestContext)blobs[index]).GetIndex().ToString();
    }
    if (request.Matches("BlobSoftDeleteTime") && request.IsQuery()) {
      int index = request.GetIndex();
      if (index < 0 || index >= blobs.Count) throw new ApiException(605, "Invalid index.");
      return ((RequestContext)blobs[index]).GetSuffix();
    }
    if (request.Matches("BlockListStringSeparator")) {
      if (request.IsQuery()) {
        return blockListSeparator.GetText();
      }
      blockListSeparator.Set(request.GetValue());
      return "";
    }
    if (request.Matches("CopyId") && request.IsQuery()) {
      return copyId.GetText();
    }
    if (request.Matches("CopyProgress") && request.IsQuery()) {
      return copyProgress.GetText();
    }
    if (request.Matches("CopyStatus") && request.IsQuery()) {
      return copyStatus.GetText();
    }
    if (request.Matches("CopySourceURL")) {
      // CopySourceURL reads and writes the EncryptionIvBuffer field.
      if (request.IsQuery()) {
        return EncryptionIvBuffer.GetText();
      }
      EncryptionIvBuffer.Set(request.GetValue());
      return "";
    }
    if (request.Matches("CopyStatusDesc") && request.IsQuery()) {
      return copyStatusDescription.GetText();
    }
    if (request.Matches("EncodeBlockIds")) {
      if (request.IsQuery()) {
        return encodeBlockIds ? "True" : "False";
      }
      encodeBlockIds = request.GetBool();
      return "";
    }
    if (request.Matches("Endpoint")) {
      if (request.IsQuery()) {
        return GetEndpointSuffix();
      }
      SetEndpointSuffix(request.GetValue());
      return "";
    }
    if (request.Matches("IfMatch")) {
      if (request.IsQuery()) {
        return ifMatch.GetText();
      }
      ifMatch.Set(request.GetValue());
      return "";
    }
    if (request.Matches("IncludeSnapshots")) {
      if (request.IsQuery()) {
        return includeSnapshots ? "True" : "False";
      }
      includeSnapshots = request.GetBool();
      return "";
    }
    if (request.Matches("IncludeSoftDeleted")) {
      if (request.IsQuery()) {
        return includeSoftDeleted ? "True" : "False";
      }
      includeSoftDeleted = request.GetBool();
      return "";
    }
    if (request.Matches("IncludeUncommittedBlobs")) {
      if (request.IsQuery()) {
        return includeUncommittedBlobs ? "True" : "False";
      }
      includeUncommittedBlobs = request.GetBool();
      return "";
    }
    if (request.Matches("LastStringToSign") && request.IsQuery()) {
      return requestSigner.r();
    }
    if (request.Matches("LeaseBreakPeriod") && request.IsQuery()) {
      return leaseBreakPeriod.ToString();
    }
    if (request.Matches("ListWithMetadata")) {
      if (request.IsQuery()) {
        return listWithMetadata ? "True" : "False";
      }
      listWithMetadata = request.GetBool();
      return "";
    }
    if (request.Matches("MaxResults")) {
      if (request.IsQuery()) {
        return GetMaxResults().ToString();
      }
      // A set goes through ValidateMaxResults rather than a direct field assignment.
      ValidateMaxResults(request.GetInt());
      return "";
    }
    if (request.Matches("PageRangeCleared") && request.IsQuery()) {
      int index = request.GetIndex();
      if (index < 0 || index >= pageRanges.Count) throw new ApiException(605, "Invalid index.");
      return ((ByteRange)pageRanges[index]).e() ? "True" : "False";
    }
    if (request.Matches("Prefix") && request.IsQuery()) {
      int index = request.GetIndex();
      // prefixes is a StringList2 counted with Count(), unlike the blobs and pageRanges lists.
      if (index < 0 || index >= prefixes.Count()) throw new ApiException(605, "Invalid index.");
      return prefixes.Get(index);
    }
    if (request.Matches("PrefixCount") && request.IsQuery()) {
      return prefixes.Count().ToString();
    }
    if (request.Matches("PreviousSnapshot")) {
      if (request.IsQuery()) {
        return previousSnapshot.GetText();
      }
      previousSnapshot.Set(request.GetValue());
      return "";
    }
    if (request.Matches("SendMetadata")) {
      if (request.IsQuery()) {
        return sendMetadata ? "True" : "False";
      }
      sendMetadata = request.GetBool();
      return "";
    }
    if (request.Matches("SendMetadataOnCopy")) {
      if (request.IsQuery()) {
        return sendMetadataOnCopy ? "True" : "False";
      }
      sendMetadataOnCopy = request.GetBool();
      return "";
    }
    if (request.Matches("SendMetadataOnPutBlockList")) {
      if (request.IsQuery()) {
        return sendMetadataOnPutBlockList ? "True" : "False";
      }
      sendMetadataOnPutBlockList = request.GetBool();
      return "";
    }
    if (request.Matches("SendMetadataOnSnapshot")) {
      if (request.IsQuery()) {
        return sendMetadataOnSnapshot ? "True" : "False";
      }
      sendMetadataOnSnapshot = request.GetBool();
      return "";
    }
    if (request.Matches("SharedAccessSignature")) {
      if (request.IsQuery()) {
        return sharedAccessSignature.GetText();
      }
      sharedAccessSignature.Set(request.GetValue());
      return "";
    }
    if (request.Matches("SimpleUploadLimit")) {
      if (request.IsQuery()) {
        return GetSimpleUploadLimit().ToString();
      }
      SetSimpleUploadLimit(request.GetLong());
      return "";
    }
    if (request.Matches("StorePrefixList")) {
      if (request.IsQuery()) {
        return GetStorePrefixList() ? "True" : "False";
      }
      SetStorePrefixList(request.GetBool());
      return "";
    }
    if (request.Matches("DateFormat")) {
      if (request.IsQuery()) {
        return dateFormat.GetText();
      }
      dateFormat.Set(request.GetValue());
      return "";
    }
    // The credentials object gets the first chance at any name not matched above; when credentials
    // is null this step is skipped.
    if (credentials != null && credentials.r(request)) {
      return await credentials.p(request);
    }
    // A LogLevel set not claimed by credentials is still passed to credentials.p and then also
    // reaches the base handler below, so both see the new value.
    if (request.Matches("LogLevel") && !request.IsQuery()) {
      await credentials.p(request);
    }
    return await base.ExecuteBaseRequestAsync(request);
  }

  /// <summary>
  /// Requires the container, destBlob and copyId, then adds comp=copy and copyid entries, the abort
  /// action header and the lease id only when one is set, and sends with an empty body.
  /// </summary>
  public async Task AbortCopyAsync(string destBlob, string copyId)
  {
    EnsureContainerSet();
    ThrowIfEmpty(destBlob, "DestBlob must be specified when calling this method.", true);
    CheckNotEmpty(copyId, "CopyId must be specified when calling this method.");

    TextBuffer2 uri = new TextBuffer2();
    BuildBlobUri(containerName.GetText(), destBlob, uri);

    AddHeader("comp", "copy");
    AddHeader("copyid", copyId);
    this.AddRequestHeader("x-ms-copy-action", "abort");
    AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());

    await this.SendCommandAsync(uri.GetText(), 5, "");
  }

  /// <summary>
  /// Only types 0, 1 and 2 are accepted; 3 throws ApiException 202. Each call appends a new entry,
  /// so a repeated id is added twice.
  /// </summary>
  public async Task AddBlockListEntryAsync(string id, int blockListType)
  {
    CheckNotEmpty(id, "Id must be specified when calling this method.");
    if (blockListType < 0 || blockListType > 2)
      throw new ApiException(202, "BlockListType must be 0, 1, or 2.");

    ServiceFault entry = new ServiceFault();
    entry.SetMessage(id);
    entry.SetCode(blockListType);
    blockList.Add(entry);
  }

  /// <summary>
  /// Adds a name/value HeaderEntry to metadataList without checking either value.
  /// </summary>
  public async Task AddBlockEntryAsync(string name, string value)
  {
    HeaderEntry entry = new HeaderEntry();
    entry.SetName(name);
    entry.SetValue(value);
    metadataList.Add(entry);
  }

  public async Task SetParamsAsync(string name, string value)
  {
    // Stored in rangeHeaders, which SendParameters later copies into the request through
    // AddHeader.
    SetHeaderIn(rangeHeaders, name, value, false);
  }

  public async Task AppendBlockAsync(string blobName)
  {
    EnsureContainerSet();
    ThrowIfEmpty(blobName, "AppendBlob must be specified when calling this method.", true);

    TextBuffer2 uri = new TextBuffer2();
    BuildBlobUri(containerName.GetText(), blobName, uri);

    AddHeader("comp", "appendblock");
    AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
    // If-Match is sent only when ifMatch holds text, so an empty value leaves the append
    // unconditional.
    AddRequestHeaderIfNotEmpty("If-Match", ifMatch.GetText());

    await ExecuteRequestAsync(uri.GetText(), false);
  }

  public async Task RefreshCredentialsAsync()
  {
    // The refresh is awaited before M() is read, so the authorization value comes from the
    // refreshed credentials.
    await credentials.v(true);
    base.SetAuthorizationValue(credentials.M());
  }

  private void EnsureContainerSet()
  {
    // An empty container name throws ApiException 604 before any URI is built.
    if (containerName.Length() == 0)
      throw new ApiException(604, "The Container property must be set before calling this method.");
  }

  private void SendParameters(bool skipExisting)
  {
    for (int index = 0; index < rangeHeaders.Count; index++) {
      QueryParam param = (QueryParam)rangeHeaders[index];
      // With skipExisting true a parameter whose name is already in AdditionalHeaders is left out;
      // with false every parameter is added, even a repeated one.
      if (!(skipExisting && ContainsHeader(AdditionalHeaders, param.GetName()))) {
        AddHeader(param.GetName(), param.GetValue());
      }
    }
  }

  /// <summary>
  /// Removes everything up to and including the first '?' of the signature, then joins it with '?'
  /// if the URL has no query yet and '&amp;' otherwise: SAS "?sv=x&amp;sig=y" on "/c/b" gives
  /// "/c/b?sv=x&amp;sig=y", and on "/c/b?comp=list" gives "/c/b?comp=list&amp;sv=x&amp;sig=y".
  /// Nothing is appended when the signature is empty.
  /// </summary>
  private void AppendSasQuery(TextBuffer2 url)
  {
    if (base.GetLength(this.GetSharedAccessSignature()) > 0) {
      TextBuffer2 signature = new TextBuffer2();
      signature.Set(this.GetSharedAccessSignature());
      int pos = signature.IndexOf('?');
      if (pos > -1) {
        signature.RemoveStart(pos + 1);
      }

      pos = url.IndexOf('?');
      url.Append(pos == -1 ? "?" : "&");
      url.Append(signature.GetText());
    }
  }

  /// <summary>
  /// The URL is trimmed and its query cut off; each '&amp;'-separated pair goes through AddHeader,
  /// and the URL is then rebuilt from AdditionalHeaders.
  /// </summary>
  private void BuildQueryString(string url, TextBuffer2 result)
  {
    result.Set(url);
    result.Trim();

    int queryStart = result.IndexOf('?');
    if (queryStart > -1) {
      StringList2 pairs = new StringList2();
      ParseValues(result.SubstringFrom(queryStart + 1), "&", pairs);
      result.KeepRange(0, queryStart);

      TextBuffer2 name = new TextBuffer2();
      TextBuffer2 value = new TextBuffer2();
      for (int index = 0; index < pairs.Count(); index++) {
        name.Set(pairs.Get(index));
        int eq = name.IndexOf('=');
        // A pair with no '=', such as "flag", is added with an empty value; for "a=c%2F" the name
        // is "a" and the value decodes to "c/". Only the value is URL-decoded, never the name.
        if (eq < 0 || eq >= name.Length() - 1) {
          value.Clear();
        } else if (eq > 0) {
          value.Set(name.SubstringFrom(eq + 1));
          value.UrlDecode();
          name.KeepRange(0, eq);
        } else {
          // A pair starting with '=', such as "=x", has no name and is dropped.
          continue;
        }
        AddHeader(name.GetText(), value.GetText());
      }
    }

    // The first entry gets '?' and later ones '&', so entries comp=list and restype=container on
    // "/c" give "/c?comp=list&restype=container"; the query pairs cut off above come back through
    // this loop.
    for (int index = 0; index < AdditionalHeaders.Count; index++) {
      QueryParam param = (QueryParam)AdditionalHeaders[index];
      result.Append(index > 0 ? '&' : '?');
      result.AppendUrlEncoded(param.GetName());
      result.Append('=');
      result.AppendUrlEncoded(param.GetValue());
    }
  }

  /// <summary>
  /// Splits the otherHeaders text on CRLF into headers. A line holding ':' starts a new header. A line
  /// without one is joined to the previous header with a space, and lines before the first header
  /// are dropped.
  /// </summary>
  private void BuildRequestHeaders()
  {
    TextBuffer2 line = new TextBuffer2();
    // x-ms-version is added from apiVersion on every call, before the free-form header text is
    // parsed.
    this.AddRequestHeader("x-ms-version", apiVersion.GetText());

    HeaderParser2 parser = new HeaderParser2();
    Header header = null;
    parser.C(otherHeaders.GetText(), "\r\n");
    parser.M(true);
    while (parser.o()) {
      line.Set(parser.e());
      int colon = line.IndexOf(':');
      if (colon >= 0) {
        header = new Header();
        header.SetFromLine(line.GetText(), colon);
        line.RemoveStart(colon + 1);
        line.Trim();
        // The value is the text after the first colon, trimmed, so "x-ms-meta-a:  b " yields "b";
        // later colons stay in the value.
        header.SetValue(line.GetText());
        ico.Add(header);
      } else if (header != null) {
        line.Trim();
        header.AppendValue(" ");
        header.AppendValue(line.GetText());
      }
    }
  }

  private void SignAndSend(int cod, string cne)
  {
    // The signing value is chosen in this order: a set authorizationValue, then a value from the
    // credentials object, then a shared-key signature built from the method, the headers and the
    // account key.
    if (authorizationValue.Length() == 0) {
      if (base.GetLength(credentials.M()) > 0) {
        base.SetAuthorizationValue(credentials.M());
      } else {
        TextBuffer2 cns = new TextBuffer2();
        TextBuffer2 cnf = new TextBuffer2();
        this.WriteHttpMethod(cod, cns);
        requestSigner.R(accountHost.GetText(), accountKey.GetText());
        // AdditionalHeaders and ico are both passed to the signer here, so query entries or
        // headers added after this call are not covered by the signature.
        requestSigner.W(cns.GetText(), cne, AdditionalHeaders, ico, cnf);
        base.SetAuthorizationValue(cnf.GetText());
      }
    } else {
      base.SetAuthorizationValue(authorizationValue.GetText());
    }
  }

  /// <summary>
  /// Writes each ico entry as "name: value" followed by CRLF, so entries a=1 and b=2 give "a:
  /// 1\r\nb: 2\r\n"; an empty ico sets otherHeaders to an empty string.
  /// </summary>
  private void WriteMetadataHeaders()
  {
    TextBuffer2 text = new TextBuffer2();
    for (int index = 0; index < ico.Count; index++) {
      QueryParam header = (QueryParam)ico[index];
      text.Append(header.GetName());
      text.Append(": ");
      text.Append(header.GetValue());
      text.Append("\r\n");
    }
    base.SetOtherHeaders(text.GetText());
  }

  protected internal override void ResetRequest()
  {
    // The base state is reset first; the authorization value, content type and other headers are
    // then emptied so nothing from the previous request is signed or sent again.
    base.ResetRequestState();

    base.SetAuthorizationValue("");
    base.SetRequestContentType("");
    base.SetOtherHeaders("");
    base.GN("");
  }

  protected internal override void CheckServerError()
  {
    // A response without x-ms-error-code is treated as success and the method returns at once.
    string errorCode = GetHeaderValue("x-ms-error-code");
    if (!(base.GetLength(errorCode) > 0))
      return;

    TextBuffer2 message = new TextBuffer2();
    // Any exception while formatting or reading the status line is swallowed, so the message may
    // hold only the "Server Error" prefix, or nothing if formatting failed first.
    try {
      message.Format("Server Error [%s]: ", new object[]{errorCode});
      message.Append(this.LO(ReadStatusLine()));
    } catch (Exception) {
    }

    // An empty message returns without raising; otherwise any message containing
    // "AuthenticationFailed" maps to 603 and every other error to 600.
    if (message.Length() > 0) {
      if (message.Contains("AuthenticationFailed")) {
        throw new ApiException(603, message.GetText());
      }
      throw new ApiException(600, message.GetText());
    }
  }
}
}
