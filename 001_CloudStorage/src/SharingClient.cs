/*
 * Wraps a file-sharing REST API behind public methods. Each method stores its arguments in fields
 * and then calls Execute with an operation number. Execute runs the same pipeline every time:
 * BuildUrl makes the address from the stored fields, BuildBody makes the JSON body, GetHttpMethod
 * picks the verb, and SendRequest sends it. Execute then reads the parsed reply into result fields
 * or into the items, links, users and permissions lists, firing one listener event per parsed
 * entry. Every public operation first requires the account subdomain, and updates work only on
 * entries already loaded into those lists. Uploads and downloads wrap Execute in a transfer phase,
 * and resumable uploads send one request per chunk.
 */
using System;
namespace CloudStorage {
/// <summary>
/// The class also implements the listener interface itself, so each parsed entry is raised here
/// first and then forwarded to the owner.
/// </summary>
internal sealed class SharingClient:TreeNodeBase,IShareListener,IBlobSettings,IBlobEvents {
private bool notifyPermission;
private bool deletePermanently;
private bool deleteUserCompletely;
private bool forceSync;
private bool includeDeleted;
private bool includeExpired;
/// <summary>
/// Offset of the next search page. ParseSearchResults advances it while the server reports partial
/// results and resets it to 0 otherwise.
/// </summary>
private int searchSkip;
/// <summary>
/// -1 means no maxResults parameter is sent. SetSearchPageSize rejects 0 and every other negative
/// value.
/// </summary>
private int searchPageSize;
/// <summary>
/// Set by OnChunkReceived when the current chunk is the last one. It is then sent as finish=true,
/// and the whole-file hash goes with that request.
/// </summary>
private bool finishUpload;
/// <summary>
/// Zero-based chunk number, derived from UploadOffset divided by ChunkSize.
/// </summary>
private int chunkIndex;
/// <summary>
/// Index into permissions chosen by SetAccessRecursive and read by BuildBody for operation 22.
/// </summary>
private int permissionIndex;
/// <summary>
/// Byte count of the pending upload, taken from the buffer or the temp file. It is sent as fileSize
/// and is also used to load the data for a single-request upload.
/// </summary>
private long uploadSize;
/// <summary>
/// Size read from the item metadata by operation 28 and handed to BeginDownload before the content
/// request.
/// </summary>
private long downloadSize;
private bool recursive;
/// <summary>
/// Source of access tokens. Execute copies its token into the authorization header only while no
/// explicit authorization is set.
/// </summary>
private OAuthClient2 oauth;
/// <summary>
/// Settings for new shares (operations 10, 29, 30 and 31). Its NotifyOnUse value also becomes the
/// notify query parameter.
/// </summary>
private ShareLink shareDraft=new ShareLink();
/// <summary>
/// Permission flags sent when SetFolderAccess creates an access control.
/// </summary>
private SharePermission permissionDraft=new SharePermission();
/// <summary>
/// Name/value pairs that BuildUrl appends to every URL except chunk uploads. ResetState does not
/// clear this list, so these pairs survive a reset.
/// </summary>
private ObjectList customParams=new ObjectList();
private ObjectList items=new ObjectList();
private ObjectList links=new ObjectList();
private ObjectList permissions=new ObjectList();
private ObjectList users=new ObjectList();
private TextBuffer notifyMessage=new TextBuffer();
/// <summary>
/// Shared byte buffer with several uses. It holds upload data from SetUploadBytes, the downloaded
/// content (cleared before operation 9) and the raw response of SendRawRequest.
/// </summary>
private ByteBuffer dataBuffer=new ByteBuffer();
private TextBuffer listUsersType=new TextBuffer();
/// <summary>
/// Upload address returned by operation 7 for resumable uploads. BuildUrl prefers it over uploadUri
/// for chunk requests.
/// </summary>
private TextBuffer chunkUri=new TextBuffer();
private TextBuffer accountSubdomain=new TextBuffer();
private ByteBuffer requestBody=new ByteBuffer();
private ByteBuffer chunkData=new ByteBuffer();
/// <summary>
/// Explicit authorization value. While it is non-empty, Execute leaves the header alone instead of
/// installing the OAuth token.
/// </summary>
private TextBuffer authorization=new TextBuffer();
private TextBuffer uploadUri=new TextBuffer();
private TextBuffer userCompany=new TextBuffer();
private TextBuffer userEmail=new TextBuffer();
private TextBuffer emailSubject=new TextBuffer();
private TextBuffer emailBody=new TextBuffer();
private TextBuffer userFirstName=new TextBuffer();
private TextBuffer itemId=new TextBuffer();
private TextBuffer targetId=new TextBuffer();
private TextBuffer userLastName=new TextBuffer();
private TextBuffer linkId=new TextBuffer();
private TextBuffer shareUri=new TextBuffer();
private TextBuffer userId=new TextBuffer();
/// <summary>
/// Receives the id returned by copy, create-folder, create-user and upload requests.
/// </summary>
private TextBuffer resultId=new TextBuffer();
private TextBuffer folderName=new TextBuffer();
private TextBuffer fileName=new TextBuffer();
private TextBuffer chunkHash=new TextBuffer();
private TextBuffer fileHash=new TextBuffer();
private TextBuffer httpMethod=new TextBuffer();
private TextBuffer itemPath=new TextBuffer();
private TextBuffer searchQuery=new TextBuffer();
private TextBuffer requestPath=new TextBuffer();
private TextBuffer tempFile=new TextBuffer();
/// <summary>
/// Comma-split ids used by the share and bulk-delete bodies.
/// </summary>
private StringList itemIds=new StringList();
private StringList emails=new StringList();
private UserRecord userDraft=new UserRecord();
/// <summary>
/// Holds the owner when it implements IShareListener. Otherwise it stays null and every Fire method
/// does nothing.
/// </summary>
private IShareListener listener=null;
/// <summary>
/// The owner becomes the event target only if it implements IShareListener. The OAuth client gets
/// this object as its owner and is given the authorize endpoint before the first ResetState.
/// </summary>
public SharingClient(object owner,object settings):base(owner,settings){
if(owner is IShareListener)listener=(IShareListener)owner;
oauth=new OAuthClient2(null,settings,this);
oauth.ConfigureParams("https://secure.sharefile.com/oauth/authorize","","");
ResetState();
}
/// <summary>
/// Called from the constructor and from ResetRequest. forceSync defaults to true and searchPageSize
/// to -1, so no page limit is sent. Request mode and the JSON content type are set again here.
/// customParams and permissionIndex keep their values.
/// </summary>
private void ResetState(){
notifyPermission=false;
deletePermanently=false;
deleteUserCompletely=false;
downloadSize=0L;
forceSync=true;
finishUpload=false;
chunkIndex=0;
includeDeleted=false;
includeExpired=false;
recursive=false;
searchSkip=0;
searchPageSize=-1;
uploadSize=0L;
SetRequestMode(1);
SetContentType("application/json");
shareDraft.Reset();
notifyMessage.Clear();
permissionDraft.Reset();
userDraft.Reset();
accountSubdomain.Clear();
items.Clear();
links.Clear();
listUsersType.Clear();
permissions.Clear();
chunkUri.Clear();
users.Clear();
userCompany.Clear();
userEmail.Clear();
emailSubject.Clear();
emailBody.Clear();
userFirstName.Clear();
itemId.Clear();
targetId.Clear();
userLastName.Clear();
linkId.Clear();
shareUri.Clear();
userId.Clear();
resultId.Clear();
uploadUri.Clear();
folderName.Clear();
fileName.Clear();
requestBody.Clear();
dataBuffer.Clear();
chunkData.Clear();
chunkHash.Clear();
fileHash.Clear();
httpMethod.Clear();
itemPath.Clear();
searchQuery.Clear();
requestPath.Clear();
tempFile.Clear();
authorization.Clear();
// The OAuth endpoint is configured again so a reset ends with the same authorize settings as
// construction.
oauth.ConfigureParams("https://secure.sharefile.com/oauth/authorize","","");
itemIds.Clear();
emails.Clear();
}
public ShareLink GetShareDraft(){
return shareDraft;
}
public void SetShareDraft(ShareLink value){
shareDraft=value;
}
public SharePermission GetPermissionDraft(){
return permissionDraft;
}
public void SetPermissionDraft(SharePermission value){
permissionDraft=value;
}
public string GetAccountSubdomain(){
return accountSubdomain.ToText();
}
public void SetAccountSubdomain(string value){
accountSubdomain.Set(value);
}
/// <summary>
/// Stores the normalized value as the explicit authorization and passes it to the base. Once it is
/// non-empty, it takes precedence over the OAuth token in Execute.
/// </summary>
public void SetNextUrl(string value){
authorization.Set(value);
authorization.Normalize();
base.SetAuthorization(authorization.ToText());
}
public string ChildNodes(){
return authorization.ToText();
}
public ObjectList GetItems(){
return items;
}
public ObjectList GetShareLinks(){
return links;
}
public ObjectList GetPermissions(){
return permissions;
}
public ObjectList ParentNode(){
return users;
}
public ObjectList GetCustomParams(){
return customParams;
}
public string ResetHeaderWriter(){
return chunkUri.ToText();
}
public void SetChunkUri(string value){
chunkUri.Set(value);
}
public int GetSearchSkip(){
return searchSkip;
}
public void SetSearchSkip(int value){
searchSkip=value;
}
public int GetSearchPageSize(){
return searchPageSize;
}
public void SetSearchPageSize(int value){
// -1 is the unset value, and any other number below 1 is rejected with code 202. For example, 0
// and -5 throw, while 1 and -1 pass.
if(value!=-1&&value<1)throw new ServiceException(202,"Invalid values.");
searchPageSize=value;
}
public byte[]ResetContentWriter(){
return dataBuffer.ToArray();
}
public void SetUploadBytes(byte[]value){
dataBuffer.Set(value);
}
public ClientProfile GetAuthToken(){
return oauth.GetParameters();
}
public override void ResetRequest(){
// Base request state is reset first, then this client's own fields and buffers.
base.ResetRequest();
ResetState();
}
/// <summary>
/// Handles named configuration lines. A get returns the current value as text ("True"/"False" for
/// flags), and a set stores the value and returns an empty string. Names not matched here go to the
/// OAuth client if it recognizes them, then to the base class.
/// </summary>
protected internal override string GetOrSetProperty(ConfigLine line){
if(line.Is("IncludeDeletedItems")){
if(line.IsGet())return includeDeleted?"True":"False";else{
includeDeleted=line.BoolValue();
return"";
}
}else if(line.Is("IncludeExpiredLinks")){
if(line.IsGet())return includeExpired?"True":"False";else{
includeExpired=line.BoolValue();
return"";
}
}else if(line.Is("DeleteUserCompletely")){
if(line.IsGet())return deleteUserCompletely?"True":"False";else{
deleteUserCompletely=line.BoolValue();
return"";
}
}else if(line.Is("ListUsersType")){
if(line.IsGet())return listUsersType.ToText();else{
listUsersType.Set(line.Value());
return"";
}
}else if(line.Is("CreatePermissionNotify")){
if(line.IsGet())return notifyPermission?"True":"False";else{
notifyPermission=line.BoolValue();
return"";
}
}else if(line.Is("CreatePermissionNotifyMessage")){
if(line.IsGet())return notifyMessage.ToText();else{
notifyMessage.Set(line.Value());
return"";
}
}else if(line.Is("DeleteChildItemsPermanently")){
if(line.IsGet())return deletePermanently?"True":"False";else{
deletePermanently=line.BoolValue();
return"";
}
}else if(line.Is("ForceSync")){
if(line.IsGet())return forceSync?"True":"False";else{
forceSync=line.BoolValue();
return"";
}
}else if(line.Is("SearchPageSize")){
if(line.IsGet())return GetSearchPageSize().ToString()??"";else{
SetSearchPageSize(line.IntValue());
return"";
}
}else if(oauth!=null&&oauth.IsUnknownProperty(line)){
return oauth.ProcessSetting(line);
}else if(line.Is("LogLevel")){
if(line.IsGet())return base.GetOrSetProperty(line);else{
oauth.ProcessSetting(line);
return base.GetOrSetProperty(line);
}
}else return base.GetOrSetProperty(line);
}
public void SetCustomParam(string name,string value){
// The pair lands in customParams, which BuildUrl turns into query parameters on every non-chunk
// request.
this.AddNameValue(customParams,name,value,false);
}
public void SendAuthorizedRequest(){
// Passes true here, whereas Execute passes false and only when automatic refresh is on. The token
// is then installed as the authorization header through JsonValueHolder.
oauth.FetchAccessToken(true);
JsonValueHolder.Set(oauth.GetAccessToken());
JsonValueHolder.Normalize();
base.SetAuthorization(JsonValueHolder.ToText());
}
/// <summary>
/// Returns the new item's id read from /json/id. targetFolderId is not validated and goes into the
/// targetid query parameter as given.
/// </summary>
public string CopyItem(string id,string targetFolderId){
string result="";
this.CheckSubdomain();
RequireValue(id,"Item id must be set before calling this method.");
itemId.Set(id);
targetId.Set(targetFolderId);
Execute(1);
result=resultId.ToText();
return result;
}
/// <summary>
/// An empty name throws. parentId may be empty but not null, and it is substituted for [ITEMID] in
/// the URL.
/// </summary>
public string CreateFolder(string name,string parentId){
string result="";
this.CheckSubdomain();
RequireValue(name,"Folder name must be set before calling this method.");
if(parentId==null)throw new ServiceException(202,"Parent id can not be null when calling this method.");
folderName.Set(name);
itemId.Set(parentId);
Execute(2);
result=resultId.ToText();
return result;
}
/// <summary>
/// ids is comma separated. For example, "a,b" becomes two itemIds entries sent as
/// [{"Id":"a"},{"Id":"b"}]. itemIds is cleared in finally, even on failure, and the method returns
/// the share Uri from the response.
/// </summary>
public string SendItemsShare(string ids){
string result="";
this.CheckSubdomain();
RequireValue(ids,"ItemIds must be set before calling this method.");
SplitString(ids,",",itemIds);
try{
Execute(10);
}
finally{
itemIds.Clear();
}
result=shareUri.ToText();
return result;
}
/// <summary>
/// Like SendItemsShare but posts to /Shares/Send, adding recipient emails, subject and body, and
/// body may be empty. The item ids are sent as plain strings rather than objects.
/// </summary>
public string SendShareByEmail(string ids,string emailList,string subject,string body){
string result="";
this.CheckSubdomain();
RequireValue(ids,"ItemIds must be set before calling this method.");
RequireValue(emailList,"Emails must be set before calling this method.");
RequireValue(subject,"Subject must be set before calling this method.");
emailSubject.Set(subject);
emailBody.Set(body);
SplitString(ids,",",itemIds);
SplitString(emailList,",",emails);
try{
Execute(30);
}
finally{
itemIds.Clear();
}
result=shareUri.ToText();
return result;
}
/// <summary>
/// Creates a request share for the folder, with the folder id written into the body as Parent.Id.
/// </summary>
public string RequestFolderShare(string folderId){
string result="";
this.CheckSubdomain();
RequireValue(folderId,"FolderId must be set before calling this method.");
targetId.Set(folderId);
Execute(29);
result=shareUri.ToText();
return result;
}
/// <summary>
/// Emailed request share; here the folder id is written as FolderId rather than Parent.Id.
/// </summary>
public string RequestShareByEmail(string folderId,string emailList,string subject,string body){
string result="";
this.CheckSubdomain();
RequireValue(folderId,"FolderId must be set before calling this method.");
RequireValue(emailList,"Emails must be set before calling this method.");
RequireValue(subject,"Subject must be set before calling this method.");
targetId.Set(folderId);
emailSubject.Set(subject);
emailBody.Set(body);
SplitString(emailList,",",emails);
Execute(31);
result=shareUri.ToText();
return result;
}
/// <summary>
/// Company may be empty but not null. userDraft is reset in finally, so its values do not remain
/// after either success or failure.
/// </summary>
public string CreateUser(string firstName,string lastName,string email,string company){
string result="";
this.CheckSubdomain();
RequireValue(firstName,"FirstName must be set before calling this method.");
RequireValue(lastName,"LastName must be set before calling this method.");
RequireValue(email,"Email must be set before calling this method.");
if(company==null)throw new ServiceException(202,"Company can not be null when calling this method.");
userDraft.SetFirstName(firstName);
userDraft.SetLastName(lastName);
userDraft.SetEmail(email);
userDraft.SetCompany(company);
try{
Execute(16);
}
finally{
userDraft.Reset();
}
result=resultId.ToText();
return result;
}
/// <summary>
/// The body comes from permissionDraft, with its ids taken from folderId and principalId.
/// recursiveValue becomes the recursive query parameter.
/// </summary>
public void SetFolderAccess(string folderId,string principalId,bool recursiveValue){
this.CheckSubdomain();
RequireValue(folderId,"Folder id must be set before calling this method.");
RequireValue(principalId,"User id must be set before calling this method.");
itemId.Set(folderId);
userId.Set(principalId);
recursive=recursiveValue;
Execute(21);
}
public void DeleteItem(string id){
this.CheckSubdomain();
RequireValue(id,"Item id must be set before calling this method.");
itemId.Set(id);
Execute(3);
}
/// <summary>
/// ids is split on commas and posted as a JSON array to BulkDelete under parentId.
/// deletePermanently and forceSync go as query parameters.
/// </summary>
public void DeleteItems(string parentId,string ids){
this.CheckSubdomain();
RequireValue(parentId,"Parent Id must be set before calling this method.");
RequireValue(ids,"Item ids must be set before calling this method.");
SplitString(ids,",",itemIds);
itemId.Set(parentId);
Execute(33);
}
public void DeleteLink(string id){
this.CheckSubdomain();
RequireValue(id,"Link id must be set before calling this method.");
linkId.Set(id);
Execute(11);
}
/// <summary>
/// Both ids fill the composite AccessControls(principalid=…,itemid=…) key used by BuildUrl.
/// </summary>
public void DeleteAccessControl(string folderId,string principalId){
this.CheckSubdomain();
RequireValue(folderId,"Folder id must be set before calling this method.");
RequireValue(principalId,"User id must be set before calling this method.");
itemId.Set(folderId);
userId.Set(principalId);
Execute(32);
}
public void DeleteUser(string id){
this.CheckSubdomain();
RequireValue(id,"Item id must be set before calling this method.");
userId.Set(id);
Execute(17);
}
/// <summary>
/// Makes two requests. Operation 28 reads FileSizeBytes into downloadSize so BeginDownload knows
/// the expected size, and operation 9 then fetches the content. EndDownload and the transfer flag
/// run in finally, and the bytes are delivered from dataBuffer afterwards.
/// </summary>
public void DownloadItem(string id){
this.CheckSubdomain();
RequireValue(id,"Item id must be set before calling this method.");
itemId.Set(id);
Execute(28);
this.BeginDownload(true,downloadSize);
this.ResetTransfer();
base.IsTransferring=true;
try{
Execute(9);
}
finally{
this.EndDownload();
base.IsTransferring=false;
}
this.DeliverResponse(dataBuffer,true);
}
/// <summary>
/// An id containing '/' is treated as a path and fetched through /Items/ByPath; any other id is
/// used as an item id. For example, "/Docs/a.txt" takes the path route. Both fields are cleared
/// first so the unused one cannot leak into BuildUrl, and the single result replaces items.
/// </summary>
public void GetItem(string id){
this.CheckSubdomain();
if(id==null)throw new ServiceException(202,"Item id can not be null when calling this method.");
itemId.Clear();
itemPath.Clear();
if(id.IndexOf('/')==-1){
itemId.Set(id);
}else{
itemPath.Set(id);
}
Execute(5);
}
public void GetLink(string id){
this.CheckSubdomain();
RequireValue(id,"Link id must be set before calling this method.");
linkId.Set(id);
Execute(13);
}
/// <summary>
/// A value containing '@' is treated as an email and queried as /Users?emailaddress=…, and anything
/// else as a user id. userEmail is cleared afterwards so a later lookup by id is not redirected to
/// email.
/// </summary>
public void GetUser(string idOrEmail){
this.CheckSubdomain();
if(idOrEmail==null)throw new ServiceException(202,"user id or email address can not be null when calling this method.");
if(idOrEmail.IndexOf('@')==-1){
userId.Set(idOrEmail);
}else{
userEmail.Set(idOrEmail);
}
try{
Execute(19);
}
finally{
userEmail.Clear();
}
}
public void GetAccessControl(string folderId,string principalId){
this.CheckSubdomain();
RequireValue(folderId,"Folder id must be set before calling this method.");
RequireValue(principalId,"User id must be set before calling this method.");
itemId.Set(folderId);
userId.Set(principalId);
Execute(23);
}
/// <summary>
/// id is not validated. The children replace the contents of items.
/// </summary>
public void ListChildren(string id){
this.CheckSubdomain();
itemId.Set(id);
Execute(6);
}
public void ListShares(){
this.CheckSubdomain();
// Every share replaces links and fires one LinkList event.
Execute(14);
}
public void ListLinkItems(string id){
this.CheckSubdomain();
RequireValue(id,"Link id must be set before calling this method.");
linkId.Set(id);
Execute(15);
}
public void ListAccessControls(string folderId){
this.CheckSubdomain();
if(folderId==null)throw new ServiceException(202,"Folder id can not be null when calling this method.");
itemId.Set(folderId);
Execute(24);
}
public void ListAddressBook(){
this.CheckSubdomain();
Execute(20);
}
public void MoveItem(string id,string parentId,string newName){
this.CheckSubdomain();
RequireValue(id,"Item id must be set before calling this method.");
if(parentId==null)throw new ServiceException(202,"Parent id can not be null when calling this method.");
itemId.Set(id);
targetId.Set(parentId);
fileName.Set(newName);
Execute(27);
}
/// <summary>
/// The current searchSkip and searchPageSize are sent with the query. The response then updates
/// searchSkip for the next page.
/// </summary>
public void SearchItems(string query){
this.CheckSubdomain();
searchQuery.Set(query);
Execute(25);
}
/// <summary>
/// Sends a caller-built request to the API base plus path. Returns nothing; the raw response is
/// delivered from dataBuffer, and a JSON response is also parsed.
/// </summary>
public void SendRawRequest(string method,string path,string body){
this.CheckSubdomain();
if(method==null)throw new ServiceException(202,"Invalid HTTP Method.");
// The negated group is true when the method is GET, POST, HEAD, PUT or DELETE, and PATCH is
// allowed by the separate test. An empty method falls to GET, and anything else throws.
if(!(Compare(method,"GET")!=0&&Compare(method,"POST")!=0&&Compare(method,"HEAD")!=0&&Compare(method,"PUT")!=0&&Compare(method,"DELETE")!=0)||Compare(method,"PATCH")==0){
httpMethod.Set(method);
}else if(Compare(method,"")==0){
httpMethod.Set("GET");
}else{
throw new ServiceException(202,"Invalid HTTP Method.");
}
// The path is appended directly to the API base, so it must not be empty.
if(this.LengthOf(path)==0)throw new ServiceException(202,"RequestPath must not be empty.");
requestPath.Set(path);
requestBody.SetText(body);
PrepareTransfer(false,-1L,false);
Execute(26);
this.DeliverResponse(dataBuffer,false);
if(IsJsonContent()){
TextBuffer response=new TextBuffer();
ReadResponseText(response);
ParseResponse(response);
}
}
public void UpdateItem(string id){
this.CheckSubdomain();
// The item must already be in items, loaded by GetItem, ListChildren or a search. BuildBody sends
// the name, description, expiration and parent from that cached entry, so edit the entry before
// calling.
this.EnsureInList(id,4);
itemId.Set(id);
Execute(4);
}
public void UpdateLink(string id){
this.CheckSubdomain();
// The link must already be in links, loaded by GetLink or ListShares. Its cached fields form the
// PATCH body.
this.EnsureInList(id,12);
linkId.Set(id);
Execute(12);
}
public void SetAccessRecursive(int index,bool recursiveValue){
this.CheckSubdomain();
// The permission at index, loaded by ListAccessControls or GetAccessControl, is sent back as a
// PATCH with the new recursive flag.
if(!(index<permissions.Count))throw new ServiceException(202,"Invalid index.");
recursive=recursiveValue;
permissionIndex=index;
Execute(22);
}
/// <summary>
/// Empty fields are left out of the PATCH body, so only non-empty values change.
/// </summary>
public void UpdateUser(string id,string firstName,string lastName,string email,string company){
this.CheckSubdomain();
RequireValue(id,"User id must be set before calling this method.");
userId.Set(id);
userFirstName.Set(firstName);
userLastName.Set(lastName);
userEmail.Set(email);
userCompany.Set(company);
Execute(18);
}
/// <summary>
/// The work happens in DoUpload. The returned id comes from the final upload response.
/// </summary>
public string UploadFile(string name,string parentId){
string result="";
this.CheckSubdomain();
RequireValue(name,"File name must be set before calling this method.");
if(parentId==null)throw new ServiceException(202,"Parent id can not be null when calling this method.");
fileName.Set(name);
itemId.Set(parentId);
DoUpload();
result=resultId.ToText();
return result;
}
private void AddItem(string path){
// Each parsed item is stored and then raised as an ItemList event.
SearchItem item=new SearchItem();
ParseItem(path,item);
items.Add(item);
FireItemList(item.GetId(),item.GetName(),item.GetPath(),item.GetCreationDate(),item.GetCreatorFirstName(),item.GetItemType(),item.GetParentId(),item.GetDescription(),item.GetExpirationDate(),item.GetCreatorLastName(),item.GetSize());
}
/// <summary>
/// fire is false for share creation, which records the returned link without an event.
/// </summary>
private void AddLink(string path,bool fire){
ShareLink link=new ShareLink();
ParseLink(path,link);
links.Add(link);
if(fire)FireLinkList(link.GetId(),link.GetTitle(),link.GetUri(),link.GetShareType(),link.GetAccessLevel(),link.GetExpirationDate(),link.GetCreationDate(),link.IsViewOnly(),link.GetMaxDownloads(),link.GetTotalDownloads(),link.GetNotifyOnUse());
}
private void AddUser(string path){
UserRecord user=new UserRecord();
this.ParseUser(path,user);
users.Add(user);
FireUserList(user.GetId(),user.GetFirstName(),user.GetLastName(),user.GetCompany(),user.GetEmail(),user.GetCreatedDate());
}
private void AddPermission(string path){
SharePermission permission=new SharePermission();
this.ParsePermission(path,permission);
permissions.Add(permission);
FirePermissionList(permission.GetItemId(),permission.GetPrincipalId(),permission.GetCanDelete(),permission.GetCanDownload(),permission.GetCanManagePermissions(),permission.GetCanUpload(),permission.GetCanView(),permission.GetIsOwner(),permission.GetNotifyOnDownload(),permission.GetNotifyOnUpload());
}
private void AddSearchResult(string path){
SearchItem item=new SearchItem();
ParseSearchResult(path,item);
items.Add(item);
FireItemList(item.GetId(),item.GetName(),item.GetPath(),item.GetCreationDate(),item.GetCreatorFirstName(),item.GetItemType(),item.GetParentId(),item.GetDescription(),item.GetExpirationDate(),item.GetCreatorLastName(),item.GetSize());
}
/// <summary>
/// Every public operation starts here, so an empty subdomain throws before any request is built.
/// </summary>
private void CheckSubdomain(){
RequireValue(accountSubdomain.ToText(),"AccountSubdomain must be specified before performing this operation.");
}
/// <summary>
/// Operation 4 searches items and operation 12 searches links. Any other code, or an id that is not
/// found, reaches the throw.
/// </summary>
private void EnsureInList(string id,int operation){
switch(operation){
case 4:
if(FindItem(id)!=null)return;
break;
case 12:
if(FindLink(id)!=null)return;
break;
}
TextBuffer message=new TextBuffer();
message.Format("Can't find id: \"%s\" in the list.",new object[]{id});
throw new ServiceException(202,message.ToText());
}
private SearchItem FindItem(string id){
// An empty id returns null without scanning. Otherwise the first entry whose id compares equal
// wins.
if(this.LengthOf(id)==0)return null;else{
for(int i=0;i<items.Count;i++){
SearchItem item=(SearchItem)items[i];
if(Compare(id,item.GetId())==0)return item;
}
return null;
}
}
private ShareLink FindLink(string id){
// Same lookup as FindItem, applied to links.
if(this.LengthOf(id)==0)return null;else{
for(int i=0;i<links.Count;i++){
ShareLink link=(ShareLink)links[i];
if(Compare(id,link.GetId())==0)return link;
}
return null;
}
}
private int ParseItemType(string value){
// Accepts both the full model type names and the short lowercase forms, so "folder" gives 1.
// Unknown values map to 0, the same as a file.
if(Compare(value,"ShareFile.Api.Models.File")==0||Compare(value,"file")==0)return 0;else if(Compare(value,"ShareFile.Api.Models.Folder")==0||Compare(value,"folder")==0)return 1;else if(Compare(value,"ShareFile.Api.Models.Link")==0||Compare(value,"link")==0)return 2;else if(Compare(value,"ShareFile.Api.Models.Note")==0||Compare(value,"note")==0)return 3;else if(Compare(value,"ShareFile.Api.Models.SymbolicLink")==0||Compare(value,"symboliclink")==0)return 4;else return 0;
}
private int ParseShareType(string value){
// Anything other than "Request", including Send, maps to 0.
if(Compare(value,"Send")==0)return 0;else if(Compare(value,"Request")==0)return 1;else return 0;
}
private int ParseAccessLevel(string value){
// Unknown names map to 0, the same as Anonymous. BuildShareJson maps these numbers back to the
// same names.
if(Compare(value,"Anonymous")==0)return 0;else if(Compare(value,"RequireUserInfo")==0)return 1;else if(Compare(value,"RequireLoginEmployeesAndClients")==0)return 2;else if(Compare(value,"RequireLoginEmployeesOnly")==0)return 3;else return 0;
}
private string GetUploadMethod(){
// Resumable uploads ask for the streamed method, and all others for standard.
if(Resumable)return"streamed";else return"standard";
}
private void ComputeMd5(ByteBuffer data,string path,TextBuffer hash){
// In DoUpload it gets a null buffer and the temp file path, hashing the file. In OnChunkReceived
// it gets the chunk and an empty path, hashing only that chunk.
HashData("md5",path,data,dataBuffer,false,false,hash);
}
/// <summary>
/// Each field is copied only when its node exists, so absent fields keep the new item's defaults.
/// </summary>
private void ParseItem(string path,SearchItem item){
TextBuffer parentPath=new TextBuffer();
if(this.PathExistsWithSuffix(path,"CreatorFirstName")){
item.SetCreatorFirstName(NodeText());
}
if(this.PathExistsWithSuffix(path,"CreatorLastName")){
item.SetCreatorLastName(NodeText());
}
if(this.PathExistsWithSuffix(path,"CreationDate")){
item.SetCreationDate(NodeText());
}
if(this.PathExistsWithSuffix(path,"Description")){
item.SetDescription(NodeText());
}
if(this.PathExistsWithSuffix(path,"ExpirationDate")){
item.SetExpirationDate(NodeText());
}
if(this.PathExistsWithSuffix(path,"id")){
item.SetId(NodeText());
}
if(this.PathExistsWithSuffix(path,"Name")){
item.SetName(NodeText());
}
if(this.PathExistsWithSuffix(path,"path")){
item.SetPath(NodeText());
}
if(this.PathExistsWithSuffix(path,"odata.type")){
item.SetItemType(ParseItemType(NodeText()));
}
if(this.PathExistsWithSuffix(path,"FileSizeBytes")){
item.SetSize(ReadLong());
}
// The parent id sits in a nested Parent object. For example, "/json/value/[2]/" becomes
// "/json/value/[2]/Parent/" and its Id is read.
parentPath.Set(path);
parentPath.Append("Parent/");
if(this.PathExistsWithSuffix(parentPath.ToText(),"Id")){
item.SetParentId(NodeText());
}
}
/// <summary>
/// NotifyOnUse is nested under Settings, which operations 13 and 14 request through $expand.
/// </summary>
private void ParseLink(string path,ShareLink link){
if(this.PathExistsWithSuffix(path,"Id")){
link.SetId(NodeText());
}
if(this.PathExistsWithSuffix(path,"Uri")){
link.SetUri(NodeText());
}
if(this.PathExistsWithSuffix(path,"Title")){
link.SetTitle(NodeText());
}
if(this.PathExistsWithSuffix(path,"ShareType")){
link.SetShareType(ParseShareType(NodeText()));
}
if(this.PathExistsWithSuffix(path,"ShareAccessLevel")){
link.SetAccessLevel(ParseAccessLevel(NodeText()));
}
if(this.PathExistsWithSuffix(path,"CreationDate")){
link.SetCreationDate(NodeText());
}
if(this.PathExistsWithSuffix(path,"ExpirationDate")){
link.SetExpirationDate(NodeText());
}
if(this.PathExistsWithSuffix(path,"IsViewOnly")){
link.SetViewOnly(IsTrue());
}
if(this.PathExistsWithSuffix(path,"MaxDownloads")){
link.SetMaxDownloads(ReadInt());
}
if(this.PathExistsWithSuffix(path,"Settings/NotifyOnUse")){
link.SetNotifyOnUse(IsTrue());
}
if(this.PathExistsWithSuffix(path,"TotalDownloads")){
link.SetTotalDownloads(ReadInt());
}
}
/// <summary>
/// Flags are copied when present. The Id field is a composite "principalid=P,itemid=I" that gets
/// split into its two parts.
/// </summary>
private void ParsePermission(string path,SharePermission permission){
TextBuffer idText=new TextBuffer();
TextBuffer itemPart=new TextBuffer();
TextBuffer principalPart=new TextBuffer();
if(this.PathExistsWithSuffix(path,"CanUpload")){
permission.SetCanUpload(IsTrue());
}
if(this.PathExistsWithSuffix(path,"CanDownload")){
permission.SetCanDownload(IsTrue());
}
if(this.PathExistsWithSuffix(path,"CanView")){
permission.SetCanView(IsTrue());
}
if(this.PathExistsWithSuffix(path,"CanDelete")){
permission.SetCanDelete(IsTrue());
}
if(this.PathExistsWithSuffix(path,"CanManagePermissions")){
permission.SetCanManagePermissions(IsTrue());
}
if(this.PathExistsWithSuffix(path,"NotifyOnDownload")){
permission.SetNotifyOnDownload(IsTrue());
}
if(this.PathExistsWithSuffix(path,"NotifyOnUpload")){
permission.SetNotifyOnUpload(IsTrue());
}
if(this.PathExistsWithSuffix(path,"IsOwner")){
permission.SetIsOwner(IsTrue());
}
ReadField(path,"Id",idText);
itemPart.Set(idText.ToText());
principalPart.Set(idText.ToText());
// Keeps the text between the first '=' and the first ','. For example, "principalid=u1,itemid=f9"
// yields "u1".
principalPart.Keep(idText.IndexOf('=')+1,idText.IndexOf(','));
// Keeps the text after the last '=', which gives "f9" in the same example.
itemPart.KeepFrom(idText.LastIndexOf('=')+1);
permission.SetItemId(itemPart.ToText());
permission.SetPrincipalId(principalPart.ToText());
}
/// <summary>
/// Search results use different field names (ItemID, DisplayName, ParentID) from item listings, so
/// they need their own parser.
/// </summary>
private void ParseSearchResult(string path,SearchItem item){
if(this.PathExistsWithSuffix(path,"CreatorFirstName")){
item.SetCreatorFirstName(NodeText());
}
if(this.PathExistsWithSuffix(path,"CreatorLastName")){
item.SetCreatorLastName(NodeText());
}
if(this.PathExistsWithSuffix(path,"CreationDate")){
item.SetCreationDate(NodeText());
}
if(this.PathExistsWithSuffix(path,"ItemID")){
item.SetId(NodeText());
}
if(this.PathExistsWithSuffix(path,"DisplayName")){
item.SetName(NodeText());
}
if(this.PathExistsWithSuffix(path,"Path")){
item.SetPath(NodeText());
}
if(this.PathExistsWithSuffix(path,"ItemType")){
item.SetItemType(ParseItemType(NodeText()));
}
if(this.PathExistsWithSuffix(path,"Size")){
item.SetSize(ReadLong());
}
if(this.PathExistsWithSuffix(path,"ParentID")){
item.SetParentId(NodeText());
}
}
private void ParseUser(string path,UserRecord user){
if(this.PathExistsWithSuffix(path,"Id")){
user.SetId(NodeText());
}
if(this.PathExistsWithSuffix(path,"FirstName")){
user.SetFirstName(NodeText());
}
if(this.PathExistsWithSuffix(path,"LastName")){
user.SetLastName(NodeText());
}
if(this.PathExistsWithSuffix(path,"Company")){
user.SetCompany(NodeText());
}
if(this.PathExistsWithSuffix(path,"Email")){
user.SetEmail(NodeText());
}
if(this.PathExistsWithSuffix(path,"CreatedDate")){
user.SetCreatedDate(NodeText());
}
}
/// <summary>
/// odata.count gives the number of entries, which are addressed 1-based as value/[1]/ through
/// value/[n]/. The list is replaced, not appended to.
/// </summary>
private void ParseItems(string path){
items.Clear();
TextBuffer entryPath=new TextBuffer();
TextBuffer count=new TextBuffer();
ReadField(path,"odata.count",count);
for(int i=0;i<count.ToInt();i++){
entryPath.Set(path);
entryPath.Append("value/[");
entryPath.AppendNumber(i+1);
entryPath.Append("]/");
AddItem(entryPath.ToText());
}
}
/// <summary>
/// Same loop as ParseItems, but it fills links and fires LinkList for each entry.
/// </summary>
private void ParseLinks(string path){
links.Clear();
TextBuffer entryPath=new TextBuffer();
TextBuffer count=new TextBuffer();
ReadField(path,"odata.count",count);
for(int i=0;i<count.ToInt();i++){
entryPath.Set(path);
entryPath.Append("value/[");
entryPath.AppendNumber(i+1);
entryPath.Append("]/");
AddLink(entryPath.ToText(),true);
}
}
/// <summary>
/// Same loop, filling permissions from the access-control listing.
/// </summary>
private void ParsePermissions(string path){
permissions.Clear();
TextBuffer entryPath=new TextBuffer();
TextBuffer count=new TextBuffer();
ReadField(path,"odata.count",count);
for(int i=0;i<count.ToInt();i++){
entryPath.Set(path);
entryPath.Append("value/[");
entryPath.AppendNumber(i+1);
entryPath.Append("]/");
AddPermission(entryPath.ToText());
}
}
/// <summary>
/// The result count comes from the children of /json/Results, not from odata.count.
/// </summary>
private void ParseSearchResults(){
items.Clear();
TextBuffer entryPath=new TextBuffer();
this.SetPath("/json/Results");
int count=this.ChildCount();
this.SetPath("/json/PartialResults");
// For example, skip 0, 25 results and PartialResults true give skip 25 for the next call. false
// resets skip to 0 so the next search starts from the beginning.
if(IsTrue())searchSkip+=count;else searchSkip=0;
for(int i=0;i<count;i++){
entryPath.Set("/json/");
entryPath.Append("Results/[");
entryPath.AppendNumber(i+1);
entryPath.Append("]/");
AddSearchResult(entryPath.ToText());
}
}
/// <summary>
/// Same loop, filling users from the address book.
/// </summary>
private void ParseUsers(string path){
users.Clear();
TextBuffer entryPath=new TextBuffer();
TextBuffer count=new TextBuffer();
ReadField(path,"odata.count",count);
for(int i=0;i<count.ToInt();i++){
entryPath.Set(path);
entryPath.Append("value/[");
entryPath.AppendNumber(i+1);
entryPath.Append("]/");
AddUser(entryPath.ToText());
}
}
/// <summary>
/// Runs the upload in order: it sizes the data, stages local data in a temp file, asks for an
/// upload address unless resuming, sends chunks or one POST, then cleans up.
/// </summary>
private void DoUpload(){
// A resumed upload reuses the existing tempFile path and the chunkUri from the earlier operation
// 7.
bool resuming=Resumable&&UploadOffset>0L;
uploadSize=GetUploadLength(dataBuffer);
bool usedTempFile=false;
// For local data, the size is taken from the temp file rather than the buffer.
if(uploadSize>0L&&this.UsesLocalFile()){
if(!resuming){
CreateTempFile(tempFile);
WriteTempFile(tempFile.ToText(),true,dataBuffer,UploadSource);
}
usedTempFile=true;
uploadSize=GetFileLength(tempFile.ToText());
}
this.ResetTransfer();
base.IsTransferring=true;
try{
// Only a fresh upload asks for an upload address.
if(UploadOffset==0L){
Execute(7);
}
if(Resumable){
// The file hash is computed once and kept across chunks, then sent with the finishing chunk.
if(fileHash.Length()==0){
this.ComputeMd5(null,tempFile.ToText(),fileHash);
}
this.UploadInChunks(uploadSize,dataBuffer,tempFile.ToText());
}else{
Execute(8);
}
}
finally{
if(!Resumable)this.EndUpload();
base.IsTransferring=false;
}
if(usedTempFile){
DeleteTempFile(tempFile.ToText());
tempFile.Clear();
}
// Execute skips EndOperation for operation 8, so it runs once here after all chunks. The chunk and
// hash fields are then cleared for the next upload.
EndOperation();
chunkData.Clear();
chunkHash.Clear();
fileHash.Clear();
finishUpload=false;
uploadSize=0L;
}
/// <summary>
/// Handles one chunk. It works out the chunk index from the offset, marks the last chunk, hashes
/// the chunk, sends it and advances the offset. For example, total 10,000,000, ChunkSize 4,000,000
/// and offset 8,000,000 give index 2, and the remaining 2,000,000 bytes do not exceed ChunkSize, so
/// finish is true.
/// </summary>
protected internal override void OnChunkReceived(ByteBuffer chunk,long total){
chunkIndex=(int)(UploadOffset/base.ChunkSize);
if(!(total-UploadOffset>base.ChunkSize)){
finishUpload=true;
}
this.ComputeMd5(chunk,"",chunkHash);
chunkData.Set(chunk.ToArray());
Execute(8);
// The offset advances only after Execute returns, so a failing chunk leaves UploadOffset at that
// chunk's start.
UploadOffset+=chunk.Length();
}
/// <summary>
/// Clears only the fields the coming operation fills. A response lacking the value then yields
/// empty text rather than the previous call's result.
/// </summary>
private void ClearResults(int operation){
switch(operation){
case 1:
case 2:
case 8:
case 16:
resultId.Clear();
break;
case 10:
case 29:
case 30:
case 31:
shareUri.Clear();
break;
case 7:
uploadUri.Clear();
chunkUri.Clear();
break;
case 9:
dataBuffer.Clear();
break;
case 28:
downloadSize=0L;
break;
}
}
/// <summary>
/// Chunk uploads go to the address the server returned, and all other operations go to the API base
/// plus customParams. A query string already present in the URL is moved into QueryParams so all
/// parameters are appended together at the end.
/// </summary>
private void BuildUrl(int operation,TextBuffer url){
QueryParams.Clear();
int queryStart;
if(operation==8){
if(this.LengthOf(chunkUri.ToText())!=0){
url.Set(chunkUri.ToText());
}else{
url.Set(uploadUri.ToText());
}
}else{
url.Set("https://[SUBDOMAIN].sf-api.com/sf/v3");
for(int i=0;i<customParams.Count;i++){
NameValuePair param=(NameValuePair)customParams[i];
AddQueryParam(param.GetName(),param.GetValue());
}
}
queryStart=url.IndexOf('?');
if(queryStart>-1){
StringList pairs=new StringList();
// For example, "…?uploadid=x&a" splits into the pairs uploadid=x and a, and the address is cut
// back to before the '?'.
SplitString(url.Substring(queryStart+1),"&",pairs);
url.Keep(0,queryStart);
TextBuffer pair=new TextBuffer();
TextBuffer value=new TextBuffer();
for(int i=0;i<pairs.Size();i++){
pair.Set(pairs.Get(i));
int separator=pair.IndexOf('=');
// A pair whose '=' is its first or last character gets an empty value.
if(separator>0&&separator<pair.Length()-1){
value.Set(pair.Substring(separator+1));
}else{
value.Clear();
}
pair.Keep(0,separator);
AddQueryParam(pair.ToText(),value.ToText());
}
}
switch(operation){
case 1:
url.Append("/Items([ITEMID])/Copy");
AddQueryParam("targetid",targetId.ToText());
break;
case 2:
url.Append("/Items([ITEMID])/Folder");
break;
case 3:
case 4:
url.Append("/Items([ITEMID])");
AddQueryParam("forceSync",forceSync?"true":"false");
break;
case 5:
if(itemId.Length()!=0){
url.Append("/Items([ITEMID])");
AddQueryParam("includeDeleted",includeDeleted?"true":"false");
}else{
url.Append("/Items/ByPath");
AddQueryParam("path",itemPath.ToText());
}
break;
case 6:
url.Append("/Items([ITEMID])/Children");
AddQueryParam("includeDeleted",includeDeleted?"true":"false");
break;
case 7:
url.Append("/Items([ITEMID])/Upload");
AddQueryParam("method",GetUploadMethod());
AddQueryParam("canResume",Resumable?"true":"false");
AddQueryParam("fileName",fileName.ToText());
AddQueryParamLong("fileSize",uploadSize);
AddQueryParam("raw","true");
AddQueryParam("overwrite",Overwrite?"true":"false");
break;
case 8:
AddQueryParam("fmt","json");
if(Resumable){
AddQueryParamInt("index",chunkIndex);
AddQueryParamLong("byteOffset",UploadOffset);
AddQueryParam("hash",chunkHash.ToText());
AddQueryParam("finish",finishUpload?"true":"false");
AddOptionalQueryParam("filehash",finishUpload?fileHash.ToText():"");
}
break;
case 9:
url.Append("/Items([ITEMID])/Download");
break;
case 10:
case 29:
url.Append("/Shares");
AddQueryParam("notify",shareDraft.GetNotifyOnUse()?"true":"false");
break;
case 13:
url.Append("/Shares([LINKID])");
AddQueryParam("includeExpired",includeExpired?"true":"false");
AddQueryParam("$expand","Settings");
break;
case 11:
url.Append("/Shares([LINKID])");
break;
case 14:
url.Append("/Shares");
AddQueryParam("includeExpired",includeExpired?"true":"false");
AddQueryParam("$expand","Settings");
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
AddQueryParam("completely",deleteUserCompletely?"true":"false");
break;
case 18:
url.Append("/Users([USERID])");
break;
case 19:
if(this.LengthOf(userEmail.ToText())==0){
url.Append("/Users([USERID])");
}else{
url.Append("/Users");
AddQueryParam("emailaddress",userEmail.ToText());
}
break;
case 20:
url.Append("/Accounts/AddressBook");
AddOptionalQueryParam("type",listUsersType.ToText());
break;
case 21:
case 22:
url.Append("/Items([ITEMID])/AccessControls");
AddQueryParam("recursive",recursive?"true":"false");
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
AddQueryParam("query",searchQuery.ToText());
AddQueryParamInt("skip",searchSkip);
// maxResults is sent only when a page size has been set.
if(searchPageSize>0)AddQueryParamInt("maxResults",searchPageSize);
break;
case 26:
url.Append(requestPath.ToText());
break;
case 27:
url.Append("/Items([ITEMID])");
break;
case 28:
url.Append("/Items([ITEMID])");
break;
case 30:
url.Append("/Shares/Send");
AddQueryParam("notify",shareDraft.GetNotifyOnUse()?"true":"false");
break;
case 31:
url.Append("/Shares/Request");
AddQueryParam("notify",shareDraft.GetNotifyOnUse()?"true":"false");
break;
case 33:
url.Append("/Items([ITEMID])/BulkDelete");
AddQueryParam("deletePermanently",deletePermanently?"true":"false");
AddQueryParam("forceSync",forceSync?"true":"false");
break;
}
// Placeholders are filled only after the operation path is appended, because most paths carry
// them.
url.Replace("[SUBDOMAIN]",accountSubdomain.ToText());
url.Replace("[ITEMID]",itemId.ToText());
url.Replace("[LINKID]",linkId.ToText());
url.Replace("[USERID]",userId.ToText());
for(int i=0;i<QueryParams.Count;i++){
NameValuePair param=(NameValuePair)QueryParams[i];
url.AppendChar(i>0?'&':'?');
url.AppendEncoded(param.GetName());
url.AppendChar('=');
// Chunk-request values are appended as they arrived in the server address. Other values are
// encoded.
if(operation==8){
url.Append(param.GetValue());
}else{
url.AppendEncoded(param.GetValue());
}
}
}
/// <summary>
/// Builds the body for the operation. The default case sends an empty body.
/// </summary>
private void BuildBody(int operation){
TextBuffer body=new TextBuffer();
SearchItem item=null;
ShareLink link=null;
SharePermission permission=null;
switch(operation){
case 2:
body.Append("{\r\n");
body.Append("\"name\":\"");
body.Append(ItemSyncClient.EscapeJson(folderName.ToText()));
body.Append("\"\r\n}");
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 33:
body.Append("[");
// For example, itemIds a,b give ["a","b"].
for(int i=0;i<itemIds.Size();i++){
body.Append("\"");
body.Append(itemIds.Get(i));
body.Append("\"");
if(!(i==itemIds.Size()-1)){
body.Append(",");
}else{
body.Append("]");
}
}
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 8:
// PrepareChunk supplies either the current chunk or the whole upload.
this.PrepareChunk(uploadSize,tempFile.ToText());
if(requestBody.Length()>0)SetRequestBody(requestBody.ToArray());
break;
case 4:
// The lookup succeeds because UpdateItem has already checked the id with EnsureInList.
item=FindItem(itemId.ToText());
body.Append("{\r\n");
body.Append("\"Name\":\"");
body.Append(ItemSyncClient.EscapeJson(item.GetName()));
body.Append("\",\r\n\"Description\":\"");
body.Append(ItemSyncClient.EscapeJson(item.GetDescription()));
body.Append("\",\r\n\"ExpirationDate\":\"");
body.Append(item.GetExpirationDate());
body.Append("\",\r\n\"Parent\":{\r\n \"Id\":\"");
body.Append(item.GetParentId());
body.Append("\"\r\n}\r\n}");
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 10:
link=shareDraft;
this.BuildShareJson(0,false,link);
if(requestBody.Length()>0)SetRequestBody(requestBody.ToArray());
break;
case 30:
link=shareDraft;
this.BuildShareJson(0,true,link);
if(requestBody.Length()>0)SetRequestBody(requestBody.ToArray());
break;
case 29:
link=shareDraft;
this.BuildShareJson(1,false,link);
if(requestBody.Length()>0)SetRequestBody(requestBody.ToArray());
break;
case 31:
link=shareDraft;
this.BuildShareJson(1,true,link);
if(requestBody.Length()>0)SetRequestBody(requestBody.ToArray());
break;
case 12:
// Already checked by UpdateLink. The access level is sent as its number, unlike BuildShareJson,
// which sends the name.
link=FindLink(linkId.ToText());
body.Append("{\r\n");
body.Append("\"Title\":\"");
body.Append(ItemSyncClient.EscapeJson(link.GetTitle()));
body.Append("\",\r\n\"ShareAccessLevel\":\"");
body.AppendNumber(link.GetAccessLevel());
body.Append("\",\r\n\"ExpirationDate\":\"");
body.Append(link.GetExpirationDate());
body.Append("\",\r\n\"IsViewOnly\":\"");
body.Append(link.IsViewOnly()?"true":"false");
body.Append("\",\r\n\"NotifyOnUse\":\"");
body.Append(link.GetNotifyOnUse()?"true":"false");
body.Append("\",\r\n\"MaxDownloads\":\"");
body.AppendNumber(link.GetMaxDownloads());
body.Append("\"\r\n}");
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 16:
// Built from userDraft, which CreateUser filled just before Execute.
body.AppendFormat("{\r\n\"FirstName\":\"%s\",\r\n\"LastName\":\"%s\",\r\n\"Email\":\"%s\",\r\n\"Company\":\"%s\"}",new object[]{userDraft.GetFirstName(),userDraft.GetLastName(),userDraft.GetEmail(),userDraft.GetCompany()});
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 18:
// Only non-empty user fields are written, so unset fields stay unchanged on the server.
base.ResetHeaderWriter();
HeaderWriter.BeginObject();
if(userFirstName.Length()!=0)this.WriteRaw("FirstName",userFirstName.ToText());
if(userLastName.Length()!=0)this.WriteRaw("LastName",userLastName.ToText());
if(userEmail.Length()!=0)this.WriteRaw("Email",userEmail.ToText());
if(userCompany.Length()!=0)this.WriteRaw("Company",userCompany.ToText());
HeaderWriter.EndObject();
body.Append(HeaderWriter.GetText());
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 21:
permission=permissionDraft;
this.BuildPermissionJson(body,permission,true);
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 22:
// The index was checked against permissions.Count by SetAccessRecursive.
permission=(SharePermission)permissions[permissionIndex];
this.BuildPermissionJson(body,permission,false);
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
case 26:
if(requestBody.Length()>0)SetRequestBody(requestBody.ToArray());
break;
case 27:
body.Append("{\r\n");
// The name is optional. Without it, only Parent changes, which is a move without a rename.
if(fileName.Length()>0){
body.Append("\"Name\":\"");
body.Append(ItemSyncClient.EscapeJson(fileName.ToText()));
body.Append("\",");
}
body.Append("\r\n\"Parent\":{\r\n \"Id\":\"");
body.Append(targetId.ToText());
body.Append("\"\r\n}\r\n}");
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
default:
SetRequestBody(JsonEncoder.ToBytes(body.ToText()));
break;
}
}
/// <summary>
/// Maps each operation to its verb. Operation 26 uses the caller's verb, and unknown codes get GET.
/// </summary>
private void GetHttpMethod(int operation,TextBuffer method){
switch(operation){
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
method.Set(httpMethod.ToText());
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
private void SendRequest(TextBuffer method,string url){
TextBuffer contentType=new TextBuffer();
TextBuffer responseText=new TextBuffer();
try{
try{
if(method.Is("GET")) this.SendGet(url);else if(method.Is("POST")) this.SendPost(url);else if(method.Is("PUT"))SendPut(url);else if(method.Is("DELETE")) this.SendDelete(url);else if(method.Is("HEAD"))this.SendHead(url);else if(method.Is("PATCH")){
// PATCH is sent as PUT with a method override, which finally clears so later requests are
// unaffected.
SetMethodOverride("PATCH");
SendPut(url);
}
}
catch(ServiceException ex){
TextBuffer message=new TextBuffer();
base.ResetContentWriter();
ReadResponseText(responseText);
if(responseText.Length()!=0){
contentType.Set(GetResponseContentType());
if(contentType.Contains("application/json")){
base.ContentWriter.Load(responseText.ToText());
base.ContentWriter.Parse();
TextBuffer code=new TextBuffer();
base.ContentWriter.SelectPath("/json/code");
code.Set(base.ContentWriter.GetText());
if(code.Length()>0){
message.Set(code.ToText());
message.AppendChar(':');
}
code.Clear();
base.ContentWriter.SelectPath("/json/message");
message.Append(base.ContentWriter.GetText());
}else{
message.Set(responseText.ToText());
}
}
if(message.Length()==0){
throw ex;
}
throw new ServiceException(600,message.ToText());
}
}
finally{
SetMethodOverride("");
}
contentType.Set(GetResponseContentType());
// Successful JSON replies are parsed here so Execute can read fields from /json/ paths.
if(contentType.Contains("application/json")){
ReadResponseText(responseText);
ParseResponse(responseText);
}
// While a transfer is running, its state is left for the transfer code to end.
if(!base.IsTransferring)this.ResetTransfer();
this.CompleteRequest();
}
/// <summary>
/// Chunk data, when present, is sent as is. Otherwise the whole upload is loaded, and if loading
/// fails the body stays empty and BuildBody sends none.
/// </summary>
private void PrepareChunk(long length,string path){
requestBody.Clear();
if(chunkData.Length()>0){
requestBody.Set(chunkData.ToArray());
}else{
PrepareUploadData(length);
bool loaded=LoadUploadData(path);
if(loaded){
requestBody.Set(dataBuffer.ToArray());
}
}
}
/// <summary>
/// shareType 0 (Send) lists the items, and 1 (Request) names the folder. byEmail switches the item
/// format, giving "Items":["a"] by email and [{"Id":"a"}] otherwise. Title and expiration are added
/// only when non-empty, and the view-online access right only for view-only links.
/// </summary>
private void BuildShareJson(int shareType,bool byEmail,ShareLink link){
requestBody.Clear();
requestBody.Append("{\r\n");
requestBody.Append("\"ShareType\":\"");
requestBody.Append(shareType==0?"Send":"Request");
requestBody.Append("\",\r\n");
if(shareType==0){
requestBody.Append("\"Items\":[");
for(int i=0;i<itemIds.Size();i++){
requestBody.Append(byEmail?"\"":"{\"Id\":\"");
requestBody.Append(itemIds.Get(i));
if(!(i==itemIds.Size()-1)){
requestBody.Append(byEmail?"\",":"\"},\r\n");
}else{
requestBody.Append(byEmail?"\"],\r\n":"\"}],\r\n");
}
}
}else if(shareType==1){
if(byEmail){
requestBody.Append("\"FolderId\":\"");
requestBody.Append(targetId.ToText());
requestBody.Append("\",\r\n");
}else{
requestBody.Append("\"Parent\":{\"Id\":\"");
requestBody.Append(targetId.ToText());
requestBody.Append("\"},\r\n");
}
}
if(byEmail){
requestBody.Append("\"Emails\":[");
for(int i=0;i<emails.Size();i++){
requestBody.Append("\"");
requestBody.Append(emails.Get(i));
requestBody.Append("\"");
if(!(i==emails.Size()-1)){
requestBody.Append(",");
}else{
requestBody.Append("],\r\n");
}
}
requestBody.Append("\"Subject\":\"");
requestBody.Append(ItemSyncClient.EscapeJson(emailSubject.ToText()));
requestBody.Append("\",\r\n\"Body\":\"");
requestBody.Append(ItemSyncClient.EscapeJson(emailBody.ToText()));
requestBody.Append("\",\r\n");
}
if(this.LengthOf(link.GetTitle())!=0){
requestBody.Append("\"Title\":\"");
requestBody.Append(ItemSyncClient.EscapeJson(link.GetTitle()));
requestBody.Append("\",\r\n");
}
if(this.LengthOf(link.GetExpirationDate())!=0){
requestBody.Append("\"ExpirationDate\":\"");
requestBody.Append(link.GetExpirationDate());
requestBody.Append("\",\r\n");
}
requestBody.Append("\"ShareAccessLevel\":\"");
switch(link.GetAccessLevel()){
case 0:
requestBody.Append("Anonymous");
break;
case 1:
requestBody.Append("RequireUserInfo");
break;
case 2:
requestBody.Append("RequireLoginEmployeesAndClients");
break;
case 3:
requestBody.Append("RequireLoginEmployeesOnly");
break;
}
requestBody.Append("\",\r\n");
if(link.IsViewOnly()){
requestBody.Append("\"ShareAccessRight\":{\"ShareAccessRightType\":\"ViewOnline\"},\r\n");
}
requestBody.Append("\"MaxDownloads\":\"");
requestBody.AppendNumber(link.GetMaxDownloads());
requestBody.Append("\"\r\n}");
}
/// <summary>
/// With useDraftIds true (create), the ids come from userId and itemId; with false (update), they
/// come from the stored permission. Flags are written as quoted strings, and Message is added only
/// when CreatePermissionNotify is on.
/// </summary>
private void BuildPermissionJson(TextBuffer body,SharePermission permission,bool useDraftIds){
body.Clear();
body.AppendFormat("{\r\n\"Principal\":{\"Id\":\"%s\"},\r\n\"Id\":\"principalid=%s,itemid=%s\",\r\n",new object[]{useDraftIds?userId.ToText():permission.GetPrincipalId(),useDraftIds?userId.ToText():permission.GetPrincipalId(),useDraftIds?itemId.ToText():permission.GetItemId()});
body.AppendFormat("\"CanUpload\":\"%s\",\r\n\"CanDownload\":\"%s\",\r\n\"CanView\":\"%s\",\r\n\"CanDelete\":\"%s\",\r\n\"CanManagePermissions\":\"%s\"",new object[]{permission.GetCanUpload()?"true":"false",permission.GetCanDownload()?"true":"false",permission.GetCanView()?"true":"false",permission.GetCanDelete()?"true":"false",permission.GetCanManagePermissions()?"true":"false"});
body.AppendFormat(",\r\n\"NotifyOnUpload\":\"%s\",\r\n\"NotifyOnDownload\":\"%s\"",new object[]{permission.GetNotifyOnUpload()?"true":"false",permission.GetNotifyOnDownload()?"true":"false"});
if(notifyPermission){
body.Append(",\r\n\"Message\":\"");
body.Append(notifyMessage.ToText());
body.Append("\"");
}
body.Append("}");
}
/// <summary>
/// Reads the node at basePath + name into target, or leaves target empty when it is absent.
/// </summary>
private void ReadField(string basePath,string name,TextBuffer target){
TextBuffer path=new TextBuffer();
path.Append(basePath);
path.Append(name);
ReadValue(path.ToText(),target);
}
private void ReadValue(string path,TextBuffer target){
target.Clear();
if(PathExists(path)){
target.Set(NodeText());
}
}
/// <summary>
/// The single request pipeline behind every operation. The order matters: results are cleared, then
/// the URL, body and verb are built from the fields the caller set, then the request is sent and
/// the reply read.
/// </summary>
private void Execute(int operation){
TextBuffer url=new TextBuffer();
TextBuffer method=new TextBuffer();
if(oauth.HasAccessToken()&&authorization.Length()==0){
// The token is refreshed only when automatic refresh is enabled.
if(oauth.IsAutomaticRefresh())oauth.FetchAccessToken(false);
JsonValueHolder.Set(oauth.GetAccessToken());
JsonValueHolder.Normalize();
base.SetAuthorization(JsonValueHolder.ToText());
}
ClearResults(operation);
this.BuildUrl(operation,url);
BuildBody(operation);
this.GetHttpMethod(operation,method);
this.SendRequest(method,url.ToText());
switch(operation){
case 1:
ReadValue("/json/id",resultId);
break;
case 2:
ReadValue("/json/id",resultId);
break;
case 5:
items.Clear();
AddItem("/json/");
break;
case 6:
ParseItems("/json/");
break;
case 7:
ReadValue("/json/ChunkUri",uploadUri);
// ChunkUri is copied to chunkUri only for resumable uploads, so a single-request upload goes to
// uploadUri.
if(Resumable)ReadValue("/json/ChunkUri",chunkUri);
break;
case 8:
// The upload response carries the new item's id in its first value entry.
ReadValue("/json/value/[1]/id",resultId);
break;
case 10:
case 29:
case 30:
case 31:
// Share creation records the returned link without firing LinkList and returns its Uri.
links.Clear();
AddLink("/json/",false);
ReadValue("/json/Uri",shareUri);
break;
case 13:
links.Clear();
AddLink("/json/",true);
break;
case 14:
ParseLinks("/json/");
break;
case 15:
ParseItems("/json/");
break;
case 16:
ReadValue("/json/id",resultId);
break;
case 19:
users.Clear();
AddUser("/json/");
break;
case 20:
ParseUsers("/json/");
break;
case 23:
permissions.Clear();
AddPermission("/json/");
break;
case 24:
ParsePermissions("/json/");
break;
case 25:
this.ParseSearchResults();
break;
case 28:
// The size is parsed through JsonValueHolder and used by DownloadItem for BeginDownload.
ReadValue("/json/FileSizeBytes",JsonValueHolder);
downloadSize=JsonValueHolder.ToLong();
break;
}
// Left out for the download request and for upload chunks; DoUpload calls EndOperation once after
// the last chunk.
if(operation!=9&&!(operation==8))EndOperation();
}
/// <summary>
/// Fragments and status messages are ignored by this client.
/// </summary>
protected internal override void OnDataFragment(string name,int index,byte[]data,int length,bool last){
}
protected internal override void OnStatusMessage(TextBuffer message){
}
/// <summary>
/// Each Fire method forwards to the listener and does nothing when there is none.
/// </summary>
public override void FireFragmentComplete(int fragment,int count,bool[]completed){
if(listener!=null){
listener.FireFragmentComplete(fragment,count,completed);
}
}
public void FireItemList(string id,string name,string path,string creationDate,string creatorFirstName,int itemType,string parentId,string description,string expirationDate,string creatorLastName,long size){
if(listener!=null){
listener.FireItemList(id,name,path,creationDate,creatorFirstName,itemType,parentId,description,expirationDate,creatorLastName,size);
}
}
public void FireLinkList(string id,string title,string uri,int shareType,int accessLevel,string expirationDate,string creationDate,bool viewOnly,int maxDownloads,int totalDownloads,bool notifyOnUse){
if(listener!=null){
listener.FireLinkList(id,title,uri,shareType,accessLevel,expirationDate,creationDate,viewOnly,maxDownloads,totalDownloads,notifyOnUse);
}
}
public void FirePermissionList(string itemIdValue,string principalId,bool canDelete,bool canDownload,bool canManagePermissions,bool canUpload,bool canView,bool isOwner,bool notifyOnDownload,bool notifyOnUpload){
if(listener!=null){
listener.FirePermissionList(itemIdValue,principalId,canDelete,canDownload,canManagePermissions,canUpload,canView,isOwner,notifyOnDownload,notifyOnUpload);
}
}
public void FireUserList(string id,string firstName,string lastName,string company,string email,string createdDate){
if(listener!=null){
listener.FireUserList(id,firstName,lastName,company,email,createdDate);
}
}
}
}
