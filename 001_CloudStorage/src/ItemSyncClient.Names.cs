using System.Threading.Tasks;

namespace CloudStorage {
  /// <summary>
  /// ItemSyncClient's other half: the second names under which its other files reach its fields and
  /// methods. Lists: items (shareItems), links the share links (shareLinks), userList the users (users), esv
  /// the permissions (permissionList); answerId the id an answer gives (responseId), linkUri the new link's URI (newLinkUri), authorizer the
  /// OAuth state, ics the scratch text (ExtraBuffer), chunk the chunk being sent (chunkData), encryptedPath the encrypted
  /// copy's path (encryptedCopyPath); the user fields of UpdateUser (y/firstName, etl/lastName, V/company) and the new
  /// folder's name (etq/folderName) are userFirstName, userLastName, userCompany and newFolderName. Each command's answer is
  /// read by the list readers below (pW/pI items, m links, pU users, pA permissions).
  /// </summary>
  internal partial class ItemSyncClient {
    private int permissionIndex;

    private ObjectList2 items { get { return shareItems; } }
    private ObjectList2 links { get { return shareLinks; } }
    private ObjectList2 userList { get { return users; } }
    private ObjectList2 esv { get { return permissionList; } }
    private ObjectList2 permissions { get { return permissionList; } }
    private int ety { get { return permissionIndex; } set { permissionIndex = value; } }
    private TextBuffer2 answerId { get { return responseId; } }
    private TextBuffer2 linkUri { get { return newLinkUri; } }
    private TextBuffer2 etq { get { return newFolderName; } }
    private TextBuffer2 folderName { get { return newFolderName; } }
    private new TextBuffer2 y { get { return userFirstName; } }
    private TextBuffer2 firstName { get { return userFirstName; } }
    private TextBuffer2 etl { get { return userLastName; } }
    private TextBuffer2 lastName { get { return userLastName; } }
    private new TextBuffer2 V { get { return userCompany; } }
    private TextBuffer2 company { get { return userCompany; } }
    private TextBuffer2 encryptedPath { get { return encryptedCopyPath; } }
    private TextBuffer2 ics { get { return ExtraBuffer; } }
    private ByteBuffer2 chunk { get { return chunkData; } }
    private ByteBuffer2 uploadData { get { return bodyBuffer; } }
    private OAuthAuthorizer authorizer { get { return oauthHelper; } }
    private ContactFieldSink contact { get { return requestOptions; } }
    private PermissionOptionsData newPermission { get { return createPermissionOptions; } }
    /// <summary>A resumable (chunked) upload is sent as a streamed one.</summary>
    private bool streamedUpload { get { return AutoCloseFlag; } }
    private TextBuffer2 localFile { get { return new TextBuffer2(GetLocalFile()); } }

    private void pd() { EnsureSubdomainSet(); }
    /// <summary>Ends a request: its headers and parameters are dropped once its answer is read.</summary>
    private void GE() { ResetRequest(); }
    private void jy(string value, string message) { CheckNotEmpty(value, message); }
    private void Y(string id, int kind) { ValidateItemId(id, kind); }
    private ItemDetailWriter FindItem(string id) { return FindShareItem(id); }
    private LinkOptionsData FindLink(string id) { return FindShareLink(id); }
    private int py(string type) { return ParseItemType(type); }
    private string pB() { return GetTransferMode(); }
    private void L(ByteBuffer2 data, string file, TextBuffer2 hash) { ComputeMd5(data, file, hash); }
    /// <summary>SearchPageSize.</summary>
    private int g() { return GetSearchPageSize(); }
    private new void U(int value) { SetSearchPageSize(value); }
    private new void U(bool decrypt, long contentLength, bool startProgress) { BeginTransferCore(decrypt, contentLength, startProgress); }
    private Task a(ByteBuffer2 data, bool decrypt) { return StartUploadAsync(data, decrypt); }
    private void ce(TextBuffer2 body) { ReadBodyText(body); }
    private Task Gs(TextBuffer2 body) { return SendBodyAsync(body); }
    private Task ExecuteCommandAsync(int operation) { return RunCommandAsync(operation); }
    private Task pe() { return RunSyncAsync(); }
    private Task ReadJoinedPathAsync(string path, string name, TextBuffer2 output) { return ReadCombinedAsync(path, name, output); }
    /// <summary>True when the answer has a value at path followed by name.</summary>
    private Task<bool> t(string path, string name) { return TryReadAsync(path + name); }

    // The fields of one entry of an answer.
    private Task J(string path, ItemDetailWriter item) { return PrepareItemAsync(path, item); }
    private Task i(string path, ItemDetailWriter item) { return LoadItemPropertiesAsync(path, item); }
    private Task n(string path, LinkOptionsData link) { return LoadLinkPropertiesAsync(path, link); }
    private Task f(string path, ContactFieldSink user) { return LoadContactPropertiesAsync(path, user); }
    private Task a(string path, PermissionOptionsData permission) { return LoadPermissionPropertiesAsync(path, permission); }

    // The entries of an answer, one reader a kind: each adds its entry to its list and raises its event.
    private Task pW(string path) { return AddItemAsync(path); }
    private Task ProcessSharesAsync(string path) { return AddItemAsync(path); }
    private Task pI(string path) { return FetchItemAsync(path); }
    private Task m(string path, bool notify) { return AddLinkAsync(path, notify); }
    private Task ProcessLinkAsync(string path, bool notify) { return AddLinkAsync(path, notify); }
    private Task pU(string path) { return AddUserAsync(path); }
    private Task ProcessUsersAsync(string path) { return AddUserAsync(path); }
    private Task pA(string path) { return AddPermissionAsync(path); }
    private Task ProcessEntitiesAsync(string path) { return AddPermissionAsync(path); }

    // The lists of an answer ("odata.count" entries under "value").
    private Task ReadTokenAsync(string path) { return CollectItemPathsAsync(path); }
    private Task WriteTokenAsync(string path) { return AccumulateItemPathsAsync(path); }
    private Task ExchangeCodeAsync(string path) { return PageItemPathsAsync(path); }
    private Task ClearTokenAsync(string path) { return BatchItemPathsAsync(path); }
    private Task RefreshSessionAsync() { return CountPartialResultsAsync(); }

    // Request and answer steps of SendRequestAsync and the upload.
    private TextDecoder textEncoder { get { return awn; } }
    private JsonTextWriter jsonWriter { get { return RequestJson; } }
    private readonly JsonErrorReader jsonReader = new JsonErrorReader();
    private void SetRequestBody(byte[] body) { SetPostData(body); }
    private void SetCustomMethod(string method) { iC(method); }
    private void ReadResponseBody(TextBuffer2 body) { ReadBodyText(body); }
    private string GetResponseContentType() { return GetHeaderValue("Content-Type"); }
    private Task SendDeleteAsync(string url) { return DeleteAsync(url); }
    private Task SendHeadAsync(string url) { return HeadAsync(url); }
    private Task WritePropertyAsync(string name, string value) { return WriteStringPropertyAsync(name, value); }
    private void K(string algorithm, string file, ByteBuffer2 data, ByteBuffer2 fallback, bool closeStream, bool hex, TextBuffer2 output) { ComputeFileHash(algorithm, file, data, fallback, closeStream, hex, output); }
    private void SetTransferSize(long length) { BeginProgress(length); }
    /// <summary>A download's and a custom request's answer (SendRequest) are kept for their caller; the others are
    /// dropped once read.</summary>
    private bool keepResponse { get { return downloading || customMethod.Length() > 0; } }
    private bool downloading;
    private void ResetResponse() { FlushBuffer(); }
    private void FinishRequest() { LogTransfer(); }

    /// <summary>Selects the answer's value at key; false when the answer has none.</summary>
    private Task<bool> TryReadAsync(string key) {
      if (!ResponseJson.HasXPath(key)) return Task.FromResult(false);
      ResponseJson.SelectXPath(key);
      return Task.FromResult(true);
    }

    /// <summary>Reads the file to upload (path, else the upload stream) into the upload buffer; false when there
    /// is neither.</summary>
    private async Task<bool> LoadFileAsync(string path) {
      if (GetLength(path) > 0) {
        bodyBuffer.Load(System.IO.File.ReadAllBytes(path));
        return true;
      }
      if (UploadStream == null) return false;
      System.IO.MemoryStream copy = new System.IO.MemoryStream();
      await UploadStream.CopyToAsync(copy);
      bodyBuffer.Load(copy.ToArray());
      return true;
    }

    /// <summary>Reads a JSON error answer (its code and message).</summary>
    private sealed class JsonErrorReader {
      private readonly XmlReader reader = new XmlReader();
      private string input = "";
      private bool selected;
      public void SetInput(string text) { input = text ?? ""; }
      public Task ParseAsync() { return reader.ParseAsync(input); }
      public void SetXPath(string path) {
        selected = reader.HasXPath(path);
        if (selected) reader.SelectXPath(path);
      }
      public string GetXText() { return selected ? reader.GetXText() : ""; }
    }

    // The calls of the public Sharefile component that its other files do not hold.
    /// <summary>Lists a folder's items (GET Items(id)/Children): Items and ItemList.</summary>
    internal async Task ListItemsAsync(string folderId) {
      pd();
      if (folderId == null) throw new ApiException(202, "Folder id can not be null when calling this method.");
      itemId.Set(folderId);
      await ExecuteCommandAsync(6);
    }

    /// <summary>Reads one item (GET Items(id)): Items and ItemList.</summary>
    internal async Task GetItemInfoAsync(string id) {
      pd();
      jy(id, "Item id must be set before calling this method.");
      itemId.Set(id);
      itemPath.Clear();
      await ExecuteCommandAsync(5);
    }

    /// <summary>Uploads the local file (or the upload data) into a folder as fileName; returns the new item's id.</summary>
    internal Task<string> UploadFileAsync(string fileName, string folderId) { return CreateFileAsync(fileName, folderId); }

    /// <summary>Downloads a file item (GET Items(id)/Download) to the local file, else into the item data.</summary>
    internal async Task DownloadFileAsync(string id) {
      pd();
      jy(id, "Item id must be set before calling this method.");
      itemId.Set(id);
      bodyBuffer.Reset();
      BeginTransfer(true);
      downloading = true;
      try {
        await ExecuteCommandAsync(9);
        await StartUploadAsync(bodyBuffer, true);
      } finally {
        downloading = false;
        FinishTransfer();
      }
    }

    /// <summary>Deletes an item (DELETE Items(id)).</summary>
    internal async Task DeleteItemAsync(string id) {
      pd();
      jy(id, "Item id must be set before calling this method.");
      itemId.Set(id);
      await ExecuteCommandAsync(3);
    }

    /// <summary>The ShareFile API's address: the setting CloudStorageShareFileURL (environment variable, else
    /// appSettings key), else the account's "https://[SUBDOMAIN].sf-api.com/sf/v3".</summary>
    private static string ServiceUrl() {
      string setting = S3RestClient.Setting("CloudStorageShareFileURL");
      return string.IsNullOrEmpty(setting) ? "https://[SUBDOMAIN].sf-api.com/sf/v3" : setting.TrimEnd('/');
    }
  }

  /// <summary>The names under which ItemSyncClient reaches the request writers and the HTTP sender.</summary>
  internal static class ShareFileRequests {
    /// <summary>Appends a number as text.</summary>
    public static void l(this ByteBuffer2 buffer, long number) { buffer.Append(number.ToString(System.Globalization.CultureInfo.InvariantCulture)); }
    public static Task BeginObjectAsync(this JsonTextWriter writer) {
      writer.StartObject(null);
      return Task.FromResult(0);
    }
    public static Task EndObjectAsync(this JsonTextWriter writer) {
      writer.EndObject();
      return Task.FromResult(0);
    }
    public static Task SendGetAsync(this HttpRequestSender sender, string url) { return sender.GetAsync(url); }
    public static Task SendPutAsync(this HttpRequestSender sender, string url) { return sender.PutAsync(url); }
    public static Task SendPostAsync(this HttpRequestSender sender, string url) {
      sender.SetUrl(url);
      return sender.PostAsync();
    }
  }
}
