/*
 * Wraps a file-share REST service: settings are held in fields and text buffers, and each public
 * operation turns them plus its arguments into one or more signed HTTP requests. Most operations
 * first require a share name, then build the URL with BuildUrl, add query and request headers
 * through base helpers, and send with SendCommandAsync using a numeric operation code. Responses
 * are read from headers or XML into the entries, shares, rangeList and copy-status fields, and
 * listing results are forwarded to the parent when it implements IFileEvents. Uploads run
 * UploadFileAsync, then CreateFileAsync, then TransferFileAsync; each fragment comes back through
 * SendFragmentAsync into WriteRangeAsync and SendChunkAsync, which signs and sends it. ResetFields
 * restores defaults at construction and after every ExecuteBaseAsync.
 */
using System;
using CloudStorage;

namespace CloudStorage {
	/// <summary>
	/// Holds both the configuration and the results of the last call; the ObjectList2 fields are
	/// returned by reference, so callers see later changes in them.
	/// </summary>
	internal class FileShareService : XmlResponseBase, IFileEvents, ICertificateHolder, ICloudClient {
	/// <summary>
	/// Sent as the share quota header only when greater than 0.
	/// </summary>
	private int createShareQuota;
	private bool deleteShareSnapshots;
	/// <summary>
	/// -1 means no maxresults query parameter; SetMaxResults enforces the range.
	/// </summary>
	private int maxResults;
	private bool sendMetadata;
	private bool sendMetadataOnCopy;
	private bool useHttps;
	/// <summary>
	/// The account name and access key feed both BuildUrl (host name) and the signer
	/// (authorization).
	/// </summary>
	private TextBuffer2 accessKey = new TextBuffer2();
	private TextBuffer2 accountName = new TextBuffer2();
	private SharedKeySigner signer;
	/// <summary>
	/// The four copy fields are filled from response headers by ReadCopyStatus after a copy or a
	/// file-properties call.
	/// </summary>
	private TextBuffer2 copyId = new TextBuffer2();
	private TextBuffer2 copyProgress = new TextBuffer2();
	private TextBuffer2 copyStatus = new TextBuffer2();
	private TextBuffer2 copyStatusDescription = new TextBuffer2();
	private TextBuffer2 endpointSuffix = new TextBuffer2();
	private TextBuffer2 prefix = new TextBuffer2();
	private ObjectList2 metadata = new ObjectList2();
	/// <summary>
	/// User query parameters, merged into each request by AddQueryParams and BuildRequestUrl.
	/// </summary>
	private ObjectList2 queryParams = new ObjectList2();
	private ObjectList2 rangeList = new ObjectList2();
	/// <summary>
	/// Replaced with one entry by GetPropertiesAsync; extended page by page by ParseEntries.
	/// </summary>
	private ObjectList2 entries = new ObjectList2();
	private ObjectList2 shares = new ObjectList2();
	private ByteBuffer2 contentBytes = new ByteBuffer2();
	/// <summary>
	/// Continuation token for ListDirectoryAsync; nextMarker plays the same role for
	/// ListSharesAsync. Each is cleared when a response carries no NextMarker.
	/// </summary>
	private TextBuffer2 marker = new TextBuffer2();
	/// <summary>
	/// Must be non-empty for CheckShare to pass; it becomes the first path segment of nearly every
	/// URL.
	/// </summary>
	private TextBuffer2 shareName = new TextBuffer2();
	private TextBuffer2 sharedAccessSignature = new TextBuffer2();
	private TextBuffer2 nextMarker = new TextBuffer2();
	private TextBuffer2 rawHeaders = new TextBuffer2();
	private IFileEvents eventSink = null;
	/// <summary>
	/// Set by UploadFileAsync before the transfer starts so SendFragmentAsync knows where to write
	/// each fragment.
	/// </summary>
	private TextBuffer2 uploadUrl = new TextBuffer2();
 /// <summary>
 /// The signer must exist before ResetFields runs, because ResetFields calls into it.
 /// </summary>
 public FileShareService(object parent, object ctx) : base (parent, ctx) {
	if (parent is IFileEvents) eventSink = (IFileEvents)parent;
	signer = new SharedKeySigner(ctx);
	this.ResetFields();
	}
 /// <summary>
 /// Restores every setting to its default. The fragment size 4194304 is 4 × 1024 × 1024 bytes, and
 /// HTTPS is on by default.
 /// </summary>
 private void ResetFields()  {
	createShareQuota = 0;
	deleteShareSnapshots = false;
	FragmentBufferSize = 4194304;
	maxResults = -1;
	sendMetadata = false;
	sendMetadataOnCopy = false;
	useHttps = true;
	accessKey.Clear();
	accountName.Clear();
	signer.K();
	copyId.Clear();
	copyProgress.Clear();
	copyStatus.Clear();
	copyStatusDescription.Clear();
	endpointSuffix.Set(".core.windows.net");
	metadata.Clear();
	prefix.Clear();
	queryParams.Clear();
	rangeList.Clear();
	entries.Clear();
	contentBytes.Reset();
	marker.Clear();
	shareName.Clear();
	sharedAccessSignature.Clear();
	shares.Clear();
	nextMarker.Clear();
	uploadUrl.Clear();
	rawHeaders.Clear();
}
 public string GetAccessKey()  {
	return accessKey.GetText();
}
 public void SetAccessKey(string value)  {
	accessKey.Set(value);
}
 public string GetAccountName()  {
	return accountName.GetText();
}
 public void SetAccountName(string value)  {
	accountName.Set(value);
}
 public string GetEndpointSuffix()  {
	return endpointSuffix.GetText();
}
 /// <summary>
 /// Trims the value, falls back to the default suffix when the result is empty, and removes one
 /// trailing slash, so " .example.net/ " becomes ".example.net" while "x//" becomes "x/".
 /// </summary>
 public void SetEndpointSuffix(string value)  {
	endpointSuffix.Set(value);
	endpointSuffix.Trim();
	if (endpointSuffix.Length() == 0) {
		endpointSuffix.Set(".core.windows.net");
	}
	else if (endpointSuffix.EndsWith("/")) {
		endpointSuffix.KeepRange(0,endpointSuffix.Length() - 1);
	}
}
 private int GetMaxResults()  {
	return maxResults;
}
 /// <summary>
 /// Accepts -1 or 1 to 5000: 0, -2 and 5001 all throw error 202.
 /// </summary>
 private void SetMaxResults(int value)  {
	if (!(value == -1 || value >= 1) || value > 5000)
			throw new ApiException(202, "Valid values for MaxResults are -1 or 1-5000 (inclusive).");
	maxResults = value;
}
 public ObjectList2 GetMetadataHeaders()  {
	return metadata;
}
 public string GetRawHeaders()  {
	return rawHeaders.GetText();
}
 public void SetRawHeaders(string value)  {
	rawHeaders.Set(value);
}
 public string GetPrefix()  {
	return prefix.GetText();
}
 public void SetPrefix(string value)  {
	prefix.Set(value);
}
 public ObjectList2 GetQueryParams()  {
	return queryParams;
}
 /// <summary>
 /// Backed by RangeHeader, the same buffer DownloadFileAsync checks before adding its own range
 /// header.
 /// </summary>
 public override string GetLastRequestText()  {
	return RangeHeader.GetText();
}
 public override void SetLastRequestText(string value)  {
	RangeHeader.Set(value);
}
 public ObjectList2 GetRangeList()  {
	return rangeList;
}
 public byte[] GetContentBytes()  {
	return contentBytes.GetBytes();
}
 public void SetContentBytes(byte[] value)  {
	contentBytes.Load(value);
}
 public string GetMarker()  {
	return marker.GetText();
}
 public void SetMarker(string value)  {
	marker.Set(value);
}
 public ObjectList2 GetEntries()  {
	return entries;
}
 public string GetDirectoryPath()  {
	return shareName.GetText();
}
 /// <summary>
 /// Removes every slash and then trims, so "/docs/" becomes "docs" and "a/b" becomes "ab"; the
 /// result is the share name used by CheckShare and BuildUrl.
 /// </summary>
 public void SetDirectoryPath(string value)  {
	shareName.Set(value);
	shareName.Replace("/","");
	shareName.Trim();
}
 public string GetSharedAccessSignature()  {
	return sharedAccessSignature.GetText();
}
 public string GetNextMarker()  {
	return nextMarker.GetText();
}
 public void SetNextMarker(string value)  {
	nextMarker.Set(value);
}
 public ObjectList2 GetShares()  {
	return shares;
}
 public bool GetUseHttps()  {
	return useHttps;
}
 public void SetUseHttps(bool value)  {
	useHttps = value;
}
 /// <summary>
 /// Settings and results are reset after each base execution, so they do not carry over into the
 /// next one.
 /// </summary>
 public override async System.Threading.Tasks.Task ExecuteBaseAsync() {
	await base.ExecuteBaseAsync();
	ResetFields();
}
 /// <summary>
 /// Named-setting dispatcher. A query returns the value as text (booleans as "True"/"False"); an
 /// assignment stores it and falls through to return "". Names not matched here, and read-only
 /// names that are being set, go to the base class.
 /// </summary>
 protected internal override async System.Threading.Tasks.Task<string> ExecuteBaseRequestAsync(CommandRequest ctx)  {
	if (ctx.Matches("APIVersion") && ctx.IsQuery())
		return "2018-03-28";
	else if (ctx.Matches("CopyId") && ctx.IsQuery())
		return copyId.GetText();
	else if (ctx.Matches("CopyProgress") && ctx.IsQuery())
		return copyProgress.GetText();
	else if (ctx.Matches("CopyStatus") && ctx.IsQuery())
		return copyStatus.GetText();
	else if (ctx.Matches("CopyStatusDesc") && ctx.IsQuery())
		return copyStatusDescription.GetText();
	else if (ctx.Matches("CreateShareQuota")) {
		if (ctx.IsQuery())
			return createShareQuota.ToString() ?? "";
		else
			createShareQuota = ctx.GetInt();
	}
	else if (ctx.Matches("DeleteShareSnapshots")) {
		if (ctx.IsQuery())
			return deleteShareSnapshots ? "True" : "False";
		else
			deleteShareSnapshots = ctx.GetBool();
	}
	else if (ctx.Matches("Endpoint")) {
		if (ctx.IsQuery())
			return GetEndpointSuffix();
		else
			SetEndpointSuffix(ctx.GetValue());
	}
	else if (ctx.Matches("FragmentSize") && !ctx.IsQuery())
		return "";
	else if (ctx.Matches("LastStringToSign") && ctx.IsQuery())
		return signer.r();
	else if (ctx.Matches("MaxResults")) {
		if (ctx.IsQuery())
			return GetMaxResults().ToString() ?? "";
		else
			SetMaxResults(ctx.GetInt());
	}
	else if (ctx.Matches("SendMetadata")) {
		if (ctx.IsQuery())
			return sendMetadata ? "True" : "False";
		else
			sendMetadata = ctx.GetBool();
	}
	else if (ctx.Matches("SendMetadataOnCopy")) {
		if (ctx.IsQuery())
			return sendMetadataOnCopy ? "True" : "False";
		else
			sendMetadataOnCopy = ctx.GetBool();
	}
	else if (ctx.Matches("SharedAccessSignature")) {
		if (ctx.IsQuery())
			return sharedAccessSignature.GetText();
		else
			sharedAccessSignature.Set(ctx.GetValue());
	}
	else
		return await base.ExecuteBaseRequestAsync(ctx);
	return "";
}
 /// <summary>
 /// Aborts a copy on the file at srcFilePath, using comp=copy and copyid query parameters plus the
 /// abort action header.
 /// </summary>
 public async System.Threading.Tasks.Task AbortCopyAsync(string srcFilePath, string copyId)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(srcFilePath,"DestFilePath must be specified when calling this method.", true);
	CheckNotEmpty(copyId, "CopyId must be specified when calling this method.");
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), srcFilePath, query);
	AddHeader("comp", "copy");
	AddHeader("copyid", copyId);
	AddRequestHeader("x-ms-copy-action","abort");
	await SendCommandAsync(query.GetText(), 5, "");
}
 /// <summary>
 /// Does the same work as AddMetadataEntry. Entries are only sent when a call invokes
 /// AddMetadataHeaders: on create when sendMetadata is set, on copy when sendMetadataOnCopy is set,
 /// and always in SetResourceMetadataAsync.
 /// </summary>
 public async System.Threading.Tasks.Task AddMetadataEntryAsync(string file, string name)  {
	HeaderEntry item;

	item = new HeaderEntry();
	item.SetName(file);
	item.SetValue(name);
	metadata.Add(item);
}
 public void AddMetadataEntry(string file, string name)  {
	HeaderEntry item = new HeaderEntry();
	item.SetName(file);
	item.SetValue(name);
	metadata.Add(item);
}
 /// <summary>
 /// Stores or updates the parameter in queryParams; it is added to later requests by AddQueryParams
 /// and BuildRequestUrl.
 /// </summary>
 public async System.Threading.Tasks.Task SetQueryParamAsync(string dir, string name)  {
	SetHeaderIn(queryParams, dir, name, false);
}
 /// <summary>
 /// The range is inclusive at both ends: first 0 and last 511 gives "bytes=0-511", which is 512
 /// bytes. The order of checks reports a negative value before a reversed range.
 /// </summary>
 public async System.Threading.Tasks.Task ClearRangeAsync(string filePath, long first, long last)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(filePath,"DestFilePath must be specified when calling this method.", true);
	if (first < 0) throw new ApiException(202, "First must be greater than or equal to 0.");
	if (last < 0) throw new ApiException(202, "Last must be greater than or equal to 0.");
	if (last < first) throw new ApiException(202, "Last must be greater than or equal to First.");
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), filePath, query);
	AddHeader("comp", "range");
	AddRequestHeader("x-ms-write", "clear");
	ExtraBuffer.Format("bytes=%lld-%lld", first, last);
	AddRequestHeader("x-ms-range", ExtraBuffer.GetText());
	await SendCommandAsync(query.GetText(), 5, "");
}
 /// <summary>
 /// The destination share defaults to the current share when containerPath is empty. The source URL
 /// is built into ExtraBuffer from the current share, including any shared access signature. The
 /// method returns the copy id only when the status is "pending"; otherwise it returns an empty
 /// string.
 /// </summary>
 public async System.Threading.Tasks.Task<string> CopyFileAsync(string sourcePath, string destPath, string containerPath)  {
	TextBuffer2 dest;
	TextBuffer2 source;

	CheckShare();
	ThrowIfEmpty(sourcePath,"FromFilePath must be specified when calling this method.", true);
	ThrowIfEmpty(destPath, "ToFilePath must be specified when calling this method.", true);
	source = new TextBuffer2();
	source.Set(GetLength(containerPath) > 0 ? containerPath : shareName.GetText());
	source.Trim();
	dest = new TextBuffer2();
	BuildUrl(source.GetText(), destPath, dest);
	BuildUrl(shareName.GetText(), sourcePath, ExtraBuffer);
	AddRequestHeader("x-ms-copy-source",ExtraBuffer.GetText());
	if (sendMetadataOnCopy) AddMetadataHeaders();
	await SendCommandAsync(dest.GetText(), 5, "");
	ReadCopyStatus();
	return copyStatus.EqualsIgnoreCase("pending") ? copyId.GetText() : "";
}
 /// <summary>
 /// Returns the normalized path, such as "dir/a.txt/" becoming "…/a.txt" with the trailing slash
 /// removed. The length is the file's declared size; content is written separately by range writes.
 /// </summary>
 public async System.Threading.Tasks.Task<string> CreateFileAsync(string newPath, long newSize)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(newPath, "NewFilePath must be specified when calling this method.", true);
	if (newSize < 0) throw new ApiException(202, "FileLength must be greater than or equal to 0.");
	NormalizePath(newPath, ExtraBuffer);
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), ExtraBuffer.GetText(), query);
	AddRequestHeader("x-ms-type","file");
	AddRequestHeaderLong("x-ms-content-length",newSize);
	if (sendMetadata) AddMetadataHeaders();
	await SendCommandAsync(query.GetText(), 5, "");
	return ExtraBuffer.GetText();
}
 /// <summary>
 /// Same flow as CreateFileAsync, but the restype=directory query parameter marks it as a
 /// directory, and no size is sent.
 /// </summary>
 public async System.Threading.Tasks.Task<string> CreateDirectoryAsync(string newPath)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(newPath,"NewFolderPath must be specified when calling this method.", true);
	NormalizePath(newPath, ExtraBuffer);
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), ExtraBuffer.GetText(), query);
	AddHeader("restype", "directory");
	if (sendMetadata) AddMetadataHeaders();
	await SendCommandAsync(query.GetText(), 5, "");
	return ExtraBuffer.GetText();
}
 /// <summary>
 /// The quota header is added only when createShareQuota is above 0; metadata is added only when
 /// sendMetadata is set.
 /// </summary>
 public async System.Threading.Tasks.Task CreateShareAsync()  {
	TextBuffer2 query;

	CheckShare();
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), "", query);
	AddHeader("restype","share");
	if (createShareQuota > 0)
		AddRequestHeaderInt("x-ms-share-quota",createShareQuota);
	if (sendMetadata) AddMetadataHeaders();
	await SendCommandAsync(query.GetText(), 5, "");
}
 /// <summary>
 /// Operation code 6 is the delete used by all three delete methods; only the query parameters
 /// differ.
 /// </summary>
 public async System.Threading.Tasks.Task DeleteFileAsync(string path)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(path,"FilePath must be specified when calling this method.", true);
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), path, query);
	await SendCommandAsync(query.GetText(), 6, "");
}
 public async System.Threading.Tasks.Task DeleteDirectoryAsync(string path)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(path, "FilePath must be specified when calling this method.", true);
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), path, query);
	AddHeader("restype", "directory");
	await SendCommandAsync(query.GetText(), 6, "");
}
 public async System.Threading.Tasks.Task DeleteShareAsync()  {
	TextBuffer2	query;

	CheckShare();
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), "", query);
	AddHeader("restype", "share");
	// When set, snapshots are included in the delete; without it no snapshot header is sent.
	if (deleteShareSnapshots)
		AddRequestHeader("x-ms-delete-snapshots", "include");
	await SendCommandAsync(query.GetText(), 6, "");
}
 /// <summary>
 /// Downloads the file. When no explicit range is set and a resume position exists, it requests an
 /// open-ended range; StartByte 1024 gives "bytes=1024-". FinishTransfer runs even if the request
 /// throws.
 /// </summary>
 public async System.Threading.Tasks.Task DownloadFileAsync(string filePath)  {
	TextBuffer2 query, temp;

	CheckShare();
	ThrowIfEmpty(filePath,"FilePath must be specified when calling this method.", true);
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), filePath, query);
	try {
		ResumeIfNeeded(true);
		if (RangeHeader.Length() == 0 && StartByte > 0) {
			temp = new TextBuffer2();
			temp.Set("bytes=");
			temp.Append(StartByte);
			temp.Append('-');
			AddRequestHeader("x-ms-range", temp.GetText());
		}
		BeginTransfer(true);
		await SendRequestAsync2(query.GetText(), 1, "", false);
	}
	finally {
		FinishTransfer();
	}
	await StartUploadAsync(contentBytes, true);
}
 /// <summary>
 /// Type 0 marks a file for GetPropertiesAsync; the directory variant below passes 1.
 /// </summary>
 public async System.Threading.Tasks.Task GetFilePropertiesAsync(string path)  {
	CheckShare();
	ThrowIfEmpty(path, "FilePath must be specified when calling this method.", true);
	await GetPropertiesAsync(path, 0);
}
 public async System.Threading.Tasks.Task GetDirectoryPropertiesAsync(string path)  {
	CheckShare();
	ThrowIfEmpty(path, "FilePath must be specified when calling this method.", true);
	await GetPropertiesAsync(path, 1);
}
 /// <summary>
 /// Builds a signed URL without sending any request. Permissions and expiry are required unless a
 /// non-empty "si" query parameter exists. A path that normalizes to "/" signs the whole share
 /// (sr=s); any other path signs a single file (sr=f).
 /// </summary>
 public async System.Threading.Tasks.Task<string> CreateSharedAccessSignatureAsync(string path, string permissions, string startTime, string expiryTime)  {
	int h;
	TextBuffer2 url;
	TextBuffer2 url2;
	CheckShare();
	CheckNotEmpty(accountName.GetText(), "The Account property must be set before calling this method.");
	CheckNotEmpty(accessKey.GetText(), "The AccessKey property must be set before calling this method.");
	h = FindHeaderIndex(queryParams, "si");
	// A missing "si" (h < 0) and an empty "si" value are treated the same.
	if (h < 0 || GetLength(((QueryParam)queryParams[h]).GetValue()) == 0) {
		CheckNotEmpty(permissions, "Permissions must be specified when calling this method unless a non-empty \"si\" query parameter is present.");
		CheckNotEmpty(expiryTime, "ExpiryTime must be specified when calling this method unless a non-empty \"si\" query parameter is present.");
	}
	url = new TextBuffer2();
	NormalizePath(path, url);
	if (url.EqualsIgnoreCase("/"))
		url.Clear();
	ExtraBuffer.Clear();
	try {
		url2 = new TextBuffer2();
		AddHeader("sv", "2018-03-28");
		AddHeaderIfValue("sp", permissions);
		AddHeaderIfValue("st", startTime);
		AddHeaderIfValue("se", expiryTime);
		AddHeader("sr", url.Length() > 0 ? "f" : "s");
		url2.Set(shareName.GetText());
		if (url.Length() > 0)
			url2.Append(url.GetText());
		// With true, user query parameters whose names were already added above are skipped, so
		// they are not duplicated in the signed set.
		AddQueryParams(true);
		signer.R(accountName.GetText(), accessKey.GetText());
		// The signed resource is the share name followed by the normalized path; the signature is
		// then added as the "sig" parameter before the final URL is composed into ExtraBuffer.
		signer.J("file", url2.GetText(), AdditionalHeaders, ExtraBuffer);
		AddHeader("sig", ExtraBuffer.GetText());
		BuildUrl(shareName.GetText(), url.GetText(), url2);
		BuildRequestUrl(url2.GetText(), ExtraBuffer);
	}
	finally {
		// Clears the headers collected for signing so they do not leak into the next request.
		ResetRequestState();
	}
	return ExtraBuffer.GetText();
}
 /// <summary>
 /// rangeList is cleared only after the response arrives, so a failed request leaves the previous
 /// list in place. Children are indexed from 1, and each one yields the start and end values for
 /// one ByteRange.
 /// </summary>
 public async System.Threading.Tasks.Task GetRangeListAsync(string filePath)  {
	TextBuffer2 query;
	int n, i;
	ByteRange range;

	CheckShare();
	ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), filePath, query);
	AddHeader("comp", "rangelist");
	await SendCommandAsync(query.GetText(), 1, "");
	SelectPath("/Ranges");
	// Initialize the list before adding items
	// to it.
	rangeList.Clear();
	n = C();
	if (n > 0) {
		i = 1;
		while (!(i > n)) {
			range = new ByteRange();
			U("/Ranges",i,"/Start");
			range.l(GetNodeNumber());
			U("/Ranges",i,"/End");
			range.p(GetNodeNumber());
			rangeList.Add(range);
			i = i + 1;
		}
	}
}
 /// <summary>
 /// Sends two requests to the same URL: a properties request (code 3) whose headers fill the entry
 /// and metadata, then a stats request whose XML supplies usage. Logging stays on across both. The
 /// event is raised only after both succeed.
 /// </summary>
 public async System.Threading.Tasks.Task GetShareStatsAsync()  {
	TextBuffer2 query;
	ShareEntry share;
	CheckShare();
	share = new ShareEntry();
	LogRequestResponse = true;
	try {
		ClearLogs();
		query = new TextBuffer2();
		BuildUrl(shareName.GetText(), "", query);
		AddHeader("restype","share");
		await SendCommandAsync(query.GetText(), 3, "");
		FillShareEntry(shareName.GetText(), share);
		ReadMetadataHeaders();
		AddHeader("restype","share");
		AddHeader("comp","stats");
		await SendCommandAsync(query.GetText(), 1, "");
		SelectPath("/ShareStats/ShareUsage");
		share.T(g());
		// shares is replaced with this single entry, as GetPropertiesAsync does with entries.
		shares.Clear();
		shares.Add(share);
	}
	finally {
		LogRequestResponse = false;
	}
	FireShareList(share.q(),share.C(),share.p(),share.e());
}
 /// <summary>
 /// One page per call. The marker is sent when set, and entries are kept only when AccumulatePages
 /// is on and a marker was continuing. Afterwards the marker holds the response's NextMarker or is
 /// cleared, so callers repeat until GetMarker returns an empty string.
 /// </summary>
 public async System.Threading.Tasks.Task ListDirectoryAsync(string path)  {
	TextBuffer2 file;
	TextBuffer2 query;
	bool hasNext;

	CheckShare();
	file = new TextBuffer2();
	query = new TextBuffer2();
	NormalizePath(path, file);
	BuildUrl(shareName.GetText(), file.GetText(), query);
	AddHeader("restype", "directory");
	AddHeader("comp", "list");
	AddHeaderIfValue("marker", marker.GetText());
	AddHeaderIfValue("prefix", prefix.GetText());
	if (maxResults > 0) AddHeaderInt("maxresults", maxResults);
	await SendCommandAsync(query.GetText(), 1, "");
	if (!AccumulatePages || marker.Length() == 0)
		entries.Clear();
	ParseEntries(shareName.GetText(), file.GetText());
	hasNext = await TryReadPathAsync("/EnumerationResults/NextMarker", marker);
	if (!hasNext) marker.Clear();
}
 /// <summary>
 /// Lists at account level, so there is no share check; BuildUrl("", "") produces the account root
 /// URL. Paging follows the same pattern as ListDirectoryAsync, using nextMarker.
 /// </summary>
 public async System.Threading.Tasks.Task ListSharesAsync()  {
	TextBuffer2 query;
	bool hasNext;

	query = new TextBuffer2();
	BuildUrl("", "", query);
	AddHeader("comp", "list");
	AddHeaderIfValue("marker", nextMarker.GetText());
	AddHeaderIfValue("prefix", prefix.GetText());
	if (maxResults > 0) AddHeaderInt("maxresults", maxResults);
	await SendCommandAsync(query.GetText(), 1, "");
	if (!AccumulatePages || nextMarker.Length() == 0)
		shares.Clear();
	ParseShares();
	hasNext = await TryReadPathAsync("/EnumerationResults/NextMarker", nextMarker);
	if (!hasNext) nextMarker.Clear();
}
 /// <summary>
 /// Passing a null source makes WriteRangeAsync take its data from contentBytes or the upload
 /// source, at writeOffset.
 /// </summary>
 public async System.Threading.Tasks.Task WriteFileAsync(string filePath, long writeOffset)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
	if (writeOffset < 0) throw new ApiException(202, "WriteOffset must be greater than or equal to 0.");
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), filePath, query);
	await WriteRangeAsync(query.GetText(), writeOffset, null);
}
 /// <summary>
 /// Changes the file's size through the properties operation; no content is sent.
 /// </summary>
 public async System.Threading.Tasks.Task ResizeFileAsync(string filePath, long newSize)  {
	TextBuffer2 query;

	CheckShare();
	ThrowIfEmpty(filePath, "FilePath must be specified when calling this method.", true);
	if (newSize < 0) throw new ApiException(202, "NewSize must be greater than or equal to 0.");
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), filePath, query);
	AddHeader("comp", "properties");
	AddRequestHeaderLong("x-ms-content-length", newSize);
	await SendCommandAsync(query.GetText(), 5, "");
}
 public async System.Threading.Tasks.Task SetShareQuotaAsync(int quota)  {
	TextBuffer2 query;

	CheckShare();
	// A quota of 0 or below is rejected here, unlike CreateShareAsync, where 0 only means "send no
	// quota".
	if (quota < 1) throw new ApiException(202, "Quota must be greater than or equal to 1.");
	query = new TextBuffer2();
	BuildUrl(shareName.GetText(), "", query);
	AddHeader("restype", "share");
	AddHeader("comp", "properties");
	AddRequestHeaderInt("x-ms-share-quota", quota);
	await SendCommandAsync(query.GetText(), 5, "");
}
 /// <summary>
 /// Type 0 is a file, 1 a directory and 2 the share. A path is required for 0 and 1 (error 604) and
 /// ignored for 2. Metadata headers are always sent here, whatever the sendMetadata flags say.
 /// </summary>
 public async System.Threading.Tasks.Task SetResourceMetadataAsync(string tag, int type)  {
	TextBuffer2 address, query;

	CheckShare();
	if (type < 0 || type > 2) throw new ApiException(202, "ResourceType must be 0, 1, or 2.");
	if (type < 2 && (((object)tag == null || GetLength(tag) == 0))) {
		query = new TextBuffer2();
		query.Format("Path must be specified when calling this method with a ResourceType of %d.", type);
		throw new ApiException(604, query.GetText());
	}
	address = new TextBuffer2();
	BuildUrl(shareName.GetText(), type < 2 ? tag : "", address);
	AddMetadataHeaders();
	AddHeader("comp", "metadata");
	if (type == 1)
		AddHeader("restype", "directory");
	else if (type == 2)
		AddHeader("restype", "share");
	await SendCommandAsync(address.GetText(), 5, "");
}
 /// <summary>
 /// Uploads the current content to the normalized filePath through UploadFileAsync and returns that
 /// normalized path.
 /// </summary>
 public async System.Threading.Tasks.Task<string> RenameFileAsync(string filePath)  {
	TextBuffer2 address;

	CheckShare();
	ThrowIfEmpty(filePath,"NewFilePath must be specified when calling this method.", true);
	address = new TextBuffer2();
	NormalizePath(filePath, address);
	await UploadFileAsync(address.GetText());
	ExtraBuffer.CopyFrom(address);
	return ExtraBuffer.GetText();
}
 /// <summary>
 /// Adds the x-ms-meta- prefix unless the name already has it: "color" becomes "x-ms-meta-color",
 /// while "x-ms-meta-color" is kept as is.
 /// </summary>
 private void AddMetadataHeaders()  {
	HeaderEntry item;
	TextBuffer2 name = new TextBuffer2();
	for (int i = 0; i < metadata.Count; i++) {
		item = (HeaderEntry)metadata[i];
		name.Set(item.GetName());
		if (!name.StartsWith("x-ms-meta-")) {
			name.Set("x-ms-meta-");
			name.Append(item.GetName());
		}
		AddRequestHeader(name.GetText(), item.GetValue());
	}
}
 private void BuildUrl(string share, string path, TextBuffer2 url)  {
	url.Set(useHttps ? "https://" : "http://");
	url.Append(accountName.GetText());
	url.Append(".file");
	url.Append(endpointSuffix.GetText());
	url.Append('/');
	if (base.GetLength(share) > 0) {
		url.Append(share);
		if (base.GetLength(path) > 0) {
			if (l("/", path, 1) != 0) {
				url.Append('/');
			}
			SharedKeySigner.C(path, url);
			if (url.EndsWith("/")) {
				url.KeepRange(0, url.Length() - 1);
			}
		}
	}
	AppendSharedAccessSignature(url);
}
 /// <summary>
 /// Removes one trailing slash only when the result is longer than one character, so a lone "/"
 /// survives; CreateSharedAccessSignatureAsync relies on that to detect the share root.
 /// </summary>
 private void NormalizePath(string path, TextBuffer2 result)  {
	result.Clear();
	if (l("/", path, 1) != 0) {
		result.Append('/');
	}
	result.Append(path);
	if (result.Length() > 1 && result.EndsWith("/")) {
		result.KeepRange(0, result.Length() - 1);
	}
}
 /// <summary>
 /// Code 3 reads headers only. The metadata list is replaced with the response metadata, copy
 /// status is read for files only, and entries is replaced with the single resulting entry.
 /// </summary>
 private async System.Threading.Tasks.Task GetPropertiesAsync(string path, int type)  {
	TextBuffer2 query;
	FileEntry entry;

	query = new TextBuffer2();
	NormalizePath(path, ExtraBuffer);
	BuildUrl(shareName.GetText(), ExtraBuffer.GetText(), query);
	if (type == 1)
		AddHeader("restype", "directory");
	entry = new FileEntry();
	await SendCommandAsync(query.GetText(), 3, "");
	FillFileEntry(shareName.GetText(), ExtraBuffer.GetText(), type, entry);
	ReadMetadataHeaders();
	if (type == 0)
		ReadCopyStatus();
	entries.Clear();
	entries.Add(entry);
	FireResourceList(entry.W(), entry.l(), entry.M(), entry.S(), entry.x(), entry.Y(), entry.b());
}
 private void ReadCopyStatus()  {
	copyId.Set(GetHeaderValue("x-ms-copy-id"));
	copyProgress.Set(GetHeaderValue("x-ms-copy-progress"));
	copyStatus.Set(GetHeaderValue("x-ms-copy-status"));
	copyStatusDescription.Set(GetHeaderValue("x-ms-copy-status-description"));
}
 /// <summary>
 /// Overwrites any metadata the caller had queued. The first 10 characters, the length of
 /// "x-ms-meta-", are stripped, and headers without that prefix are ignored.
 /// </summary>
 private void ReadMetadataHeaders()  {
	metadata.Clear();
	TextBuffer2 name = new TextBuffer2();
	ObjectList2 headers = tw();
	for (int i = 0; i < headers.Count; i++) {
		MetadataEntry header = (MetadataEntry)headers[i];
		name.Set(header.J());
		if (name.StartsWith("x-ms-meta-")) {
			name.RemoveStart(10);
			AddMetadataEntry(name.GetText(), header.p());
		}
	}
}
 /// <summary>
 /// The name is the text after the last '/': "/dir/a.txt" gives "a.txt", and with no slash
 /// LastIndexOf gives -1, so nothing is removed. A missing Content-Length gives length 0.
 /// </summary>
 private void FillFileEntry(string share, string path, int type, FileEntry entry)  {
	TextBuffer2 value = new TextBuffer2();
	entry.U(GetHeaderValue("Content-MD5"));
	entry.Y(GetHeaderValue("Content-Type"));
	entry.M(GetHeaderValue("ETag"));
	entry.b(GetHeaderValue("Last-Modified"));
	value.Set(path);
	value.RemoveStart(value.LastIndexOf('/') + 1);
	entry.I(value.GetText());
	entry.x(path);
	entry.S(share);
	value.Set(GetHeaderValue("Content-Length"));
	entry.g(value.Length() > 0 ? value.ToLong() : 0L);
	entry.e(type);
}
 /// <summary>
 /// Type is 0 (file) when CompareNames matches "File", otherwise 1 (directory), matching the codes
 /// used by GetPropertiesAsync. The path joins directory and name with one slash: "/docs" and
 /// "a.txt" give "/docs/a.txt", and "/" gives "/a.txt". Only files get a length.
 /// </summary>
 private void ParseEntries(string share, string directory)  {
	base.SelectPath("/EnumerationResults/Entries");
	int count = C();
	int type;
	TextBuffer2 path = new TextBuffer2();
	for (int i = 1; !(i > count); i++) {
		SelectChild("/EnumerationResults/Entries", i);
		type = CompareNames("File", q()) == 0 ? 0 : 1;
		path.Set(directory);
		if (!path.EndsWith("/")) path.Append('/');
		U("/EnumerationResults/Entries", i, "/Name");
		path.Append(GetNodeText());
		FileEntry entry = new FileEntry();
		entry.I(GetNodeText());
		entry.x(path.GetText());
		entry.S(share);
		entry.e(type);
		if (type == 0) {
			U("/EnumerationResults/Entries", i, "/Properties/Content-Length");
			entry.g(GetNodeNumber());
		}
		entries.Add(entry);
		FireResourceList(entry.W(), entry.l(), entry.M(), entry.S(), entry.x(), entry.Y(), entry.b());
	}
}
 /// <summary>
 /// The quota header text is converted with ToLong.
 /// </summary>
 private void FillShareEntry(string share, ShareEntry entry)  {
	TextBuffer2 value = new TextBuffer2();
	entry.C(GetHeaderValue("ETag"));
	entry.l(GetHeaderValue("Last-Modified"));
	entry.v(share);
	value.Set(GetHeaderValue("x-ms-share-quota"));
	entry.I(value.ToLong());
}
 /// <summary>
 /// Appends to shares; the caller decides whether to clear it first. An event is raised for each
 /// share as it is parsed.
 /// </summary>
 private void ParseShares()  {
	base.SelectPath("/EnumerationResults/Shares");
	int count = C();
	for (int i = 1; !(i > count); i++) {
		ShareEntry share = new ShareEntry();
		U("/EnumerationResults/Shares", i, "/Properties/Etag");
		share.C(GetNodeText());
		U("/EnumerationResults/Shares", i, "/Properties/Last-Modified");
		share.l(GetNodeText());
		U("/EnumerationResults/Shares", i, "/Name");
		share.v(GetNodeText());
		U("/EnumerationResults/Shares", i, "/Properties/Quota");
		share.I(g());
		shares.Add(share);
		FireShareList(share.q(), share.C(), share.p(), share.e());
	}
}
 /// <summary>
 /// The range is inclusive: last = offset + count - 1, or offset itself when count is 0. Offset 100
 /// and count 50 give "bytes=100-149". Progress is scoped to count bytes and always ended.
 /// </summary>
 private async System.Threading.Tasks.Task WriteRangeAsync(string url, long offset, ByteBuffer2 source)  {
	TextBuffer2 headerValue;
	long count, last;
	bool gzip, update;

	headerValue = new TextBuffer2();
	count = source != null ? source.GetLength() : GetUploadSize(contentBytes);
	last = count;
	if (last > 0) --last;
	last += offset;
	AddHeader("comp","range");
	AddRequestHeader("x-ms-write","update");
	headerValue.Set("bytes=");
	headerValue.Append(offset);
	headerValue.Append('-');
	headerValue.Append(last);
	AddRequestHeader("x-ms-range",headerValue.GetText());
	try {
		BeginNestedProgress(count);
		// With no explicit source, the content is sent through SendChunkAsync when
		// CanSkipUploadAsync returns true; otherwise the length is handed to the signer and the
		// body goes through SendCommandAsync.
		if (source == null) {
			update = await CanSkipUploadAsync("");
			gzip = update;
			if (gzip) {
				await SendChunkAsync(url,5,contentBytes.GetBytes(),contentBytes.GetLength(),false);
			}
			else {
				signer.n(count);
				await SendCommandAsync(url, 5, "");
			}
		}
		else {
			await SendChunkAsync(url,5,source.GetBytes(),source.GetLength(),false);
		}
	}
	finally {
		EndProgress();
	}
}
 /// <summary>
 /// When there is content or an upload stream and encryption is configured, the data is first
 /// written to a temporary file, whose size replaces contentLength. The file is created only when
 /// StartByte is 0, so a resumed upload writes into the existing file. The temporary file is
 /// deleted in the finally block.
 /// </summary>
 private async System.Threading.Tasks.Task UploadFileAsync(string url)  {
	TextBuffer2 headerValue;
	bool sharedKey;
	long contentLength;

	ValidateLocalFileReadable();
	headerValue = new TextBuffer2();
	sharedKey = false;
	contentLength = GetUploadSize(contentBytes);
	if ((contentLength > 0 || UploadStream != null) && IsEncryptionConfigured()) {
		GenerateTempPath(headerValue);
		await ProcessFileAsync(headerValue.GetText(), true, contentBytes, UploadStream);
		sharedKey = true;
		contentLength = GetFileSize(headerValue.GetText());
	}
	try {
		LogRequestResponse = true;
		ClearLogs();
		if (StartByte == 0)
			await CreateFileAsync(url, contentLength);
		// uploadUrl must be set before TransferFileAsync, because each fragment is sent to it
		// through SendFragmentAsync.
		BuildUrl(shareName.GetText(), url, uploadUrl);
		await TransferFileAsync(contentLength, contentBytes, headerValue.GetText());
	}
	finally {
		LogRequestResponse = false;
		if (sharedKey) DeleteFileQuietly(headerValue.GetText());
		ResetRequestState();
	}
}
 private void CheckShare()  {
	if (shareName.Length() == 0) throw new ApiException(604, "Share must be set before calling this method.");
}
 /// <summary>
 /// Writes at the running StartByte instead of the offset argument, then advances it, so 4 MiB
 /// fragments land at 0, 4194304 and so on.
 /// </summary>
 protected internal override async System.Threading.Tasks.Task SendFragmentAsync(ByteBuffer2 small, long offset)  {
	await WriteRangeAsync(uploadUrl.GetText(), StartByte, small);
	StartByte += small.GetLength();
}
 /// <summary>
 /// The steps run in order: query parameters, request URL, default headers, body length, signing,
 /// header text, target, body, send. Signing must follow AddDefaultHeaders because the signature
 /// covers those headers.
 /// </summary>
 protected internal override async System.Threading.Tasks.Task SendChunkAsync(string url, int dimension, byte[] buffer, int bytes, bool position)  {
	TextBuffer2 u;
	// If caller didn't specify the number of bytes to
	// transmit, default to the entire buffer.
	if (bytes < 0) bytes = buffer.Length;
	try {
		u = new TextBuffer2();
		AddQueryParams(false);
		BuildRequestUrl(url, u);
		AddDefaultHeaders();
		if (bytes > 0)
			signer.n(bytes);
		SignRequest(dimension, u.GetText());
		ApplyRequestHeaders();
		base.SetTargetUrl(u.GetText());
		x(buffer,0,bytes);
		await SendWithRetryAsync(dimension, position);
	}
	finally {
		// Logs are kept when a multi-step operation has turned on LogRequestResponse; request
		// state is reset whether or not the send succeeded.
		if (!LogRequestResponse) ClearLogs();
		LogTransfer();
		ResetRequestState();
	}
}
 /// <summary>
 /// Drops everything up to and including any '?' in the signature, then joins with '?' or '&amp;'
 /// depending on the URL: "?sv=x" appended to "…/docs" gives "…/docs?sv=x".
 /// </summary>
 private void AppendSharedAccessSignature(TextBuffer2 url)  {
	if (GetLength(GetSharedAccessSignature()) > 0) {
		TextBuffer2 copy = new TextBuffer2();
		copy.Set(GetSharedAccessSignature());
		int pos = copy.IndexOf('?');
		
		if (pos > -1) {
			copy.RemoveStart(pos + 1);
		}
		
		pos = url.IndexOf('?');
		
		if (pos == -1) {
			url.Append("?");
		}
		else {
			url.Append("&");
		}
		
		url.Append(copy.GetText());
	}
}
 /// <summary>
 /// When exclude is true, names already present among the request's query headers are skipped.
 /// </summary>
 private void AddQueryParams(bool exclude)  {
	int i;
	QueryParam entry;
	i = 0;
	while (i < queryParams.Count) {
		entry = (QueryParam)queryParams[i];
		if (exclude && ContainsHeader(AdditionalHeaders, entry.GetName())) {
			i = i + 1;
			continue;
		}
		AddHeader(entry.GetName(), entry.GetValue());
		i = i + 1;
	}
}
 /// <summary>
 /// Splits any query already in the URL into headers, adds the user query parameters, and rebuilds
 /// the query from AdditionalHeaders with every name and value URL-encoded. "…/docs?a=1%202&amp;b"
 /// gives a with value "1 2" and b with an empty value; a pair starting with '=' is dropped.
 /// </summary>
 private void BuildRequestUrl(string tag, TextBuffer2 url)  {
	TextBuffer2 builder;
	int p;
	int i;
	QueryParam entry;
	int i2;
	StringList2 collection;
	int i3;
	TextBuffer2 pair;
	TextBuffer2 tempMetaData;

	builder = url;
	builder.Set(tag);
	builder.Trim();
	for (i = 0; i < queryParams.Count; i++) {
		entry = (QueryParam)queryParams[i];
		AddHeader(entry.GetName(), entry.GetValue());
	}
	p = builder.IndexOf('?');
	if (p > -1) {
		collection = new StringList2();
		ParseValues(builder.SubstringFrom(p + 1), "&", collection);
		builder.KeepRange(0, p);
		pair = new TextBuffer2();
		tempMetaData = new TextBuffer2();
		i2 = 0;
		while (i2 < collection.Count()) {
			pair.Set(collection.Get(i2));
			i3 = pair.IndexOf('=');
			if (i3 < 0 || i3 >= pair.Length() - 1) {
				tempMetaData.Clear();
				AddHeader(pair.GetText(), tempMetaData.GetText());
			} else if (i3 > 0) {
				tempMetaData.Set(pair.SubstringFrom(i3 + 1));
				tempMetaData.UrlDecode();
				pair.KeepRange(0, i3);
				AddHeader(pair.GetText(), tempMetaData.GetText());
			}
			i2 = i2 + 1;
		}
	}
	for (i3 = 0; (i3) < (AdditionalHeaders.Count); i3++) {
		entry = (QueryParam)AdditionalHeaders[i3];
		builder.Append(i3 > 0 ? '&' : '?');
		builder.AppendUrlEncoded(entry.GetName());
		builder.Append('=');
		builder.AppendUrlEncoded(entry.GetValue());
	}
}
 /// <summary>
 /// Always adds the version header, then parses rawHeaders: text with a colon starts a new header,
 /// trimmed after the colon. Text without a colon is appended, after a space, to the last header
 /// created, or dropped when there is none yet.
 /// </summary>
 private void AddDefaultHeaders()  {
	TextBuffer2 h;
	HeaderParser2 reader;
	Header pair = null;
	h = new TextBuffer2();
	AddRequestHeader("x-ms-version","2018-03-28");
	reader = new HeaderParser2();
	reader.C(rawHeaders.GetText(), "\r\n");
	reader.M(true);
	while (reader.o()) {
		h.Set(reader.e());
		int p = h.IndexOf(':');
		if (!(p < 0)) {
			pair = new Header();
			pair.SetFromLine(h.GetText(),p);
			h.RemoveStart(p+1);
			h.Trim();
			pair.SetValue(h.GetText());
			ico.Add(pair);
		}
		else
			if (pair != null) {
				h.Trim();
				pair.AppendValue(" ");
				pair.AppendValue(h.GetText());
			}
	}
}
 /// <summary>
 /// The authorization value covers the HTTP method, the URL, the query headers and the request
 /// headers in ico, so ico must be complete before this runs.
 /// </summary>
 private void SignRequest(int type, string path)  {
	TextBuffer2 method;
	TextBuffer2 sign;
	method = new TextBuffer2();
	sign = new TextBuffer2();
	WriteHttpMethod(type, method);
	signer.R(accountName.GetText(),accessKey.GetText());
	signer.W(method.GetText(), path, AdditionalHeaders, ico, sign);
	SetAuthorizationValue(sign.GetText());
}
 /// <summary>
 /// Serializes the headers in ico as "Name: value" lines, each ended by CRLF.
 /// </summary>
 private void ApplyRequestHeaders()  {
	TextBuffer2 headers;
	QueryParam entry;
	int i;
	headers = new TextBuffer2();
	for (i = 0; (i) < (ico.Count); i++) {
		entry = (QueryParam)ico[i];
		headers.Append(entry.GetName());
		headers.Append(": ");
		headers.Append(entry.GetValue());
		headers.Append("\r\n");
	}
	base.SetOtherHeaders(headers.GetText());
}
 /// <summary>
 /// Also clears authorization, content type, other headers and last request text on the base class.
 /// </summary>
 protected internal override void ResetRequestState()  {
	base.ResetRequestState();
	base.SetAuthorizationValue("");
	base.SetRequestContentType("");
	base.SetOtherHeaders("");
	base.SetLastRequestText("");
}
 /// <summary>
 /// Does nothing without an x-ms-error-code header. Errors while reading the status line are
 /// swallowed. It throws 603 when the text mentions AuthenticationFailed and 600 otherwise.
 /// </summary>
 protected internal override void OnRetryRequired()  {
	TextBuffer2 error;
	string value;

	value = GetHeaderValue("x-ms-error-code");
	if (!(base.GetLength(value) > 0)) return;
	error = new TextBuffer2();
	try {
		error.Format("Server Error [%s]: ", value);
		error.Append(LO(ReadStatusLine()));
	}
	catch (Exception) {
	}
	if (error.Length() == 0) return;
	if (error.Contains("AuthenticationFailed")) {
		throw new ApiException(603,error.GetText());
	}
	throw new ApiException(600,error.GetText());
}
 /// <summary>
 /// Always throws. It tries to read the message as an XML error body and composes "Server Error
 /// [code]: message (Reason: …) (HeaderName: …)" from whichever parts are present. On any parsing
 /// failure the raw message is appended to the text built so far.
 /// </summary>
 protected internal override async System.Threading.Tasks.Task ReportErrorAsync(TextBuffer2 message)  {
	TextBuffer2 small;

	small = new TextBuffer2();
	r();
	try {
		iev.p(message.GetText());
		await iev.b();
		SelectPath("/Error/Code");
		small.Format("Server Error [%s]", GetNodeText());
		if (await T("/Error/Message")) {
			small.Append(": ");
			small.Append(GetNodeText());
		}
		if (await T("/Error/Reason")) {
			small.Append(" (Reason: ");
			small.Append(GetNodeText());
			small.Append(')');
		}
		if (await T("/Error/HeaderName")) {
			small.Append(" (HeaderName: ");
			small.Append(GetNodeText());
			small.Append(')');
		}
	}
	catch (Exception) {
		small.Append(message.GetText());
	}
	if (small.Contains("AuthenticationFailed")) {
		throw new ApiException(603,small.GetText());
	}
	throw new ApiException(600,small.GetText());
}
 /// <summary>
 /// The event forwarders do nothing when the parent does not implement IFileEvents.
 /// </summary>
 public void FireResourceList(string name,string lastModified,string size,int type,string eTag,long length,string copyStatus)  {
	if (eventSink != null)
		eventSink.FireResourceList(name,lastModified,size,type,eTag,length,copyStatus);
}
 public void FireShareList(string name,string lastModified,string eTag,int quota)  {
	if (eventSink != null)
		eventSink.FireShareList(name,lastModified,eTag,quota);
}
 public override void FireFragmentComplete(int firstFragment,int lastFragment,bool[] completedFragments)  {
	if (eventSink != null)
		eventSink.FireFragmentComplete(firstFragment,lastFragment,completedFragments);
}
 } // FileShareService
} // CloudStorage
