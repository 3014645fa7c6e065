/*
 * Sends requests to a Glacier vault REST service on top of TransferBase and keeps the results of
 * the last request. Each public action stores its inputs in fields, sets an operation code and
 * calls SendRequestAsync. SendRequestAsync clears earlier results, builds the URL with its query,
 * the headers and the body with its hash, signs and sends the request, then parses the reply for
 * that same code. Results go to fields and lists (vaults, jobs, parts, uploads, markers, ids),
 * which getters and ExecuteBaseRequestAsync expose, and the list parsers also raise listener
 * events. Multipart uploads carry state from call to call: StartAsyncGet resets the part hashes,
 * each UploadPart adds one hash and its size, and StartAsyncSend combines them. Because operation
 * and the input fields are shared, overlapping calls on one instance would overwrite each other's
 * inputs.
 */
using CloudStorage;

namespace CloudStorage
{
	/// <summary>
	/// Holds the settings for the next request and the results of the last one in fields;
	/// ResetState returns all of them to their defaults.
	/// </summary>
	internal sealed class GlacierApiClient : TransferBase
	{
		// constructor
		public GlacierApiClient(object owner, object context) : base(owner, context)
		{
			// The listener stays null unless owner is a ClientListener, and with a null listener
			// every Fire method does nothing.
			if (owner is ClientListener)
				listener = (ClientListener)owner;
			signer = new SignatureBuilder(context);
			xmlParser = new XmlTextParser(null, this);
			jsonReader = new XmlReader(null, this);
			// Runs last, after the field initializers have created the lists and buffers, so it
			// can clear them, configure the new signer and build the default URL.
			ResetState();
		}

		// private methods
		private void ResetState()
		{
			// Sets filters and codes to 0 and page limits to 1000, which BuildRequestUrl treats as
			// sending no limit. Sets part size to 1 MiB and turns HTTPS on.
			jobStatusFilter = 0;
			jobCompletionFilter = 0;
			operation = 0;
			jobType = 0;
			partNumber = 0;
			maxVaultResults = 1000;
			maxJobResults = 1000;
			maxPartResults = 1000;
			maxUploadResults = 1000;
			jobInventoryFormat = 0;
			partSize = 1;
			archiveSize = 0;
			// Must be set before SetRegion below, because SetRegion calls UpdateUrl, which takes
			// the scheme from useHttps.
			useHttps = true;
			isJson = false;
			jobs.Clear();
			multipartUploads.Clear();
			parts.Clear();
			vaults.Clear();
			notificationConfig.K();
			requestId.Clear();
			requestData.Reset();
			responseText.Clear();
			vaultMarker.Clear();
			jobMarker.Clear();
			partMarker.Clear();
			uploadMarker.Clear();
			archiveId.Clear();
			snsTopic.Clear();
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
			// Both keys are cleared before ConfigureSigner runs, so the signer holds empty keys
			// until the setters are called.
			accessKey.Clear();
			secretKey.Clear();
			SetRegion("us-east-1");
			mB(64000);
			SetRedirectLimit(1);
			ConfigureSigner();
		}

		// public methods
		public string GetStartByte()
		{
			// Returns the trimmed value stored by SetLocalFile; ConfigureSigner passes it as the
			// first credential to signer.C.
			return accessKey.GetText();
		}
		public void SetLocalFile(string value)
		{
			// Only stored here; the signer picks up the new value when ConfigureSigner next runs,
			// which SignRequest does before every request.
			accessKey.Set(value);
			accessKey.Trim();
		}
		public byte[] GetAutoClose()
		{
			// Holds outgoing data given to SetData. After GetJobOutput it holds the binary job
			// output or the contents read back from a temp file.
			return requestData.GetBytes();
		}
		public void SetData(byte[] value)
		{
			requestData.Load(value);
		}
		public string GetUrl()
		{
			return url.GetText();
		}
		public void SetEncryptionKey(string value)
		{
			// Becomes the base of every request; BuildRequestUrl appends the operation path to it
			// and moves any query string into request parameters.
			url.Set(value);
			url.Trim();
			if (url.EndsWith("/")) 
			{
				url.KeepRange(0, url.Length() - 1);
			}
		}
		public byte[] GetEncryptionAlgorithm()
		{
			// Raw bytes of the text body that GetJobOutput keeps when the output was not
			// application/octet-stream.
			return StringUtil2.RawBytes(responseText.GetText());
		}
		public ObjectList2 GetRequestPath()
		{
			// Jobs filled by the job-list and describe-job operations; with AccumulatePages set,
			// each further page is appended here.
			return jobs;
		}
		public string GetJobMarker()
		{
			// Empty means no further page. A non-empty value is sent as the marker query parameter
			// of the next job list.
			return jobMarker.GetText();
		}
		public void SetJobMarker(string value)
		{
			jobMarker.Set(value);
		}
		public string GetEncryptionKdf()
		{
			return uploadMarker.GetText();
		}
		public void SetUploadMarker(string value)
		{
			uploadMarker.Set(value);
		}
		public ObjectList2 GetLocalFilePath()
		{
			// Uploads filled by operation 18; it appends across pages under the same
			// AccumulatePages rule as the other lists.
			return multipartUploads;
		}
		public NotificationConfig GetNotificationConfig()
		{
			return notificationConfig;
		}
		public void SetNotificationConfig(NotificationConfig value)
		{
			// Replaces the whole object; operation 5 reads its topic and event code when it builds
			// the request body.
			notificationConfig = value;
		}
		public string GetProgressStep()
		{
			return otherHeaders.GetText();
		}
		public new void SetOtherHeaders(string value)
		{
			// Kept as raw text; BuildHeaders parses it again on each request.
			otherHeaders.Set(value);
		}
		public string GetPartMarker()
		{
			return partMarker.GetText();
		}
		public void SetPartMarker(string value)
		{
			partMarker.Set(value);
		}
		public ObjectList2 GetVaultListValue()
		{
			// Parts from the part-list operation; when this list is not empty, StartAsyncSend
			// takes the archive size and tree hash from it.
			return parts;
		}
		public string ThrowIfInterrupted()
		{
			return region.GetText();
		}
		public void SetRegion(string value)
		{
			// The value is trimmed. Empty becomes us-east-1, "eu" in any case becomes eu-west-1,
			// and any other value is used as given.
			region.Set(value);
			region.Trim();
			if (region.Length() == 0)
			{
				region.Set("us-east-1");
			}
			else if (region.EqualsIgnoreCase("eu"))
			{
				region.Set("eu-west-1");
			}
			// Rebuilds url from the region, so a URL set before SetRegion is replaced.
			UpdateUrl();
		}
		public string GetAccountId()
		{
			return secretKey.GetText();
		}
		public void SetAccountId(string value)
		{
			// Read back through GetAccountId and passed as the second credential to signer.C by
			// ConfigureSigner.
			secretKey.Set(value);
			secretKey.Trim();
		}
		public bool GetUseHttps()
		{
			return useHttps;
		}
		public void SetUseHttps(bool value)
		{
			useHttps = value;
			// Rebuilds url with the new scheme, which also replaces any custom URL.
			UpdateUrl();
		}
		public ObjectList2 GetVaultList()
		{
			return vaults;
		}
		public string GetVaultMarker()
		{
			return vaultMarker.GetText();
		}
		public void SetVaultMarker(string value)
		{
			vaultMarker.Set(value);
		}

		// TransferBase class override methods
		public override async System.Threading.Tasks.Task ExecuteBaseAsync()
		{
			// The base work runs first, and then every field of this client goes back to its
			// default.
			await base.ExecuteBaseAsync();
			ResetState();
		}

		/// <summary>
		/// Handles named settings by their text. A query returns the current value as a string; any
		/// other request assigns the value from GetInt or GetValue and returns an empty string.
		/// Names ending in Paged are query-only and report "True" while the matching marker is
		/// non-empty. Names that match nothing here go to the base class.
		/// </summary>
		protected internal override async System.Threading.Tasks.Task<string> ExecuteBaseRequestAsync(CommandRequest request)
		{
			string result;
			if (request.Matches("RequestId") && request.IsQuery())
			{
				result = requestId.GetText();
			}
			else if (request.Matches("LocationURI") && request.IsQuery())
			{
				result = locationUri.GetText();
			}
			else if (request.Matches("IsVaultPaged") && request.IsQuery())
			{
				result = HasMoreVaults() ? "True" : "False";
			}
			else if (request.Matches("IsJobPaged") && request.IsQuery())
			{
				result = HasMoreJobs() ? "True" : "False";
			}
			else if (request.Matches("IsPartPaged") && request.IsQuery())
			{
				result = HasMoreParts() ? "True" : "False";
			}
			else if (request.Matches("IsMultipartUploadPaged") && request.IsQuery())
			{
				result = HasMoreUploads() ? "True" : "False";
			}
			else if (request.Matches("MaxListVaultResults"))
			{
				if (request.IsQuery())
				{
					result = maxVaultResults.ToString() ?? "";
				}
				else
				{
					// No range check is made here; BuildRequestUrl only sends a limit from 1 to
					// 999, so 0, negatives and 1000 or more send no limit parameter.
					maxVaultResults = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("MaxListJobResults"))
			{
				if (request.IsQuery())
				{
					result = maxJobResults.ToString() ?? "";
				}
				else
				{
					maxJobResults = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("MaxListPartResults"))
			{
				if (request.IsQuery())
				{
					result = maxPartResults.ToString() ?? "";
				}
				else
				{
					maxPartResults = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("MaxListMultipartUploadResults"))
			{
				if (request.IsQuery())
				{
					result = maxUploadResults.ToString() ?? "";
				}
				else
				{
					maxUploadResults = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("JobRetrievalByteRange"))
			{
				if (request.IsQuery())
				{
					result = retrievalByteRange.GetText();
				}
				else
				{
					retrievalByteRange.Set(request.GetValue());
					result = "";
				}
			}
			else if (request.Matches("JobOutputByteRange"))
			{
				if (request.IsQuery())
				{
					result = outputByteRange.GetText();
				}
				else
				{
					outputByteRange.Set(request.GetValue());
					result = "";
				}
			}
			else if (request.Matches("JobDescription"))
			{
				if (request.IsQuery())
				{
					result = jobDescription.GetText();
				}
				else
				{
					jobDescription.Set(request.GetValue());
					result = "";
				}
			}
			else if (request.Matches("JobInventoryFormat"))
			{
				if (request.IsQuery())
				{
					result = jobInventoryFormat.ToString() ?? "";
				}
				else
				{
					jobInventoryFormat = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("PartSize"))
			{
				if (request.IsQuery())
				{
					result = partSize.ToString() ?? "";
				}
				else
				{
					// Size in MiB. StartAsyncGet sends it multiplied by 1048576, and UploadPart
					// uses it to place each part's byte range.
					partSize = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("JobCompletionFilter"))
			{
				if (request.IsQuery())
				{
					result = jobCompletionFilter.ToString() ?? "";
				}
				else
				{
					jobCompletionFilter = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("JobStatusFilter"))
			{
				if (request.IsQuery())
				{
					result = jobStatusFilter.ToString() ?? "";
				}
				else
				{
					jobStatusFilter = request.GetInt();
					result = "";
				}
			}
			else if (request.Matches("URL"))
			{
				if (request.IsQuery())
				{
					result = GetUrl();
				}
				else
				{
					// Goes through the same trimming and trailing-slash removal as a direct call.
					SetEncryptionKey(request.GetValue());
					result = "";
				}
			}
			else if (request.Matches("RawRequest") || request.Matches("FullRequest"))
			{
				// Raises 602 when eG() is false, for a set as well as a query.
				if (!eG())
					throw new ApiException(602, "You must set TransferredRequest to On first.");
				if (request.IsQuery())
				{
					result = StringUtil2.GetString(c) + StringUtil2.GetString(fqq.ToArray());
				}
				else
				{
					result = "";
				}
			}
			else if (request.Matches("RawResponse") || request.Matches("FullResponse"))
			{
				if (request.IsQuery())
				{
					// Joins the status line, the header text from tL() and the body bytes with
					// CRLF between them.
					result = ReadStatusLine() + "\r\n" + tL() + "\r\n" + StringUtil2.RawString(GetResponseBytes());
				}
				else
				{
					result = "";
				}
			}
			else if (request.Matches("LastCanonicalRequest") && request.IsQuery())
			{
				result = signer.M();
			}
			else if (request.Matches("LastStringToSign") && request.IsQuery())
			{
				result = signer.H();
			}
			else
			{
				result = await base.ExecuteBaseRequestAsync(request);
			}
			return result;
		}
		public async System.Threading.Tasks.Task AbortMultipartUpload(string vault, string upload)
		{
			// Operation 16 sends DELETE to the multipart-upload path built from vault and upload
			// id; nothing is parsed from the reply.
			operation = 16;
			vaultName.Set(vault);
			uploadId.Set(upload);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task<string> StartAsyncSend(string vault, string upload)
		{
			string result = "";
			// Operation 15 sends a POST with the archive size and combined tree hash headers, then
			// returns the archive id read from the x-amz-archive-id header.
			operation = 15;
			vaultName.Set(vault);
			uploadId.Set(upload);
			ValidateVaultName(vault);
			// Must run before SendRequestAsync, because BuildHeaders reads archiveSize and
			// partHashes when it adds those headers.
			CollectPartHashes();
			await SendRequestAsync();
			result = archiveId.GetText();
			return result;
		}
		public async System.Threading.Tasks.Task<string> InitiateJob(string vault, int type, string archive, string topic)
		{
			string result = "";
			// Operation 10 posts a JSON job description chosen by type: 0 builds an
			// archive-retrieval body that uses archive, and 1 builds an inventory-retrieval body.
			// The job id comes back in the x-amz-job-id header.
			operation = 10;
			jobType = type;
			vaultName.Set(vault);
			archiveId.Set(archive);
			snsTopic.Set(topic);
			ValidateVaultName(vault);
			await SendRequestAsync();
			result = jobId.GetText();
			return result;
		}
		public async System.Threading.Tasks.Task RemoveVaultRequest(string vault)
		{
			// Operation 1 sends PUT to the vault path and keeps the Location header in
			// locationUri.
			operation = 1;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task StartAsyncList(string vault, string archive)
		{
			// Operation 9 sends DELETE to the archive path built from the vault and the archive
			// id.
			operation = 9;
			vaultName.Set(vault);
			archiveId.Set(archive);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task AddIntQueryParameter(string vault)
		{
			// Operation 7 sends DELETE to the vault's notification-configuration path;
			// ClearResults resets notificationConfig beforehand.
			operation = 7;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task LoadVaultMetadata(string vault)
		{
			// Operation 2 sends DELETE to the vault path.
			operation = 2;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task StartAsyncDelete(string vault, string job)
		{
			// Operation 11 sends GET to the job path and parses the single job at the reply root
			// into jobs, without raising the job-list event.
			operation = 11;
			vaultName.Set(vault);
			jobId.Set(job);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task GetJobOutput(string vault, string job)
		{
			// Operation 12 fetches job output; a non-empty outputByteRange is sent as a Range
			// header of the form bytes=start-end.
			operation = 12;
			vaultName.Set(vault);
			jobId.Set(job);
			ValidateVaultName(vault);
			// The transfer begins before the request and is finished in the finally block, so it
			// is closed even when SendRequestAsync throws.
			BeginTransfer(true);
			requestData.Reset();
			try
			{
				await SendRequestAsync();
			}
			finally
			{
				FinishTransfer();
			}
			TextBuffer2 contentType = new TextBuffer2();
			contentType.Set(GetHeaderValue("Content-Type"));
			// Anything other than application/octet-stream counts as text; only binary output has
			// its tree hash header kept.
			bool isText = !contentType.Contains("application/octet-stream");
			if (!isText)
			{
				treeHash.Set(GetHeaderValue("x-amz-sha256-tree-hash"));
			}
			// When neither a temp file nor a download stream is set and LocalFileStore.uz() is
			// positive, CreateLocalFile runs and the in-memory copy for that content type is
			// discarded.
			if (DownloadTempFile.Length() == 0 && DownloadStream == null)
			{
				if (LocalFileStore.uz() > 0)
				{
					CreateLocalFile();
					if (isText)
					{
						responseText.Clear();
					}
					else
					{
						requestData.Reset();
					}
				}
			}
			// A temp download is read back into requestData through ProcessFileAsync and then
			// deleted, which leaves DownloadTempFile empty for the next call.
			if (DownloadTempFile.Length() > 0)
			{
				requestData.Reset();
				responseText.Clear();
				await ProcessFileAsync(DownloadTempFile.GetText(), false, requestData, null);
				DeleteFileQuietly(DownloadTempFile.GetText());
				DownloadTempFile.Clear();
			}
		}
		public async System.Threading.Tasks.Task AddQueryParameter(string vault)
		{
			// Operation 6 sends GET to the notification-configuration path and parses the topic
			// and events into notificationConfig.
			operation = 6;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task AddStringQueryParam(string vault)
		{
			// Operation 3 sends GET to the vault path and parses the reply root as one vault,
			// which replaces the vault list.
			operation = 3;
			vaultName.Set(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task DeleteVaultJob(string vault)
		{
			// Operation 13 lists jobs and sends the completion, status, marker and limit filters
			// as query parameters.
			operation = 13;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task SetJobOptions(string vault)
		{
			// Operation 18 lists the vault's multipart uploads and pages with uploadMarker and
			// maxUploadResults.
			operation = 18;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task StartAsyncUpload(string vault, string upload)
		{
			// Operation 17 lists the parts of one upload and pages with partMarker and
			// maxPartResults; the reply also overwrites partSize.
			operation = 17;
			vaultName.Set(vault);
			uploadId.Set(upload);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task ListVaults()
		{
			// Operation 4 lists vaults; no vault name is needed because the path is /-/vaults.
			operation = 4;
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task CheckDeleteStatus(string vault)
		{
			operation = 5;
			vaultName.Set(vault);
			ValidateVaultName(vault);
			// Runs before any request is built, so a missing topic fails with 202 and nothing is
			// sent.
			CheckSnsTopic();
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task<string> StartAsyncGet(string vault, string description)
		{
			string result = "";
			// Operation 14 posts a new multipart upload with the description and part-size headers
			// and returns the id from x-amz-multipart-upload-id.
			operation = 14;
			// The total and the hash list are reset here so that the UploadPart calls that follow
			// start from zero.
			archiveSize = 0;
			partHashes.Clear();
			vaultName.Set(vault);
			archiveDescription.Set(description);
			ValidateVaultName(vault);
			await SendRequestAsync();
			result = uploadId.GetText();
			return result;
		}
		public async System.Threading.Tasks.Task<string> UploadArchive(string vault, string description)
		{
			string result = "";
			// Operation 8 sends the whole payload in one POST with its tree hash and content hash,
			// then returns the archive id header.
			operation = 8;
			vaultName.Set(vault);
			archiveDescription.Set(description);
			ValidateVaultName(vault);
			await SendRequestAsync();
			result = archiveId.GetText();
			return result;
		}
		public async System.Threading.Tasks.Task UploadPart(string vault, string upload, int number)
		{
			// The check runs before any state is changed.
			if (IsEncryptionConfigured())
			{
				throw new ApiException(601, "Encryption is not supported for multipart uploads.");
			}
			operation = 19;
			// number is used directly as a zero-based index in BuildRequestBodyAsync: part 0
			// starts at byte 0, and part n starts at n times the part size.
			partNumber = number;
			vaultName.Set(vault);
			uploadId.Set(upload);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}

		private string EncodePathSegment(string value)
		{
			// Clears the shared ExtraBuffer and lets SignatureBuilder.W write the encoded form of
			// value into it.
			ExtraBuffer.Clear();
			SignatureBuilder.W(value, ExtraBuffer);
			return ExtraBuffer.GetText();
		}
		private void ComputeArchiveTreeHash(TextBuffer2 result)
		{
			// Concatenates the raw part hashes in list order and combines them into one hex value,
			// so the order in which parts were added decides the result.
			TextBuffer2 hashes = new TextBuffer2();
			for (int index = 0; index < partHashes.Count(); index++)
			{
				hashes.Append(partHashes.Get(index), partHashes.GetItemLength(index));
			}
			CombineTreeHashes(hashes, result, true);
		}
		private void ComputeTreeHash(TextBuffer2 data, TextBuffer2 result, bool hexEncode)
		{
			TextBuffer2 remaining = new TextBuffer2();
			TextBuffer2 hashes = new TextBuffer2();
			TextBuffer2 chunk = new TextBuffer2();
			// Data is cut into 1 MiB chunks (1048576 bytes). For example, 2.5 MiB gives chunks of
			// 1 MiB, 1 MiB and 0.5 MiB, so three digests go into the combine step.
			int chunkSize = 1024 * 1024;
			remaining.Set(data.GetText(), data.Length());
			while (remaining.Length() > 0)
			{
				int length = remaining.Length() > chunkSize ? chunkSize : remaining.Length();
				chunk.Set(remaining.GetText(), length);
				// result serves as scratch for each chunk digest; CombineTreeHashes clears it
				// before writing the final value.
				SignatureBuilder.r(chunk, result);
				hashes.Append(result.GetText(), result.Length());
				// The last chunk empties remaining instead of trimming it, and that ends the loop.
				if (length == remaining.Length())
				{
					remaining.Clear();
				}
				else
				{
					remaining.RemoveStart(length);
				}
			}
			// With empty data no chunk is hashed, and the combine step receives an empty list.
			CombineTreeHashes(hashes, result, hexEncode);
		}
		private void CombineTreeHashes(TextBuffer2 hashes, TextBuffer2 result, bool hexEncode)
		{
			// Treats hashes as consecutive 32-byte digests. Each adjacent pair is replaced by the
			// digest of its 64 bytes, and an odd last digest is carried up unchanged, until one
			// digest remains. For three digests A, B and C, the first pass gives AB and C (64
			// bytes), the second gives ABC (32 bytes), and the loop stops.
			const int HashLength = 32;
			const int PairLength = 64;
			TextBuffer2 level = new TextBuffer2();
			TextBuffer2 next = new TextBuffer2();
			TextBuffer2 pair = new TextBuffer2();
			result.Clear();
			next.Set(hashes.GetText(), hashes.Length());
			while (next.Length() > HashLength)
			{
				level.Set(next.GetText(), next.Length());
				next.Clear();
				while (!(level.Length() < PairLength))
				{
					pair.Set(level.GetText(), PairLength);
					SignatureBuilder.r(pair, result);
					next.Append(result.GetText(), result.Length());
					if (PairLength == level.Length())
					{
						level.Clear();
					}
					else
					{
						level.RemoveStart(PairLength);
					}
				}
				// Appends the leftover odd digest, or nothing when the level was fully paired.
				next.Append(level.GetText(), level.Length());
			}
			// hexEncode chooses between passing the final digest through SignatureBuilder.I and
			// copying it raw; UploadPart keeps raw copies for the later archive hash.
			if (hexEncode)
			{
				SignatureBuilder.I(next, result);
			}
			else
			{
				result.Set(next.GetText(), next.Length());
			}
		}
		private void CollectPartHashes()
		{
			// With no listed parts, the total and hashes built up by UploadPart since
			// StartAsyncGet are left as they are and used instead.
			if (parts.Count == 0)
				return;
			archiveSize = 0;
			partHashes.Clear();
			for (int index = 0; index < parts.Count; index++)
			{
				PartInfo part = (PartInfo)parts[index];
				TextBuffer2 hash = new TextBuffer2();
				TextBuffer2 hexHash = new TextBuffer2();
				// archiveSize becomes the sum of the listed part sizes. Each part's tree hash text
				// goes through SignatureBuilder.U, and the output is stored in partHashes in list
				// order.
				archiveSize += part.GetSize();
				hexHash.Set(part.GetTreeHash());
				SignatureBuilder.U(hexHash, hash);
				partHashes.AddItem(hash.GetText(), hash.Length());
			}
		}
		private void CheckSnsTopic()
		{
			// Reads the value that BuildRequestBodyAsync sends as SNSTopic for operation 5 and
			// requires it, after trimming, to start with arn:aws:sns.
			TextBuffer2 topic = new TextBuffer2();
			topic.Set(notificationConfig.r());
			topic.Trim();
			if (!topic.StartsWith("arn:aws:sns"))
			{
				throw new ApiException(202, "A valid SNS Topic must be set before attempting this operation.");
			}
		}
		private void ValidateVaultName(string name)
		{
			// Accepts 1 to 255 characters made of ASCII letters, digits, '.', '-' and '_'. For
			// example "logs-a.x_b" passes, while "my vault" fails at the space with error 202
			// naming that character.
			if (name == null || GetLength(name) == 0)
				throw new ApiException(202, "Vault name cannot be empty.");
			if (GetLength(name) > 255)
				throw new ApiException(202, "Vault name is too long (must be <= 255).");

			TextBuffer2 buffer = new TextBuffer2();
			buffer.Set(name);
			for (int index = 0; index < buffer.Length(); index++)
			{
				char ch = buffer.CharAt(index);
				// The ranges 48-57, 97-122 and 65-90 are the ASCII codes of 0-9, a-z and A-Z, so
				// accented letters are rejected as well.
				bool isDigit = ch >= 48 && ch <= 57;
				bool isLetter = (ch >= 97 && ch <= 122) || (ch >= 65 && ch <= 90);
				switch (ch)
				{
				case '.':
				case '-':
				case '_':
					break;
				default:
					if (!isDigit && !isLetter)
					{
						TextBuffer2 message = new TextBuffer2();
						message.Append("Invalid character '");
						message.Append(ch);
						message.Append("' present in vault name.");
						throw new ApiException(202, message.GetText());
					}
					break;
				}
			}
		}
		private void UpdateUrl()
		{
			TextBuffer2 address = new TextBuffer2();
			address.Set("http");
			if (useHttps)
			{
				address.Append('s');
			}
			address.Append("://glacier.");
			if (region.Length() == 0)
			{
				region.Set("us-east-1");
			}
			address.Append(region.GetText());
			address.Append(".amazonaws.com");
			SetEncryptionKey(address.GetText());
		}
		private string GetCompletionFilterValue()
		{
			// Maps 1 to "true" and 2 to "false"; any other value gives empty text, and
			// BuildRequestUrl passes the result to AddHeaderIfValue for the completed parameter.
			if (jobCompletionFilter == 1)
			{
				return "true";
			}
			else if (jobCompletionFilter == 2)
			{
				return "false";
			}
			return "";
		}
		private string GetInventoryFormatValue()
		{
			// 0 is JSON and 1 is CSV, sent as Format in inventory-retrieval jobs; any other value
			// gives an empty Format.
			if (jobInventoryFormat == 0)
				return "JSON";
			else if (jobInventoryFormat == 1)
				return "CSV";
			return "";
		}
		private int ParseStatusCode(string value)
		{
			// Turns a job's StatusCode text into 1, 2 or 3; unknown or missing text becomes 0.
			if (CompareNames(value, "InProgress") == 0)
				return 1;
			else if (CompareNames(value, "Succeeded") == 0)
				return 2;
			else if (CompareNames(value, "Failed") == 0)
				return 3;
			return 0;
		}
		private string GetStatusFilterValue()
		{
			// The reverse of ParseStatusCode for the statuscode filter; 0 or any other value gives
			// empty text.
			if (jobStatusFilter == 1)
			{
				return "InProgress";
			}
			else if (jobStatusFilter == 2)
			{
				return "Succeeded";
			}
			else if (jobStatusFilter == 3)
			{
				return "Failed";
			}
			return "";
		}
		private int ParseJobAction(string value)
		{
			// InventoryRetrieval gives 1, while ArchiveRetrieval and any unknown action both give
			// 0, the same codes jobType uses in InitiateJob.
			if (CompareNames(value, "ArchiveRetrieval") == 0)
				return 0;
			else if (CompareNames(value, "InventoryRetrieval") == 0)
				return 1;
			return 0;
		}
		private int ParseEvents(string value)
		{
			// Looks for the lowercase event names in the joined Events array: archive only gives
			// 1, inventory only gives 2, and both or neither give 0.
			TextBuffer2 events = new TextBuffer2();
			events.Set(value);
			events.Trim();
			bool archiveCompleted = events.Contains("archiveretrievalcompleted");
			bool inventoryCompleted = events.Contains("inventoryretrievalcompleted");
			if (archiveCompleted && !inventoryCompleted)
				return 1;
			else if (!archiveCompleted & inventoryCompleted)
				return 2;
			else if (archiveCompleted & inventoryCompleted)
				return 0;
			return 0;
		}
		private string FormatEvents(int events)
		{
			// Builds the JSON Events array for operation 5: 1 and 2 each select one event, while 0
			// and every other value select both.
			switch (events)
			{
			case 1:
				return "[\"ArchiveRetrievalCompleted\"]";
			case 2:
				return "[\"InventoryRetrievalCompleted\"]";
			case 0:
				break;
			}

			return "[\"ArchiveRetrievalCompleted\", \"InventoryRetrievalCompleted\"]";
		}
		private long GetRangeLength(string range)
		{
			// Reads the number after the dash as end and returns end minus start plus one;
			// "0-1048575" gives 1048575 - 0 + 1 = 1048576. Without a dash past index 0, the whole
			// text is read as both end and start, which gives 1.
			TextBuffer2 buffer = new TextBuffer2();
			buffer.Set(range);
			int dash = buffer.IndexOf("-");
			if (dash > 0) {
				buffer.RemoveStart(dash + 1);
			}
			long end = buffer.ToLong();
			long start = GetRangeStart(range);

			return end - start + 1;
		}
		private long GetRangeStart(string range)
		{
			// Keeps the text before the dash; "1048576-2097151" gives 1048576.
			TextBuffer2 buffer = new TextBuffer2();
			buffer.Set(range);
			int dash = buffer.IndexOf("-");
			if (dash > 0) {
				buffer.KeepRange(0, dash);
			}
			return buffer.ToLong();
		}
		private void ConfigureSigner()
		{
			// Passes the current key values to signer.C with the service name glacier. SignRequest
			// calls this before every signature, so key changes made since the last request take
			// effect.
			signer.x();
			signer.C(GetStartByte(), GetAccountId(), "glacier");
		}

		public bool HasMoreJobs()
		{
			// A non-empty marker from the last list reply means more results remain; the same
			// value becomes the marker parameter of the next call.
			return jobMarker.Length() > 0;
		}
		public bool HasMoreUploads()
		{
			return uploadMarker.Length() > 0;
		}
		public bool HasMoreParts()
		{
			return partMarker.Length() > 0;
		}
		public bool HasMoreVaults()
		{
			return vaultMarker.Length() > 0;
		}

		private void ParseJobList()
		{
			// Stores the next-page marker, then reads each entry by 1-based index such as
			// /json/JobList/[1]/, appends it to jobs and raises the job-list event.
			TextBuffer2 path = new TextBuffer2();
			ReadPath("/json/Marker", jobMarker);
			int count = GetArrayCount("/json/JobList");
			for (int index = 0; index < count; index++)
			{
				path.Set("/json/JobList/");
				path.Append("[");
				path.AppendInt(index + 1);
				path.Append("]/");
				ParseJob(path.GetText(), false, true);
			}
		}
		private void ParseJob(string path, bool clear, bool fireEvent)
		{
			// Only the single-job reply of operation 11 clears the list here; the list path relies
			// on ClearResults.
			if (clear)
				jobs.Clear();

			FileEntry2 job = new FileEntry2();
			TextBuffer2 action = new TextBuffer2();
			TextBuffer2 archive = new TextBuffer2();
			TextBuffer2 archiveBytes = new TextBuffer2();
			TextBuffer2 archiveHash = new TextBuffer2();
			TextBuffer2 completed = new TextBuffer2();
			TextBuffer2 completionDate = new TextBuffer2();
			TextBuffer2 creationDate = new TextBuffer2();
			TextBuffer2 inventoryBytes = new TextBuffer2();
			TextBuffer2 description = new TextBuffer2();
			TextBuffer2 job_id = new TextBuffer2();
			TextBuffer2 byteRange = new TextBuffer2();
			TextBuffer2 hash = new TextBuffer2();
			TextBuffer2 topic = new TextBuffer2();
			TextBuffer2 statusCode = new TextBuffer2();
			TextBuffer2 statusMessage = new TextBuffer2();
			TextBuffer2 vaultArn = new TextBuffer2();

			// ReadValue clears each buffer first, so a field missing from the reply leaves its
			// buffer empty.
			ReadValue(path, "Action", action);
			ReadValue(path, "ArchiveId", archive);
			ReadValue(path, "ArchiveSizeInBytes", archiveBytes);
			ReadValue(path, "ArchiveSHA256TreeHash", archiveHash);
			ReadValue(path, "Completed", completed);
			ReadValue(path, "CompletionDate", completionDate);
			ReadValue(path, "CreationDate", creationDate);
			ReadValue(path, "InventorySizeInBytes", inventoryBytes);
			ReadValue(path, "JobDescription", description);
			ReadValue(path, "JobId", job_id);
			ReadValue(path, "RetrievalByteRange", byteRange);
			ReadValue(path, "SHA256TreeHash", hash);
			ReadValue(path, "SNSTopic", topic);
			ReadValue(path, "StatusCode", statusCode);
			ReadValue(path, "StatusMessage", statusMessage);
			ReadValue(path, "VaultARN", vaultArn);
			// The reply fields are stored in FileEntry2 members through the setters below. The
			// action and status texts are turned into codes first, and Completed is true only when
			// it equals "true".
			job.SetKind(ParseJobAction(action.GetText()));
			job.SetId(archive.GetText());
			job.SetTimestamp(archiveBytes.ToLong());
			job.SetName(archiveHash.GetText());
			job.SetShared(completed.IsEqual("true"));
			job.SetPathLower(completionDate.GetText());
			job.SetPathDisplay(creationDate.GetText());
			job.SetBytes(inventoryBytes.ToLong());
			job.SetContentHash(description.GetText());
			job.SetRev(job_id.GetText());
			job.SetClientModified(hash.GetText());
			job.SetServerModified(topic.GetText());
			job.SetCount(ParseStatusCode(statusCode.GetText()));
			job.SetMediaInfo(statusMessage.GetText());
			job.SetSharing(vaultArn.GetText());
			jobs.Add(job);

			if (fireEvent)
			{
				FireJobList(job.GetKind(), job.GetId(), job.GetTimestamp(), job.q(), job.IsShared(), job.GetPathLower(),
					job.S(), job.GetContentHash(), job.g(), job.K(), job.GetClientModified(),
					job.Z(), job.W(), job.GetSharing(), job.GetBytes());
			}
		}
		private void ReadArray(string path, TextBuffer2 result)
		{
			// Reads the items path[1]/ through path[n]/ and writes them joined by commas inside
			// brackets; two items a and b give [a,b]. result holds each item in turn before it
			// holds the final value.
			StringList2 values = new StringList2();
			TextBuffer2 itemPath = new TextBuffer2();

			int count = GetArrayCount(path);
			for (int index = 1; index <= count; index++)
			{
				itemPath.Set(path);
				itemPath.Append('[');
				itemPath.AppendInt(index);
				itemPath.Append(']');
				itemPath.Append('/');
				ReadPath(itemPath.GetText(), result);
				values.Add(result.GetText());
			}

			TextBuffer2 joined = new TextBuffer2();
			WriteJoinedValues(values, ",", joined);
			result.Set("[");
			result.Append(joined.GetText());
			result.Append("]");
		}
		private void ParseUploadList()
		{
			TextBuffer2 description = new TextBuffer2();
			TextBuffer2 creationDate = new TextBuffer2();
			TextBuffer2 upload = new TextBuffer2();
			TextBuffer2 partBytes = new TextBuffer2();
			TextBuffer2 vaultArn = new TextBuffer2();
			TextBuffer2 path = new TextBuffer2();
			// The field buffers are reused for every entry; ReadValue clears them, so one entry's
			// values do not carry into the next.
			ReadPath("/json/Marker", uploadMarker);
			int count = GetArrayCount("/json/UploadsList");
			for (int index = 0; index < count; index++)
			{
				UploadEntry entry = new UploadEntry();
				path.Set("/json/UploadsList/");
				path.Append("[");
				path.AppendInt(index + 1);
				path.Append("]/");
				ReadValue(path.GetText(), "ArchiveDescription", description);
				ReadValue(path.GetText(), "CreationDate", creationDate);
				ReadValue(path.GetText(), "MultipartUploadId", upload);
				ReadValue(path.GetText(), "PartSizeInBytes", partBytes);
				ReadValue(path.GetText(), "VaultARN", vaultArn);
				entry.SetPath(description.GetText());
				entry.SetTitle(creationDate.GetText());
				entry.SetToken(upload.GetText());
				entry.SetHint(vaultArn.GetText());
				// PartSizeInBytes is stored in MiB and truncated, so 4194304 becomes 4.
				entry.SetStatus((int)(partBytes.ToLong() / 1024 / 1024));
				multipartUploads.Add(entry);
				FireMultipartUploadList(entry.GetPath(), entry.GetTitle(), entry.GetToken(), entry.GetHint(), entry.GetStatus());
			}
		}
		private void ParseNotificationConfig()
		{
			TextBuffer2 events = new TextBuffer2();
			TextBuffer2 topic = new TextBuffer2();
			ReadPath("/json/SNSTopic", topic);
			ReadArray("/json/Events", events);
			notificationConfig.x(topic.GetText());
			notificationConfig.I(ParseEvents(events.GetText()));
		}
		private void ParsePartList()
		{
			TextBuffer2 description = new TextBuffer2();
			TextBuffer2 creationDate = new TextBuffer2();
			TextBuffer2 upload = new TextBuffer2();
			TextBuffer2 partBytes = new TextBuffer2();
			TextBuffer2 range = new TextBuffer2();
			TextBuffer2 hash = new TextBuffer2();
			TextBuffer2 vaultArn = new TextBuffer2();
			TextBuffer2 path = new TextBuffer2();
			// Upload-level values are read once from the reply root and copied into every part.
			ReadPath("/json/ArchiveDescription", description);
			ReadPath("/json/CreationDate", creationDate);
			ReadPath("/json/MultipartUploadId", upload);
			ReadPath("/json/Marker", partMarker);
			ReadPath("/json/PartSizeInBytes", partBytes);
			ReadPath("/json/VaultARN", vaultArn);
			// partSize is overwritten with the listed upload's part size in MiB, so 8388608 bytes
			// gives 8, and later UploadPart ranges follow it.
			partSize = (int)(partBytes.ToLong() / 1024 / 1024);
			int count = GetArrayCount("/json/Parts");
			for (int index = 0; index < count; index++)
			{
				PartInfo part = new PartInfo();
				path.Set("/json/Parts/");
				path.Append("[");
				path.AppendInt(index + 1);
				path.Append("]/");
				ReadValue(path.GetText(), "RangeInBytes", range);
				ReadValue(path.GetText(), "SHA256TreeHash", hash);
				part.SetDescription(description.GetText());
				part.SetCreationDate(creationDate.GetText());
				part.SetUploadId(upload.GetText());
				// Each part's size and start come from RangeInBytes; "1048576-2097151" gives start
				// 1048576 and size 1048576.
				part.SetSize(GetRangeLength(range.GetText()));
				part.SetStart(GetRangeStart(range.GetText()));
				part.SetVaultArn(vaultArn.GetText());
				part.SetTreeHash(hash.GetText());
				parts.Add(part);
				FirePartList(part.GetDescription(), part.GetCreationDate(), part.GetUploadId(), part.GetStart(), part.GetSize(), part.GetTreeHash(), part.GetVaultArn());
			}
		}
		private void ParseVaultList()
		{
			TextBuffer2 path = new TextBuffer2();
			// Stores the next-page marker and then adds each /json/VaultList/[i]/ entry, 1-based,
			// with its event.
			ReadPath("/json/Marker", vaultMarker);
			int count = GetArrayCount("/json/VaultList");
			for (int index = 0; index < count; index++)
			{
				path.Set("/json/VaultList/");
				path.Append("[");
				path.AppendInt(index + 1);
				path.Append("]/");
				ParseVault(path.GetText(), false, true);
			}
		}
		private void ParseVault(string path, bool clear, bool fireEvent)
		{
			// Only the single-vault reply of operation 3 clears here; list pages rely on
			// ClearResults.
			if (clear)
				vaults.Clear();

			VaultInfo vault = new VaultInfo();
			TextBuffer2 creationDate = new TextBuffer2();
			TextBuffer2 inventoryDate = new TextBuffer2();
			TextBuffer2 archiveCount = new TextBuffer2();
			TextBuffer2 size = new TextBuffer2();
			TextBuffer2 vaultArn = new TextBuffer2();
			TextBuffer2 name = new TextBuffer2();

			ReadValue(path, "CreationDate", creationDate);
			ReadValue(path, "LastInventoryDate", inventoryDate);
			ReadValue(path, "NumberOfArchives", archiveCount);
			ReadValue(path, "SizeInBytes", size);
			ReadValue(path, "VaultARN", vaultArn);
			ReadValue(path, "VaultName", name);
			vault.M(creationDate.GetText());
			vault.b(inventoryDate.GetText());
			vault.I(archiveCount.ToLong());
			vault.x(size.ToLong());
			vault.U(vaultArn.GetText());
			vault.Y(name.GetText());
			vaults.Add(vault);

			if (fireEvent)
			{
				FireVaultList(vault.C(), vault.T(), vault.K(), vault.p(), vault.H(), vault.r());
			}
		}
		private async System.Threading.Tasks.Task<int> EncryptStreamAsync(TextBuffer2 output, string fileName)
		{
			// Chooses the source in this order: a file named by fileName, then UploadStream, then,
			// when UploadStream is null and LocalFileStore.uz() is positive, the base local file
			// path. Only streams opened here are closed in finally.
			IAuthMethod stream = UploadStream;
			bool ownsStream = false;
			try {
				try {
					if (GetLength(fileName) > 0)
					{
						stream = new FileUploadStream(fileName);
						ownsStream = true;
					}
					else if (stream == null && LocalFileStore.uz() > 0)
					{
						stream = new FileUploadStream(base.GetLocalFilePath());
						ownsStream = true;
					}

					// Copies in reads of up to 64 KiB until ReadAsync returns 0, appending only
					// the bytes each read reports.
					byte[] buffer = new byte[65536];
					int read;
					while ((read = await stream.ReadAsync(buffer)) > 0)
					{
						output.AppendBytes(buffer, read);
					}
				} catch (System.Exception) {
					// Any failure, including one from opening the file, is replaced by
					// ApiException 2801, and the original exception is not kept.
					throw new ApiException(2801, "Error encrypting object.");
				}
			} finally {
				if (ownsStream && stream != null)
				{
					// Close errors are ignored so they cannot hide an earlier exception or fail a
					// read that has finished.
					try {
						stream.CloseStream();
					}	catch (System.Exception) {
					}
				}
			}
			return 0;
		}
		private void BuildHeaders()
		{
			TextBuffer2 value = new TextBuffer2();
			// Starts the header list over and always adds the x-amz-glacier-version header; the
			// operation code then picks any extra headers.
			ico.Clear();
			AddRequestHeader("x-amz-glacier-version", "2012-06-01");
			if (operation == 8)
			{
				AddRequestHeader("x-amz-archive-description", archiveDescription.GetText());
			}
			else if (operation == 12)
			{
				if (outputByteRange.Length() > 0)
				{
					value.Set("bytes=");
					value.Append(outputByteRange.GetText());
					AddRequestHeader("Range", value.GetText());
				}
			}
			else if (operation == 14)
			{
				// x-amz-part-size is in bytes, so partSize 4 gives 4194304.
				value.Append((long)partSize * 1024 * 1024);
				AddRequestHeader("x-amz-archive-description", archiveDescription.GetText());
				AddRequestHeader("x-amz-part-size", value.GetText());
			}
			else if (operation == 19)
			{
				AddRequestHeader("Content-Type", "application/octet-stream");
			}
			else if (operation == 15)
			{
				TextBuffer2 hash = new TextBuffer2();
				// archiveSize and partHashes were prepared by CollectPartHashes or by earlier
				// UploadPart calls.
				value.Append(archiveSize);
				ComputeArchiveTreeHash(hash);
				AddRequestHeader("x-amz-sha256-tree-hash", hash.GetText());
				AddRequestHeader("x-amz-archive-size", value.GetText());
			}

			HeaderParser2 parser = new HeaderParser2();
			Header header = null;
			// User header text is split on CRLF. A line with a colon starts a header whose value
			// is the trimmed text after the colon. A line without one is appended to the previous
			// header after a space, so "X-A: 1" then " 2" gives X-A: 1 2, and such a line before
			// any header is dropped.
			parser.C(otherHeaders.GetText(), "\r\n");
			parser.M(true);
			while (parser.o())
			{
				value.Set(parser.e());
				int colon = value.IndexOf(':');
				if (colon >= 0)
				{
					header = new Header();
					header.SetFromLine(value.GetText(), colon);
					value.RemoveStart(colon + 1);
					value.Trim();
					header.SetValue(value.GetText());
					ico.Add(header);
				}
				else if (header != null)
				{
					value.Trim();
					header.AppendValue(" ");
					header.AppendValue(value.GetText());
				}
			}
		}
		private void GetHttpMethod(TextBuffer2 method)
		{
			// Maps each operation code to its HTTP verb; unknown codes fall back to GET.
			switch (operation)
			{
			case 1: method.Set("PUT"); break;
			case 2: method.Set("DELETE"); break;
			case 3: method.Set("GET"); break;
			case 4: method.Set("GET"); break;
			case 5: method.Set("PUT"); break;
			case 6: method.Set("GET"); break;
			case 7: method.Set("DELETE"); break;
			case 8: method.Set("POST"); break;
			case 9: method.Set("DELETE"); break;
			case 10: method.Set("POST"); break;
			case 11: method.Set("GET"); break;
			case 12: method.Set("GET"); break;
			case 13: method.Set("GET"); break;
			case 14: method.Set("POST"); break;
			case 15: method.Set("POST"); break;
			case 16: method.Set("DELETE"); break;
			case 17: method.Set("GET"); break;
			case 18: method.Set("GET"); break;
			case 19: method.Set("PUT"); break;
			default: method.Set("GET"); break;
			}
		}
		private void ApplyHeaders()
		{
			// Writes the header list as Name: Value lines ending in CRLF and passes them to the
			// base class; SendRequestAsync calls this after SignRequest.
			TextBuffer2 headers = new TextBuffer2();
			QueryParam header = null;
			for (int index = 0; index < ico.Count; index++)
			{
				header = (QueryParam)ico[index];
				headers.Append(header.GetName());
				headers.Append(": ");
				headers.Append(header.GetValue());
				headers.Append("\r\n");
			}
			base.SetOtherHeaders(headers.GetText());
		}
		private async System.Threading.Tasks.Task BuildRequestBodyAsync()
		{
			TextBuffer2 body = new TextBuffer2();
			TextBuffer2 hash = new TextBuffer2();
			TextBuffer2 partHash = new TextBuffer2();
			// Only operations 5, 8, 10 and 19 produce a body; for the rest the body stays empty
			// but is still set as post data and hashed.
			switch (operation)
			{
			case 5:
				// The JSON is built by hand, and the topic is escaped through
				// ItemSyncClient.EscapeJson.
				body.Append("{\r\n");
				body.Append("\"SNSTopic\":\"");
				body.Append(ItemSyncClient.EscapeJson(notificationConfig.r()));
				body.Append("\",\r\n\"Events\":");
				body.Append(FormatEvents(notificationConfig.D()));
				body.Append("\r\n}");
				break;
			case 8:
				await UploadDataAsync(body);
				// The tree hash covers the full payload just read, so it can only be computed
				// after UploadDataAsync.
				ComputeTreeHash(body, hash, true);
				AddRequestHeader("x-amz-sha256-tree-hash", hash.GetText());
				break;
			case 10:
				// A jobType other than 0 or 1 leaves the body empty.
				if (jobType == 0)
				{
					body.Append("{\r\n");
					body.Append("\"Type\":\"archive-retrieval\",\r\n");
					body.Append("\"ArchiveId\":\"");
					body.Append(archiveId.GetText());
					body.Append("\",\r\n\"Description\":\"");
					body.Append(ItemSyncClient.EscapeJson(jobDescription.GetText()));
					body.Append("\",\r\n");
					// RetrievalByteRange is written only when set; otherwise the key is left out.
					if (retrievalByteRange.Length() > 0)
					{
						body.Append("\"RetrievalByteRange\":\"");
						body.Append(retrievalByteRange.GetText());
						body.Append("\",\r\n");
					}
					body.Append("\"SNSTopic\":\"");
					body.Append(ItemSyncClient.EscapeJson(snsTopic.GetText()));
					body.Append("\"\r\n}");
				}
				else if (jobType == 1)
				{
					body.Append("{\r\n");
					body.Append("\"Type\":\"inventory-retrieval\",\r\n");
					body.Append("\"Description\":\"");
					body.Append(ItemSyncClient.EscapeJson(jobDescription.GetText()));
					body.Append("\",\r\n\"Format\":\"");
					body.Append(GetInventoryFormatValue());
					body.Append("\",\r\n\"SNSTopic\":\"");
					body.Append(ItemSyncClient.EscapeJson(snsTopic.GetText()));
					body.Append("\"\r\n}");
				}
				break;
			case 19:
				{
				await UploadDataAsync(body);
				long partBytes = (long)partSize * 1024 * 1024;
				long rangeStart = partNumber * partBytes;
				long rangeEnd = body.Length() + rangeStart - 1;
				// The running total and the raw part hash are kept for StartAsyncSend, which
				// combines them when no listed parts exist.
				archiveSize = archiveSize + body.Length();
				ComputeTreeHash(body, partHash, false);
				partHashes.AddItem(partHash.GetText(), partHash.Length());
				SignatureBuilder.I(partHash, hash);
				AddRequestHeader("x-amz-sha256-tree-hash", hash.GetText());
				// partHash is reused to build the Content-Range text once its hash has been
				// stored.
				partHash.Set("bytes ");
				partHash.Append(rangeStart);
				partHash.Append("-");
				partHash.Append(rangeEnd);
				partHash.Append("/*");
				AddRequestHeader("Content-Range", partHash.GetText());
				}
				break;
			}
			SetPostData(StringUtil2.RawBytes(body.GetText()));
			// payloadHash is written here and read by SignRequest, so the body must be built
			// before signing.
			SignatureBuilder.S(body, payloadHash);
			if (operation == 8 || operation == 19)
			{
				AddRequestHeader("x-amz-content-sha256", payloadHash.GetText());
			}
		}
		private void BuildRequestUrl(TextBuffer2 path)
		{
			// AdditionalHeaders collects this request's query parameters and is cleared first. Any
			// query already in url is split on & and moved into it, so ?a=1&b= gives a=1 and b
			// with an empty value.
			AdditionalHeaders.Clear();
			path.Set(GetUrl());
			int queryIndex = path.IndexOf('?');
			if (queryIndex > -1)
			{
				StringList2 pairs = new StringList2();
				ParseValues(path.SubstringFrom(queryIndex + 1), "&", pairs);
				path.KeepRange(0, queryIndex);
				TextBuffer2 name = new TextBuffer2();
				TextBuffer2 value = new TextBuffer2();
				for (int index = 0; index < pairs.Count(); index++)
				{
					name.Set(pairs.Get(index));
					int equals = name.IndexOf('=');
					if (equals > 0 && equals < name.Length() - 1)
					{
						value.Set(name.SubstringFrom(equals + 1));
					}
					else
					{
						value.Clear();
					}
					name.KeepRange(0, equals);
					AddHeader(name.GetText(), value.GetText());
				}
			}

			// Bracketed placeholders are appended here and replaced after the switch, so each
			// operation only states which ids its path uses.
			switch (operation)
			{
			case 1:
			case 2:
			case 3:
				path.Append("/-/vaults/[VAULTNAME]");
				break;
			case 4:
				path.Append("/-/vaults");
				AddHeaderIfValue("marker", vaultMarker.GetText());
				// The limit is sent only for values from 1 to 999; the default 1000 and any value
				// outside that range send no limit.
				if (maxVaultResults > 0 && maxVaultResults < 1000) {
					AddHeaderInt("limit", maxVaultResults);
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
				AddHeaderIfValue("completed", GetCompletionFilterValue());
				AddHeaderIfValue("marker", jobMarker.GetText());
				AddHeaderIfValue("statuscode", GetStatusFilterValue());
				if (maxJobResults > 0 && maxJobResults < 1000) {
					AddHeaderInt("limit", maxJobResults);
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
				AddHeaderIfValue("marker", uploadMarker.GetText());
				if (maxUploadResults > 0 && maxUploadResults < 1000) {
					AddHeaderInt("limit", maxUploadResults);
				}
				break;
			case 15:
			case 16:
			case 19:
				path.Append("/-/vaults/[VAULTNAME]/multipart-uploads/[MULUPLOADID]");
				break;
			case 17:
				path.Append("/-/vaults/[VAULTNAME]/multipart-uploads/[MULUPLOADID]");
				AddHeaderIfValue("marker", partMarker.GetText());
				if (maxPartResults > 0 && maxPartResults < 1000) {
					AddHeaderInt("limit", maxPartResults);
				}
				break;
			}

			// Each id is encoded by EncodePathSegment before it replaces its placeholder.
			path.Replace("[VAULTNAME]", EncodePathSegment(vaultName.GetText()));
			path.Replace("[ARCHIVEID]", EncodePathSegment(archiveId.GetText()));
			path.Replace("[JOBID]", EncodePathSegment(jobId.GetText()));
			path.Replace("[MULUPLOADID]", EncodePathSegment(uploadId.GetText()));

			// Parameters are appended in the order they were added, the first after ? and the rest
			// after &, with names and values URL-encoded; marker M and limit 50 give
			// ?marker=M&limit=50.
			for (int index = 0; index < AdditionalHeaders.Count; index++)
			{
				QueryParam param = (QueryParam)AdditionalHeaders[index];
				path.Append(index > 0 ? '&' : '?');
				path.AppendUrlEncoded(param.GetName());
				path.Append('=');
				path.AppendUrlEncoded(param.GetValue());
			}
		}
		private async System.Threading.Tasks.Task UploadDataAsync(TextBuffer2 body)
		{
			TextBuffer2 tempFile = new TextBuffer2();
			// Picks the payload source in this order: encryption through a temp file,
			// UploadStream, the local file, then requestData.
			if (IsEncryptionConfigured())
			{
				// The processed data is written to a generated temp path, read back into body, and
				// the temp file is then deleted.
				GenerateTempPath(tempFile);
				await ProcessFileAsync(tempFile.GetText(), true, requestData, UploadStream);
				await EncryptStreamAsync(body, tempFile.GetText());
				DeleteFileQuietly(tempFile.GetText());
			}
			else if (UploadStream != null)
			{
				await EncryptStreamAsync(body, "");
			}
			else if (LocalFileStore.uz() > 0)
			{
				FileInfo file = new FileInfo(base.GetLocalFilePath());
				// Fails with 611 when file.Y() is false, before any reading starts.
				if (!file.Y())
				{
					throw new ApiException(611, "Cannot open file \"" + base.GetLocalFilePath() + "\" for reading.");
				}
				await EncryptStreamAsync(body, "");
			}
			else
			{
				body.AppendBytes(requestData.GetBytes());
			}
			// Progress starts with the final body length, once the whole payload is in memory.
			BeginNestedProgress(body.Length());
		}
		private void ClearResults()
		{
			// Runs before the URL is built, so the markers it checks still hold the value about to
			// be sent. For paged lists the old items are kept only when AccumulatePages is set and
			// a marker is present, so each page appends; otherwise the list is cleared.
			switch (operation)
			{
			case 1:
				locationUri.Clear();
				break;
			case 4:
				if (!AccumulatePages || vaultMarker.Length() == 0)
				{
					vaults.Clear();
				}
				break;
			case 3:
				vaults.Clear();
				break;
			case 6:
			case 7:
				notificationConfig.K();
				break;
			case 8:
				locationUri.Clear();
				archiveId.Clear();
				break;
			case 10:
				locationUri.Clear();
				jobId.Clear();
				break;
			case 11:
				jobs.Clear();
				break;
			case 13:
				if (!AccumulatePages || jobMarker.Length() == 0)
				{
					jobs.Clear();
				}
				break;
			case 14:
				locationUri.Clear();
				uploadId.Clear();
				parts.Clear();
				break;
			case 17:
				if (!AccumulatePages || partMarker.Length() == 0)
				{
					parts.Clear();
				}
				break;
			case 18:
				if (!AccumulatePages || uploadMarker.Length() == 0)
				{
					multipartUploads.Clear();
				}
				break;
			case 15:
				locationUri.Clear();
				archiveId.Clear();
				break;
			}
			// requestId is cleared for every operation, so a failed request does not show the
			// previous id.
			requestId.Clear();
		}
		private void ReadResponseText(TextBuffer2 text)
		{
			text.AppendBytes(GetResponseBytes());
		}
		private void GetRegionFromUrl(string address, TextBuffer2 result)
		{
			try
			{
				result.Set(address);
				result.Trim();
				result.KeepRange(result.IndexOf("glacier.") + 8, result.IndexOf(".amazonaws.com"));
			}
			catch
				(System.Exception) {
				result.Set(region.Length() > 0 ? region.GetText() : "us-east-1");
			}
		}
		private void SignRequest(string method, string requestUrl)
		{
			TextBuffer2 regionName = new TextBuffer2();
			TextBuffer2 authorization = new TextBuffer2();

			// The region comes from the final request URL, and the signer is reconfigured from the
			// current keys. signer.n then writes the authorization value from the method, URL,
			// query parameters, headers and payload hash.
			GetRegionFromUrl(requestUrl, regionName);
			ConfigureSigner();
			signer.n(false, method, regionName.GetText(), requestUrl, AdditionalHeaders, ico, payloadHash.GetText(), authorization);
			SetAuthorizationValue(authorization.GetText());
		}
		private async System.Threading.Tasks.Task SendRequestAsync()
		{
			TextBuffer2 contentType = new TextBuffer2();
			TextBuffer2 path = new TextBuffer2();
			TextBuffer2 method = new TextBuffer2();
			// Order matters: ClearResults reads the markers before the URL uses them, and
			// BuildHeaders resets the header list to which BuildRequestBodyAsync then adds hash
			// headers. Signing needs the finished query, headers and payloadHash, and ApplyHeaders
			// runs after signing.
			ClearResults();
			BuildRequestUrl(path);
			BuildHeaders();
			await BuildRequestBodyAsync();
			try
			{
				GetHttpMethod(method);
				SignRequest(method.GetText(), path.GetText());
				ApplyHeaders();
				await ExecuteRequestAsync(method, path.GetText());
			}	finally
			{
				// EndProgress runs whether or not the request throws; on an exception the parsing
				// below is skipped and the error propagates.
				EndProgress();
			}
			// The request id header is stored for every operation; each operation then reads its
			// own results from headers or the parsed body.
			requestId.Set(GetHeaderValue("x-amzn-RequestId"));
			switch (operation)
			{
			case 1:
				locationUri.Set(GetHeaderValue("Location"));
				break;
			case 2:
				break;
			case 3:
				ParseVault("/json/", true, false);
				break;
			case 4:
				ParseVaultList();
				break;
			case 5:
				break;
			case 6:
				ParseNotificationConfig();
				break;
			case 7:
				break;
			case 8:
				locationUri.Set(GetHeaderValue("Location"));
				archiveId.Set(GetHeaderValue("x-amz-archive-id"));
				break;
			case 9:
				break;
			case 10:
				locationUri.Set(GetHeaderValue("Location"));
				jobId.Set(GetHeaderValue("x-amz-job-id"));
				break;
			case 11:
				ParseJob("/json/", true, false);
				break;
			case 12:
				contentType.Set(GetHeaderValue("Content-Type"));
				// Binary output is read into requestData along with its tree hash, unless
				// encryption is configured; text output goes to responseText and requestData is
				// emptied.
				if (contentType.Contains("application/octet-stream"))
				{
					if (!IsEncryptionConfigured())
					{
						ReadBodyBytes(requestData);
						responseText.Clear();
						treeHash.Set(GetHeaderValue("x-amz-sha256-tree-hash"));
					}
				}
				else
				{
					ReadResponseText(responseText);
					requestData.Reset();
				}
				break;
			case 13:
				ParseJobList();
				break;
			case 14:
				locationUri.Set(GetHeaderValue("Location"));
				uploadId.Set(GetHeaderValue("x-amz-multipart-upload-id"));
				break;
			case 15:
				locationUri.Set(GetHeaderValue("Location"));
				archiveId.Set(GetHeaderValue("x-amz-archive-id"));
				break;
			case 16:
				break;
			case 17:
				ParsePartList();
				break;
			case 18:
				ParseUploadList();
				break;
			case 19:
				treeHash.Set(GetHeaderValue("x-amz-sha256-tree-hash"));
				break;
			}
		}
		private async System.Threading.Tasks.Task ExecuteRequestAsync(TextBuffer2 method, string path)
		{
			// Both parsers are reset before each request so that a reply cannot be read with the
			// previous reply's data.
			isJson = false;
			jsonReader.Reset();
			jsonReader.SetJsonMode(true);
			xmlParser.ia();
			xmlParser.jp(true);

			ApiException error = null;
			try
			{
				if (method.EqualsIgnoreCase("GET"))
				{
					await GetAsync(path);
				}
				else if (method.EqualsIgnoreCase("POST"))
				{
					// POST takes its target from SetUrl rather than from a path argument.
					SetUrl(path);
					await PostAsync();
				}
				else if (method.EqualsIgnoreCase("PUT"))
				{
					await PutAsync(path);
				}
				else if (method.EqualsIgnoreCase("DELETE"))
				{
					await DeleteAsync(path);
				}
				else if (method.EqualsIgnoreCase("HEAD"))
				{
					await HeadAsync(path);
				}
			}	catch (ApiException ex) {
					error = ex;
			}
			// On failure the reply body is searched for a JSON code and message or an XML Code and
			// Message, joined as code, colon, message. With no such text the original exception is
			// rethrown; otherwise ApiException 600 carries the server's text.
			if (error != null)
			{
				TextBuffer2 body = new TextBuffer2();
				TextBuffer2 message = new TextBuffer2();
				body.AppendBytes(GetResponseBytes());
				if (body.Length() > 0)
				{
					isJson = IsJsonResponse();
					if (isJson)
					{
						await jsonReader.ParseAsync(body.GetText());
						TextBuffer2 value = new TextBuffer2();
						ReadPath("/json/code", value);
						if (value.Length() > 0)
						{
							message.Set(value.GetText());
							message.Append(':');
						}
						value.Clear();
						ReadPath("/json/message", value);
						message.Append(value.GetText());
					} else if (IsXmlResponse())
					{
						await xmlParser.jM(body.GetText());
						if (xmlParser.jn("/Code"))
						{
							xmlParser.jz("/Code");
							message.Set(xmlParser.iX());
							message.Append(':');
						}
						if (xmlParser.jn("/Message"))
						{
							xmlParser.jz("/Message");
							message.Append(xmlParser.iX());
						}
					}
				}
				if (message.Length() == 0)
					throw error;
				throw new ApiException(600, message.GetText());
			}
			else
			{
				// On success isJson records whether the Content-Type contains /json, so ReadPath
				// and GetArrayCount later query the matching parser; a reply that is neither JSON
				// nor XML is not parsed.
				isJson = IsJsonResponse();
				if (isJson)
				{
					await jsonReader.ParseAsync(StringUtil2.RawString(GetResponseBytes()));
				}
				else if (IsXmlResponse())
				{
					await xmlParser.jM(StringUtil2.RawString(GetResponseBytes()));
				}
			}
		}
		private bool IsJsonResponse()
		{
			TextBuffer2 contentType = new TextBuffer2();
			contentType.Set(GetHeaderValue("Content-Type"));
			// Matches any Content-Type containing /json, such as application/json.
			return contentType.Contains("/json");
		}
		private bool IsXmlResponse()
		{
			TextBuffer2 contentType = new TextBuffer2();
			contentType.Set(GetHeaderValue("Content-Type"));
			return contentType.Contains("/xml");
		}
		private void ReadValue(string path, string name, TextBuffer2 result)
		{
			TextBuffer2 fullPath = new TextBuffer2();
			fullPath.Append(path);
			fullPath.Append(name);
			ReadPath(fullPath.GetText(), result);
		}
		private void ReadPath(string path, TextBuffer2 result)
		{
			// result is cleared first, so a path missing from the reply gives empty text, and a
			// JSON null is also turned into empty text. isJson decides which parser is queried.
			result.Clear();
			if (isJson)
			{
				if (jsonReader.HasXPath(path))
				{
					jsonReader.SelectXPath(path);
					result.Set(jsonReader.GetXJson());
					if (result.EqualsIgnoreCase("null"))
					{
						result.Clear();
					}
					result.Append('"');
				}
			}
			else if (xmlParser.jn(path))
			{
				xmlParser.jz(path);
				result.Set(xmlParser.iX());
			}
		}
		private int GetArrayCount(string path)
		{
			// Selects the array node and returns its child count from whichever parser isJson
			// chose.
			if (isJson)
			{
				jsonReader.SelectXPath(path);
				return jsonReader.GetChildCount();
			}
			else
			{
				xmlParser.jz(path);
				return xmlParser.iQ();
			}
		}
		protected internal override async System.Threading.Tasks.Task SendChunkAsync(string name, int count, byte[] data, int partOffset, bool isLastPart)
		{
		}
		protected internal override async System.Threading.Tasks.Task ReportErrorAsync(TextBuffer2 text)
		{
		}
		protected internal override async System.Threading.Tasks.Task SendBodyAsync(TextBuffer2 body)
		{
		}

		public void FireJobList(int action, string archive, long archiveBytes, string archiveHash, bool completed, string completionDate, string creationDate, string description, string job, string topic, string hash, int statusCode, string statusMessage, string vaultArn, long inventoryBytes)
		{
			// Forwards the event only when the constructor's owner was a ClientListener; otherwise
			// the event is dropped.
			if (listener != null)
			{
				listener.FireJobList(action, archive, archiveBytes, archiveHash, completed, completionDate, creationDate, description, job, topic, hash, statusCode, statusMessage, vaultArn, inventoryBytes);
			}
		}
		public void FirePartList(string description, string creationDate, string upload, long length, long start, string hash, string vaultArn)
		{
			if (listener != null)
			{
				listener.FirePartList(description, creationDate, upload, length, start, hash, vaultArn);
			}
		}
		public void FireVaultList(string creationDate, string inventoryDate, string vaultArn, string name, int archiveCount, long size)
		{
			if (listener != null)
			{
				listener.FireVaultList(creationDate, inventoryDate, vaultArn, name, archiveCount, size);
			}
		}
		public void FireMultipartUploadList(string description, string creationDate, string upload, string vaultArn, int partSizeMb)
		{
			if (listener != null)
			{
				listener.FireMultipartUploadList(description, creationDate, upload, vaultArn, partSizeMb);
			}
		}

		/// <summary>
		/// Result lists filled by the parse methods and exposed by getters; ClearResults decides
		/// per operation whether a new request empties them.
		/// </summary>
		private ObjectList2 jobs = new ObjectList2();
		private ObjectList2 multipartUploads = new ObjectList2();
		private ObjectList2 parts = new ObjectList2();
		private ObjectList2 vaults = new ObjectList2();
		private NotificationConfig notificationConfig = new NotificationConfig();
		private TextBuffer2 requestId = new TextBuffer2();
		private ByteBuffer2 requestData = new ByteBuffer2();
		private TextBuffer2 responseText = new TextBuffer2();
		/// <summary>
		/// Next-page markers read from list replies; empty means the last page was reached.
		/// </summary>
		private TextBuffer2 vaultMarker = new TextBuffer2();
		private TextBuffer2 jobMarker = new TextBuffer2();
		private TextBuffer2 partMarker = new TextBuffer2();
		private TextBuffer2 uploadMarker = new TextBuffer2();
		private TextBuffer2 archiveId = new TextBuffer2();
		private TextBuffer2 snsTopic = new TextBuffer2();
		private TextBuffer2 vaultName = new TextBuffer2();
		private TextBuffer2 archiveDescription = new TextBuffer2();
		private TextBuffer2 treeHash = new TextBuffer2();
		private TextBuffer2 uploadId = new TextBuffer2();
		private TextBuffer2 jobId = new TextBuffer2();
		private TextBuffer2 retrievalByteRange = new TextBuffer2();
		private TextBuffer2 outputByteRange = new TextBuffer2();
		private TextBuffer2 jobDescription = new TextBuffer2();
		/// <summary>
		/// Body hash from SignatureBuilder.S, written by BuildRequestBodyAsync and read by
		/// SignRequest.
		/// </summary>
		private TextBuffer2 payloadHash = new TextBuffer2();
		private TextBuffer2 locationUri = new TextBuffer2();
		/// <summary>
		/// Raw per-part tree hashes in the order they were added; ComputeArchiveTreeHash combines
		/// them into the archive hash.
		/// </summary>
		private StringList2 partHashes = new StringList2();
		private TextBuffer2 url = new TextBuffer2();
		private TextBuffer2 otherHeaders = new TextBuffer2();
		private TextBuffer2 region = new TextBuffer2();
		private TextBuffer2 accessKey = new TextBuffer2();
		private TextBuffer2 secretKey = new TextBuffer2();

		private int jobCompletionFilter;
		private int jobStatusFilter;
		/// <summary>
		/// Code from 1 to 19 set by each public action; it selects the path, verb, headers, body,
		/// result clearing and parsing for the next SendRequestAsync.
		/// </summary>
		private int operation;
		private int jobType;
		private int partNumber;
		/// <summary>
		/// Page limits; only values from 1 to 999 are sent.
		/// </summary>
		private int maxVaultResults;
		private int maxJobResults;
		private int maxPartResults;
		private int maxUploadResults;
		private int jobInventoryFormat;
		/// <summary>
		/// Part size in MiB, default 1.
		/// </summary>
		private int partSize;
		/// <summary>
		/// Sum of part sizes in bytes, sent as the archive-size header.
		/// </summary>
		private long archiveSize;
		private bool useHttps;
		private ClientListener listener = null;
		private SignatureBuilder signer;
		private XmlTextParser xmlParser;
		private XmlReader jsonReader;
		/// <summary>
		/// Set from each response's Content-Type; it picks the parser that ReadPath and
		/// GetArrayCount query.
		/// </summary>
		private bool isJson;
	}
}
