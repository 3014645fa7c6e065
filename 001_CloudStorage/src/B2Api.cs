/*
 * Implements a storage-service client on top of ClientBase. It holds credentials, endpoint and
 * upload URLs, tokens, and result lists for buckets, files, parts and keys, all as per-instance
 * buffers. Getters and validated setters expose these buffers, and Reset returns them all to
 * defaults. Each remote operation is started by a Run method or override that builds an async
 * state machine, hands it this instance as owner along with the call's arguments, and returns the
 * machine's Task. Calls that overlap on one instance share the same fields.
 */
using System;
using System.IO;
using CloudStorage;

namespace CloudStorage {
internal partial class B2Api : 
ClientBase, IUploadSource, ICertificateHolder, ICloudClient {
	/// <summary>
	/// Reset calls v on this same object rather than replacing it, so a reference taken from
	/// GetAccountState stays the one this client holds.
	/// </summary>
	private AccountState accountState = new AccountState();
	/// <summary>
	/// The list fields are never reassigned, only cleared in Reset, and the getters hand out these
	/// same instances, so a caller's reference sees later additions and clears.
	/// </summary>
	private ObjectList2 buckets = new ObjectList2();
	/// <summary>
	/// BuildApiUrl uses this as the base of every endpoint URL; if it is empty, the built URL
	/// starts with "/b2api/".
	/// </summary>
	private TextBuffer2 apiUrl = new TextBuffer2();
	private TextBuffer2 sessionToken = new TextBuffer2();
	private TextBuffer2 applicationKey = new TextBuffer2();
	private TextBuffer2 applicationKeyId = new TextBuffer2();
	private ObjectList2 files = new ObjectList2();
	private TextBuffer2 clientModifiedTime = new TextBuffer2();
	private TextBuffer2 uploadUrl = new TextBuffer2();
	private TextBuffer2 uploadAuthToken = new TextBuffer2();
	private TextBuffer2 auxiliaryValue = new TextBuffer2();
	private TextBuffer2 auxiliaryValue2 = new TextBuffer2();
	/// <summary>
	/// Filled through SetBufferedData, read through GetBufferedData, and also passed to
	/// ComputeFileHash by ComputeHashInto; Reset empties it with its own Reset method rather than
	/// Clear.
	/// </summary>
	private ByteBuffer2 bufferedData = new ByteBuffer2();
	private TextBuffer2 fileName = new TextBuffer2();
	private ObjectList2 partList = new ObjectList2();
	private TextBuffer2 ifRevision = new TextBuffer2();
	private ObjectList2 fileInfoFields = new ObjectList2();
	private TextBuffer2 fileId = new TextBuffer2();
	private ObjectList2 appKeys = new ObjectList2();
	private TextBuffer2 contentType = new TextBuffer2();
	/// <summary>
	/// Exposed only through GetLargeFileSha1s.
	/// </summary>
	private ObjectList2 headers2 = new ObjectList2();
	private TextBuffer2 remoteFileId = new TextBuffer2();
	private TextBuffer2 targetPath = new TextBuffer2();
	/// <summary>
	/// Together with resumableUploadId and partUploadUrl, this token makes up the string built by
	/// GetResumableUploadState and parsed by SetResumableUploadState.
	/// </summary>
	private TextBuffer2 partUploadToken = new TextBuffer2();
	private TextBuffer2 resumableUploadId = new TextBuffer2();
	private TextBuffer2 partUploadUrl = new TextBuffer2();
	/// <summary>
	/// The limits below start at -1 after Reset; their private setters accept -1 or a positive
	/// value up to a per-field cap.
	/// </summary>
	private bool listWithMetadata;
	private int maxAppKeyResults;
	private int maxPartResults;
	private int maxResults;
	private bool sendMetadataOnCopy;
	/// <summary>
	/// Stays at -1 after Reset; SetSimpleUploadLimit accepts -1 and any non-negative value.
	/// </summary>
	protected internal long simpleUploadLimit;
	/// <summary>
	/// Reset sets this to 0, and GetResumableUploadState returns an empty string while it is 0 or
	/// less.
	/// </summary>
	private int resumablePartNumber;
	/// <summary>
	/// Set only when the host passed to the constructor implements IUploadSource; otherwise it
	/// stays null.
	/// </summary>
	private IUploadSource listener = null;
	private TextBuffer2 authorizationToken = new TextBuffer2();
	private int authStage;
	/// <summary>
	/// Set by SetApplicationKey or SetApplicationKeyId when an already-set value is replaced by a
	/// different one; only Reset clears it.
	/// </summary>
	private bool isInconsistent;
	private bool isCancelled;
	private int currentStep;
	/// <summary>
	/// The listener is captured before Reset runs; Reset does not touch listener, so the host link
	/// survives later Reset calls.
	/// </summary>
	public B2Api (Object host, Object context) : base (host, context) {
		if (host is IUploadSource) listener = (IUploadSource)host;
		this.Reset();
	}
	/// <summary>
	/// Restores every setting to its default and empties every buffer and list in place, so objects
	/// already handed out by getters are emptied rather than replaced.
	/// </summary>
	private void Reset() {
		isInconsistent = false;
		authStage = 0;
		// -1 lies below the minimum SetFragmentSize accepts, so this value can only come from
		// Reset.
		FragmentBufferSize = -1;
		currentStep = -1;
		listWithMetadata = false;
		maxAppKeyResults = -1;
		maxPartResults = -1;
		this.maxResults = -1;
		resumablePartNumber = 0;
		// Resume starts disabled after each Reset; it is held in a base-class member.
		DisableResume = true;
		sendMetadataOnCopy = false;
		simpleUploadLimit = -1L;
		isCancelled = false;
		accountState.v();
		apiUrl.Clear();
		sessionToken.Clear();
		buckets.Clear();
		applicationKey.Clear();
		applicationKeyId.Clear();
		authorizationToken.Clear();
		partUploadToken.Clear();
		resumableUploadId.Clear();
		partUploadUrl.Clear();
		files.Clear();
		clientModifiedTime.Clear();
		uploadUrl.Clear();
		uploadAuthToken.Clear();
		auxiliaryValue.Clear();
		auxiliaryValue2.Clear();
		bufferedData.Reset();
		fileName.Clear();
		partList.Clear();
		ifRevision.Clear();
		fileInfoFields.Clear();
		fileId.Clear();
		this.appKeys.Clear();
		contentType.Clear();
		headers2.Clear();
		remoteFileId.Clear();
		targetPath.Clear();
	}
	public AccountState GetAccountState() {
		return accountState;
	}
	public String GetSessionToken() {
		return sessionToken.GetText();
	}
	public void SetSessionToken(String value) {
		sessionToken.Set(value);
	}
	public ObjectList2 GetBuckets() {
		return buckets;
	}
	public String GetApplicationKey() {
		return applicationKey.GetText();
	}
	public void SetApplicationKey(String value) {
		// The comparison ignores case and is skipped when no key is stored yet. Example: with
		// "Abc" stored, setting "abc" leaves the flag alone, but setting "Xyz" raises it. Either
		// way, the new value is stored.
		if (applicationKey.Length() > 0 && !applicationKey.EqualsIgnoreCase(value)) isInconsistent = true;
		applicationKey.Set(value);
	}
	public String GetApplicationKeyId() {
		return applicationKeyId.GetText();
	}
	public void SetApplicationKeyId(String value) {
		// Same rule as SetApplicationKey: replacing a non-empty key id with one that differs
		// ignoring case marks the client inconsistent.
		if (applicationKeyId.Length() > 0 && !applicationKeyId.EqualsIgnoreCase(value)) isInconsistent = true;
		applicationKeyId.Set(value);
	}
	public ObjectList2 GetFiles() {
		return files;
	}
	public String GetUploadUrl() {
		return uploadUrl.GetText();
	}
	public void SetUploadUrl2(String value) {
		uploadUrl.Set(value);
	}
	public String GetUploadAuthToken() {
		return uploadAuthToken.GetText();
	}
	public void SetUploadAuthToken(String value) {
		uploadAuthToken.Set(value);
	}
	public byte[] GetBufferedData() {
		return bufferedData.GetBytes();
	}
	public void SetBufferedData(byte[] value) {
		bufferedData.Load(value);
	}
	public String GetFileName() {
		return fileName.GetText();
	}
	public void SetFileName(String value) {
		fileName.Set(value);
	}
	public ObjectList2 GetPartList() {
		return partList;
	}
	/// <summary>
	/// Returns the base-class FragmentBufferSize, which is -1 after Reset until SetFragmentSize is
	/// called.
	/// </summary>
	public override int GetFragmentSize() {
		return FragmentBufferSize;
	}
	public override void SetFragmentSize(int value) {
		// Example: 5242880 is accepted and 5242879 throws error 202; the value is stored only
		// after the check passes.
		if (value < 5242880 || value > 2147483647) throw new ApiException(202, "Valid values for FragmentSize are 5242880 to 2147483647, inclusive.");
		FragmentBufferSize = value;
	}
	private int GetMaxAppKeyResults() {
		return maxAppKeyResults;
	}
	private void SetMaxAppKeyResults(int value) {
		// Example: -1, 1 and 10000 pass; 0, -5 and 10001 throw error 202.
		if (!(value == -1 || value >= 1) || value > 10000) throw new ApiException(202, "Valid values for MaxAppKeyResults are -1 or 1-10000 (inclusive).");
		maxAppKeyResults = value;
	}
	private int GetMaxPartResults() {
		return maxPartResults;
	}
	private void SetMaxPartResults(int value) {
		// Same shape as the other result limits, but capped at 1000 instead of 10000.
		if (!(value == -1 || value >= 1) || value > 1000) throw new ApiException(202, "Valid values for MaxPartResults are -1 or 1-1000 (inclusive).");
		maxPartResults = value;
	}
	private int GetMaxResults() {
		return this.maxResults;
	}
	private void SetMaxResults(int value) {
		// Example: -1 and 500 are accepted; 0 throws error 202.
		if (!(value == -1 || value >= 1) || value > 10000) throw new ApiException(202, "Valid values for MaxResults are -1 or 1-10000 (inclusive).");
		this.maxResults = value;
	}
	public ObjectList2 GetFileInfoFields() {
		return fileInfoFields;
	}
	public String GetRemoteFileId() {
		return remoteFileId.GetText();
	}
	public void SetRemoteFileId(String value) {
		remoteFileId.Set(value);
	}
	public String GetFileId() {
		return fileId.GetText();
	}
	public void SetFileId(String value) {
		fileId.Set(value);
	}
	public ObjectList2 GetAppKeys() {
		return this.appKeys;
	}
	public String GetContentType() {
		return contentType.GetText();
	}
	public void SetContentType(String value) {
		contentType.Set(value);
	}
	public ObjectList2 GetLargeFileSha1s() {
		return headers2;
	}
	/// <summary>
	/// The SHA-1 value lives in the base-class RangeHeader buffer, so this getter and any code
	/// using RangeHeader read and change the same text.
	/// </summary>
	public String GetSha1Value() {
		return RangeHeader.GetText();
	}
	public void SetSha1Value(String value) {
		RangeHeader.Set(value);
	}
	/// <summary>
	/// Builds "id&lt;#[|]#&gt;partNumber", and appends "&lt;#[|]#&gt;url&lt;#[|]#&gt;token" only
	/// when both the part URL and token are non-empty. Example: id "abc" at part 3 with no URL
	/// gives "abc&lt;#[|]#&gt;3".
	/// </summary>
	public String GetResumableUploadState() {
		if (resumablePartNumber <= 0 || resumableUploadId.Length() == 0) return "";
		else {
			// ExtraBuffer is a shared base-class buffer; CopyFrom overwrites whatever it held, so
			// the returned text reflects only this call.
			ExtraBuffer.CopyFrom(resumableUploadId);
			ExtraBuffer.Append("<#[|]#>");
			ExtraBuffer.AppendInt(resumablePartNumber);
			if (partUploadUrl.Length() > 0 && partUploadToken.Length() > 0) {
				ExtraBuffer.Append("<#[|]#>");
				ExtraBuffer.Append(partUploadUrl.GetText());
				ExtraBuffer.Append("<#[|]#>");
				ExtraBuffer.Append(partUploadToken.GetText());
			}
			return ExtraBuffer.GetText();
		}
	}
	/// <summary>
	/// Accepts only the two- or four-piece form produced by GetResumableUploadState; three pieces,
	/// or one, throw error 202.
	/// </summary>
	public void SetResumableUploadState(String value) {
		StringList2 parts = new StringList2();
		ParseValues(value, "<#[|]#>", parts);
		if (parts.Count() != 2 && !(parts.Count() == 4)) throw new ApiException(202, "Invalid ResumableUploadState value.");
		resumableUploadId.Set(parts.Get(0));
		// The id and part number are stored before the positivity check, so an input such as
		// "abc<#[|]#>0" throws yet leaves both fields changed.
		resumablePartNumber = parts.GetInt(1);
		if (!(resumablePartNumber > 0)) throw new ApiException(202, "Invalid ResumableUploadState value.");
		// With only two pieces, the part upload URL and token keep whatever values they already
		// had.
		if (parts.Count() == 4) {
			partUploadUrl.Set(parts.Get(2));
			partUploadToken.Set(parts.Get(3));
		}
	}
	public long GetSimpleUploadLimit() {
		return simpleUploadLimit;
	}
	public void SetSimpleUploadLimit(long value) {
		// Example: -1 and 0 are stored; -2 throws error 202.
		if (value < -1L) throw new ApiException(202, "Invalid SimpleUploadLimit value.");
		simpleUploadLimit = value;
	}
	public String GetTargetPath() {
		return targetPath.GetText();
	}
	public void SetTargetPath(String value) {
		targetPath.Set(value);
	}
	/// <summary>
	/// Base-class entry point; starts EnsureAuthorizedStateMachine with this instance as owner and
	/// returns its task.
	/// </summary>
	public override System.Threading.Tasks.Task ExecuteBaseAsync() {
		EnsureAuthorizedStateMachine machine = new EnsureAuthorizedStateMachine();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.owner = this;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	/// <summary>
	/// Override used by the base class for a single request; the request object is handed to the
	/// machine, and the returned task yields the machine's string result.
	/// </summary>
	protected internal override System.Threading.Tasks.Task<string> ExecuteBaseRequestAsync(CommandRequest request) {
		PropertyResolveStateMachine machine = new PropertyResolveStateMachine();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.owner = this;
		machine.request = request;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	/// <summary>
	/// Like every Run method here, it copies its arguments into a new machine, sets state to -1,
	/// and calls Start. Start runs the machine on the caller's thread until it first suspends, and
	/// the returned Task finishes when the machine does.
	/// </summary>
	public System.Threading.Tasks.Task RunCancelLargeFileAsync(String id) {
		CancelLargeFileStateMachine machine = new CancelLargeFileStateMachine();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.owner = this;
		machine.fileId = id;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	public System.Threading.Tasks.Task RunAddFileEntryAsync(String name, String value) {
		AddFileEntryStateMachine machine = new AddFileEntryStateMachine();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.owner = this;
		machine.name = name;
		machine.entryValue = value;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	public System.Threading.Tasks.Task RunAddRequestHeaderAsync(String primaryValue, String secondaryValue) {
		SendWithHeadersStateMachine machine = new SendWithHeadersStateMachine();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.owner = this;
		machine.primaryValue = primaryValue;
		machine.secondaryValue = secondaryValue;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	/// <summary>
	/// Starts AuthorizeAccountStateMachine2. RunReadAuthorizationAsync starts a different machine,
	/// AuthorizeAccountStateMachine, so keep the two apart when changing authorization code.
	/// </summary>
	public System.Threading.Tasks.Task RunAuthorizeAsync() {
		AuthorizeAccountStateMachine2 machine = new AuthorizeAccountStateMachine2();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.owner = this;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	public System.Threading.Tasks.Task RunFinishLargeFileAsync(String id) {
		FinishLargeFileStateMachine machine = new FinishLargeFileStateMachine();
		machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.owner = this;
		machine.fileId = id;
		machine.state = -1;
		machine.builder.Start(ref machine);
		return machine.builder.Task;
	}
	/// <summary>
	/// The string the task yields is whatever the copy machine sets as its result; the source id,
	/// destination bucket id and name are passed through unchanged.
	/// </summary>
	public System.Threading.Tasks.Task<string> RunCopyFileAsync(String sourceFileId, String destinationBucketId, String name) {
		CopyFileStateMachine machine = new CopyFileStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Client = this;
		machine.SourceFileId = sourceFileId;
		machine.DestinationBucketId = destinationBucketId;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The part number reaches the machine as given; this method does not check its range.
	/// </summary>
	public System.Threading.Tasks.Task RunCopyPartAsync(String sourceFileId, String multipartFileId, int partNumber) {
		CopyPartStateMachine machine = new CopyPartStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.SourceFileId = sourceFileId;
		machine.MultipartFileId = multipartFileId;
		machine.PartNumber = partNumber;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The duration is a long in seconds here, while RunGetDownloadAuthorizationAsync takes an int
	/// duration.
	/// </summary>
	public System.Threading.Tasks.Task<string> RunCreateKeyAsync(String keyName, String capabilities, String bucket, String allowedPrefix, long validDurationInSeconds) {
		CreateKeyStateMachine machine = new CreateKeyStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Client = this;
		machine.KeyName = keyName;
		machine.Capabilities = capabilities;
		machine.BucketId = bucket;
		machine.AllowedPrefix = allowedPrefix;
		machine.ValidDurationInSeconds = validDurationInSeconds;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task<string> RunCreateBucketAsync(String name, String type) {
		CreateBucketStateMachine machine = new CreateBucketStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Client = this;
		machine.BucketName = name;
		machine.BucketType = type;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunDeleteKeyAsync(String keyId) {
		DeleteKeyOperation machine = new DeleteKeyOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.KeyId = keyId;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunDeleteBucketAsync(String id) {
		DeleteBucketOperation machine = new DeleteBucketOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.BucketId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunDeleteAllFileVersionsAsync(String bucket, String name) {
		DeleteAllFileVersionsOperation machine = new DeleteAllFileVersionsOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.BucketId = bucket;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunDownloadFileByNameAsync(String bucket, String name) {
		DownloadFileByNameOperation machine = new DownloadFileByNameOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.BucketName = bucket;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunDownloadFileByIdAsync(String id) {
		DownloadFileByIdOperation machine = new DownloadFileByIdOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.FileId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task<string> RunGetDownloadAuthorizationAsync(String allowedBucketId, String allowedPrefix, int validityDuration) {
		GetDownloadAuthorizationOperation machine = new GetDownloadAuthorizationOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Client = this;
		machine.AllowedBucketId = allowedBucketId;
		machine.AllowedPrefix = allowedPrefix;
		machine.ValidityDuration = validityDuration;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunGetFileInfoAsync(String id) {
		GetFileInfoOperation machine = new GetFileInfoOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.FileId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task<string> RunHideFileAsync(String bucket, String name) {
		HideFileOperation machine = new HideFileOperation();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Client = this;
		machine.BucketId = bucket;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunListBucketsAsync() {
		ListBucketsState machine = new ListBucketsState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// This and the next two listing calls each pass only a bucket id; any page size would come
	/// from instance fields such as maxResults rather than from the arguments.
	/// </summary>
	public System.Threading.Tasks.Task RunListNamesAsync(String id) {
		ListNamesState machine = new ListNamesState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.bucketId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunListVersionsAsync(String id) {
		ListVersionsState machine = new ListVersionsState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.bucketId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunListUnfinishedFilesAsync(String id) {
		ListUnfinishedFilesState machine = new ListUnfinishedFilesState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.bucketId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task RunListLargeFilePartsAsync(String id) {
		ListLargeFilePartsState machine = new ListLargeFilePartsState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.multipartFileId = id;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The authorization token is an explicit argument here, not read from the authorizationToken
	/// field.
	/// </summary>
	public System.Threading.Tasks.Task RunSendRequestAsync(String methodName, String operation, String authToken) {
		SendRequestState machine = new SendRequestState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.httpMethodName = methodName;
		machine.operation = operation;
		machine.authToken = authToken;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	public System.Threading.Tasks.Task<string> RunStartLargeFileAsync(String bucket, String name) {
		StartLargeFileState machine = new StartLargeFileState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Client = this;
		machine.bucketId = bucket;
		machine.fileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// includeBucketInfo is passed straight into the machine alongside the bucket id and type.
	/// </summary>
	public System.Threading.Tasks.Task RunUpdateBucketAsync(String id, String type, bool includeBucketInfo) {
		UpdateBucketState machine = new UpdateBucketState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.bucketId = id;
		machine.bucketType = type;
		machine.includeBucketInfo = includeBucketInfo;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Yields the machine's string result. Whether it uploads in one request or in parts is decided
	/// inside the machine, not here.
	/// </summary>
	public System.Threading.Tasks.Task<string> RunUploadFileAsync(String bucket, String name) {
		UploadFileState machine = new UploadFileState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Owner = this;
		machine.BucketId = bucket;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Takes the multipart file id and part number; it does not update resumablePartNumber itself.
	/// </summary>
	public System.Threading.Tasks.Task RunUploadPartAsync(String id, int partNumber) {
		UploadPartState2 machine = new UploadPartState2();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.MultipartFileId = id;
		machine.PartNumber = partNumber;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Private helper; forceSend is passed through unchanged to SendFileInfoState.
	/// </summary>
	private System.Threading.Tasks.Task RunWriteFileInfoAsync(String name, bool forceSend) {
		SendFileInfoState machine = new SendFileInfoState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.FileName = name;
		machine.ForceSend = forceSend;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	private System.Threading.Tasks.Task RunEnsureAuthorizedAsync() {
		WaitForAuthState machine = new WaitForAuthState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Overwrites url completely, so its earlier content is lost. Example: apiUrl "X" and operation
	/// "list" give "X/b2api/v2/list".
	/// </summary>
	private void BuildApiUrl(String operation, TextBuffer2 url) {
		url.Set(apiUrl.GetText());
		url.Append("/b2api/");
		url.Append("v2");
		url.Append('/');
		url.Append(operation);
	}
	private System.Threading.Tasks.Task RunDownloadFileAsync(String bucket, String name) {
		DownloadFileState machine = new DownloadFileState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.BucketId = bucket;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The task yields the machine's bool result; both the id and the name are handed over, and
	/// this method chooses neither.
	/// </summary>
	protected internal System.Threading.Tasks.Task<bool> RunFileExistsAsync(string id, string name) {
		FileExistsState machine = new FileExistsState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<bool>.Create();
		machine.Owner = this;
		machine.FileId = id;
		machine.FileName = name;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Computes a "sha1" hash through the base-class ComputeFileHash and writes it into result. The
	/// instance's bufferedData is also passed, so the hash call shares that buffer with the
	/// BufferedData property.
	/// </summary>
	private void ComputeHashInto(String filePath, ByteBuffer2 data, TextBuffer2 result) {
		ComputeFileHash("sha1", filePath, data, bufferedData, false, false, result);
	}
	private System.Threading.Tasks.Task RunRequestFileInfoAsync(String id, UploadEvents requestBody) {
		GetFileInfoState machine = new GetFileInfoState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.FileId = id;
		machine.RequestBody = requestBody;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// listMode is an int passed through without checks; the machine interprets it.
	/// </summary>
	private System.Threading.Tasks.Task RunListFileNamesAsync(int listMode, String bucket) {
		ListFileNamesState machine = new ListFileNamesState();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.ListMode = listMode;
		machine.BucketId = bucket;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The caller's fileIds list is handed to the machine as the same object, so any changes the
	/// machine makes are visible to the caller.
	/// </summary>
	private System.Threading.Tasks.Task RunCollectFileVersionsAsync(string secondBucket, string bucket, StringList2 fileIds) {
		ListFileVersionsStateMachine machine = new ListFileVersionsStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.BucketId2 = secondBucket;
		machine.BucketId = bucket;
		machine.FileIds = fileIds;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The parts list and startPartNumber buffer belong to the caller and reach the machine as the
	/// same objects; maxPartCount and includeStart are passed unchecked.
	/// </summary>
	private System.Threading.Tasks.Task RunListPartsAsync(string id, int maxPartCount, bool includeStart, ObjectList2 parts, TextBuffer2 startPartNumber) {
		ListPartsStateMachine machine = new ListPartsStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.FileId = id;
		machine.MaxPartCount = maxPartCount;
		machine.IncludeStart = includeStart;
		machine.Parts = parts;
		machine.StartPartNumber = startPartNumber;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	private System.Threading.Tasks.Task RunReadAuthorizationAsync() {
		AuthorizeAccountStateMachine machine = new AuthorizeAccountStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	private System.Threading.Tasks.Task RunListKeysAsync() {
		ListKeysStateMachine machine = new ListKeysStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	private System.Threading.Tasks.Task RunReadBucketListAsync(bool includeBucketInfo, bool filterByType) {
		ListBucketsStateMachine machine = new ListBucketsStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.IncludeBucketInfo = includeBucketInfo;
		machine.FilterByType = filterByType;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	private System.Threading.Tasks.Task RunReadFileListAsync() {
		ListFilesStateMachine machine = new ListFilesStateMachine();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Client = this;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Hands raw JSON text and an UploadEvents handler to FileInfoReader.
	/// </summary>
	private System.Threading.Tasks.Task RunReadFileEntryAsync(String json, UploadEvents handler) {
		FileInfoReader machine = new FileInfoReader();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.Json = json;
		machine.Handler = handler;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Selects path, then visits its children by 1-based index from 1 through the child count. For
	/// each child it adds an entry to entries when that list is given, and raises a metadata event
	/// when eventTarget is non-empty.
	/// </summary>
	private void AddMetadataList(String path, String eventTarget, String eventContext, ObjectList2 entries) {
		// Decided once before the loop, so the event setting cannot change partway through the
		// children.
		bool shouldFire = base.GetLength(eventTarget) > 0;
		base.SelectPath(path);
		// The count is read once, right after SelectPath. With zero children the loop body never
		// runs, and nothing is added or fired.
		for (int count = base.GetChildCount(), index = 1; !(index > count); index++) {
			// Must come before GetSelectedName and GetResponseText, which read the current
			// selection.
			this.SelectChild(path, index);
			// A null entries list is allowed; the method then only fires events, or does nothing
			// if eventTarget is empty too.
			if (entries != null) {
				FileInfoEntry2 entry = new FileInfoEntry2();
				entry.J(this.GetSelectedName());
				entry.p(this.GetResponseText());
				entries.Add(entry);
			}
			if (shouldFire) {
				FireMetadataList(eventTarget,eventContext,this.GetSelectedName(),this.GetResponseText());
			}
		}
	}
	/// <summary>
	/// isFirstPage and the caller's parts list are handed to PartListLoader; the list reaches the
	/// machine as the same object.
	/// </summary>
	private System.Threading.Tasks.Task RunReadPartListAsync(bool isFirstPage, ObjectList2 parts) {
		PartListLoader machine = new PartListLoader();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.IsFirstPage = isFirstPage;
		machine.PartList = parts;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// The url and token buffers come from the caller, so the same machine can serve either the
	/// bucket or the part-upload case chosen by isPartUpload.
	/// </summary>
	private System.Threading.Tasks.Task RunFetchUploadUrlAsync(String id, bool isPartUpload, TextBuffer2 urlRequest, TextBuffer2 tokenRequest) {
		UploadUrlFetcher machine = new UploadUrlFetcher();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.BucketOrFileId = id;
		machine.IsPartUpload = isPartUpload;
		machine.UrlRequest = urlRequest;
		machine.TokenRequest = tokenRequest;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// offset is stored as the machine's partOffset; the task yields the machine's string result.
	/// </summary>
	private System.Threading.Tasks.Task<string> RunUploadLargeFileAsync(string remoteName, string type, long offset) {
		LargeFileUploader machine = new LargeFileUploader();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
		machine.Owner = this;
		machine.remoteName = remoteName;
		machine.contentType = type;
		machine.partOffset = offset;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// preserveTimestamp is passed through; this method itself does not read clientModifiedTime.
	/// </summary>
	private System.Threading.Tasks.Task RunPostUploadDataAsync(string name, string type, bool preserveTimestamp) {
		SmallFileUploader machine = new SmallFileUploader();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.fileName = name;
		machine.contentType = type;
		machine.preserveTimestamp = preserveTimestamp;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
	/// <summary>
	/// Base-class override for sending one fragment; the options buffer and byte offset go to
	/// UploadRetrier unchanged, and the returned task completes when that machine finishes.
	/// </summary>
	protected internal override System.Threading.Tasks.Task SendFragmentAsync(ByteBuffer2 options, long offset) {
		UploadRetrier machine = new UploadRetrier();
		machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
		machine.Owner = this;
		machine.Options = options;
		machine.Offset = offset;
		machine.State = -1;
		machine.Builder.Start(ref machine);
		return machine.Builder.Task;
	}
}
}
