/*
 * Builds, signs and sends requests to the Amazon Glacier REST API, and turns the JSON or XML
 * replies into lists of vaults, jobs, multipart uploads and parts. Each public operation method
 * stores its inputs in shared buffers, sets an integer operation code and calls Execute. Execute
 * uses that same code to clear stale results, build the URL, headers and body, sign through
 * RequestSigner with service name "glacier", send through the base class and pick the response
 * parser. Tree hashes are SHA-256 digests of 1 MiB chunks combined in pairs. Multipart uploads
 * carry part hashes and total size across calls, and listing operations keep a marker so later
 * calls can page and optionally append.
 */
using System;

namespace CloudStorage {
	#region Inner classes

	/// <summary>
	/// Holds all request inputs and parsed results as instance state, so one instance runs one
	/// operation at a time and each call overwrites what the last one left behind.
	/// </summary>
	internal sealed class GlacierRequest : GlacierRequestBase {
		/// <summary>
		/// 1 sends completed=true, 2 sends completed=false, and any other value leaves the filter
		/// off (see GetCompletionFilterText).
		/// </summary>
		private int jobCompletionFilter;
		/// <summary>
		/// 1, 2 and 3 map to the InProgress, Succeeded and Failed status filters in
		/// GetStatusFilterText; anything else adds no filter.
		/// </summary>
		private int jobStatusFilter;
		/// <summary>
		/// Operation code set by each public method; GetHttpMethod, BuildUrl, BuildHeaders,
		/// BuildBody, ClearResults and Execute all switch on it, so a new operation needs a case in
		/// each of them.
		/// </summary>
		private int operation;
		private int jobType;
		private int partNumber;
		/// <summary>
		/// The four list limits start at 1000, and BuildUrl only sends a limit parameter when the
		/// value is between 1 and 999.
		/// </summary>
		private int maxVaultResults;
		private int maxJobResults;
		private int maxPartResults;
		private int maxUploadResults;
		private int inventoryFormat;
		/// <summary>
		/// Part size in MiB, not bytes: BuildHeaders and BuildBody multiply it by 1024*1024, and
		/// ParsePartList divides the server's byte value back down.
		/// </summary>
		private int partSize;
		/// <summary>
		/// Running total of bytes across uploaded parts; operation 15 sends it as
		/// x-amz-archive-size.
		/// </summary>
		private long archiveSize;
		private bool useTls;
		private ObjectList jobs = new ObjectList();
		private ObjectList multipartUploads = new ObjectList();
		private ObjectList parts = new ObjectList();
		private ObjectList vaults = new ObjectList();
		private RequestSigner signer;
		private MarkupReader xmlReader;
		private JsonResponseReader jsonReader;
		/// <summary>
		/// Set by SendRequest from the response Content-Type; ReadValue and CountItems use it to
		/// choose between the JSON reader and the XML reader.
		/// </summary>
		private bool isJsonResponse;
		private NotificationConfig2 notificationConfig = new NotificationConfig2();
		private TextBuffer requestId = new TextBuffer();
		/// <summary>
		/// Shared between uploads and downloads: ReadUploadData uses it as the in-memory body when
		/// no stream or file is set, and GetJobOutput and Execute write binary job output into it.
		/// </summary>
		private ByteBuffer dataBuffer = new ByteBuffer();
		private TextBuffer outputText = new TextBuffer();
		/// <summary>
		/// Paging markers read from each list response; an empty marker means the last page was
		/// reached, and ClearResults uses a non-empty one to decide whether to keep earlier pages.
		/// </summary>
		private TextBuffer vaultMarker = new TextBuffer();
		private TextBuffer jobMarker = new TextBuffer();
		private TextBuffer partMarker = new TextBuffer();
		private TextBuffer uploadMarker = new TextBuffer();
		private TextBuffer archiveId = new TextBuffer();
		private TextBuffer jobSnsTopic = new TextBuffer();
		private TextBuffer vaultName = new TextBuffer();
		private TextBuffer archiveDescription = new TextBuffer();
		private TextBuffer treeHash = new TextBuffer();
		private TextBuffer uploadId = new TextBuffer();
		private TextBuffer jobId = new TextBuffer();
		private TextBuffer retrievalByteRange = new TextBuffer();
		private TextBuffer outputByteRange = new TextBuffer();
		private TextBuffer jobDescription = new TextBuffer();
		/// <summary>
		/// Hex SHA-256 of the current request body, computed in BuildBody and passed to the signer.
		/// </summary>
		private TextBuffer payloadHash = new TextBuffer();
		private TextBuffer locationUri = new TextBuffer();
		/// <summary>
		/// Raw 32-byte tree hashes of the parts, in upload order, that ComputeArchiveTreeHash
		/// combines into the whole-archive hash.
		/// </summary>
		private StringList partHashes = new StringList();
		private TextBuffer url = new TextBuffer();
		private TextBuffer otherHeaders = new TextBuffer();
		private TextBuffer region = new TextBuffer();
		private TextBuffer accessKeyId = new TextBuffer();
		private TextBuffer secretAccessKey = new TextBuffer();

		/// <summary>
		/// Set only when the owner implements GlacierEventSink; while it is null, the Fire methods
		/// do nothing.
		/// </summary>
		private GlacierEventSink eventSink = null;

		/// <summary>
		/// Readers and signer must exist before Initialize runs, since Initialize calls ResetSigner
		/// and the readers are reset on every send.
		/// </summary>
		public GlacierRequest(object owner, object context) : base(owner, context) {
			if (owner is GlacierEventSink) eventSink = (GlacierEventSink) owner;
			signer = new RequestSigner(context);
			xmlReader = new MarkupReader(null,this);
			jsonReader = new JsonResponseReader(null,this);
			Initialize();
		}

		private void Initialize() {
			this.jobStatusFilter =0;
			this.jobCompletionFilter =0;
			this.operation =0;
			this.jobType =0;
			partNumber = 0;
			maxVaultResults = 1000;
			maxJobResults = 1000;
			maxPartResults = 1000;
			maxUploadResults = 1000;
			inventoryFormat = 0;
			partSize = 1;
			archiveSize = 0L;
			useTls = true;
			this.isJsonResponse =false;
			jobs.Clear();
			multipartUploads.Clear();
			parts.Clear();
			vaults.Clear();
			notificationConfig.Reset();
			requestId.Clear();
			dataBuffer.Clear();
			outputText.Clear();
			vaultMarker.Clear();
			jobMarker.Clear();
			partMarker.Clear();
			uploadMarker.Clear();
			archiveId.Clear();
			jobSnsTopic.Clear();
			vaultName.Clear();
			archiveDescription.Clear();
			treeHash.Clear();
			uploadId.Clear();
			jobId.Clear();
			retrievalByteRange.Clear();
			outputByteRange.Clear();
			jobDescription.Clear();
			locationUri.Clear();
			otherHeaders.Clear();
			accessKeyId.Clear();
			this.secretAccessKey.Clear();
			this.SetRegionName("us-east-1");
			this.SetBufferSize(64000);
			this.SetFollowRedirects(1);
			// Re-registers the credentials, which are now empty; SignRequest calls ResetSigner
			// again before every request, so keys set later are still used.
			ResetSigner();
		}


		public string GetAccessKeyId() {
			return accessKeyId.GetText();
		}

		/// <summary>
		/// Leading and trailing whitespace is trimmed, so a key pasted with a trailing newline
		/// still signs correctly.
		/// </summary>
		public void SetAccessKeyId(string value) {
			accessKeyId.SetText(value);
			accessKeyId.Trim();
		}

		public byte[] GetRequestBody() {
			return dataBuffer.ToArray();
		}

		public void SetRequestBody(byte[] value) {
			dataBuffer.SetData(value);
		}
		public string GetUrl() {
			return url.GetText();
		}

		public void SetEndpointUrl(string value) {
			url.SetText(value);
			url.TrimSpaces();
			if (url.EndsWith("/")) {
				url.KeepRange(0,url.GetLength()-1);
			}
		}

		/// <summary>
		/// Only holds data for text job output; binary output goes to dataBuffer instead.
		/// </summary>
		public byte[] GetOutputData() {
			return ByteArrayHelper.ToBytes(outputText.GetText());
		}

		public ObjectList GetJobs() {
			return jobs;
		}

		public string GetJobMarker() {
			return jobMarker.GetText();
		}

		public void SetJobMarker(string value) {
			jobMarker.SetText(value);
		}

		public string GetMultipartMarker() {
			return uploadMarker.GetText();
		}

		public void SetMultipartMarker(string value) {
			uploadMarker.SetText(value);
		}

		public ObjectList GetMultipartUploads() {
			return multipartUploads;
		}

		public NotificationConfig2 GetNotificationConfig() {
			return notificationConfig;
		}

		public void SetNotificationConfig(NotificationConfig2 value) {
			notificationConfig =value;
		}

		public new string GetOtherHeaders() {
			return otherHeaders.GetText();
		}

		public void SetVaultMarker(string value) {
			otherHeaders.SetText(value);
		}

		public string GetMultipartUploadMarker() {
			return partMarker.GetText();
		}

		public void SetMultipartUploadMarker(string value) {
			partMarker.SetText(value);
		}

		public ObjectList GetParts() {
			return parts;
		}

		public string GetRegionName() {
			return this.region.GetText();
		}

		/// <summary>
		/// Lowercases the name, maps empty to us-east-1 and the short form "eu" to eu-west-1, then
		/// rebuilds the endpoint. This replaces any URL set earlier through SetEndpointUrl, so a
		/// custom URL has to be set after the region.
		/// </summary>
		public void SetRegionName(string value) {
			this.region.SetText(value);
			this.region.ToLower();
			if (this.region.GetLength() ==0) {
				this.region.SetText("us-east-1");
			} else if (this.region.EqualsText("eu")) {
				this.region.SetText("eu-west-1");
			}
			this.UpdateEndpoint();
		}

		public string GetSecretAccessKey() {
			return this.secretAccessKey.GetText();
		}

		public void SetSecretAccessKey(string value) {
			this.secretAccessKey.SetText(value);
			this.secretAccessKey.Trim();
		}

		public bool GetUseTls() {
			return useTls;
		}

		/// <summary>
		/// Also rebuilds the endpoint from the region, so it overwrites a custom URL just as
		/// SetRegionName does.
		/// </summary>
		public void SetUseTls(bool value) {
			useTls =value;
			this.UpdateEndpoint();
		}

		public ObjectList GetVaultList() {
			return vaults;
		}

		public string GetRetrievalMarker() {
			return vaultMarker.GetText();
		}

		public void SetRetrievalMarker(string value) {
			vaultMarker.SetText(value);
		}


		 /// <summary>
		 /// The base state is reset first, then this class's defaults are applied on top of it.
		 /// </summary>
		 public override void Reset() {
			base.Reset();
			Initialize();
		}


		/// <summary>
		/// Handles named configuration settings. A setting that is a get returns the current value
		/// as text; any other setting stores the value and returns an empty string. Unknown names
		/// fall through to the base class.
		/// </summary>
		protected internal override string GetHeaderValue(ConfigLine setting) {
			if (setting.IsName("RequestId") && setting.IsGet()) {
				return requestId.GetText();
			} else if (setting.IsName("LocationURI") && setting.IsGet()) {
				return locationUri.GetText();
			} else if (setting.IsName("IsVaultPaged") && setting.IsGet()) {
				// The four paging flags report whether a marker came back from the last list call,
				// meaning another page can be requested.
				return this.HasVaultMarker() ? "True":"False";
			} else if (setting.IsName("IsJobPaged") && setting.IsGet()) {
				return this.HasJobMarker() ? "True":"False";
			} else if (setting.IsName("IsPartPaged") && setting.IsGet()) {
				return this.HasMultipartUploadMarker() ? "True":"False";
			} else if (setting.IsName("IsMultipartUploadPaged") && setting.IsGet()) {
				return this.HasMultipartMarker() ? "True":"False";
			} else if (setting.IsName("MaxListVaultResults")) {
				if (setting.IsGet()) return this.maxVaultResults +"";
				else {
					this.maxVaultResults =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("MaxListJobResults")) {
				if (setting.IsGet()) return this.maxJobResults +"";
				else {
					this.maxJobResults =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("MaxListPartResults")) {
				if (setting.IsGet()) return this.maxPartResults +"";
				else {
					this.maxPartResults =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("MaxListMultipartUploadResults")) {
				if (setting.IsGet()) return this.maxUploadResults +"";
				else {
					this.maxUploadResults =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("JobRetrievalByteRange")) {
				if (setting.IsGet()) return retrievalByteRange.GetText();
				else {
					retrievalByteRange.SetText(setting.GetValue());
					return "";
				}
			} else if (setting.IsName("JobOutputByteRange")) {
				if (setting.IsGet()) return outputByteRange.GetText();
				else {
					outputByteRange.SetText(setting.GetValue());
					return "";
				}
			} else if (setting.IsName("JobDescription")) {
				if (setting.IsGet()) return jobDescription.GetText();
				else {
					jobDescription.SetText(setting.GetValue());
					return "";
				}
			} else if (setting.IsName("JobInventoryFormat")) {
				if (setting.IsGet()) return inventoryFormat +"";
				else {
					inventoryFormat =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("PartSize")) {
				if (setting.IsGet()) return this.partSize +"";
				else {
					this.partSize =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("JobCompletionFilter")) {
				if (setting.IsGet()) return jobCompletionFilter +"";
				else {
					jobCompletionFilter =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("JobStatusFilter")) {
				if (setting.IsGet()) return this.jobStatusFilter +"";
				else {
					this.jobStatusFilter =setting.GetIntValue();
					return "";
				}
			} else if (setting.IsName("URL")) {
				if (setting.IsGet()) return this.GetUrl();
				else {
					this.SetEndpointUrl(setting.GetValue());
					return "";
				}
			} else if (setting.IsName("RawRequest") || setting.IsName("FullRequest")) {
				// The raw request is only available when TransferredRequest is on; otherwise error
				// 602 is raised for both get and set.
				if (!this.GetTransferredRequest()) throw new ServiceException( 602,"You must set TransferredRequest to On first.");
				if (setting.IsGet()) return ByteArrayHelper.ToRawString(this.transferredRequestHeaders) + ByteArrayHelper.ToRawString(this.transferredRequestBody.GetData());
				else return "";
			} else if (setting.IsName("RawResponse") || setting.IsName("FullResponse")) {
				// Builds the raw response from the status line, the header block and the body
				// text, each separated by CRLF.
				if (setting.IsGet()) return this.GetStatusLine() + "\r\n" + this.GetResponseHeaders() + "\r\n" + ByteArrayHelper.ToText(this.GetResponseBody());
				else return "";
			} else if (setting.IsName("LastCanonicalRequest") && setting.IsGet()) {
				return signer.GetCanonicalRequest();
			} else if (setting.IsName("LastStringToSign") && setting.IsGet()) {
				return signer.GetStringToSign();
			} else return base.GetHeaderValue(setting);
		}

		/// <summary>
		/// Like the other operation methods below, it stores the operation code and inputs first
		/// and validates the vault name before Execute, so an invalid name raises error 202 before
		/// anything is sent.
		/// </summary>
		public void InitiateVaultCreate(string vault, string upload) {
			this.operation =16;
			this.vaultName.SetText(vault);
			uploadId.SetText(upload);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public string InitiateArchiveDownload(string vault, string upload) {
			string result ="";
			this.operation =15;
			this.vaultName.SetText(vault);
			uploadId.SetText(upload);
			this.ValidateVaultName(vault);
			// Must run before Execute, because BuildHeaders for operation 15 reads archiveSize and
			// partHashes to send the size and the combined tree hash.
			this.CollectPartHashes();
			this.Execute();
			result = archiveId.GetText();
			return result;
		}

		/// <summary>
		/// type 0 builds an archive-retrieval job body and type 1 an inventory-retrieval body; the
		/// returned id comes from the x-amz-job-id response header.
		/// </summary>
		public string InitiateInventoryRetrieval(string vault, int type, string archive, string topic) {
			string result ="";
			this.operation =10;
			this.jobType =type;
			this.vaultName.SetText(vault);
			archiveId.SetText(archive);
			jobSnsTopic.SetText(topic);
			this.ValidateVaultName(vault);
			this.Execute();
			result = jobId.GetText();
			return result;
		}

		public void DeleteVault(string vault) {
			this.operation =1;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public void DeleteArchive(string vault, string archive) {
			this.operation =9;
			this.vaultName.SetText(vault);
			archiveId.SetText(archive);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public void GetVaultDetails(string vault) {
			this.operation =7;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public void DeleteVaultNotifications(string vault) {
			this.operation =2;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public void GetJobDetails(string vault, string job) {
			this.operation =11;
			this.vaultName.SetText(vault);
			jobId.SetText(job);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		/// <summary>
		/// Runs operation 12 in download mode. Afterwards it looks at Content-Type: any type other
		/// than application/octet-stream counts as text, and only binary output records the
		/// x-amz-sha256-tree-hash header.
		/// </summary>
		public void GetJobOutput(string vault, string job) {
			this.operation =12;
			this.vaultName.SetText(vault);
			jobId.SetText(job);
			this.ValidateVaultName(vault);
			this.SetDownloadMode(true);
			this.dataBuffer.Clear();
			// EndDownload runs in finally so download mode is closed even when the request throws.
			try {
				this.Execute();
			} finally {
				this.EndDownload();
			}
			TextBuffer contentType = new TextBuffer();
			contentType.SetText(GetResponseHeader("Content-Type"));
			bool isText =!contentType.Contains("application/octet-stream");
			if (!isText) {
				treeHash.SetText(GetResponseHeader("x-amz-sha256-tree-hash"));
			}
			// When the output went straight to a local file rather than to a temp file or a caller
			// stream, FinishLocalFile completes it and the in-memory copy is dropped.
			if (base.tempFile.GetLength() ==0 && downloadStream ==null) {
				if (this.localFile.GetLength() > 0) {
					this.FinishLocalFile();
					if (isText) {
						outputText.Clear();
					} else {
						dataBuffer.Clear();
					}
				}
			}
			// A temp file left by the download is passed to ProcessEncryption with false, which
			// writes into the cleared dataBuffer; the temp file is then deleted and its path
			// forgotten.
			if (base.tempFile.GetLength() >0) {
				dataBuffer.Clear();
				outputText.Clear();
				ProcessEncryption(base.tempFile.GetText(), false, dataBuffer, null);
				DeleteTempFile(base.tempFile.GetText());
				base.tempFile.Clear();
			}
		}

		public void GetVaultNotifications(string vault) {
			this.operation =6;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		/// <summary>
		/// The vault name is not validated on this path before Execute.
		/// </summary>
		public void ListVaults(string vault) {
			this.operation =3;
			this.vaultName.SetText(vault);
			this.Execute();
		}

		public void ListJobs(string vault) {
			this.operation =13;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public void ListMultipartUploads(string vault) {
			this.operation =18;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		public void SetVaultNotifications(string vault, string upload) {
			this.operation =17;
			this.vaultName.SetText(vault);
			uploadId.SetText(upload);
			this.ValidateVaultName(vault);
			this.Execute();
		}

		/// <summary>
		/// Runs operation 4, which BuildUrl sends to /-/vaults with vaultMarker and the vault
		/// limit, and Execute parses with ParseVaultList.
		/// </summary>
		public void SetNoBody() {
			this.operation =4;
			this.Execute();
		}

		public void GetVaultNotificationsConfig(string vault) {
			this.operation =5;
			this.vaultName.SetText(vault);
			this.ValidateVaultName(vault);
			// Operation 5 sends the topic from notificationConfig in its body, so the lowercased
			// topic must start with arn:aws:sns before the request is built.
			this.ValidateSnsTopic();
			this.Execute();
		}

		/// <summary>
		/// Resets archiveSize and partHashes so the UploadPart calls that follow add up from zero;
		/// the id it returns comes from the x-amz-multipart-upload-id response header.
		/// </summary>
		public string InitiateMultipartUpload(string vault, string description) {
			string result ="";
			this.operation =14;
			this.archiveSize =0L;
			partHashes.Clear();
			this.vaultName.SetText(vault);
			archiveDescription.SetText(description);
			this.ValidateVaultName(vault);
			this.Execute();
			result = uploadId.GetText();
			return result;
		}

		/// <summary>
		/// Operation 8 reads its body from the upload source (stream, local file or dataBuffer) and
		/// returns the id from the x-amz-archive-id header.
		/// </summary>
		public string GetMultipartUploadDetails(string vault, string description) {
			string result ="";
			this.operation =8;
			this.vaultName.SetText(vault);
			archiveDescription.SetText(description);
			this.ValidateVaultName(vault);
			this.Execute();
			result = archiveId.GetText();
			return result;
		}

		/// <summary>
		/// index is used as a zero-based part number: BuildBody multiplies it by the part size in
		/// bytes to get the Content-Range start. Encryption is rejected with error 601 before any
		/// state changes.
		/// </summary>
		public void UploadPart(string vault, string upload, int index) {
			if (this.IsEncryptionEnabled()) {
				throw new ServiceException( 601, "Encryption is not supported for multipart uploads.");
			}
			this.operation =19;
			this.partNumber =index;
			this.vaultName.SetText(vault);
			uploadId.SetText(upload);
			this.ValidateVaultName(vault);
			this.Execute();

		}

		/// <summary>
		/// Uses the shared base-class encodeBuffer, so the returned string must be used before the
		/// next call overwrites it.
		/// </summary>
		private string EncodePathSegment(string value) {
			encodeBuffer.Clear();
			RequestSigner.UrlEncode(value,encodeBuffer);
			return encodeBuffer.GetText();
		}

		/// <summary>
		/// Concatenates the stored raw part hashes and combines them into one hex tree hash for the
		/// whole archive.
		/// </summary>
		private void ComputeArchiveTreeHash(TextBuffer result) {
			TextBuffer hashes = new TextBuffer();
			for (int i =0;i <partHashes.GetCount(); i ++) {
				hashes.AppendRange(partHashes.GetItem(i), partHashes.GetItemLength(i));
			}
			this.CombineTreeHash(hashes, result, true);
		}

		/// <summary>
		/// Hashes data in 1 MiB chunks and then combines the digests. For example, 2.5 MiB gives
		/// chunks of 1 MiB, 1 MiB and 0.5 MiB, three 32-byte digests (96 bytes), which
		/// CombineTreeHash reduces to one. result is used as scratch for each chunk digest before
		/// CombineTreeHash clears it.
		/// </summary>
		private void ComputeTreeHash(TextBuffer data, TextBuffer result, bool asHex) {
			TextBuffer remaining = new TextBuffer();
			TextBuffer hashes =new TextBuffer();
			TextBuffer chunk =new TextBuffer();
			int chunkSize =1048576;
			remaining.Assign(data.GetText(), data.GetLength());
			while (remaining.GetLength() >0) {
				int count =remaining.GetLength() > chunkSize ? chunkSize : remaining.GetLength();
				chunk.Assign(remaining.GetText(), count);
				RequestSigner.Sha256(chunk,result);
				hashes.AppendRange(result.GetText(), result.GetLength());
				// The last chunk clears the buffer instead of removing a prefix, so the loop ends
				// exactly when all bytes are used.
				if (count ==remaining.GetLength()) {
					remaining.Clear();
				} else {
					remaining.RemoveStart(count);
				}
			}
			this.CombineTreeHash(hashes, result, asHex ? true : false);
		}

		/// <summary>
		/// hashes is a run of 32-byte digests. Each pass hashes consecutive 64-byte pairs into new
		/// 32-byte digests, and an odd digest left over is carried up unchanged. This repeats until
		/// only 32 bytes remain. With 3 digests (96 bytes), the first pass gives hash(d1+d2) plus
		/// d3 (64 bytes), and the second pass hashes those into the final value.
		/// </summary>
		private void CombineTreeHash(TextBuffer hashes, TextBuffer result, bool asHex) {
			TextBuffer level = new TextBuffer();
			TextBuffer next =new TextBuffer();
			TextBuffer pair =new TextBuffer();
			result.Clear();
			next.Assign(hashes.GetText(), hashes.GetLength());
			while (next.GetLength() > 32){
				level.Assign(next.GetText(), next.GetLength());
				next.Clear();
				while (!(level.GetLength() <64)){
					pair.Assign(level.GetText(), 64);
					RequestSigner.Sha256(pair,result);
					next.AppendRange(result.GetText(), result.GetLength());
					if (64 ==level.GetLength()) {
						level.Clear();
					} else {
						level.RemoveStart(64);
					}
				}
				// Copies any unpaired trailing digest, which is shorter than 64 bytes, to the next
				// level as it is.
				next.AppendRange(level.GetText(), level.GetLength());
			}
			if (asHex) {
				RequestSigner.ToHex(next, result);
			} else {
				result.Assign(next.GetText(), next.GetLength());
			}
		}

		/// <summary>
		/// With no listed parts it returns at once and keeps the totals built up by UploadPart.
		/// Otherwise it rebuilds archiveSize and partHashes from the parts list, turning each hex
		/// tree hash back into raw bytes.
		/// </summary>
		private void CollectPartHashes() {
			if (this.parts.Count ==0) {
				return;
			} else {
				this.archiveSize =0L;
				this.partHashes.Clear();
				for (int i =0;i <this.parts.Count; i ++) {
					PartItem part = (PartItem) this.parts[i];
					TextBuffer hash = new TextBuffer();
					TextBuffer hex = new TextBuffer();
					this.archiveSize +=part.GetSize();
					hex.SetText(part.GetTreeHash());
					RequestSigner.FromHex(hex, hash);
					this.partHashes.AddItem(hash.GetText(), hash.GetLength());
				}
			}
		}

		private void ValidateSnsTopic() {
			TextBuffer topic =new TextBuffer();
			topic.SetText(this.notificationConfig.GetSnsTopic());
			topic.ToLower();
			if (!topic.StartsWith("arn:aws:sns")) {
				throw new ServiceException( 202, "A valid SNS Topic must be set before attempting this operation.");
			}
		}

		/// <summary>
		/// Accepts 1 to 255 characters drawn only from ASCII letters, digits, '.', '-' and '_';
		/// anything else raises error 202 naming the first bad character.
		/// </summary>
		private void ValidateVaultName(string name) {
			if (name==null || GetLength(name) ==0) throw new ServiceException( 202, "Vault name cannot be empty.");
			if (GetLength(name) >255) throw new ServiceException( 202, "Vault name is too long (must be <= 255).");
			TextBuffer text = new TextBuffer();
			text.SetText(name);
			for (int i =0; i < text.GetLength(); i ++) {
				char c = text.CharAt(i);
				bool isDigit = c >= '0' && c <='9';
				bool isLetter = (c >= 'a' && c <='z') ||(c >='A' && c <='Z');
				if (c =='.' || c =='-' || c =='_' ||isDigit ||isLetter) {
				} else {
					TextBuffer message =new TextBuffer();
					message.Append("Invalid character '");
					message.AppendChar(c);
					message.Append("' present in vault name.");
					throw new ServiceException( 202, message.GetText());
				}
			}
		}

		private void UpdateEndpoint() {
			TextBuffer endpoint = new TextBuffer();
			endpoint.SetText("http");
			if (this.useTls) {
				endpoint.AppendChar('s');
			}
			endpoint.Append("://glacier.");
			if (this.region.GetLength() ==0) {
				this.region.SetText("us-east-1");
			}
			endpoint.Append(this.region.GetText());
			endpoint.Append(".amazonaws.com");
			this.SetEndpointUrl(endpoint.GetText());
		}

		private string GetCompletionFilterText() {
			if (this.jobCompletionFilter ==1) {
				return "true";
			} else if (this.jobCompletionFilter ==2) {
				return "false";
			} else {
				return "";
			}
		}

		private string GetInventoryFormatText() {
			if (this.inventoryFormat ==0) return "JSON";
			else if (this.inventoryFormat ==1) return "CSV";
			else return "";
		}

		/// <summary>
		/// Reverse of GetStatusFilterText, compared case-insensitively; unknown text gives 0.
		/// </summary>
		private int ParseStatusCode(string status) {
			if (this.CompareNoCase(status, "InProgress") ==0) return 1;
			else if (this.CompareNoCase(status, "Succeeded") ==0) return 2;
			else if (this.CompareNoCase(status, "Failed") ==0) return 3;
			else return 0;
		}

		private string GetStatusFilterText() {
			if (this.jobStatusFilter ==1) {
				return "InProgress";
			} else if (this.jobStatusFilter ==2) {
				return "Succeeded";
			} else if (this.jobStatusFilter ==3) {
				return "Failed";
			} else {
				return "";
			}
		}

		/// <summary>
		/// Unknown actions also map to 0, the same as ArchiveRetrieval.
		/// </summary>
		private int ParseAction(string action) {
			if (this.CompareNoCase(action, "ArchiveRetrieval") ==0) return 0;
			else if (this.CompareNoCase(action, "InventoryRetrieval") ==0) return 1;
			else return 0;
		}

		/// <summary>
		/// Works on the bracketed text from ReadJsonArray by substring match, ignoring case. Only
		/// archive gives 1 and only inventory gives 2; both or neither give 0, which FormatEvents
		/// turns back into the two-event list.
		/// </summary>
		private int ParseEvents(string events) {
			TextBuffer text = new TextBuffer();
			text.SetText(events);
			text.ToLower();
			bool hasArchive = text.Contains("archiveretrievalcompleted");
			bool hasInventory = text.Contains("inventoryretrievalcompleted");
			if (hasArchive && !hasInventory) return 1;
			else if (!hasArchive & hasInventory) return 2;
			else if (hasArchive & hasInventory) return 0;
			else return 0;
		}

		/// <summary>
		/// 1 and 2 give a single-event JSON array; 0 and any other value fall through to the array
		/// with both events.
		/// </summary>
		private string FormatEvents(int events) {
			switch (events) {
				case 1:
					return "[\"ArchiveRetrievalCompleted\"]";
				case 2:
					return "[\"InventoryRetrievalCompleted\"]";
				case 0:
					break;
				default:
					break;
			}
			return "[\"ArchiveRetrievalCompleted\", \"InventoryRetrievalCompleted\"]";
		}

		/// <summary>
		/// Parses "start-end" and returns the inclusive length: "0-1048575" keeps "1048575" after
		/// the dash, the start is 0, and the result is 1048576. Text with no dash after the first
		/// character is read whole as the end.
		/// </summary>
		private long GetRangeLength(string range) {
			TextBuffer text =new TextBuffer();
			text.SetText(range);
			int dash = text.IndexOf("-");
			if (dash>0) {
				text.RemoveStart(dash+1);
			}
			long end = text.ToLong();
			long start = GetRangeStart(range);

			return end -start +1L;
		}

		/// <summary>
		/// Keeps only the text before the dash, so "1048576-2097151" yields 1048576.
		/// </summary>
		private long GetRangeStart(string range) {
			TextBuffer text = new TextBuffer();
			text.SetText(range);
			int dash = text.IndexOf("-");
			if (dash >0) {
				text.KeepRange(0, dash);
			}
			return text.ToLong();
		}

		/// <summary>
		/// Reset and then given the current access key and secret, so key changes take effect on
		/// the next signed request.
		/// </summary>
		private void ResetSigner() {
			signer.Reset();
			signer.SetCredentials(this.GetAccessKeyId(), this.GetSecretAccessKey(), "glacier");
		}

		public bool HasJobMarker() {
			return this.jobMarker.GetLength() >0;
		}

		public bool HasMultipartMarker() {
			return this.uploadMarker.GetLength() >0;
		}

		public bool HasMultipartUploadMarker() {
			return this.partMarker.GetLength() >0;
		}

		public bool HasVaultMarker() {
			return this.vaultMarker.GetLength() >0;
		}

		/// <summary>
		/// Reads Marker first so jobMarker shows whether more pages exist; JSON item paths are
		/// 1-based, so item i is read at [i+1].
		/// </summary>
		private void ParseJobList() {
			TextBuffer path =new TextBuffer();
			this.ReadValue("/json/Marker", this.jobMarker);
			for (int count =this.CountItems("/json/JobList"),i =0;i <count; i ++) {
				path.SetText("/json/JobList/");
				path.Append("[");
				path.AppendInt(i +1);
				path.Append("]/");
				ParseJob(path.GetText(), false, true);
			}
		}

		/// <summary>
		/// clear is set for a single-job reply (operation 11) so the list holds only that job; list
		/// pages pass false to append and fire an event per job. Completed is true only for the
		/// text "true" in any case, and unknown status codes become 0.
		/// </summary>
		private void ParseJob(string prefix, bool clear, bool fireEvent) {
			if (clear) jobs.Clear();
			JobItem job = new JobItem();
			TextBuffer actionText= new TextBuffer();
			TextBuffer archiveIdText = new TextBuffer();
			TextBuffer archiveSizeText = new TextBuffer();
			TextBuffer archiveHashText = new TextBuffer();
			TextBuffer completedText = new TextBuffer();
			TextBuffer completionDateText = new TextBuffer();
			TextBuffer creationDateText = new TextBuffer();
			TextBuffer inventorySizeText = new TextBuffer();
			TextBuffer descriptionText = new TextBuffer();
			TextBuffer jobIdText = new TextBuffer();
			TextBuffer byteRangeText =new TextBuffer();
			TextBuffer treeHashText =new TextBuffer();
			TextBuffer snsTopicText =new TextBuffer();
			TextBuffer statusCodeText =new TextBuffer();
			TextBuffer statusMessageText=new TextBuffer();
			TextBuffer vaultArnText=new TextBuffer();
			this.ReadField(prefix, "Action", actionText);
			this.ReadField(prefix, "ArchiveId", archiveIdText);
			this.ReadField(prefix, "ArchiveSizeInBytes", archiveSizeText);
			this.ReadField(prefix, "ArchiveSHA256TreeHash", archiveHashText);
			this.ReadField(prefix, "Completed", completedText);
			this.ReadField(prefix, "CompletionDate", completionDateText);
			this.ReadField(prefix, "CreationDate", creationDateText);
			this.ReadField(prefix, "InventorySizeInBytes", inventorySizeText);
			this.ReadField(prefix, "JobDescription", descriptionText);
			this.ReadField(prefix, "JobId", jobIdText);
			this.ReadField(prefix, "RetrievalByteRange", byteRangeText);
			this.ReadField(prefix, "SHA256TreeHash", treeHashText);
			this.ReadField(prefix, "SNSTopic", snsTopicText);
			this.ReadField(prefix, "StatusCode", statusCodeText);
			this.ReadField(prefix, "StatusMessage", statusMessageText);
			this.ReadField(prefix, "VaultARN", vaultArnText);
			job.SetAction(this.ParseAction(actionText.GetText()));
			job.SetArchiveId(archiveIdText.GetText());
			job.SetArchiveSize(archiveSizeText.ToLong());
			job.SetArchiveTreeHash(archiveHashText.GetText());
			job.SetCompleted(completedText.EqualsIgnoreCase("true"));
			job.SetCompletionDate(completionDateText.GetText());
			job.SetCreationDate(creationDateText.GetText());
			job.SetInventorySize(inventorySizeText.ToLong());
			job.SetDescription(descriptionText.GetText());
			job.SetJobId(jobIdText.GetText());
			job.SetTreeHash(treeHashText.GetText());
			job.SetSnsTopic(snsTopicText.GetText());
			job.SetStatusCode(this.ParseStatusCode(statusCodeText.GetText()));
			job.SetStatusMessage(statusMessageText.GetText());
			job.SetVaultArn(vaultArnText.GetText());
			jobs.Add(job);
			if (fireEvent) this.FireJobList(job.GetAction(), job.GetArchiveId(), job.GetArchiveSize(), job.GetArchiveTreeHash(), job.GetCompleted(), job.GetCompletionDate(), job.GetCreationDate(), job.GetDescription(), job.GetJobId(), job.GetTreeHash(), job.GetSnsTopic(), job.GetStatusCode(), job.GetStatusMessage(), job.GetVaultArn(), job.GetInventorySize());
		}

		/// <summary>
		/// Reads each element into result, which is reused as scratch, then rewrites result as
		/// "[a,b]". Quotes are already trimmed by ReadValue, so ["X","Y"] becomes [X,Y], and an
		/// empty array gives "[]".
		/// </summary>
		private void ReadJsonArray(string path, TextBuffer result) {
			StringList items = new StringList();
			TextBuffer itemPath = new TextBuffer();
			int count =this.CountItems(path);
			for (int i =1; i <=count; i ++) {
				itemPath.SetText(path);
				itemPath.AppendChar('[');
				itemPath.AppendInt(i);
				itemPath.AppendChar(']');
				itemPath.AppendChar('/');
				this.ReadValue(itemPath.GetText(), result);
				items.Add(result.GetText());
			}
			TextBuffer joined = new TextBuffer();
			this.JoinList(items, ",", joined);
			result.SetText("[");
			result.Append(joined.GetText());
			result.Append("]");
		}

		/// <summary>
		/// The field buffers are reused across items, but ReadField clears them first, so a missing
		/// field reads as empty rather than keeping the previous item's value.
		/// </summary>
		private void ParseUploadList() {
			TextBuffer descriptionText =new TextBuffer();
			TextBuffer creationDateText = new TextBuffer();
			TextBuffer uploadIdText = new TextBuffer();
			TextBuffer partSizeText = new TextBuffer();
			TextBuffer vaultArnText = new TextBuffer();
			TextBuffer path = new TextBuffer();
			this.ReadValue("/json/Marker", uploadMarker);
			for (int count =this.CountItems("/json/UploadsList"),i =0;i <count; i ++) {
				UploadItem upload = new UploadItem();
				path.SetText("/json/UploadsList/");
				path.Append("[");
				path.AppendInt(i +1);
				path.Append("]/");
				this.ReadField(path.GetText(), "ArchiveDescription", descriptionText);
				this.ReadField(path.GetText(), "CreationDate", creationDateText);
				this.ReadField(path.GetText(), "MultipartUploadId", uploadIdText);
				this.ReadField(path.GetText(), "PartSizeInBytes", partSizeText);
				this.ReadField(path.GetText(), "VaultARN", vaultArnText);
				upload.SetArchiveDescription(descriptionText.GetText());
				upload.SetCreationDate(creationDateText.GetText());
				upload.SetUploadId(uploadIdText.GetText());
				upload.SetVaultArn(vaultArnText.GetText());
				// The server reports bytes; integer division to MiB turns 4194304 into 4 and drops
				// any remainder.
				upload.SetPartSize((int)(partSizeText.ToLong()/1024L/1024L));
				multipartUploads.Add(upload);
				this.FireMultipartUploadList(upload.GetArchiveDescription(), upload.GetCreationDate(), upload.GetUploadId(), upload.GetVaultArn(), upload.GetPartSize());
			}
		}

		private void ParseNotificationConfig() {
			TextBuffer events = new TextBuffer();
			TextBuffer topic = new TextBuffer();
			this.ReadValue("/json/SNSTopic", topic);
			this.ReadJsonArray("/json/Events", events);
			this.notificationConfig.SetSnsTopic(topic.GetText());
			this.notificationConfig.SetEvents(this.ParseEvents(events.GetText()));
		}

		/// <summary>
		/// Description, date, upload id and ARN are read once at the top level and copied into
		/// every part. partSize is overwritten with the server's value in MiB, which also changes
		/// the offsets later UploadPart calls compute.
		/// </summary>
		private void ParsePartList() {
			TextBuffer descriptionText = new TextBuffer();
			TextBuffer creationDateText = new TextBuffer();
			TextBuffer uploadIdText = new TextBuffer();
			TextBuffer partSizeText = new TextBuffer();
			TextBuffer rangeText = new TextBuffer();
			TextBuffer treeHashText = new TextBuffer();
			TextBuffer vaultArnText = new TextBuffer();
			TextBuffer path = new TextBuffer();
			this.ReadValue("/json/ArchiveDescription", descriptionText);
			this.ReadValue("/json/CreationDate", creationDateText);
			this.ReadValue("/json/MultipartUploadId", uploadIdText);
			this.ReadValue("/json/Marker", partMarker);
			this.ReadValue("/json/PartSizeInBytes", partSizeText);
			this.ReadValue("/json/VaultARN", vaultArnText);
			partSize = partSizeText.ToInt() /1024/1024;
			for (int count =this.CountItems("/json/Parts"),i =0;i <count; i ++) {
				PartItem part = new PartItem();
				path.SetText("/json/Parts/");
				path.Append("[");
				path.AppendInt(i +1);
				path.Append("]/");
				this.ReadField(path.GetText(), "RangeInBytes", rangeText);
				this.ReadField(path.GetText(), "SHA256TreeHash", treeHashText);
				part.SetArchiveDescription(descriptionText.GetText());
				part.SetCreationDate(creationDateText.GetText());
				part.SetUploadId(uploadIdText.GetText());
				part.SetSize(GetRangeLength(rangeText.GetText()));
				part.SetRangeStart(GetRangeStart(rangeText.GetText()));
				part.SetVaultArn(vaultArnText.GetText());
				part.SetTreeHash(treeHashText.GetText());
				parts.Add(part);
				this.FirePartList(part.GetArchiveDescription(), part.GetCreationDate(), part.GetUploadId(), part.GetRangeStart(), part.GetSize(), part.GetTreeHash(), part.GetVaultArn());
			}
		}
		private void ParseVaultList() {
			TextBuffer path = new TextBuffer();
			this.ReadValue("/json/Marker", vaultMarker);
			for (int count =this.CountItems("/json/VaultList"),i =0;i <count; i ++) {
				path.SetText("/json/VaultList/");
				path.Append("[");
				path.AppendInt(i +1);
				path.Append("]/");
				ParseVault(path.GetText(), false, true);
			}
		}

		/// <summary>
		/// Works like ParseJob: clear and no event for a single-vault reply (operation 3), append
		/// and fire an event for list pages.
		/// </summary>
		private void ParseVault(string prefix, bool clear, bool fireEvent) {
			if (clear) vaults.Clear();
			VaultItem vault =new VaultItem();
			TextBuffer creationDateText = new TextBuffer();
			TextBuffer inventoryDateText = new TextBuffer();
			TextBuffer archiveCountText = new TextBuffer();
			TextBuffer sizeText = new TextBuffer();
			TextBuffer vaultArnText = new TextBuffer();
			TextBuffer vaultNameText = new TextBuffer();
			ReadField(prefix, "CreationDate", creationDateText);
			ReadField(prefix, "LastInventoryDate", inventoryDateText);
			ReadField(prefix, "NumberOfArchives", archiveCountText);
			ReadField(prefix, "SizeInBytes", sizeText);
			ReadField(prefix, "VaultARN", vaultArnText);
			ReadField(prefix, "VaultName", vaultNameText);
			vault.SetCreationDate(creationDateText.GetText());
			vault.SetLastInventoryDate(inventoryDateText.GetText());
			vault.SetArchiveCount(archiveCountText.ToInt());
			vault.SetSize(sizeText.ToLong());
			vault.SetVaultArn(vaultArnText.GetText());
			vault.SetVaultName(vaultNameText.GetText());
			vaults.Add(vault);
			if (fireEvent) this.FireVaultList(vault.GetVaultName(), vault.GetVaultArn(), vault.GetCreationDate(), vault.GetLastInventoryDate(), vault.GetArchiveCount(), vault.GetSize());

		}

		/// <summary>
		/// Reads the whole source into data in 64 KiB blocks. A non-empty path is opened as a file;
		/// otherwise the local file is opened when no upload stream is set, and failing that the
		/// caller's upload stream is read. Only streams opened here are closed. Any exception
		/// becomes error 2801.
		/// </summary>
		private int ReadSource(TextBuffer data, string path) {
			Stream2 stream= this.uploadStream;
			bool ownsStream = false;
			try {
				if (GetLength(path) >0) {
					stream = new FileInputStream(path);
					ownsStream = true;
				} else if (this.uploadStream ==null && this.localFile.GetLength() >0) {
					stream = new FileInputStream(base.GetLocalFile());
					ownsStream = true;
				}
				byte[] buffer = new byte[65536];
				int read = 0;
				while ((read = stream.Read(buffer)) >0) {
					data.AppendBytes(buffer, read);
				}
			} catch (Exception) {
				throw new ServiceException( 2801, "Error encrypting object.");
			} finally {
				if (ownsStream && stream != null) {
					try {
						stream.Close();
					} catch (Exception) {}
				}
			}
			return 0;
		}

		/// <summary>
		/// Clears the header list and starts it with the API version header, then adds the headers
		/// each operation needs. Because of the clear, BuildBody has to run after this or its own
		/// headers would be lost.
		/// </summary>
		private void BuildHeaders() {
			TextBuffer value = new TextBuffer();
			this.requestHeaders.Clear();
			this.AddRequestHeader("x-amz-glacier-version", "2012-06-01");

			if (this.operation==8) {
				this.AddRequestHeader("x-amz-archive-description", archiveDescription.GetText());
			} else if (this.operation ==12 ) {
				if (this.outputByteRange.GetLength() >0) {
					value.SetText("bytes=");
					value.Append(outputByteRange.GetText());
					this.AddRequestHeader("Range", value.GetText());
				}
			} else if (this.operation ==14) {
				// partSize is in MiB, so the default of 1 sends x-amz-part-size 1048576.
				value.AppendInt(this.partSize *1024 * 1024);
				this.AddRequestHeader("x-amz-archive-description", archiveDescription.GetText());
				this.AddRequestHeader("x-amz-part-size", value.GetText());
			} else if (this.operation ==19) {
				this.AddRequestHeader("Content-Type", "application/octet-stream");
			} else if (this.operation ==15) {
				TextBuffer hash= new TextBuffer();
				value.AppendLong(this.archiveSize);
				this.ComputeArchiveTreeHash(hash);
				this.AddRequestHeader("x-amz-sha256-tree-hash", hash.GetText());
				this.AddRequestHeader("x-amz-archive-size", value.GetText());
			}
			HeaderParser lines = new HeaderParser();
			HeaderEntry2 header =null;

			// Parses the user's extra headers as CRLF-separated "Name: value" lines. A line
			// without a colon is treated as a continuation and added to the previous header after
			// a space; such a line before any header is dropped.
			lines.Init(otherHeaders.GetText(), "\r\n");
			lines.SetSkipEmpty(true);
			while (lines.MoveNext()) {
				value.SetText(lines.GetCurrent());
				int colon = value.IndexOfChar(':');
				if (colon >=0) {
					header = new HeaderEntry2();
					header.SetName(value.GetText(), colon);
					value.Skip(colon +1);
					value.Trim();
					header.SetValue(value.GetText());
					this.requestHeaders.Add(header);
				} else if (header != null) {
					value.Trim();
					header.AppendValue(" ");
					header.AppendValue(value.GetText());
				}
			}
		}

		private void GetHttpMethod(TextBuffer method) {
			switch (this.operation) {
				case 1:
					method.SetText("PUT");
					break;
				case 2:
					method.SetText("DELETE");
					break;
				case 3:
					method.SetText("GET");
					break;
				case 4:
					method.SetText("GET");
					break;
				case 5:
					method.SetText("PUT");
					break;
				case 6:
					method.SetText("GET");
					break;
				case 7:
					method.SetText("DELETE");
					break;
				case 8:
					method.SetText("POST");
					break;
				case 9:
					method.SetText("DELETE");
					break;
				case 10:
					method.SetText("POST");
					break;
				case 11:
					method.SetText("GET");
					break;
				case 12:
					method.SetText("GET");
					break;
				case 13:
					method.SetText("GET");
					break;
				case 14:
					method.SetText("POST");
					break;
				case 15:
					method.SetText("POST");
					break;
				case 16:
					method.SetText("DELETE");
					break;
				case 17:
					method.SetText("GET");
					break;
				case 18:
					method.SetText("GET");
					break;
				case 19:
					method.SetText("PUT");
					break;
				default:
					method.SetText("GET");
					break;
			}
		}

		/// <summary>
		/// Renders the final header list as "Name: value" CRLF lines and hands that text to the
		/// base class; Execute calls it after signing.
		/// </summary>
		private void PublishHeaders() {
			TextBuffer text =new TextBuffer();
			NameValuePair header =null;
			for (int i =0;i <requestHeaders.Count; i ++) {
				header =(NameValuePair) requestHeaders[i];
				text.Append(header.GetName());
				text.Append(": ");
				text.Append(header.GetValue());
				text.Append("\r\n");
			}
			base.SetRequestHeaderText(text.GetText());
		}

		/// <summary>
		/// Builds the body for operations 5, 8, 10 and 19, leaving it empty for all others. It
		/// always stores the body as request data and its hex SHA-256 in payloadHash, which the
		/// signer needs. Operations 8 and 19 also send that hash as x-amz-content-sha256.
		/// </summary>
		private void BuildBody() {
			TextBuffer body= new TextBuffer();
			TextBuffer hash =new TextBuffer();
			TextBuffer partHash = new TextBuffer();
			switch (this.operation) {
				case 5:
					body.Append("{\r\n");
					body.Append("\"SNSTopic\":\"");
					body.Append(this.notificationConfig.GetSnsTopic());
					body.Append("\",\r\n\"Events\":");
					body.Append(this.FormatEvents(this.notificationConfig.GetEvents()));
					body.Append("\r\n}");
					break;
				case 8:
					this.ReadUploadData(body);
					this.ComputeTreeHash(body, hash, true);
					this.AddRequestHeader("x-amz-sha256-tree-hash", hash.GetText());
					break;
				case 10:
					// Only job types 0 and 1 produce a body; other values send an empty one.
					if (this.jobType ==0) {
						body.Append("{\r\n");
						body.Append("\"Type\":\"archive-retrieval\",\r\n");
						body.Append("\"ArchiveId\":\"");
						body.Append(this.archiveId.GetText());
						body.Append("\",\r\n\"Description\":\"");
						body.Append(this.jobDescription.GetText());
						body.Append("\",\r\n");
						if (this.retrievalByteRange.GetLength() >0) {
							body.Append("\"RetrievalByteRange\":\"");
							body.Append(this.retrievalByteRange.GetText());
							body.Append("\",\r\n");
						}
						body.Append("\"SNSTopic\":\"");
						body.Append(this.jobSnsTopic.GetText());
						body.Append("\"\r\n}");
					} else if (this.jobType ==1) {
						body.Append("{\r\n");
						body.Append("\"Type\":\"inventory-retrieval\",\r\n");
						body.Append("\"Description\":\"");
						body.Append(this.jobDescription.GetText());
						body.Append("\",\r\n\"Format\":\"");
						body.Append(this.GetInventoryFormatText());
						body.Append("\",\r\n\"SNSTopic\":\"");
						body.Append(this.jobSnsTopic.GetText());
						body.Append("\"\r\n}");
					}
					break;
				case 19:
					this.ReadUploadData(body);
					long partBytes = this.partSize *1024 *1024;
					long rangeStart = this.partNumber * partBytes;
					long rangeEnd = body.GetLength() + rangeStart - 1L;
					this.archiveSize += body.GetLength();
					this.ComputeTreeHash(body, partHash, false);
					this.partHashes.AddItem(partHash.GetText(), partHash.GetLength());
					RequestSigner.ToHex(partHash, hash);
					this.AddRequestHeader("x-amz-sha256-tree-hash", hash.GetText());
					partHash.SetText("bytes ");
					partHash.AppendLong(rangeStart);
					partHash.Append("-");
					partHash.AppendLong(rangeEnd);
					partHash.Append("/*");
					this.AddRequestHeader("Content-Range", partHash.GetText());
					break;
			}
			this.SetRequestData(ByteArrayHelper.ToBytes(body.GetText()));
			RequestSigner.Sha256Hex(body, this.payloadHash);

			if (this.operation ==8 || this.operation ==19) {
				this.AddRequestHeader("x-amz-content-sha256",payloadHash.GetText());
			}
		}

		/// <summary>
		/// Splits any query string already on the URL into queryParams, then appends the
		/// operation's path and parameters. The [VAULTNAME], [ARCHIVEID], [JOBID] and [MULUPLOADID]
		/// placeholders are replaced with URL-encoded values. Parameters are added in list order,
		/// the first after '?' and the rest after '&amp;'.
		/// </summary>
		private void BuildUrl(TextBuffer path) {
			queryParams.Clear();
			path.SetText(this.GetUrl());
			int queryStart = path.IndexOfChar('?');
			if (queryStart  >-1) {
				StringList pairs =new StringList();
				this.SplitList(path.SubstringFrom(queryStart +1), "&", pairs);
				path.KeepRange(0, queryStart);
				TextBuffer name = new TextBuffer();
				TextBuffer value = new TextBuffer();
				for (int i =0;i <pairs.GetCount(); i ++) {
					name.SetText(pairs.GetItem(i));
					int equals = name.IndexOfChar('=');
					// A pair such as "a=" with nothing after the equals sign gets an empty value.
					if (equals >0 && equals <name.GetLength() -1) {
						value.SetText(name.SubstringFrom(equals +1));
					} else {
						value.Clear();
					}
					name.KeepRange(0, equals);
					this.AddQueryParam(name.GetText(), value.GetText());
				}
			}
			switch (this.operation) {
				case 1:
				case 2:
				case 3:
					path.Append("/-/vaults/[VAULTNAME]");
					break;
				case 4:
					path.Append("/-/vaults");
					this.AddQueryParamIfSet("marker", this.vaultMarker.GetText());
					// The default limit of 1000 falls outside 1 to 999, so no limit parameter is
					// sent and the server default applies; the same holds for the other lists.
					if (this.maxVaultResults >0 && this.maxVaultResults <1000) {
						this.AddQueryParamInt("limit", this.maxVaultResults);
					}
					break;
				case 5:
				case 6:
				case 7:
					path.Append("/-/vaults/[VAULTNAME]/notification-configuration");
					break;
				case 8:
					path.Append("/-/vaults/[VAULTNAME]/archives");
					break;
				case 9:
					path.Append("/-/vaults/[VAULTNAME]/archives/[ARCHIVEID]");
					break;
				case 10:
					path.Append("/-/vaults/[VAULTNAME]/jobs");
					break;
				case 13:
					path.Append("/-/vaults/[VAULTNAME]/jobs");
					this.AddQueryParamIfSet("completed", this.GetCompletionFilterText());
					this.AddQueryParamIfSet("marker", this.jobMarker.GetText());
					this.AddQueryParamIfSet("statuscode", this.GetStatusFilterText());
					if (this.maxJobResults >0 && this.maxJobResults <1000) {
						this.AddQueryParamInt("limit", this.maxJobResults);
					}
					break;
				case 11:
					path.Append("/-/vaults/[VAULTNAME]/jobs/[JOBID]");
					break;
				case 12:
					path.Append("/-/vaults/[VAULTNAME]/jobs/[JOBID]/output");
					break;
				case 14:
					path.Append("/-/vaults/[VAULTNAME]/multipart-uploads");
					break;
				case 18:
					path.Append("/-/vaults/[VAULTNAME]/multipart-uploads");
					this.AddQueryParamIfSet("marker", this.uploadMarker.GetText());
					if (this.maxUploadResults >0 && this.maxUploadResults <1000) {
						this.AddQueryParamInt("limit", this.maxUploadResults);
					}
					break;
				case 15:
				case 16:
				case 19:
					path.Append("/-/vaults/[VAULTNAME]/multipart-uploads/[MULUPLOADID]");
					break;
				case 17:
					path.Append("/-/vaults/[VAULTNAME]/multipart-uploads/[MULUPLOADID]");
					this.AddQueryParamIfSet("marker", this.partMarker.GetText());
					if (this.maxPartResults >0 && this.maxPartResults <1000) {
						this.AddQueryParamInt("limit", this.maxPartResults);
					}
					break;
			}
			path.Replace("[VAULTNAME]", this.EncodePathSegment(this.vaultName.GetText()));
			path.Replace("[ARCHIVEID]", this.EncodePathSegment(this.archiveId.GetText()));
			path.Replace("[JOBID]", this.EncodePathSegment(this.jobId.GetText()));
			path.Replace("[MULUPLOADID]", this.EncodePathSegment(this.uploadId.GetText()));
			for (int i =0;i <queryParams.Count; i ++) {
				NameValuePair param =(NameValuePair) queryParams[i];
				path.AppendChar( i >0 ? '&':'?');
				path.AppendUrlEncoded(param.GetName());
				path.AppendChar('=');
				path.AppendUrlEncoded(param.GetValue());
			}
		}

		/// <summary>
		/// With encryption on, ProcessEncryption writes the input to a temp file, which is read
		/// back and deleted. Otherwise the body comes from the upload stream, then a readable local
		/// file (error 611 if it cannot be read), then dataBuffer. Content length is set from the
		/// final size.
		/// </summary>
		private void ReadUploadData(TextBuffer data) {
			TextBuffer tempPath = new TextBuffer();
			if (this.IsEncryptionEnabled()) {
				this.CreateTempFile(tempPath);
				this.ProcessEncryption(tempPath.GetText(), true, dataBuffer, uploadStream);
				this.ReadSource(data, tempPath.GetText());
				this.DeleteTempFile(tempPath.GetText());
			} else {
				if (this.uploadStream !=null) {
					this.ReadSource(data, "");
				} else if (this.localFile.GetLength() >0) {
					FileMaskMatcher file =new FileMaskMatcher(base.GetLocalFile());
					if (!file.CanRead()) {
						throw new ServiceException( 611, "Cannot open file \""+ base.GetLocalFile() + "\" for reading.");
					}
					this.ReadSource(data, "");
				} else {
					data.SetBytes(this.dataBuffer.ToArray());
				}
			}
			this.SetContentLength(data.GetLength());
		}

		/// <summary>
		/// Clears only the results the coming operation will refill. For the paged lists, earlier
		/// results are kept when the base class accumulates results and a marker is set, so the
		/// next page is appended.
		/// </summary>
		private void ClearResults() {
			switch (this.operation) {
				case 1:
					this.locationUri.Clear();
					break;
				case 4:
					if (!(base.accumulateResults &&(vaultMarker.GetLength() >0))) {
						this.vaults.Clear();
					}
					break;
				case 3:
					this.vaults.Clear();
					break;
				case 6:
				case 7:
					this.notificationConfig.Reset();
					break;
				case 8:
					this.locationUri.Clear();
					this.archiveId.Clear();
					break;
				case 10:
					this.locationUri.Clear();
					this.jobId.Clear();
					break;
				case 11:
					this.jobs.Clear();
					break;
				case 13:
					if (!(base.accumulateResults &&(jobMarker.GetLength() >0))) {
						this.jobs.Clear();
					}
					break;
				case 14:
					this.locationUri.Clear();
					this.uploadId.Clear();
					this.parts.Clear();
					break;
				case 17:
					if (!(base.accumulateResults &&(partMarker.GetLength() >0))) {
						this.parts.Clear();
					}
					break;
				case 18:
					if (!(base.accumulateResults &&(uploadMarker.GetLength() >0))) {
						this.multipartUploads.Clear();
					}
					break;
				case 15:
					this.locationUri.Clear();
					this.archiveId.Clear();
					break;
			}
			requestId.Clear();
		}

		private void ReadResponseText(TextBuffer data) {
			data.SetBytes(this.GetResponseBody());
		}

		private void GetRegionFromUrl(string requestUrl, TextBuffer result) {
			try {
				result.SetText(requestUrl);
				result.ToLower();
				result.KeepRange(result.IndexOf("glacier.") +8, result.IndexOf(".amazonaws.com"));
			} catch (Exception) {
				result.SetText(this.region.GetLength() >0 ? this.region.GetText() : "us-east-1");
			}
		}

		/// <summary>
		/// The region used for signing comes from the actual URL rather than the region field, so a
		/// custom endpoint is signed for the region named in its host.
		/// </summary>
		private void SignRequest(string method, string requestUrl) {
			TextBuffer regionName = new TextBuffer();
			TextBuffer authorization = new TextBuffer();
			this.GetRegionFromUrl(requestUrl, regionName);
			this.ResetSigner();
			this.signer.Sign(false,method, regionName.GetText(), requestUrl, this.queryParams, requestHeaders,payloadHash.GetText(), authorization);
			this.SetAuthorization(authorization.GetText());
		}

		/// <summary>
		/// The steps run in a fixed order: results are cleared, then URL, headers and body are
		/// built. The body step adds headers and the payload hash that signing consumes, so signing
		/// comes after it. FinishRequest runs in finally. After a successful send, the request id
		/// and the operation's response headers or parsed body are stored.
		/// </summary>
		private void Execute() {
			TextBuffer contentType= new TextBuffer();
			TextBuffer requestUrl =new TextBuffer();
			TextBuffer method =new TextBuffer();
			this.ClearResults();
			this.BuildUrl(requestUrl);
			this.BuildHeaders();
			this.BuildBody();
			try {
				this.GetHttpMethod(method);
				this.SignRequest(method.GetText(), requestUrl.GetText());
				this.PublishHeaders();
				this.SendRequest(method, requestUrl.GetText());
			} finally {
				this.FinishRequest();
			}
			this.requestId.SetText(this.GetResponseHeader("x-amzn-RequestId"));
			switch (this.operation) {
				case 1:
					this.locationUri.SetText(this.GetResponseHeader("Location"));
					break;
				case 2:
					break;
				case 3:
					this.ParseVault("/json/", true, false);
					break;
				case 4:
					this.ParseVaultList();
					break;
				case 5:
					break;
				case 6:
					ParseNotificationConfig();
					break;
				case 7:
					break;
				case 8:
					this.locationUri.SetText(this.GetResponseHeader("Location"));
					this.archiveId.SetText(this.GetResponseHeader("x-amz-archive-id"));
					break;
				case 9:
					break;
				case 10:
					this.locationUri.SetText(this.GetResponseHeader("Location"));
					this.jobId.SetText(this.GetResponseHeader("x-amz-job-id"));
					break;
				case 11:
					ParseJob("/json/", true, false);
					break;
				case 12:
					contentType.SetText(this.GetResponseHeader("Content-Type"));
					// Binary output is kept here only when encryption is off; with encryption on,
					// GetJobOutput handles it through the temp file.
					if (contentType.Contains("application/octet-stream")) {
						if (!this.IsEncryptionEnabled()) {
							this.ReadResponseBody(dataBuffer);
							outputText.Clear();
							treeHash.SetText(GetResponseHeader("x-amz-sha256-tree-hash"));
						}
					} else {
						ReadResponseText(outputText);
						dataBuffer.Clear();
					}
					break;
				case 13:
					ParseJobList();
					break;
				case 14:
					this.locationUri.SetText(this.GetResponseHeader("Location"));
					this.uploadId.SetText(this.GetResponseHeader("x-amz-multipart-upload-id"));
					break;
				case 15:
					this.locationUri.SetText(this.GetResponseHeader("Location"));
					this.archiveId.SetText(this.GetResponseHeader("x-amz-archive-id"));
					break;
				case 16:
					break;
				case 17:
					this.ParsePartList();
					break;
				case 18:
					this.ParseUploadList();
					break;
				case 19:
					this.treeHash.SetText(this.GetResponseHeader("x-amz-sha256-tree-hash"));
					break;
			}
		}

		/// <summary>
		/// Resets both readers with tree building on before each call. On a ServiceException it
		/// tries to pull "code:message" from a JSON body, or Code and Message from an XML body, and
		/// throws error 600 with that text. For example {"code":"X","message":"Y"} gives "X:Y". If
		/// nothing can be extracted, the original exception is rethrown.
		/// </summary>
		private void SendRequest(TextBuffer method, string requestUrl) {
			this.isJsonResponse =false;
			jsonReader.Reset();
			jsonReader.SetBuildTree(true);
			this.xmlReader.ResetParser();
			xmlReader.SetBuildTree(true);
			try {
				if (method.EqualsText("GET")) this.DoGet(requestUrl);
				else if (method.EqualsText("POST")) this.DoPost(requestUrl);
				else if (method.EqualsText("PUT")) DoPut(requestUrl);
				else if (method.EqualsText("DELETE")) this.DoDelete(requestUrl);
				else if (method.EqualsText("HEAD")) this.DoHead(requestUrl);
			} catch (ServiceException ex) {
				TextBuffer body = new TextBuffer();
				TextBuffer message = new TextBuffer();
				body.SetBytes(this.GetResponseBody());
				if (body.GetLength() !=0) {
					this.isJsonResponse = this.IsJsonContent();
					if (this.isJsonResponse) {
						this.jsonReader.Parse(body.GetText());
						TextBuffer field =new TextBuffer();
						this.ReadValue("/json/code", field);
						if (field.GetLength() >0) {
							message.SetText(field.GetText());
							message.AppendChar(':');
						}
						field.Clear();
						this.ReadValue("/json/message", field);
						message.Append(field.GetText());
					} else if (this.IsXmlContent()) {
						this.xmlReader.AppendText(body.GetText());
						if (this.xmlReader.HasXPathMatch("/Code")) {
							this.xmlReader.ValidateXPath("/Code");
							message.SetText(this.xmlReader.GetAccumulatedText());
							message.AppendChar(':');
						}
						if (this.xmlReader.HasXPathMatch("/Message")) {
							this.xmlReader.ValidateXPath("/Message");
							message.Append(this.xmlReader.GetAccumulatedText());
						}
					}
				}
				if (message.GetLength() ==0) {
					throw ex;
				}
				throw new ServiceException( 600, message.GetText());
			}
			// On success the body is parsed as JSON or XML according to Content-Type; other
			// content types are left unparsed.
			this.isJsonResponse = this.IsJsonContent();
			if (this.isJsonResponse) {
				this.jsonReader.Parse(ByteArrayHelper.ToText(this.GetResponseBody()));
			} else if (this.IsXmlContent()) {
				this.xmlReader.AppendText(ByteArrayHelper.ToText(this.GetResponseBody()));
			}
		}

		private bool IsJsonContent() {
			TextBuffer contentType = new TextBuffer();
			contentType.SetText(GetResponseHeader("Content-Type"));
			return contentType.Contains("/json");
		}

		private bool IsXmlContent() {
			TextBuffer contentType = new TextBuffer();
			contentType.SetText(GetResponseHeader("Content-Type"));
			return contentType.Contains("/xml");
		}

		private void ReadField(string prefix, string name, TextBuffer result) {
			TextBuffer path = new TextBuffer();
			path.Append(prefix);
			path.Append(name);
			this.ReadValue(path.GetText(), result);
		}

		/// <summary>
		/// Always clears result first, so a missing path reads as empty. A JSON null becomes empty
		/// and surrounding double quotes are trimmed.
		/// </summary>
		private void ReadValue(string path, TextBuffer result) {
			result.Clear();
			if (this.isJsonResponse) {
				if (this.jsonReader.HasPath(path)) {
					this.jsonReader.SelectPath(path);
					result.SetText(this.jsonReader.GetValue());
					if (result.EqualsText("null")) {
						result.Clear();
					}
					result.TrimChar('"');
				}
			} else if (this.xmlReader.HasXPathMatch(path)) {
				this.xmlReader.ValidateXPath(path);
				result.SetText(this.xmlReader.GetAccumulatedText());
			}
		}

		/// <summary>
		/// JSON counts the children of the selected node; XML reports the node index after
		/// validating the path. The list parsers pair this with 1-based [i] item paths.
		/// </summary>
		private int CountItems(string path) {
			if (this.isJsonResponse) {
				this.jsonReader.SelectPath(path);
				return this.jsonReader.GetChildCount();
			} else {
				this.xmlReader.ValidateXPath(path);
				return this.xmlReader.GetNodeIndex();
			}
		}

		/// <summary>
		/// These base-class callbacks for transfer progress, headers and status are deliberately
		/// left empty here.
		/// </summary>
		protected internal  override  void OnTransfer(string name, int length, byte[] data, int offset, bool last)  {
		}

		protected internal  override  void OnHeaders(TextBuffer headers)  {
		}

		protected internal  override  void OnStatus(TextBuffer status) {
		}

		/// <summary>
		/// The Fire methods pass parsed items to the owner when it implements GlacierEventSink; the
		/// list parsers call them once per item added.
		/// </summary>
		public void FireJobList(int action, string archiveIdValue, long archiveSizeValue, string archiveTreeHash, bool completed, string completionDate, string creationDate, string description, string jobIdValue, string treeHashValue, string snsTopic, int statusCode, string statusMessage, string vaultArn, long inventorySize) {
			if (eventSink != null) {
				eventSink.FireJobList(action, archiveIdValue, archiveSizeValue, archiveTreeHash, completed, completionDate, creationDate, description, jobIdValue, treeHashValue, snsTopic, statusCode, statusMessage, vaultArn, inventorySize);
			}
		}

		public void FirePartList(string archiveDescriptionValue, string creationDate, string uploadIdValue, long rangeStart, long size, string treeHashValue, string vaultArn) {
			if (eventSink != null) {
				eventSink.FirePartList(archiveDescriptionValue, creationDate, uploadIdValue, rangeStart, size, treeHashValue, vaultArn);
			}
		}

		public void FireVaultList(string name, string vaultArn, string creationDate, string lastInventoryDate, int archiveCount, long size) {
			if (eventSink != null) {
				eventSink.FireVaultList(name, vaultArn, creationDate, lastInventoryDate, archiveCount, size);
			}
		}

		public void FireMultipartUploadList(string archiveDescriptionValue, string creationDate, string uploadIdValue, string vaultArn, int size) {
			if (eventSink != null) {
				eventSink.FireMultipartUploadList(archiveDescriptionValue, creationDate, uploadIdValue, vaultArn, size);
			}
		}
	}

	#endregion
}
