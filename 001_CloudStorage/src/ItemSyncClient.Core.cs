/*
 * Connects item, share, user and permission operations to a REST service addressed by numeric
 * operation codes. Public operation methods store ids and options in fields, then run
 * ExecuteCommandAsync with a code. BuildUrl and SetHttpMethod switch on that same code to build
 * the path, query string and HTTP verb, reading those fields. BuildShareBody and
 * BuildPermissionBody write JSON bodies from the same state. ResolveParameterAsync reads and
 * writes the settings that change these requests, and the Fire methods pass parsed results on to
 * eventListener.
 */
using System;
#pragma warning disable 0219, 0109, 1591
namespace CloudStorage {
using System.Threading.Tasks;
internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient {
 /// <summary>
 /// Each Fire method here passes its arguments unchanged to eventListener and does nothing when no
 /// listener is set, so an event raised without one is dropped.
 /// </summary>
 public override void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt) {
  if (eventListener != null)
    eventListener.FireFragmentComplete(fragment, fragmentCount, interrupt);
 }
 public void FireItemList(string itemId, string name, string parentId, string path, string creator, int itemType, string created, string modified, string description, string hash, long size) {
  if (eventListener != null)
    eventListener.FireItemList(itemId, name, parentId, path, creator, itemType, created, modified, description, hash, size);
 }
 public void FireLinkList(string linkId, string uri, string title, int accessLevel, int maxDownloads, string expiration, string created, bool viewOnline, int downloads, int shareType, bool notify) {
  if (eventListener != null)
    eventListener.FireLinkList(linkId, uri, title, accessLevel, maxDownloads, expiration, created, viewOnline, downloads, shareType, notify);
 }
 public void FirePermissionList(string userId, string itemId, bool canUpload, bool canDownload, bool canView, bool canDelete, bool canManagePermissions, bool notifyOnUpload, bool notifyOnDownload, bool isOwner) {
  if (eventListener != null)
    eventListener.FirePermissionList(userId, itemId, canUpload, canDownload, canView, canDelete, canManagePermissions, notifyOnUpload, notifyOnDownload, isOwner);
 }
 public void FireUserList(string userId, string email, string firstName, string lastName, string company, string created) {
  if (eventListener != null)
    eventListener.FireUserList(userId, email, firstName, lastName, company, created);
 }
 /// <summary>
 /// These three wrappers call straight through to the base class. ResolveParameterAsync falls back
 /// to GetBaseValueAsync, and CommitShareAsync passes its decoded value to ApplyAuthorization.
 /// </summary>
 private Task InitializeBaseAsync() {
return base.ExecuteBaseAsync();
 }
 private Task<string> GetBaseValueAsync(CommandRequest request) {
return base.ExecuteBaseRequestAsync(request);
 }
 private void ApplyAuthorization(string value) {
base.SetAuthorizationValue(value);
 }
 /// <summary>
 /// Builds the full request URL in three stages: a base URL, the operation's path and parameters,
 /// then placeholder substitution and the query string. Parameters gather in AdditionalHeaders and
 /// are written out only at the end.
 /// </summary>
 private void BuildUrl(int operation, TextBuffer2 url) {
 // AdditionalHeaders is rebuilt on every call and becomes the query string, so entries left from
 // an earlier operation would otherwise end up in this URL.
 AdditionalHeaders.Clear();
 int queryIndex;
 // Operation 8 uses resumeUrl when it is non-empty and fallbackItemId otherwise. It skips both
 // ServiceUrl and extraParams.
 if (operation == 8) {
  if (this.GetLength(resumeUrl.GetText()) != 0) {
   url.Set(resumeUrl.GetText());
  }
  else {
   url.Set(fallbackItemId.GetText());
  }
 }
 else {
  url.Set(ServiceUrl());
  for (int i = 0; i < extraParams.Count; i++) {
   QueryParam param = (QueryParam) extraParams[i];
   AddHeader(param.GetName(), param.GetValue());
  }
 }
 // Any query string already in the base URL is cut off and moved into AdditionalHeaders, so that
 // the final loop writes it out together with the operation's parameters behind a single '?'.
 queryIndex = url.IndexOf('?');
 if (queryIndex > -1) {
  StringList2 pairs = new StringList2();
  ParseValues(url.SubstringFrom(queryIndex + 1), "&", pairs);
  url.KeepRange(0, queryIndex);
  var pair = new TextBuffer2();
  var value = new TextBuffer2();
  for (int i = 0; i < pairs.Count(); i++) {
   pair.Set(pairs.Get(i));
   int separator = pair.IndexOf('=');
   // The value is kept only when '=' has text on both sides. For "base?a=1&b=", "a=1" has
   // separator 1 and length 3, so the value is "1". "b=" fails 1 < 1, so b is added with an empty
   // value.
   if (separator > 0 && separator < pair.Length() - 1) {
    value.Set(pair.SubstringFrom(separator + 1));
   }
   else {
    value.Clear();
   }
   pair.KeepRange(0, separator);
   AddHeader(pair.GetText(), value.GetText());
  }
 }
 // Paths hold [ITEMID], [LINKID] and [USERID] placeholders, which are filled after the switch.
 // Codes that share a path differ only in the verb from SetHttpMethod: 3 is DELETE and 4 is PATCH,
 // 11 is DELETE and 12 is PATCH, 27 is PATCH and 28 is GET. Operation 8 adds no path, only
 // parameters.
 switch (operation) {
   case 1:
     url.Append("/Items([ITEMID])/Copy");
     AddHeader("targetid", folderId.GetText());
     break;
   case 2:
     url.Append("/Items([ITEMID])/Folder");
     break;
   case 3:
   case 4:
     url.Append("/Items([ITEMID])");
     AddHeader("forceSync", this.forceSync ? "true" : "false");
     break;
   case 5:
     // With an itemId the item is addressed by id. Without one, the lookup goes by itemPath.
     if (itemId.Length() != 0) {
       url.Append("/Items([ITEMID])");
       AddHeader("includeDeleted", this.includeDeleted ? "true" : "false");
     }
     else {
       url.Append("/Items/ByPath");
       AddHeader("path", itemPath.GetText());
     }
     break;
   case 6:
     url.Append("/Items([ITEMID])/Children");
AddHeader("includeDeleted", this.includeDeleted ? "true" : "false");
     break;
   case 7:
     url.Append("/Items([ITEMID])/Upload");
     AddHeader("method", pB());
     AddHeader("canResume", AutoCloseFlag ? "true" : "false");
     AddHeader("fileName", fileName.GetText());
     AddHeaderLong("fileSize", fileSize);
     AddHeader("raw", "true");
AddHeader("overwrite", this.Overwrite ? "true" : "false");
     break;
   case 8:
     AddHeader("fmt", "json");
     // The chunk parameters are sent only when AutoCloseFlag is set. filehash gets the file hash
     // only once uploadFinished is true.
     if (AutoCloseFlag) {
       AddHeaderInt("index", chunkIndex);
       AddHeaderLong("byteOffset", base.StartByte);
       AddHeader("hash", chunkHash.GetText());
       AddHeader("finish", uploadFinished ? "true" : "false");
       AddHeaderIfValue("filehash", uploadFinished ? this.fileHash.GetText() : "");
     }
     break;
   case 9:
     url.Append("/Items([ITEMID])/Download");
     break;
   case 10:
   case 29:
     url.Append("/Shares");
     AddHeader("notify", createLinkOptions.o() ? "true" : "false");
     break;
   case 13:
     url.Append("/Shares([LINKID])");
     AddHeader("includeExpired", this.includeExpiredLinks ? "true" : "false");
     AddHeader("$expand", "Settings");
     break;
   case 11:
     url.Append("/Shares([LINKID])");
     break;
   case 14:
     url.Append("/Shares");
     AddHeader("includeExpired", this.includeExpiredLinks ? "true" : "false");
AddHeader("$expand", "Settings");
     break;
   case 15:
     url.Append("/Shares([LINKID])/items");
     break;
   case 12:
     url.Append("/Shares([LINKID])");
     break;
   case 16:
     url.Append("/Users");
     break;
   case 17:
     url.Append("/Users([USERID])");
     AddHeader("completely", this.deleteUserCompletely ? "true" : "false");
     break;
   case 18:
     url.Append("/Users([USERID])");
break;
   case 19:
     // With no email address the user is addressed by USERID. Otherwise the user list is queried
     // with an emailaddress parameter.
     if (GetLength(emailAddress.GetText()) == 0) {
       url.Append("/Users([USERID])");
     }
     else {
       url.Append("/Users");
    AddHeader("emailaddress", emailAddress.GetText());
     }
     break;
   case 20:
     url.Append("/Accounts/AddressBook");
AddHeaderIfValue("type", userListType.GetText());
     break;
   case 21:
   case 22:
     url.Append("/Items([ITEMID])/AccessControls");
     AddHeader("recursive", recursive ? "true" : "false");
     break;
   case 23:
   case 32:
     url.Append("/AccessControls(principalid=[USERID],itemid=[ITEMID])");
     break;
   case 24:
     url.Append("/Items([ITEMID])/AccessControls");
     break;
   case 25:
     url.Append("/Items/Search");
     AddHeader("query", searchQuery.GetText());
     AddHeaderInt("skip", searchSkip);
     // skip is always sent, and maxResults only when it is positive.
     if (maxResults > 0)
       AddHeaderInt("maxResults", maxResults);
     break;
   case 26:
     url.Append(customPath.GetText());
     break;
   case 27:
     url.Append("/Items([ITEMID])");
     break;
   case 28:
     url.Append("/Items([ITEMID])");
     break;
   case 30:
     url.Append("/Shares/Send");
     AddHeader("notify", createLinkOptions.o() ? "true" : "false");
     break;
   case 31:
     url.Append("/Shares/Request");
     AddHeader("notify", createLinkOptions.o() ? "true" : "false");
     break;
   case 33:
     url.Append("/Items([ITEMID])/BulkDelete");
     AddHeader("deletePermanently", deletePermanently ? "true" : "false");
     AddHeader("forceSync", this.forceSync ? "true" : "false");
     break;
 }
 // Substitution runs after all text is joined, so placeholders that come from the base URL are
 // filled as well. The values are put in as they are, without URL encoding.
 url.Replace("[SUBDOMAIN]", subdomain.GetText());
 url.Replace("[ITEMID]", itemId.GetText());
 url.Replace("[LINKID]", linkId.GetText());
 url.Replace("[USERID]", userId.GetText());
 // The first parameter gets '?' and the others '&', giving for example "?a=1&b=2". Names are
 // always URL-encoded. Values are encoded for every operation except 8, where they are appended
 // unchanged.
 for (int i = 0; i < AdditionalHeaders.Count; i++) {
  QueryParam param = (QueryParam) AdditionalHeaders[i];
  url.Append((i > 0) ? '&' : '?');
  url.AppendUrlEncoded(param.GetName());
  url.Append('=');
  if (operation == 8) {
    url.Append(param.GetValue());
  }
  else {
    url.AppendUrlEncoded(param.GetValue());
  }
 }
 }
 /// <summary>
 /// Gives the HTTP verb for each operation code BuildUrl knows. Code 26 takes customMethod, and any
 /// code not listed falls to GET.
 /// </summary>
 private void SetHttpMethod(int operation, TextBuffer2 method) {
  switch (operation) {
    case 1:
      method.Set("POST");
      break;
    case 2:
      method.Set("POST");
      break;
    case 3:
      method.Set("DELETE");
      break;
    case 4:
      method.Set("PATCH");
      break;
    case 5:
      method.Set("GET");
      break;
    case 6:
      method.Set("GET");
      break;
    case 7:
      method.Set("POST");
      break;
    case 8:
      method.Set("POST");
      break;
    case 9:
      method.Set("GET");
      break;
    case 10:
      method.Set("POST");
      break;
    case 13:
      method.Set("GET");
      break;
    case 11:
      method.Set("DELETE");
      break;
    case 12:
      method.Set("PATCH");
      break;
    case 14:
      method.Set("GET");
      break;
    case 15:
      method.Set("GET");
      break;
    case 16:
      method.Set("POST");
      break;
    case 17:
      method.Set("DELETE");
      break;
    case 18:
      method.Set("PATCH");
      break;
    case 19:
      method.Set("GET");
      break;
    case 20:
      method.Set("GET");
      break;
    case 21:
      method.Set("POST");
      break;
    case 22:
      method.Set("PATCH");
      break;
    case 23:
      method.Set("GET");
      break;
    case 32:
      method.Set("DELETE");
      break;
    case 24:
      method.Set("GET");
      break;
    case 25:
      method.Set("GET");
      break;
    case 26:
      method.Set(customMethod.GetText());
      break;
    case 27:
      method.Set("PATCH");
      break;
    case 28:
      method.Set("GET");
      break;
    case 29:
      method.Set("POST");
      break;
    case 30:
      method.Set("POST");
      break;
    case 31:
      method.Set("POST");
      break;
    case 33:
      method.Set("POST");
      break;
    default:
      method.Set("GET");
      break;
  }
 }
 /// <summary>
 /// Builds the JSON body for a share by hand. Type 0 lists items and any other value is treated as
 /// a request; forEmail selects the send-by-email shape. Subject, body and title are escaped.
 /// </summary>
 private void BuildShareBody(int shareType, bool forEmail, LinkOptionsData options) {
  // The buffer is reset so that no earlier body remains. With forEmail false and ids a,b the
  // result begins {"ShareType":"Send","Items":[{"Id":"a"},{"Id":"b"}],. With forEmail true the
  // list is ["a","b"].
  shareBody.Reset();
  shareBody.Append("{\r\n");
  shareBody.Append("\"ShareType\":\"");
  shareBody.Append(shareType == 0 ? "Send" : "Request");
  shareBody.Append("\",\r\n");
  // A shareType other than 0 or 1 is labelled Request but gets neither Items nor a folder
  // property.
  if (shareType == 0) {
    shareBody.Append("\"Items\":[");
    for (int i = 0; i < itemIds.Count(); i++) {
     shareBody.Append(forEmail ? "\"" : "{\"Id\":\"");
     shareBody.Append(itemIds.Get(i));
     if (!(i == itemIds.Count() - 1)) {
       shareBody.Append(forEmail ? "\"," : "\"},\r\n");
     }
     else {
      shareBody.Append(forEmail ? "\"],\r\n" : "\"}],\r\n");
     }
    }
  }
  else if (shareType == 1) {
   if (forEmail) {
    shareBody.Append("\"FolderId\":\"");
    shareBody.Append(folderId.GetText());
    shareBody.Append("\",\r\n");
   }
   else {
    shareBody.Append("\"Parent\":{\"Id\":\"");
    shareBody.Append(folderId.GetText());
    shareBody.Append("\"},\r\n");
   }
  }
  // Email addresses, like item ids, are written without escaping, while Subject and Body go
  // through EscapeJson.
  if (forEmail) {
    shareBody.Append("\"Emails\":[");
    for (int i = 0; i < emails.Count(); i++) {
      shareBody.Append("\"");
      shareBody.Append(emails.Get(i));
      shareBody.Append("\"");
      if (!(i == emails.Count() - 1)) {
        shareBody.Append(",");
      }
      else {
        shareBody.Append("],\r\n");
      }
    }
    shareBody.Append("\"Subject\":\"");
    shareBody.Append(EscapeJson(subject.GetText()));
    shareBody.Append("\",\r\n\"Body\":\"");
    shareBody.Append(EscapeJson(messageBody.GetText()));
    shareBody.Append("\",\r\n");
  }
  // Title and ExpirationDate appear only when non-empty. The expiration value is not escaped.
  if (GetLength(options.S()) != 0) {
   shareBody.Append("\"Title\":\"");
   shareBody.Append(EscapeJson(options.S()));
   shareBody.Append("\",\r\n");
  }
  if (GetLength(options.r()) != 0) {
   shareBody.Append("\"ExpirationDate\":\"");
   shareBody.Append(options.r());
   shareBody.Append("\",\r\n");
  }
  // A q() value outside 0–3 leaves ShareAccessLevel as an empty string.
  shareBody.Append("\"ShareAccessLevel\":\"");
  switch (options.q()) {
   case 0:
    shareBody.Append("Anonymous");
    break;
   case 1:
    shareBody.Append("RequireUserInfo");
    break;
   case 2:
    shareBody.Append("RequireLoginEmployeesAndClients");
    break;
   case 3:
    shareBody.Append("RequireLoginEmployeesOnly");
    break;
  }
  shareBody.Append("\",\r\n");
  if (options.K()) {
    shareBody.Append("\"ShareAccessRight\":{\"ShareAccessRightType\":\"ViewOnline\"},\r\n");
  }
  // MaxDownloads is the last property and has no trailing comma. Every earlier property ends with
  // ",\r\n", so a new property must go before this one, or the JSON breaks.
  shareBody.Append("\"MaxDownloads\":\"");
  shareBody.l(options.v());
  shareBody.Append("\"\r\n}");
 }
 /// <summary>
 /// When useCurrentIds is true, the userId and itemId fields replace the ids held in permission.
 /// The principal id appears twice, as Principal.Id and inside the composite Id. For user u1 and
 /// item i1 that Id is "principalid=u1,itemid=i1", the same form as the path for codes 23 and 32.
 /// Flags are written as quoted "true"/"false" strings. The argument arrays fill the %s slots in
 /// order, so the two must change together.
 /// </summary>
 private void BuildPermissionBody(TextBuffer2 body, PermissionOptionsData permission, bool useCurrentIds) {
  body.Clear();
  body.AppendFormat("{\r\n\"Principal\":{\"Id\":\"%s\"},\r\n\"Id\":\"principalid=%s,itemid=%s\",\r\n", new object[] {useCurrentIds ? userId.GetText() : permission.GetUserId(), useCurrentIds ? userId.GetText() : permission.GetUserId(), useCurrentIds ? itemId.GetText() : permission.GetItemId()});
  body.AppendFormat("\"CanUpload\":\"%s\",\r\n\"CanDownload\":\"%s\",\r\n\"CanView\":\"%s\",\r\n\"CanDelete\":\"%s\",\r\n\"CanManagePermissions\":\"%s\"", new object[] {permission.CanUpload() ? "true" : "false", permission.CanDownload() ? "true" : "false", permission.CanView() ? "true" : "false", permission.CanDelete() ? "true" : "false", permission.CanManagePermissions() ? "true" : "false"});
  body.AppendFormat(",\r\n\"NotifyOnUpload\":\"%s\",\r\n\"NotifyOnDownload\":\"%s\"", new object[] {permission.NotifyOnUpload() ? "true" : "false", permission.NotifyOnDownload() ? "true" : "false"});
  // Message is added only when notifyOnPermission is set, and it is escaped.
  if (notifyOnPermission) {
    body.Append(",\r\n\"Message\":\"");
    body.Append(EscapeJson(permissionMessage.GetText()));
    body.Append("\"");
  }
  body.Append("}");
 }
 /// <summary>
 /// J() runs only after the base initialization has finished.
 /// </summary>
 internal async Task InitializeAndCompleteAsync() {
  await InitializeBaseAsync();
  J();
 }
 /// <summary>
 /// Reads or writes a named setting. In the read form the value comes back as "True"/"False" or
 /// text; in the write form the value is stored and an empty string is returned. Unknown names go
 /// to authorizer when it handles them, then to the base class.
 /// </summary>
 internal async Task<string> ResolveParameterAsync(CommandRequest request) {
 // The order of checks matters. This class's own names come first, then authorizer may claim the
 // request before LogLevel and the base class. A name it claims never reaches the base.
 string result;
 if (request.Matches("IncludeDeletedItems")) {
   if (request.IsQuery()) {
     result = this.includeDeleted ? "True" : "False";
   }
   else {
     this.includeDeleted = request.GetBool();
     result = "";
   }
 }
 else if (request.Matches("IncludeExpiredLinks")) {
   if (request.IsQuery()) {
     result = includeExpiredLinks ? "True" : "False";
   }
   else {
     includeExpiredLinks = request.GetBool();
     result = "";
   }
 }
 else if (request.Matches("DeleteUserCompletely")) {
   if (request.IsQuery()) {
     result = deleteUserCompletely ? "True" : "False";
   }
   else {
     deleteUserCompletely = request.GetBool();
     result = "";
   }
 }
 else if (request.Matches("ListUsersType")) {
   if (request.IsQuery()) {
     result = userListType.GetText();
   }
   else {
     userListType.Set(request.GetValue());
     result = "";
   }
 }
 else if (request.Matches("CreatePermissionNotify")) {
   if (request.IsQuery()) {
     result = notifyOnPermission ? "True" : "False";
   }
   else {
     notifyOnPermission = request.GetBool();
     result = "";
   }
 }
 else if (request.Matches("CreatePermissionNotifyMessage")) {
   if (request.IsQuery()) {
     result = this.permissionMessage.GetText();
   }
   else {
     this.permissionMessage.Set(request.GetValue());
     result = "";
   }
 }
 else if (request.Matches("DeleteChildItemsPermanently")) {
   if (request.IsQuery()) {
     result = deletePermanently ? "True" : "False";
   }
   else {
     deletePermanently = request.GetBool();
     result = "";
   }
 }
 else if (request.Matches("ForceSync")) {
   if (request.IsQuery()) {
     result = this.forceSync ? "True" : "False";
   }
   else {
     this.forceSync = request.GetBool();
     result = "";
   }
 }
 else if (request.Matches("SearchPageSize")) {
   if (request.IsQuery()) {
     // SearchPageSize has no field here: it is read through g() and written through U().
     result = g().ToString() ?? "";
   }
   else {
    U(request.GetInt());
     result = "";
   }
 }
 else if (authorizer != null && authorizer.r(request)) {
   result = await authorizer.p(request);
 }
 else if (request.Matches("LogLevel")) {
   if (request.IsQuery()) {
     result = await this.GetBaseValueAsync(request);
   }
   else {
     // Writing LogLevel passes the request to authorizer.p first and then to the base class, so
     // both receive the new value.
     await authorizer.p(request);
     result = await this.GetBaseValueAsync(request);
   }
 }
 else {
   result = await this.GetBaseValueAsync(request);
 }
 return result;
 }
 /// <summary>
 /// The pair goes into extraParams, which BuildUrl adds as parameters for every operation except 8.
 /// </summary>
 internal async Task ApplyParameterAsync(string name, string value) {
  SetHeaderIn(extraParams, name, value, false);
 }
 /// <summary>
 /// The value from authorizer.M() is URL-decoded in ExtraBuffer before it reaches
 /// ApplyAuthorization. That only happens after authorizer.v(true) has completed.
 /// </summary>
 internal async Task CommitShareAsync() {
  await authorizer.v(true);
  ExtraBuffer.Set(authorizer.M());
  ExtraBuffer.UrlDecode();
  ApplyAuthorization(ExtraBuffer.GetText());
 }
 /// <summary>
 /// Operation 1 builds POST /Items(sourceItemId)/Copy with targetid set to targetFolderId. The
 /// result is read from answerId after the command has run.
 /// </summary>
 internal async Task<string> CopyItemAsync(string sourceItemId, string targetFolderId) {
  pd();
  CheckNotEmpty(sourceItemId, "Item id must be set before calling this method.");
  itemId.Set(sourceItemId);
  folderId.Set(targetFolderId);
  await ExecuteCommandAsync(1);
  return answerId.GetText();
 }
 internal async Task<string> CreateFolderAsync(string folderName, string parentId) {
  pd();
  CheckNotEmpty(folderName, "Folder name must be set before calling this method.");
  // A null parentId throws error 202, but an empty one passes this check.
  if (parentId == null)
    throw new ApiException(202, "Parent id can not be null when calling this method.");
  etq.Set(folderName);
  // The parent id goes into itemId, so the request path becomes /Items(parentId)/Folder.
  itemId.Set(parentId);
  await ExecuteCommandAsync(2);
  return answerId.GetText();
 }
 internal async Task<string> CreateLinkAsync(string ids) {
  pd();
  CheckNotEmpty(ids, "ItemIds must be set before calling this method.");
  // A value such as "a,b" is split into itemIds, which BuildShareBody reads for the request.
  ParseValues(ids, ",", itemIds);
  try {
    await ExecuteCommandAsync(10);
  }
  finally {
    // itemIds is cleared even when the command throws, so the next share does not start with
    // leftover ids.
    itemIds.Clear();
  }
  return linkUri.GetText();
 }
}
}
