using System;
using System.Globalization;
using System.Threading.Tasks;

// DropboxFolderLister's (Dropbox API v2) second names: the short and the readable names under which its files
// reach its own settings, cursors and steps, and the download entry that FileDownloader calls.
namespace CloudStorage {
	internal partial class DropboxFolderLister : ISharedLinkOwner {
		bool ISharedLinkOwner.IsTransferring() { return IsTransferring(); }

		// Settings (CommandRequest names in SendRequestBodyAsyncState).
		private bool allowCopySharedFolders;
		private bool allowFolderDownloads;
		private bool allowOwnershipTransfers;
		private TextBuffer2 clientModifiedTime = new TextBuffer2();
		private TextBuffer2 createLinkExpiration = new TextBuffer2();
		private TextBuffer2 createLinkPassword = new TextBuffer2();
		private TextBuffer2 dateFormat = new TextBuffer2();     // DateFormat
		private bool includeDeletedEntries;           // IncludeDeleted
		private bool includeMounted;
		private bool muteFileUploads;
		private bool permanentlyDelete;
		private bool recurseSubfolders;
		private bool filenameOnly;
		private TextBuffer2 fileCategories = new TextBuffer2();
		private TextBuffer2 fileExtensions = new TextBuffer2();
		// Paging cursors: list_folder page, list_folder/continue, latest (longpoll), search, shared links.
		private TextBuffer2 pageCursor = new TextBuffer2();
		private TextBuffer2 continueCursor = new TextBuffer2();
		private TextBuffer2 latestCursor = new TextBuffer2();
		private TextBuffer2 searchCursor = new TextBuffer2();
		private TextBuffer2 sharedLinksCursor = new TextBuffer2();
		private int lastListMode = -1;
		/// <summary>The upload session id (upload_session/start).</summary>
		private TextBuffer2 uploadSessionId = new TextBuffer2();
		private new ObjectList2 j = new ObjectList2();
		private ObjectList2 sharedLinks = new ObjectList2();
		private TextBuffer2 headers = new TextBuffer2();

		private UploadState account { get { return accountInfo; } }
		private new bool N { get { return includeDeletedEntries; } }
		private bool dwh { get { return renameIfExists; } }
		private bool autoRename { get { return renameIfExists; } }
		private TextBuffer2 updateRevision { get { return revisionId; } }
		private TextBuffer2 nextChangeMarker { get { return latestCursor; } }
		private ByteBuffer2 responseTarget { get { return content; } }
		/// <summary>The request goes without the Authorization header (longpoll).</summary>
		private bool skipAuthorization { get { return omitAuthorization; } set { omitAuthorization = value; } }
		/// <summary>The request goes without a Content-Type (no body).</summary>
		private bool skipContentType { get { return omitContentType; } set { omitContentType = value; } }
		private ObjectList2 Resources { get { return j; } }
		private IAuthMethod icm { get { return DownloadStream; } }
		private IDropboxListing eventSink { get { return listener; } }
		private JsonBodyWriter jsonWriter { get { return JsonBody; } }

		public bool IsRenameIfExists() { return renameIfExists; }
		public void SetRenameIfExists(bool value) { renameIfExists = value; }
		private bool IncludeDeleted() { return includeDeletedEntries; }
		private void SetSharedLinksMarker(string value) { sharedLinksCursor.Set(value); }
		private void SetPageCursor(string value) { pageCursor.Set(value); }
		private void SetLatestCursor(string value) { latestCursor.Set(value); }
		private void SetContinueCursor(string value) { continueCursor.Set(value); }
		private void SetSearchCursor(string value) { searchCursor.Set(value); }
		private bool ReadBool() { return IsResponseTrue(); }
		private string ReadText() { return GetResponseText(); }
		private string GetText() { return GetResponseText(); }
		private long GetLong() { return GetResponseLong(); }
		private int ChildCount() { return GetChildCount(); }
		private int Compare(string a, string b) { return CompareNames(a, b); }
		private int LengthOf(string value) { return GetLength(value); }
		private Task<bool> HasPathAsync(string path) { return TrySelectAsync(path); }
		private Task<bool> SelectPathAsync(string path) { return TrySelectAsync(path); }
		private Task WriteStringAsync(string name, string value) { return WriteJsonStringAsync(name, value); }
		private Task WriteIntAsync(string name, int value) { return WriteJsonPropertyAsync(name, value); }
		/// <summary>A plain path ("/a/b") whose parent can be looked up.</summary>
		private new bool eZ(string value) { return GetLength(value) > 0 && IsValidPath(value); }
		private void ResetFields() { ResetProperties(); }
		private void ValidateResource(string parameterName, string value, bool allowRelative, bool allowIdPath, bool allowId, bool allowRevision, bool allowEmpty, TextBuffer2 output) { ValidatePath(parameterName, value, allowRelative, allowIdPath, allowId, allowRevision, allowEmpty, output); }
		private void WriteSharingPolicy(int value, TextBuffer2 output) { FormatVisibility(value, output); }
		private string po() { return GetAuthorization(); }
		private void Ql(string value) { SetRawAuthorization(value); }

		private Task RunFolderOperationAsync(int mode, string path, string query) { return ListFolderInternalAsync(mode, path, query); }
		private Task ParseSharedLinksAsync() { return LoadSharedLinksAsync(); }
		private Task BuildRequestAsync(TextBuffer2 path) { return CheckPathAsync(path); }
		private Task SendRequestAsync(string fromPath, string toPath, bool copy) { return MoveOrCopyAsync(fromPath, toPath, copy); }
		private Task UploadAsync(string path, string mode) { return UploadInternalAsync(path, mode); }

		/// <summary>A JSON array of strings (type 2: left out when empty).</summary>
		private async Task X(string name, StringList2 values, int type) {
			if (type == 2 && values.Count() == 0) return;
			await JsonBody.WriteNameAsync(name);
			await JsonBody.BeginArrayAsync();
			for (int index = 0; index < values.Count(); index++) await JsonBody.WriteItemAsync(values.Get(index), 0);
			await JsonBody.EndArrayAsync();
		}

		/// <summary>Converts a time text from one format to another (an empty format leaves it as it is).</summary>
		private string f(string value, string fromFormat, string toFormat) {
			if (GetLength(value) == 0 || GetLength(fromFormat) == 0 || GetLength(toFormat) == 0) return value ?? "";
			DateTime time;
			if (!DateTime.TryParseExact(value, fromFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out time)) return value;
			return time.ToString(toFormat, CultureInfo.InvariantCulture);
		}

		/// <summary>The upload's remote path in folder + name form (a local name under a remote folder).</summary>
		private void U(TextBuffer2 output, string localPath, string remotePath, bool folder) {
			TextBuffer2 name = new TextBuffer2();
			TextBuffer2 parent = new TextBuffer2();
			SplitPath(localPath, parent, name, folder);
			output.Set(remotePath);
			if (output.Length() == 0 || !output.EndsWith("/")) output.Append('/');
			output.Append(name.GetText());
		}

		/// <summary>Each fragment of a session upload goes out through WriteChunkAsync (upload_session/start, then append_v2).</summary>
		protected internal override Task SendFragmentAsync(ByteBuffer2 fragment, long totalLength) { return WriteChunkAsync(fragment, totalLength); }

		/// <summary>The per-request flags are cleared with the request state.</summary>
		protected internal override void ResetRequestState() {
			omitAuthorization = false;
			omitContentType = false;
			rawRequest = false;
			base.ResetRequestState();
		}

		/// <summary>Downloads the file at path (FileDownloader's entry): files/download with the path in the "arg" header.</summary>
		public Task DownloadFileAsync(string path) { return DownloadResourceAsync(path); }
	}
}
