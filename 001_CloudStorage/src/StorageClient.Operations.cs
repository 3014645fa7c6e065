using System.Threading.Tasks;

namespace CloudStorage {

internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {

private async Task<string> CreateFolderAsync(string folderName, string parentId)
{
jy(folderName, "FolderName must be specified when calling this method.");
this.U("ParentId", parentId, false, true, true);
K();
await this.dud.Lq();
await i("name", folderName);
await this.dud.W("parent");
await this.dud.Lq();
// An empty parent ID falls back to "d:0".
await i("id", mp(((CharsetHolder)this).W(parentId) > 0 ? parentId : "d:0"));
await this.dud.LE();
await this.dud.LE();
await this.T("https://api.box.com/2.0/folders", 2, this.dud.r());
string result = await mb(false);
return result;
}

private async Task<string> CopyResourceAsync(string resourceId, string parentId, string name)
{
this.U("ResourceId", resourceId, true, true, false);
this.U("ParentId", parentId, false, true, true);
TextBuffer2 request = new TextBuffer2();
bool hasFile = this.mq(resourceId);
p("/copy", resourceId, request);
K();
await this.dud.Lq();
await this.f("name", name, 2);
await this.dud.W("parent");
await this.dud.Lq();
await i("id", mp(((CharsetHolder)this).W(parentId) > 0 ? parentId : "d:0"));
await this.dud.LE();
// Only files send a version; for folders the value is empty.
await this.f("version", hasFile ? this.dct.K() : "", 2);
await this.dud.LE();
await this.T(request.K(), 2, this.dud.r());
string result = await mb(hasFile);
return result;
}

private async Task<string> CreateSharedLinkAsync(string resourceId)
{
this.U("ResourceId", resourceId, true, true, true);
await ep(((CharsetHolder)this).W(resourceId) > 0 ? resourceId : "d:0", false);
v("/json/shared_link/url");
return ((ClientBase)this).I();
}

private async Task RemoveMetadataAsync(string resourceId, string scope, string template)
{
this.U("ResourceId", resourceId, true, true, false);
// An empty scope defaults to "global" and an empty template to "properties".
await x(resourceId, ((CharsetHolder)this).W(scope) > 0 ? scope : "global", ((CharsetHolder)this).W(template) > 0 ? template : "properties", false);
}

private async Task<string> GetExpiringEmbedLinkAsync(string fileId)
{
this.U("FileId", fileId, true, false, false);
TextBuffer2 query = new TextBuffer2();
p("", fileId, query);
jR("fields", "expiring_embed_link");
dcz = true;
await this.T(query.K(), 1, "");
v("/json/expiring_embed_link/url");
return W();
}

private async Task UpdateMetadataAsync(string resourceId, string scope, string template)
{
this.U("ResourceId", resourceId, true, true, false);
TextBuffer2 query = new TextBuffer2();
p("/metadata", resourceId, query);
// Uses the same scope and template defaults as RemoveMetadataAsync.
query.M("/%s/%s", ((CharsetHolder)this).W(scope) > 0 ? scope : "global", ((CharsetHolder)this).W(template) > 0 ? template : "properties");
await this.T(query.K(), 6, "");
}

private async Task DeleteFolderAsync(string folderId)
{
this.U("ResourceId", folderId, true, true, false);
FileRequestOptions options = new FileRequestOptions();
TextBuffer2 query = new TextBuffer2();
TextBuffer2 headers = new TextBuffer2();
TextBuffer2 parentQuery = new TextBuffer2();
await f(folderId, options);
p("", folderId, query);
// Saves the current headers before the If-Match line is added, so the finally block can put them
// back.
parentQuery.S(tC());
try
{
// With the trash option set, the delete targets the item's /trash path.
if (options.bE()) {query.v("/trash");}
// If-Match is sent only when the options hold a non-empty value for it.
if (((CharsetHolder)this).W(options.v()) > 0) {headers.I("If-Match: %s\r\n", options.v());}
if (mN(folderId)) {jR("recursive", "true");}
ih(headers.K());
await this.T(query.K(), 6, "");
}
finally {ih(parentQuery.K());GE();
}
}

internal async Task DownloadFileAsync(string fileId)
{
if (((CharsetHolder)this).W(fileId) == 0) throw new ApiException(604, "FileId must be specified when calling this method.");
// Folders are rejected before any request is built.
if (!mq(fileId)) throw new ApiException(607, "The specified resource is a folder and cannot be downloaded.");
TextBuffer2 path = new TextBuffer2();
// Stays -1 on the thumbnail path, where no size is fetched in advance.
long expectedSize = -1L;
bool useThumbnail;
if (dck == 0)
{
long contentLength = await ee(fileId, dct.K());
expectedSize = contentLength;
path.S("/content");
jM("version", dct.K());
useThumbnail = true;
}
else
{
TextBuffer2 thumbnailQuery = new TextBuffer2();
r(A, thumbnailQuery);
path.I("/thumbnail.%s", thumbnailQuery.K());
W(dcs, thumbnailQuery);
jR("min_height", thumbnailQuery.K());
jR("min_width", thumbnailQuery.K());
dcq.D();
useThumbnail = false;
}

TextBuffer2 query = new TextBuffer2();
p(path.K(), fileId, query);
await Y(query.K(), useThumbnail, expectedSize);
if (dck == 1) {
   // A non-empty Retry-After header after a thumbnail request means the image is not ready yet, so
   // the call fails with 700 instead of returning.
   dcq.S(cW("Retry-After"));
   if (dcq.W() > 0) throw new ApiException(700, "The thumbnail is not ready yet; retry the request later.");
}

}

private async Task GetCurrentUserAsync()
{
dcy = true;
jR("fields", dcj.K());
await this.T("https://api.box.com/2.0/users/me", 1, "");
dca.U();
await mC(dca);
}

private async Task ReloadResourceAsync(string fileId)
{
this.U("ResourceId", fileId, true, true, true);
FileRequestOptions item = new FileRequestOptions();
await T(((CharsetHolder)this).W(fileId) > 0 ? fileId : "d:0", item);
// Cleared first so the list holds only the freshly loaded item.
dcd.Clear();
dcd.Add(item);
FireResourceList(item.I(), item.bR(), item.q(), item.bl(), item.D(), item.Z(), item.bq(), item.bI(), item.v(), item.l(), item.bE(), item.bC());
}

}
}
