/*
 * Gives StorageClient's other members short working names by forwarding to members it inherits or
 * defines elsewhere. Read-only properties expose base settings and buffers, and one-line wrappers
 * cover validation, URL building, JSON selection and writing, requests and hashing. Several
 * wrappers share a target, so pairs such as HasNodeAsync and HasJsonValueAsync behave the same.
 * The two ClientBase transfer steps are routed to the upload methods. InitializeAsync starts a
 * hand-built async state machine, and UploadStateMachine holds the fields an upload keeps across
 * its awaits.
 */
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

// StorageClient's (Box API 2.0) second names: the short and the readable names under which its files reach its
// own settings, lists, formats and steps, the other half of its upload machine, and its launchers.
namespace CloudStorage {
	internal partial class StorageClient : IMetadataOwner {
		/// <summary>Listing is suppressed while a folder's own record is read (RefreshFolder).</summary>
		bool IMetadataOwner.IsFlagged { get { return ddb; } }

		private readonly MultipartForm multipartForm = new MultipartForm();
		private ByteBuffer2 uploadBuffer = new ByteBuffer2();
		/// <summary>Paging: the items marker/offset, the search and the versions offsets, and the last listing mode.</summary>
		private new TextBuffer2 V = new TextBuffer2();
		private TextBuffer2 dcr = new TextBuffer2();
		private TextBuffer2 dcu = new TextBuffer2();
		private int dda = -1;
		/// <summary>A folder's own record is being read (its trash fallback).</summary>
		private bool ddb;
		/// <summary>
		/// DownloadRangeAsync sets this to true just before it sends its ranged request.
		/// </summary>
		private bool isDownload;

		/// <summary>
		/// Each getter reads its inherited member on every access, so it always reflects that
		/// member's current value. None has a setter.
		/// </summary>
		private TransferState dca { get { return accountInfo; } }
		private TextBuffer2 uploadSessionUrl { get { return sessionEndpointsStatus; } }
		private TextBuffer2 tempFilePath { get { return uploadTempFile; } }
		/// <summary>
		/// MetadataUpdateAsync splits this text on commas into item indices. When it is empty,
		/// every metadata item is considered instead.
		/// </summary>
		private TextBuffer2 itemIds { get { return metadataUpdateOrder; } }
		private readonly TextBuffer2 tempBuilder2 = new TextBuffer2();
		private ByteBuffer2 transferStream { get { return thumbnailBytes; } }
		private int sharedLinkAccess { get { return createLinkAccess; } }
		private bool sharedLinkCanDownload { get { return createLinkAllowDownloads; } }
		private TextBuffer2 sharedLinkPassword { get { return createLinkPassword; } }
		private TextBuffer2 sharedLinkUnsharedAt { get { return createLinkExpiration; } }
		private bool computeContentMd5 { get { return hashSimpleUploads; } }
		/// <summary>
		/// WriteArrayAsync below calls JsonBody directly, and that is the same writer this property
		/// returns.
		/// </summary>
		private JsonBodyWriter jsonWriter { get { return JsonBody; } }
		private JsonBodyReader jsonParser { get { return JsonDocument; } }

		/// <summary>
		/// Replaces V's whole content with value.
		/// </summary>
		private void q(string value) { V.Set(value); }
		private int StringLength(string value) { return GetLength(value); }
		private int TextLength(string value) { return GetLength(value); }
		/// <summary>
		/// Returns 0 on a match. MetadataUpdateAsync relies on that to detect the
		/// "global"/"properties" pair and an empty "[]" body.
		/// </summary>
		private int CompareText(string a, string b) { return CompareNames(a, b); }
		private int CompareValues(string a, string b) { return CompareNames(a, b); }
		private void RequireValue(string value, string message) { CheckNotEmpty(value, message); }
		/// <summary>
		/// The three flags pass through unchanged, in the order file, folder, empty.
		/// </summary>
		private void CheckValidResourceId(string parameterName, string value, bool allowFile, bool allowFolder, bool allowEmpty) { ValidateParameter(parameterName, value, allowFile, allowFolder, allowEmpty); }
		private void BuildUrl(string suffix, string resourceId, TextBuffer2 target) { AppendResourcePath(suffix, resourceId, target); }
		private void BuildResourceUrl(string suffix, string resourceId, TextBuffer2 target) { AppendResourcePath(suffix, resourceId, target); }
		private string ResolveParentId(string resourceId) { return StripResourcePrefix(resourceId); }
		/// <summary>
		/// ReadResourceAsync treats a null result as "not found" and throws error 604.
		/// </summary>
		private FileRequestOptions FindItem(string id) { return FindWebhook(id); }
		private ItemFilter GetMetadataItem(int index, string parent, string scope, string template, bool allowAnyMode) { return FindMetadataItem(index, parent, scope, template, allowAnyMode); }
		private void GetOperationName(int operation, TextBuffer2 target) { AppendPatchOperation(operation, target); }
		private void FormatAccessLevel(int value, TextBuffer2 target) { AppendCollaborationRole(value, target); }
		private void PrepareJsonBody() { StartNewRequest(); }
		private void PrepareRequest() { StartNewRequest(); }
		/// <summary>
		/// This overload starts a transfer rather than a plain request, despite sharing the name
		/// with the no-argument form.
		/// </summary>
		private void PrepareRequest(bool decrypt, long length, bool progress) { BeginTransferCore(decrypt, length, progress); }
		private void SetContentType(string value) { SetRequestContentType(value); }
		private void SetRequestUrl(string url) { SetTargetUrl(url); }
		private void SetRequestBody(byte[] data, int offset, int count) { SetBodyBytes(data, offset, count); }
		private void SetUploadFile(string path) { this.SetAttachedFilePath(path); }
		private void ResetResponse() { ClearResponse(); }
		private string GetNodeValue() { return GetResponseText(); }
		private Task<bool> HasNodeAsync(string path) { return TrySelectAsync(path); }
		/// <summary>
		/// Selection is a side effect that later reads depend on. UpdatePagingAsync calls
		/// GetJsonInt right after a successful check and reads the value left selected.
		/// </summary>
		private Task<bool> HasJsonValueAsync(string path) { return TrySelectAsync(path); }
		/// <summary>True when the value at path is there and is a whole number; it is then selected.</summary>
		private async Task<bool> HasJsonIntegerAsync(string path) {
			// A missing path returns false at once. When the path exists but the parse fails, the
			// node still stays selected.
			if (!await TrySelectAsync(path)) return false;
			long number;
			// NumberStyles.Integer allows a sign and surrounding whitespace. So "40" and " -3 "
			// pass, while "40.5" or a value beyond the long range returns false.
			return long.TryParse(GetResponseText(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out number);
		}
		/// <summary>
		/// Reads whichever node the last selection left current.
		/// </summary>
		private int GetJsonInt() { return GetResponseInt(); }
		private void SelectJsonPath(string path) { SelectPath(path); }
		/// <summary>Selects sub under prefix of the response.</summary>
		private void Q(string prefix, string sub) { SelectPath(prefix + sub); }
		private bool HasErrorResponse() {
			string code = ParseStatusCode(GetStatusLine());
			// Only a code starting with "2" counts as success. For example "201" is not an error
			// and "404" is; an empty code also counts as an error.
			return !code.StartsWith("2", System.StringComparison.Ordinal);
		}
		private void BuildErrorMessage(TextBuffer2 output) { ReadBodyText(output); }
		private Task ReadResponseAsync(ByteBuffer2 data, bool decrypt) { return StartUploadAsync(data, decrypt); }
		private Task TransferAsync(string url, int method, string body, bool readBody) { return SendRequestAsync2(url, method, body, readBody); }
		private Task SendRequestAsync(string url, int method, string body) { return SendCommandAsync(url, method, body); }
		private Task WritePropertyAsync(string name, string value) { return WriteJsonStringAsync(name, value); }
		private Task WriteStringAsync(string name, string value) { return WriteJsonStringAsync(name, value); }
		private Task WriteValueAsync(string name, string value, int type) { return WriteJsonPropertyAsync(name, value, type); }
		private Task WriteValuePropertyAsync(string name, string value, int type) { return WriteJsonPropertyAsync(name, value, type); }
		private Task WriteBoolAsync(string name, bool value) { return WriteJsonBooleanAsync(name, value); }
		private Task WriteBoolPropertyAsync(string name, bool value) { return WriteJsonBooleanAsync(name, value); }
		private Task WriteNullAsync(string name) { return WriteJsonPropertyAsync(name, "null", 1); }
		private Task WriteArrayAsync(string name, StringList2 values, int type) { return JsonBody.WriteArrayAsync(name, values, type); }
		/// <summary>The selected JSON array's values.</summary>
		private void M(StringList2 values) {
			// The walk goes from the current node's first child along GetNext. With no current
			// node or no children, nothing is added. Values are appended, and the list is never
			// cleared first.
			for (JsonNode node = ResponseJson.Current == null ? null : ResponseJson.Current.GetFirstChild(); node != null; node = node.GetNext()) values.Add(node.GetValue());
		}
		/// <summary>A content digest of data (or the file): SHA-1, base64 unless hex, as Box's Digest and Content-MD5 take it.</summary>
		private void ComputeDigest(ByteBuffer2 data, string fileName, bool hexOutput, bool sha1, TextBuffer2 output) {
			// With sha1 false, "MD5" is the algorithm passed, so output then holds an MD5 digest
			// rather than SHA-1.
			ComputeFileHash(sha1 ? "SHA1" : "MD5", fileName, data, null, false, hexOutput, output);
		}
		/// <summary>
		/// Returns the inherited UsePlatformHash setting.
		/// </summary>
		private bool eo() { return UsePlatformHash; }
		/// <summary>The thumbnail's file extension: 0 jpg, 1 png.</summary>
		private void r(int format, TextBuffer2 output) { output.Set(format == 1 ? "png" : "jpg"); }
		/// <summary>The thumbnail's edge in pixels for ThumbnailSize 0-6.</summary>
		private void W(int size, TextBuffer2 output) {
			int[] edges = { 32, 64, 94, 160, 320, 1024, 2048 };
			// An out-of-range size falls back to index 0. Size 4 gives "320", while -1 or 7 gives
			// "32".
			output.Set(edges[size < 0 || size >= edges.Length ? 0 : size].ToString(System.Globalization.CultureInfo.InvariantCulture));
		}
		/// <summary>The sync_state text of a GetSyncState value.</summary>
		private void FormatSyncState(int value, TextBuffer2 output) {
			// 0 and any unlisted value produce an empty string.
			output.Set(value == 3 ? "partially_synced" : value == 2 ? "not_synced" : value == 1 ? "synced" : "");
		}

		private Task ReadJsonIntoAsync(string prefix, FileRequestOptions item) { return ParseResourceAsync(prefix, item); }
		private Task SendItemRequestAsync(FileRequestOptions item, bool nameOnly) { return ApplyResourceAsync(item, nameOnly); }
		/// <summary>
		/// Same target as SendItemRequestAsync. ReadResourceAsync calls it with nameOnly false,
		/// then sends its parsed body through the other name with true.
		/// </summary>
		private Task LoadItemAsync(FileRequestOptions item, bool nameOnly) { return ApplyResourceAsync(item, nameOnly); }
		private Task<string> ReadFileIdAsync(bool isFile) { return ParseResourceIdAsync(isFile); }
		/// <summary>
		/// UpdatePagingAsync clears next and then writes the next offset, or leaves it empty when
		/// no further page exists.
		/// </summary>
		private Task BuildRequestAsync(TextBuffer2 next) { return UpdatePagingAsync(next); }
		private Task ReadMetadataAsync(int mode, string folderId) { return ListItems(mode, folderId); }

		// ClientBase's request step, as StorageClient does it.
		protected internal override Task WriteBytesAsync(string url, int method, byte[] data, int length, bool retry) { return UploadFragmentAsync(url, method, data, length, retry); }
		/// <summary>
		/// These overrides route ClientBase's generic send steps into this client's fragment and
		/// chunk upload methods.
		/// </summary>
		protected internal override Task SendFragmentAsync(ByteBuffer2 fragment, long totalLength) { return UploadChunkAsync(fragment, totalLength); }

		/// <summary>Sets the client up: its settings to their defaults, then its authorizer.</summary>
		private Task InitializeAsync() {
			// Builder, session and state are set before Start because Start runs the machine's
			// first step synchronously, up to its first incomplete await. A state of -1 marks it
			// as not yet started.
			InitializeStateMachine machine = new InitializeStateMachine();
			machine.builder = AsyncTaskMethodBuilder.Create();
			machine.session = this;
			machine.state = -1;
			machine.builder.Start(ref machine);
			// The returned Task completes only when the machine sets a result or an exception on
			// this builder.
			return machine.builder.Task;
		}

		private sealed partial class UploadStateMachine {
			/// <summary>
			/// The machine is a class, so all these fields live in one heap object across
			/// suspensions. State, Builder and Awaiter track progress between resumptions, and the
			/// private fields hold the working values of a single upload.
			/// </summary>
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public StorageClient Owner;
			public FileRequestOptions Request;
			public bool IsNewVersion;
			private TextBuffer2 SessionBody;
			private TextBuffer2 HeaderBuilder;
			private TextBuffer2 ExtraHeaders;
			private TextBuffer2 BodyBuilder;
			private TextBuffer2 UrlBuilder;
			private TextBuffer2 RequestHeaders;
			private TextBuffer2 DigestBuilder;
			private bool IsResume;
			private bool IsSessionCreated;
			private bool IsChunked;
			private bool UseSha1;
			private long FileSize;
			private long ResumeOffset;
			private TaskAwaiter Awaiter;
		}
	}
}
