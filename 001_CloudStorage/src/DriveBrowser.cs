/*
 * Holds the settings for a Microsoft Graph style drive client and turns them into request URLs and
 * headers, forwarding list and progress events to the owner when the owner implements IRemoteItem.
 * A request URL is built in layers: AppendDriveRoot picks the drive root, BuildItemPath adds the
 * item by id, path or special folder plus an optional action segment, and AppendQueryString
 * prefixes the base URL and version and rebuilds the query string. The query is rebuilt from
 * customQueryOptions, from the pairs already in the URL and from AdditionalHeaders. Per-request
 * flags are cleared by ResetRequestState, while ResetDefaults restores every stored setting.
 */
namespace CloudStorage {
internal partial class DriveBrowser : ClientBase, IRemoteItem, ICertificateHolder, ICloudClient
{
  private int listDrivesScope;
  private bool isAuthorized;
  private int maxResultsValue;
  private bool renameOnConflict;
  private OAuthAuthorizer authClient;
  private bool decodeQueryValues;
  private bool skipAuthorization;
  private bool omitApiVersion;
  private bool skipQueryParams;
  private int lastStatusCode;
  private ObjectList2 entries = new ObjectList2();
  private ObjectList2 customQueryOptions = new ObjectList2();
  private ObjectList2 resources = new ObjectList2();
  private TextBuffer2 accessTokenValue = new TextBuffer2();
  private TextBuffer2 driveIdValue = new TextBuffer2();
  private TextBuffer2 driveNameValue = new TextBuffer2();
  private TextBuffer2 driveTypeValue = new TextBuffer2();
  private TextBuffer2 ownerValue = new TextBuffer2();
  private TextBuffer2 sharedWithValue = new TextBuffer2();
  private TextBuffer2 fileNameValue = new TextBuffer2();
  private TextBuffer2 linkScopeValue = new TextBuffer2();
  private TextBuffer2 driveFolderValue = new TextBuffer2();
  private TextBuffer2 rootPathValue = new TextBuffer2();
  private TextBuffer2 baseUrlValue = new TextBuffer2();
  private TextBuffer2 groupIdValue = new TextBuffer2();
  private TextBuffer2 parentIdValue = new TextBuffer2();
  private TextBuffer2 itemNameValue = new TextBuffer2();
  private TextBuffer2 remoteIdValue = new TextBuffer2();
  private TextBuffer2 remotePathValue = new TextBuffer2();
  private ByteBuffer2 chunkBuffer = new ByteBuffer2();
  private TextBuffer2 uploadNameValue = new TextBuffer2();
  private TextBuffer2 contentTypeValue = new TextBuffer2();
  private TextBuffer2 contentLanguageValue = new TextBuffer2();
  private TextBuffer2 siteIdValue = new TextBuffer2();
  private TextBuffer2 siteNameValue = new TextBuffer2();
  private TextBuffer2 searchTermValue = new TextBuffer2();
  private TextBuffer2 expirationValue = new TextBuffer2();
  private TextBuffer2 userIdValue = new TextBuffer2();
  private TextBuffer2 specialFolderValue = new TextBuffer2();
  private IRemoteItem eventSink = null;
  private TextBuffer2 conflictBehavior = new TextBuffer2();
  
  public DriveBrowser(object owner, object context) : base(owner, context)
  {
      // Events are forwarded only to an owner that implements IRemoteItem; with any other owner
      // the Fire methods do nothing.
      if (owner is IRemoteItem) eventSink = (IRemoteItem)owner;
      // The authorizer must exist before ResetDefaults runs, because ResetDefaults calls into it
      // and would fail on a null field.
      authClient = new OAuthAuthorizer(null, context, this);
      authClient.g("https://login.microsoftonline.com/common/oauth2/v2.0/authorize", "https://login.microsoftonline.com/common/oauth2/v2.0/token", "");
      ResetDefaults();
  }
  
  private void ResetDefaults()
  {
      decodeQueryValues = false;
      skipAuthorization = false;
      omitApiVersion = false;
      skipQueryParams = false;
      // -1 means no status has been recorded yet; -1 for maxResultsValue likewise means no page
      // size is requested.
      lastStatusCode = -1;
      listDrivesScope = 0;
      isAuthorized = false;
      maxResultsValue = -1;
      renameOnConflict = false;
      SetRequestContentType("application/json");
      SetRedirectLimit(1);
      driveIdValue.Clear();
      conflictBehavior.Clear();
      driveNameValue.Clear();
      // Drive type, link scope and base URL are the only text settings restored to a non-empty
      // default; the others start empty.
      driveTypeValue.Set("0.0");
      ownerValue.Clear();
      sharedWithValue.Clear();
      fileNameValue.Clear();
      linkScopeValue.Set("anonymous");
      driveFolderValue.Clear();
      entries.Clear();
      rootPathValue.Clear();
      baseUrlValue.Set("https://graph.microsoft.com");
      groupIdValue.Clear();
      AdditionalHeaders.Clear();
      parentIdValue.Clear();
      itemNameValue.Clear();
      remoteIdValue.Clear();
      remotePathValue.Clear();
      resources.Clear();
      chunkBuffer.Reset();
      uploadNameValue.Clear();
      contentTypeValue.Clear();
      contentLanguageValue.Clear();
      siteIdValue.Clear();
      siteNameValue.Clear();
      searchTermValue.Clear();
      expirationValue.Clear();
      accessTokenValue.Clear();
      authClient.g("https://login.microsoftonline.com/common/oauth2/v2.0/authorize", "https://login.microsoftonline.com/common/oauth2/v2.0/token", "");
  }
  
  /// <summary>
  /// The access token used to authenticate requests.
  /// </summary>
  public override void SetAuthorizationValue(string value)
  {
      // The token is kept locally so that GetAuthorizationValue returns it, and is also passed to the base client.
      accessTokenValue.Set(value);
      base.SetAuthorizationValue(value);
  }
  
  /// <summary>
  /// Returns the locally kept copy set by SetAuthorizationValue, not a value read back from the
  /// base client.
  /// </summary>
  public override string GetAuthorizationValue()
  {
      return accessTokenValue.GetText();
  }
  
  public string GetDriveId()
  {
      return driveIdValue.GetText();
  }
  
  /// <summary>
  /// Drive id and parent id exclude each other: a non-empty drive id clears any parent id.
  /// SetParentId("") cannot call back here, because it only clears the other value when its own
  /// value is non-empty.
  /// </summary>
  public void SetDriveId(string value)
  {
      if (GetLength(value) > 0 && GetLength(GetParentId()) > 0)
      {
          SetParentId("");
      }
      driveIdValue.Set(value);
  }
  
  public string GetDriveName()
  {
      return driveNameValue.GetText();
  }
  
  public string GetDriveType()
  {
      return driveTypeValue.GetText();
  }
  
  public string GetOwner()
  {
      return ownerValue.GetText();
  }
  
  /// <summary>
  /// The type of link that ShareRemote will create.
  /// </summary>
  public string GetLinkScope()
  {
      return linkScopeValue.GetText();
  }
  
  /// <summary>
  /// The value is trimmed and compared without regard to case but stored in its given case, so "
  /// Organization " is stored as "Organization"; any other value throws error 202 and leaves the
  /// old scope in place.
  /// </summary>
  public void SetLinkScope(string value)
  {
      TextBuffer2 scope = new TextBuffer2();
      scope.Set(value);
      scope.Trim();
      if (!scope.EqualsIgnoreCase("anonymous") && !scope.EqualsIgnoreCase("organization")) throw new ApiException(202, "CreateLinkScope must be set to \"anonymous\" or \"organization\".");
      linkScopeValue.Set(scope.GetText());
  }
  
  public string GetDriveFolder()
  {
      return driveFolderValue.GetText();
  }
  
  public void SetDriveFolder(string value)
  {
      driveFolderValue.Set(value);
  }
  
  /// <summary>
  /// Returns the live list itself, so whatever a caller changes in it changes the client's entries.
  /// </summary>
  public virtual ObjectList2 GetEntries()
  {
      return entries;
  }
  
  public string GetRootPath()
  {
      return rootPathValue.GetText();
  }
  
  public void SetRootPath(string value)
  {
      rootPathValue.Set(value);
  }
  
  /// <summary>
  /// The location of the cloud storage service.
  /// </summary>
  public string GetBaseUrl()
  {
      return baseUrlValue.GetText();
  }
  
  public void SetBaseUrl(string value)
  {
      baseUrlValue.Set(value);
      baseUrlValue.Trim();
      if (baseUrlValue.Length() == 0)
      {
          baseUrlValue.Set("https://graph.microsoft.com");
      }
      else if (baseUrlValue.EndsWith("/"))
      {
          baseUrlValue.KeepRange(0, baseUrlValue.Length() - 1);
      }
  }
  
  /// <summary>
  /// Determines which drive types are included in ListDrives results.
  /// </summary>
  public int GetListDrivesScope()
  {
      return listDrivesScope;
  }
  
  /// <summary>
  /// Accepts only 0, 1 or 2 and throws error 202 otherwise, keeping the previous value.
  /// </summary>
  public void SetListDrivesScope(int value)
  {
      if (value < 0 || value > 2) throw new ApiException(202, "ListDrivesScope must be set to 0, 1, or 2.");
      listDrivesScope = value;
  }
  
  /// <summary>
  /// The maximum number of results returned per page.
  /// </summary>
  public int GetMaxResults()
  {
      return maxResultsValue;
  }
  
  /// <summary>
  /// Accepts -1 or 1 to 1000: 0, -5 and 1001 all throw error 202.
  /// </summary>
  public void SetMaxResults(int value)
  {
      if (!(value == -1 || value >= 1) || value > 1000) throw new ApiException(202, "Valid values for MaxResults are -1 or 1-1000 (inclusive).");
      maxResultsValue = value;
  }
  
  public string GetParentId()
  {
      return parentIdValue.GetText();
  }
  
  /// <summary>
  /// Mirror of SetDriveId: a non-empty parent id clears the drive id.
  /// </summary>
  public void SetParentId(string value)
  {
      if (GetLength(value) > 0 && GetLength(GetDriveId()) > 0)
      {
          SetDriveId("");
      }
      parentIdValue.Set(value);
  }
  
  public ObjectList2 GetCustomQueryOptions()
  {
      return this.customQueryOptions;
  }
  
  public string GetItemName()
  {
      return itemNameValue.GetText();
  }
  
  public void SetItemName(string value)
  {
      itemNameValue.Set(value);
  }
  
  public string GetRemoteId()
  {
      return remoteIdValue.GetText();
  }
  
  public void SetRemoteId(string value)
  {
      remoteIdValue.Set(value);
  }
  
  /// <summary>
  /// The remote path of the resource.
  /// </summary>
  public string GetRemotePath()
  {
      return this.remotePathValue.GetText();
  }
  
  public void SetRemotePath(string value)
  {
      this.remotePathValue.Set(value);
  }
  
  /// <summary>
  /// Allows automatic renaming when a name conflict occurs on upload or copy.
  /// </summary>
  public bool GetRenameOnConflict()
  {
      return renameOnConflict;
  }
  
  public void SetRenameOnConflict(bool value)
  {
      renameOnConflict = value;
  }
  
  /// <summary>
  /// The buffer used in read and write operations.
  /// </summary>
  public byte[] GetChunkData()
  {
      return chunkBuffer.GetBytes();
  }
  
  public void SetChunkData(byte[] value)
  {
      chunkBuffer.Load(value);
  }
  
  public string GetUploadName()
  {
      return this.uploadNameValue.GetText();
  }
  
  public void SetUploadName(string value)
  {
      this.uploadNameValue.Set(value);
  }
  
  public virtual ObjectList2 GetResources()
  {
      return resources;
  }
  
  public string GetContentType()
  {
      return contentTypeValue.GetText();
  }
  
  public void SetContentType(string value)
  {
      contentTypeValue.Set(value);
  }
  
  public string GetContentLanguage()
  {
      return contentLanguageValue.GetText();
  }
  
  public void SetContentLanguage(string value)
  {
      contentLanguageValue.Set(value);
  }
  
  public OAuthConfig GetAuthResult()
  {
      return authClient.H();
  }
  
  /// <summary>
  /// Entries and resources are kept in plain lists with no check for duplicates.
  /// </summary>
  protected internal virtual void AddEntry(SessionInfo entry)
  {
      entries.Add(entry);
  }
  
  protected internal virtual void ClearEntries()
  {
      entries.Clear();
  }
  
  protected internal virtual void AddResource(ItemSink resource)
  {
      resources.Add(resource);
  }
  
  protected internal virtual void ClearResources()
  {
      resources.Clear();
  }
  
  protected internal virtual int GetResourceCount()
  {
      return resources.Count;
  }
  
  protected internal virtual ItemSink GetResourceAt(int index)
  {
      return (ItemSink)resources[index];
  }
  
  protected internal virtual void RaiseDriveList(string id, string name, string description, int driveType, string ownerName, string webUrl)
  {
      FireDriveList(id, name, description, driveType, ownerName, webUrl);
  }
  
  /// <summary>
  /// Appends a drive-relative path in colon syntax. Backslashes become slashes, with the doubled
  /// form replaced first so that two backslashes give one slash. A colon is added if the URL has
  /// none, and exactly one slash is kept at the join. Example: URL "/me/drive/root" and path "a\b"
  /// give "/me/drive/root:/" followed by the encoded "a/b". An empty path leaves the URL untouched.
  /// </summary>
  private void AppendDriveUrl(string path, TextBuffer2 url)
  {
      if (base.GetLength(path) == 0) return;
      TextBuffer2 normalized = new TextBuffer2();
      normalized.Set(path);
      normalized.Trim();
      normalized.Replace("\\\\", "/");
      normalized.Replace("\\", "/");
      if (!url.Contains(":"))
      {
          url.Append(':');
      }
      if (url.EndsWith("/") && normalized.StartsWith("/"))
      {
          normalized.RemoveStart(1);
      }
      else if (!url.EndsWith("/") && !normalized.StartsWith("/"))
      {
          url.Append('/');
      }
      url.AppendUrlEncoded(normalized.GetText());
  }
  
  /// <summary>
  /// Replaces the URL's contents with the drive root, trying drive folder, group, site and user in
  /// that order and falling back to the signed-in user's drive; only the first non-empty setting is
  /// used.
  /// </summary>
  private void AppendDriveRoot(TextBuffer2 url)
  {
      if (driveFolderValue.Length() > 0)
      {
          url.Set("/drives/");
          url.AppendUrlEncoded(driveFolderValue.GetText());
      }
      else if (groupIdValue.Length() > 0)
      {
          url.Set("/groups/");
          url.AppendUrlEncoded(groupIdValue.GetText());
          url.Append("/drive");
      }
      else if (siteIdValue.Length() > 0)
      {
          url.Set("/sites/");
          url.AppendUrlEncoded(siteIdValue.GetText());
          url.Append("/drive");
      }
      else if (userIdValue.Length() > 0)
      {
          url.Format("/users/%s/drive", new object[] { userIdValue.GetText() });
      }
      else
      {
          url.Set("/me/drive");
      }
  }
  
  /// <summary>
  /// Uses the selected remote id or path, with the item name as a path under the id.
  /// </summary>
  private void AppendItemPath(string action, string extraPath, TextBuffer2 url)
  {
      BuildItemPath(action, GetRemoteId(), GetRemotePath(), itemNameValue.GetText(), extraPath, url);
  }
  
  /// <summary>
  /// Passes no sub-path and no extra path, so only the given id or path selects the item.
  /// </summary>
  private void AppendItemPathWithRoot(string action, string itemId, string path, TextBuffer2 url)
  {
      BuildItemPath(action, itemId, path, "", "", url);
  }
  
  /// <summary>
  /// The id takes precedence over the path, and the path over the special folder. In the
  /// special-folder branch the path is empty, so its AppendDriveUrl call adds nothing.
  /// </summary>
  private void BuildItemPath(string action, string itemId, string path, string itemSubPath, string extraPath, TextBuffer2 url)
  {
      AppendDriveRoot(url);
      if (base.GetLength(itemId) > 0)
      {
          url.Append("/items/");
          url.AppendUrlEncoded(itemId);
          AppendDriveUrl(itemSubPath, url);
      }
      else if (base.GetLength(path) > 0)
      {
          url.Append("/root");
          AppendDriveUrl(path, url);
      }
      else if (specialFolderValue.Length() > 0)
      {
          url.AppendFormat("/special/%s", new object[] { specialFolderValue.GetText() });
          AppendDriveUrl(path, url);
      }
      else
      {
          url.Append("/root");
      }
      AppendDriveUrl(extraPath, url);
      // When the URL uses colon syntax, the action must follow a closing colon.
      // "/me/drive/root:/a/b" with action "children" becomes "/me/drive/root:/a/b:/children",
      // while "/me/drive/root" becomes "/me/drive/root/children".
      if (base.GetLength(action) > 0)
      {
          if (url.Contains(":"))
          {
              if (url.EndsWith("/"))
              {
                  url.KeepRange(0, url.Length() - 1);
              }
              url.Append(':');
          }
          if (!url.EndsWith("/"))
          {
              url.Append('/');
          }
          url.Append(action);
      }
  }
  
  /// <summary>
  /// Unrecognised or missing values map to 3.
  /// </summary>
  private int ParseRiskLevel(string value)
  {
      if (CompareNames(value, "normal") == 0) return 0;
      else if (CompareNames(value, "nearing") == 0) return 1;
      else if (CompareNames(value, "critical") == 0) return 2;
      else return 3;
  }
  
  /// <summary>
  /// Unrecognised or missing values map to 2.
  /// </summary>
  private int ParseAccountType(string value)
  {
      if (CompareNames(value, "personal") == 0) return 0;
      else if (CompareNames(value, "business") == 0) return 1;
      else return 2;
  }
  
  /// <summary>
  /// Scans in list order and returns the first resource whose issuer equals the id (only when an id
  /// is given) or whose certificate equals the name, or null if none matches.
  /// </summary>
  private ItemSink FindResource(string id, string name)
  {
      bool hasId = base.GetLength(id) > 0;
      for (int count = GetResourceCount(), index = 0; index < count; index++)
      {
          ItemSink resource = GetResourceAt(index);
          if (hasId && CompareNames(id, resource.GetIssuer()) == 0) return resource;
          if (CompareNames(name, resource.GetCertificate()) == 0) return resource;
      }
      return null;
  }
  
  /// <summary>
  /// Reads the first expected range, such as "26-", and keeps the part before the dash, so
  /// StartByte becomes 26. A range with no dash, or one starting with a dash, throws error 600.
  /// </summary>
  private void ParseUploadResponse()
  {
      TextBuffer2 range = new TextBuffer2();
      JsonDocument.SelectPath("/json/expirationDateTime");
      expirationValue.Set(JsonDocument.GetText());
      JsonDocument.SelectPath("/json/nextExpectedRanges/[1]");
      range.Set(JsonDocument.GetText());
      int dash = range.IndexOf('-');
      if (dash > 0)
      {
          range.KeepRange(0, dash);
          StartByte = range.ToLong();
      }
      else throw new ApiException(600, "Could not parse upload response.");
  }
  
  private void SetConflictBehavior()
  {
      // Renaming wins over Overwrite; with neither set, a conflict fails.
      conflictBehavior.Set(renameOnConflict ? "rename" : Overwrite ? "replace" : "fail");
  }
  
  /// <summary>
  /// An item name alone is not enough; a remote id or a remote path is required, else error 604.
  /// </summary>
  private void ValidateResourceSelected()
  {
      if (remoteIdValue.Length() == 0 && remotePathValue.Length() == 0) throw new ApiException(604, "A resource must be selected using RemoteId or RemotePath before attempting this operation.");
  }
  
  /// <summary>
  /// For first 0, last 9 and total 100 this produces "Content-Range: bytes 0-9/100" followed by
  /// CRLF.
  /// </summary>
  private void SetContentRange(long first, long last, long total)
  {
      TextBuffer2 header = new TextBuffer2();
      header.Append("Content-Range: bytes ");
      header.Append(first);
      header.Append('-');
      header.Append(last);
      header.Append('/');
      header.Append(total);
      header.Append("\r\n");
      SetOtherHeaders(header.GetText());
  }
  
  private void AppendQueryString(string path, TextBuffer2 url)
  {
      // With omitApiVersion set, the URL is not reset, so the path is appended to whatever the
      // buffer already holds.
      if (!omitApiVersion)
      {
          url.Set(baseUrlValue.GetText());
          url.Append("/v1.0");
      }
      url.Append(path);
      url.Trim();
      if (skipQueryParams) return;
      // Custom query options are handed to AddHeader before the pairs parsed from the URL.
      for (int i = 0; i < customQueryOptions.Count; i++)
      {
          QueryParam option = (QueryParam)customQueryOptions[i];
          AddHeader(option.GetName(), option.GetValue());
      }
      // Any query string already in the path is cut off and its pairs are passed to AddHeader one
      // by one, so that the final loop can write the query string again.
      int queryStart = url.IndexOf('?');
      if (queryStart > -1)
      {
          StringList2 pairs = new StringList2();
          ParseValues(url.SubstringFrom(queryStart + 1), "&", pairs);
          url.KeepRange(0, queryStart);
          TextBuffer2 name = new TextBuffer2();
          TextBuffer2 value = new TextBuffer2();
          for (int index = 0; index < pairs.Count(); index++)
          {
              name.Set(pairs.Get(index));
              int separator = name.IndexOf('=');
              // "a" and "a=" both give an empty value, "a=1" splits into "a" and "1", and a pair
              // such as "=1" with no name is skipped.
              if (separator < 0 || !(separator < name.Length() - 1))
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
              // Decoding is needed only when the caller supplied already-encoded pairs, because
              // the final loop encodes names and values again.
              if (decodeQueryValues)
              {
                  name.UrlDecode();
                  value.UrlDecode();
                  if (StringUtil2.IsRawUtf8(value.GetText()))
                  {
                      value.SetUtf8FromRaw(value.GetText());
                  }
              }
              AddHeader(name.GetText(), value.GetText());
          }
      }
      // Writes "?" before the first pair and "&" before each later one, each name and value
      // URL-encoded.
      for (int i = 0; i < AdditionalHeaders.Count; i++)
      {
          QueryParam param = (QueryParam)AdditionalHeaders[i];
          url.Append(i > 0 ? '&' : '?');
          url.AppendUrlEncoded(param.GetName());
          url.Append('=');
          url.AppendUrlEncoded(param.GetValue());
      }
  }
  
  /// <summary>
  /// Clears only the one-request flags before the base reset; the stored settings survive until
  /// ResetDefaults.
  /// </summary>
  protected internal override void ResetRequestState()
  {
      skipQueryParams = false;
      omitApiVersion = false;
      skipAuthorization = false;
      decodeQueryValues = false;
      base.ResetRequestState();
  }
  
  public void FireDriveList(string id, string name, string description, int driveType, string ownerName, string webUrl)
  {
      if (eventSink != null)
      {
          eventSink.FireDriveList(id, name, description, driveType, ownerName, webUrl);
      }
  }
  
  public override void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt)
  {
      if (eventSink != null)
      {
          eventSink.FireFragmentComplete(fragmentNumber, fragmentCount, interrupt);
      }
  }
  
  public virtual void FireResourceList(string id, string name, string path, string parentId, int resourceType, string modifiedTime, string createdTime, long size, string hash, bool deleted)
  {
      if (eventSink != null)
      {
          eventSink.FireResourceList(id, name, path, parentId, resourceType, modifiedTime, createdTime, size, hash, deleted);
      }
  }
}
}
