/*
 * Holds the upload and error-reporting part of StorageClient, plus plain value holders and a
 * family of event sinks. UploadFragmentAsync refreshes the token if needed, builds the request URL
 * and body, and sends it with retries. Its cleanup puts back any saved headers and resets the
 * client whether or not the send succeeded. ThrowErrorResponseAsync turns a JSON error body into
 * an ApiException with code 603, 702 or 600. TransferState, ItemFilter, FileRequestOptions and
 * RemoteItem keep their text in TextBuffer2 fields. Each sink derived from EventSinkBase passes
 * listing callbacks to a FileDownloader as OnListItem calls, often after dropping a prefix or a
 * trailing slash.
 */
namespace CloudStorage {
using System.Threading.Tasks;
using System;
using System.Linq;

internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {
/// <summary>
/// Runs as one pass of setup, send and cleanup; the finally block also runs when the send or the
/// URL building throws.
/// </summary>
protected internal override async Task UploadFragmentAsync(string path, int offset, byte[] buffer, int count, bool isLast) {
// A negative count means the whole buffer; for example, a count of -1 with a 4096-byte buffer
// sends 4096 bytes. A count of zero or more is used as given.
if (count < 0) count = buffer.Length;
// The token is refreshed only when the token manager is enabled, userAgentBuilder is empty and the
// token is expired. An unexpired token skips the refresh, but SetUserId still runs.
if(tokenManager.IsEnabled()) {
if(userAgentBuilder.Length() == 0) {
if(tokenManager.IsExpired()) {
await this.tokenManager.RefreshAsync(false);
}
SetUserId(tokenManager.GetUserId());
}
}
TextBuffer2 url = new TextBuffer2();
TextBuffer2 headers = new TextBuffer2();
try {
 // When authorized, the current other headers are saved in headers and cleared for this request.
 // The finally block writes them back if the saved text was not empty.
 if(this.isAuthorized) {
headers.Set(GetOtherHeaders());
SetOtherHeaders("");
}
// BuildRequestUrl writes into the url buffer, which is then handed to SetRequestUrl as a string.
BuildRequestUrl(path, url);
SetRequestUrl(url.GetValue());
// The body is the first count bytes of buffer, starting at index 0. The offset parameter is not
// used for slicing; it goes only to SendWithRetryAsync.
SetRequestBody(buffer, 0, count);
await SendWithRetryAsync(offset, isLast);
} finally {
if(headers.Length() > 0) {
SetOtherHeaders(headers.GetValue());
}
// Logs are cleared unless LogRequestResponse is set. LogTransfer then runs, and Reset comes last,
// so the client is reset even after a failed send.
if (!LogRequestResponse) ClearLogs();
LogTransfer();
Reset();
}
}

/// <summary>
/// Never returns normally; every path ends in a throw. The message takes the form "Server Error
/// [code]", with ": message" added when that node exists.
/// </summary>
public async  Task ThrowErrorResponseAsync(TextBuffer2 response) {
TextBuffer2 message;
 message = new TextBuffer2();
ResetResponse();
try {
jsonParser.Load(response.GetValue());
await jsonParser.ParseAsync();
// GetNodeValue reads whichever node was selected last, so here it yields the /json/code value.
jsonParser.SelectPath("/json/code");
message.SetFormat(
"Server Error [%s]", new object[]{ GetNodeValue() } );
// For a body of {"code":"x","message":"y"}, the text becomes "Server Error [x]: y". When there is
// no message node, only the bracket part remains.
if(await HasNodeAsync(
"/json/message"))
{
message.AppendFormat(
": %s", new object[]{ GetNodeValue() } );
}
} catch(System.Exception) {
// Any failure while parsing appends the raw response. If the failure came after SetFormat, the
// bracket part is already in message and the raw text follows it.
message.Append( response.GetRaw() );
}
// The auth markers are checked first, so a message holding both "invalid_grant" and "[trashed]"
// gives 603. The check looks for substrings anywhere in the text, including in raw fallback text.
if(message.Contains("unauthorized") || message.Contains("invalid_grant") || message.Contains("access_denied_insufficient_permissions")) throw new ApiException(603, message.GetValue());
// The brackets come from the format string, so a code of exactly "trashed" produces this match and
// code 702.
if(message.Contains("[trashed]")) throw new ApiException(702, message.GetValue());
// Any message not matched above, including raw fallback text, becomes code 600.
throw new ApiException(600, message.GetValue());
}

}

internal sealed partial class TransferState : System.ICloneable {
private long size = 0;
private int kind = 0;
private int attempts = 0;
private long offset = 0;
private long total = 0;
/// <summary>
/// Text fields are created once and only cleared by Reset, never replaced, so the getters always
/// have a buffer to read from.
/// </summary>
private TextBuffer2 id = new TextBuffer2();
private TextBuffer2 path = new TextBuffer2();
private TextBuffer2 name = new TextBuffer2();
private TextBuffer2 localPath = new TextBuffer2();
private TextBuffer2 status = new TextBuffer2();
private TextBuffer2 url = new TextBuffer2();
private TextBuffer2 etag = new TextBuffer2();
private TextBuffer2 hash = new TextBuffer2();
private TextBuffer2 error = new TextBuffer2();
/// <summary>
/// Calls Reset so a new instance starts with the same zero and empty values as one that has been
/// reset.
/// </summary>
public TransferState() {
Reset();
}
/// <summary>
/// Sets all five numbers back to zero and clears all nine text buffers. The buffers themselves are
/// kept, not recreated.
/// </summary>
public void Reset() {
size = (0);
kind = (0);
attempts = (0);
offset = (0);
total = (0);
id.Clear();
path.Clear();
name.Clear();
localPath.Clear();
status.Clear();
url.Clear();
etag.Clear();
hash.Clear();
error.Clear();
}

public string GetId() {
return id.GetValue();
}

public void SetId(string value) {
id.Set(value);
}

public string GetPath() {
return path.GetValue();
}

public void SetPath(string value) {
path.Set(value);
}

public string GetName() {
return name.GetValue();
}

public void SetName(string value) {
name.Set(value);
}

public string GetLocalPath() {
return localPath.GetValue();
}

public void SetLocalPath(string value) {
localPath.Set(value);
}

public string GetStatus() {
return status.GetValue();
}

public void SetStatus(string value) {
status.Set(value);
}

public long GetSize() {
return size;
}

public void SetSize(long value) {
size = value;
}

public string GetUrl() {
return url.GetValue();
}

public void SetUrl(string value) {
url.Set(value);
}

public string GetEtag() {
return etag.GetValue();
}

public void SetEtag(string value) {
etag.Set(value);
}

public string GetHash() {
return hash.GetValue();
}

public void SetHash(string value) {
hash.Set(value);
}

public int GetKind() {
return kind;
}

public void SetKind(int value) {
kind = value;
}

public int GetAttempts() {
return attempts;
}

public void SetAttempts(int value) {
attempts = value;
}

public string GetError() {
return error.GetValue();
}

public void SetError(string value) {
error.Set(value);
}

public long GetOffset() {
return offset;
}

public void SetOffset(long value) {
offset = value;
}

public long GetTotal() {
return total;
}

public void SetTotal(long value) {
total = value;
}

/// <summary>
/// Shallow copy through MemberwiseClone. Numbers are copied by value, and each TextBuffer2 field is
/// copied as its field value, so if TextBuffer2 is a class the clone shares those buffers with the
/// original.
/// </summary>
public object Clone() {
return this.MemberwiseClone();
}

}

internal sealed partial class ItemFilter : System.ICloneable {
private int mode = 0;
private int flags = 0;
private TextBuffer2 includePattern = new TextBuffer2();
private TextBuffer2 excludePattern = new TextBuffer2();
private TextBuffer2 scope = new TextBuffer2();
private TextBuffer2 itemType = new TextBuffer2();
private TextBuffer2 template = new TextBuffer2();
private TextBuffer2 value = new TextBuffer2();
public ItemFilter() {
ResetFilter();
}
/// <summary>
/// Zeroes mode and flags and clears all six text buffers. The constructor calls it, so new and
/// reset filters are the same.
/// </summary>
public void ResetFilter() {
mode=(0);
flags=(0);
includePattern.Clear();
excludePattern.Clear();
scope.Clear();
itemType.Clear();
template.Clear();
value.Clear();
}

/// <summary>
/// Each of itemType, includePattern and excludePattern that is non-empty must equal, through
/// EqualsText, the matching argument. An empty field accepts any value. With only itemType "file"
/// set, Matches("file","a","b") is true and Matches("folder","a","b") is false. Mode, flags, scope,
/// template and value are not consulted.
/// </summary>
internal bool Matches(string typeValue, string includeValue, string excludeValue) {
if((itemType.Length() == 0 || itemType.EqualsText(typeValue)) && (includePattern.Length() == 0 || includePattern.EqualsText(includeValue)) && (excludePattern.Length() == 0 || excludePattern.EqualsText(excludeValue))) {
return true;
}
return false;
}

public string GetIncludePattern() {
return includePattern.GetValue();
}

public void SetIncludePattern(string text) {
includePattern.Set(text);
}

public string GetExcludePattern() {
return excludePattern.GetValue();
}

public void SetExcludePattern(string text) {
excludePattern.Set(text);
}

public int GetMode() {
return mode;
}

public void SetMode(int number) {
mode = number;
}

public string GetScope() {
return scope.GetValue();
}

public void SetScope(string text) {
scope.Set(text);
}

public string GetItemType() {
return itemType.GetValue();
}

public void SetItemType(string text) {
itemType.Set(text);
}

public string GetTemplate() {
return template.GetValue();
}

public void SetTemplate(string text) {
template.Set(text);
}

public string GetValue() {
return value.GetValue();
}

public void SetValue(string text) {
value.Set(text);
}

public int GetFlags() {
return flags;
}

public void SetFlags(int number) {
flags = number;
}
/// <summary>
/// Shallow MemberwiseClone, as in TransferState, so text buffer fields are copied as references,
/// not deep-copied.
/// </summary>
public object Clone() {
return this.MemberwiseClone();
}

}

internal sealed partial class FileRequestOptions : System.ICloneable {
private int type = 0;
private bool isEmailRequired = false;
private bool isDescriptionRequired = false;
private long size = 0;
private int accessLevel = 0;
private bool isEnabled = false;
private int role = 0;
private TextBuffer2 title = new TextBuffer2();
private TextBuffer2 description = new TextBuffer2();
private TextBuffer2 status = new TextBuffer2();
private TextBuffer2 folderId = new TextBuffer2();
private TextBuffer2 expiresAt = new TextBuffer2();
private TextBuffer2 url = new TextBuffer2();
private TextBuffer2 etag = new TextBuffer2();
private TextBuffer2 createdAt = new TextBuffer2();
private TextBuffer2 createdBy = new TextBuffer2();
private TextBuffer2 updatedAt = new TextBuffer2();
private TextBuffer2 updatedBy = new TextBuffer2();
private TextBuffer2 address = new TextBuffer2();
private TextBuffer2 targetId = new TextBuffer2();
private TextBuffer2 targetType = new TextBuffer2();
private TextBuffer2 triggers = new TextBuffer2();
private TextBuffer2 name = new TextBuffer2();
private TextBuffer2 message = new TextBuffer2();
private TextBuffer2 password = new TextBuffer2();
private TextBuffer2 permissions = new TextBuffer2();
private TextBuffer2 ownerId = new TextBuffer2();
private TextBuffer2 id = new TextBuffer2();
/// <summary>
/// Reset sets every field to zero, false or an empty buffer, so no getter needs a null check.
/// </summary>
public FileRequestOptions() {
this.Reset();
}
public void Reset() {
type = (0);
isEmailRequired=(false);
isDescriptionRequired=(false);
size=(0);
accessLevel=(0);
isEnabled=(false);
role=(0);
title.Clear();
description.Clear();
status.Clear();
folderId.Clear();
expiresAt.Clear();
url.Clear();
etag.Clear();
createdAt.Clear();
createdBy.Clear();
updatedAt.Clear();
updatedBy.Clear();
address.Clear();
targetId.Clear();
targetType.Clear();
triggers.Clear();
name.Clear();
message.Clear();
password.Clear();
permissions.Clear();
ownerId.Clear();
id.Clear();
}

public string GetTitle() {
return title.GetValue();
}

public void SetTitle(string value) {
title.Set(value);
}

public string GetDescription() {
return description.GetValue();
}

public void SetDescription(string value) {
description.Set(value);
}

public string GetStatus() {
return status.GetValue();
}

public void SetStatus(string value) {
status.Set(value);
}

public string GetFolderId() {
return folderId.GetValue();
}

public void SetFolderId(string value) {
folderId.Set(value);
}

public string GetExpiresAt() {
return expiresAt.GetValue();
}

public void SetExpiresAt(string value) {
expiresAt.Set(value);
}

public string GetUrl() {
return url.GetValue();
}

public void SetUrl(string value) {
url.Set(value);
}

public string GetEtag() {
return etag.GetValue();
}

public void SetEtag(string value) {
etag.Set(value);
}

public string GetCreatedAt() {
return createdAt.GetValue();
}

public void SetCreatedAt(string value) {
createdAt.Set(value);
}

public string GetCreatedBy() {
return createdBy.GetValue();
}

public void SetCreatedBy(string value) {
createdBy.Set(value);
}

public string GetUpdatedAt() {
return updatedAt.GetValue();
}

public void SetUpdatedAt(string value) {
updatedAt.Set(value);
}

public string GetUpdatedBy() {
return updatedBy.GetValue();
}

public void SetUpdatedBy(string value) {
updatedBy.Set(value);
}

public string GetAddress() {
return address.GetValue();
}

public void SetAddress(string value) {
address.Set(value);
}

public string GetTargetId() {
return targetId.GetValue();
}

public void SetTargetId(string value) {
targetId.Set(value);
}

public string GetTargetType() {
return targetType.GetValue();
}

public void SetTargetType(string value) {
targetType.Set(value);
}

public string GetTriggers() {
return triggers.GetValue();
}

public void SetTriggers(string value) {
triggers.Set(value);
}

public string GetName() {
return name.GetValue();
}

public void SetName(string value) {
name.Set(value);
}

/// <summary>
/// Returns the type field; SetType is its setter, and CopyFrom uses this pair.
/// </summary>
public int GetType2() {
return type;
}

public void SetType(int value) {
type = value;
}

public bool GetIsEmailRequired() {
return isEmailRequired;
}

public void SetIsEmailRequired(bool value) {
isEmailRequired = value;
}

public string GetMessage() {
return message.GetValue();
}

public void SetMessage(string value) {
message.Set(value);
}

public string GetPassword() {
return password.GetValue();
}

public void SetPassword(string value) {
password.Set(value);
}

public bool GetIsDescriptionRequired() {
return isDescriptionRequired;
}

public void SetIsDescriptionRequired(bool value) {
isDescriptionRequired = value;
}

public long GetSize() {
return size;
}

public void SetSize(long value) {
size = value;
}

public int GetAccessLevel() {
return accessLevel;
}

public void SetAccessLevel(int value) {
accessLevel = value;
}

public string GetPermissions() {
return permissions.GetValue();
}

public void SetPermissions(string value) {
permissions.Set(value);
}

public bool GetIsEnabled() {
return isEnabled;
}

public void SetIsEnabled(bool value) {
isEnabled = value;
}

public string GetOwnerId() {
return ownerId.GetValue();
}

public void SetOwnerId(string value) {
ownerId.Set(value);
}

public int GetRole() {
return role;
}

public void SetRole(int value) {
role = value;
}

public string GetId() {
return id.GetValue();
}

public void SetId(string value) {
id.Set(value);
}
/// <summary>
/// Shallow copy; unlike CopyFrom, any TextBuffer2 object is shared with the original instead of
/// being rewritten.
/// </summary>
public object Clone() {
return this.MemberwiseClone();
}

/// <summary>
/// Copies all 28 fields through the setters, so text goes into this instance's own buffers by Set
/// rather than sharing the other's buffers. A null other throws on the first getter call.
/// </summary>
public void CopyFrom(FileRequestOptions other) {
 SetTitle(other.GetTitle());
 SetDescription(other.GetDescription());
 SetStatus(other.GetStatus());
 SetFolderId(other.GetFolderId());
 SetExpiresAt(other.GetExpiresAt());
 SetUrl(other.GetUrl());
 SetEtag(other.GetEtag());
 SetCreatedAt(other.GetCreatedAt());
 SetCreatedBy(other.GetCreatedBy());
 SetUpdatedAt(other.GetUpdatedAt());
 SetUpdatedBy(other.GetUpdatedBy());
 SetAddress(other.GetAddress());
 SetTargetId(other.GetTargetId());
 SetTargetType(other.GetTargetType());
 SetTriggers(other.GetTriggers());
 SetName(other.GetName());
 SetType(other.GetType2());
 SetIsEmailRequired(other.GetIsEmailRequired());
 SetMessage(other.GetMessage());
 SetPassword(other.GetPassword());
 SetIsDescriptionRequired(other.GetIsDescriptionRequired());
 SetSize(other.GetSize());
 SetAccessLevel(other.GetAccessLevel());
 SetPermissions(other.GetPermissions());
 SetIsEnabled(other.GetIsEnabled());
 SetOwnerId(other.GetOwnerId());
 SetRole(other.GetRole());
 SetId(other.GetId());
}

}

internal sealed class RemoteItem : System.ICloneable {
private long size = 0;
private bool isFolder = false;
private TextBuffer2 name = new TextBuffer2();
private TextBuffer2 path = new TextBuffer2();
private TextBuffer2 modifiedTime = new TextBuffer2();
/// <summary>
/// Text fields come from the field initializers and stay empty, since this type has no setters.
/// </summary>
public RemoteItem() {
isFolder = (false);
size = (0);
}
/// <summary>
/// The only way to give a RemoteItem values; the class exposes getters only, so its own members
/// never change it after construction.
/// </summary>
public RemoteItem(string itemName, string itemPath, bool folder, long itemSize, string modified) {
name.Set(itemName);
path.Set(itemPath);
isFolder = (folder);
size = (itemSize);
modifiedTime.Set(modified);
}

public string GetName() {
return name.GetValue();
}

public string GetPath() {
return path.GetValue();
}

public long GetSize() {
return size;
}

public bool IsFolder() {
return isFolder;
}

public string GetModifiedTime() {
return modifiedTime.GetValue();
}
/// <summary>
/// Shallow copy like the other Clone methods in this file.
/// </summary>
public object Clone() {
return this.MemberwiseClone();
}

}

internal  abstract class EventSinkBase {
/// <summary>
/// May be null; every Fire method checks it before calling.
/// </summary>
protected internal FileDownloader Target;
public EventSinkBase(FileDownloader target) {
Target = target;
}

/// <summary>
/// The base never cancels; the sinks below override it to follow their owner's transfer state.
/// </summary>
protected internal  virtual bool IsCancelled() {
return false;
}

/// <summary>
/// Start, end and transfer events are dropped while IsCancelled is true. Error, log, progress and
/// SSL events are forwarded whenever Target is set.
/// </summary>
public void FireEndTransfer(int direction) {
if(Target != null && !IsCancelled()) Target.OnEndTransfer(direction);
}

public void FireError(int errorCode, string description) {
if ( Target != null ) Target.OnError(errorCode, description);
}

/// <summary>
/// Does nothing, so the interrupt array is left as the caller passed it; FireHeader below is also
/// empty.
/// </summary>
public void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt) {
}

public void FireHeader(string field, string value) {
}

public void FireLog(int logLevel, string message, string logType) {
if (Target != null) Target.OnLog(logLevel, message, logType);
}

public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
if ( Target != null ) Target.OnProgress(direction, bytesTransferred, totalBytes, percentDone);
}

/// <summary>
/// The accept array is passed through as is, so any value Target writes into it is seen by the
/// caller.
/// </summary>
public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
if ( Target != null ) Target.OnSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
}

public void FireSSLStatus(string message) {
if ( Target != null ) Target.OnSSLStatus(message);
}

public void FireStartTransfer(int direction) {
if(Target!=null && !IsCancelled()) Target.OnStartTransfer(direction);
}

public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
if(Target!=null && !IsCancelled()) Target.OnTransfer(direction, bytesTransferred, percentDone, text);
}

}

internal sealed class BlobEventSink : EventSinkBase, IStorageComponent, ICertificateHolder, ICloudClient {
private AzureBlobStore owner;
public BlobEventSink(FileDownloader target) : base(target) {
}
public void SetFilter(AzureBlobStore value) {
this.owner = value;
}

protected internal override bool IsCancelled() {
// Cancelled only when an owner is set and it is not transferring; with no owner it never cancels.
return (owner != null && !owner.IsTransferring());
}

/// <summary>
/// Skips the entry equal to the prefix, then strips a trailing slash, which marks a folder, then
/// removes the prefix. With prefix "docs/", the name "docs/img/" becomes the folder "img", and
/// "docs/" itself is skipped. The prefix check runs before the slash is stripped.
/// </summary>
public void FireBlobList(string name, string snapshot, int blobType, string contentType, long contentLength, string contentMD5, string etag, string lastModified, string leaseState, bool isDeleted, bool isCurrentVersion, int accessTier) {
if ( Target != null && !owner.IsFlagged) {
TextBuffer2 prefix = new TextBuffer2();
prefix.Set(owner.GetPrefix());
if(prefix.EqualsText(name)) return;
bool isFolder = name.EndsWith("/", System.StringComparison.Ordinal);
if(isFolder) name = StringUtil2.Substring(name, 0, name.Length - 1);
if(prefix.Length() > 0 && name.StartsWith(prefix.GetValue(), System.StringComparison.Ordinal)) name = StringUtil2.SubstringFrom(name, prefix.Length());
Target.OnListItem(name, isFolder, contentLength, lastModified,  "" );
}
}

public void FireBlockList(string name, int size, int blockType) {
}

/// <summary>
/// Containers are always reported as folders with size 0. This method does not check IsFlagged.
/// </summary>
public void FireContainerList(string name, string lastModified, string etag, bool hasMetadata, int publicAccess) {
if ( Target != null ) Target.OnListItem(name, true, 0, lastModified,  "" );
}

public void FireMetadataList(string name, string value, string blobName, string snapshot, string containerName) {
}

/// <summary>
/// Follows the same steps as FireBlobList, but reports size 0 and an empty modified time.
/// </summary>
public void FirePrefixList(string name) {
if ( Target != null && !owner.IsFlagged) {
TextBuffer2 prefix = new TextBuffer2();
prefix.Set(owner.GetPrefix());
if(prefix.EqualsText(name)) return;
bool isFolder = name.EndsWith("/", System.StringComparison.Ordinal);
if(isFolder) name = StringUtil2.Substring(name, 0, name.Length - 1);
if(prefix.Length() > 0 && name.StartsWith(prefix.GetValue(), System.StringComparison.Ordinal)) name = StringUtil2.SubstringFrom(name, prefix.Length());
Target.OnListItem(name, isFolder, 0, "",  "" );
}
}

}

internal sealed class ResourceEventSink : EventSinkBase, IFileEvents, ICertificateHolder, ICloudClient {
private AzureFileStore owner;
public ResourceEventSink(FileDownloader target) : base(target) {
}
public void SetFilter(AzureFileStore value) {
owner = value;
}

protected internal override bool IsCancelled() {
return (owner != null && !owner.IsTransferring());
}

/// <summary>
/// A resourceType of 1 is reported as a folder; other types become files.
/// </summary>
public void FireResourceList(string name, string url, string parentPath, int resourceType, string etag, long size, string lastModified) {
if ( Target != null && !owner.IsFlagged) Target.OnListItem(name, resourceType == 1, size, "",  "" );
}

public void FireShareList(string name, string url, string etag, int quota) {
// Shares are listed as folders with size 0.
if ( Target != null && !owner.IsFlagged) Target.OnListItem(name, true, 0, "",  "" );
}

}

internal sealed class FileEventSink : EventSinkBase, IUploadSource, ICertificateHolder, ICloudClient {
private BucketClient owner;
public FileEventSink(FileDownloader target) : base(target) {
}
public void SetFilter(BucketClient value) {
owner = value;
}

protected internal override bool IsCancelled() {
return (owner != null && !owner.IsTransferring());
}

public void FireAppKeyList(string keyId, string keyName, string capabilities, string bucketId, string namePrefix, long expiration) {
}

public void FireBucketList(string bucketId, string bucketName, string bucketType, long revision) {
// Listings are suppressed while the owner's transaction is open, rather than by an IsFlagged
// check.
if ( Target != null && !owner.IsTransactionOpen) Target.OnListItem(bucketName, true, 0, "",  "" );
}

/// <summary>
/// The folder flag comes from action being "folder", not from the name; the trailing slash is
/// removed only for folders. With prefix "a/", the name "a/b/" and action "folder" become "b". The
/// upload timestamp is turned into text by owner.FormatTimestamp.
/// </summary>
public void FireFileList(string fileId, string name, string bucketId, long size, string contentType, long uploadTimestamp, long contentLength, string action, string sha1) {
if ( Target != null && !owner.IsTransactionOpen) {
TextBuffer2 prefix = new TextBuffer2();
prefix.Set(owner.GetPrefix());
if(prefix.EqualsText(name)) return;
bool isFolder = action.Equals("folder");
if(isFolder && name.EndsWith("/", System.StringComparison.Ordinal)) name = StringUtil2.Substring(name, 0, name.Length - 1);
if(prefix.Length() > 0 && name.StartsWith(prefix.GetValue(), System.StringComparison.Ordinal)) name = StringUtil2.SubstringFrom(name, prefix.Length());
Target.OnListItem(name, isFolder, size, owner.FormatTimestamp(uploadTimestamp), "" );
}
}

public void FireMetadataList(string fileId, string fileName, string key, string value) {
}

public void FirePartList(int partNumber, string fileId, long size, long uploadTimestamp, string sha1) {
}

}

internal sealed class MetadataEventSink : EventSinkBase, IFileResource, ICertificateHolder, ICloudClient {
private IMetadataOwner owner;
public MetadataEventSink(FileDownloader target) : base(target) {
}
public void SetFilter(IMetadataOwner value) {
owner = value;
}

protected internal override bool IsCancelled() {
// The owner must also be a TransferBase; otherwise the cast throws InvalidCastException.
return (owner != null && !((TransferBase)owner).IsTransferring());
}

public void FireMetadataList(string resourceId, string scope, int index, string template, string key, string value) {
}

public void FireResourceList(string id, string name, string parentId, int resourceType, string createdTime, string modifiedTime, long size, string ownerId, string sharedLink, string etag, bool isTrashed, string description) {
// Uses modifiedTime as the listed time, and resourceType 1 as the folder test.
if ( Target != null && !owner.IsFlagged) Target.OnListItem(name, resourceType == 1, size, modifiedTime,  "" );
}

}

internal sealed class SharedLinkEventSink : EventSinkBase, IDropboxListing, ICertificateHolder, ICloudClient {
private ISharedLinkOwner owner;
public SharedLinkEventSink(FileDownloader target) : base(target) {
}
public void SetFilter(ISharedLinkOwner value) {
owner = value;
}

protected internal override bool IsCancelled() {
// Checks the owner's transfer state directly, so any ISharedLinkOwner works here.
return (owner != null && !owner.IsTransferring());
}

public void FireResourceList(string id, string name, string path, int resourceType, string modifiedTime, long size, int flags, string revision, string hash, bool isShared) {
// Forwards every entry; this sink has no flag check.
if ( Target != null ) Target.OnListItem(name, resourceType == 1, size, modifiedTime,  "" );
}

public void FireSharedLinkList(string id, string name, string path, string url, int visibility, int access, string expires) {
}

}

internal sealed class DriveEventSink : EventSinkBase, IDriveFileOperations, ICertificateHolder, ICloudClient {
private IDriveOwner owner;
public DriveEventSink(FileDownloader target) : base(target) {
}
public void SetFilter(IDriveOwner value) {
owner = value;
}

protected internal override bool IsCancelled() {
return (owner != null && !owner.IsTransferring());
}

public void FireChangeList(string id, string resourceId, bool removed, string changeTime, int changeType) {
}

public void FirePermissionList(string id, int role, int permissionType, string email, string domain, bool allowDiscovery) {
}

public void FireResourceList(string id, string name, string parentId, string mimeType, int resourceType, string createdTime, string description, string modifiedTime, long size, bool isTrashed) {
if ( Target != null && !owner.IsFlagged) {
// Reads the config key at the last index of owner.GetResources(); for example, three entries give
// "NormalizedFileName[2]". The owner must also be a CharsetHolder, and the call blocks until
// ConfigAsync finishes. The result is passed to Target as the last argument.
string normalizedName = AsyncHelper.RunSync<string>(((CharsetHolder)owner).ConfigAsync("NormalizedFileName[" + (owner.GetResources().Count - 1).ToString() + "]"));
Target.OnListItem(name, resourceType == 1, size, modifiedTime, normalizedName);
}
}

public void FireSharedDriveList(string id, string name, string createdTime, bool hidden, int color, int flags) {
}

}

internal sealed class ResourceListSink : EventSinkBase, IFileSystemListener, ICertificateHolder, ICloudClient {
private IResourceTranslator owner;
public ResourceListSink(FileDownloader target) : base(target) {
}
public void SetFilter(IResourceTranslator value) {
owner = value;
}

protected internal override bool IsCancelled() {
return (owner != null && !owner.IsTransferring());
}

public void FireResourceList(string name, string id, int resourceType, long modifiedTime, long createdTime, long size, string path, string parentId, string etag, int flags) {
// modifiedTime arrives as a number and owner.FormatTime turns it into text, so the owner must be
// set here.
if ( Target != null ) Target.OnListItem(name, resourceType == 1, size, owner.FormatTime(modifiedTime), "" );
}

}

internal sealed class DriveListSink : EventSinkBase, IRemoteItem, ICertificateHolder, ICloudClient {
private IDriveSource owner;
public DriveListSink(FileDownloader target) : base(target) {
}
public void SetFilter(IDriveSource value) {
owner = value;
}

protected internal override bool IsCancelled() {
return (owner != null && !owner.IsTransferring());
}

public void FireDriveList(string id, string name, string driveType, int state, string ownerName, string quota) {
}

public void FireResourceList(string id, string name, string parentId, string path, int resourceType, string createdTime, string modifiedTime, long size, string etag, bool isDeleted) {
// Forwards every entry with its name, folder flag, size and modified time unchanged.
if ( Target != null ) Target.OnListItem(name, resourceType == 1, size, modifiedTime,  "" );
}

}

}
