using System;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// DriveClient's other half: the second names under which its other files reach its fields,
	/// settings and steps. Lists: resources (fileList; a revision listing fills it too), permissionList
	/// (excludedFileIds), sharedDrives (stringsList), changes (fieldsList). about the About record
	/// (requestOptions), fieldsMode (requestedFields), resumeUrl the resumable upload's session URL (fileName),
	/// changesToken/startToken the changes page token and start page token, sharedDriveId the drive id, domainAdminAccess UseDomainAdminAccess, keepRequestState the flag that
	/// keeps the request state between the requests of one call (isDirty), credentials the OAuth authorizer.
	/// </summary>
	internal partial class DriveClient {
		private readonly TextBuffer2 changesPageToken = new TextBuffer2();
		private readonly TextBuffer2 startPageToken = new TextBuffer2();
		private readonly TextBuffer2 driveId = new TextBuffer2();
		private readonly TextBuffer2 permissionsPageToken = new TextBuffer2();
		private readonly TextBuffer2 revisionsPageToken = new TextBuffer2();
		private readonly TextBuffer2 drivesPageToken = new TextBuffer2();
		private readonly TextBuffer2 createdTimeFormat = new TextBuffer2();
		private readonly TextBuffer2 modifiedTimeFormat = new TextBuffer2();
		private readonly TextBuffer2 revisionFilter = new TextBuffer2();
		private readonly TextBuffer2 responseTarget = new TextBuffer2();
		private readonly TextBuffer2 resourceName = new TextBuffer2();
		private bool useDomainAdminAccess;
		/// <summary>Set while an upload session's status is asked for (CheckUploadStatus).</summary>
		private bool checkingUploadStatus;
		private bool reportUploadLength = true;
		private DriveJsonWriter jsonWriter;
		private JsonInput errorInput;

		private ObjectList2 resources { get { return fileList; } }
		private ObjectList2 revisions { get { return fileList; } }
		private ObjectList2 permissionList { get { return excludedFileIds; } }
		private ObjectList2 permissions { get { return excludedFileIds; } }
		private ObjectList2 sharedDrives { get { return stringsList; } }
		private ObjectList2 drives { get { return stringsList; } }
		private ObjectList2 changes { get { return fieldsList; } }
		private FileLock about { get { return requestOptions; } }
		private TextBuffer2 fieldsMode { get { return requestedFields; } }
		private TextBuffer2 resumeUrl { get { return fileName; } }
		private TextBuffer2 uploadSessionUrl { get { return fileName; } }
		private TextBuffer2 changesToken { get { return changesPageToken; } }
		private TextBuffer2 startToken { get { return startPageToken; } }
		private TextBuffer2 sharedDriveId { get { return driveId; } }
		/// <summary>Changes are asked for in one shared drive when a drive id is set.</summary>
		private bool inSharedDrive { get { return driveId.Length() > 0; } }
		private int pageSize { get { return maxResults; } }
		private bool domainAdminAccess { get { return useDomainAdminAccess; } }
		private bool iby { get { return AccumulatePages; } }
		private bool accumulateResults { get { return AccumulatePages; } }
		private int permissionsPageSize { get { return maxPermissionResults; } }
		private int revisionsPageSize { get { return maxResults; } }
		private int drivesPageSize { get { return maxSharedDriveResults; } }
		private bool keepRequestState { get { return isDirty; } set { isDirty = value; } }
		private bool batchInProgress { get { return isDirty; } set { isDirty = value; } }
		private OAuthAuthorizer credentials { get { return authorizer; } }
		private ObjectList2 queryParams { get { return AdditionalHeaders; } }
		private DriveJsonWriter httpSession { get { return jsonWriter ?? (jsonWriter = new DriveJsonWriter(RequestJson)); } }
		private JsonInput jsonParser { get { return errorInput ?? (errorInput = new JsonInput(ResponseJson)); } }

		// Checks.
		private void RequireResourceId(string value, string message, bool invalidConfig) { ThrowIfEmpty(value, message, invalidConfig); }
		private int RequireResourceId(string value) { return GetLength(value); }
		private void RequireName(string value, string message) { CheckNotEmpty(value, message); }
		private int LengthOf(string value) { return GetLength(value); }

		// Query parameters (AdditionalHeaders) and the request.
		private void SetQueryParameter(string name, string value) { AddHeader(name, value); }
		private void jR(string name, string value) { AddHeader(name, value); }
		private void jM(string name, string value) { AddHeaderIfValue(name, value); }
		private void SetOptionalQueryParameter(string name, string value) { AddHeaderIfValue(name, value); }
		private void r(bool condition, string name, int value) { AddHeaderIfInt(condition, name, value); }
		private void SetQueryParameterIf(bool condition, string name, int value) { AddHeaderIfInt(condition, name, value); }
		private void SetQueryParameterIf(bool condition, string name, string value) { AddHeaderIf(condition, name, value); }
		private void v(bool condition, string name, string value) { AddHeaderIf(condition, name, value); }
		private void mE(string fields) { ApplyDefaultFields(fields); }
		private void SetFieldsParameter(string fields) { ApplyDefaultFields(fields); }
		private void AddFieldsQuery(string value, string separator, StringList2 values) { ParseValues(value, separator, values); }
		private new void U(ObjectList2 list, string name, string value, bool allowDuplicates) { SetHeaderIn(list, name, value, allowDuplicates); }
		private void I(StringList2 values, string separator, TextBuffer2 output) { WriteJoinedValues(values, separator, output); }
		private Task SendRequest(string path, int method, string body) { return SendCommandAsync(path, method, body); }
		private void ClearState() { ResetRequestState(); }
		private new void eh() { ResetRequestState(); }
		/// <summary>Ends a request: its headers and parameters are dropped.</summary>
		private void GE() { ResetRequest(); }
		private string cW(string name) { return GetHeaderValue(name); }
		private string GetResponseHeader(string name) { return GetHeaderValue(name); }
		private int GetRetryLimit() { return GetRedirectLimit(); }
		private void SetRetryLimit(int value) { SetRedirectLimit(value); }
		/// <summary>The name the upload's chunks are reported under (the file's title).</summary>
		private string GetResourceName() { return resourceName.GetText(); }
		private void SetResourceName(string value) { resourceName.Set(value); }
		private void SetRequestBody(byte[] data, int offset, int count) { SetBodyBytes(data, offset, count); }
		private void ResetParser() { ClearResponse(); }
		/// <summary>0 when an unfinished upload answered 308 with the range it holds (StartByte follows it), else 600.</summary>
		private int jS() { return ResolveResumeStatus(); }

		// The answer.
		private Task<bool> JsonPathExists(string path) { return TrySelectAsync(path); }
		private Task<bool> HasJsonValue(string path, string suffix) { return TrySelectAsync(path, suffix); }
		private string GetSelectedText() { return GetResponseText(); }
		private bool ReadBoolValue() { return IsSelectedTrue(); }
		private bool HasResponseContent() { return responseTarget.Length() > 0; }
		private void GetResponseText(TextBuffer2 output) { output.Set(responseTarget.GetText()); }
		/// <summary>The answer of a custom request goes into the JSON reader.</summary>
		private Task FireResponse(TextBuffer2 body) { return ParseResponseAsync(body); }
		/// <summary>The answer's body text, replacing or added to target.</summary>
		private Task ReadResponse(TextBuffer2 target, bool append) {
			TextBuffer2 body = new TextBuffer2();
			ReadBodyText(body);
			if (append) target.Append(body.GetText()); else target.Set(body.GetText());
			return Task.FromResult(0);
		}
		/// <summary>A custom request with its body (readBody: the answer is parsed as well).</summary>
		private Task SendHttpRequest(string path, int method, string body, bool readBody) { return SendRequestAsync2(path, method, body, readBody); }
		/// <summary>Request logging, the start byte (-1: left) and the data limit of the next request.</summary>
		private void ResetTransfer(bool logRequest, long startByte, bool limitData) {
			LogRequestResponse = logRequest;
			if (startByte > -1) StartByte = startByte;
			ApplyDataLimit(limitData);
		}

		// Page tokens.
		private new void g(string token) { changesPageToken.Set(token); }
		private void SendRequest(string token) { startPageToken.Set(token); }
		private void mf(string token) { drivesPageToken.Set(token); }
		private void SetDrivesPageToken(string token) { drivesPageToken.Set(token); }
		private void b(string token) { permissionsPageToken.Set(token); }
		private void SetPermissionsPageToken(string token) { permissionsPageToken.Set(token); }
		private new void p(string token) { revisionsPageToken.Set(token); }
		private void SetRevisionsPageToken(string token) { revisionsPageToken.Set(token); }
		private void Z(string token) { pageToken.Set(token); }

		// Steps under their second names.
		private Task ja() { return ListRevisionsAsync(); }
		private Task jw() { return ReloadAuthorizationAsync(); }
		private Task oS(string path, ChunkStatus drive) { return AddPermissionAsync(path, drive); }
		private Task p(string path, UploadWindow permission) { return SaveMetadataAsync(path, permission); }
		private Task mj(string folderIds) { return RemoveParentAsync(folderIds); }
		private Task mC(bool keepQuery) { return SetIncludeTrashedAsync(keepQuery); }
		private Task SetupCore(bool keepQuery) { return SetIncludeTrashedAsync(keepQuery); }
		private Task FetchFileMetadata(string fileId, string fields, UploadRequest record) { return RemovePermissionAsync(fileId, fields, record); }
		private Task ModifyParents(string fileId, string removeParents, string addParents) { return CopyMetadataAsync(fileId, removeParents, addParents); }
		private Task ApplyPermission(string fileId, UploadWindow permission) { return SaveFileMetadataAsync(fileId, permission); }
		private Task RetrieveResource(string fileId, bool trashed) { return MoveToTrashAsync(fileId, trashed); }
		private UploadRequest FindResource(string fileId) { return FindFileEntry(fileId); }
		private Task LoadResource(string folderId, string title, UploadRequest record, bool updateExisting) { return SaveResourceAsync(folderId, title, record, updateExisting); }
		private Task ParsePermissions() { return RefreshCredentialsAsync(); }
		private Task ParseRevisions() { return InitializeAsync(); }
		private Task ParseDrives() { return LoadSharedDrivesAsync(); }
		private Task WritePropertyAsync(string name, bool value) { return WriteJsonBooleanAsync(name, value); }

		/// <summary>Each fragment of a resumable upload (TransferBase.TransferFileAsync) goes to the session URL through
		/// DownloadAsync's machine (ChunkUploadStateMachine: UploadBlockAsync), which moves StartByte on.</summary>
		protected internal override Task SendFragmentAsync(ByteBuffer2 fragment, long totalLength) { return DownloadAsync(fragment, totalLength); }

		/// <summary>The text at a JSON path ("" when absent or null).</summary>
		private string Text(string path) {
			if (!ResponseJson.HasXPath(path)) return "";
			SelectPath(path);
			return ResponseJson.Current != null && ResponseJson.Current.GetKind() == 5 ? "" : GetResponseText();
		}

		/// <summary>The JSON body writer of the Drive calls (metadata of an upload, trashed flag).</summary>
		private sealed class DriveJsonWriter {
			private readonly JsonTextWriter writer;
			public DriveJsonWriter(JsonTextWriter writer) { this.writer = writer; }
			public Task StartObjectAsync() { writer.StartObject(null); return Task.FromResult(0); }
			public Task EndObjectAsync() { writer.EndObject(); return Task.FromResult(0); }
			/// <summary>The body written.</summary>
			public string GetJson() { return writer.GetOutput(); }
			public string GetBody() { return writer.GetOutput(); }
		}

		/// <summary>An error body parsed into the client's JSON reader.</summary>
		private sealed class JsonInput {
			private readonly XmlReader reader;
			private string text = "";
			public JsonInput(XmlReader reader) { this.reader = reader; }
			public void SetInput(string value) { text = value ?? ""; }
			public Task ParseAsync() { return reader.ParseAsync(text); }
			public void SetXPath(string path) { reader.SelectXPath(path); }
			public string GetValue() { return reader.GetXText(); }
		}
	}
}
