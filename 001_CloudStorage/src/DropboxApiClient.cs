/*
 * Wraps the Dropbox HTTP API v2 in a client that is driven by settings: callers set options
 * through the setters or GetOrSetProperty, then call an operation such as UploadFile,
 * DownloadResource, ListFolderPage or SearchResources. Each operation first checks its resource
 * argument with NormalizeResourcePath. It then builds a JSON argument with HeaderWriter and sends
 * it through SendTextRequest or SendRequestContent, which attaches the OAuth access token, builds
 * the query string in BuildUrl and clears the one-shot request flags afterwards. Responses are
 * read back through PathExists and NodeText lookups and parsed into ResourceMetadata,
 * SharedLinkInfo or AccountData objects. These objects are kept in the client's lists and
 * forwarded to the owner's event sink. Paging depends on several cursor buffers that each
 * operation reads before its request and rewrites from the response, so each call depends on what
 * the previous one left behind.
 */
using System;

namespace CloudStorage {
  /// <summary>
  /// Client for one account's files, folders, revisions, shared links and uploads; it keeps
  /// per-instance option and cursor state that ResetState restores to defaults.
  /// </summary>
  internal class DropboxApiClient : TreeNodeBase, IDropboxComponent, IBlobSettings, IBlobEvents {
    /// <summary>
    /// Filled by LoadAccountAndSpace, which clears it first, and read through GetAccountInfo and
    /// the read-only Account* settings.
    /// </summary>
    private AccountData account = new AccountData();
    private bool allowCopySharedFolders;
    /// <summary>
    /// Name/value pairs added by AddRequestHeader; BuildUrl adds every entry as a query parameter
    /// of each request URL, not as an HTTP header.
    /// </summary>
    private ObjectList requestHeaders = new ObjectList();
    /// <summary>
    /// Results of the last listing, search or metadata call; DownloadResource also searches this
    /// list through FindCachedResource before asking the server for metadata.
    /// </summary>
    private ObjectList resources = new ObjectList();
    private bool allowFolderDownloads;
    private bool allowOwnershipTransfers;
    /// <summary>
    /// Kept in the range 0 to 2 by SetCreateLinkVisibility; VisibilityToString turns it into the
    /// requested_visibility value, and 2 requires CreateLinkPassword.
    /// </summary>
    private int createLinkVisibility;
    private int downloadType;
    private bool includeDeleted;
    private bool includeMounted;
    private int listRevisionsMode;
    /// <summary>
    /// -1 means no "limit" field is written; ListFolder and ListResources send the limit only when
    /// the value is above zero, and the same rule holds for the two other Max fields.
    /// </summary>
    private int maxResults;
    private int maxRevisionResults;
    private int maxSearchResults;
    private bool muteFileUploads;
    private bool permanentlyDelete;
    /// <summary>
    /// Filled by ParseSharedLinks; ListSharedLinks clears it before parsing unless pages are being
    /// accumulated and a shared-links cursor was sent.
    /// </summary>
    private ObjectList sharedLinks = new ObjectList();
    private bool recurseSubfolders;
    private bool renameIfExists;
    private int searchMode;
    private bool searchFilenameOnly;
    private int thumbnailFormat;
    private int thumbnailMode;
    private int thumbnailSize;
    /// <summary>
    /// Copy of the body set through SetRequestBody; while it is non-empty, SendRequestContent does
    /// not place the OAuth access token into the base request body.
    /// </summary>
    private TextBuffer requestBody = new TextBuffer();
    /// <summary>
    /// Paging cursor for ListFolderPage; SetListCursor and SetChangeMarker keep it and the change
    /// marker from both being non-empty.
    /// </summary>
    private TextBuffer listCursor = new TextBuffer();
    private TextBuffer createLinkExpiration = new TextBuffer();
    private TextBuffer createLinkPassword = new TextBuffer();
    private TextBuffer dateFormat = new TextBuffer();
    private TextBuffer revisionId = new TextBuffer();
    /// <summary>
    /// Cursor returned once a folder listing has no more pages; WaitForChanges requires it, and
    /// ListFolderPage continues from it when no list cursor is set.
    /// </summary>
    private TextBuffer changeMarker = new TextBuffer();
    /// <summary>
    /// Holds the bytes to upload, and SendRequest and DownloadFrom also store response bodies into
    /// it through StoreResponseBody.
    /// </summary>
    private ByteBuffer uploadContent = new ByteBuffer();
    /// <summary>
    /// Used only by ContinueListFolder; it is rewritten after each call and left empty once the
    /// server reports no more pages.
    /// </summary>
    private TextBuffer folderCursor = new TextBuffer();
    private TextBuffer fileCategories = new TextBuffer();
    private TextBuffer fileExtensions = new TextBuffer();
    private TextBuffer searchCursor = new TextBuffer();
    private TextBuffer sharedLinksCursor = new TextBuffer();
    private TextBuffer clientModifiedTime = new TextBuffer();
    /// <summary>
    /// Empty until the first chunk of a resumable upload starts a session; UploadResource clears it
    /// after the session is finished.
    /// </summary>
    private TextBuffer uploadSessionId = new TextBuffer();
    private OAuthClient2 oauth;
    /// <summary>
    /// Stays null unless the owner implements IDropboxComponent, in which case the Fire methods
    /// forward their events to it and otherwise do nothing.
    /// </summary>
    private IDropboxComponent eventSink = null;
    /// <summary>
    /// These three flags apply to the next request only; ResetRequestFlags sets them back to false
    /// after every SendRequestContent.
    /// </summary>
    private bool omitAuthorization;
    private bool omitContentType;
    private bool skipQueryParameters;
    /// <summary>
    /// Operation code of the last ListResources call, or -1 for none; ListResources compares it to
    /// decide whether accumulated results may be kept.
    /// </summary>
    private int lastListOperation;

    public DropboxApiClient(object owner, object settings) :
      base(owner, settings) {
      // The owner doubles as the event sink only when it implements the component interface.
      if (owner is IDropboxComponent) eventSink = (IDropboxComponent)owner;

      // The OAuth helper receives this client, and GetOrSetProperty passes unknown or logging
      // settings to it.
      oauth = new OAuthClient2(null, settings, this);
      oauth.ConfigureParams("https://www.dropbox.com/oauth2/authorize", "https://api.dropboxapi.com/oauth2/token", "");

      // ResetState also runs ConfigureParams again, so the endpoints set above are restored on
      // every ResetRequest.
      ResetState();
    }

    /// <summary>
    /// Restores every option, cursor and result list to its default; called by the constructor and
    /// by ResetRequest after the base state is reset.
    /// </summary>
    private void ResetState() {
      allowCopySharedFolders = false;
      allowFolderDownloads = false;
      allowOwnershipTransfers = false;
      createLinkVisibility = 0;
      downloadType = 0;
      omitAuthorization = false;
      omitContentType = false;
      skipQueryParameters = false;

      includeDeleted = false;
      // Mounted folders are included by default, unlike deleted entries.
      includeMounted = true;
      lastListOperation = -1;
      listRevisionsMode = 0;
      // -1 for all three limits means the server's default page size is used.
      maxResults = -1;
      maxRevisionResults = -1;
      maxSearchResults = -1;
      muteFileUploads = false;
      permanentlyDelete = false;
      recurseSubfolders = false;
      renameIfExists = false;
      searchMode = 0;
      searchFilenameOnly = false;
      thumbnailFormat = 0;
      thumbnailMode = 0;
      // Size 1 has no case of its own in ThumbnailSizeToString, so the default of "w64h64" is
      // sent.
      thumbnailSize = 1;
      // JSON is the content type for API calls; UploadResource switches to octet-stream only for
      // the duration of an upload.
      SetRequestContentType("application/json");

      account.Clear();
      listCursor.Clear();
      createLinkExpiration.Clear();
      createLinkPassword.Clear();
      dateFormat.Clear();
      revisionId.Clear();
      changeMarker.Clear();
      requestHeaders.Clear();
      resources.Clear();
      uploadContent.Clear();
      folderCursor.Clear();
      fileCategories.Clear();
      fileExtensions.Clear();
      searchCursor.Clear();
      sharedLinks.Clear();
      sharedLinksCursor.Clear();
      clientModifiedTime.Clear();
      uploadSessionId.Clear();
      requestBody.Clear();
      oauth.ConfigureParams("https://www.dropbox.com/oauth2/authorize", "https://api.dropboxapi.com/oauth2/token", "");
    }

    public AccountData GetAccountInfo() {
      return account;
    }

    /// <summary>
    /// Keeps a local copy as well as passing the value to the base, so GetRequestBody returns the
    /// caller's value and SendRequestContent can tell that a body was set.
    /// </summary>
    public override void SetRequestBody(string value) {
      requestBody.Set(value);
      base.SetRequestBody(value);
    }

    public override string GetRequestBody() {
      return requestBody.GetText();
    }

    public string GetListCursor() {
      return listCursor.GetText();
    }

    /// <summary>
    /// A non-empty list cursor clears a non-empty change marker first. SetChangeMarker("") then
    /// sees an empty value and does not call back, so the two setters never recurse.
    /// </summary>
    public void SetListCursor(string value) {
      if (GetLength(value) > 0 && GetLength(ResetHeaderWriter()) > 0) {
        SetChangeMarker("");
      }
      listCursor.Set(value);
    }

    public int GetCreateLinkVisibility() {
      return createLinkVisibility;
    }

    public void SetCreateLinkVisibility(int value) {
      // Any value outside 0 to 2, such as 3 or -1, is rejected with error 202 and leaves the field
      // unchanged.
      if (value < 0 || value > 2) throw new ServiceException(202, "CreateLinkVisibility must be set to 0, 1, or 2.");
      createLinkVisibility = value;
    }

    /// <summary>
    /// Returns the download type, not any child list.
    /// </summary>
    public int ChildNodes() {
      return downloadType;
    }

    public void SetDownloadType(int value) {
      if (value < 0 || value > 2) throw new ServiceException(202, "DownloadType must be set to 0, 1, or 2.");
      downloadType = value;
    }

    public string GetRevisionId() {
      return revisionId.GetText();
    }

    /// <summary>
    /// Stores the revision id; an empty value clears it, and a non-empty one must have the "rev:"
    /// prefix with at least one more character. For example, "rev:" alone is rejected.
    /// </summary>
    public void HasPath(string value) {
      if (GetLength(value) > 0 && !IsRevision(value)) throw new ServiceException(202, "Invalid revision Id, must start with \"rev:\".");
      revisionId.Set(value);
    }

    public int GetListRevisionsMode() {
      return listRevisionsMode;
    }

    public void SetListRevisionsMode(int value) {
      if (value < 0 || value > 2) throw new ServiceException(202, "ListRevisionsMode must be set to 0, 1, or 2.");
      listRevisionsMode = value;
    }

    public int GetMaxResults() {
      return maxResults;
    }

    public void SetMaxResults(int value) {
      // Accepts -1 or 1 to 2000: for example 0 fails the first test, 2001 fails the upper bound,
      // and 500 is stored.
      if (!(value == -1 || value >= 1) || value > 2000) throw new ServiceException(202, "Valid values for MaxResults are -1 or 1-2000 (inclusive).");
      maxResults = value;
    }

    /// <summary>
    /// Returns the maximum revision count, not a parent.
    /// </summary>
    public int ParentNode() {
      return maxRevisionResults;
    }

    public void SetMaxRevisionResults(int value) {
      if (!(value == -1 || value >= 1) || value > 100) throw new ServiceException(202, "Valid values for MaxRevisionResults are -1 or 1-100 (inclusive).");
      maxRevisionResults = value;
    }

    public int GetMaxSearchResults() {
      return maxSearchResults;
    }

    public void SetMaxSearchResults(int value) {
      if (!(value == -1 || value >= 1) || value > 1000) throw new ServiceException(202, "Valid values for MaxSearchResults are -1 or 1-1000 (inclusive).");
      maxSearchResults = value;
    }

    /// <summary>
    /// Returns the change marker. The calls to base.ResetHeaderWriter() elsewhere reach the base
    /// class method instead, which prepares HeaderWriter for a new JSON body.
    /// </summary>
    public string ResetHeaderWriter() {
      return changeMarker.GetText();
    }

    /// <summary>
    /// Mirror of SetListCursor: a non-empty marker clears a non-empty list cursor.
    /// </summary>
    public void SetChangeMarker(string value) {
      if (GetLength(value) > 0 && GetLength(GetListCursor()) > 0) {
        SetListCursor("");
      }
      changeMarker.Set(value);
    }

    public ObjectList GetRequestHeaders() {
      return requestHeaders;
    }

    public bool GetRenameIfExists() {
      return renameIfExists;
    }

    public void SetRenameIfExists(bool value) {
      renameIfExists = value;
    }

    /// <summary>
    /// Returns the upload or response bytes as an array.
    /// </summary>
    public byte[] ResetContentWriter() {
      return uploadContent.ToArray();
    }

    public void SetUploadContent(byte[] value) {
      uploadContent.Set(value);
    }

    public string GetFolderCursor() {
      return folderCursor.GetText();
    }

    public void SetFolderCursor(string value) {
      folderCursor.Set(value);
    }

    public ObjectList GetResourceResults() {
      return resources;
    }

    public string GetFileCategories() {
      return fileCategories.GetText();
    }

    public void SetFileCategories(string value) {
      fileCategories.Set(value);
    }

    public string GetFileExtensions() {
      return fileExtensions.GetText();
    }

    public void SetFileExtensions(string value) {
      fileExtensions.Set(value);
    }

    public int GetSearchMode() {
      return searchMode;
    }

    public void SetSearchMode(int value) {
      if (value < 0 || value > 1) throw new ServiceException(202, "SearchMode must be set to 0 or 1.");
      searchMode = value;
    }

    public string GetSearchCursor() {
      return searchCursor.GetText();
    }

    public void SetSearchCursor(string value) {
      searchCursor.Set(value);
    }

    public bool GetSearchFilenameOnly() {
      return searchFilenameOnly;
    }

    public void SetSearchFilenameOnly(bool value) {
      searchFilenameOnly = value;
    }

    public string GetSharedLinksCursor() {
      return sharedLinksCursor.GetText();
    }

    public void SetSharedLinksCursor(string value) {
      sharedLinksCursor.Set(value);
    }

    public ObjectList GetSharedLinkResults() {
      return sharedLinks;
    }

    public int GetThumbnailFormat() {
      return thumbnailFormat;
    }

    public void SetThumbnailFormat(int value) {
      if (value < 0 || value > 1) throw new ServiceException(202, "ThumbnailFormat must be set to 0 or 1");
      thumbnailFormat = value;
    }

    public int GetThumbnailMode() {
      return thumbnailMode;
    }

    public void SetThumbnailMode(int value) {
      if (value < 0 || value > 2) throw new ServiceException(202, "ThumbnailMode must be set to 0, 1, or 2.");
      thumbnailMode = value;
    }

    public int GetThumbnailSize() {
      return thumbnailSize;
    }

    public void SetThumbnailSize(int value) {
      if (value < 0 || value > 8) throw new ServiceException(202, "ThumbnailSize must be set to a value in the range 0-8 (inclusive).");
      thumbnailSize = value;
    }

    public string GetUploadSessionId() {
      return uploadSessionId.GetText();
    }

    public void SetUploadSessionId(string value) {
      uploadSessionId.Set(value);
    }

    /// <summary>
    /// Exposes the OAuth helper's parameter set.
    /// </summary>
    public ClientProfile GetOAuthState() {
      return oauth.GetParameters();
    }

    /// <summary>
    /// Base state is reset first, then this client's own options, cursors and results.
    /// </summary>
    public override void ResetRequest() {
      base.ResetRequest();
      ResetState();
    }

    /// <summary>
    /// Reads or writes one named setting: a get returns the value as text, while a set stores it
    /// and falls through to return an empty string. Integer settings go through the validating
    /// setters, so bad values throw the same errors as direct calls.
    /// </summary>
    protected internal override string GetOrSetProperty(ConfigLine setting) {
      // The Account* names are read-only; a set of one of them matches no branch here and falls
      // through to the OAuth or base handling.
      if (setting.Is("AccountHomeNamespace") && setting.IsGet()) {
        return account.HomeNamespace();
      } else if (setting.Is("AccountHomePath") && setting.IsGet()) {
        return account.HomePath();
      } else if (setting.Is("AccountRootNamespace") && setting.IsGet()) {
        return account.RootNamespace();
      } else if (setting.Is("AllowCopySharedFolders")) {
        if (setting.IsGet()) return allowCopySharedFolders ? "True" : "False";
        allowCopySharedFolders = setting.BoolValue();
      } else if (setting.Is("AllowFolderDownloads")) {
        if (setting.IsGet()) return allowFolderDownloads ? "True" : "False";
        allowFolderDownloads = setting.BoolValue();
      } else if (setting.Is("AllowOwnershipTransfers")) {
        if (setting.IsGet()) return allowOwnershipTransfers ? "True" : "False";
        allowOwnershipTransfers = setting.BoolValue();
      } else if (setting.Is("ClientModifiedTime")) {
        // Stored as text; BuildUploadArgs later converts it from DateFormat to the ISO form the
        // API expects.
        if (setting.IsGet()) return clientModifiedTime.GetText();
        clientModifiedTime.Set(setting.GetValue());
      } else if (setting.Is("CreateLinkExpiration")) {
        if (setting.IsGet()) return createLinkExpiration.GetText();
        createLinkExpiration.Set(setting.GetValue());
      } else if (setting.Is("CreateLinkPassword")) {
        if (setting.IsGet()) return createLinkPassword.GetText();
        createLinkPassword.Set(setting.GetValue());
      } else if (setting.Is("CreateLinkVisibility")) {
        if (setting.IsGet()) return GetCreateLinkVisibility().ToString() ?? "";
        SetCreateLinkVisibility(setting.IntValue());
      } else if (setting.Is("DateFormat")) {
        if (setting.IsGet()) return dateFormat.GetText();
        dateFormat.Set(setting.GetValue());
      } else if (setting.Is("IfRevision")) {
        // IfRevision maps to the revision id, so a set is validated for the "rev:" prefix.
        if (setting.IsGet()) return GetRevisionId();
        HasPath(setting.GetValue());
      } else if (setting.Is("IncludeDeleted")) {
        if (setting.IsGet()) return includeDeleted ? "True" : "False";
        includeDeleted = setting.BoolValue();
      } else if (setting.Is("IncludeMounted")) {
        if (setting.IsGet()) return includeMounted ? "True" : "False";
        includeMounted = setting.BoolValue();
      } else if (setting.Is("ListRevisionsMode")) {
        if (setting.IsGet()) return GetListRevisionsMode().ToString() ?? "";
        SetListRevisionsMode(setting.IntValue());
      } else if (setting.Is("MaxResults")) {
        if (setting.IsGet()) return GetMaxResults().ToString() ?? "";
        SetMaxResults(setting.IntValue());
      } else if (setting.Is("MaxRevisionResults")) {
        if (setting.IsGet()) return ParentNode().ToString() ?? "";
        SetMaxRevisionResults(setting.IntValue());
      } else if (setting.Is("MaxSearchResults")) {
        if (setting.IsGet()) return GetMaxSearchResults().ToString() ?? "";
        SetMaxSearchResults(setting.IntValue());
      } else if (setting.Is("MuteFileUploads")) {
        if (setting.IsGet()) return muteFileUploads ? "True" : "False";
        muteFileUploads = setting.BoolValue();
      } else if (setting.Is("PermanentlyDelete")) {
        if (setting.IsGet()) return permanentlyDelete ? "True" : "False";
        permanentlyDelete = setting.BoolValue();
      } else if (setting.Is("RecurseSubfolders")) {
        if (setting.IsGet()) return recurseSubfolders ? "True" : "False";
        recurseSubfolders = setting.BoolValue();
      } else if (setting.Is("RenameIfExists")) {
        if (setting.IsGet()) return GetRenameIfExists() ? "True" : "False";
        SetRenameIfExists(setting.BoolValue());
      } else if (setting.Is("ThumbnailFormat")) {
        if (setting.IsGet()) return GetThumbnailFormat().ToString() ?? "";
        SetThumbnailFormat(setting.IntValue());
      } else if (setting.Is("ThumbnailMode")) {
        if (setting.IsGet()) return GetThumbnailMode().ToString() ?? "";
        SetThumbnailMode(setting.IntValue());
      } else if (setting.Is("ThumbnailSize")) {
        if (setting.IsGet()) return GetThumbnailSize().ToString() ?? "";
        SetThumbnailSize(setting.IntValue());
      } else if (oauth != null && oauth.IsUnknownProperty(setting)) {
        return oauth.ProcessSetting(setting);
      } else if (setting.Is("LogLevel")) {
        if (setting.IsGet()) return base.GetOrSetProperty(setting);
        oauth.ProcessSetting(setting);
        return base.GetOrSetProperty(setting);
      } else return base.GetOrSetProperty(setting);

      // All set branches that did not return end here.
      return "";
    }

    public void AddRequestHeader(string name, string value) {
      SetNameValue(requestHeaders, name, value, false);
    }

    /// <summary>
    /// Forces a new token fetch and places the token into the base request body directly, without
    /// touching the local requestBody copy.
    /// </summary>
    public void RefreshOAuthToken() {
      oauth.FetchAccessToken(true);
      base.SetRequestBody(oauth.GetAccessToken());
    }

    /// <summary>
    /// Copies a resource and returns the copy's id from /json/metadata/id.
    /// </summary>
    public string CopyResource(string fromResource, string toResource) {
      var fromPath = new TextBuffer();
      var toPath = new TextBuffer();
      // The source may be a path or a plain id, but not an id followed by a sub-path.
      NormalizeResourcePath("FromResource", fromResource, true, false, true, false, false, fromPath);
      // The target may be a plain id only when renaming on conflict is enabled.
      NormalizeResourcePath("ToResourcePath", toResource, true, true, renameIfExists, false, false, toPath);
      CopyOrMove(fromPath.GetText(), toPath.GetText(), true);
      SetPath("/json/metadata/id");
      return NodeText();
    }

    /// <summary>
    /// Creates a folder and returns its id; autorename follows RenameIfExists.
    /// </summary>
    public string CreateFolder(string folderPath) {
      var path = new TextBuffer();
      NormalizeResourcePath("NewFolderPath", folderPath, true, true, false, false, false, path);
      // An "id:xxx/sub" path is first turned into a real lower-case path, which needs one extra
      // metadata request.
      ResolveIdPath(path);
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("path", path.GetText());
      WriteBool("autorename", renameIfExists);
      HeaderWriter.EndObject();
      SendTextRequest("https://api.dropboxapi.com/2/files/create_folder_v2", 2, HeaderWriter.GetOutput());
      SetPath("/json/metadata/id");
      return NodeText();
    }

    /// <summary>
    /// Creates a shared link with the current visibility, password and expiry settings and returns
    /// its URL.
    /// </summary>
    public string CreateSharedLink(string resource) {
      var path = new TextBuffer();
      NormalizeResourcePath("Resource", resource, true, true, true, false, false, path);

      // Visibility 2 is the password mode, so an empty CreateLinkPassword is rejected before any
      // request is sent.
      if (createLinkVisibility == 2 && createLinkPassword.Length() == 0) throw new ServiceException(202, "Must set CreateLinkPassword before calling this method when CreateLinkVisibility is set to 2.");

      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("path", path.GetText());
      HeaderWriter.SetNextName("settings");
      HeaderWriter.BeginObject();

      // The path buffer is reused for the visibility text and then for the password, after the
      // path has already been written.
      VisibilityToString(createLinkVisibility, path);
      WriteRaw("requested_visibility", path.GetText());
      // The password is sent only for visibility 2; otherwise an empty value is passed.
      path.Set(createLinkVisibility == 2 ? createLinkPassword.GetText() : "");
      WriteStringField("link_password", path.GetText(), 2);
      WriteStringField("expires", createLinkExpiration.GetText(), 2);
      HeaderWriter.EndObject();
      HeaderWriter.EndObject();
      SendTextRequest("https://api.dropboxapi.com/2/sharing/create_shared_link_with_settings", 2, HeaderWriter.GetOutput());
      SetPath("/json/url");
      return NodeText();
    }

    public void DeleteResource(string resource) {
      var path = new TextBuffer();
      NormalizeResourcePath("Resource", resource, true, true, true, false, false, path);
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("path", path.GetText());
      // A set revision id is sent as parent_rev.
      WriteStringField("parent_rev", revisionId.GetText(), 2);
      HeaderWriter.EndObject();
      // PermanentlyDelete picks the permanent endpoint; otherwise the standard delete endpoint is
      // used.
      SendTextRequest(permanentlyDelete ? "https://api.dropboxapi.com/2/files/permanently_delete" : "https://api.dropboxapi.com/2/files/delete_v2", 2, HeaderWriter.GetOutput());
    }

    /// <summary>
    /// Downloads a file, its export, a thumbnail, a preview or a zipped folder, depending on the
    /// resource kind and DownloadType.
    /// </summary>
    public void DownloadResource(string resource) {
      var path = new TextBuffer();
      NormalizeResourcePath("Resource", resource, true, true, true, true, false, path);
      var metadata = new ResourceMetadata();
      // Metadata comes from the cached results when the path, id or revision matches an entry,
      // which saves a request after a listing.
      GetCachedMetadata(path.GetText(), metadata);
      var isFolder = metadata.ItemType() == 1;
      // A folder (item type 1) can only be downloaded as a zip when AllowFolderDownloads is set;
      // otherwise error 607 is thrown.
      if (isFolder && !allowFolderDownloads) throw new ServiceException(607, "The AllowDownloadFolders configuration setting must be enabled before attempting to download a folder resource.");
      // A file with an export format cannot be downloaded directly and is fetched from the export
      // endpoint instead.
      var isExport = (!isFolder && GetLength(metadata.ExportAs()) > 0);
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("path", path.GetText());
      // Thumbnail options are written only for files with DownloadType 1; for example, format 0,
      // mode 0 and size 1 give "jpeg", "strict" and "w64h64".
      if (!isFolder && downloadType == 1) {
        ThumbnailFormatToString(thumbnailFormat, path);
        WriteRaw("format", path.GetText());
        ThumbnailModeToString(thumbnailMode, path);
        WriteRaw("mode", path.GetText());
        ThumbnailSizeToString(thumbnailSize, path);
        WriteRaw("size", path.GetText());
      }
      HeaderWriter.EndObject();
      // The JSON is sent as the "arg" query parameter, since the request body carries no content.
      AddParam("arg", HeaderWriter.GetOutput());
      if (isFolder) {
        DownloadFrom("https://content.dropboxapi.com/2/files/download_zip", false);
      }
      else {
        // For exports saved to a local file, the lower-cased file name is compared with "." plus
        // the lower-cased export format. If it does not end with that, "." and the format are
        // passed to LocalFileName before SetLocalFileName is called.
        if (isExport && LocalFileName.v() > 0 && CurrentDownloadStream == null) {
          var extension = new TextBuffer();
          var localFile = new TextBuffer();
          extension.Set(".");
          extension.Append(metadata.ExportAs());
          extension.ToLower();
          localFile.Set(LocalFileName.a());
          localFile.ToLower();
          if (!localFile.EndsWith(extension.GetText())) {
            LocalFileName.U(".");
            LocalFileName.U(metadata.ExportAs());
            SetLocalFileName(LocalFileName);
          }
        }
        // 0 is a normal or export download, 1 a thumbnail and 2 a preview. Only the plain download
        // is direct, which also enables redirects in DownloadFrom.
        switch (downloadType) {
          case 0:
            DownloadFrom(isExport ? "https://content.dropboxapi.com/2/files/export" : "https://content.dropboxapi.com/2/files/download", !isExport);
            break;
          case 1:
            DownloadFrom("https://content.dropboxapi.com/2/files/get_thumbnail", false);
            break;
          case 2:
            DownloadFrom("https://content.dropboxapi.com/2/files/get_preview", false);
            break;
        }
      }
    }

    /// <summary>
    /// Loads account details and then space usage into the account object with two requests that
    /// have empty bodies.
    /// </summary>
    public void LoadAccountAndSpace() {
      try {
        N = true;
        ClearParams();
        account.Clear();
        // The flag is set again before the second request because SendRequestContent resets it
        // after each request.
        omitContentType = true;
        SendTextRequest("https://api.dropboxapi.com/2/users/get_current_account", 2, "");
        ParseAccount(account);
        omitContentType = true;
        SendTextRequest("https://api.dropboxapi.com/2/users/get_space_usage", 2, "");
        ParseSpaceUsage(account);
      }
      finally {
        N = false;
      }
    }

    /// <summary>
    /// Does not list entries: it asks the get_latest_cursor variant of list_folder for a cursor and
    /// stores it as the change marker, which clears any list cursor.
    /// </summary>
    public void ListFolder(string folder) {
      var path = new TextBuffer();
      NormalizeResourcePath("FolderResource", folder, true, true, true, false, true, path);
      var url = new TextBuffer();
      url.Set("https://api.dropboxapi.com/2/files/list_folder");
      url.Append("/get_latest_cursor");
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("path", path.GetText());
      WriteBool("recursive", recurseSubfolders);
      WriteBool("include_deleted", includeDeleted);
      WriteBool("include_mounted_folders", includeMounted);
      if (maxResults > 0) {
        WriteInt("limit", maxResults);
      }
      HeaderWriter.EndObject();
      SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
      // A response without a cursor leaves the change marker empty.
      SetChangeMarker(PathExists("/json/cursor") ? NodeText() : "");
    }

    /// <summary>
    /// Always fetches fresh metadata, without the cache, and replaces the result list with that
    /// single entry before firing one event.
    /// </summary>
    public void ListResourceMetadata(string resource) {
      var path = new TextBuffer();
      NormalizeResourcePath("Resource", resource, true, true, true, true, false, path);
      var metadata = new ResourceMetadata();
      GetMetadata(path.GetText(), metadata);
      resources.Clear();
      resources.Add(metadata);
      FireResourceList(metadata.Id(), metadata.Name(), metadata.PathLower(), metadata.ItemType(), metadata.ModifiedTime(), metadata.Size(), metadata.Sharing(), metadata.Revision(), metadata.ContentHash(), metadata.Deleted());
    }

    /// <summary>
    /// Lists a folder page by page as operation 0, continuing from the list cursor or, if that is
    /// empty, from the change marker.
    /// </summary>
    public void ListFolderPage(string folder) {
      var path = new TextBuffer();
      NormalizeResourcePath("FolderResource", folder, true, true, true, false, true, path);
      ListResources(0, path.GetText(), "");
    }

    /// <summary>
    /// Operation 1 pages with its own folder cursor, independent of the list cursor and change
    /// marker.
    /// </summary>
    public void ContinueListFolder(string folder) {
      var path = new TextBuffer();
      NormalizeResourcePath("FolderResource", folder, true, true, true, false, true, path);
      ListResources(1, path.GetText(), "");
    }

    /// <summary>
    /// Operation 2 lists a file's revisions; it accepts a path or id but not an id followed by a
    /// sub-path.
    /// </summary>
    public void ListRevisions(string file) {
      var path = new TextBuffer();
      NormalizeResourcePath("FileResource", file, true, true, true, false, false, path);
      ListResources(2, path.GetText(), "");
    }

    /// <summary>
    /// Lists shared links: an existing cursor takes priority over the path, and with neither the
    /// request goes out with an empty body and no content type.
    /// </summary>
    public void ListSharedLinks(string resource) {
      var path = new TextBuffer();
      NormalizeResourcePath("Resource", resource, true, true, true, false, true, path);
      base.ResetHeaderWriter();
      if (sharedLinksCursor.Length() > 0) {
        HeaderWriter.BeginObject();
        WriteRaw("cursor", sharedLinksCursor.GetText());
        HeaderWriter.EndObject();
      }
      else if (path.Length() > 0) {
        HeaderWriter.BeginObject();
        WriteRaw("path", path.GetText());
        HeaderWriter.EndObject();
      }
      else {
        omitContentType = true;
      }
      SendTextRequest("https://api.dropboxapi.com/2/sharing/list_shared_links", 2, HeaderWriter.GetOutput());
      // The cursor is checked before it is replaced below, so it still tells whether this request
      // continued an earlier one.
      if (base.AccumulatePages == false || sharedLinksCursor.Length() == 0) {
        sharedLinks.Clear();
      }
      ParseSharedLinks();
      // The cursor is kept only when has_more is true and a cursor is present; otherwise it is
      // emptied, ending the paging.
      SetSharedLinksCursor(!(PathExists("/json/has_more") && IsTrue() && PathExists("/json/cursor")) ? "" : NodeText());
    }

    /// <summary>
    /// Same request as CopyResource, but the move endpoint uses allow_ownership_transfer instead of
    /// allow_shared_folder, and no id is returned.
    /// </summary>
    public void MoveResource(string fromResource, string toResource) {
      var fromPath = new TextBuffer();
      var toPath = new TextBuffer();
      NormalizeResourcePath("FromResource", fromResource, true, false, true, false, false, fromPath);
      NormalizeResourcePath("ToResourcePath", toResource, true, true, renameIfExists, false, false, toPath);
      CopyOrMove(fromPath.GetText(), toPath.GetText(), false);
    }

    public string RestoreRevision(string revision, string toResource) {
      var revisionValue = new TextBuffer();
      var toPath = new TextBuffer();
      // Only a "rev:" value is accepted here; the target must be a plain path.
      NormalizeResourcePath("Revision", revision, false, false, false, true, false, revisionValue);
      NormalizeResourcePath("ToResourcePath", toResource, true, false, false, false, false, toPath);
      // Strips the "rev:" prefix, so "rev:a1b2" is sent as "a1b2".
      revisionValue.RemoveStart(4);
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("rev", revisionValue.GetText());
      WriteRaw("path", toPath.GetText());
      HeaderWriter.EndObject();
      SendTextRequest("https://api.dropboxapi.com/2/files/restore", 2, HeaderWriter.GetOutput());
      SetPath("/json/id");
      return NodeText();
    }

    public void RevokeSharedLink(string sharedLink) {
      // RequireValue checks the link before anything is sent.
      RequireValue(sharedLink, "Invalid value provided for SharedLink.");
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("url", sharedLink);
      HeaderWriter.EndObject();
      // The response is not parsed, since no result is returned.
      SendTextRequest("https://api.dropboxapi.com/2/sharing/revoke_shared_link", 2, HeaderWriter.GetOutput(), false);
    }

    /// <summary>
    /// Operation 3 searches under the folder; an empty folder is accepted and then sent as the
    /// search path.
    /// </summary>
    public void SearchResources(string folder, string query) {
      var path = new TextBuffer();
      NormalizeResourcePath("FolderResource", folder, true, true, true, false, true, path);
      ListResources(3, path.GetText(), query);
    }

    /// <summary>
    /// Sends a raw API call to any path below the API base and stores the reply in the upload
    /// buffer; a JSON reply is also handed to OnResponseText as text.
    /// </summary>
    public void SendRequest(string httpMethod, string requestPath, string body) {
      var method = GetMethodCode(httpMethod, 2);
      // Only method codes 1 and 2 pass; the error text names them GET and POST.
      if (method != 1 && method != 2) throw new ServiceException(202, "HttpMethod must be GET or POST.");
      if (GetLength(requestPath) == 0) throw new ServiceException(202, "RequestPath must not be empty.");

      var url = new TextBuffer();
      url.Set("https://api.dropboxapi.com/2");
      // The path is joined with one slash: "files/x" and "/files/x" both become the base plus
      // "/files/x".
      if (!(requestPath[0] == '/')) {
        url.Append('/');
      }
      url.Append(requestPath);
      // An empty body is sent without a content type.
      if (GetLength(body) == 0) omitContentType = true;
      PrepareRequest(false, -1L, false);
      SendTextRequest(url.GetText(), method, body, false);
      StoreResponseBody(uploadContent, false);
      if (IsJsonContent()) {
        var response = new TextBuffer();
        ReadBodyText(response);
        OnResponseText(response);
      }
    }

    /// <summary>
    /// Uploads the content and returns the new file id. The mode is "update" when a revision id is
    /// set, "overwrite" when renaming is off and overwriting is allowed, and "add" otherwise.
    /// </summary>
    public string UploadFile(string resource) {
      var mode = new TextBuffer();
      if (revisionId.Length() > 0) {
        mode.Set("update");
      }
      else if (renameIfExists == false && overwriteAllowed) {
        mode.Set("overwrite");
      }
      else {
        mode.Set("add");
      }
      var path = new TextBuffer();
      // A plain id target is allowed only for update or overwrite, since "add" needs a path.
      NormalizeResourcePath("NewFileResource", resource, true, true, !mode.EqualsIgnoreCase("add"), false, false, path);
      UploadResource(path.GetText(), mode.GetText());
      SetPath("/json/id");
      return NodeText();
    }

    /// <summary>
    /// Long-polls for changes after the stored change marker and returns whether the server reports
    /// any.
    /// </summary>
    public bool WaitForChanges(int timeout) {
      // The wait must be 30 to 480 seconds; any other value throws before a request is made.
      if (timeout < 30 || timeout > 480) throw new ServiceException(202, "Timeout must be a value in the range 30-480 (inclusive).");
      if (changeMarker.Length() == 0) throw new ServiceException(202, "NextChangeMarker must be populated before calling this method.");

      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("cursor", changeMarker.GetText());
      WriteInt("timeout", timeout);
      HeaderWriter.EndObject();
      var changed = false;
      var previousTimeout = this.C();
      try {
        // The request timeout is raised 90 seconds above the poll time, for example 480 becomes
        // 570, and the earlier value is restored in finally even when the call throws.
        SetTimeout(timeout + 90);
        // The long-poll endpoint is called without the authorization body.
        omitAuthorization = true;
        SendTextRequest("https://notify.dropboxapi.com/2/files/list_folder/longpoll", 2, HeaderWriter.GetOutput());
        changed = (PathExists("/json/changes") && IsTrue());
      }
      finally {
        SetTimeout(previousTimeout);
      }
      return changed;
    }

    /// <summary>
    /// Builds the upload "arg" JSON. For a resumable upload with content it is wrapped as a cursor
    /// (session id, offset) plus a commit object; otherwise it is a flat object.
    /// </summary>
    private void BuildUploadArgs(string path, string mode, long length, TextBuffer result) {
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      // The offset is the full length, as the finish call commits all uploaded bytes; an empty
      // session id is error 508.
      if (length > 0L && resumable) {
        if (uploadSessionId.Length() == 0) throw new ServiceException(508, "UploadSessionId must be set before attempting to commit a resumable upload.");

        HeaderWriter.SetNextName("cursor");
        HeaderWriter.BeginObject();
        WriteRaw("session_id", uploadSessionId.GetText());
        WriteLong("offset", length);
        HeaderWriter.EndObject();
        HeaderWriter.SetNextName("commit");
        HeaderWriter.BeginObject();
      }
      WriteRaw("path", path);
      // Update mode is written as an object holding ".tag" and the revision id; other modes are
      // written as a plain string.
      if (Compare(mode, "update") == 0) {
        HeaderWriter.SetNextName("mode");
        HeaderWriter.BeginObject();
        WriteRaw(".tag", mode);
        WriteRaw("update", revisionId.GetText());
        HeaderWriter.EndObject();
      }
      else {
        WriteRaw("mode", mode);
      }
      WriteBool("autorename", renameIfExists);
      // ConvertDate returns the time unchanged when it or the date format is empty.
      WriteStringField("client_modified", ConvertDate(clientModifiedTime.GetText(), dateFormat.GetText(), "yyyy-MM-ddTHH:mm:ssZ"), 2);
      WriteBool("mute", muteFileUploads);
      HeaderWriter.EndObject();
      // Closes the commit object opened for resumable uploads so the outer object ends next.
      if (length > 0L && resumable) {
        HeaderWriter.EndObject();
      }
      result.Set(HeaderWriter.GetOutput());
    }

    /// <summary>
    /// Validates a resource argument against the allowed forms and writes the accepted text to
    /// result, which callers pass in new and empty. Any value that matches no form throws error 604
    /// naming the parameter.
    /// </summary>
    private void NormalizeResourcePath(string parameterName, string value, bool allowPath, bool allowIdPath, bool allowId, bool allowRevision, bool allowEmpty, TextBuffer result) {
      var text = new TextBuffer();
      text.Set(value);
      // One trailing slash is dropped, so "docs/" is checked as "docs" and "/" becomes empty.
      if (text.Length() > 0 && text.CharAt(text.Length() - 1) == '/') {
        text.KeepRange(0, text.Length() - 1);
      }
      // Empty text, id paths, plain ids and revisions are passed through unchanged when their flag
      // allows them.
      if ((allowEmpty && text.Length() == 0) || (allowIdPath && IsIdPath(text.GetText())) || (allowId && IsId(text.GetText())) || (allowRevision && IsRevision(text.GetText()))) {
        result.Set(text.GetText());
        return;
      }
      // A path gets a leading slash when it lacks one: "docs/a.txt" becomes "/docs/a.txt", which
      // passes IsValidPath. A path containing "id:" is rejected.
      if (allowPath && text.Length() > 0) {
        if (!(text.CharAt(0) == '/')) {
          result.Set("/");
        }
        result.Append(text.GetText());
        if (IsValidPath(result.GetText())) return;
        result.Clear();
      }

      text.Format("Invalid value \"%s\" provided for the '%s' parameter.", value, parameterName);
      throw new ServiceException(604, text.GetText());
    }

    /// <summary>
    /// Shared body for copy and move; the fourth field and the endpoint both depend on the copy
    /// flag.
    /// </summary>
    private void CopyOrMove(string fromPath, string toPath, bool copy) {
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("from_path", fromPath);
      WriteRaw("to_path", toPath);
      WriteBool("autorename", renameIfExists);
      WriteBool((copy ? "allow_shared_folder" : "allow_ownership_transfer"), (copy ? allowCopySharedFolders : allowOwnershipTransfers));
      HeaderWriter.EndObject();

      SendTextRequest((copy ? "https://api.dropboxapi.com/2/files/copy_v2" : "https://api.dropboxapi.com/2/files/move_v2"), 2, HeaderWriter.GetOutput());
    }

    /// <summary>
    /// Sends a download request and stores the reply. The caller's extra headers are restored and
    /// EndDownload is called even when the request throws.
    /// </summary>
    private void DownloadFrom(string url, bool directDownload) {
      var headers = new TextBuffer();
      var originalHeaders = new TextBuffer();
      originalHeaders.Set(GetOtherHeaders());
      try {
        SetDownloadMode(directDownload);
        // When resuming, a Range header is added after the existing headers: an offset of 1000
        // adds "Range: bytes=1000-".
        if (transferOffset > 0L) {
          headers.Set(GetOtherHeaders());
          if (headers.Length() > 0 && !headers.EndsWith("\r\n")) {
            headers.Append("\r\n");
          }
          headers.Append("Range: bytes=");
          headers.Append(transferOffset);
          headers.Append("-\r\n");
          SetOtherHeaders(headers.GetText());
        }
        omitContentType = true;
        // Redirects are followed only for direct downloads.
        SetFollowRedirects(directDownload);
        SendTextRequest(url, 2, "", false);
      }
      finally {
        SetOtherHeaders(originalHeaders.GetText());
        EndDownload();
      }
      StoreResponseBody(uploadContent, directDownload);
    }

    /// <summary>
    /// Returns the first cached entry whose id, lower-case path or revision equals the given text,
    /// or null when none matches or the text is empty.
    /// </summary>
    private ResourceMetadata FindCachedResource(string path) {
      if (GetLength(path) == 0) return null;

      var index = 0;
      while (index < resources.Count) {
        var resource = (ResourceMetadata)resources[index];
        if (!(Compare(path, resource.Id()) != 0 && Compare(path, resource.PathLower()) != 0) || Compare(path, resource.Revision()) == 0) return resource;

        index++;
      }
      return null;
    }

    /// <summary>
    /// Fills result from the cache when possible, otherwise with a metadata request.
    /// </summary>
    private void GetCachedMetadata(string path, ResourceMetadata result) {
      var cached = FindCachedResource(path);
      if (cached != null) {
        result.CopyFrom(cached);
      }
      else {
        GetMetadata(path, result);
      }
    }

    /// <summary>
    /// Reformats a date from one pattern to another in UTC; if any of the three strings is empty,
    /// the value is returned unchanged.
    /// </summary>
    private string ConvertDate(string value, string fromFormat, string toFormat) {
      if (GetLength(value) == 0 || GetLength(fromFormat) == 0 || GetLength(toFormat) == 0) return value;

      var date = new DateValue(value, fromFormat);
      return date.FormatUtc(toFormat);
    }

    /// <summary>
    /// Maps "basic" to 0 and "pro" to 1; any other value, including a team type, gives 2.
    /// </summary>
    private int ParseAccountType(string value) {
      if (Compare(value, "basic") == 0) return 0;

      if (Compare(value, "pro") == 0) return 1;

      return 2;
    }

    /// <summary>
    /// Maps the link visibility tag to 0 to 3; any other tag gives 4.
    /// </summary>
    private int ParseVisibility(string value) {
      if (Compare(value, "public") == 0) return 0;

      if (Compare(value, "team_only") == 0) return 1;

      if (Compare(value, "password") == 0) return 2;

      if (Compare(value, "team_and_password") == 0) return 3;

      return 4;
    }

    /// <summary>
    /// Inverse of ParseVisibility; code 0 and unknown codes both give "public", and 4 gives
    /// "shared_folder_only".
    /// </summary>
    private void VisibilityToString(int visibility, TextBuffer result) {
      switch (visibility) {
        case 1:
          result.Set("team_only");
          break;
        case 2:
          result.Set("password");
          break;
        case 3:
          result.Set("team_and_password");
          break;
        case 4:
          result.Set("shared_folder_only");
          break;
        default:
          result.Set("public");
          break;
      }
    }

    /// <summary>
    /// Only 1 ("path") and 2 ("id") are valid; 0 must be resolved by the caller first, as
    /// ListResources does.
    /// </summary>
    private void RevisionsModeToString(int mode, TextBuffer result) {
      if (mode == 1) {
        result.Set("path");
      }
      else if (mode == 2) {
        result.Set("id");
      }
      else throw new ServiceException(508, "Invalid list revisions mode.");
    }

    /// <summary>
    /// 1 searches deleted files; any other value searches active ones.
    /// </summary>
    private void SearchModeToString(int mode, TextBuffer result) {
      if (mode == 1) result.Set("deleted");

      else result.Set("active");
    }

    /// <summary>
    /// Fetches one resource's metadata, including deleted entries when IncludeDeleted is set, and
    /// parses the response root into result.
    /// </summary>
    protected internal void GetMetadata(string path, ResourceMetadata result) {
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      WriteRaw("path", path);
      WriteBool("include_deleted", includeDeleted);
      HeaderWriter.EndObject();
      SendTextRequest("https://api.dropboxapi.com/2/files/get_metadata", 2, HeaderWriter.GetOutput());
      ParseResource("/json", result);
    }

    private void ThumbnailFormatToString(int format, TextBuffer result) {
      if (format == 1) result.Set("png");

      else result.Set("jpeg");
    }

    /// <summary>
    /// 1 and 2 map to the fitting modes; 0 and other values map to "strict".
    /// </summary>
    private void ThumbnailModeToString(int mode, TextBuffer result) {
      switch (mode) {
        case 1:
          result.Set("bestfit");
          break;
        case 2:
          result.Set("fitone_bestfit");
          break;
        default:
          result.Set("strict");
          break;
      }
    }

    /// <summary>
    /// Sizes 0 and 2 to 8 map to fixed dimensions; 1 and any other value give "w64h64".
    /// </summary>
    private void ThumbnailSizeToString(int size, TextBuffer result) {
      switch (size) {
        case 0:
          result.Set("w32h32");
          break;
        case 2:
          result.Set("w128h128");
          break;
        case 3:
          result.Set("w256h256");
          break;
        case 4:
          result.Set("w480h320");
          break;
        case 5:
          result.Set("w640h480");
          break;
        case 6:
          result.Set("w960h640");
          break;
        case 7:
          result.Set("w1024h768");
          break;
        case 8:
          result.Set("w2048h1536");
          break;
        default:
          result.Set("w64h64");
          break;
      }
    }

    /// <summary>
    /// Accepts an empty value, or a value of at least two characters that starts with "/" and
    /// contains no "id:".
    /// </summary>
    private bool IsValidPath(string path) {
      var length = GetLength(path);
      return length == 0 || (length > 1 && CompareStart("/", path, 1) == 0 && !path.Contains("id:"));
    }

    /// <summary>
    /// True for "id:" followed by at least one character and then a slash, such as "id:abc/x";
    /// IndexOf returns -1 when there is no slash after index 4, which fails the test.
    /// </summary>
    private bool IsIdPath(string path) {
      return GetLength(path) > 6 && CompareStart("id:", path, 3) == 0 && !(path.IndexOf('/', 4) < 4);
    }

    /// <summary>
    /// True for "id:" plus at least one character and no slash anywhere, such as "id:abc".
    /// </summary>
    private bool IsId(string path) {
      return GetLength(path) > 3 && CompareStart("id:", path, 3) == 0 && path.IndexOf('/') == -1;
    }

    /// <summary>
    /// True for "rev:" followed by at least one character.
    /// </summary>
    private bool IsRevision(string value) {
      return GetLength(value) > 4 && CompareStart("rev:", value, 4) == 0;
    }

    /// <summary>
    /// Runs one list request: 0 is a folder page, 1 a folder continuation, 2 revisions and 3 a
    /// search. It then decides whether to keep earlier results, parses the entries, and stores the
    /// next cursor.
    /// </summary>
    private void ListResources(int operation, string path, string query) {
      var url = new TextBuffer();
      var value = new TextBuffer();
      var continuing = false;
      base.ResetHeaderWriter();
      HeaderWriter.BeginObject();
      switch (operation) {
        case 0:
        case 1:
          var cursor = new TextBuffer();
          if (operation == 1) {
            continuing = (folderCursor.Length() > 0);
            cursor.CopyFrom(folderCursor);
          }
          else {
            // Operation 0 counts as continuing only with a list cursor; with only a change marker
            // it still sends a continue request but starts a fresh result list.
            continuing = (listCursor.Length() > 0);
            cursor.CopyFrom(continuing == false ? changeMarker : listCursor);
          }
          url.Set("https://api.dropboxapi.com/2/files/list_folder");
          // With a cursor, only that cursor is sent to the continue endpoint; the path and filter
          // options apply to the first page only.
          if (cursor.Length() > 0) {
            url.Append("/continue");
            WriteRaw("cursor", cursor.GetText());
          }
          else {
            WriteRaw("path", path);
            WriteBool("recursive", recurseSubfolders);
            WriteBool("include_deleted", includeDeleted);
            WriteBool("include_mounted_folders", includeMounted);
            if (maxResults > 0) {
              WriteInt("limit", maxResults);
            }
          }
          break;
        case 2:
          // Mode 0 picks from the path: "id:abc" lists by id (2), and "/a.txt" lists by path (1).
          var mode = ((listRevisionsMode != 0) ? listRevisionsMode : (IsId(path) ? 2 : 1));
          url.Set("https://api.dropboxapi.com/2/files/list_revisions");
          RevisionsModeToString(mode, value);
          WriteRaw("path", path);
          WriteRaw("mode", value.GetText());
          if (maxRevisionResults > 0) {
            WriteInt("limit", maxRevisionResults);
          }
          break;
        case 3:
          // A stored search cursor takes priority over the query and path, which are ignored while
          // paging.
          if (searchCursor.Length() > 0) {
            continuing = true;
            url.Set("https://api.dropboxapi.com/2/files/search/continue_v2");
            WriteRaw("cursor", searchCursor.GetText());
          }
          else {
            var items = new StringList();
            url.Set("https://api.dropboxapi.com/2/files/search_v2");
            WriteRaw("query", query);
            HeaderWriter.SetNextName("options");
            HeaderWriter.BeginObject();
            WriteStringField("path", path, 2);
            SearchModeToString(searchMode, value);
            WriteRaw("file_status", value.GetText());
            WriteBool("filename_only", searchFilenameOnly);
            J(fileCategories.GetText(), ",", items);
            WriteArrayIfAny("file_categories", items, 2);
            J(fileExtensions.GetText(), ",", items);
            WriteArrayIfAny("file_extensions", items, 2);
            if (maxSearchResults > 0) {
              WriteInt("max_results", maxSearchResults);
            }
            HeaderWriter.EndObject();
          }
          break;
      }
      HeaderWriter.EndObject();
      SendTextRequest(url.GetText(), 2, HeaderWriter.GetOutput());
      // Earlier results are kept only when pages accumulate, this operation matches the last one
      // and it continued. For example, two operation 0 calls with a list cursor set keep results,
      // but an operation 3 call after operation 0 clears them.
      if (!(base.AccumulatePages && lastListOperation == operation) || !continuing) {
        resources.Clear();
      }
      ParseResources();
      // Revision listings have no cursor to store.
      if (!(operation == 2)) {
        var hasMore = (PathExists("/json/has_more") && IsTrue());
        switch (operation) {
          case 0:
            // has_more decides where the cursor goes: when true it becomes the list cursor; when
            // false it becomes the change marker and the list cursor is emptied.
            SetListCursor(!(hasMore && PathExists("/json/cursor")) ? "" : NodeText());
            SetChangeMarker(!(!hasMore && PathExists("/json/cursor")) ? "" : NodeText());
            break;
          case 1:
            SetFolderCursor(!(hasMore && PathExists("/json/cursor")) ? "" : NodeText());
            break;
          case 3:
            SetSearchCursor(!(hasMore && PathExists("/json/cursor")) ? "" : NodeText());
            break;
        }
      }
      lastListOperation = operation;
    }

    /// <summary>
    /// Copies each account field that exists in the response; absent fields keep their cleared
    /// values.
    /// </summary>
    private void ParseAccount(AccountData target) {
      if (PathExists("/json/country")) {
        target.SetCountry(NodeText());
      }
      if (PathExists("/json/name/display_name")) {
        target.SetDisplayName(NodeText());
      }
      if (PathExists("/json/email")) {
        target.SetEmail(NodeText());
      }
      if (PathExists("/json/name/given_name")) {
        target.SetGivenName(NodeText());
      }
      if (PathExists("/json/root_info/home_path")) {
        target.SetHomePath(NodeText());
      }
      if (PathExists("/json/root_info/home_namespace_id")) {
        target.SetHomeNamespace(NodeText());
      }
      if (PathExists("/json/account_id")) {
        target.SetAccountId(NodeText());
      }
      if (PathExists("/json/name/surname")) {
        target.SetSurname(NodeText());
      }
      if (PathExists("/json/root_info/root_namespace_id")) {
        target.SetRootNamespace(NodeText());
      }
      if (PathExists("/json/team/id")) {
        target.SetTeamId(NodeText());
      }
      if (PathExists("/json/team_member_id")) {
        target.SetTeamMemberId(NodeText());
      }
      if (PathExists("/json/team/name")) {
        target.SetTeamName(NodeText());
      }
      if (PathExists("/json/account_type/.tag")) {
        target.SetAccountType(ParseAccountType(NodeText()));
      }
    }

    /// <summary>
    /// Reads space usage; an individual allocation sets Allocated directly, while a team allocation
    /// sets the team totals and the user's share.
    /// </summary>
    private void ParseSpaceUsage(AccountData target) {
      if (PathExists("/json/used")) {
        target.SetUsed(ReadLong());
      }
      // SetPath is used instead of PathExists, so a missing tag is compared as whatever NodeText
      // returns.
      SetPath("/json/allocation/.tag");
      if (Compare("individual", NodeText()) == 0) {
        if (PathExists("/json/allocation/allocated")) {
          target.SetAllocated(ReadLong());
        }
      }
      else {
        if (PathExists("/json/allocation/allocated")) {
          target.SetTeamAllocated(ReadLong());
        }
        if (PathExists("/json/allocation/used")) {
          target.SetTeamUsed(ReadLong());
        }
        if (PathExists("/json/allocation/user_within_team_space_allocated")) {
          target.SetAllocated(ReadLong());
        }
        // When the team gives no per-user allocation, the team allocation is used as the user's.
        if (target.Allocated() == 0L) {
          target.SetAllocated(target.TeamAllocated());
        }
      }
    }

    /// <summary>
    /// Parses either search matches or folder and revision entries, appends each to the results and
    /// fires one event per entry.
    /// </summary>
    private void ParseResources() {
      var path = new TextBuffer();
      // A top-level is_deleted flag marks every entry of this response as deleted.
      var deleted = (PathExists("/json/is_deleted") && IsTrue());
      var matches = PathExists("/json/matches");
      if (!matches) {
        SetPath("/json/entries");
      }
      var count = ChildCount();
      var index = 1;
      while (!(index > count)) {
        var resource = new ResourceMetadata();
        // Indexes start at 1: the second search match is read from
        // "/json/matches/[2]/metadata/metadata".
        path.Format(matches ? "/json/matches/[%d]/metadata/metadata" : "/json/entries/[%d]", index);
        ParseResource(path.GetText(), resource);
        if (deleted) {
          resource.SetDeleted(true);
        }
        resources.Add(resource);
        FireResourceList(resource.Id(), resource.Name(), resource.PathLower(), resource.ItemType(), resource.ModifiedTime(), resource.Size(), resource.Sharing(), resource.Revision(), resource.ContentHash(), resource.Deleted());
        index++;
      }
    }

    /// <summary>
    /// Fills result from the JSON object at path; only files get dates, hash, size and revision.
    /// </summary>
    private void ParseResource(string path, ResourceMetadata result) {
      var text = new TextBuffer();
      var isFile = true;
      if (PathExistsWithSuffix(path, "/.tag")) {
        text.Set(NodeText());
        result.SetDeleted(text.EqualsIgnoreCase("deleted"));
        // Any tag other than "folder", including "deleted", counts as a file (item type 0).
        isFile = (text.EqualsIgnoreCase("folder") == false ? true : false);
      }
      result.SetItemType((isFile ? 0 : 1));
      if (PathExistsWithSuffix(path, "/name")) {
        result.SetName(NodeText());
      }
      if (PathExistsWithSuffix(path, "/path_lower")) {
        result.SetPathLower(NodeText());
      }
      // Deleted entries keep only name, path and the deleted flag.
      if (result.Deleted()) return;

      if (PathExistsWithSuffix(path, "/id")) {
        result.SetId(NodeText());
      }
      result.SetSharing(0);
      if (PathExistsWithSuffix(path, "/sharing_info")) {
        // Sharing is 2 for traverse-only or 3 for no-access folders, else 1 when read-only, else
        // 0; the folder tests come first, so they win over read_only.
        if (isFile == false && PathExistsWithSuffix(path, "/sharing_info/traverse_only") && IsTrue()) {
          result.SetSharing(2);
        }
        else if (isFile == false && PathExistsWithSuffix(path, "/sharing_info/no_access") && IsTrue()) {
          result.SetSharing(3);
        }
        else if (PathExistsWithSuffix(path, "/sharing_info/read_only") && IsTrue()) {
          result.SetSharing(1);
        }
        if (isFile == false && PathExistsWithSuffix(path, "/sharing_info/shared_folder_id")) {
          result.SetSharedFolderId(NodeText());
        }
        if (PathExistsWithSuffix(path, "/sharing_info/parent_shared_folder_id")) {
          result.SetParentSharedFolderId(NodeText());
        }
      }
      // Folders stop here.
      if (!isFile) return;

      if (PathExistsWithSuffix(path, "/client_modified")) {
        result.SetClientModified(ConvertDate(NodeText(), "yyyy-MM-ddTHH:mm:ssZ", dateFormat.GetText()));
      }
      if (PathExistsWithSuffix(path, "/export_info/export_as")) {
        result.SetExportAs(NodeText());
      }
      if (PathExistsWithSuffix(path, "/content_hash")) {
        result.SetContentHash(NodeText());
      }
      if (PathExistsWithSuffix(path, "/server_modified")) {
        result.SetServerModified(ConvertDate(NodeText(), "yyyy-MM-ddTHH:mm:ssZ", dateFormat.GetText()));
      }
      // The server revision gets the "rev:" prefix, and an empty one is skipped, so the result
      // matches what HasPath and RestoreRevision accept.
      if (PathExistsWithSuffix(path, "/rev")) {
        text.Set("rev:");
        text.Append(NodeText());
        if (text.Length() > 4) {
          result.SetRevision(text.GetText());
        }
      }
      if (PathExistsWithSuffix(path, "/size")) {
        result.SetSize(ReadLong());
      }
    }

    /// <summary>
    /// Appends each entry of "/json/links" to the shared link list, using 1-based indexes, and
    /// fires one event per link.
    /// </summary>
    private void ParseSharedLinks() {
      var path = new TextBuffer();
      SetPath("/json/links");
      var count = ChildCount();
      var index = 1;
      while (!(index > count)) {
        var link = new SharedLinkInfo();
        path.Format("/json/links/[%d]", index);
        ParseSharedLink(path.GetText(), link);
        sharedLinks.Add(link);
        FireSharedLinkList(link.Expires(), link.Id(), link.Name(), link.Path(), link.ItemType(), link.Visibility(), link.Url());
        index++;
      }
    }

    private void ParseSharedLink(string path, SharedLinkInfo result) {
      // A link without a tag throws error 600, which stops the parse of the remaining links.
      if (!PathExistsWithSuffix(path, "/.tag")) throw new ServiceException(600, "Cannot parse shared link.");

      // Only the "file" tag gives type 0; any other tag is treated as a folder.
      result.SetItemType((Compare("file", NodeText()) == 0 ? 0 : 1));
      if (PathExistsWithSuffix(path, "/link_permissions/can_revoke")) {
        result.SetCanRevoke(IsTrue());
      }
      if (PathExistsWithSuffix(path, "/expires")) {
        result.SetExpires(NodeText());
      }
      if (PathExistsWithSuffix(path, "/id")) {
        result.SetId(NodeText());
      }
      if (PathExistsWithSuffix(path, "/name")) {
        result.SetName(NodeText());
      }
      if (PathExistsWithSuffix(path, "/path_lower")) {
        result.SetPath(NodeText());
      }
      if (PathExistsWithSuffix(path, "/url")) {
        result.SetUrl(NodeText());
      }
      if (PathExistsWithSuffix(path, "/link_permissions/resolved_visibility/.tag")) {
        result.SetVisibility(ParseVisibility(NodeText()));
      }
    }

    /// <summary>
    /// Replaces the id part of an id path with the resource's lower-case path: "id:abc/sub" becomes
    /// "/docs/sub" when id:abc resolves to "/docs". Other values are left as they are.
    /// </summary>
    private void ResolveIdPath(TextBuffer path) {
      if (IsIdPath(path.GetText()) == false) return;

      var id = new TextBuffer();
      var metadata = new ResourceMetadata();
      id.Set(path.GetText());
      id.KeepRange(0, id.IndexOf('/'));
      GetMetadata(id.GetText(), metadata);
      path.Replace(id.GetText(), metadata.PathLower());
    }

    /// <summary>
    /// Uploads in one request, or in chunks when resumable and there is content. The content type,
    /// extra headers and response mode are saved and restored in finally, and any temporary
    /// encryption file is removed.
    /// </summary>
    private void UploadResource(string path, string mode) {
      // Resuming past offset zero needs the session id from the earlier chunks.
      if (resumable && transferOffset > 0L && uploadSessionId.Length() == 0) throw new ServiceException(609, "UploadSessionId must be set before attempting to resume an upload.");

      ForgetUploadFile();
      var tempFile = new TextBuffer();
      var usedTempFile = false;
      var length = GetUploadSize(uploadContent);
      // With encryption enabled, the content or stream is encrypted into a temporary file, and the
      // upload length becomes that file's size.
      if ((length > 0L || CurrentUploadStream != null) && EncryptionEnabled()) {
        MakeTempFile(tempFile);
        ApplyEncryption(tempFile.GetText(), true, uploadContent, CurrentUploadStream);
        usedTempFile = true;
        length = GetFileSize(tempFile.GetText());
      }
      var contentType = new TextBuffer();
      var headers = new TextBuffer();
      var timeout = GetResponseMode();
      try {
        contentType.Set(GetRequestContentType());
        headers.Set(GetOtherHeaders());
        ClearParams();
        SetRequestContentType("application/octet-stream");
        N = true;
        var args = new TextBuffer();
        // The chunks are sent first, then the finish call commits them with the path and mode; the
        // session id is cleared afterwards so the next upload starts a new session.
        if (length > 0L && resumable) {
          SetResponseMode(0);
          UploadInFragments(length, uploadContent, tempFile.GetText());
          BuildUploadArgs(path, mode, length, args);
          AddParam("arg", args.GetText());
          SendTextRequest("https://content.dropboxapi.com/2/files/upload_session/finish", 2, "");
          uploadSessionId.Clear();
        }
        else {
          BuildUploadArgs(path, mode, length, args);
          AddParam("arg", args.GetText());
          UploadSimple(length, tempFile.GetText());
        }
      }
      finally {
        if (usedTempFile) RemoveTempFile(tempFile.GetText());
        SetRequestContentType(contentType.GetText());
        SetOtherHeaders(headers.GetText());
        SetResponseMode(timeout);
        N = false;
        ResetRequestFlags();
      }
    }

    /// <summary>
    /// Sends the whole upload to the upload endpoint, either as the in-memory bytes or through the
    /// plain request path when SendsBufferedData returns false. ClearUploadFile runs even on
    /// failure.
    /// </summary>
    private void UploadSimple(long length, string file) {
      try {
        SetUploadLength(length);
        var sendContent = SendsBufferedData(file);
        if (sendContent) {
          SendRequestContent("https://content.dropboxapi.com/2/files/upload", 2, uploadContent.ToArray(), uploadContent.Length(), true);
        }
        else {
          SendTextRequest("https://content.dropboxapi.com/2/files/upload", 2, "");
        }
      }
      finally {
        ClearUploadFile();
      }
    }

    /// <summary>
    /// Sends one chunk of a resumable upload and advances transferOffset by its length.
    /// </summary>
    protected internal override void UploadSessionChunk(ByteBuffer chunk, long offset) {
      // No session id means this is the first chunk: it goes to the start endpoint and its JSON
      // reply supplies the id.
      var starting = (uploadSessionId.Length() == 0);
      if (!starting) {
        var args = new TextBuffer();
        // Later chunks pass the session and the current offset; after a 4096-byte first chunk, the
        // second is sent with offset 4096.
        args.Format("{\"cursor\":{\"session_id\":\"%s\",\"offset\":%lld}}", uploadSessionId.GetText(), transferOffset);
        AddParam("arg", args.GetText());
      }
      SendRequestContent(starting ? "https://content.dropboxapi.com/2/files/upload_session/start" : "https://content.dropboxapi.com/2/files/upload_session/append_v2", 2, chunk.ToArray(), chunk.Length(), starting);
      if (starting) {
        if (!PathExists("/json/session_id")) throw new ServiceException(600, "Failed to create upload session.");

        uploadSessionId.Set(NodeText());
      }
      transferOffset += chunk.Length();
    }

    /// <summary>
    /// Builds the request URL: it trims the given URL, adds the AddRequestHeader pairs and any
    /// query already in the URL to the pending parameters, then appends them all URL-encoded.
    /// </summary>
    private void BuildUrl(string url, TextBuffer result) {
      result.Set(url);
      result.Trim();
      // With skipping enabled, the trimmed URL is used as it is.
      if (skipQueryParameters) return;

      var index = 0;
      while (index < requestHeaders.Count) {
        var header = (NameValuePair)requestHeaders[index];
        AddParam(header.GetName(), header.GetValue());
        index++;
      }
      // An existing query is moved into the parameters: "path?a=1&b" yields a=1 and b with an
      // empty value.
      var queryStart = result.IndexOf('?');
      if (queryStart > -1) {
        var parts = new StringList();
        J(result.SubstringFrom((queryStart + 1)), "&", parts);
        result.KeepRange(0, queryStart);
        var name = new TextBuffer();
        var value = new TextBuffer();
        for (var part = 0; part < parts.GetCount(); part++) {
          name.Set(parts.Get(part));
          var separator = name.IndexOf('=');
          // A part with no "=" or ending in "=" is added whole as the name with an empty value; a
          // part starting with "=" is skipped.
          if (separator < 0 || !(separator < name.Length() - 1)) {
            value.Clear();
          }
          else if (separator > 0) {
            value.Set(name.SubstringFrom((separator + 1)));
            name.KeepRange(0, separator);
          }
          else continue;

          AddParam(name.GetText(), value.GetText());
        }
      }
      // The first parameter opens with "?" and the rest are joined with "&".
      for (var parameter = 0; parameter < pendingParams.Count; parameter++) {
        var pair = (NameValuePair)pendingParams[parameter];
        result.Append((parameter > 0 ? '&' : '?'));
        result.AppendUrlEncoded(pair.GetName());
        result.Append('=');
        result.AppendUrlEncoded(pair.GetValue());
      }
    }

    /// <summary>
    /// Common send path. It attaches the access token, applies the one-shot omit flags, builds the
    /// URL, posts the content, then restores what it changed and clears the post data and flags.
    /// </summary>
    protected internal override void SendRequestContent(string url, int method, byte[] content, int length, bool parseResponse) {
      // A negative length means the whole array.
      if (length < 0) length = content.Length;

      // The token is used only when no body was set by the caller. Automatic refresh fetches a new
      // token first when the helper reports it as enabled.
      if (oauth.HasAccessToken() && !omitAuthorization && requestBody.Length() == 0) {
        if (oauth.IsAutomaticRefresh()) oauth.FetchAccessToken(false);

        base.SetRequestBody(oauth.GetAccessToken());
      }
      var fullUrl = new TextBuffer();
      var savedBody = new TextBuffer();
      var savedContentType = new TextBuffer();
      try {
        // The body is blanked for this request only; it is restored in finally when the saved
        // value is non-empty.
        if (omitAuthorization) {
          savedBody.Set(base.GetRequestBody());
          base.SetRequestBody("");
        }
        if (omitContentType) {
          savedContentType.Set(GetRequestContentType());
          SetRequestContentType("");
        }
        BuildUrl(url, fullUrl);
        SetRequestUrl(fullUrl.GetText());
        SetPostData(content, 0, length);
        PerformRequest(method, parseResponse);
      }
      finally {
        if (savedBody.Length() > 0) {
          base.SetRequestBody(savedBody.GetText());
        }
        if (savedContentType.Length() > 0) {
          SetRequestContentType(savedContentType.GetText());
        }
        if (!this.N) ClearParams();

        ClearPostData();
        ResetRequestFlags();
      }
    }

    /// <summary>
    /// Clears this client's one-shot flags, then the base flags.
    /// </summary>
    protected internal override void ResetRequestFlags() {
      omitAuthorization = false;
      omitContentType = false;
      skipQueryParameters = false;
      base.ResetRequestFlags();
    }

    /// <summary>
    /// Turns an error reply into a ServiceException: "Server Error [tag]", followed by the user
    /// message or the error summary. Token errors give 603 and all others 600.
    /// </summary>
    protected internal override void HandleServerError(TextBuffer response) {
      var message = new TextBuffer();
      base.ResetContentWriter();
      try {
        base.ContentWriter.AppendInput(response.GetText());
        base.ContentWriter.Parse();
        base.ContentWriter.SelectPath("/json/error/.tag");
        message.Format("Server Error [%s]", NodeText());
        if (PathExists("/json/user_message")) {
          message.AppendFormat(": %s", NodeText());
        }
        else if (PathExists("/json/error_summary")) {
          message.AppendFormat(": %s", NodeText());
          message.Append('.');
        }
      }
      catch (System.Exception) {
        // If the reply is not parseable JSON, the raw text is appended to whatever message was
        // built so far.
        message.Append(response.GetText());
      }
      // Both invalid and expired tokens map to 603, which separates authorization failures from
      // other server errors.
      if (message.Contains("invalid_access_token") || message.Contains("expired_access_token")) {
        throw new ServiceException(603, message.GetText());
      }
      throw new ServiceException(600, message.GetText());
    }

    /// <summary>
    /// Forwards chunk progress to the owner; the interrupt array lets the sink return a request to
    /// stop.
    /// </summary>
    public override void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt) {
      if (eventSink != null) {
        eventSink.FireFragmentComplete(fragment, fragmentCount, interrupt);
      }
    }

    /// <summary>
    /// The "extra" argument receives the content hash when called from the parsing methods.
    /// </summary>
    public void FireResourceList(string id, string name, string path, int type, string modifiedTime, long size, int sharing, string revision, string extra, bool deleted) {
      if (eventSink != null) {
        eventSink.FireResourceList(id, name, path, type, modifiedTime, size, sharing, revision, extra, deleted);
      }
    }

    public void FireSharedLinkList(string expires, string id, string name, string path, int type, int visibility, string url) {
      if (eventSink != null) {
        eventSink.FireSharedLinkList(expires, id, name, path, type, visibility, url);
      }
    }
  }
}
