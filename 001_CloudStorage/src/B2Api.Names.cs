using System;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// B2Api's other half: the second names under which its other files and BucketClient reach its
	/// fields, settings and steps. The B2 settings behind them: cwk/cwj the ApplicationKeyId and ApplicationKey
	/// (applicationKeyId, applicationKey), cxf the account's authorization token (authorizationToken, cleared on a bad token), cwn/cwo the
	/// DownloadAuthToken and DownloadURL, cwl the ContentType, s the ClientModifiedTime (clientModifiedTime), cwf the
	/// file info fields (fileInfoFields), cwr IfRevision (ifRevision), cws ListWithMetadata (listWithMetadata), cwx
	/// SendMetadataOnCopy (sendMetadataOnCopy), icq the flag that keeps the request state between the requests of one call
	/// (isCancelled), intOperation the authorization stage (authStage). Lists: cwd the buckets (buckets), cwe the
	/// files (files), cwc the application keys (appKeys), E the parts (partList).
	/// </summary>
	internal partial class B2Api {
		private readonly TextBuffer2 downloadAuthToken = new TextBuffer2();
		private readonly TextBuffer2 downloadUrl = new TextBuffer2();
		private readonly TextBuffer2 keyCursor = new TextBuffer2();
		private readonly TextBuffer2 partCursor = new TextBuffer2();
		protected internal readonly TextBuffer2 nameCursor = new TextBuffer2();
		private readonly TextBuffer2 versionCursor = new TextBuffer2();
		protected internal readonly TextBuffer2 prefix = new TextBuffer2();
		protected internal readonly TextBuffer2 delimiter = new TextBuffer2();
		private readonly TextBuffer2 scratch = new TextBuffer2();
		private readonly TextBuffer2 customResponse = new TextBuffer2();
		private int lastListMode = -1;
		private B2JsonWriter jsonWriter;

		private B2JsonWriter dud { get { return jsonWriter ?? (jsonWriter = new B2JsonWriter(RequestJson)); } }
		private B2JsonWriter jsonWriter_ { get { return dud; } }
		private AccountState cwb { get { return GetAccountState(); } }
		private TextBuffer2 cwn { get { return downloadAuthToken; } }
		private TextBuffer2 cwo { get { return downloadUrl; } }
		private TextView bucketUrl_ { get { return new TextView(downloadUrl); } }
		private TextBuffer2 cxf { get { return authorizationToken; } }
		private TextView authorizationToken_ { get { return new TextView(authorizationToken); } }
		private TextBuffer2 cwk { get { return applicationKeyId; } }
		private TextBuffer2 cwj { get { return applicationKey; } }
		private TextBuffer2 cwl { get { return contentType; } }
		private TextView contentType_ { get { return new TextView(contentType); } }
		private bool cwx { get { return sendMetadataOnCopy; } }
		private new TextBuffer2 s { get { return clientModifiedTime; } }
		private TextView srcLastModified_ { get { return new TextView(clientModifiedTime); } }
		private ObjectList2 cwf { get { return fileInfoFields; } }
		private ObjectList2 nonCoreFields_ { get { return fileInfoFields; } }
		private ObjectList2 cwd { get { return GetBuckets(); } }
		private ObjectList2 cwe { get { return files; } }
		private ObjectList2 fileVersionObjects_ { get { return files; } }
		private ObjectList2 cwc { get { return this.appKeys; } }
		private new ObjectList2 E { get { return partList; } }
		private TextBuffer2 cwi { get { return keyCursor; } }
		private TextBuffer2 cwv { get { return partCursor; } }
		private int cwt { get { return maxAppKeyResults; } }
		private int cwu { get { return maxPartResults; } }
		private int maxFileCount_ { get { return this.maxResults; } }
		private bool iby { get { return AccumulatePages; } }
		private bool cws { get { return listWithMetadata; } }
		private TextBuffer2 cwr { get { return ifRevision; } }
		private bool icq { get { return isCancelled; } set { isCancelled = value; } }
		private TextBuffer2 ics { get { return scratch; } }
		private ObjectList2 icp { get { return AdditionalHeaders; } }
		/// <summary>The byte range of a copy ("bytes=first-last"), from the transfer's range settings.</summary>
		private TextBuffer2 icg { get { TextBuffer2 range = new TextBuffer2(); BuildRangeHeader(range); return range; } }
		private int intOperation { get { return authStage; } set { authStage = value; } }
		/// <summary>The authorization stage too: 1 when a download is authorized by the DownloadAuthToken setting, so the
		/// request keeps that token rather than the account's.</summary>
		private int P { get { return authStage; } set { authStage = value; } }
		private long chunkSize_ { get { return simpleUploadLimit; } }
		private ByteBuffer2 localFile_ { get { return bufferedData; } }
		private TextBuffer2 remotePath_ { get { return targetPath; } }
		private TextView startFileName_ { get { return new TextView(nameCursor); } }
		private TextView lastObjectKey_ { get { return new TextView(versionCursor); } }
		private TextView prefix_ { get { return new TextView(prefix); } }
		private TextView delimiter_ { get { return new TextView(delimiter); } }
		private int lastListMode_ { get { return lastListMode; } set { lastListMode = value; } }
		private TextBuffer2 cwp { get { return customResponse; } }

		/// <summary>The transfer settings' Reset action, for the B2 one.</summary>
		private Task BaseExecuteAsync() { return base.ExecuteBaseAsync(); }

		// Requests and their parts.
		/// <summary>Every call first waits for the account to be authorized.</summary>
		private Task pd() { return RunEnsureAuthorizedAsync(); }
		private Task CheckValid() { return RunEnsureAuthorizedAsync(); }
		/// <summary>Authorize: b2_authorize_account with the application key.</summary>
		private Task pW() { return RunAuthorizeAsync(); }
		public new Task AuthorizeAccountAsync() { return RunAuthorizeAsync(); }
		private void jy(string value, string message) { CheckNotEmpty(value, message); }
		private void W(string value, string message, bool invalidConfig) { ThrowIfEmpty(value, message, invalidConfig); }
		private void W(string operation, TextBuffer2 url) { BuildApiUrl(operation, url); }
		private void PrepareApiRequest(string operation, TextBuffer2 url) { BuildApiUrl(operation, url); }
		private Task T(string url, int method, string body) { return SendCommandAsync(url, method, body); }
		private void jR(string name, string value) { AddHeader(name, value); }
		private void jM(string name, string value) { AddHeaderIfValue(name, value); }
		private void jI(string name, int value) { AddHeaderInt(name, value); }
		private void r(bool condition, string name, int value) { AddHeaderIfInt(condition, name, value); }
		private void a(string value, string separator, StringList2 values) { ParseValues(value, separator, values); }
		private Task a(string url, string authorization) { return RunDownloadFileAsync(url, authorization); }
		private int x(string method, int defaultMethod) { return ParseHttpMethod(method, defaultMethod); }
		private new void eh() { ResetRequestState(); }
		/// <summary>Ends a request: its headers and parameters are dropped.</summary>
		private void GE() { ResetRequest(); }
		private void ce(TextBuffer2 body) { ReadBodyText(body); }
		private Task Gs(TextBuffer2 body) { return ParseResponseAsync(body); }
		/// <summary>The selected message is empty.</summary>
		private bool pJ() { return GetResponseText().Length == 0; }

		/// <summary>Reads the value at a JSON path into value when it is there (and, with skipNull, not null).</summary>
		private async Task<bool> a(string path, bool skipNull, TextBuffer2 value) {
			if (!await TrySelectAsync(path) || (skipNull && ResponseJson.Current != null && ResponseJson.Current.GetKind() == 5)) return false;
			value.Set(GetResponseText());
			return true;
		}
		private Task<bool> GetKeyPropsAsync(string path, bool skipNull, TextView value) { return a(path, skipNull, value.Buffer); }
		private Task<bool> HasKeyAsync(string path) { return TrySelectAsync(path); }
		/// <summary>True only while a designer hosts the component.</summary>
		private bool InDesignerRuntime() { return System.ComponentModel.LicenseManager.UsageMode == System.ComponentModel.LicenseUsageMode.Designtime; }

		/// <summary>A JSON array property of strings (type 2: left out when the list is empty).</summary>
		private Task H(string name, StringList2 values, int type) {
			if (type == 2 && values.Count() == 0) return Task.FromResult(0);
			RequestJson.StartArray(name);
			for (int index = 0; index < values.Count(); index++) RequestJson.String(null, values.Get(index));
			RequestJson.EndArray();
			return Task.FromResult(0);
		}

		private Task g(string name, bool force) { return RunWriteFileInfoAsync(name, force); }
		private new Task j(string fileId, UploadEvents file) { return RunRequestFileInfoAsync(fileId, file); }
		private new void j(string path, string fileName, string fileId, ObjectList2 entries) { AddMetadataList(path, fileName, fileId, entries); }
		private Task R(string bucketId, string fileName, StringList2 fileIds) { return RunCollectFileVersionsAsync(bucketId, fileName, fileIds); }
		private Task Q(bool includeBucketInfo, bool collectBucketInfo) { return RunReadBucketListAsync(includeBucketInfo, collectBucketInfo); }
		private Task L(int listMode, string bucketId) { return RunListFileNamesAsync(listMode, bucketId); }
		private Task p(string fileId, int maxPartCount, bool fireEvents, ObjectList2 parts, TextBuffer2 startPartNumber) {
			return RunListPartsAsync(fileId, maxPartCount, fireEvents, parts, startPartNumber);
		}
		private Task FetchUploadUrlAsync(string id, bool isPartUpload, TextBuffer2 url, TextBuffer2 token) { return RunFetchUploadUrlAsync(id, isPartUpload, url, token); }
		private Task PerformRequestAsync(string url, string token, bool readBody) { return RunPostUploadDataAsync(url, token, readBody); }
		private Task<string> UploadLargeFileAsync(string bucketId, string fileName, long totalSize) { return RunUploadLargeFileAsync(bucketId, fileName, totalSize); }
		private Task ReadFileEntryAsync(string path, UploadEvents file) { return RunReadFileEntryAsync(path, file); }
		private Task ReadFileListAsync() { return RunReadFileListAsync(); }
		/// <summary>The Authorization value of an upload (the upload URL's token) or a download.</summary>
		private void SetUploadAuthorization(string token) { SetAuthorizationValue(token); }
		private void SetDownloadAuthorization(string token) { SetAuthorizationValue(token); }

		/// <summary>A custom request (SendRequest) with the caller's authorization token: stage 1, so a bad token is error 701.</summary>
		private async Task p(string url, int method, string token, bool readBody) {
			authStage = 1;
			SetAuthorizationValue(token);
			await SendRequestAsync2(url, method, "", readBody);
		}
		/// <summary>Request logging, the start byte (-1: left) and the data limit of the next request.</summary>
		private new void U(bool logRequest, int startByte, bool limitData) {
			LogRequestResponse = logRequest;
			if (startByte > -1) StartByte = startByte;
			ApplyDataLimit(limitData);
		}
		/// <summary>The answer's body text, replacing or added to target.</summary>
		private Task a(TextBuffer2 target, bool append) {
			TextBuffer2 body = new TextBuffer2();
			ReadBodyText(body);
			if (append) target.Append(body.GetText()); else target.Set(body.GetText());
			return Task.FromResult(0);
		}
		private new void U(ObjectList2 list, string name, string value, bool allowDuplicates) { SetHeaderIn(list, name, value, allowDuplicates); }

		/// <summary>The application keys of a b2_list_keys answer: each one kept and given to the AppKeyList event.</summary>
		private Task pY() {
			string path = "/json/keys";
			if (!ResponseJson.HasXPath(path)) return Task.FromResult(0);
			SelectPath(path);
			for (int count = GetChildCount(), index = 1; index <= count; index++) {
				string item = path + "/[" + index + "]";
				KeyInfo key = new KeyInfo();
				key.e(Text(item + "/applicationKeyId"));
				key.W(Text(item + "/keyName"));
				StringList2 capabilities = new StringList2();
				if (ResponseJson.HasXPath(item + "/capabilities")) {
					SelectPath(item + "/capabilities");
					for (int c = GetChildCount(), i = 1; i <= c; i++) { SelectChild(item + "/capabilities", i); capabilities.Add(GetResponseText()); }
				}
				TextBuffer2 joined = new TextBuffer2();
				WriteJoinedValues(capabilities, ",", joined);
				key.r(joined.GetText());
				key.n(Text(item + "/bucketId"));
				key.D(Text(item + "/namePrefix"));
				long expiration;
				long.TryParse(Text(item + "/expirationTimestamp"), out expiration);
				key.K(expiration);
				cwc.Add(key);
				FireAppKeyList(key.v(), key.I(), key.l(), key.b(), key.T(), key.r());
			}
			return Task.FromResult(0);
		}
		/// <summary>The text at a JSON path ("" when absent or null).</summary>
		private string Text(string path) {
			if (!ResponseJson.HasXPath(path)) return "";
			SelectPath(path);
			return ResponseJson.Current != null && ResponseJson.Current.GetKind() == 5 ? "" : GetResponseText();
		}
		/// <summary>The number at a JSON path (0 when absent or null).</summary>
		private long Number(string path) {
			long value;
			return long.TryParse(Text(path), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out value) ? value : 0;
		}

		// TransferBase's steps: a request goes out through UploadPartAsync (B2Api.7), an error through ProcessErrorResponseAsync.
		protected internal override Task WriteBytesAsync(string url, int method, byte[] data, int length, bool retry) {
			return UploadPartAsync(url, method, data, length, retry);
		}
		protected internal override Task HandleRemoteErrorAsync(TextBuffer2 response) { return ProcessErrorResponseAsync(response); }

		/// <summary>A text field read with the property names of the upload code (Length, Value).</summary>
		private sealed class TextView {
			private readonly TextBuffer2 text;
			public TextView(TextBuffer2 text) { this.text = text; }
			public TextBuffer2 Buffer { get { return text; } }
			public int Length { get { return text.Length(); } }
			public string Value { get { return text.GetText(); } }
			public string GetValue() { return text.GetText(); }
			public void Set(string value) { text.Set(value); }
			public void Cat(string value) { text.Append(value); }
			public void Reset() { text.Clear(); }
		}

		/// <summary>The JSON body writer of the B2 calls: a property name given first (W) is the name of the next
		/// object or array.</summary>
		private sealed class B2JsonWriter {
			private readonly JsonTextWriter writer;
			private string pending;
			public B2JsonWriter(JsonTextWriter writer) { this.writer = writer; }
			private string Take() { string name = pending; pending = null; return name; }
			/// <summary>Starts the body object (or a named object).</summary>
			public Task Lq() { writer.StartObject(Take()); return Task.FromResult(0); }
			public Task WriteStartObjectAsync() { return Lq(); }
			public Task LE() { writer.EndObject(); return Task.FromResult(0); }
			public Task WriteEndObjectAsync() { return LE(); }
			public Task W(string name) { pending = name; return Task.FromResult(0); }
			public Task WritePropertyNameAsync(string name) { return W(name); }
			public Task Lr() { writer.StartArray(Take()); return Task.FromResult(0); }
			public Task Ln() { writer.EndArray(); return Task.FromResult(0); }
			/// <summary>An array item: type 2 a string, else written as it is.</summary>
			public Task C(string value, int type) {
				if (type == 2) writer.String(null, value); else writer.Raw(null, value);
				return Task.FromResult(0);
			}
			/// <summary>The body written.</summary>
			public string r() { return writer.GetOutput(); }
		}
	}
}
