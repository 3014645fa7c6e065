/*
 * Talks to the B2 storage API: operations such as listing, copying, deleting and uploading first
 * call EnsureAuthorized, which runs Authorize2 only while authToken is empty, then build a v2 URL
 * from the apiUrl stored by ParseAuthorizeResponse, send the request and read the JSON reply into
 * lists such as files, buckets, parts and appKeys while firing owner events. Paging tokens kept in
 * fields let repeated list calls continue. Uploads above SimpleUploadLimit take a resumable
 * large-file path held in largeFileId, nextPartNumber and a cached part URL and token.
 * authContext, set just before a request, tells ParseErrorResponse which token a rejection
 * concerns.
 */
using System;


namespace CloudStorage {
/// <summary>
/// Keeps all settings, credentials, paging tokens and parsed results per instance; ResetState
/// returns every one of the listed fields to its starting value.
/// </summary>
internal class CloudFileClient : TreeNodeBase, IClientEvents, IBlobSettings, IBlobEvents
{
  
//Constructors / Destructors...
#pragma warning disable
  public CloudFileClient(object owner, object context) : base(owner, context)
  {
    // Events are forwarded only when the owner implements IClientEvents; otherwise eventSink stays
    // null and every Fire method does nothing.
    if (owner is IClientEvents) eventSink = (IClientEvents)owner;
    this.ResetState();
  }
#pragma warning restore

  /// <summary>
  /// Sets the defaults used after construction and by ResetRequest. The -1 values mean "not set":
  /// base.E at -1 lets the next ParseAuthorizeResponse adopt the server's recommended part size, -1
  /// result limits leave the count parameter out of list requests, and a -1 SimpleUploadLimit makes
  /// UploadFile always upload in one request. Clearing largeFileId and zeroing nextPartNumber also
  /// drops any resumable upload state.
  /// </summary>
  private void ResetState()
  {
    credentialsChanged = false;
    authContext = 0;
    base.E = -1;
    // -1 matches none of the ListFiles modes 0, 1 and 2, so the next listing always starts from
    // its first page.
    lastListMode = -1;
    listWithMetadata = false;
    maxAppKeyResults = -1;
    maxPartResults = -1;
    maxResults = -1;
    nextPartNumber = 0;
    rde = true;
    sendMetadataOnCopy = false;
    SimpleUploadLimit = -1L;
    retryingPart = false;


    accountInfo.C();
    apiUrl.Clear();
    this.keyPagingToken.Clear();
    appKeys.Clear();
    this.applicationKey.Clear();
    this.applicationKeyId.Clear();
    authToken.Clear();
    this.partUploadAuthToken.Clear();
    this.largeFileId.Clear();
    partUploadUrl.Clear();
    this.buckets.Clear();
    clientModifiedTime.Clear();
    contentType.Clear();
    delimiter.Clear();
    downloadAuthToken.Clear();
    downloadUrl.Clear();
    requestBody.Clear();
    this.fileListToken.Clear();
    files.Clear();
    this.ifRevision.Clear();
    metadata.Clear();
    partPagingToken.Clear();
    parts.Clear();
    namePrefix.Clear();
    extraParams.Clear();
    responseHeaders.Clear();
    fileVersionToken.Clear();
  }

//Public Functions and Properties...
  public AccountInfo2 ParentNode() 
  {
    return accountInfo;
  }


  public string NodeText() 
  {
    // Returns the application key paging token; JSON node text elsewhere in this class is read
    // through base.NodeText, a different member.
    return this.keyPagingToken.GetText();
  }
  public void SetKeyPagingToken(string value) 
  {
    this.keyPagingToken.Set(value);
  }


  public ObjectList GetAppKeys() 
  {
    return appKeys;
  }


  public string GetApplicationKey() 
  {
    return this.applicationKey.GetText();
  }
  public void SetApplicationKey(string value) 
  {
    // A change is flagged only when a key was already held and the new one differs ignoring case;
    // setting the first key, or the same key again, leaves credentialsChanged false. The flag lets
    // the next authorization replace the fragment size and simple upload limit with the
    // recommended values.
    if (this.applicationKey.Length() > 0 && !this.applicationKey.EqualsIgnoreCase(value)) credentialsChanged = true;
    this.applicationKey.Set(value);
  }


  public string GetApplicationKeyId() 
  {
    return this.applicationKeyId.GetText();
  }
  public void SetApplicationKeyId(string value) 
  {
    // Same rule as for the key: changing the id from "abc" to "ABC" is not a change, "abc" to
    // "abd" is.
    if (this.applicationKeyId.Length() > 0 && !this.applicationKeyId.EqualsIgnoreCase(value)) credentialsChanged = true;
    this.applicationKeyId.Set(value);
  }


  public ObjectList ElementName() 
  {
    return this.buckets;
  }


  public string GetContentType() 
  {
    return contentType.GetText();
  }
  public void SetContentType(string value) 
  {
    contentType.Set(value);
  }


  public string ChildNodes() 
  {
    return delimiter.GetText();
  }
  public void WriteNull(string value) 
  {
    // The delimiter is sent by ListFiles for file-name and file-version listings only, and only
    // when it has text.
    delimiter.Set(value);
  }


  public byte[] GetRequestBody() 
  {
    return requestBody.ToArray();
  }
  public void SetRequestBody(byte[] value) 
  {
    // The same buffer supplies upload data to UploadFile and UploadSimple and is handed to
    // StoreResponseBody after downloads and SendApiRequest.
    requestBody.Set(value);
  }


  public string IsJsonContent() 
  {
    return this.fileListToken.GetText();
  }
  public void SetFileListToken(string value) 
  {
    // fileListToken is the start position for the next page of ListFiles modes 0 and 1; ListFiles
    // overwrites it with the server's next value or clears it when none is returned.
    this.fileListToken.Set(value);
  }


  public ObjectList GetFiles() 
  {
    return files;
  }


  public override int GetFragmentSize() 
  {
    // Reads base.E, which stays -1 until set through SetFragmentSize or by ParseAuthorizeResponse.
    return base.E;
  }
  public override void SetFragmentSize(int value) 
  {
    // Minimum and maximum are defined here by Backblaze.
    if (value < 5242880 || value > int.MaxValue) throw new ServiceException(202, "Valid values for FragmentSize are 5242880 to 2147483647, inclusive.");
    // Example: 5242879 throws and leaves the old size, 5242880 is stored.
    base.E = value;
  }


  private int GetMaxAppKeyResults() 
  {
    return maxAppKeyResults;
  }
  private void SetMaxAppKeyResults(int value) 
  {
    // -1 (for all results) or 1-10000 are valid.
    if (!(value == -1 || value >= 1) || value > 10000) throw new ServiceException(202, "Valid values for MaxAppKeyResults are -1 or 1-10000 (inclusive).");
    // The test rejects 0, any negative value except -1, and anything above 10000: 0 and -2 throw,
    // while -1, 1 and 10000 are stored. -1 makes ListKeys leave out maxKeyCount.
    maxAppKeyResults = value;
  }


  private int GetMaxPartResults() 
  {
    return maxPartResults;
  }
  private void SetMaxPartResults(int value) 
  {
    // -1 (for all results) or 1-1000 are valid.
    if (!(value == -1 || value >= 1) || value > 1000) throw new ServiceException(202, "Valid values for MaxPartResults are -1 or 1-1000 (inclusive).");
    // Same check with an upper bound of 1000, so 1001 throws; -1 makes ListParts leave out
    // maxPartCount.
    maxPartResults = value;
  }


  private int GetMaxResults() 
  {
    return maxResults;
  }
  private void SetMaxResults(int value) 
  {
    // -1 (for all results) or 1-10000 are valid.
    if (!(value == -1 || value >= 1) || value > 10000) throw new ServiceException(202, "Valid values for MaxResults are -1 or 1-10000 (inclusive).");
    // -1 makes ListFiles leave out maxFileCount for name and version listings; the unfinished
    // large-file listing never sends it.
    maxResults = value;
  }


  public ObjectList GetMetadataEntries() 
  {
    return metadata;
  }


  public string GetResponseHeaders() 
  {
    return responseHeaders.GetText();
  }
  public void SetResponseHeaders(string value) 
  {
    // This text is parsed by ReadResponseHeaders into pendingHeaders on every SendRequestBody, so
    // whatever is set here goes out with each later request until changed.
    responseHeaders.Set(value);
  }


  public string GetPartPagingToken() 
  {
    return partPagingToken.GetText();
  }
  public void SetPartPagingToken(string value) 
  {
    // partPagingToken is the starting part number for ListParts, replaced after each page by the
    // reply's nextPartNumber or cleared when there is none.
    partPagingToken.Set(value);
  }


  public ObjectList GetPartList() 
  {
    return parts;
  }


  public string GetNamePrefix() 
  {
    return namePrefix.GetText();
  }
  public void SetNamePrefix(string value) 
  {
    namePrefix.Set(value);
  }


  public ObjectList GetExtraParams() 
  {
    return extraParams;
  }


  public string GetRangeText() 
  {
    return base.byteRange.GetText();
  }
  public void SetRangeText(string value) 
  {
    // CopyFile and CopyPart send this text as their "range" field.
    base.byteRange.Set(value);
  }


  public string GetResumableUploadState() 
  {
    // Produces "fileId<#[|]#>partNumber", with the part upload URL and token appended as two more
    // fields only when both are held. Example: largeFileId "F" and nextPartNumber 3 with no cached
    // URL give "F<#[|]#>3". An empty string means no large upload is in progress, which is the
    // case after UploadLargeFile finishes and resets both values.
    if (nextPartNumber <= 0 || this.largeFileId.Length() == 0) return "";
    scratchText.CopyFrom(this.largeFileId);
    scratchText.Append("<#[|]#>");
    scratchText.Append(nextPartNumber);
    if (partUploadUrl.Length()  > 0 && this.partUploadAuthToken.Length() > 0)
    {
      scratchText.Append("<#[|]#>");
      scratchText.Append(partUploadUrl.GetText());
      scratchText.Append("<#[|]#>");
      scratchText.Append(this.partUploadAuthToken.GetText());
    }
    return scratchText.GetText();
  }
  public void SetResumableUploadState(string value) 
  {
    StringList stateParts = new StringList();
    // Accepts only the two- or four-field forms that GetResumableUploadState writes, filled into
    // stateParts by J with the same separator.
    J(value, "<#[|]#>", stateParts);
    // Other resumable upload states are not yet supported; therefore, 2 or 4 elements are
    // expected here.
    if (stateParts.GetCount() != 2 && !(stateParts.GetCount() == 4)) throw new ServiceException(202, "Invalid ResumableUploadState value.");
    this.largeFileId.Set(stateParts.Get(0));
    nextPartNumber = stateParts.GetInt(1);
    // The part number must be positive: "F<#[|]#>0" throws here, though largeFileId has already
    // been set to "F" by then.
    if (!(nextPartNumber > 0)) throw new ServiceException(202, "Invalid ResumableUploadState value.");

    // With two fields any cached part URL and token are left as they are; UploadLargeFile fetches
    // new ones when either is empty. A non-empty file id makes the next oversized UploadFile
    // resume instead of starting a new large file.
    if (stateParts.GetCount() == 4)
    {
      partUploadUrl.Set(stateParts.Get(2));
      this.partUploadAuthToken.Set(stateParts.Get(3));
    }
  }


  public long GetSimpleUploadLimit() 
  {
    return SimpleUploadLimit;
  }
  public void SetSimpleUploadLimit(long value) 
  {
    // Minimum is defined here by Backblaze.
    if (value < -1L) throw new ServiceException(202, "Invalid SimpleUploadLimit value.");
    // -1 turns off the size check in UploadFile; any other value sends larger uploads through
    // UploadLargeFile, so 0 sends every non-empty body there. Values below -1 throw.
    SimpleUploadLimit = value;
  }


  public string GetFileVersionToken() 
  {
    return fileVersionToken.GetText();
  }
  public void SetFileVersionToken(string value) 
  {
    // fileVersionToken holds "name" or "name<#[|]#>id" for continuing file-version listings.
    fileVersionToken.Set(value);
  }


  public override void ResetRequest() 
  {
    base.ResetRequest();
    // Base state is reset first, then this class's fields, so cached tokens, results and resumable
    // upload state are all discarded.
    this.ResetState();
  }

//Get/Set Property Logic...
  protected internal override string GetOrSetProperty(ConfigLine property) 
  {
    // Each recognized name is handled separately for get and set; a set falls through to the
    // empty-string return at the end. APIURL and APIVersion have only a get branch, so setting
    // either goes to base.GetOrSetProperty, as does any unrecognized name.
    if (property.Is("APIURL") && property.IsGet())
    {
      return apiUrl.GetText();
    }
    else if (property.Is("APIVersion") && property.IsGet())
    {
      // Fixed, and the same version BuildApiUrl writes into every API URL.
      return "v2";
    }
    else if (property.Is("ClientModifiedTime") && property.IsGet())
    {
      return clientModifiedTime.GetText();
    }
    else if (property.Is("ClientModifiedTime") && !property.IsGet())
    {
      clientModifiedTime.Set(property.GetValue());
    }
    else if (property.Is("DownloadAuthToken") && property.IsGet())
    {
      return downloadAuthToken.GetText();
    }
    else if (property.Is("DownloadAuthToken") && !property.IsGet())
    {
      downloadAuthToken.Set(property.GetValue());
    }
    else if (property.Is("DownloadURL") && property.IsGet())
    {
      return downloadUrl.GetText();
    }
    else if (property.Is("DownloadURL") && !property.IsGet())
    {
      downloadUrl.Set(property.GetValue());
    }
    else if (property.Is("FragmentSize") && property.IsGet())
    {
      return GetFragmentSize().ToString() ?? "";
    }
    else if (property.Is("FragmentSize") && !property.IsGet())
    {
      // Config writes go through the same range checks as the setters, so an out-of-range value
      // throws here too.
      SetFragmentSize(property.IntValue());
    }
    else if (property.Is("IfRevision") && property.IsGet())
    {
      return this.ifRevision.GetText();
    }
    else if (property.Is("IfRevision") && !property.IsGet())
    {
      this.ifRevision.Set(property.GetValue());
    }
    else if (property.Is("ListWithMetadata") && property.IsGet())
    {
      return listWithMetadata ? "True" : "False";
    }
    else if (property.Is("ListWithMetadata") && !property.IsGet())
    {
      listWithMetadata = property.BoolValue();
    }
    else if (property.Is("MaxAppKeyResults") && property.IsGet())
    {
      return this.GetMaxAppKeyResults().ToString() ?? "";
    }
    else if (property.Is("MaxAppKeyResults") && !property.IsGet())
    {
      SetMaxAppKeyResults(property.IntValue());
    }
    else if (property.Is("MaxPartResults") && property.IsGet())
    {
      return GetMaxPartResults().ToString() ?? "";
    }
    else if (property.Is("MaxPartResults") && !property.IsGet())
    {
      this.SetMaxPartResults(property.IntValue());
    }
    else if (property.Is("MaxResults") && property.IsGet())
    {
      return GetMaxResults().ToString() ?? "";
    }
    else if (property.Is("MaxResults") && !property.IsGet())
    {
      this.SetMaxResults(property.IntValue());
    }
    else if (property.Is("ResumableUploadState") && property.IsGet())
    {
      return this.GetResumableUploadState();
    }
    else if (property.Is("ResumableUploadState") && !property.IsGet())
    {
      // A malformed state string throws from SetResumableUploadState rather than being stored.
      SetResumableUploadState(property.GetValue());
    }
    else if (property.Is("SendMetadataOnCopy") && property.IsGet())
    {
      return sendMetadataOnCopy ? "True" : "False";
    }
    else if (property.Is("SendMetadataOnCopy") && !property.IsGet())
    {
      sendMetadataOnCopy = property.BoolValue();
    }
    else if (property.Is("SimpleUploadLimit") && property.IsGet())
    {
      return GetSimpleUploadLimit().ToString() ?? "";
    }
    else if (property.Is("SimpleUploadLimit") && !property.IsGet())
    {
      this.SetSimpleUploadLimit(property.LongValue());
    }
    else
    {
      return base.GetOrSetProperty(property);
    }
    return "";
  }

//Public Methods...
  public void CancelLargeFile(string multipartFileId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(multipartFileId, "MultipartFileId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_cancel_large_file", url);
    AddParam("fileId", multipartFileId);
    // The file id travels as a query parameter and the request body is empty.
    SendTextRequest(url.GetText(), 1, "");
  }


  public void AddFileInfo(string name, string value) 
  {
    // Only the name is checked; an empty value is stored as is.
    RequireValue(name, "Name must be specified when calling this method.");

    FileInfoEntry entry = new FileInfoEntry();
    entry.J(name);
    entry.p(value);
    // Entries are appended without looking for an existing name, so the same name added twice is
    // sent twice. The list feeds WriteFileInfo for JSON bodies and the X-Bz-Info- headers in
    // UploadFile.
    metadata.Add(entry);
  }


  public void AddExtraParam(string name, string value) 
  {
    // Stored extra parameters are added to every request's query by BuildRequestUrl, in stored
    // order.
    this.SetNameValue(extraParams, name, value, false);
  }


  public void Authorize2() 
  {
    RequireValue(this.applicationKeyId.GetText(), "The ApplicationKeyId property must be set before calling this method.");
    RequireValue(this.applicationKey.GetText(), "The ApplicationKey property must be set before calling this method.");

    // The key id and key go out as user name and password, and ResetRequestState blanks both after
    // the request.
    SetAuthScheme(0);
    base.SetAuthUser(this.applicationKeyId.GetText());
    base.SetAuthPassword(this.applicationKey.GetText());
    // -1 matches no case in ParseErrorResponse, so a token error during authorization throws 700
    // without clearing authToken.
    authContext = -1;
    // Uses a fixed endpoint because apiUrl is only known once this reply is parsed.
    SendTextRequest("https://api.backblazeb2.com/b2api/v2/b2_authorize_account", 1, "");
    ParseAuthorizeResponse();
  }


  public void FinishLargeFile(string multipartFileId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(multipartFileId, "MultipartFileId must be specified when calling this method.", true);

    try
    {
      // base.N stays true for the whole run of list and finish requests and is cleared in finally;
      // while it is true SendRequestBody skips its ClearParams call.
      base.N = true;
      this.ClearParams();

      // With fireEvents false, ListPartsPage clears this private list only for the first page and
      // appends later ones, so it ends with every part; the public parts list is untouched.
      ObjectList partList = new ObjectList();
      scratchText.Clear();
      // All parts are collected in pages of 1000, the maximum for a page, because
      // b2_finish_large_file needs every part's SHA1 in a single call. scratchText starts empty and
      // carries the next part number between pages.
      do 
      {
        ListPartsPage(multipartFileId, 1000, false, partList, scratchText);
      } while (scratchText.Length() > 0);

      TextBuffer url = new TextBuffer();
      BuildApiUrl("b2_finish_large_file", url);
      ResetHeaderWriter();
      HeaderWriter.BeginObject();
      this.WriteRaw("fileId", multipartFileId);
      HeaderWriter.SetNextName("partSha1Array");
      HeaderWriter.BeginArray();
      B2PartInfo part = null;
      // SHA1 values are written in the order the parts were listed, one per part.
      for (int i = 0; i < partList.Count; i++) 
      {
        part = (B2PartInfo)partList[i];
        HeaderWriter.WriteValue(part.x(), 2);
      }
      HeaderWriter.EndArray();
      HeaderWriter.EndObject();
      SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
    }
    finally
    {
      base.N = false;
      ResetRequestState();
    }
  }


  public string CopyFile(string srcFileId, string destBucketId, string destFileName) 
  {
    this.EnsureAuthorized();

    this.RequireValue(srcFileId, "SrcFileId must be specified when calling this method.", true);
    this.RequireValue(destFileName, "DestFileName must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_copy_file", url);
    ResetHeaderWriter();
    HeaderWriter.BeginObject();
    this.WriteRaw("sourceFileId", srcFileId);
    WriteStringField("destinationBucketId", destBucketId, 2);
    this.WriteRaw("fileName", destFileName);
    WriteStringField("range", base.byteRange.GetText(), 2);

    // Metadata is replaced only when SendMetadataOnCopy is on and there is something to send: a
    // content type, a client modified time or at least one entry. Example: SendMetadataOnCopy true
    // with only ClientModifiedTime set writes REPLACE, contentType b2/x-auto and a fileInfo object
    // holding src_last_modified_millis. Otherwise the directive is COPY and neither field is
    // written.
    if (sendMetadataOnCopy && (!(contentType.Length() <= 0 && clientModifiedTime.Length() <= 0) || metadata.Count > 0)) 
    {
      this.WriteRaw("metadataDirective", "REPLACE");
      this.WriteRaw("contentType", contentType.Length() > 0 ? contentType.GetText() : "b2/x-auto");
      this.WriteFileInfo("fileInfo", false);
    }
    else 
    {
      this.WriteRaw("metadataDirective", "COPY");
    }
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());

    // The new file's id is read from the JSON reply.
    this.SetPath("/json/fileId");
    return base.NodeText();
  }


  public void CopyPart(string srcFileId, string multipartFileId, int partNumber) 
  {
    this.EnsureAuthorized();

    this.RequireValue(srcFileId, "SrcFileId must be specified when calling this method.", true);
    this.RequireValue(multipartFileId, "MultipartFileId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_copy_part", url);
    ResetHeaderWriter();
    HeaderWriter.BeginObject();
    this.WriteRaw("sourceFileId", srcFileId);
    this.WriteRaw("largeFileId", multipartFileId);
    // partNumber is sent as given; unlike SendPart this method changes neither nextPartNumber nor
    // transferOffset.
    WriteInt("partNumber", partNumber);
    WriteStringField("range", base.byteRange.GetText(), 2);
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
  }


  public string CreateKey(string keyName, string capabilities, string allowedBucketId, string allowedPrefix, long validityDuration) 
  {
    this.EnsureAuthorized();

    RequireValue(keyName, "KeyName must be specified when calling this method.");
    RequireValue(capabilities, "Capabilities cannot be empty.");
    // A prefix restriction needs a bucket: a prefix with no bucket id throws before any request,
    // while a bucket id alone is allowed.
    if (GetLength(allowedBucketId) == 0 && GetLength(allowedPrefix) > 0) throw new ServiceException(202, "A value must be specified for AllowedBucketId in order to specify a value for AllowedPrefix.");
    TextBuffer url = new TextBuffer();
    StringList capabilityList = new StringList();
    BuildApiUrl("b2_create_key", url);
    // capabilities goes through J with a comma separator into capabilityList, written below as the
    // JSON capabilities array.
    J(capabilities, ",", capabilityList);
    ResetHeaderWriter();
    HeaderWriter.BeginObject();
    this.WriteRaw("accountId", accountInfo.p());
    this.WriteArray("capabilities", capabilityList, 2);
    this.WriteRaw("keyName", keyName);
    if (validityDuration > 0L) 
    {
      WriteLong("validDurationInSeconds", validityDuration); // Must not be specified if value is 0.
    }
    WriteStringField("bucketId", allowedBucketId, 2);
    WriteStringField("namePrefix", allowedPrefix, 2);
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());

    // Returns the new key id and the key joined by a newline, so a caller must split on that
    // character to get both.
    this.SetPath("/json/applicationKeyId");
    scratchText.Set(base.NodeText());
    scratchText.Append('\n');
    this.SetPath("/json/applicationKey");
    scratchText.Append(base.NodeText());
    return scratchText.GetText();
  }


  public string CreateBucket(string bucketName, string bucketType) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketName, "BucketName must be specified when calling this method.", true);
    if (GetLength(bucketType) == 0) bucketType = "allPrivate";

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_create_bucket", url);
    ResetHeaderWriter();
    HeaderWriter.BeginObject();
    this.WriteRaw("accountId", accountInfo.p());
    this.WriteRaw("bucketName", bucketName);
    this.WriteRaw("bucketType", bucketType);
    // bucketInfo is left out when no metadata entries exist, because WriteFileInfo with always
    // false writes nothing then, and the client modified time never goes into bucketInfo.
    this.WriteFileInfo("bucketInfo", false);
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());

    this.SetPath("/json/bucketId");
    return base.NodeText();
  }


  public void DeleteKey(string keyId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(keyId, "KeyId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_delete_key", url);
    AddParam("applicationKeyId", keyId);
    SendTextRequest(url.GetText(), 1, "");
  }


  public void DeleteBucket(string bucketId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_delete_bucket", url);
    // The account id comes from the last authorization reply.
    AddParam("accountId", accountInfo.p());
    AddParam("bucketId", bucketId);
    SendTextRequest(url.GetText(), 1, "");
  }


  public void DeleteFileVersion(string bucketId, string fileName) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);
    this.RequireValue(fileName, "FileName must be specified when calling this method.", true);

    try
    {
      base.N = true;
      this.ClearParams();

      StringList fileIds = new StringList();
      TextBuffer url = new TextBuffer();
      // Every version whose name equals fileName exactly is collected first; then one delete
      // request per id is sent, from the last collected id to the first. If any delete throws, the
      // ids not yet reached stay.
      this.FindFileVersionIds(bucketId, fileName, fileIds);
      BuildApiUrl("b2_delete_file_version", url);
      for (int i = fileIds.GetCount() - 1; !(i < 0); i--) 
      {
        // Name and id are added again before each request.
        AddParam("fileName", fileName);
        AddParam("fileId", fileIds.Get(i));
        SendTextRequest(url.GetText(), 1, "");
      }
    }
    finally
    {
      base.N = false;
      ResetRequestState();
    }
  }


  public void DeleteFileById(string fileId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(fileId, "FileId must be specified when calling this method.", true);

    try
    {
      base.N = true;
      this.ClearParams();

      B2FileInfo info = new B2FileInfo();
      TextBuffer url = new TextBuffer();
      // The delete request sends both name and id, so the name is first read with a get-file-info
      // request.
      GetFileInfo(fileId, info);
      BuildApiUrl("b2_delete_file_version", url);
      AddParam("fileName", info.T());
      AddParam("fileId", fileId);
      SendTextRequest(url.GetText(), 1, "");
    }
    finally
    {
      base.N = false;
      ResetRequestState();
    }
  }


  public void DownloadFileByName(string bucketName, string fileName) 
  {
    // Without an account token the download URL and download token decide the path: token without
    // URL throws; URL without token authorizes with the keys and throws only when key id and key
    // are both empty; neither set authorizes; both set downloads with them and no authorization.
    // With an account token held, a download URL must exist, which ParseAuthorizeResponse
    // guarantees after its success.
    if (authToken.Length() == 0) 
    {
      if (downloadAuthToken.Length() > 0 && downloadUrl.Length() == 0) throw new ServiceException(202, "The DownloadURL config must be set if the DownloadAuthToken config is set.");
      if (downloadAuthToken.Length() == 0 && downloadUrl.Length() > 0)
      {
        if (this.applicationKeyId.Length() == 0 && this.applicationKey.Length() == 0) throw new ServiceException(202, "The DownloadAuthToken config must be set if the DownloadURL config is set.");
        this.Authorize2();
      }
      if (downloadAuthToken.Length() == 0 && downloadUrl.Length() == 0)
      {
        this.Authorize2();
      }
    }
    else if (downloadUrl.Length() == 0) throw new ServiceException(202, "The DownloadURL config cannot be empty; call Authorize() or set it manually.");

    this.RequireValue(bucketName, "BucketName must be specified when calling this method.", true);
    this.RequireValue(fileName, "FileName must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    url.Set(downloadUrl.GetText());
    url.Append("/file/");
    url.AppendUrlEncoded(bucketName);
    url.Append('/');
    url.AppendUrlEncoded(fileName);
    // With authContext 1, ParseErrorResponse reports a rejected token as 701 and keeps authToken,
    // and SendRequestBody does not install authToken over the download token.
    if (downloadAuthToken.Length() > 0) authContext = 1;
    DownloadFile(url.GetText(), downloadAuthToken.Length() > 0 ? downloadAuthToken.GetText() : authToken.GetText());
  }


  public void DownloadFileById(string fileId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(fileId, "FileId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_download_file_by_id", url);
    AddParam("fileId", fileId);
    // Uses the account token and the API URL, not the download URL.
    DownloadFile(url.GetText(), authToken.GetText());
  }


  public void ListBucketById(string bucketId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_list_buckets", url);
    AddParam("accountId", accountInfo.p());
    AddParam("bucketId", bucketId);
    SendTextRequest(url.GetText(), 1, "");

    this.SetPath("/json/buckets");
    // An empty buckets array is reported as an error instead of an empty result.
    if (base.ChildCount() == 0) throw new ServiceException(600, "Server Error [not_found]: Bucket not found.");

    // Unlike ListBuckets, metadata is always read here and, after clearing, stored in the metadata
    // list as well as fired as events.
    metadata.Clear();
    this.buckets.Clear();
    this.ParseBucketList(true, true);
  }


  public string GetDownloadAuthorization(string allowedBucketId, string allowedPrefix, int validityDuration) 
  {
    this.EnsureAuthorized();

    RequireValue(allowedBucketId, "AllowedBucketId must be specified when calling this method.");
    RequireValue(allowedPrefix, "AllowedPrefix must be specified when calling this method.");
    // 604800 seconds is seven days; 0 and 604801 throw, while 3600 is sent as is.
    if (validityDuration < 1 || validityDuration > 604800) throw new ServiceException(202, "ValidityDuration must be a value in the range 1 to 604800, inclusive");

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_get_download_authorization", url);
    AddParam("bucketId", allowedBucketId);
    AddParam("fileNamePrefix", allowedPrefix);
    AddParamInt("validDurationInSeconds", validityDuration); // Must not be 0.
    SendTextRequest(url.GetText(), 1, "");

    this.SetPath("/json/authorizationToken");
    // Returns the authorization token from the reply.
    return base.NodeText();
  }


  public void RefreshFileInfo(string fileId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(fileId, "FileId must be specified when calling this method.", true);

    B2FileInfo info = new B2FileInfo();
    GetFileInfo(fileId, info);

    // files is replaced by this single entry, and metadata is cleared and refilled from the
    // reply's fileInfo, so earlier list results and entries added with AddFileInfo are lost.
    files.Clear();
    files.Add(info);
    metadata.Clear();
    FireFileList(info.W(), info.T(), info.v(), info.I(), info.H(), info.S(), info.C(), info.q(), info.b());
    ReadMetadata("/json/fileInfo", info.v(), info.W(), metadata);
  }


  public string HideFile(string bucketId, string fileName) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);
    this.RequireValue(fileName, "FileName must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_hide_file", url);
    AddParam("bucketId", bucketId);
    AddParam("fileName", fileName);
    SendTextRequest(url.GetText(), 1, "");

    // Returns the fileId from the reply.
    this.SetPath("/json/fileId");
    return base.NodeText();
  }


  public void ListKeys() 
  {
    this.EnsureAuthorized();

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_list_keys", url);
    AddParam("accountId", accountInfo.p());
    AddParamIntIf(!(maxAppKeyResults == -1), "maxKeyCount", maxAppKeyResults);
    AddParamIfSet("startApplicationKeyId", this.keyPagingToken.GetText());
    SendTextRequest(url.GetText(), 1, "");

    // Results are cleared unless AccumulatePages is on and an earlier page's token is being used,
    // in which case this page is appended.
    if (!base.AccumulatePages || this.keyPagingToken.Length() == 0)
    {
      appKeys.Clear();
    }
    this.ParseKeyList();
    // The token then holds nextApplicationKeyId, or is emptied when the reply has none, which ends
    // paging and makes the next call start over.
    if (!TryReadValue("/json/nextApplicationKeyId", true, this.keyPagingToken))
    {
      this.keyPagingToken.Clear();
    }
  }


  public void ListBuckets() 
  {
    this.EnsureAuthorized();

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_list_buckets", url);
    AddParam("accountId", accountInfo.p());
    AddParamIfSet("bucketId", accountInfo.U());
    SendTextRequest(url.GetText(), 1, "");

    this.buckets.Clear();
    // bucketInfo metadata is only read when ListWithMetadata is on, and then only fired as events,
    // not stored.
    this.ParseBucketList(listWithMetadata, false);
  }


  public void ListFileNames(string bucketId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);

    // Mode 0 lists file names, 1 unfinished large files and 2 file versions; ListFiles keys its
    // paging state on this number.
    this.ListFiles(0, bucketId);
  }


  public void ListFileVersions(string bucketId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);

    this.ListFiles(2, bucketId);
  }


  public void ListUnfinishedLargeFiles(string bucketId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);

    this.ListFiles(1, bucketId);
  }


  public void ListParts(string multipartFileId) 
  {
    this.EnsureAuthorized();

    this.RequireValue(multipartFileId, "MultipartFileId must be specified when calling this method.", true);

    // Uses the public parts list and partPagingToken and fires events, unlike the private
    // collection in FinishLargeFile.
    ListPartsPage(multipartFileId, maxPartResults, true, parts, partPagingToken);
  }


  public void SendApiRequest(string httpMethod, string operation, string body) 
  {
    int method = base.GetMethodCode(httpMethod, 1);
    // Only the three method codes named in the message pass; any other verb throws before a
    // request is built.
    if (method != 1 && method != 3 && method != 2) throw new ServiceException(202, "HttpMethod must be GET, HEAD, or POST.");
    RequireValue(operation, "Operation must be specified when calling this method.");

    TextBuffer url = new TextBuffer();
    // operation is appended to the API URL without encoding or checking.
    BuildApiUrl(operation, url);
    PrepareRequest(false, -1L, false);
    this.SendTextRequest(url.GetText(), method, body, false);
    // requestBody is handed to StoreResponseBody after the request.
    this.StoreResponseBody(requestBody, false);

    // base.IsJsonContent is used here, not this class's IsJsonContent, which returns the file list
    // token.
    if (base.IsJsonContent())
    {
      TextBuffer response = new TextBuffer();
      ReadBodyText(response);
      OnResponseText(response);
    }
  }


  public string AppendPath(string bucketId, string fileName) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);
    this.RequireValue(fileName, "FileName must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    // Starts a large file and returns its id; UploadLargeFile calls it when no resumable state is
    // held. contentType defaults to b2/x-auto, and fileInfo includes src_last_modified_millis when
    // ClientModifiedTime is set.
    BuildApiUrl("b2_start_large_file", url);
    ResetHeaderWriter();
    HeaderWriter.BeginObject();
    this.WriteRaw("bucketId", bucketId);
    this.WriteRaw("fileName", fileName);
    this.WriteRaw("contentType", contentType.Length() > 0 ? contentType.GetText() : "b2/x-auto");
    this.WriteFileInfo("fileInfo", false);
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());

    this.SetPath("/json/fileId");
    return base.NodeText();
  }


  public void UpdateBucket(string bucketId, string bucketType, bool updateInfo) 
  {
    // With neither a type nor an info update there is nothing to send, so no request and no
    // authorization happen.
    if (GetLength(bucketType) == 0 && !updateInfo) return;

    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);

    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_update_bucket", url);
    ResetHeaderWriter();
    HeaderWriter.BeginObject();
    this.WriteRaw("accountId", accountInfo.p());
    this.WriteRaw("bucketId", bucketId);
    WriteStringField("bucketType", bucketType, 2);
    if (updateInfo) 
    {
      // always is true, so updateInfo with no entries still sends an empty bucketInfo object.
      this.WriteFileInfo("bucketInfo", true);
    }
    if (this.ifRevision.Length() > 0) 
    {
      // ifRevisionIs is sent only when IfRevision is set, converted from its stored text.
      WriteLong("ifRevisionIs", this.ifRevision.ToLong());
    }
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
  }


  public string UploadFile(string bucketId, string fileName) 
  {
    this.EnsureAuthorized();

    this.RequireValue(bucketId, "BucketId must be specified when calling this method.", true);
    this.RequireValue(fileName, "FileName must be specified when calling this method.", true);

    // Example: SimpleUploadLimit 200000000 and a 250000000-byte body go to UploadLargeFile; a
    // 150000000-byte body continues below in one request.
    if (!(SimpleUploadLimit == -1L))
    {
      this.ForgetUploadFile();

      long size = GetUploadSize(requestBody);
      if (size > SimpleUploadLimit) 
      {
        return UploadLargeFile(bucketId, fileName, size);
      }
    }

    try
    {
      base.N = true;
      this.ClearParams();

      // We are now committed to doing simple file upload.
      TextBuffer uploadUrl = new TextBuffer();
      TextBuffer uploadAuthToken = new TextBuffer();
      TextBuffer encodedValue = new TextBuffer();
      // The upload URL and its token come from a separate request and serve only this upload.
      GetUploadUrl(bucketId, false, uploadUrl, uploadAuthToken);
      encodedValue.AppendUrlEncoded(fileName);
      // The file name is URL-encoded into X-Bz-File-Name; each metadata entry becomes an
      // X-Bz-Info- header whose name is sent as given and whose value is URL-encoded.
      this.AddHeader("X-Bz-File-Name", encodedValue.GetText());
      base.SetRequestContentType(contentType.Length() > 0 ? contentType.GetText() : "b2/x-auto");

      // Set source last modified time from client modified time.
      AddHeaderIfSet("X-Bz-Info-src_last_modified_millis", clientModifiedTime.GetText());

      FileInfoEntry entry = null;
      for (int i = 0; i < metadata.Count; i++) 
      {
        entry = (FileInfoEntry)metadata[i];

        scratchText.Set("X-Bz-Info-");
        scratchText.Append(entry.g());
        encodedValue.Clear();
        encodedValue.AppendUrlEncoded(entry.v());
        this.AddHeader(scratchText.GetText(), encodedValue.GetText());
      }

      // authContext 2 makes a rejected upload token raise 702 without clearing authToken, and
      // keeps SendRequestBody from installing the account token.
      authContext = 2;
      UploadSimple(uploadUrl.GetText(), uploadAuthToken.GetText(), true);
    }
    finally
    {
      base.N = false;
      ResetRequestState();
    }
    // The fileId is read after finally has reset the request state.
    this.SetPath("/json/fileId");
    return base.NodeText();
  }


  public void UploadPart(string multipartFileId, int partNumber) 
  {
    this.EnsureAuthorized();

    this.RequireValue(multipartFileId, "MultipartFileId must be specified when calling this method.", true);

    try
    {
      base.N = true;
      this.ClearParams();

      TextBuffer uploadUrl = new TextBuffer();
      TextBuffer uploadAuthToken = new TextBuffer();
      // Fetches a fresh part upload URL on every call instead of the cached partUploadUrl, and
      // sends partNumber as given; nextPartNumber and transferOffset are not changed.
      GetUploadUrl(multipartFileId, true, uploadUrl, uploadAuthToken);
      base.AddHeaderInt("X-Bz-Part-Number", partNumber);
      authContext = 2;
      // useSource false means no encrypted temp file is made for this part.
      UploadSimple(uploadUrl.GetText(), uploadAuthToken.GetText(), false);
    }
    finally
    {
      base.N = false;
      ResetRequestState();
    }
  }


  private void WriteFileInfo(string fieldName, bool always) 
  {
    // Updating timestamps for local files is only accomplished via file info.
    bool includeModifiedTime = Compare("fileInfo", fieldName) == 0 && clientModifiedTime.Length() > 0;

    // Example: CreateBucket with no entries writes no bucketInfo, while UpdateBucket with
    // updateInfo writes an empty bucketInfo object.
    if (!always && metadata.Count == 0 && !includeModifiedTime) return;
    HeaderWriter.SetNextName(fieldName);
    HeaderWriter.BeginObject();
    if (includeModifiedTime)
    {
      this.WriteRaw("src_last_modified_millis", clientModifiedTime.GetText());
    }

    FileInfoEntry entry = null;
    for (int i = 0; i < metadata.Count; i++) 
    {
      entry = (FileInfoEntry)metadata[i];
      // Entries are written in insertion order; a repeated name produces a repeated JSON member.
      this.WriteRaw(entry.g(), entry.v());
    }
    HeaderWriter.EndObject();
  }

//Private Methods...
  private void EnsureAuthorized() 
  {
    // Authorization runs only while no account token is held, including after ParseErrorResponse
    // cleared a rejected one.
    if (authToken.Length() == 0) this.Authorize2();
  }


  private void BuildApiUrl(string operation, TextBuffer url) 
  {
    // Example: operation b2_list_buckets gives apiUrl + "/b2api/v2/b2_list_buckets"; apiUrl is
    // empty until an authorization has succeeded.
    url.Set(apiUrl.GetText());
    url.Append("/b2api/");
    url.Append("v2"); // b2_api_version
    url.Append('/');
    url.Append(operation); // backblaze_operation
  }


  private void DownloadFile(string url, string token) 
  {
    FormatRangeHeader(scratchText);
    AddHeaderIfSet("Range", scratchText.GetText());
    try
    {
      // Download mode and redirects are turned on for this request; EndDownload in finally runs
      // even when the request throws.
      SetDownloadMode(true);
      SetFollowRedirects(true);
      base.SetAuthToken(token);
      this.SendTextRequest(url, 1, "", false);
    }
    finally
    { 
      this.EndDownload();
    }
    // StoreResponseBody runs only after a request that did not throw.
    this.StoreResponseBody(requestBody, true);
  }


  protected internal bool CanAccessFile(string bucketName, string fileName) 
  {
    TextBuffer url = new TextBuffer();
    url.Set(downloadUrl.GetText());
    url.Append("/file/");
    url.AppendUrlEncoded(bucketName);
    url.Append('/');
    url.AppendUrlEncoded(fileName);
    // Reports only whether a request to the file's download URL completed without
    // ServiceException; other exception types propagate, and downloadUrl is used as held with no
    // authorization here.
    try 
    {
      SendTextRequest(url.GetText(), 3, "");
      return true;
    }
    catch (ServiceException) {}
    return false;
  }


  private void ComputeSha1(string sourcePath, ByteBuffer data, TextBuffer result) 
  {
    // UploadSimple passes a source path and no buffer, UploadPartWithRetry a part buffer and an
    // empty path; requestBody is passed either way.
    ComputeDigest("sha1", sourcePath, data, requestBody, false, false, result);
  }


  private void GetFileInfo(string fileId, B2FileInfo info) 
  {
    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_get_file_info", url);
    AddParam("fileId", fileId);
    SendTextRequest(url.GetText(), 1, "");
    // info is filled from the top level of the JSON reply.
    this.ParseFileEntry("/json", info);
  }


  private void ListFiles(int mode, string bucketId) 
  {
    TextBuffer url = new TextBuffer();
    // A call continues from the previous page only if the last ListFiles used the same mode and
    // that mode's token has text: fileVersionToken for mode 2, fileListToken for 0 and 1. Example:
    // ListFileNames followed by ListFileVersions starts the versions from the beginning even
    // though fileListToken is set.
    bool continuing = lastListMode == mode && (!(mode != 2 || fileVersionToken.Length() <= 0) || (mode != 2 && this.fileListToken.Length() > 0));

    // An empty namePrefix takes accountInfo.x() when that has text; the value stays in namePrefix
    // for later calls.
    if (GetLength(accountInfo.x()) > 0 && namePrefix.Length() == 0) 
    {
      namePrefix.Set(accountInfo.x());
    }

    AddParam("bucketId", bucketId);
    // The unfinished large-file listing calls the prefix parameter namePrefix; the other two call
    // it prefix.
    AddParamIfSet(mode == 1 ? "namePrefix" : "prefix", namePrefix.GetText());
    switch (mode) 
    {
      case 0:
      {
        BuildApiUrl("b2_list_file_names", url);
        AddParamIfSet("delimiter", delimiter.GetText());
        AddParamIntIf(!(maxResults == -1), "maxFileCount", maxResults);
        if (continuing)
        {
          AddParam("startFileName", this.fileListToken.GetText());
        }
        break;
      }
      case 1:
      {
        BuildApiUrl("b2_list_unfinished_large_files", url);
        if (continuing)
        {
          AddParam("startFileId", this.fileListToken.GetText());
        }     
        break;
      }
      case 2:
      {
        BuildApiUrl("b2_list_file_versions", url);
        AddParamIfSet("delimiter", delimiter.GetText());
        AddParamIntIf(!(maxResults == -1), "maxFileCount", maxResults);
        if (continuing)
        {
          StringList tokenParts = new StringList();

          // The version token is "name" or "name<#[|]#>id"; startFileId is sent only when J yields
          // two fields.
          J(fileVersionToken.GetText(), "<#[|]#>", tokenParts);
          AddParam("startFileName", tokenParts.Get(0));
          AddParamIf(tokenParts.GetCount() == 2, "startFileId", tokenParts.Get(1));
        }
        break;
      }
    }
    SendTextRequest(url.GetText(), 1, "");

    // Discard any pre-existing file list unless iterating with an existing subclass
    // ListFiles instance.
    if (!(base.AccumulatePages && lastListMode == mode) || !continuing)
    {
      files.Clear();
    }
    this.ParseFileList();

    switch (mode) 
    {
      case 0:
      {
        if (!TryReadValue("/json/nextFileName", true, this.fileListToken)) 
        {
          this.fileListToken.Clear();
        }
        break;
      }
      case 1:
      {
        if (!TryReadValue("/json/nextFileId", true, this.fileListToken)) 
        {
          this.fileListToken.Clear();
        }
        break;
      }
      case 2:
      {
        // The version token is rebuilt from nextFileName, plus the separator and nextFileId when
        // that is present and not null.
        if (TryReadValue("/json/nextFileName", true, fileVersionToken))
        {
          if (base.PathExists("/json/nextFileId") && !IsNull()) 
          {
            fileVersionToken.Append("<#[|]#>");
            fileVersionToken.Append(base.NodeText());
          }
        }
        else
        {
          fileVersionToken.Clear();
        }
        break;
      }
    }

    // Recording the mode lets the next call tell whether its token belongs to this listing.
    lastListMode = mode;
  }


  private void FindFileVersionIds(string bucketId, string fileName, StringList fileIds) 
  {
    // Use page count 10000 (the maximum) to make the function performant for buckets with many
    // unfinished large files. This means that, due to the use of starting name and ID, if there
    // are more than 10000 paged results that share the same name but have different IDs, this
    // function will not find all of the matching file IDs.
    TextBuffer url = new TextBuffer();
    TextBuffer startFileName = new TextBuffer();
    TextBuffer startFileId = new TextBuffer();
    BuildApiUrl("b2_list_file_versions", url);
    do
    {
      AddParam("bucketId", bucketId);
      AddParamInt("maxFileCount", 10000);
      // The prefix match also returns longer names, such as "a.txt.bak" for "a.txt", which the
      // exact comparison below skips.
      AddParam("prefix", fileName);
      AddParamIfSet("startFileName", startFileName.GetText());
      AddParamIfSet("startFileId", startFileId.GetText());
      SendTextRequest(url.GetText(), 1, "");

      this.SetPath("/json/files");
      int count = base.ChildCount();
      // JSON array children are indexed from 1 up to and including count.
      for (int i = 1; !(i > count); i++) 
      {
        AppendIndexed("/json/files", i, "/fileName");
        if (Compare(fileName, base.NodeText()) != 0) continue;
        AppendIndexed("/json/files", i, "/fileId");
        fileIds.Add(base.NodeText());
      }

      // If there were more results to be had for this name prefix, begin again with
      // the *next* file name (CRITICAL).
      if (!TryReadValue("/json/nextFileName", true, startFileName)) 
      {
        startFileName.Clear();
      }
      if (!TryReadValue("/json/nextFileId", true, startFileId)) 
      {
        startFileId.Clear();
      }
    }
    while (startFileName.Length() > 0 || startFileId.Length() > 0);
  }


  private void ListPartsPage(string fileId, int maxCount, bool fireEvents, ObjectList partList, TextBuffer startPart) 
  {
    TextBuffer url = new TextBuffer();
    BuildApiUrl("b2_list_parts", url);
    AddParam("fileId", fileId);
    // startPartNumber is sent only when startPart has text, so an empty buffer asks for the first
    // page.
    AddParamIntIf(!(startPart.Length() == 0), "startPartNumber", startPart.ToInt());
    AddParamIntIf(!(maxCount == -1), "maxPartCount", maxCount); // -1 means the parameter is not sent.
    SendTextRequest(url.GetText(), 1, "");

    // Discard any pre-existing part list unless iterating with an existing subclass
    // ListParts instance.
    if (!(!fireEvents || base.AccumulatePages) || startPart.Length() == 0)
    {
      partList.Clear();
    }
    this.ParsePartList(fireEvents, partList);

    // startPart ends holding the next part number, or empty, which ends FinishLargeFile's loop.
    if (!TryReadValue("/json/nextPartNumber", true, startPart)) 
    {
      startPart.Clear();
    }
  }


  private void ParseAuthorizeResponse() 
  {
    // A missing apiUrl or downloadUrl fails the whole authorization; every later API URL is built
    // from apiUrl.
    if (!TryGetValue("/json/apiUrl", apiUrl) || !TryGetValue("/json/downloadUrl", downloadUrl)) throw new ServiceException(600, "The server's response did not include the required information.");

    if (base.PathExists("/json/accountId")) 
    {
      accountInfo.PO(base.NodeText());
    }
    if (base.PathExists("/json/allowed/bucketId") && !IsNull()) 
    {
      accountInfo.Ps(base.NodeText());
    }
    if (base.PathExists("/json/allowed/bucketName") && !IsNull()) 
    {
      accountInfo.Pw(base.NodeText());
    }
    if (base.PathExists("/json/allowed/namePrefix") && !IsNull()) 
    {
      accountInfo.PN(base.NodeText());
    }
    if (base.PathExists("/json/authorizationToken")) 
    {
      accountInfo.PP(base.NodeText());
      // Setting authToken is what stops EnsureAuthorized from authorizing again.
      authToken.Set(base.NodeText());
    }
    if (base.PathExists("/json/allowed/capabilities")) 
    {
      StringList capabilityList = new StringList();
      WriteChildValues(capabilityList);
      // The values gathered by WriteChildValues go through T with a comma separator, and the
      // resulting scratchText is stored on accountInfo.
      this.T(capabilityList, ",", scratchText);
      accountInfo.PB(scratchText.GetText());
    }
    if (base.PathExists("/json/absoluteMinimumPartSize")) 
    {
      accountInfo.PL(ReadLong());
    }
    if (base.PathExists("/json/recommendedPartSize")) 
    {
      long partSize = ReadLong();
      accountInfo.Pj(partSize);

      // The recommended size is applied only when no fragment size is set or the keys changed
      // since the last authorization, so a size set through FragmentSize otherwise survives
      // re-authorization. Example: 100000000 gives fragment size 100000000 and SimpleUploadLimit
      // 200000000; 3000000000 caps the fragment size at int.MaxValue but sets the limit to
      // 6000000000.
      if (base.E == -1 || credentialsChanged) 
      {
        base.E = partSize > 2147483647L ? int.MaxValue : (int)partSize;
        SimpleUploadLimit = 2L * partSize;
        credentialsChanged = false;
      }
    }
  }


  private void ParseKeyList() 
  {
    StringList capabilityList = new StringList();
    this.SetPath("/json/keys");
    TextBuffer keyPath = new TextBuffer();
    // Each key's path is saved in keyPath so every field lookup below starts from that key.
    for (int count = base.ChildCount(), i = 1; !(i > count); i++) 
    {
      this.AppendIndex("/json/keys", i);
      keyPath.Set(base.NodePath());

      KeyInfo key = new KeyInfo();
      if (this.PathExistsWithSuffix(keyPath.GetText(), "/bucketId")) 
      {
        key.n(base.NodeText());
      }
      if (this.PathExistsWithSuffix(keyPath.GetText(), "/namePrefix")) 
      {
        key.D(base.NodeText());
      }
      if (this.PathExistsWithSuffix(keyPath.GetText(), "/capabilities")) 
      {
        WriteChildValues(capabilityList);
        this.T(capabilityList, ",", scratchText);
        key.r(scratchText.GetText());
      }
      if (this.PathExistsWithSuffix(keyPath.GetText(), "/expirationTimestamp")) 
      {
        key.K(ReadLong());
      }
      if (this.PathExistsWithSuffix(keyPath.GetText(), "/applicationKeyId")) 
      {
        key.e(base.NodeText());
      }
      if (this.PathExistsWithSuffix(keyPath.GetText(), "/keyName")) 
      {
        key.W(base.NodeText());
      }
      // Each key is added to appKeys before its event fires; fields missing from the reply keep
      // KeyInfo's defaults.
      appKeys.Add(key);
      FireAppKeyList(key.v(), key.I(), key.l(), key.b(), key.T(), key.r());
    }
  }


  private void ParseBucketList(bool withMetadata, bool storeMetadata) 
  {
    this.SetPath("/json/buckets");
    TextBuffer bucketPath = new TextBuffer();
    for (int count = base.ChildCount(), i = 1; !(i > count); i++) 
    {
      this.AppendIndex("/json/buckets", i);
      bucketPath.Set(base.NodePath());

      BucketInfo bucket = new BucketInfo();
      if (this.PathExistsWithSuffix(bucketPath.GetText(), "/bucketId")) 
      {
        bucket.l(base.NodeText());
      }
      if (this.PathExistsWithSuffix(bucketPath.GetText(), "/bucketType")) 
      {
        bucket.C(base.NodeText());
      }
      if (this.PathExistsWithSuffix(bucketPath.GetText(), "/bucketName")) 
      {
        bucket.q(base.NodeText());
      }
      if (this.PathExistsWithSuffix(bucketPath.GetText(), "/revision")) 
      {
        bucket.F(ReadLong());
      }
      this.buckets.Add(bucket);
      FireBucketList(bucket.e(), bucket.a(), bucket.M(), bucket.l());

      // Metadata is read only when requested and bucketInfo has children; storeMetadata decides
      // whether entries are also kept in metadata or only fired as events.
      if (withMetadata && this.PathExistsWithSuffix(bucketPath.GetText(), "/bucketInfo") && base.ChildCount() > 0)
      {
        bucketPath.Set(base.NodePath());
        ReadMetadata(bucketPath.GetText(), bucket.e(), "", storeMetadata ? metadata : null);
      }
    }
  }


  private void ParseFileList() 
  {
    this.SetPath("/json/files");
    TextBuffer filePath = new TextBuffer();
    for (int count = base.ChildCount(), i = 1; !(i > count); i++) 
    {
      this.AppendIndex("/json/files", i);
      filePath.Set(base.NodePath());

      B2FileInfo file = new B2FileInfo();
      this.ParseFileEntry(filePath.GetText(), file);
      files.Add(file);
      FireFileList(file.W(), file.T(), file.v(), file.I(), file.H(), file.S(), file.C(), file.q(), file.b());

      // File metadata is never stored here, only fired as events, and only with ListWithMetadata
      // on.
      if (listWithMetadata && this.PathExistsWithSuffix(filePath.GetText(), "/fileInfo") && base.ChildCount() > 0)
      {
        filePath.Set(base.NodePath());
        ReadMetadata(filePath.GetText(), file.v(), file.W(), null);
      }
    }
  }


  private void ParseFileEntry(string path, B2FileInfo file) 
  {
    if (this.PathExistsWithSuffix(path, "/bucketId")) 
    {
      file.C(base.NodeText());
    }
    // A null JSON value for an optional field leaves that value unset.
    if (this.PathExistsWithSuffix(path, "/contentType") && !IsNull()) 
    {
      file.p(base.NodeText());
    }
    if (this.PathExistsWithSuffix(path, "/uploadTimestamp")) 
    {
      file.U(ReadLong());
    }
    if (this.PathExistsWithSuffix(path, "/fileId") && !IsNull()) 
    {
      file.b(base.NodeText());
    }
    if (this.PathExistsWithSuffix(path, "/action")) 
    {
      file.x(base.NodeText());
    }
    if (this.PathExistsWithSuffix(path, "/contentMd5") && !IsNull()) 
    {
      file.W(base.NodeText());
    }
    if (this.PathExistsWithSuffix(path, "/fileInfo/src_last_modified_millis") && !IsNull()) 
    {
      file.l(ReadLong());
    }
    if (this.PathExistsWithSuffix(path, "/fileName")) 
    {
      file.M(base.NodeText());
    }
    // A contentSha1 of "none" is treated like a missing value.
    if (this.PathExistsWithSuffix(path, "/contentSha1") && !IsNull() && Compare("none", base.NodeText()) != 0) 
    {
      file.Y(base.NodeText());
    }
    if (this.PathExistsWithSuffix(path, "/contentLength")) 
    {
      file.S(ReadLong());
    }
  }


  private void ReadMetadata(string path, string bucketId, string fileName, ObjectList target) 
  {
    // Events fire only when bucketId has text, and target may be null to fire events without
    // storing; each child's element name becomes the entry name and its text the value.
    bool fireEvents = GetLength(bucketId) > 0;
    this.SetPath(path);
    for (int count = base.ChildCount(), i = 1; !(i > count); i++) 
    {
      this.AppendIndex(path, i);

      if (target != null)
      {
        FileInfoEntry entry = new FileInfoEntry();
        entry.J(base.ElementName());
        entry.p(base.NodeText());
        target.Add(entry);
      }

      if (fireEvents)
      {
        FireMetadataList(bucketId, fileName, base.ElementName(), base.NodeText());
      }
    }
  }


  private void ParsePartList(bool fireEvents, ObjectList partList) 
  {
    this.SetPath("/json/parts");
    TextBuffer partPath = new TextBuffer();
    for (int count = base.ChildCount(), i = 1; !(i > count); i++) 
    {
      this.AppendIndex("/json/parts", i);
      partPath.Set(base.NodePath());

      B2PartInfo part = new B2PartInfo();
      if (this.PathExistsWithSuffix(partPath.GetText(), "/uploadTimestamp")) 
      {
        part.p(ReadLong());
      }
      if (this.PathExistsWithSuffix(partPath.GetText(), "/contentMd5") && !IsNull()) 
      {
        part.v(base.NodeText());
      }
      if (this.PathExistsWithSuffix(partPath.GetText(), "/partNumber")) 
      {
        part.H(ReadInt());
      }
      if (this.PathExistsWithSuffix(partPath.GetText(), "/contentSha1")) 
      {
        part.S(base.NodeText());
      }
      if (this.PathExistsWithSuffix(partPath.GetText(), "/contentLength")) 
      {
        part.g(ReadLong());
      }
      // Every part is added whether or not events fire; fields missing from the reply keep
      // B2PartInfo's defaults.
      partList.Add(part);

      if (fireEvents)
      {
        FirePartList(part.b(), part.U(), part.W(), part.p(), part.x());
      }
    }
  }


  private void GetUploadUrl(string id, bool forPart, TextBuffer uploadUrl, TextBuffer uploadAuthToken) 
  {
    // uploadUrl first holds the API URL for this request and is then overwritten with the returned
    // upload URL, so callers get the URL and its token in their own buffers.
    BuildApiUrl(forPart ? "b2_get_upload_part_url" : "b2_get_upload_url", uploadUrl);
    // A bucket id is sent for simple uploads and a large file id for parts.
    AddParam(forPart ? "fileId" : "bucketId", id);
    SendTextRequest(uploadUrl.GetText(), 1, "");

    this.SetPath("/json/uploadUrl");
    uploadUrl.Set(base.NodeText());
    this.SetPath("/json/authorizationToken");
    uploadAuthToken.Set(base.NodeText());
  }


  private string UploadLargeFile(string bucketId, string fileName, long size) 
  {
    TextBuffer sourcePath = new TextBuffer();
    bool sourceCreated = false;

    try 
    {
      base.N = true;
      this.ClearParams();

      // Check for an existing resumable upload state string.
      bool resuming = this.largeFileId.Length() > 0;

      // Set up resumable upload if we need to; then begin or resume upload by part as
      // appropriate and upload the input bytes.
      if (!resuming) 
      {
        // Without resumable state a new large file is started and part numbering begins at 1;
        // state from SetResumableUploadState is used as it stands.
        this.largeFileId.Set(AppendPath(bucketId, fileName));
        nextPartNumber = 1;
      }
      // When transferOffset has already reached size, nothing is uploaded and only the finish step
      // runs.
      if (transferOffset < size)
      {
        // With encryption on, the data is written encrypted to a temp file and size becomes that
        // file's size, which is what gets split into parts.
        if ((size > 0L || CurrentUploadStream != null) && this.EncryptionEnabled())
        {
          // SHA1 includes this entire buffer regardless of its size.
          MakeTempFile(sourcePath);
          ApplyEncryption(sourcePath.GetText(), true, requestBody, CurrentUploadStream);
          sourceCreated = true;
          size = GetFileSize(sourcePath.GetText());
        }
        // A cached part URL and token are reused, including ones restored from a four-field state;
        // either being empty triggers a new request.
        if (partUploadUrl.Length() == 0 || this.partUploadAuthToken.Length() == 0)
        {
          GetUploadUrl(this.largeFileId.GetText(), true, partUploadUrl, this.partUploadAuthToken);
        }
        this.UploadInFragments(size, requestBody, sourcePath.GetText());
      }
      // FinishLargeFile lists every uploaded part to build its SHA1 array.
      FinishLargeFile(this.largeFileId.GetText());

      // Return the completed fileId and reset state.
      scratchText.Set(this.largeFileId.GetText());
      // After success all resumable state is cleared, so GetResumableUploadState returns empty and
      // the next oversized upload starts a new file.
      transferOffset = 0L;
      nextPartNumber = 0;
      partUploadUrl.Clear();
      this.partUploadAuthToken.Clear();
      this.largeFileId.Clear();
      return scratchText.GetText();
    }
    finally
    {
      base.N = false;
      // The temp file is removed whether or not the upload succeeded, while the large file state
      // is kept on failure so the upload can be resumed.
      if (sourceCreated) RemoveTempFile(sourcePath.GetText());
      ResetRequestState();
    }
  }


  private void UploadSimple(string uploadUrl, string uploadAuthToken, bool useSource) 
  {
    this.ForgetUploadFile();

    TextBuffer sourcePath = new TextBuffer();
    bool sourceCreated = false;
    long length = GetUploadSize(requestBody);
    // Encryption applies only when useSource is true, as from UploadFile; UploadPart passes false.
    if (useSource && (length > 0L || CurrentUploadStream != null) && this.EncryptionEnabled()) 
    {
      // SHA1 includes this entire buffer regardless of its size.
      MakeTempFile(sourcePath);
      ApplyEncryption(sourcePath.GetText(), true, requestBody, CurrentUploadStream);
      sourceCreated = true;
      length = GetFileSize(sourcePath.GetText());
    }
    try 
    {
      // The length set is the temp file's when encrypted, otherwise the one GetUploadSize gave.
      SetUploadLength(length); // HTTP body length.
      // The SHA1 is computed from the same source as the body, and its header goes out with the
      // upload token.
      this.ComputeSha1(sourcePath.GetText(), null, scratchText);
      this.AddHeader("X-Bz-Content-Sha1", scratchText.GetText());
      base.SetAuthToken(uploadAuthToken);
      // SendsBufferedData decides whether requestBody is sent as the body; otherwise
      // SendTextRequest is called with an empty body string.
      bool hasBody = SendsBufferedData(sourcePath.GetText());
      if (hasBody)
      {
        SendRequestBody(uploadUrl, 2, requestBody.ToArray(), requestBody.Length(), true);
      }
      else 
      {
        SendTextRequest(uploadUrl, 2, "");
      }
    }
    finally
    { 
      // ClearUploadFile and temp file removal run even when the send throws.
      this.ClearUploadFile();
      if (sourceCreated) RemoveTempFile(sourcePath.GetText());
    }
  }


  protected internal override void UploadPartWithRetry(ByteBuffer part, long length) 
  {
    TextBuffer sha1 = new TextBuffer();
    try 
    {
      try 
      {
        // SHA1 includes this entire buffer regardless of its size.
        this.ComputeSha1("", part, sha1);
        this.SendPart(part, sha1.GetText());
      }
      catch (ServiceException ex) 
      {
        // If a part upload fails because its upload token was rejected, get a new part upload
        // URL and try once more; if the request still fails, the exception propagates to the caller.
        if (ex.g() == 702) 
        {
          // ParseErrorResponse throws 702 for a rejected part or upload token and for a busy
          // service_unavailable reply, and for a rejected part token it has already cleared the
          // cached part URL and token. retryingPart makes ResetRequestState clear only pending
          // headers and parameters. The SHA1 is reused, and because SendPart advances only after a
          // successful send, the retry keeps the same part number.
          retryingPart = true;
          ResetRequestState();
          GetUploadUrl(this.largeFileId.GetText(), true, partUploadUrl, this.partUploadAuthToken);
          this.SendPart(part, sha1.GetText());
        }
        else throw;
      }
    }
    finally 
    {
      // Cleared in finally so later requests get the full base reset again.
      retryingPart = false;
      ResetRequestState();
    }
  }


  private void SendPart(ByteBuffer part, string sha1) 
  {
    // authContext 3 is set right before the send: a rejected token then clears the cached part URL
    // and token in ParseErrorResponse, and SendRequestBody leaves the part token in place.
    authContext = 3;
    base.SetAuthToken(this.partUploadAuthToken.GetText());
    base.AddHeaderInt("X-Bz-Part-Number", nextPartNumber);
    this.AddHeader("X-Bz-Content-Sha1", sha1);
    SendRequestBody(partUploadUrl.GetText(), 2, part.ToArray(), part.Length(), true);
    // Offset and part number advance only after SendRequestBody returns, so a failed part is
    // retried or resumed with the same number.
    transferOffset += part.Length();
    nextPartNumber++;
  }


  private void BuildRequestUrl(string url, TextBuffer result) 
  {
    result.Set(url);
    result.Trim();

    // Add the configured extra parameters in the order configured.
    int queryStart;
    // Extra parameters are added in stored order before the URL's own query pairs.
    for (int i = 0; i < extraParams.Count; i++) 
    {
      NameValuePair param = (NameValuePair)extraParams[i];
      AddParam(param.GetName(), param.GetValue());
    }

    // Re-create the URL with the query string pairs taken into the parameter list.
    queryStart = result.IndexOf('?');
    // Any query string in the URL is cut off and its pairs added as parameters, so the final query
    // is rebuilt from pendingParams alone with every name and value URL-encoded.
    if (queryStart > -1)
    {
      StringList pairs = new StringList();
      J(result.SubstringFrom(queryStart + 1), "&", pairs);
      result.KeepRange(0, queryStart);

      TextBuffer name = new TextBuffer();
      TextBuffer value = new TextBuffer();
      for (int i = 0; i < pairs.GetCount(); i++)
      {
        name.Set(pairs.Get(i));
        int separator = name.IndexOf('=');
        // Example: "a=1&b&=x" adds a with "1" and b with an empty value, and drops "=x", whose
        // name is empty.
        if (separator < 0 || separator >= name.Length() - 1)
        {
          value.Clear();
        }
        else if (separator > 0)
        {
          value.Set(name.SubstringFrom(separator + 1));
          name.KeepRange(0, separator);
        }
        else
        {
          continue;
        }
        AddParam(name.GetText(), value.GetText());
      }
    }
    for (int i = 0; i < pendingParams.Count; i++) 
    {
      NameValuePair pair = (NameValuePair)pendingParams[i];
      // The first pair opens the query with '?', the others follow with '&'.
      result.Append(i > 0 ? '&' : '?');
      result.AppendUrlEncoded(pair.GetName());
      result.Append('=');
      result.AppendUrlEncoded(pair.GetValue());
    }
  }


  protected internal void ReadResponseHeaders() 
  {
    // Turns the ResponseHeaders setting into entries in pendingHeaders, which WriteRequestHeaders
    // then sends.
    TextBuffer line = new TextBuffer();
    HeaderParser parser = new HeaderParser();
    HeaderEntry2 header = null;

    parser.C(responseHeaders.GetText(), "\r\n");
    parser.C(true);
    while (parser.q()) 
    {
      line.Set(parser.p());
      int colon = line.IndexOf(':');
      // A line with a colon starts a new header, split at the first colon with the value trimmed;
      // a line without one is added to the previous header after a space, and is ignored when no
      // header has started yet.
      if (colon >= 0) // New header.
      {
        header = new HeaderEntry2();
        header.SetName(line.GetText(), colon);
        line.RemoveStart(colon + 1);
        line.Trim();
        header.SetValue(line.GetText());
        pendingHeaders.Add(header);
      }
      else if (header != null) // Value continued over multiple lines.
      {
        line.Trim();
        header.AppendValue(" ");
        header.AppendValue(line.GetText());
      }
    }
  }


  private void WriteRequestHeaders() 
  {
    TextBuffer headers = new TextBuffer();
    NameValuePair header = null;
    for (int i = 0; i < pendingHeaders.Count; i++) 
    {
      header = (NameValuePair)pendingHeaders[i];
      headers.Append(header.GetName());
      headers.Append(": ");
      headers.Append(header.GetValue());
      headers.Append("\r\n");
    }
    // Each header becomes "Name: value" ending in CRLF, and the joined text replaces the base's
    // other headers.
    base.SetOtherHeaders(headers.GetText());
  }


  protected internal override void SendRequestBody(string url, int method, byte[] body, int length, bool isUpload) 
  {
    // A negative length means the whole body array.
    if (length < 0) length = body.Length;

    TextBuffer requestUrl = new TextBuffer();
    try 
    {
      // Only ordinary API calls, with authContext 0, get the account token here; download, upload
      // and part calls set their own token before sending.
      if (authContext == 0) 
      {
        this.SetAuthToken(authToken.GetText());
      }
      BuildRequestUrl(url, requestUrl);
      // Header parsing runs on every request, so the ResponseHeaders text is sent again each time.
      ReadResponseHeaders();
      WriteRequestHeaders();

      SetRequestUrl(requestUrl.GetText());
      this.SetPostData(body, 0, length);

      PerformRequest(method, isUpload);
    }
    finally
    { 
      // While base.N is set, parameters are kept for the multi-request operation, which calls
      // ClearParams at its start; post data and request state are reset regardless.
      if (!base.N) this.ClearParams();
      this.ClearPostData();
      ResetRequestState();
    }
  }


//Protected and Internal Functions...
  protected internal override void ResetRequestState() 
  {
    // authContext returns to 0 after every reset, so each caller must set its context right before
    // its request.
    authContext = 0;
    // During a part retry only pending headers and parameters are cleared, leaving the rest of the
    // base state alone.
    if (retryingPart)
    {
      pendingHeaders.Clear();
      pendingParams.Clear();
    }
    else base.ResetRequestState();
    // Credentials, token, content type and other headers are blanked so none carries into the next
    // request.
    base.SetAuthUser("");
    base.SetAuthPassword("");
    base.SetAuthToken("");
    base.SetRequestContentType("");
    base.SetOtherHeaders("");
    base.SetAuthorizationValue("");
  }


  protected internal override void ParseErrorResponse(TextBuffer response) 
  {
    TextBuffer message = new TextBuffer();
    this.ResetContentWriter();
    try 
    {
      // Builds "Server Error [code]" plus ": message" from a JSON error body; if parsing throws,
      // the raw response text is appended instead.
      base.ContentWriter.AppendInput(response.GetText());
      base.ContentWriter.Parse();
      base.ContentWriter.SelectPath("/json/code");
      message.Format("Server Error [%s]", new object[]{base.NodeText()});
      if (base.PathExists("/json/message") && !IsNull()) 
      {
        message.AppendFormat(": %s", new object[]{base.NodeText()});
      }
    }
    catch (System.Exception) 
    {
      message.Append(response.GetText());
    }
    // Token errors map by authContext: 0 clears authToken so the next call re-authorizes and
    // throws 700; 1 throws 701; 3 clears the cached part URL and token and throws 702; 2 throws
    // 702; any other value, such as authorization's -1, throws 700 with nothing cleared.
    if (message.Contains("bad_auth_token") || message.Contains("expired_auth_token")) 
    {
      int code = 700;
      switch (authContext) 
      {
        case 0:
        {
          authToken.Clear();
          break;
        }
        case 1:
        {
          code = 701;
          break;
        }
        case 3:
        {
          this.partUploadAuthToken.Clear();
          partUploadUrl.Clear();
          code = 702;
          break;
        }
        case 2:
        {
          code = 702;
          break;
        }
      }
      throw new ServiceException(code, message.GetText());
    }
    // A busy service_unavailable reply also yields 702, which UploadPartWithRetry retries once.
    if (message.Contains("service_unavailable") && message.Contains("busy")) 
    {
      throw new ServiceException(702, message.GetText());
    }
    // unauthorized or unsupported gives 603; every other error gives 600.
    if (message.Contains("unauthorized") || message.Contains("unsupported")) 
    {
      throw new ServiceException(603, message.GetText());
    }
    throw new ServiceException(600, message.GetText());
  }


//EventSink Firers...
  public void FireAppKeyList(string aa, string ab, string ad, string af, string ah, long aj) 
  {
    // Each Fire method passes its arguments on unchanged and does nothing when the owner does not
    // implement IClientEvents.
    if (eventSink != null) 
    {
      eventSink.FireAppKeyList(aa, ab, ad, af, ah, aj);
    }
  }


  public void FireBucketList(string aa, string ab, string ad, long af) 
  {
    if (eventSink != null) 
    {
      eventSink.FireBucketList(aa, ab, ad, af);
    }
  }


  public void FireFileList(string aa, string ab, string ad, long af, string ah, long aj, long al, string an, string ap) 
  {
    if (eventSink != null) 
    {
      eventSink.FireFileList(aa, ab, ad, af, ah, aj, al, an, ap);
    }
  }


  public override void FireFragmentComplete(int aa, int ab, bool[] ad) 
  {
    // Overrides the base hook but forwards the same way as the other Fire methods.
    if (eventSink != null) 
    {
      eventSink.FireFragmentComplete(aa, ab, ad);
    }
  }


  public void FireMetadataList(string aa, string ab, string ad, string af) 
  {
    if (eventSink != null) 
    {
      eventSink.FireMetadataList(aa, ab, ad, af);
    }
  }


  public void FirePartList(int aa, string ab, long ad, long af, string ah) 
  {
    if (eventSink != null) 
    {
      eventSink.FirePartList(aa, ab, ad, af, ah);
    }
  }


  //Working Variables...
  private IClientEvents eventSink = null;				// EventSink

  /// <summary>
  /// Makes ListBuckets and the file listings read metadata and fire events for it.
  /// </summary>
  private bool listWithMetadata;
  private int maxAppKeyResults;
  private int maxPartResults;
  private int maxResults;
  private bool sendMetadataOnCopy;
  /// <summary>
  /// -1 disables the size switch in UploadFile; ParseAuthorizeResponse sets it to twice the
  /// recommended part size.
  /// </summary>
  protected internal long SimpleUploadLimit;
  /// <summary>
  /// The number SendPart sends next; 0 means no large upload is in progress, and
  /// GetResumableUploadState then returns empty.
  /// </summary>
  private int nextPartNumber;
  /// <summary>
  /// 0 for ordinary calls, -1 during authorization, 1 for downloads with a separate token, 2 for
  /// uploads and single parts, 3 for SendPart; reset to 0 by ResetRequestState.
  /// </summary>
  private int authContext;
  /// <summary>
  /// Set when the key or key id is replaced, and cleared once the next authorization has applied
  /// the recommended sizes.
  /// </summary>
  private bool credentialsChanged;
  /// <summary>
  /// True only inside the retry in UploadPartWithRetry.
  /// </summary>
  private bool retryingPart;
  /// <summary>
  /// The ListFiles mode used last, or -1 when none.
  /// </summary>
  private int lastListMode;
  private AccountInfo2 accountInfo  = new AccountInfo2();
  private ObjectList appKeys = new ObjectList();
  private ObjectList buckets = new ObjectList();
  private ObjectList files = new ObjectList();
  /// <summary>
  /// Shared by uploads, copies, large-file starts and bucket writes, and refilled by
  /// RefreshFileInfo and ListBucketById.
  /// </summary>
  private ObjectList metadata = new ObjectList();
  private ObjectList parts = new ObjectList();
  private ObjectList extraParams = new ObjectList();
  private TextBuffer apiUrl = new TextBuffer();
  private TextBuffer keyPagingToken = new TextBuffer();
  private TextBuffer applicationKey = new TextBuffer();
  private TextBuffer applicationKeyId = new TextBuffer();
  private TextBuffer clientModifiedTime = new TextBuffer();
  private TextBuffer contentType = new TextBuffer();
  private TextBuffer delimiter = new TextBuffer();
  private TextBuffer downloadAuthToken = new TextBuffer();
  private TextBuffer downloadUrl = new TextBuffer();
  /// <summary>
  /// Upload source and buffer handed to StoreResponseBody after downloads.
  /// </summary>
  private ByteBuffer requestBody  = new ByteBuffer();
  private TextBuffer fileListToken = new TextBuffer();
  private TextBuffer ifRevision = new TextBuffer();
  private TextBuffer partPagingToken = new TextBuffer();
  private TextBuffer namePrefix = new TextBuffer();
  private TextBuffer responseHeaders = new TextBuffer();
  private TextBuffer fileVersionToken = new TextBuffer();
  /// <summary>
  /// Cached with partUploadUrl for SendPart; cleared after a rejected part token or a finished
  /// large upload.
  /// </summary>
  private TextBuffer partUploadAuthToken = new TextBuffer();
  /// <summary>
  /// Non-empty while a large upload is in progress or restored, which makes UploadLargeFile resume.
  /// </summary>
  private TextBuffer largeFileId = new TextBuffer();
  private TextBuffer partUploadUrl = new TextBuffer();
  /// <summary>
  /// Empty means not authorized; EnsureAuthorized checks it and ParseErrorResponse clears it when
  /// it is rejected.
  /// </summary>
  private TextBuffer authToken = new TextBuffer();
}

}
