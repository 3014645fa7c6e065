/*
 * Holds the settings and working state of a Drive client, and starts each asynchronous operation
 * by handing its arguments to a dedicated state-machine struct. The constructor links an optional
 * event sink, builds the OAuthAuthorizer with this client, then calls InitializeDefaults, which
 * gives every flag, limit, list and text buffer a known starting value. Getters and setters then
 * read and validate those fields, and four setters reject out-of-range numbers with ApiException
 * code 202. Each Task method fills a struct with this client and the call's arguments, starts it
 * and returns the builder's task. Small helpers convert role and permission-type names to integer
 * levels and back, turn a scope number into text, find file entries by name and append an export
 * suffix to a name.
 */
using CloudStorage;
using System.Threading.Tasks;

namespace CloudStorage
{
	/// <summary>
	/// Provides methods for using Google Drive cloud storage.
	/// </summary>
	internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient
	{
		#region Private Fields

		/// <summary>
		/// Stays null unless the parent passed to the constructor implements IDriveFileOperations;
		/// InitializeDefaults does not touch it.
		/// </summary>
		private IDriveFileOperations eventSink = null;

		private bool includeFolderProperties;
		/// <summary>
		/// Of the boolean flags, this is the only one InitializeDefaults starts as true.
		/// </summary>
		private bool includeItemsFromAllDrives;

		/// <summary>
		/// SetListResourcesMode accepts only 0, 1 or 2.
		/// </summary>
		private int listResourcesMode;
		/// <summary>
		/// SetListResourcesScope accepts 0 through 3; WriteResourcesMode has a text value for each
		/// of these four numbers.
		/// </summary>
		private int listResourcesScope;

		/// <summary>
		/// The three result limits start at -1, which is the only value below 1 that their setters
		/// accept. Any other value must lie in 1..100, or in 1..1000 for maxResults.
		/// </summary>
		private int maxPermissionResults;
		private int maxResults;
		/// <summary>
		/// InitializeDefaults sets this to -1.
		/// </summary>
		private int pageNumber;
		private int maxSharedDriveResults;

		private bool isFolderOnly;

		private bool isDirty;

		private bool includeTrashed;
		private bool isDownloadEnabled;

		/// <summary>
		/// Created once in the constructor; InitializeDefaults reuses the same instance and only
		/// calls g on it again.
		/// </summary>
		private OAuthAuthorizer authorizer;

		private bool isCancelled;

		/// <summary>
		/// GetRequestOptions returns this same instance, so a caller that changes it changes the
		/// client's options. InitializeDefaults calls Reset on it rather than replacing it.
		/// </summary>
		private FileLock requestOptions = new FileLock();

		/// <summary>
		/// InitializeDefaults clears these six lists instead of creating new ones. A reference
		/// obtained earlier from a getter such as GetFileList therefore stays attached to the
		/// client.
		/// </summary>
		private ObjectList2 excludedFileIds = new ObjectList2();

		private ObjectList2 selectedFieldNames = new ObjectList2();

		private ObjectList2 stringsList = new ObjectList2();

		/// <summary>
		/// This is the list that GetIgnoredItems returns.
		/// </summary>
		private ObjectList2 queryParameters = new ObjectList2();

		/// <summary>
		/// FindFileEntry scans this list and casts every element it reaches to UploadRequest.
		/// </summary>
		private ObjectList2 fileList = new ObjectList2();

		private ObjectList2 fieldsList = new ObjectList2();

		/// <summary>
		/// Holds the value given to SetAuthorizationValue, which GetAuthorizationValue reads back.
		/// InitializeDefaults clears it.
		/// </summary>
		private TextBuffer2 contentType = new TextBuffer2();

		/// <summary>
		/// accountEmail and clientId are kept apart: each setter empties the other when a non-empty
		/// value arrives and the other is also non-empty.
		/// </summary>
		private TextBuffer2 accountEmail = new TextBuffer2();

		private TextBuffer2 accountPassword = new TextBuffer2();

		/// <summary>
		/// The four export formats start as docx for docs, png for drawings, xlsx for sheets and
		/// pptx for slides.
		/// </summary>
		private TextBuffer2 docsExportFormat = new TextBuffer2();

		private TextBuffer2 drawingsExportFormat = new TextBuffer2();

		private TextBuffer2 sheetsExportFormat = new TextBuffer2();

		private TextBuffer2 slidesExportFormat = new TextBuffer2();

		private TextBuffer2 clientId = new TextBuffer2();

		private TextBuffer2 clientSecret = new TextBuffer2();

		/// <summary>
		/// Filled through SetFileContent (Load) and emptied by InitializeDefaults (Reset).
		/// </summary>
		private ByteBuffer2 fileContent = new ByteBuffer2();

		private TextBuffer2 folderId = new TextBuffer2();

		private TextBuffer2 parentPath = new TextBuffer2();

		private TextBuffer2 fileName = new TextBuffer2();

		private TextBuffer2 mimeType = new TextBuffer2();

		private TextBuffer2 searchQuery = new TextBuffer2();

		/// <summary>
		/// Starts as the word "default", which is the value ApplyDefaultFields tests for.
		/// </summary>
		private TextBuffer2 requestedFields = new TextBuffer2();

		private TextBuffer2 sortOrder = new TextBuffer2();

		private TextBuffer2 pageToken = new TextBuffer2();

		private TextBuffer2 userAgent = new TextBuffer2();

		#endregion

		/// <summary>
		/// InitializeDefaults sets this to the API root string.
		/// </summary>
		private TextBuffer2 baseUrl = new TextBuffer2();

		#region "Constructors"

		/// <summary>
		/// The base class receives parent and settings first; after that the parent is also used as
		/// the event sink if it implements IDriveFileOperations.
		/// </summary>
		public DriveClient(object parent, object settings) : base(parent, settings)
		{
			if (parent is IDriveFileOperations)
				eventSink = (IDriveFileOperations)parent;

			// The authorizer must exist before InitializeDefaults runs, because InitializeDefaults
			// calls g on it again. Swapping the two steps would dereference a null field.
			authorizer = new OAuthAuthorizer(null, settings, this);
			authorizer.g("https://accounts.google.com/o/oauth2/auth",
				"https://accounts.google.com/o/oauth2/token",
				"https://www.googleapis.com/auth/drive");

			InitializeDefaults();
		}

		#endregion

		#region "Private Methods"
		/// <summary>
		/// Initializes the provider.
		/// </summary>
		private void InitializeDefaults()
		{
			// Puts every setting back to its starting value. It ends by passing the same three
			// strings to the authorizer as the constructor does, so calling it again restores
			// those too.
			this.isCancelled = false;
			this.includeFolderProperties = false;
			this.includeItemsFromAllDrives = true;
			this.listResourcesMode = 0;
			this.listResourcesScope = 0;
			this.maxPermissionResults = -1;
			this.maxResults = -1;
			this.maxSharedDriveResults = -1;
			this.isFolderOnly = false;
			this.isDirty = false;
			this.includeTrashed = false;
			this.isDownloadEnabled = false;

			this.SetRequestContentType("application/json");

			this.requestOptions.Reset();
			this.excludedFileIds.Clear();

			this.selectedFieldNames.Clear();

			this.accountEmail.Clear();
			this.accountPassword.Clear();
			this.docsExportFormat.Set("docx");
			this.drawingsExportFormat.Set("png");
			this.sheetsExportFormat.Set("xlsx");
			this.slidesExportFormat.Set("pptx");

			this.baseUrl.Set("https://www.googleapis.com");
			this.clientId.Clear();
			this.stringsList.Clear();
			this.clientSecret.Clear();
			this.queryParameters.Clear();
			this.fileList.Clear();
			this.fileContent.Reset();
			this.folderId.Clear();
			// ApplyDefaultFields compares this word without regard to case.
			this.requestedFields.Set("default");
			this.fileName.Clear();
			this.mimeType.Clear();
			this.fieldsList.Clear();
			this.searchQuery.Clear();
			this.sortOrder.Clear();
			this.pageToken.Clear();
			// pageNumber shares the -1 starting value used by the result limits.
			this.pageNumber = -1;
			this.parentPath.Clear();
			this.userAgent.Clear();
			this.contentType.Clear();
			this.authorizer.g("https://accounts.google.com/o/oauth2/auth",
				"https://accounts.google.com/o/oauth2/token",
				"https://www.googleapis.com/auth/drive");
		}
		#endregion
		#region "Overrides"
		/// <summary>
		/// Returns the live instance, not a copy made by this method.
		/// </summary>
		public FileLock GetRequestOptions()
		{
			return requestOptions;
		}

		/// <summary>
		/// Keeps a copy in contentType before handing the value to the base class.
		/// GetAuthorizationValue reads that copy.
		/// </summary>
		public override void SetAuthorizationValue(string value)
		{
			this.contentType.Set(value);
			base.SetAuthorizationValue(value);
		}

		/// <summary>
		/// Reads the copy kept by SetAuthorizationValue instead of asking the base class.
		/// </summary>
		public override string GetAuthorizationValue()
		{
			return contentType.GetText();
		}

		public string GetAccountEmail()
		{
			return accountEmail.GetText();
		}

		/// <summary>
		/// Example: with clientId "abc", SetAccountEmail("x") calls SetClientId(""), and the empty
		/// argument makes that nested call skip its own clearing. clientId becomes empty and
		/// accountEmail becomes "x". Setting an empty email leaves clientId alone.
		/// </summary>
		public void SetAccountEmail(string value)
		{
			if ((this.GetLength(value) > 0) && (this.GetLength(this.GetClientId()) > 0))
				this.SetClientId("");
			this.accountEmail.Set(value);
		}

		public string GetAccountPassword()
		{
			return accountPassword.GetText();
		}

		public void SetAccountPassword(string value)
		{
			accountPassword.Set(value);
		}

		public ObjectList2 GetExcludedFileIds()
		{
			return excludedFileIds;
		}

		public ObjectList2 GetSelectedFieldNames()
		{
			return selectedFieldNames;
		}

		public int GetListResourcesMode()
		{
			return listResourcesMode;
		}

		public void SetListResourcesMode(int value)
		{
			// Example: 3 or -1 throws ApiException 202, and 2 is stored.
			if (value < 0 || value > 2)
				throw new ApiException(202, "ListResourcesMode must be set to 0, 1, or 2.");

			this.listResourcesMode = value;
		}

		public int GetListResourcesScope()
		{
			return listResourcesScope;
		}

		public void SetListResourcesScope(int value)
		{
			// Accepts one more value than the mode does. For example 3 is stored here but rejected
			// by SetListResourcesMode.
			if (value < 0 || value > 3)
				throw new ApiException(202, "ListResourcesScope must be set to 0, 1, 2, or 3.");

			this.listResourcesScope = value;
		}

		public int GetMaxPermissionResults()
		{
			return maxPermissionResults;
		}

		public void SetMaxPermissionResults(int value)
		{
			// Example: 0 throws because it is neither -1 nor at least 1; 100 is stored; 101
			// throws; -1 is stored.
			if ((value != -1 && value < 1) || value > 100)
                throw new ApiException(202, "Valid values for MaxPermissionResults are -1 or 1-100 (inclusive).");
			maxPermissionResults = value;
		}

		public int GetMaxResults()
		{
			return maxResults;
		}

		public void SetMaxResults(int value)
		{
			// Example: -5 throws because it is not -1 and is below 1; 1000 is stored; 1001 throws.
			if ((value != -1 && value < 1) || value > 1000)
                throw new ApiException(202, "Valid values for MaxResults are -1 or 1-1000 (inclusive).");
			maxResults = value;
		}

		public void SetUserAgent(string value)
		{
			userAgent.Set(value);
		}

		public int GetMaxSharedDriveResults()
		{
			return maxSharedDriveResults;
		}

		public void SetMaxSharedDriveResults(int value)
		{
			// Uses the same -1 or 1..100 rule as MaxPermissionResults.
			if ((value != -1 && value < 1) || value > 100)
				throw new ApiException(202, "Valid values for MaxSharedDriveResults are -1 or 1-100 (inclusive).");
			maxSharedDriveResults = value;
		}

		public string GetClientId()
		{
			return clientId.GetText();
		}

		public void SetClientId(string value)
		{
			// Mirror of SetAccountEmail. The nested SetAccountEmail("") passes an empty string, so
			// it does not turn around and clear clientId, and the two setters do not bounce back
			// and forth.
			if ((this.GetLength(value) > 0) && (this.GetLength(this.GetAccountEmail()) > 0))
				this.SetAccountEmail("");
			clientId.Set(value);
		}

		public string GetClientSecret()
		{
			return clientSecret.GetText();
		}

		public void SetClientSecret(string value)
		{
			clientSecret.Set(value);
		}

		public ObjectList2 GetStringsList()
		{
			return stringsList;
		}

		/// <summary>
		/// Returns the queryParameters list.
		/// </summary>
		public ObjectList2 GetIgnoredItems()
		{
			return queryParameters;
		}

		public byte[] GetFileContent()
		{
			return fileContent.GetBytes();
		}

		public void SetFileContent(byte[] value)
		{
			// The bytes are loaded into the client's ByteBuffer2; GetFileContent reads them back
			// with GetBytes.
			fileContent.Load(value);
		}

		public string GetFolderId()
		{
			return folderId.GetText();
		}

		public void SetFolderId(string value)
		{
			folderId.Set(value);
		}

		public ObjectList2 GetFileList()
		{
			return fileList;
		}

		public string GetFileName()
		{
			return fileName.GetText();
		}

		public void SetFileName(string value)
		{
			fileName.Set(value);
		}

		public string GetMimeType()
		{
			return mimeType.GetText();
		}

		public void SetMimeType(string value)
		{
			mimeType.Set(value);
		}

		public string GetSearchQuery()
		{
			return searchQuery.GetText();
		}

		public void SetSearchQuery(string value)
		{
			searchQuery.Set(value);
		}

		public ObjectList2 GetFieldsList()
		{
			return fieldsList;
		}

		public OAuthConfig GetAuthorizer()
		{
			// Returns the OAuthConfig produced by the authorizer's H member.
			return this.authorizer.H();
		}

		/// <summary>
		/// Every Task method from here down has the same shape. A new struct gets state -1, a fresh
		/// builder, this client and the call's arguments, then Start runs its first step on the
		/// calling thread and the builder's Task is returned. Every field must be assigned before
		/// Start, because Start begins executing at once.
		/// </summary>
		public override System.Threading.Tasks.Task ConnectAsync()
		{
			ConnectState stateMachine = new ConnectState();
			stateMachine.State = -1;
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// The only string-returning override here; the request is stored in the struct's Request
		/// field.
		/// </summary>
		protected internal override System.Threading.Tasks.Task<string> ProcessRequestAsync(CommandRequest request)
		{
			PropertyGetterState stateMachine = new PropertyGetterState();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.Request = request;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// localPath is stored in ResourceId and remotePath in Value of ResourceIdCheckState, and
		/// the struct reads them under those names.
		/// </summary>
		public System.Threading.Tasks.Task UploadFileAsync(string localPath, string remotePath)
		{
			ResourceIdCheckState stateMachine = new ResourceIdCheckState();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.ResourceId = localPath;
			stateMachine.Value = remotePath;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// source goes into Key and destination into Value of UpdateResourceState.
		/// </summary>
		public System.Threading.Tasks.Task DownloadFileAsync(string source, string destination)
		{
			UpdateResourceState stateMachine = new UpdateResourceState();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.Key = source;
			stateMachine.Value = destination;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// Arguments are stored under different names: resourceId in DriveId, offset in Role,
		/// length in PermissionType and format in Email.
		/// </summary>
		public System.Threading.Tasks.Task<string> ExportDocumentAsync(string resourceId, int offset, int length, string format)
		{
			CreatePermissionResultState stateMachine = new CreatePermissionResultState();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.DriveId = resourceId;
			stateMachine.Role = offset;
			stateMachine.PermissionType = length;
			stateMachine.Email = format;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// Takes no arguments; the struct only receives this client.
		/// </summary>
		public System.Threading.Tasks.Task RefreshTokenAsync()
		{
			RefreshCredentialsStateMachine stateMachine = new RefreshCredentialsStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// parentPath here is the parameter, which hides the field of the same name, so the field
		/// is not changed. name, parentPath and parentId go into S, o and b.
		/// </summary>
		public System.Threading.Tasks.Task<string> CreateFolderAsync(string name, string parentPath, string parentId)
		{
			CopyFileStateMachine stateMachine = new CopyFileStateMachine();
			stateMachine.m = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
			stateMachine.R = -1;
			stateMachine.X = this;
			stateMachine.S = name;
			stateMachine.o = parentPath;
			stateMachine.b = parentId;
			stateMachine.m.Start(ref stateMachine);
			return stateMachine.m.Task;
		}

		/// <summary>
		/// path goes into een and resourceId into f of CreateFolderStateMachine.
		/// </summary>
		public System.Threading.Tasks.Task<string> GetFileAsync(string path, string resourceId)
		{
			CreateFolderStateMachine stateMachine = new CreateFolderStateMachine();
			stateMachine.E = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
			stateMachine.v = -1;
			stateMachine.m = this;
			stateMachine.een = path;
			stateMachine.f = resourceId;
			stateMachine.E.Start(ref stateMachine);
			return stateMachine.E.Task;
		}

		/// <summary>
		/// sourceId goes into eep and destination into S of GetDriveStateMachine.
		/// </summary>
		public System.Threading.Tasks.Task<string> CopyFileAsync(string sourceId, string destination)
		{
			GetDriveStateMachine stateMachine = new GetDriveStateMachine();
			stateMachine.M = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
			stateMachine.v = -1;
			stateMachine.C = this;
			stateMachine.eep = sourceId;
			stateMachine.S = destination;
			stateMachine.M.Start(ref stateMachine);
			return stateMachine.M.Task;
		}

		/// <summary>
		/// this client goes into eer and resourceId into eeq of DeleteRevisionStateMachine.
		/// </summary>
		public System.Threading.Tasks.Task DeleteFileAsync(string resourceId)
		{
			DeleteRevisionStateMachine stateMachine = new DeleteRevisionStateMachine();
			stateMachine.J = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.C = -1;
			stateMachine.eer = this;
			stateMachine.eeq = resourceId;
			stateMachine.J.Start(ref stateMachine);
			return stateMachine.J.Task;
		}

		/// <summary>
		/// resourceId goes into l and this client into v of DeleteDriveStateMachine.
		/// </summary>
		public System.Threading.Tasks.Task TrashFileAsync(string resourceId)
		{
			DeleteDriveStateMachine stateMachine = new DeleteDriveStateMachine();
			stateMachine.M = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.P = -1;
			stateMachine.v = this;
			stateMachine.l = resourceId;
			stateMachine.M.Start(ref stateMachine);
			return stateMachine.M.Task;
		}

		/// <summary>
		/// resourceId goes into eet and destination into e of DownloadFileStateMachine2.
		/// </summary>
		public System.Threading.Tasks.Task MoveFileAsync(string resourceId, string destination)
		{
			DownloadFileStateMachine2 stateMachine = new DownloadFileStateMachine2();
			stateMachine.C = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.Q = -1;
			stateMachine.J = this;
			stateMachine.eet = resourceId;
			stateMachine.e = destination;
			stateMachine.C.Start(ref stateMachine);
			return stateMachine.C.Task;
		}

		/// <summary>
		/// Takes no arguments. In TrashFileStateMachine the -1 goes to J, and Start is called
		/// through eew.
		/// </summary>
		public System.Threading.Tasks.Task ListFilesAsync()
		{
			TrashFileStateMachine stateMachine = new TrashFileStateMachine();
			stateMachine.J = -1;
			stateMachine.eew = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.v = this;
			stateMachine.eew.Start(ref stateMachine);
			return stateMachine.eew.Task;
		}

		/// <summary>
		/// Takes no arguments; AboutLoader receives this client as Owner.
		/// </summary>
		public System.Threading.Tasks.Task ListPermissionsAsync()
		{
			AboutLoader stateMachine = new AboutLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task ListRevisionsAsync()
		{
			StartPageTokenLoader stateMachine = new StartPageTokenLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// fileId and permissionId go into PermissionLoader under the same names.
		/// </summary>
		public System.Threading.Tasks.Task UpdateMetadataAsync(string fileId, string permissionId)
		{
			PermissionLoader stateMachine = new PermissionLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.FileId = fileId;
			stateMachine.PermissionId = permissionId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// folderIds is passed as one string; this method does not split it.
		/// </summary>
		public System.Threading.Tasks.Task RemoveParentAsync(string folderIds)
		{
			FileListLoader stateMachine = new FileListLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.FolderIds = folderIds;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// Owner is assigned before State here, which is harmless because every assignment still
		/// comes before Start.
		/// </summary>
		public System.Threading.Tasks.Task AddParentAsync(string driveId)
		{
			SharedDriveLoader stateMachine = new SharedDriveLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.Owner = this;
			stateMachine.State = -1;
			stateMachine.DriveId = driveId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// Takes no arguments; UploadStatusChecker receives this client as Owner.
		/// </summary>
		public System.Threading.Tasks.Task ListChildrenAsync()
		{
			UploadStatusChecker stateMachine = new UploadStatusChecker();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task ListSharedDrivesAsync()
		{
			ChangesListLoader stateMachine = new ChangesListLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// folderIds goes into FolderQueryLoader.FolderIds as one string.
		/// </summary>
		public System.Threading.Tasks.Task GetPermissionAsync(string folderIds)
		{
			FolderQueryLoader stateMachine = new FolderQueryLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.FolderIds = folderIds;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// resourceId goes into ParentsLoader.ResourceId.
		/// </summary>
		public System.Threading.Tasks.Task DeletePermissionAsync(string resourceId)
		{
			ParentsLoader stateMachine = new ParentsLoader();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Owner = this;
			stateMachine.ResourceId = resourceId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task GetRevisionAsync(string fileId)
		{
			ListPermissionsStateMachine stateMachine = new ListPermissionsStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.FileId = fileId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// Takes no arguments; SetupStateMachine receives this client.
		/// </summary>
		public System.Threading.Tasks.Task EmptyTrashAsync()
		{
			SetupStateMachine stateMachine = new SetupStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task GetAboutAsync(string fileId)
		{
			ListRevisionsStateMachine stateMachine = new ListRevisionsStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.FileId = fileId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task GetStartPageTokenAsync()
		{
			ListDrivesStateMachine stateMachine = new ListDrivesStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// removeParents goes into UpdateParentsStateMachine.RemoveParents as one string.
		/// </summary>
		public System.Threading.Tasks.Task CreatePermissionAsync(string fileId, string removeParents)
		{
			UpdateParentsStateMachine stateMachine = new UpdateParentsStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.FileId = fileId;
			stateMachine.RemoveParents = removeParents;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// name goes into RemoveItemStateMachine.Name, and it is the parameter, not the fileName
		/// field.
		/// </summary>
		public System.Threading.Tasks.Task UpdatePermissionAsync(string resourceId, string name)
		{
			RemoveItemStateMachine stateMachine = new RemoveItemStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.ResourceId = resourceId;
			stateMachine.Name = name;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task WatchChangesAsync(string driveId, string permissionId)
		{
			UpdatePermissionStateMachine stateMachine = new UpdatePermissionStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.DriveId = driveId;
			stateMachine.PermissionId = permissionId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task StopChannelAsync(string resourceId)
		{
			FetchResourceStateMachine stateMachine = new FetchResourceStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.ResourceId = resourceId;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// The HTTP method name, request path and content text are passed through unchanged as
		/// HttpMethodName, RequestPath and Content.
		/// </summary>
		public System.Threading.Tasks.Task SetFilePropertyAsync(string httpMethod, string requestPath, string content)
		{
			SendRequestStateMachine stateMachine = new SendRequestStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.HttpMethodName = httpMethod;
			stateMachine.RequestPath = requestPath;
			stateMachine.Content = content;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}


		public System.Threading.Tasks.Task DeleteRevisionAsync(string resourceId)
		{
			FetchFlaggedResourceStateMachine stateMachine = new FetchFlaggedResourceStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.ResourceId = resourceId;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task DeleteSharedDriveAsync(string resourceId)
		{
			UpdatePermissionsStateMachine stateMachine = new UpdatePermissionsStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.ResourceId = resourceId;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		public System.Threading.Tasks.Task GetSharedDriveAsync(string resourceId)
		{
			GetResourceStateMachine stateMachine = new GetResourceStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.ResourceId = resourceId;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// The maxResults parameter hides the field of the same name. The 1..1000 check in
		/// SetMaxResults therefore does not apply to this argument before it reaches the struct.
		/// </summary>
		public System.Threading.Tasks.Task SearchFilesAsync(string driveId, string key, int maxResults, int startIndex)
		{
			PagedRequestStateMachine stateMachine = new PagedRequestStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.DriveId = driveId;
			stateMachine.Key = key;
			stateMachine.MaxResults = maxResults;
			stateMachine.StartIndex = startIndex;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// role arrives as an int, and nothing here checks it against the 0..5 levels GetRoleLevel
		/// produces.
		/// </summary>
		public System.Threading.Tasks.Task ListDrivesAsync(string driveId, string permissionId, int role)
		{
			UpdatePermissionRoleStateMachine stateMachine = new UpdatePermissionRoleStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.DriveId = driveId;
			stateMachine.PermissionId = permissionId;
			stateMachine.Role = role;
			stateMachine.Client = this;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// fileName is the parameter and hides the field; the field keeps its value.
		/// </summary>
		public System.Threading.Tasks.Task<string> ResolveIdAsync(string fileName, string localPath)
		{
			UploadFileStateMachine stateMachine = new UploadFileStateMachine();
			stateMachine.State = -1;
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
			stateMachine.Client = this;
			stateMachine.FileName = fileName;
			stateMachine.LocalPath = localPath;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// The result depends on whether requestedFields passes the Z("default") test. If it
		/// does, the caller's fields go to jR. Otherwise the stored mode text goes to jM and the
		/// fields argument is ignored.
		/// </summary>
		private void ApplyDefaultFields(string fields)
		{
			// EqualsIgnoreCase means "Default" or "DEFAULT" also take the first branch.
			if (this.requestedFields.EqualsIgnoreCase("default"))
			{
				this.jR("fields", fields);
				return;
			}
			this.jM("fields", this.requestedFields.GetText());
			return;
		}

		/// <summary>
		/// source is an UploadWindow that the struct receives as Source.
		/// </summary>
		private System.Threading.Tasks.Task SaveFileMetadataAsync(string fileId, UploadWindow source)
		{
			CreatePermissionStateMachine stateMachine = new CreatePermissionStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.FileId = fileId;
			stateMachine.Source = source;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// fileName and mimeType here are parameters that hide the fields of the same names, so
		/// those fields are not read or changed by this method.
		/// </summary>
		private System.Threading.Tasks.Task SetPermissionAsync(string fileName, string mimeType, UploadRequest file, bool trashed)
		{
			GetFileMetadataStateMachine stateMachine = new GetFileMetadataStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.FileName = fileName;
			stateMachine.MimeType = mimeType;
			stateMachine.File = file;
			stateMachine.Trashed = trashed;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// size is a long, which allows values beyond the int range used by the result limits.
		/// </summary>
		private System.Threading.Tasks.Task SetFileSizeAsync(string name, long size)
		{
			DownloadFileStateMachine stateMachine = new DownloadFileStateMachine();
			stateMachine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.State = -1;
			stateMachine.Client = this;
			stateMachine.Name = name;
			stateMachine.Size = size;
			stateMachine.Builder.Start(ref stateMachine);
			return stateMachine.Builder.Task;
		}

		/// <summary>
		/// ExportFileStateMachine uses lower-case field names; fileId and mimeType are stored under
		/// the same names.
		/// </summary>
		private System.Threading.Tasks.Task ValidateAccountAsync(string fileId, string mimeType)
		{
			ExportFileStateMachine stateMachine = new ExportFileStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.fileId = fileId;
			stateMachine.mimeType = mimeType;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// Linear scan that returns the first entry whose GetToken matches name under CompareNames,
		/// or null when none matches or the list is empty. Every element reached must be an
		/// UploadRequest or the cast throws InvalidCastException.
		/// </summary>
		protected internal UploadRequest FindFileEntry(string name)
		{
			for (int i = 0; i < fileList.Count; i++)
			{
				UploadRequest entry = (UploadRequest)fileList[i];
				if (base.CompareNames(name, entry.GetToken()) == 0)
					return entry;
			}
			return null;
		}

		/// <summary>
		/// Returns 1 only when CompareNames reports a match with "drive", and 0 for any other
		/// scope.
		/// </summary>
		private int GetDriveScopeIndex(string scope)
		{
			int result;
			if (base.CompareNames(scope, "drive") != 0)
				result = 0;
			else
				result = 1;
			return result;
		}

		/// <summary>
		/// Example: 3 gives "allDrives", 2 "drive" and 1 "domain". 0 and any number outside 1..3,
		/// including negatives, give "user".
		/// </summary>
		private void WriteResourcesMode(int mode, TextBuffer2 target)
		{
			switch (mode)
			{
				case 3:
					target.Set("allDrives");
					break;
				case 2:
					target.Set("drive");
					break;
				case 1:
					target.Set("domain");
					break;
				default:
					target.Set("user");
					break;
			}
		}

		/// <summary>
		/// target first receives the entry's name, and an export suffix is appended only when both
		/// the name and its MIME type are non-empty and ResolveExportMimeType yields text. Example:
		/// if exportType held ".pdf", "Notes" becomes "Notes.pdf" while "Notes.PDF" stays as it is.
		/// </summary>
		private void MergePermissionEntry(UploadRequest entry, TextBuffer2 target)
		{
			TextBuffer2 sourceType = new TextBuffer2();
			TextBuffer2 exportType = new TextBuffer2();
			target.Set(entry.Name());
			sourceType.Set(entry.MimeType());
			if (target.Length() > 0 && sourceType.Length() > 0)
			{
				ResolveExportMimeType(sourceType, exportType);
				if (sourceType.Length() > 0 && exportType.Length() > 0)
				{
					TextBuffer2 currentCopy = new TextBuffer2();
					TextBuffer2 exportCopy = new TextBuffer2();
					// Lower-casing copies keeps target's original case while making the ending
					// test case-insensitive.
					currentCopy.CopyFrom(target);
					exportCopy.CopyFrom(exportType);
					currentCopy.ToLower();
					exportCopy.ToLower();
					if (!currentCopy.EndsWith(exportCopy.GetText()))
					{
						target.Append(exportType.GetText());
					}
				}
			}
		}

		/// <summary>
		/// Highest level first, from organizer (5) down to commenter (1). Any other name, including
		/// "reader", yields 0.
		/// </summary>
		private int GetRoleLevel(string role)
		{
			if (base.CompareNames(role, "organizer") == 0)
			{
				return 5;
			}
			else if (base.CompareNames(role, "fileOrganizer") == 0)
			{
				return 4;
			}
			else if (base.CompareNames(role, "owner") == 0)
			{
				return 3;
			}
			else if (base.CompareNames(role, "writer") == 0)
			{
				return 2;
			}
			else if (base.CompareNames(role, "commenter") == 0)
			{
				return 1;
			}
			return 0;
		}

		/// <summary>
		/// Inverse of GetRoleLevel. Because level 0 and every unknown level write "reader", an
		/// unknown role name passed through both comes back as "reader"; for example "writer" gives
		/// 2 and back gives "writer".
		/// </summary>
		private void WriteRoleName(int level, TextBuffer2 target)
		{
			switch (level)
			{
				case 5:
					target.Set("organizer");
					break;
				case 4:
					target.Set("fileOrganizer");
					break;
				case 3:
					target.Set("owner");
					break;
				case 2:
					target.Set("writer");
					break;
				case 1:
					target.Set("commenter");
					break;
				default:
					target.Set("reader");
					break;
			}
		}

		/// <summary>
		/// anyone 3, domain 2, group 1; any other type, "user" included, yields 0.
		/// </summary>
		private int GetPermissionTypeLevel(string type)
		{
			if (base.CompareNames(type, "anyone") == 0)
			{
				return 3;
			}
			else if (base.CompareNames(type, "domain") == 0)
			{
				return 2;
			}
			else if (base.CompareNames(type, "group") == 0)
			{
				return 1;
			}
			return 0;
		}

		/// <summary>
		/// Inverse of GetPermissionTypeLevel, with every level outside 1..3 written as "user".
		/// </summary>
		private void WritePermissionTypeName(int level, TextBuffer2 target)
		{
			switch (level)
			{
				case 3:
					target.Set("anyone");
					break;
				case 2:
					target.Set("domain");
					break;
				case 1:
					target.Set("group");
					break;
				default:
					target.Set("user");
					break;
			}
		}

		/// <summary>
		/// Protected internal, so other code in the assembly can start SetFlagAndRunStateMachine
		/// with a target id, a name and UploadRequest options.
		/// </summary>
		protected internal System.Threading.Tasks.Task ApplyPermissionAsync(string targetId, string targetName, UploadRequest options)
		{
			SetFlagAndRunStateMachine stateMachine = new SetFlagAndRunStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.targetId = targetId;
			stateMachine.targetName = targetName;
			stateMachine.options = options;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// fileId, fields and options go into GetFileStateMachine under the same names.
		/// </summary>
		private System.Threading.Tasks.Task RemovePermissionAsync(string fileId, string fields, UploadRequest options)
		{
			GetFileStateMachine stateMachine = new GetFileStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.fileId = fileId;
			stateMachine.fields = fields;
			stateMachine.options = options;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// The only value passed is isNextPage. This method neither reads nor writes the
		/// includeTrashed field.
		/// </summary>
		private System.Threading.Tasks.Task SetIncludeTrashedAsync(bool isNextPage)
		{
			ListFilesStateMachine stateMachine = new ListFilesStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.isNextPage = isNextPage;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// oldParents and newParents are passed as separate strings to UpdateParentsStateMachine2.
		/// </summary>
		private System.Threading.Tasks.Task CopyMetadataAsync(string fileId, string oldParents, string newParents)
		{
			UpdateParentsStateMachine2 stateMachine = new UpdateParentsStateMachine2();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.fileId = fileId;
			stateMachine.oldParents = oldParents;
			stateMachine.newParents = newParents;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// Takes no arguments; FetchChangesStateMachine receives this client.
		/// </summary>
		private System.Threading.Tasks.Task ReloadAuthorizationAsync()
		{
			FetchChangesStateMachine stateMachine = new FetchChangesStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// changeJsonPath and changeRecord (an UploadOptions) go into ProcessChangeStateMachine
		/// under the same names.
		/// </summary>
		private System.Threading.Tasks.Task ApplyFileInfoAsync(string changeJsonPath, UploadOptions changeRecord)
		{
			ProcessChangeStateMachine stateMachine = new ProcessChangeStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.changeJsonPath = changeJsonPath;
			stateMachine.changeRecord = changeRecord;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		/// <summary>
		/// Takes no arguments; FetchPermissionsStateMachine receives this client.
		/// </summary>
		private System.Threading.Tasks.Task RefreshCredentialsAsync()
		{
			FetchPermissionsStateMachine stateMachine = new FetchPermissionsStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.client = this;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}

		private System.Threading.Tasks.Task SaveMetadataAsync(string permissionJsonPath, UploadWindow permissionRecord)
		{
			// The path and the UploadWindow record are assigned before the client, which is fine
			// because all three precede Start.
			PermissionFlagsStateMachine stateMachine = new PermissionFlagsStateMachine();
			stateMachine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
			stateMachine.state = -1;
			stateMachine.permissionJsonPath = permissionJsonPath;
			stateMachine.permissionRecord = permissionRecord;
			stateMachine.client = this;
			stateMachine.builder.Start(ref stateMachine);
			return stateMachine.builder.Task;
		}
		#endregion
	}
}
