/*
 * Sends folder, copy, shared-link, metadata, embed-link, delete, download and current-user
 * requests for the storage client, and reads their results from the response. Each method
 * validates its ids, builds a path with AppendResourcePath or a JSON body on the shared JsonBody,
 * sends it with SendCommandAsync, and then reads the parsed response. StartNewRequest is called
 * before any JsonBody writes. The methods share client state such as versionId, downloadType,
 * retryAfter, skipQueryParameters and headers added with AddHeader. Where an empty parent or
 * resource id is allowed, it falls back to "d:0".
 */
using System.Threading.Tasks;

namespace CloudStorage {

internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {

/// <summary>
/// Builds {"name": folderName, "parent": {"id": parentId}} with the id's prefix stripped, posts it
/// to the folders endpoint and returns the id parsed from the response.
/// </summary>
private async Task<string> CreateFolderAsync(string folderName, string parentId)
{
CheckNotEmpty(folderName, "FolderName must be specified when calling this method.");
this.ValidateParameter("ParentId", parentId, false, true, true);
StartNewRequest();
await this.JsonBody.BeginObjectAsync();
await WriteJsonStringAsync("name", folderName);
await this.JsonBody.WriteNameAsync("parent");
await this.JsonBody.BeginObjectAsync();
// An empty parentId becomes "d:0" before StripResourcePrefix is applied to it.
await WriteJsonStringAsync("id", StripResourcePrefix(GetLength(parentId) > 0 ? parentId : "d:0"));
await this.JsonBody.EndObjectAsync();
await this.JsonBody.EndObjectAsync();
await this.SendCommandAsync("https://api.box.com/2.0/folders", 2, this.JsonBody.ToJson());
string result = await ParseResourceIdAsync(false);
return result;
}

private async Task<string> CopyResourceAsync(string resourceId, string parentId, string name)
{
this.ValidateParameter("ResourceId", resourceId, true, true, false);
this.ValidateParameter("ParentId", parentId, false, true, true);
TextBuffer2 request = new TextBuffer2();
// hasFile is computed once and used twice: to choose the "version" value and to tell
// ParseResourceIdAsync what kind of id to read.
bool hasFile = this.IsFileId(resourceId);
AppendResourcePath("/copy", resourceId, request);
StartNewRequest();
await this.JsonBody.BeginObjectAsync();
await this.WriteJsonPropertyAsync("name", name, 2);
await this.JsonBody.WriteNameAsync("parent");
await this.JsonBody.BeginObjectAsync();
await WriteJsonStringAsync("id", StripResourcePrefix(GetLength(parentId) > 0 ? parentId : "d:0"));
await this.JsonBody.EndObjectAsync();
// Only file copies pass the current versionId text; folder copies pass an empty string.
await this.WriteJsonPropertyAsync("version", hasFile ? this.versionId.GetText() : "", 2);
await this.JsonBody.EndObjectAsync();
await this.SendCommandAsync(request.GetText(), 2, this.JsonBody.ToJson());
string result = await ParseResourceIdAsync(hasFile);
return result;
}

private async Task<string> CreateSharedLinkAsync(string resourceId)
{
this.ValidateParameter("ResourceId", resourceId, true, true, true);
// An empty resourceId is replaced by "d:0", and the link is then read from shared_link/url in the
// response.
await SetFolderAsync(GetLength(resourceId) > 0 ? resourceId : "d:0", false);
SelectPath("/json/shared_link/url");
return this.GetResponseText();
}

private async Task RemoveMetadataAsync(string resourceId, string scope, string template)
{
this.ValidateParameter("ResourceId", resourceId, true, true, false);
// Empty arguments take defaults, so RemoveMetadataAsync("f:1", "", null) calls
// MetadataUpdateAsync("f:1", "global", "properties", false).
await MetadataUpdateAsync(resourceId, GetLength(scope) > 0 ? scope : "global", GetLength(template) > 0 ? template : "properties", false);
}

private async Task<string> GetExpiringEmbedLinkAsync(string fileId)
{
this.ValidateParameter("FileId", fileId, true, false, false);
TextBuffer2 query = new TextBuffer2();
AppendResourcePath("", fileId, query);
AddHeader("fields", "expiring_embed_link");
// The requested fields go in through AddHeader, and this flag is set before the send.
skipQueryParameters = true;
await this.SendCommandAsync(query.GetText(), 1, "");
SelectPath("/json/expiring_embed_link/url");
return W();
}

private async Task UpdateMetadataAsync(string resourceId, string scope, string template)
{
this.ValidateParameter("ResourceId", resourceId, true, true, false);
TextBuffer2 query = new TextBuffer2();
AppendResourcePath("/metadata", resourceId, query);
// With scope "enterprise" and an empty template, "/enterprise/properties" is appended after the
// "/metadata" path.
query.AppendFormat("/%s/%s", GetLength(scope) > 0 ? scope : "global", GetLength(template) > 0 ? template : "properties");
await this.SendCommandAsync(query.GetText(), 6, "");
}

private async Task DeleteFolderAsync(string folderId)
{
this.ValidateParameter("ResourceId", folderId, true, true, false);
FileRequestOptions options = new FileRequestOptions();
TextBuffer2 query = new TextBuffer2();
TextBuffer2 headers = new TextBuffer2();
TextBuffer2 parentQuery = new TextBuffer2();
// FetchItem fills options before the request is built, so the "/trash" choice and the If-Match
// value come from the item's current data.
await FetchItem(folderId, options);
AppendResourcePath("", folderId, query);
// The current extra headers are saved here and restored in the finally block with Reset, so this
// call's If-Match header does not stay set after the request, even when the send throws.
parentQuery.Set(base.GetOtherHeaders());
try
{
if (options.bE()) {query.Append("/trash");}
if (GetLength(options.v()) > 0) {headers.Format("If-Match: %s\r\n", options.v());}
// Only folder ids get the recursive flag.
if (IsFolderId(folderId)) {AddHeader("recursive", "true");}
base.SetOtherHeaders(headers.GetText());
await this.SendCommandAsync(query.GetText(), 6, "");
}
finally {
                base.SetOtherHeaders(parentQuery.GetText());Reset();
}
}

internal async Task DownloadFileAsync(string fileId)
{
if (GetLength(fileId) == 0) throw new ApiException(604, "FileId must be specified when calling this method.");
if (!IsFileId(fileId)) throw new ApiException(607, "The specified resource is a folder and cannot be downloaded.");
TextBuffer2 path = new TextBuffer2();
// Stays -1 for thumbnails, because the size is only read before a content download.
long expectedSize = -1L;
bool useThumbnail;
if (downloadType == 0)
{
long contentLength = await ReadSizeAsync(fileId, versionId.GetText());
expectedSize = contentLength;
path.Set("/content");
AddHeaderIfValue("version", versionId.GetText());
useThumbnail = true;
}
else
{
TextBuffer2 thumbnailQuery = new TextBuffer2();
r(thumbnailFormat, thumbnailQuery);
path.Format("/thumbnail.%s", thumbnailQuery.GetText());
W(thumbnailSize, thumbnailQuery);
// Both minimum dimensions use the same text that W builds from thumbnailSize.
AddHeader("min_height", thumbnailQuery.GetText());
AddHeader("min_width", thumbnailQuery.GetText());
// Cleared before the request so that a value from an earlier call cannot set off the error below.
retryAfter.Clear();
useThumbnail = false;
}

TextBuffer2 query = new TextBuffer2();
AppendResourcePath(path.GetText(), fileId, query);
await DownloadRangeAsync(query.GetText(), useThumbnail, expectedSize);
// The Retry-After check runs only when downloadType is exactly 1, and any non-empty value throws
// error 700.
if (downloadType == 1) {
   retryAfter.Set(GetHeaderValue("Retry-After"));
   if (retryAfter.Length() > 0) throw new ApiException(700, "The thumbnail is not ready yet; retry the request later.");
}

}

private async Task GetCurrentUserAsync()
{
skipQueryParameters = true;
AddHeader("fields", defaultAccountFields.GetText());
await this.SendCommandAsync("https://api.box.com/2.0/users/me", 1, "");
// dca is passed to LoadUserInfo only after dca.U() has run.
dca.U();
await LoadUserInfo(dca);
}

private async Task ReloadResourceAsync(string fileId)
{
this.ValidateParameter("ResourceId", fileId, true, true, true);
FileRequestOptions item = new FileRequestOptions();
await RefreshFolder(GetLength(fileId) > 0 ? fileId : "d:0", item);
// webhookList is emptied and then holds only the refreshed item before its twelve values are
// passed to FireResourceList.
webhookList.Clear();
webhookList.Add(item);
FireResourceList(item.I(), item.bR(), item.q(), item.bl(), item.D(), item.Z(), item.bq(), item.bI(), item.v(), item.l(), item.bE(), item.bC());
}

}
}
