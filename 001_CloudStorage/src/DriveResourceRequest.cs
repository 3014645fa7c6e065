/*
 * Turns a cloud drive REST API into a stateful request object. Callers set properties such as
 * DriveId, RemoteId or RemotePath, then call an operation that builds a resource URL, writes any
 * JSON body through HeaderWriter, sends it with SendTextRequest and reads the answer back from the
 * parsed JSON response. Every send ends in the overridden SendRequestBody, which puts the endpoint
 * in front of the path, merges query parameters, handles the OAuth token and then clears the
 * one-shot URL flags. Listing operations fill the drives and resources lists, raise an event per
 * entry to an owner that implements IResourceEvents, and keep paging links so a repeated call
 * continues from the last page. Uploads either send empty content directly or open an upload
 * session and send the data in one request or in fragments, and copies store a monitor URL that
 * CheckCopyStatus polls.
 */
namespace CloudStorage {
internal class DriveResourceRequest : TreeNodeBase, IResourceEvents, IBlobSettings, IBlobEvents {

  /// <summary>
  /// DriveInfo entries filled by ListDrives and GetDefaultDrive; ChildCount hands out this same
  /// list object.
  /// </summary>
  private ObjectList drives = new ObjectList( );
  /// <summary>
  /// Name/value pairs recorded by Authorize; BuildRequestUrl adds them to every request unless
  /// skipQueryParams is set for that request.
  /// </summary>
  private ObjectList queryParams = new ObjectList( );
  /// <summary>
  /// Chooses where ListDrives looks: 0 for the user's drives, 1 for group drives, 2 for site
  /// drives; SetListDrivesScope keeps it in 0..2.
  /// </summary>
  private int listDrivesScope;
  private bool listSharedResources;
  /// <summary>
  /// -1 means no page size is requested; a value from 1 to 1000 is sent as $top, but only on the
  /// first page of a listing.
  /// </summary>
  private int maxResults;
  private bool renameIfExists;
  /// <summary>
  /// ResourceItem entries from the latest listing or GetItem; UpdateItem and the ResourceClient*
  /// properties look items up here.
  /// </summary>
  private ObjectList resources = new ObjectList( );
  private TextBuffer accessToken = new TextBuffer( );
  /// <summary>
  /// Continuation for FetchDelta: either the marker "latest" or a full link. SetDeltaToken and
  /// SetNextLink keep at most one of this field and nextLink non-empty.
  /// </summary>
  private TextBuffer deltaToken = new TextBuffer( );
  private TextBuffer resourceId = new TextBuffer( );
  private TextBuffer percentComplete = new TextBuffer( );
  private TextBuffer copyStatus = new TextBuffer( );
  private TextBuffer copyStatusUrl = new TextBuffer( );
  private TextBuffer copyToDrive = new TextBuffer( );
  private TextBuffer createLinkScope = new TextBuffer( );
  private TextBuffer driveId = new TextBuffer( );
  /// <summary>
  /// Next-page link for ListDrives; while it is non-empty, ListDrives requests it as an absolute
  /// URL instead of building one.
  /// </summary>
  private TextBuffer itemUrl = new TextBuffer( );
  private TextBuffer endpoint = new TextBuffer( );
  private TextBuffer groupId = new TextBuffer( );
  /// <summary>
  /// Second continuation link for FetchDelta; ListResources tries deltaToken first and this field
  /// only when deltaToken is empty.
  /// </summary>
  private TextBuffer nextLink = new TextBuffer( );
  private TextBuffer relativePath = new TextBuffer( );
  private TextBuffer remoteId = new TextBuffer( );
  private TextBuffer remotePath = new TextBuffer( );
  /// <summary>
  /// Source data for uploads, and also the place where SendRequest and DownloadItem store response
  /// bodies.
  /// </summary>
  private ByteBuffer uploadBuffer = new ByteBuffer( );
  /// <summary>
  /// Next-page link for ListItems (modes 1 and 3 of ListResources); while it is non-empty, the
  /// listing continues from it.
  /// </summary>
  private TextBuffer parentId = new TextBuffer( );
  /// <summary>
  /// Upload session URL taken from CreateUploadSession; uploads, QueryUploadStatus and ResumeUpload
  /// send to it as an absolute URL with no authorization.
  /// </summary>
  private TextBuffer resumeUrl = new TextBuffer( );
  /// <summary>
  /// Next-page link for SearchItems; while it is non-empty, it replaces the query passed to
  /// SearchItems.
  /// </summary>
  private TextBuffer searchLink = new TextBuffer( );
  private TextBuffer siteId = new TextBuffer( );
  private TextBuffer clientCreatedTime = new TextBuffer( );
  private TextBuffer clientModifiedTime = new TextBuffer( );
  private TextBuffer uploadExpDate = new TextBuffer( );
  private TextBuffer userId = new TextBuffer( );
  /// <summary>
  /// Name placed after "/special/" in resource URLs when neither a remote id nor a remote path is
  /// selected.
  /// </summary>
  private TextBuffer specialFolder = new TextBuffer( );
  private OAuthClient2 oauth;
  /// <summary>
  /// Stays null unless the owner implements IResourceEvents, in which case the Fire* methods
  /// forward to it.
  /// </summary>
  private IResourceEvents events = null;
  /// <summary>
  /// The four flags below apply to a single request: BuildRequestUrl and SendRequestBody read them,
  /// and ResetFlags clears them after each send.
  /// </summary>
  private bool decodeQuery;
  private bool omitAuthorization;
  private bool absoluteUrl;
  private bool skipQueryParams;
  /// <summary>
  /// Mode of the last ListResources call, or -1 for none; only a continuation in the same mode may
  /// add to the resources already collected.
  /// </summary>
  private int lastListMode;
  /// <summary>
  /// Recomputed by UpdateConflictBehavior before each request body that carries a conflict
  /// behavior.
  /// </summary>
  private TextBuffer conflictBehavior = new TextBuffer( );

  public DriveResourceRequest(object owner, object context) : base(owner, context) {

    // Event forwarding depends on the owner's type; an owner without IResourceEvents gets no
    // DriveList or ResourceList callbacks.
    if (owner is IResourceEvents) events = (IResourceEvents)owner;

    oauth = new OAuthClient2(null, context, this);
    oauth.ConfigureParams("https://login.microsoftonline.com/common/oauth2/v2.0/authorize", "https://login.microsoftonline.com/common/oauth2/v2.0/token", "");
    // Must run after oauth is assigned, because InitializeState calls oauth.ConfigureParams and
    // would fail on a null client.
    InitializeState();
  }

  /// <summary>
  /// Restores defaults for the constructor and for ResetRequest. userId, specialFolder and
  /// queryParams are not touched here, so they keep their values across a reset.
  /// </summary>
  private void InitializeState() {
    this.decodeQuery = false;
    this.omitAuthorization = false;
    this.absoluteUrl = false;
    this.skipQueryParams = false;
    // -1 never equals a listing mode, so the first ListResources call after a reset always starts
    // a fresh resources list.
    this.lastListMode = -1;
    listDrivesScope = 0;
    listSharedResources = false;
    maxResults = -1;
    renameIfExists = false;
    SetRequestContentType("application/json");
    this.SetResponseMode(1);
    this.deltaToken.Clear();
    conflictBehavior.Clear();
    resourceId.Clear();
    // Progress text starts at "0.0" until CheckCopyStatus reads a value from the server.
    percentComplete.Set("0.0");
    copyStatus.Clear();
    copyStatusUrl.Clear();
    copyToDrive.Clear();
    // Sharing links default to the anonymous scope; SetCreateLinkScope only accepts "anonymous" or
    // "organization".
    createLinkScope.Set("anonymous");
    driveId.Clear();
    drives.Clear();
    itemUrl.Clear();
    endpoint.Set("https://graph.microsoft.com");
    groupId.Clear();
    pendingParams.Clear();
    nextLink.Clear();
    relativePath.Clear();
    remoteId.Clear();
    remotePath.Clear();
    resources.Clear();
    uploadBuffer.Clear();
    parentId.Clear();
    resumeUrl.Clear();
    searchLink.Clear();
    siteId.Clear();
    clientCreatedTime.Clear();
    clientModifiedTime.Clear();
    uploadExpDate.Clear();
    this.accessToken.Clear();
    oauth.ConfigureParams("https://login.microsoftonline.com/common/oauth2/v2.0/authorize", "https://login.microsoftonline.com/common/oauth2/v2.0/token", "");
  }

  /// <summary>
  /// The local copy matters: while it is non-empty, SendRequestBody does not replace the base token
  /// with one from the OAuth client.
  /// </summary>
  public override void SetAccessToken(string token) {
    this.accessToken.Set(token);
    base.SetAccessToken(token);
  }

  public override string GetAccessToken() {
    return this.accessToken.GetText();
  }

  /// <summary>
  /// Returns the stored delta token, which may be "latest" or a continuation link.
  /// </summary>
  public string IsJsonContent() {
    return this.deltaToken.GetText();
  }

  /// <summary>
  /// Setting a non-empty token clears a non-empty next link, so FetchDelta never has two competing
  /// continuations. An empty token leaves nextLink alone.
  /// </summary>
  public void SetDeltaToken(string token) {
    if (GetLength(token) > 0 && GetLength(NodeText()) > 0) {
      SetNextLink("");
    }
    this.deltaToken.Set(token);
  }

  public string GetResourceId() {
    return this.resourceId.GetText();
  }

  public string GetPercentComplete() {
    return this.percentComplete.GetText();
  }

  public string GetCopyStatus() {
    return this.copyStatus.GetText();
  }

  public string GetCreateLinkScope() {
    return this.createLinkScope.GetText();
  }

  /// <summary>
  /// Trims the value and compares it without regard to case, but stores the trimmed text as given,
  /// so " Organization " is stored as "Organization". Any other value throws 202 and leaves the
  /// current scope unchanged.
  /// </summary>
  public void SetCreateLinkScope(string value) {
    TextBuffer scope = new TextBuffer();
    scope.Set(value);
    scope.Trim();
    if (! (scope.EqualsIgnoreCase("anonymous") || scope.EqualsIgnoreCase("organization"))) throw new ServiceException(202, "CreateLinkScope must be set to \"anonymous\" or \"organization\".");
    this.createLinkScope.Set(scope.GetText());
  }

  /// <summary>
  /// Returns the drive id that BuildDriveUrl gives highest priority.
  /// </summary>
  public string ChildNodes() {
    return this.driveId.GetText();
  }

  public void SetDriveId(string value) {
    this.driveId.Set(value);
  }

  /// <summary>
  /// Returns the drives list that ListDrives and GetDefaultDrive fill.
  /// </summary>
  public virtual ObjectList ChildCount() {
    return this.drives;
  }

  public string GetItemUrl() {
    return this.itemUrl.GetText();
  }

  public void SetItemUrl(string value) {
    this.itemUrl.Set(value);
  }

  /// <summary>
  /// Returns the endpoint, already trimmed and without a trailing slash.
  /// </summary>
  public string ResetHeaderWriter() {
    return this.endpoint.GetText();
  }

  /// <summary>
  /// A blank value falls back to the default Graph endpoint. Only one trailing slash is removed, so
  /// a value ending in "//" keeps one slash. BuildRequestUrl then appends "/v1.0".
  /// </summary>
  public void SetEndpoint(string value) {
    this.endpoint.Set(value);
    this.endpoint.Trim();
    if (this.endpoint.Length() == 0) {
      this.endpoint.Set("https://graph.microsoft.com");
    } else if (this.endpoint.EndsWith("/")) {
      this.endpoint.KeepRange(0, this.endpoint.Length() - 1);
    }
  }

  public int GetListDrivesScope() {
    return this.listDrivesScope;
  }

  /// <summary>
  /// Values outside 0..2 throw 202 and leave the previous scope in place.
  /// </summary>
  public void SetListDrivesScope(int scope) {
    if (scope < 0 || scope > 2) throw new ServiceException(202, "ListDrivesScope must be set to 0, 1, or 2.");
    this.listDrivesScope = scope;
  }

  public int GetMaxResults() {
    return this.maxResults;
  }

  /// <summary>
  /// Accepts -1 or 1..1000. For example 0, -5 and 1001 all throw 202.
  /// </summary>
  public void SetMaxResults(int value) {
    if (! (value == -1 || value >= 1) || value > 1000) throw new ServiceException(202, "Valid values for MaxResults are -1 or 1-1000 (inclusive).");
    this.maxResults = value;
  }

  public string NodeText() {
    return this.nextLink.GetText();
  }

  /// <summary>
  /// The mirror of SetDeltaToken: a non-empty link clears a non-empty delta token, so only one of
  /// the two continuations survives.
  /// </summary>
  public void SetNextLink(string link) {
    if (GetLength(link) > 0 && GetLength(IsJsonContent()) > 0) {
      SetDeltaToken("");
    }
    this.nextLink.Set(link);
  }

  /// <summary>
  /// Returns the queryParams list of caller-supplied parameters.
  /// </summary>
  public ObjectList ResetContentWriter() {
    return this.queryParams;
  }

  public string GetRange() {
    return base.byteRange.GetText();
  }

  /// <summary>
  /// Stores the byte range text in base.byteRange; a non-empty range makes DownloadItem send a
  /// Range header.
  /// </summary>
  public void PathExists(string range) {
    base.byteRange.Set(range);
  }

  public string GetRemoteId() {
    return this.remoteId.GetText();
  }

  public void SetRemoteId(string value) {
    this.remoteId.Set(value);
  }

  public string GetRemotePath() {
    return this.remotePath.GetText();
  }

  public void SetRemotePath(string value) {
    this.remotePath.Set(value);
  }

  public bool IsRenameIfExists() {
    return this.renameIfExists;
  }

  public void SetRenameIfExists(bool value) {
    this.renameIfExists = value;
  }

  public byte[] GetUploadBuffer() {
    return this.uploadBuffer.ToArray();
  }

  public void SetUploadBuffer(byte[] data) {
    this.uploadBuffer.Set(data);
  }

  public string GetParentId() {
    return this.parentId.GetText();
  }

  public void SetParentId(string value) {
    this.parentId.Set(value);
  }

  public virtual ObjectList GetResourceList() {
    return this.resources;
  }

  public string GetResumeUrl() {
    return this.resumeUrl.GetText();
  }

  public void SetResumeUrl(string value) {
    this.resumeUrl.Set(value);
  }

  public string GetSearchLink() {
    return this.searchLink.GetText();
  }

  public void SetSearchLink(string value) {
    this.searchLink.Set(value);
  }

  public ClientProfile GetAuthInfo() {
    return oauth.GetParameters();
  }

  /// <summary>
  /// The base reset runs first, then this class's own fields return to their defaults.
  /// </summary>
  public override void ResetRequest() {
    base.ResetRequest();
    InitializeState();
  }

  /// <summary>
  /// One dispatcher for named properties. A get returns the value; a set updates the field and
  /// falls through to the final empty return. Some gets (SubSites, UsersGroups) send network
  /// requests. Names not handled here go to the OAuth client when it claims them, otherwise to the
  /// base class.
  /// </summary>
  protected internal override string GetOrSetProperty(ConfigLine setting) {

    if (setting.Is("ClientCreatedTime")) {
      if (setting.IsGet()) return this.clientCreatedTime.GetText();
      this.clientCreatedTime.Set(setting.GetValue());
    } else if (setting.Is("ClientModifiedTime")) {
      if (setting.IsGet()) return this.clientModifiedTime.GetText();
      this.clientModifiedTime.Set(setting.GetValue());
    } else if (setting.Is("CopyStatusUrl")) {
      if (setting.IsGet()) return this.copyStatusUrl.GetText();
      this.copyStatusUrl.Set(setting.GetValue());
    } else if (setting.Is("CopyToDrive")) {
      if (setting.IsGet()) return this.copyToDrive.GetText();
      this.copyToDrive.Set(setting.GetValue());
    } else if (setting.Is("CreateLinkScope")) {
      if (setting.IsGet()) return GetCreateLinkScope();
      SetCreateLinkScope(setting.GetValue());
    } else if (setting.Is("Endpoint")) {
      if (setting.IsGet()) return ResetHeaderWriter();
      SetEndpoint(setting.GetValue());
    } else if (setting.Is("GroupId")) {
      if (setting.IsGet()) return this.groupId.GetText();
      this.groupId.Set(setting.GetValue());
    } else if (setting.Is("ListDrivesScope")) {
      if (setting.IsGet()) return GetListDrivesScope().ToString() ?? "";
      SetListDrivesScope(setting.IntValue());
    } else if (setting.Is("ListSharedResources")) {
      if (setting.IsGet()) return this.listSharedResources ? "True" : "False";
      this.listSharedResources = setting.BoolValue();
    } else if (setting.Is("MaxResults")) {
      if (setting.IsGet()) return GetMaxResults().ToString() ?? "";
      SetMaxResults(setting.IntValue());
    } else if (setting.Is("RelativePath")) {
      if (setting.IsGet()) return this.relativePath.GetText();
      this.relativePath.Set(setting.GetValue());
    } else if (setting.Is("RenameIfExists")) {
      if (setting.IsGet()) return IsRenameIfExists() ? "True" : "False";
      SetRenameIfExists(setting.BoolValue());
    } else if (setting.Is("ResourceClientCreatedTime") && setting.IsGet()) {
      {
        // The index must fall within the current resources list; with 3 resources, index 3 or -1
        // throws 605.
        int index = setting.getIndex();
        if (index < 0 || ! (index < GetResourceCount())) throw new ServiceException(605, "Invalid index.");
        return GetResourceAt(index).FileSystemCreated();
      }
    } else if (setting.Is("ResourceClientModifiedTime") && setting.IsGet()) {
      {
        int index = setting.getIndex();
        if (index < 0 || ! (index < GetResourceCount())) throw new ServiceException(605, "Invalid index.");
        return GetResourceAt(index).FileSystemModified();
      }
    } else if (setting.Is("SiteId")) {
      if (setting.IsGet()) return this.siteId.GetText();
      this.siteId.Set(setting.GetValue());
    } else if (setting.Is("SubSites") && setting.IsGet()) {
      {
        // Reading SubSites sends requests on every get; the ids are fetched again each time rather
        // than cached.
        TextBuffer subSites = new TextBuffer();
        ListSubSites(subSites);
        return subSites.GetText();
      }
    } else if (setting.Is("UploadExpDate")) {
      if (setting.IsGet()) return this.uploadExpDate.GetText();
      this.uploadExpDate.Set(setting.GetValue());
    } else if (setting.Is("UsersGroups") && setting.IsGet()) {
      {
        // Reading UsersGroups also sends requests and collects group ids for the current user or
        // for userId.
        TextBuffer groups = new TextBuffer();
        ListUserGroups(groups);
        return groups.GetText();
      }
    } else if (setting.Is("Range")) {
      if (setting.IsGet()) return base.byteRange.GetText();
      base.byteRange.Set(setting.GetValue());
    } else if (setting.Is("UserId")) {
      if (setting.IsGet()) return this.userId.GetText();
      this.userId.Set(setting.GetValue());
    } else if (setting.Is("SpecialFolders")) {
      if (setting.IsGet()) return this.specialFolder.GetText();
      this.specialFolder.Set(setting.GetValue());
    } else if (oauth != null && oauth.IsUnknownProperty(setting)) {
      return oauth.ProcessSetting(setting);
    } else if (setting.Is("LogLevel")) {
      if (setting.IsGet()) return base.GetOrSetProperty(setting);
      oauth.ProcessSetting(setting);
      return base.GetOrSetProperty(setting);
    } else return base.GetOrSetProperty(setting);
    return "";
  }

  /// <summary>
  /// Sends method code 6 to the session URL without authorization, then clears resumeUrl, the
  /// expiry and transferOffset, so the next upload opens a new session from byte 0.
  /// </summary>
  public void ResumeUpload() {
    RequireValue(resumeUrl.GetText(), "ResumeURL must be set before calling this method.");
    absoluteUrl = omitAuthorization = decodeQuery = true;
    SendTextRequest(resumeUrl.GetText(), 6, "", false);
    resumeUrl.Clear();
    uploadExpDate.Clear();
    transferOffset = 0L;
  }

  /// <summary>
  /// Records a query parameter that BuildRequestUrl adds to every later request that does not skip
  /// query parameters.
  /// </summary>
  public void Authorize(string name, string value) {
    SetNameValue(queryParams, name, value, false);
  }

  /// <summary>
  /// Forces a token fetch and hands the token to the base class only; the local accessToken field,
  /// used by GetAccessToken, is left unchanged.
  /// </summary>
  public void RefreshAccessToken() {
    oauth.FetchAccessToken(true);
    base.SetAccessToken(oauth.GetAccessToken());
  }

  /// <summary>
  /// Both an empty or null newName and an empty or null targetParentId throw 604; either one alone
  /// is enough to start the copy.
  /// </summary>
  public void CopyItem(string targetParentId, string newName) {
    EnsureResourceSelected();
    if ((newName == null || GetLength(newName) == 0) && (targetParentId == null || GetLength(targetParentId) == 0)) throw new ServiceException(604, "At least one of NewName or ParentId must be specified when calling this method.");
    MoveOrCopy(targetParentId, newName, true);
  }

  /// <summary>
  /// Posts a new folder under the selected item, or under the drive root or special folder when
  /// nothing is selected. The body's conflict behavior is "rename" or "fail" from renameIfExists
  /// alone; the "replace" option is not used here. The new folder's id is read from the response.
  /// </summary>
  public string CreateFolder(string folderName) {
    RequireValue(folderName, "FolderName must be specified when calling this method.");
    TextBuffer url = new TextBuffer();
    BuildSelectedItemUrl("children", "", url);
    UpdateConflictBehavior();
    base.ResetHeaderWriter();
    HeaderWriter.BeginObject();
    HeaderWriter.WriteProperty("@microsoft.graph.conflictBehavior", renameIfExists ? "rename" : "fail", 2);
    HeaderWriter.WriteProperty("name", folderName, 2);
    // The fileSystemInfo object is written only when at least one client timestamp is set.
    if (clientCreatedTime.Length() > 0 || clientModifiedTime.Length() > 0) {
      HeaderWriter.SetNextName("fileSystemInfo");
      HeaderWriter.BeginObject();
      WriteStringField("createdDateTime", clientCreatedTime.GetText(), 2);
      WriteStringField("lastModifiedDateTime", clientModifiedTime.GetText(), 2);
      HeaderWriter.EndObject();
    }
    HeaderWriter.WriteProperty("folder", "{}", 0);
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
    SetPath("/json/id");
    return base.NodeText();
  }

  /// <summary>
  /// Posts a createLink request for the selected item, with a view or edit type and the configured
  /// scope, and returns the link's webUrl from the response.
  /// </summary>
  public string CreateSharingLink(bool viewOnly) {
    EnsureResourceSelected();
    TextBuffer url = new TextBuffer();
    BuildSelectedItemUrl("createLink", "", url);
    base.ResetHeaderWriter();
    HeaderWriter.BeginObject();
    HeaderWriter.WriteProperty("type", viewOnly ? "view" : "edit", 2);
    HeaderWriter.WriteProperty("scope", createLinkScope.GetText(), 2);
    HeaderWriter.EndObject();
    SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
    SetPath("/json/link/webUrl");
    return base.NodeText();
  }

  public void DeleteItem() {
    EnsureResourceSelected();
    TextBuffer url = new TextBuffer();
    BuildSelectedItemUrl("", "", url);
    SendTextRequest(url.GetText(), 6, "");
  }

  /// <summary>
  /// Fetches the item's metadata first to learn its type and size, then downloads. This costs two
  /// requests, and the size from the first one is passed to DownloadItem.
  /// </summary>
  public void DownloadContent() {
    EnsureResourceSelected();
    ResourceItem item = new ResourceItem();
    FetchResource(GetRemoteId(), GetRemotePath(), relativePath.GetText(), item);
    // Only files can be downloaded. ItemType() is the folder flag set by ReadResource, where 0 means the
    // item has a "/file" facet.
    if (item.ItemType() != 0) throw new ServiceException(607, "The currently selected resource is a folder and cannot be downloaded.");
    DownloadItem(item.Size());
  }

  public void FetchLatestDelta() {
    // "latest" is a marker that ListResources turns into a token=latest parameter on the delta
    // URL.
    SetDeltaToken("latest");
    FetchDelta();
  }

  /// <summary>
  /// Replaces the drives list with the single drive that BuildDriveUrl points at, and raises one
  /// DriveList event for it.
  /// </summary>
  public void GetDefaultDrive() {
    TextBuffer url = new TextBuffer();
    DriveInfo drive = new DriveInfo();
    BuildDriveUrl(url);
    SendTextRequest(url.GetText(), 1, "");
    this.ReadDrive("/json", drive);
    ClearDrives();
    AddDrive(drive);
    OnDriveList(drive.Id(), drive.Name(), drive.Description(), drive.DriveType(), drive.OwnerId(), drive.OwnerName());
  }

  /// <summary>
  /// Replaces the resources list with the selected item alone and raises one ResourceList event for
  /// it.
  /// </summary>
  public void GetItem() {
    EnsureResourceSelected();
    ResourceItem item = new ResourceItem();
    FetchResource(GetRemoteId(), GetRemotePath(), relativePath.GetText(), item);
    ClearResources();
    AddResource(item);
    FireResourceList(item.Id(), item.Name(), item.Path(), item.Description(), item.ItemType(), item.Created(), item.Modified(), item.Size(), item.ETag(), item.Deleted());
  }

  public void FetchDelta() {
    ListResources(0, "");
  }

  /// <summary>
  /// On the first call the URL comes from listDrivesScope, with an optional group, site or user.
  /// Later pages come from itemUrl as absolute links that carry their own query. A caller repeats
  /// the call until GetItemUrl returns empty.
  /// </summary>
  public void ListDrives() {
    TextBuffer url = new TextBuffer();
    if (itemUrl.Length() > 0) {
      absoluteUrl = skipQueryParams = true;
      url.Set(itemUrl.GetText());
    } else {
      switch (listDrivesScope) {
        case 1:
        if (groupId.Length() > 0) {
          url.Set("/groups/");
          url.AppendUrlEncoded(groupId.GetText());
          url.Append("/drives");
        } else url.Set("/drives");
        break;
        case 2:
        if (siteId.Length() > 0) {
          url.Set("/sites/");
          url.AppendUrlEncoded(siteId.GetText());
          url.Append("/drives");
        } else url.Set("/sites/root/drives");
        break;
        default:
        if (userId.Length() > 0) url.Format("/users/%s/drives", userId.GetText());
        else url.Set("/me/drives");
        break;
      }
      // $top is added only when a fresh URL is built; next links already contain the server's
      // paging parameters.
      if (maxResults > 0) AddParamInt("$top", maxResults);
    }
    SendTextRequest(url.GetText(), 1, "");
    // Earlier drives are kept only when AccumulatePages is set and this call continued from
    // itemUrl; a fresh listing always starts empty.
    if (! (this.AccumulatePages && itemUrl.Length() > 0)) ClearDrives();
    ParseDrives();
    // Stores the next-page link, or clears it on the last page, which ends the paging loop for
    // callers.
    this.SetItemUrl(base.PathExists("/json/@odata.nextLink") ? base.NodeText() : "");
  }

  public void ListItems() {
    // Mode 3 lists items shared with the user; mode 1 lists the children of the selected item or
    // the root.
    ListResources(listSharedResources ? 3 : 1, "");
  }

  public void MoveItem(string targetParentId) {
    EnsureResourceSelected();
    // MoveItem needs a target parent; the new name is always empty, so the item keeps its name.
    RequireValue(targetParentId, "ParentId must be specified when calling this method.", true);
    MoveOrCopy(targetParentId, "", false);
  }

  /// <summary>
  /// Polls the monitor URL without authorization and with query decoding. For example a response
  /// with status "inProgress" and percentageComplete 42.5 gives "inProgress" and "42.5". A
  /// resourceId in the response forces "completed", and "completed" forces "100.0".
  /// </summary>
  public void CheckCopyStatus() {
    RequireValue(this.copyStatusUrl.GetText(), "CopyStatusURL must be set before calling this method.");
    absoluteUrl = omitAuthorization = decodeQuery = true;
    SendTextRequest(this.copyStatusUrl.GetText(), 1, "");
    // Two property spellings are tried in turn, and "0.0" is used when neither is present.
    if (! TryGetValue("/json/percentageComplete", this.percentComplete) && ! TryGetValue("/json/percentComplete", this.percentComplete)) this.percentComplete.Set("0.0");
    if (! TryGetValue("/json/status", this.copyStatus)) this.copyStatus.Clear();
    if (! TryGetValue("/json/resourceId", this.resourceId)) this.resourceId.Clear();
    if (this.resourceId.Length() > 0) this.copyStatus.Set("completed");
    if (this.copyStatus.EqualsIgnoreCase("completed")) this.percentComplete.Set("100.0");
  }

  /// <summary>
  /// Asks the session URL which bytes the server still expects; ParseUploadStatus sets
  /// transferOffset and uploadExpDate from the answer.
  /// </summary>
  public void QueryUploadStatus() {
    RequireValue(resumeUrl.GetText(), "ResumeURL must be set before calling this method.");
    absoluteUrl = omitAuthorization = decodeQuery = true;
    SendTextRequest(resumeUrl.GetText(), 1, "");
    ParseUploadStatus();
  }

  /// <summary>
  /// Mode 2 searches below the selected item, or continues from searchLink when one is stored.
  /// </summary>
  public void SearchItems(string query) {
    ListResources(2, query);
  }

  /// <summary>
  /// Sends an arbitrary request. The method must map to one of six method codes, otherwise it
  /// throws 202. A path that starts with the endpoint is sent as an absolute URL with query
  /// decoding. Any other path gets a leading slash if it lacks one, so "me/drive" becomes
  /// "/me/drive" before the endpoint and "/v1.0" are put in front.
  /// </summary>
  public void SendRequest(string method, string path, string body) {
    switch (GetMethodCode(method, 1)) {
      case 1:
      case 3:
      case 2:
      case 5:
      case 7:
      case 6:
      break;
      default:
      throw new ServiceException(202, "HttpMethod must be GET, HEAD, POST, PUT, PATCH, or DELETE.");
    }
    if (GetLength(path) == 0) throw new ServiceException(202, "RequestPath must not be empty.");
    TextBuffer url = new TextBuffer();
    // A path shorter than the endpoint can never match, so the length is checked before the prefix
    // is compared.
    if (GetLength(path) >= this.endpoint.Length() && CompareLeading(this.endpoint.GetText(), path, this.endpoint.Length()) == 0) {
      url.Set(path);
      absoluteUrl = decodeQuery = true;
    } else {
      if (! (path[0] == '/')) {
        url.Append('/');
      }
      url.Append(path);
    }

    PrepareRequest(false, -1L, false);
    SendTextRequest(url.GetText(), GetMethodCode(method, 1), body, false);
    // The raw response body goes into uploadBuffer; JSON responses are also read as text and
    // passed to OnResponseText.
    this.StoreResponseBody(this.uploadBuffer, false);
    if (base.IsJsonContent()) {
      TextBuffer text = new TextBuffer();
      ReadBodyText(text);
      OnResponseText(text);
    }
  }

  /// <summary>
  /// The item must already be in the resources list from an earlier listing or GetItem, matched by
  /// RemoteId or RemotePath; the caller edits that item's fields before calling. Metadata is
  /// patched first, and for files the content is then uploaded when upload data is present.
  /// </summary>
  public void UpdateItem() {
    EnsureResourceSelected();
    ResourceItem item = FindResource(this.remoteId.GetText(), this.remotePath.GetText());
    if (item == null) {
      TextBuffer message = new TextBuffer();
      message.Set("Could not find an item in the Resource");
      message.Append("s collection property");
      // Builds the message "Could not find an item in the Resources collection property with the
      // specified resource id." ("path" replaces "id" when no RemoteId is set).
      message.AppendFormat(" with the specified resource %s.", this.remoteId.Length() > 0 ? "id" : "path");
      throw new ServiceException(604, message.GetText());
    }

    UpdateResourceMetadata(item);
    // Folders stop after the metadata update because they have no content to upload.
    if (item.ItemType() != 0) return;
    ResourceItem updated = new ResourceItem();
    // Reads the PATCH response so the upload uses the item's current path and eTag after the
    // update.
    ReadResource("/json", updated);
    UploadResource(updated, false);
  }

  /// <summary>
  /// Uploads the data as a new child named fileName under the selected item, or under the root when
  /// nothing is selected, and returns the id from the final response.
  /// </summary>
  public string UploadFile(string fileName) {
    RequireValue(fileName, "FileName must be specified when calling this method.");
    ResourceItem item = new ResourceItem();
    item.SetName(fileName);
    UploadResource(item, true);
    SetPath("/json/id");
    return base.NodeText();
  }

  /// <summary>
  /// The list hooks below are virtual so a subclass can change how drives and resources are stored;
  /// every parse and lookup in this class goes through them.
  /// </summary>
  protected internal virtual void AddDrive(DriveInfo drive) {
    this.drives.Add(drive);
  }

  protected internal virtual void ClearDrives() {
    this.drives.Clear();
  }

  protected internal virtual void AddResource(ResourceItem item) {
    this.resources.Add(item);
  }

  protected internal virtual void ClearResources() {
    this.resources.Clear();
  }

  protected internal virtual int GetResourceCount() {
    return this.resources.Count;
  }

  protected internal virtual ResourceItem GetResourceAt(int index) {
    return (ResourceItem)this.resources[index];
  }

  protected internal virtual void OnDriveList(string id, string name, string description, int driveType, string ownerId, string ownerName) {
    FireDriveList(id, name, description, driveType, ownerId, ownerName);
  }

  /// <summary>
  /// Adds a relative path in the service's path-addressing form. Backslashes become slashes, one
  /// ':' is added if the URL has none yet, and exactly one slash joins the two parts. Example:
  /// "/me/drive/root" with "Docs\a.txt" becomes "/me/drive/root:/" followed by the URL-encoded
  /// "Docs/a.txt".
  /// </summary>
  private void AppendRelativePath(string path, TextBuffer url) {
    if (GetLength(path) == 0) return;
    TextBuffer normalized = new TextBuffer();
    normalized.Set(path);
    normalized.Trim();
    // Double backslashes are replaced first so that a doubled separator turns into one slash
    // rather than two.
    normalized.Replace("\\\\", "/");
    normalized.Replace("\\", "/");
    if (! url.Contains(":")) {
      url.Append(':');
    }
    if (url.EndsWith("/") && normalized.StartsWith("/")) {
      normalized.RemoveStart(1);
    } else if (! (url.EndsWith("/") || normalized.StartsWith("/"))) {
      url.Append('/');
    }

    url.AppendUrlEncoded(normalized.GetText());
  }

  /// <summary>
  /// Precedence is driveId, then groupId, then siteId, then userId, and "/me/drive" when none is
  /// set. Only the first non-empty one counts.
  /// </summary>
  private void BuildDriveUrl(TextBuffer url) {
    if (this.driveId.Length() > 0) {
      url.Set("/drives/");
      url.AppendUrlEncoded(this.driveId.GetText());
    } else if (this.groupId.Length() > 0) {
      url.Set("/groups/");
      url.AppendUrlEncoded(this.groupId.GetText());
      url.Append("/drive");
    } else if (siteId.Length() > 0) {
      url.Set("/sites/");
      url.AppendUrlEncoded(siteId.GetText());
      url.Append("/drive");
    } else {
      if (this.userId.Length() > 0) url.Format("/users/%s/drive", this.userId.GetText());
      else url.Set("/me/drive");
    }
  }

  private void BuildSelectedItemUrl(string action, string childPath, TextBuffer url) {
    BuildResourceUrl(action, GetRemoteId(), GetRemotePath(), this.relativePath.GetText(), childPath, url);
  }

  private void BuildItemUrl(string action, string id, string path, TextBuffer url) {
    BuildResourceUrl(action, id, path, "", "", url);
  }

  /// <summary>
  /// The item is addressed by id (with any relative path after it), else by path from the root,
  /// else by special folder, else as the root. The action is appended last. Example: path "Docs"
  /// with action "children" gives ".../root:/Docs:/children". Id "X" with action "content" gives
  /// ".../items/X/content".
  /// </summary>
  private void BuildResourceUrl(string action, string id, string path, string relative, string childPath, TextBuffer url) {
    BuildDriveUrl(url);
    if (GetLength(id) > 0) {
      url.Append("/items/");
      url.AppendUrlEncoded(id);
      AppendRelativePath(relative, url);
    } else if (GetLength(path) > 0) {
      url.Append("/root");
      AppendRelativePath(path, url);
    } else if (this.specialFolder.Length() > 0) {
      url.AppendFormat("/special/%s", this.specialFolder.GetText());
      AppendRelativePath(path, url);
    } else {
      url.Append("/root");
    }

    // The child path, such as a new file's name, is added after the item part and before the
    // action, so an upload goes to ".../root:/Docs/new.txt:/createUploadSession".
    AppendRelativePath(childPath, url);
    if (GetLength(action) > 0) {
      // In path form the action must come after a closing ':'; a trailing slash is removed first
      // so the result reads ":/action" and not "/:/action".
      if (url.Contains(":")) {
        if (url.EndsWith("/")) {
          url.KeepRange(0, url.Length() - 1);
        }
        url.Append(':');
      }
      if (! url.EndsWith("/")) {
        url.Append('/');
      }
      url.Append(action);
    }
  }

  /// <summary>
  /// A copy posts to the item's copy action with "Prefer: respond-async" added to the existing
  /// headers, and the response must carry a Location monitor URL. A move patches the item itself
  /// with method code 7 and an empty header set. Both restore the caller's headers in a finally
  /// block, even on failure.
  /// </summary>
  private void MoveOrCopy(string targetParentId, string newName, bool copy) {
    TextBuffer url = new TextBuffer();
    TextBuffer headers = new TextBuffer();
    TextBuffer savedHeaders = new TextBuffer();
    savedHeaders.Set(GetOtherHeaders());
    if (copy) {
      headers.Set(GetOtherHeaders());
      if (headers.Length() > 0 && ! headers.EndsWith("\r\n")) {
        headers.Append("\r\n");
      }

      headers.Append("Prefer: respond-async\r\n");
    }

    BuildSelectedItemUrl(copy ? "copy" : "", "", url);
    UpdateConflictBehavior();
    base.ResetHeaderWriter();
    HeaderWriter.BeginObject();
    HeaderWriter.WriteProperty("@microsoft.graph.conflictBehavior", this.conflictBehavior.GetText(), 2);
    if (copy) {
      WriteStringField("name", newName, 2);
    }
    if (GetLength(targetParentId) > 0) {
      TextBuffer savedDriveId = new TextBuffer();
      TextBuffer parentRef = new TextBuffer();
      parentRef.Set(targetParentId);
      HeaderWriter.SetNextName("parentReference");
      HeaderWriter.BeginObject();
      // For a copy to another drive, driveId is swapped for the target drive so ResolveRootId
      // looks up that drive's root; the finally block puts the original drive id back.
      if (copy && this.copyToDrive.Length() > 0) {
        HeaderWriter.WriteProperty("driveId", this.copyToDrive.GetText(), 2);
        savedDriveId.Set(driveId.GetText());
        driveId.Set(this.copyToDrive.GetText());
      }

      try {
        // ResolveRootId replaces the literal "root" with the real root id through an extra
        // request; any other id passes through unchanged.
        ResolveRootId(parentRef);
      } finally {
        if (copy && this.copyToDrive.Length() > 0) driveId.Set(savedDriveId.GetText());
      }

      HeaderWriter.WriteProperty("id", parentRef.GetText(), 2);
      HeaderWriter.EndObject();
    }

    HeaderWriter.EndObject();
    try {
      SetOtherHeaders(headers.GetText());
      SendTextRequest(url.GetText(), copy ? 2 : 7, HeaderWriter.GetOutput());
    } finally {
      SetOtherHeaders(savedHeaders.GetText());
    }

    if (copy) {
      this.copyStatusUrl.Set(GetResponseHeader("Location"));
      // Without a Location header there is nothing for CheckCopyStatus to poll, so the copy fails
      // with 600.
      if (this.copyStatusUrl.Length() == 0) throw new ServiceException(600, "Server did not return copy status monitor URL.");
    }
  }

  /// <summary>
  /// Sends the content request in download mode. A Range header is added when a transfer is
  /// resuming (transferOffset &gt; 0) or the caller set a byte range, and FormatRangeHeader builds
  /// its value. The headers are restored and EndDownload runs even if the request throws, and only
  /// then is the body stored in uploadBuffer.
  /// </summary>
  private void DownloadItem(long size) {
    TextBuffer url = new TextBuffer();
    TextBuffer headers = new TextBuffer();
    TextBuffer savedHeaders = new TextBuffer();
    TextBuffer range = new TextBuffer();
    savedHeaders.Set(GetOtherHeaders());
    try {
      BuildSelectedItemUrl("content", "", url);
      SetDownloadMode(true);
      if (transferOffset > 0L || base.byteRange.Length() > 0) {
        headers.Set(GetOtherHeaders());
        if (headers.Length() > 0 && ! headers.EndsWith("\r\n")) {
          headers.Append("\r\n");
        }

        FormatRangeHeader(range);
        headers.Append("Range: ");
        headers.Append(range.GetText());
        headers.Append("\r\n");
        SetOtherHeaders(headers.GetText());
      }

      PrepareDownload(true, size);
      SendTextRequest(url.GetText(), 1, "", false);
    } finally {
      SetOtherHeaders(savedHeaders.GetText());
      this.EndDownload();
    }

    StoreResponseBody(this.uploadBuffer, true);
  }

  /// <summary>
  /// "normal" gives 0, "nearing" 1 and "critical" 2; any other state maps to 3.
  /// </summary>
  private int ParseQuotaState(string state) {
    if (Compare(state, "normal") == 0) return 0;
    else if (Compare(state, "nearing") == 0) return 1;
    else if (Compare(state, "critical") == 0) return 2;
    else return 3;
  }

  /// <summary>
  /// "personal" gives 0 and "business" 1; any other type maps to 2.
  /// </summary>
  private int ParseDriveType(string type) {
    if (Compare(type, "personal") == 0) return 0;
    else if (Compare(type, "business") == 0) return 1;
    else return 2;
  }

  /// <summary>
  /// Returns the first item that matches either way: by id when an id is given, or by path. A path
  /// match is accepted even when an id was given, and an empty path matches items whose path was
  /// read as empty.
  /// </summary>
  private ResourceItem FindResource(string id, string path) {
    bool hasId = GetLength(id) > 0;
    int count = GetResourceCount();
    for (int i = 0; i < count; i++) {
      ResourceItem item = GetResourceAt(i);
      if (hasId && Compare(id, item.Id()) == 0) return item;
      if (Compare(path, item.Path()) == 0) return item;
    }

    return null;
  }

  /// <summary>
  /// Builds the item URL from the given id, path and relative path, sends a GET, and reads the
  /// response root into item.
  /// </summary>
  protected internal void FetchResource(string id, string path, string relative, ResourceItem item) {
    TextBuffer url = new TextBuffer();
    BuildResourceUrl("", id, path, relative, "", url);
    SendTextRequest(url.GetText(), 1, "");
    ReadResource("/json", item);
  }

  private void ListSubSites(TextBuffer result) {
    TextBuffer url = new TextBuffer();
    StringList ids = new StringList();
    url.Set("/sites");
    if (siteId.Length() > 0) url.AppendFormat("/%s/sites", siteId.GetText());
    else AddParam("search", "");
    AddParam("$select", "id");
    SendTextRequest(url.GetText(), 1, "");
    SetPath("/json/value");
    int count = base.ChildCount();
    while (count > 0) {
      for (int i = 1; i <= count; i++) {
        // JSON array positions are 1-based here, so a page of 3 entries is read at [1] to [3].
        AppendIndexed("/json/value", i, "/id");
        ids.Add(base.NodeText());
      }

      // TryGetValue writes the next link into url; the following request sends it unchanged as an
      // absolute link.
      if (TryGetValue("/json/@odata.nextLink", url)) {
        absoluteUrl = skipQueryParams = true;
        SendTextRequest(url.GetText(), 1, "");
        count = base.ChildCount();
      } else count = 0;
    }

    T(ids, ";", result);
  }

  private void ListUserGroups(TextBuffer result) {
    TextBuffer url = new TextBuffer();
    StringList ids = new StringList();
    if (userId.Length() > 0) url.Format("/users/%s/memberOf", userId.GetText());
    else url.Set("/me/memberOf");
    AddParam("$select", "id");
    SendTextRequest(url.GetText(), 1, "");
    SetPath("/json/value");
    int count = base.ChildCount();
    while (count > 0) {
      for (int i = 1; i <= count; i++) {
        AppendIndexed("/json/value", i, "/@odata.type");
        if (Compare("#microsoft.graph.group", base.NodeText()) == 0) {
          AppendIndexed("/json/value", i, "/id");
          ids.Add(base.NodeText());
        }
      }

      if (TryGetValue("/json/@odata.nextLink", url)) {
        absoluteUrl = skipQueryParams = true;
        SendTextRequest(url.GetText(), 1, "");
        count = base.ChildCount();
      } else count = 0;
    }

    T(ids, ";", result);
  }

  /// <summary>
  /// Shared listing engine. Mode 0 is delta, 1 is children, 2 is search and 3 is items shared with
  /// the user. isNextLink marks a URL taken from a stored continuation link, which is sent as is; a
  /// freshly built URL is sent relative to the endpoint with $top and the configured parameters
  /// added.
  /// </summary>
  private void ListResources(int mode, string query) {
    TextBuffer url = new TextBuffer();
    bool isNextLink = true;
    switch (mode) {
      case 0:
      // The "latest" marker becomes a token parameter on a freshly built delta URL, and it is
      // cleared so it is not mistaken for a link. A stored nextLink still takes priority over
      // building the URL.
      if (deltaToken.EqualsText("latest")) {
        AddParam("token", "latest");
        this.deltaToken.Clear();
      }
      if (this.deltaToken.Length() > 0) {
        url.Set(this.deltaToken.GetText());
      } else if (this.nextLink.Length() > 0) {
        url.Set(this.nextLink.GetText());
      } else {
        BuildItemUrl("delta", "", "", url);
        isNextLink = false;
      }
      break;
      case 1:
      if (this.parentId.Length() > 0) {
        url.Set(this.parentId.GetText());
      } else {
        BuildSelectedItemUrl("children", "", url);
        isNextLink = false;
      }
      break;
      case 3:
      if (this.parentId.Length() > 0) {
        url.Set(this.parentId.GetText());
      } else {
        if (this.userId.Length() > 0) url.Format("/users/%s/drive/sharedWithMe", this.userId.GetText());
        else url.Set("/me/drive/sharedWithMe");
        isNextLink = false;
      }
      break;
      case 2:
      if (this.searchLink.Length() > 0) {
        url.Set(this.searchLink.GetText());
      } else {
        BuildSelectedItemUrl("search", "", url);
        url.Append("(q='");
        // The query is URL-encoded inside the quotes, so "report" gives ".../search(q='report')".
        url.AppendUrlEncoded(query);
        url.Append("')");
        isNextLink = false;
      }
      break;
    }

    if (! isNextLink && maxResults > 0) AddParamInt("$top", maxResults);
    absoluteUrl = skipQueryParams = isNextLink;
    SendTextRequest(url.GetText(), 1, "");
    // The resources list is kept only for a continuation link in the same mode with
    // AccumulatePages set. Example: calling ListItems twice adds page two to page one, but a
    // search after a listing starts fresh.
    if (! (this.AccumulatePages && lastListMode == mode) || ! isNextLink) ClearResources();
    ParseResources();
    switch (mode) {
      case 0:
      // The response's nextLink goes to deltaToken and its deltaLink to nextLink. Because each
      // setter clears the other, deltaToken holds the next page while pages remain, and on the
      // last page nextLink holds the delta link for later changes.
      SetDeltaToken(base.PathExists("/json/@odata.nextLink") ? base.NodeText() : "");
      SetNextLink(base.PathExists("/json/@odata.deltaLink") ? base.NodeText() : "");
      break;
      case 1:
      case 3:
      SetParentId(base.PathExists("/json/@odata.nextLink") ? base.NodeText() : "");
      break;
      case 2:
      SetSearchLink(base.PathExists("/json/@odata.nextLink") ? base.NodeText() : "");
      break;
    }

    // Recorded after parsing, so the next call can tell whether it continues this same listing.
    lastListMode = mode;
  }

  /// <summary>
  /// Reads every entry of the current response's value array into a new DriveInfo, adds it, and
  /// raises a DriveList event for each one in order.
  /// </summary>
  private void ParseDrives() {
    TextBuffer path = new TextBuffer();
    SetPath("/json/value");
    for (int count = base.ChildCount(), i = 1; i <= count; i++) {
      DriveInfo drive = new DriveInfo();
      path.Format("/json/value/[%d]", i);
      ReadDrive(path.GetText(), drive);
      AddDrive(drive);
      OnDriveList(drive.Id(), drive.Name(), drive.Description(), drive.DriveType(), drive.OwnerId(), drive.OwnerName());
    }
  }

  /// <summary>
  /// Only properties present in the JSON are set; missing ones keep the DriveInfo defaults. Group
  /// owner fields are read after user owner fields, so a group owner wins when both are present.
  /// </summary>
  private void ReadDrive(string path, DriveInfo drive) {
    if (PathExistsWithSuffix(path, "/quota/deleted")) drive.SetDeleted(ReadLong());
    if (PathExistsWithSuffix(path, "/description")) drive.SetDescription(base.NodeText());
    if (PathExistsWithSuffix(path, "/id")) drive.SetId(base.NodeText());
    if (PathExistsWithSuffix(path, "/name")) drive.SetName(base.NodeText());
    if (PathExistsWithSuffix(path, "/owner/user/id")) drive.SetOwnerId(base.NodeText());
    if (PathExistsWithSuffix(path, "/owner/user/displayName")) drive.SetOwnerName(base.NodeText());
    if (PathExistsWithSuffix(path, "/owner/group/id")) drive.SetOwnerId(base.NodeText());
    if (PathExistsWithSuffix(path, "/owner/group/displayName")) drive.SetOwnerName(base.NodeText());
    if (PathExistsWithSuffix(path, "/quota/remaining")) drive.SetRemaining(ReadLong());
    if (PathExistsWithSuffix(path, "/quota/state")) drive.SetState(ParseQuotaState(base.NodeText()));
    if (PathExistsWithSuffix(path, "/quota/total")) drive.SetTotal(ReadLong());
    if (PathExistsWithSuffix(path, "/driveType")) drive.SetDriveType(ParseDriveType(base.NodeText()));
    if (PathExistsWithSuffix(path, "/quota/used")) drive.SetUsed(ReadLong());
  }

  private void ParseResources() {
    TextBuffer path = new TextBuffer();
    SetPath("/json/value");
    for (int count = base.ChildCount(), i = 1; i <= count; i++) {
      ResourceItem item = new ResourceItem();
      // When listSharedResources is set, each entry's data is read from its remoteItem object
      // instead of the entry itself.
      path.Format(listSharedResources ? "/json/value/[%d]/remoteItem" : "/json/value/[%d]", i);
      ReadResource(path.GetText(), item);
      AddResource(item);
      FireResourceList(item.Id(), item.Name(), item.Path(), item.Description(), item.ItemType(), item.Created(), item.Modified(), item.Size(), item.ETag(), item.Deleted());
    }
  }

  /// <summary>
  /// Fills item from the JSON object at path; absent properties keep their defaults, except that
  /// deleted, path and item type are always set.
  /// </summary>
  private void ReadResource(string path, ResourceItem item) {
    TextBuffer parentPath = new TextBuffer();
    if (PathExistsWithSuffix(path, "/folder/childCount")) item.SetChildCount(ReadInt());
    if (PathExistsWithSuffix(path, "/fileSystemInfo/createdDateTime")) item.SetFileSystemCreated(base.NodeText());
    if (PathExistsWithSuffix(path, "/fileSystemInfo/lastModifiedDateTime")) item.SetFileSystemModified(base.NodeText());
    if (PathExistsWithSuffix(path, "/file/hashes/crc32Hash")) item.SetCrc32(base.NodeText());
    if (PathExistsWithSuffix(path, "/createdDateTime")) item.SetCreated(base.NodeText());
    // Deleted is true whenever a "deleted" property exists, whatever its value.
    item.SetDeleted(PathExistsWithSuffix(path, "/deleted"));
    if (PathExistsWithSuffix(path, "/description")) item.SetDescription(base.NodeText());
    if (PathExistsWithSuffix(path, "/parentReference/driveId")) item.SetDriveId(base.NodeText());
    if (PathExistsWithSuffix(path, "/eTag")) item.SetETag(base.NodeText());
    if (PathExistsWithSuffix(path, "/id")) item.SetId(base.NodeText());
    if (PathExistsWithSuffix(path, "/file/mimeType")) item.SetMimeType(base.NodeText());
    if (PathExistsWithSuffix(path, "/lastModifiedDateTime")) item.SetModified(base.NodeText());
    if (PathExistsWithSuffix(path, "/name")) item.SetName(base.NodeText());
    if (PathExistsWithSuffix(path, "/parentReference/id")) item.SetParentId(base.NodeText());
    item.SetPath("");
    if (PathExistsWithSuffix(path, "/parentReference/path")) {
      parentPath.Set(base.NodeText());
      // Keeps the text after the first ':', so "/drive/root:/Docs" gives ParentPath "/Docs" and
      // Path "/Docs/a.txt". Text without ':' is kept whole, because IndexOf gives -1 and the
      // substring starts at 0.
      item.SetParentPath(parentPath.SubstringFrom(parentPath.IndexOf(':') + 1));
      if (parentPath.Length() > 0) {
        parentPath.Format("%s/%s", item.ParentPath(), item.Name());
        item.SetPath(parentPath.GetText());
      }
    }

    if (PathExistsWithSuffix(path, "/file/hashes/quickXorHash")) item.SetQuickXor(base.NodeText());
    if (PathExistsWithSuffix(path, "/file/hashes/sha1Hash")) item.SetSha1(base.NodeText());
    if (PathExistsWithSuffix(path, "/size")) item.SetSize(ReadLong());
    // Items with a file property are type 0; all others, folders included, are type 1.
    item.SetItemType(PathExistsWithSuffix(path, "/file") ? 0 : 1);
    if (PathExistsWithSuffix(path, "/webUrl")) item.SetWebUrl(base.NodeText());
    // Selects hash indices 2, 1 and 0 in turn and stops at the first with a non-empty value; if
    // none has one, index 0 stays selected.
    for (int i = 2; i >= 0; i--) {
      item.SelectHash(i);
      if (GetLength(item.Hash()) > 0) return;
    }
  }

  /// <summary>
  /// Reads the session expiry and the start of the first expected range. "26214400-" sets
  /// transferOffset to 26214400. A range with no dash, or one that starts with a dash, throws 600.
  /// </summary>
  private void ParseUploadStatus() {
    TextBuffer range = new TextBuffer();
    base.ContentWriter.SelectPath("/json/expirationDateTime");
    uploadExpDate.Set(base.ContentWriter.GetText());
    base.ContentWriter.SelectPath("/json/nextExpectedRanges/[1]");
    range.Set(base.ContentWriter.GetText());
    int dash = range.IndexOf('-');
    if (dash > 0) {
      range.KeepRange(0, dash);
      transferOffset = range.ToLong();
    } else throw new ServiceException(600, "Could not parse upload response.");
  }

  private void UpdateConflictBehavior() {
    // Precedence: rename if RenameIfExists is set, otherwise replace if the base overwrite flag
    // overwriteAllowed is set, otherwise fail.
    this.conflictBehavior.Set(renameIfExists ? "rename" : overwriteAllowed ? "replace" : "fail");

  }

  /// <summary>
  /// Opens an upload session. A new item is addressed as a child named after it under the selected
  /// item and uses the configured conflict behavior. An existing item is addressed by its path,
  /// forces "replace", and sends If-Match with its eTag when it has one. The caller's headers are
  /// restored afterwards even on failure.
  /// </summary>
  private void CreateUploadSession(ResourceItem item, bool isNew) {
    TextBuffer url = new TextBuffer();
    TextBuffer headers = new TextBuffer();
    TextBuffer savedHeaders = new TextBuffer();
    savedHeaders.Set(GetOtherHeaders());
    headers.Set(GetOtherHeaders());
    if (headers.Length() > 0 && ! headers.EndsWith("\r\n")) {
      headers.Append("\r\n");
    }

    if (! isNew && GetLength(item.ETag()) > 0) {
      headers.AppendFormat("If-Match: %s\r\n", item.ETag());
    }

    if (isNew) BuildSelectedItemUrl("createUploadSession", item.Name(), url);
    else BuildItemUrl("createUploadSession", "", item.Path(), url);
    UpdateConflictBehavior();
    base.ResetHeaderWriter();
    HeaderWriter.BeginObject();
    HeaderWriter.SetNextName("item");
    HeaderWriter.BeginObject();
    HeaderWriter.WriteProperty("@microsoft.graph.conflictBehavior", isNew ? this.conflictBehavior.GetText() : "replace", 2);
    if (isNew) {
      HeaderWriter.WriteProperty("name", item.Name(), 2);
      if (this.clientCreatedTime.Length() > 0 || this.clientModifiedTime.Length() > 0) {
        HeaderWriter.SetNextName("fileSystemInfo");
        HeaderWriter.BeginObject();
        WriteStringField("createdDateTime", this.clientCreatedTime.GetText(), 2);
        WriteStringField("lastModifiedDateTime", this.clientModifiedTime.GetText(), 2);
        HeaderWriter.EndObject();
      }

    }

    HeaderWriter.EndObject();
    HeaderWriter.EndObject();
    try {
      SetOtherHeaders(headers.GetText());
      SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
    } finally {
      SetOtherHeaders(savedHeaders.GetText());
    }

    // Both the expiry and the upload URL must come back. If the expiry is missing, the upload URL
    // is not read at all, and the call fails with 600.
    if (! TryGetValue("/json/expirationDateTime", uploadExpDate) || ! TryGetValue("/json/uploadUrl", resumeUrl)) throw new ServiceException(600, "Failed to create upload session.");
  }

  /// <summary>
  /// Only the exact text "root" triggers a lookup of the drive's root item id through
  /// BuildDriveUrl; any other value is left as it is.
  /// </summary>
  private void ResolveRootId(TextBuffer id) {
    if (! id.EqualsText("root")) return;
    TextBuffer url = new TextBuffer();
    BuildDriveUrl(url);
    url.Append("/root");
    AddParam("$select", "id");
    SendTextRequest(url.GetText(), 1, "");
    SetPath("/json/id");
    id.Set(base.NodeText());
  }

  /// <summary>
  /// Uploads item content from uploadBuffer or the current upload source. Zero-length data sends
  /// one content request with the conflict behavior as a query parameter. Otherwise a session is
  /// created (unless a resumable upload is continuing) and the data is sent in fragments or in one
  /// request. Content type, headers and response mode are restored in the finally block, and any
  /// temporary file is removed.
  /// </summary>
  private void UploadResource(ResourceItem item, bool isNew) {
    // Resuming needs the session URL from the earlier attempt; without it there is nowhere to
    // continue sending, so it throws 609.
    if (resumable && transferOffset > 0L && resumeUrl.Length() == 0) throw new ServiceException(609, "ResumeURL must be set before attempting to resume an upload.");
    ForgetUploadFile();
    TextBuffer tempPath = new TextBuffer();
    bool usingTempFile = false;
    long length = GetUploadSize(uploadBuffer);
    // Folders never upload. An existing item with no data returns here, so UpdateItem then only
    // changes metadata, while a new item with no data goes on to an empty upload.
    if (item.ItemType() != 0 || length == 0L && ! isNew) return;
    // With encryption enabled the data is first written to a temporary file, and the upload length
    // becomes that file's size rather than the plain data's size.
    if ((length > 0L || CurrentUploadStream != null) && EncryptionEnabled()) {
      MakeTempFile(tempPath);
      ApplyEncryption(tempPath.GetText(), true, uploadBuffer, CurrentUploadStream);
      usingTempFile = true;
      length = GetFileSize(tempPath.GetText());
    }

    TextBuffer savedContentType = new TextBuffer();
    TextBuffer savedHeaders = new TextBuffer();
    int savedMode = GetResponseMode();
    try {
      savedContentType.Set(GetRequestContentType());
      savedHeaders.Set(GetOtherHeaders());
      ClearParams();
      base.N = true;
      if (length == 0L) {
        TextBuffer url = new TextBuffer();
        BuildSelectedItemUrl("content", item.Name(), url);
        UpdateConflictBehavior();
        AddParam("@microsoft.graph.conflictBehavior", conflictBehavior.GetText());
        SetRequestContentType("application/octet-stream");
        try {
          SetUploadLength(0L);
          SendTextRequest(url.GetText(), 5, "");
        } finally {
          ClearUploadFile();
        }
      } else {
        // A resumable upload that already has progress skips CreateUploadSession and continues
        // against the stored resumeUrl.
        if (! (resumable && transferOffset > 0L)) CreateUploadSession(item, isNew);
        SetRequestContentType("application/octet-stream");
        if (resumable) {
          SetResponseMode(0);
          UploadInFragments(length, uploadBuffer, tempPath.GetText());
        } else UploadInSingleRequest(length, tempPath.GetText());
      }

    } finally {
      if (usingTempFile) RemoveTempFile(tempPath.GetText());
      SetRequestContentType(savedContentType.GetText());
      SetOtherHeaders(savedHeaders.GetText());
      SetResponseMode(savedMode);
      base.N = false;
      ResetFlags();
    }
  }

  /// <summary>
  /// Throws 604 when neither RemoteId nor RemotePath is set, before any URL is built.
  /// </summary>
  private void EnsureResourceSelected() {
    if (this.remoteId.Length() == 0 && this.remotePath.Length() == 0) throw new ServiceException(604, "A resource must be selected using RemoteId or RemotePath before attempting this operation.");
  }

  /// <summary>
  /// Patches the item's name, description, parent and client timestamps, with If-Match when the
  /// item has an eTag. A parent id, with "root" resolved first, takes precedence over a parent
  /// path, which is sent as "/drive/root:" followed by the path. After success the client
  /// timestamps are copied into item.
  /// </summary>
  private void UpdateResourceMetadata(ResourceItem item) {
    TextBuffer url = new TextBuffer();
    TextBuffer headers = new TextBuffer();
    TextBuffer savedHeaders = new TextBuffer();
    TextBuffer parentRef = new TextBuffer();
    savedHeaders.Set(GetOtherHeaders());
    headers.Set(GetOtherHeaders());
    if (headers.Length() > 0 && ! headers.EndsWith("\r\n")) {
      headers.Append("\r\n");
    }

    if (GetLength(item.ETag()) > 0) {
      headers.AppendFormat("If-Match: %s\r\n", item.ETag());
    }

    BuildItemUrl("", item.Id(), item.Path(), url);
    UpdateConflictBehavior();
    base.ResetHeaderWriter();
    HeaderWriter.BeginObject();
    HeaderWriter.WriteProperty("@microsoft.graph.conflictBehavior", conflictBehavior.GetText(), 2);
    HeaderWriter.WriteProperty("name", item.Name(), 2);
    WriteStringField("description", item.Description(), 2);
    parentRef.Set(item.ParentId());
    ResolveRootId(parentRef);
    if (parentRef.Length() > 0) {
      HeaderWriter.SetNextName("parentReference");
      HeaderWriter.BeginObject();
      HeaderWriter.WriteProperty("id", parentRef.GetText(), 2);
      HeaderWriter.EndObject();
    } else if (GetLength(item.ParentPath()) > 0) {
      parentRef.Set("/drive/root:");
      parentRef.Append(item.ParentPath());
      HeaderWriter.SetNextName("parentReference");
      HeaderWriter.BeginObject();
      HeaderWriter.WriteProperty("path", parentRef.GetText(), 2);
      HeaderWriter.EndObject();
    }

    if (this.clientCreatedTime.Length() > 0 || this.clientModifiedTime.Length() > 0) {
      HeaderWriter.SetNextName("fileSystemInfo");
      HeaderWriter.BeginObject();
      WriteStringField("createdDateTime", this.clientCreatedTime.GetText(), 2);
      WriteStringField("lastModifiedDateTime", this.clientModifiedTime.GetText(), 2);
      HeaderWriter.EndObject();
    }

    HeaderWriter.EndObject();
    try {
      SetOtherHeaders(headers.GetText());
      SendTextRequest(url.GetText(), 7, HeaderWriter.GetOutput());
    } finally {
      SetOtherHeaders(savedHeaders.GetText());
    }

    if (this.clientCreatedTime.Length() > 0) {
      item.SetFileSystemCreated(this.clientCreatedTime.GetText());
    }

    if (this.clientModifiedTime.Length() > 0) {
      item.SetFileSystemModified(this.clientModifiedTime.GetText());
    }
  }

  /// <summary>
  /// Sends the whole payload to the session URL with a Content-Range covering every byte; 10 bytes
  /// give "bytes 0-9/10". The upload length setting is cleared in the finally block even if the
  /// send fails.
  /// </summary>
  private void UploadInSingleRequest(long length, string tempPath) {
    SetContentRange(0L, length - 1L, length);
    bool fromBuffer = SendsBufferedData(tempPath);
    // When the data comes from the buffer and the buffer is empty, nothing is sent.
    if (fromBuffer && uploadBuffer.Length() == 0) return;
    try {
      SetUploadLength(length);
      absoluteUrl = omitAuthorization = decodeQuery = true;
      if (fromBuffer) SendRequestBody(resumeUrl.GetText(), 5, uploadBuffer.ToArray(), uploadBuffer.Length(), true);
      else SendTextRequest(resumeUrl.GetText(), 5, "");
    } finally {
      ClearUploadFile();
    }
  }

  /// <summary>
  /// Sends one fragment starting at transferOffset. A fragment of 100 bytes at offset 0 of 300
  /// sends "bytes 0-99/300". transferOffset is then set to the total; a 202 answer means more is
  /// expected, and ParseUploadStatus replaces the offset with the server's next expected start, for
  /// example 100.
  /// </summary>
  protected internal override void OnFragmentSent(ByteBuffer fragment, long total) {
    absoluteUrl = omitAuthorization = decodeQuery = true;
    SetContentRange(transferOffset, this.transferOffset + fragment.Length() - 1L, total);
    SendRequestBody(resumeUrl.GetText(), 5, fragment.ToArray(), fragment.Length(), true);
    transferOffset = total;
    TextBuffer status = new TextBuffer();
    status.Set(GetStatusCodeText());
    if (status.Contains("202")) ParseUploadStatus();
  }

  /// <summary>
  /// Replaces the extra headers with just this one Content-Range line; the callers restore the
  /// saved headers afterwards.
  /// </summary>
  private void SetContentRange(long start, long end, long total) {
    TextBuffer header = new TextBuffer();
    header.Append("Content-Range: bytes ");
    header.Append(start);
    header.Append('-');
    header.Append(end);
    header.Append('/');
    header.Append(total);
    header.Append("\r\n");
    SetOtherHeaders(header.GetText());
  }

  /// <summary>
  /// Builds the final request URL. Relative paths get the endpoint and "/v1.0" in front, so
  /// "/me/drive" becomes the endpoint followed by "/v1.0/me/drive". Continuation links are flagged
  /// absolute and skip parameter handling, so they are sent unchanged.
  /// </summary>
  private void BuildRequestUrl(string path, TextBuffer url) {
    if (! absoluteUrl) {
      url.Set(this.endpoint.GetText());
      url.Append("/v1.0");
    }

    url.Append(path);
    // Query parameters already in the path, such as those in next links, are split out and
    // re-added through AddParam, so they merge with the configured parameters into one query string.
    // Pairs with an empty name are dropped.
    url.Trim();
    if (skipQueryParams) return;
    int queryStart;
    // The configured parameters are added before the path's own query pairs, so they come first in
    // the final query string.
    for (int i = 0; i < this.queryParams.Count; i++) {
      NameValuePair param = (NameValuePair)this.queryParams[i];
      AddParam(param.GetName(), param.GetValue());
    }

    queryStart = url.IndexOf('?');
    if (queryStart > -1) {
      StringList pairs = new StringList();
      J(url.SubstringFrom(queryStart + 1), "&", pairs);
      url.KeepRange(0, queryStart);
      TextBuffer name = new TextBuffer();
      TextBuffer value = new TextBuffer();
      int index = 0;
      while (index < pairs.GetCount()) {
        name.Set(pairs.Get(index));
        int separator = name.IndexOf('=');
        // "=x" has an empty name and is skipped; "flag" has no '=' and gets an empty value;
        // "$top=5" splits into "$top" and "5".
        if (separator >= 0 && separator < name.Length() - 1) {
          if (separator == 0) {
            index++;
            continue;
          }
          value.Set(name.SubstringFrom(separator + 1));
          name.KeepRange(0, separator);
        } else value.Clear();
        // Links returned by the server arrive already encoded; decoding here keeps them from being
        // encoded twice when the pairs are encoded again below.
        if (decodeQuery) {
          name.UrlDecode();
          value.UrlDecode();
          if (ByteArrayHelper.IsRawUtf8(value.GetText())) {
            value.SetUtf8FromRaw(value.GetText());
          }
        }

        AddParam(name.GetText(), value.GetText());
        index++;
      }
    }

    // Writes the collected parameters as "?a=1&b=2", with names and values URL-encoded.
    for (int i = 0; i < this.pendingParams.Count; i++) {
      NameValuePair param = (NameValuePair)this.pendingParams[i];
      url.Append(i > 0 ? '&' : '?');
      url.AppendUrlEncoded(param.GetName());
      url.Append('=');
      url.AppendUrlEncoded(param.GetValue());
    }
  }

  /// <summary>
  /// Every request goes through here. A negative length means the whole body. When the OAuth client
  /// holds a token, authorization is not turned off and no token was set directly, the client's
  /// token (refreshed if automatic refresh is on) goes to the base class. In the finally block,
  /// parameters, post data and the one-shot flags are cleared even when the request fails.
  /// </summary>
  protected internal override void SendRequestBody(string path, int method, byte[] body, int length, bool isUpload) {
    if (length < 0) length = body.Length;
    if (this.oauth.HasAccessToken() && ! this.omitAuthorization && this.accessToken.Length() == 0) {
      if (oauth.IsAutomaticRefresh()) oauth.FetchAccessToken(false);
      base.SetAccessToken(oauth.GetAccessToken());
    }

    TextBuffer fullUrl = new TextBuffer();
    TextBuffer savedToken = new TextBuffer();
    try {
      // For session and monitor URLs the bearer token is taken out of the base class during the
      // request and put back afterwards; an empty saved token is not restored.
      if (this.omitAuthorization) {
        savedToken.Set(base.GetAccessToken());
        base.SetAccessToken("");
      }

      BuildRequestUrl(path, fullUrl);
      SetRequestUrl(fullUrl.GetText());
      SetPostData(body, 0, length);
      PerformRequest(method, isUpload);
    } finally {
      if (savedToken.Length() > 0) {
        base.SetAccessToken(savedToken.GetText());
      }

      if (! base.N) ClearParams();
      ClearPostData();
      ResetFlags();
    }
  }

  protected internal override void ResetFlags() {
    skipQueryParams = false;
    this.absoluteUrl = false;
    this.omitAuthorization = false;
    decodeQuery = false;
    base.ResetFlags();
  }

  /// <summary>
  /// Builds "Server Error [code]: message" from a JSON error response. If parsing fails, the raw
  /// response text is appended instead. Messages containing accessDenied, unauthenticated or
  /// Unauthorized throw 603; all others throw 600.
  /// </summary>
  protected internal override void ThrowServerError(TextBuffer response) {
    TextBuffer message = new TextBuffer();
    base.ResetContentWriter();
    try {
      base.ContentWriter.AppendInput(response.GetText());
      base.ContentWriter.Parse();
      message.Set("Server Error");
      if (base.PathExists("/json/error/code")) {
        message.AppendFormat(" [%s]: ", base.NodeText());
      } else {
        message.Append(": ");
      }

      base.ContentWriter.SelectPath("/json/error/message");
      message.Append(base.ContentWriter.GetText());
    } catch (System.Exception) {
      message.Append(response.GetText());
    }

    if (message.Contains("accessDenied") || message.Contains("unauthenticated") || message.Contains("Unauthorized")) {
      throw new ServiceException(603, message.GetText());
    }

    throw new ServiceException(600, message.GetText());
  }

  /// <summary>
  /// The Fire* methods below forward to the owner only when it implements IResourceEvents;
  /// otherwise the event is dropped.
  /// </summary>
  public void FireDriveList(string id, string name, string description, int driveType, string ownerId, string ownerName) {
    if (events != null) {
      events.FireDriveList(id, name, description, driveType, ownerId, ownerName);
    }
  }

  /// <summary>
  /// The cancel array is passed through, so the owner can set an entry in it during this call.
  /// </summary>
  public override void FireFragmentComplete(int fragment, int count, bool[] cancel) {
    if (events != null) {
      events.FireFragmentComplete(fragment, count, cancel);
    }
  }

  public virtual void FireResourceList(string id, string name, string path, string description, int type, string createdTime, string modifiedTime, long size, string eTag, bool deleted) {
    if (events != null) {
      events.FireResourceList(id, name, path, description, type, createdTime, modifiedTime, size, eTag, deleted);
    }
  }
}
}
