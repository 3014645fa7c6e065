using CloudStorage;

namespace CloudStorage
{
	internal sealed class GlacierApiClient : TransferBase
	{
		// constructor
		public GlacierApiClient(object owner, object context) : base(owner, context)
		{
			if (owner is ClientListener)
				listener = (ClientListener)owner;
			signer = new SignatureBuilder(context);
			xmlParser = new XmlTextParser(null, this);
			jsonReader = new XmlReader(null, this);
			ResetState();
		}

		// private methods
		private void ResetState()
		{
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
			useHttps = true;
			isJson = false;
			jobs.Clear();
			multipartUploads.Clear();
			parts.Clear();
			vaults.Clear();
			notificationConfig.K();
			requestId.D();
			requestData.l();
			responseText.D();
			vaultMarker.D();
			jobMarker.D();
			partMarker.D();
			uploadMarker.D();
			archiveId.D();
			snsTopic.D();
			vaultName.D();
			archiveDescription.D();
			treeHash.D();
			uploadId.D();
			jobId.D();
			retrievalByteRange.D();
			outputByteRange.D();
			jobDescription.D();
			locationUri.D();
			otherHeaders.D();
			accessKey.D();
			secretKey.D();
			SetRegion("us-east-1");
			mB(64000);
			iS(1);
			ConfigureSigner();
		}

		// public methods
		public string GetStartByte()
		{
			return accessKey.K();
		}
		public void SetLocalFile(string value)
		{
			accessKey.S(value);
			accessKey.x();
		}
		public byte[] GetAutoClose()
		{
			return requestData.b();
		}
		public void SetData(byte[] value)
		{
			requestData.I(value);
		}
		public string GetUrl()
		{
			return url.K();
		}
		public void SetEncryptionKey(string value)
		{
			url.S(value);
			url.I();
			// A trailing slash is removed so appended paths do not produce a double slash.
			if (url.ee("/")) 
			{
				url.n(0, url.W() - 1);
			}
		}
		public byte[] GetEncryptionAlgorithm()
		{
			return StringUtil2.Vu(responseText.K());
		}
		public ObjectList2 GetRequestPath()
		{
			return jobs;
		}
		public string GetJobMarker()
		{
			return jobMarker.K();
		}
		public void SetJobMarker(string value)
		{
			jobMarker.S(value);
		}
		public string GetEncryptionKdf()
		{
			return uploadMarker.K();
		}
		public void SetUploadMarker(string value)
		{
			uploadMarker.S(value);
		}
		public ObjectList2 GetLocalFilePath()
		{
			return multipartUploads;
		}
		public NotificationConfig GetNotificationConfig()
		{
			return notificationConfig;
		}
		public void SetNotificationConfig(NotificationConfig value)
		{
			notificationConfig = value;
		}
		public string GetProgressStep()
		{
			return otherHeaders.K();
		}
		public void SetOtherHeaders(string value)
		{
			otherHeaders.S(value);
		}
		public string GetPartMarker()
		{
			return partMarker.K();
		}
		public void SetPartMarker(string value)
		{
			partMarker.S(value);
		}
		public ObjectList2 GetVaultListValue()
		{
			return parts;
		}
		public string ThrowIfInterrupted()
		{
			return region.K();
		}
		public void SetRegion(string value)
		{
			region.S(value);
			// Region names are lowered before matching, so "EU" and "eu" both select eu-west-1; an
			// empty value selects us-east-1.
			region.Y();
			if (region.W() == 0)
			{
				region.S("us-east-1");
			}
			else if (region.Z("eu"))
			{
				region.S("eu-west-1");
			}
			// The endpoint URL is rebuilt from region and scheme each time either changes.
			UpdateUrl();
		}
		public string GetAccountId()
		{
			return secretKey.K();
		}
		public void SetAccountId(string value)
		{
			secretKey.S(value);
			secretKey.x();
		}
		public bool GetUseHttps()
		{
			return useHttps;
		}
		public void SetUseHttps(bool value)
		{
			useHttps = value;
			UpdateUrl();
		}
		public ObjectList2 GetVaultList()
		{
			return vaults;
		}
		public string GetVaultMarker()
		{
			return vaultMarker.K();
		}
		public void SetVaultMarker(string value)
		{
			vaultMarker.S(value);
		}

		// TransferBase class override methods
		public override async System.Threading.Tasks.Task ExecuteBaseAsync()
		{
			await base.ExecuteBaseAsync();
			// State returns to defaults after the base reset, so keys, markers and lists do not
			// carry over.
			ResetState();
		}

		protected internal override async System.Threading.Tasks.Task<string> ExecuteBaseRequestAsync(CommandRequest request)
		{
			string result;
			if (request.H("RequestId") && request.a())
			{
				result = requestId.K();
			}
			else if (request.H("LocationURI") && request.a())
			{
				result = locationUri.K();
			}
			else if (request.H("IsVaultPaged") && request.a())
			{
				result = HasMoreVaults() ? "True" : "False";
			}
			else if (request.H("IsJobPaged") && request.a())
			{
				result = HasMoreJobs() ? "True" : "False";
			}
			else if (request.H("IsPartPaged") && request.a())
			{
				result = HasMoreParts() ? "True" : "False";
			}
			else if (request.H("IsMultipartUploadPaged") && request.a())
			{
				result = HasMoreUploads() ? "True" : "False";
			}
			else if (request.H("MaxListVaultResults"))
			{
				if (request.a())
				{
					result = maxVaultResults.ToString() ?? "";
				}
				else
				{
					maxVaultResults = request.J();
					result = "";
				}
			}
			else if (request.H("MaxListJobResults"))
			{
				if (request.a())
				{
					result = maxJobResults.ToString() ?? "";
				}
				else
				{
					maxJobResults = request.J();
					result = "";
				}
			}
			else if (request.H("MaxListPartResults"))
			{
				if (request.a())
				{
					result = maxPartResults.ToString() ?? "";
				}
				else
				{
					maxPartResults = request.J();
					result = "";
				}
			}
			else if (request.H("MaxListMultipartUploadResults"))
			{
				if (request.a())
				{
					result = maxUploadResults.ToString() ?? "";
				}
				else
				{
					maxUploadResults = request.J();
					result = "";
				}
			}
			else if (request.H("JobRetrievalByteRange"))
			{
				if (request.a())
				{
					result = retrievalByteRange.K();
				}
				else
				{
					retrievalByteRange.S(request.U());
					result = "";
				}
			}
			else if (request.H("JobOutputByteRange"))
			{
				if (request.a())
				{
					result = outputByteRange.K();
				}
				else
				{
					outputByteRange.S(request.U());
					result = "";
				}
			}
			else if (request.H("JobDescription"))
			{
				if (request.a())
				{
					result = jobDescription.K();
				}
				else
				{
					jobDescription.S(request.U());
					result = "";
				}
			}
			else if (request.H("JobInventoryFormat"))
			{
				if (request.a())
				{
					result = jobInventoryFormat.ToString() ?? "";
				}
				else
				{
					jobInventoryFormat = request.J();
					result = "";
				}
			}
			else if (request.H("PartSize"))
			{
				if (request.a())
				{
					result = partSize.ToString() ?? "";
				}
				else
				{
					partSize = request.J();
					result = "";
				}
			}
			else if (request.H("JobCompletionFilter"))
			{
				if (request.a())
				{
					result = jobCompletionFilter.ToString() ?? "";
				}
				else
				{
					jobCompletionFilter = request.J();
					result = "";
				}
			}
			else if (request.H("JobStatusFilter"))
			{
				if (request.a())
				{
					result = jobStatusFilter.ToString() ?? "";
				}
				else
				{
					jobStatusFilter = request.J();
					result = "";
				}
			}
			else if (request.H("URL"))
			{
				if (request.a())
				{
					result = GetUrl();
				}
				else
				{
					SetEncryptionKey(request.U());
					result = "";
				}
			}
			else if (request.H("RawRequest") || request.H("FullRequest"))
			{
				if (!eG())
					throw new ApiException(602, "You must set TransferredRequest to On first.");
				if (request.a())
				{
					result = StringUtil2.VY(c) + StringUtil2.VY(fqq.M());
				}
				else
				{
					result = "";
				}
			}
			else if (request.H("RawResponse") || request.H("FullResponse"))
			{
				if (request.a())
				{
					result = te() + "\r\n" + tL() + "\r\n" + StringUtil2.Vm(tb());
				}
				else
				{
					result = "";
				}
			}
			else if (request.H("LastCanonicalRequest") && request.a())
			{
				result = signer.M();
			}
			else if (request.H("LastStringToSign") && request.a())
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
			operation = 16;
			vaultName.S(vault);
			uploadId.S(upload);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task<string> StartAsyncSend(string vault, string upload)
		{
			string result = "";
			operation = 15;
			vaultName.S(vault);
			uploadId.S(upload);
			ValidateVaultName(vault);
			CollectPartHashes();
			await SendRequestAsync();
			result = archiveId.K();
			return result;
		}
		public async System.Threading.Tasks.Task<string> InitiateJob(string vault, int type, string archive, string topic)
		{
			string result = "";
			operation = 10;
			jobType = type;
			vaultName.S(vault);
			archiveId.S(archive);
			snsTopic.S(topic);
			ValidateVaultName(vault);
			await SendRequestAsync();
			result = jobId.K();
			return result;
		}
		public async System.Threading.Tasks.Task RemoveVaultRequest(string vault)
		{
			operation = 1;
			vaultName.S(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task StartAsyncList(string vault, string archive)
		{
			operation = 9;
			vaultName.S(vault);
			archiveId.S(archive);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task AddIntQueryParameter(string vault)
		{
			operation = 7;
			vaultName.S(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task LoadVaultMetadata(string vault)
		{
			operation = 2;
			vaultName.S(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task StartAsyncDelete(string vault, string job)
		{
			operation = 11;
			vaultName.S(vault);
			jobId.S(job);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task GetJobOutput(string vault, string job)
		{
			operation = 12;
			vaultName.S(vault);
			jobId.S(job);
			ValidateVaultName(vault);
			// Output is streamed to a file or stream when one is configured, and the transfer is
			// always finished even if the request fails.
			BeginTransfer(true);
			requestData.l();
			try
			{
				await SendRequestAsync();
			}
			finally
			{
				FinishTransfer();
			}
			TextBuffer2 contentType = new TextBuffer2();
			contentType.S(GetHeaderValue("Content-Type"));
			// Anything other than an octet-stream reply, such as JSON inventory, is kept as text
			// rather than bytes.
			bool isText = !contentType.eJ("application/octet-stream");
			if (!isText)
			{
				treeHash.S(GetHeaderValue("x-amz-sha256-tree-hash"));
			}
			if (DownloadTempFile.W() == 0 && DownloadStream == null)
			{
				if (LocalFileStore.uz() > 0)
				{
					CreateLocalFile();
					if (isText)
					{
						responseText.D();
					}
					else
					{
						requestData.l();
					}
				}
			}
			if (DownloadTempFile.W() > 0)
			{
				requestData.l();
				responseText.D();
				// The downloaded temporary file is read back into the data buffer and then
				// deleted.
				await ProcessFileAsync(DownloadTempFile.K(), false, requestData, null);
				DeleteFileQuietly(DownloadTempFile.K());
				DownloadTempFile.D();
			}
		}
		public async System.Threading.Tasks.Task AddQueryParameter(string vault)
		{
			operation = 6;
			vaultName.S(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task AddStringQueryParam(string vault)
		{
			operation = 3;
			vaultName.S(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task DeleteVaultJob(string vault)
		{
			operation = 13;
			vaultName.S(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task SetJobOptions(string vault)
		{
			operation = 18;
			vaultName.S(vault);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task StartAsyncUpload(string vault, string upload)
		{
			operation = 17;
			vaultName.S(vault);
			uploadId.S(upload);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task ListVaults()
		{
			operation = 4;
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task CheckDeleteStatus(string vault)
		{
			operation = 5;
			vaultName.S(vault);
			ValidateVaultName(vault);
			// Setting the notification configuration requires the topic to begin with
			// "arn:aws:sns", compared after lowering.
			CheckSnsTopic();
			await SendRequestAsync();
		}
		public async System.Threading.Tasks.Task<string> StartAsyncGet(string vault, string description)
		{
			string result = "";
			operation = 14;
			archiveSize = 0;
			// Starting a multipart upload resets the running size and part hashes that later
			// UploadPart calls fill.
			partHashes.Y();
			vaultName.S(vault);
			archiveDescription.S(description);
			ValidateVaultName(vault);
			await SendRequestAsync();
			result = uploadId.K();
			return result;
		}
		public async System.Threading.Tasks.Task<string> UploadArchive(string vault, string description)
		{
			string result = "";
			operation = 8;
			vaultName.S(vault);
			archiveDescription.S(description);
			ValidateVaultName(vault);
			await SendRequestAsync();
			result = archiveId.K();
			return result;
		}
		public async System.Threading.Tasks.Task UploadPart(string vault, string upload, int number)
		{
			// Multipart uploads cannot be combined with encryption, since each part's tree hash
			// must cover the bytes actually sent.
			if (IsEncryptionConfigured())
			{
				throw new ApiException(601, "Encryption is not supported for multipart uploads.");
			}
			operation = 19;
			partNumber = number;
			vaultName.S(vault);
			uploadId.S(upload);
			ValidateVaultName(vault);
			await SendRequestAsync();
		}

		private string EncodePathSegment(string value)
		{
			ExtraBuffer.D();
			SignatureBuilder.W(value, ExtraBuffer);
			return ExtraBuffer.K();
		}
		private void ComputeArchiveTreeHash(TextBuffer2 result)
		{
			TextBuffer2 hashes = new TextBuffer2();
			for (int index = 0; index < partHashes.U(); index++)
			{
				hashes.v(partHashes.U(index), partHashes.r(index));
			}
			CombineTreeHashes(hashes, result, true);
		}
		private void ComputeTreeHash(TextBuffer2 data, TextBuffer2 result, bool hexEncode)
		{
			TextBuffer2 remaining = new TextBuffer2();
			TextBuffer2 hashes = new TextBuffer2();
			TextBuffer2 chunk = new TextBuffer2();
			// Leaf chunks are 1 MiB; a 2.5 MiB body gives three leaf hashes, the last one over 0.5
			// MiB.
			int chunkSize = 1024 * 1024;
			remaining.a(data.K(), data.W());
			// An empty body yields no leaf hashes, so the combined result is empty.
			while (remaining.W() > 0)
			{
				int length = remaining.W() > chunkSize ? chunkSize : remaining.W();
				chunk.a(remaining.K(), length);
				SignatureBuilder.r(chunk, result);
				hashes.v(result.K(), result.W());
				if (length == remaining.W())
				{
					remaining.D();
				}
				else
				{
					remaining.C(length);
				}
			}
			CombineTreeHashes(hashes, result, hexEncode);
		}
		/// <summary>
		/// Hashes are combined pairwise level by level until one 32-byte hash remains; an odd hash
		/// at the end of a level is carried up unchanged.
		/// </summary>
		private void CombineTreeHashes(TextBuffer2 hashes, TextBuffer2 result, bool hexEncode)
		{
			const int HashLength = 32;
			const int PairLength = 64;
			TextBuffer2 level = new TextBuffer2();
			TextBuffer2 next = new TextBuffer2();
			TextBuffer2 pair = new TextBuffer2();
			result.D();
			next.a(hashes.K(), hashes.W());
			// With five leaf hashes the levels hold 5, then 3 (two pairs plus the carried leaf),
			// then 2, then 1 hash.
			while (next.W() > HashLength)
			{
				level.a(next.K(), next.W());
				next.D();
				while (!(level.W() < PairLength))
				{
					pair.a(level.K(), PairLength);
					SignatureBuilder.r(pair, result);
					next.v(result.K(), result.W());
					if (PairLength == level.W())
					{
						level.D();
					}
					else
					{
						level.C(PairLength);
					}
				}
				// Whatever is left in level here is the unpaired hash, or nothing when the count
				// was even.
				next.v(level.K(), level.W());
			}
			if (hexEncode)
			{
				SignatureBuilder.I(next, result);
			}
			else
			{
				result.a(next.K(), next.W());
			}
		}
		/// <summary>
		/// Rebuilds the archive size and ordered part hashes from the listed parts; with no listed
		/// parts, the size and hashes gathered by UploadPart calls are used as they stand.
		/// </summary>
		private void CollectPartHashes()
		{
			if (parts.Count == 0)
				return;
			archiveSize = 0;
			partHashes.Y();
			for (int index = 0; index < parts.Count; index++)
			{
				PartInfo part = (PartInfo)parts[index];
				TextBuffer2 hash = new TextBuffer2();
				TextBuffer2 hexHash = new TextBuffer2();
				archiveSize += part.Y();
				hexHash.S(part.T());
				// Part hashes arrive as hex and are turned back into raw bytes before being
				// combined.
				SignatureBuilder.U(hexHash, hash);
				partHashes.C(hash.K(), hash.W());
			}
		}
		private void CheckSnsTopic()
		{
			TextBuffer2 topic = new TextBuffer2();
			topic.S(notificationConfig.r());
			topic.Y();
			if (!topic.eQ("arn:aws:sns"))
			{
				throw new ApiException(202, "A valid SNS Topic must be set before attempting this operation.");
			}
		}
		private void ValidateVaultName(string name)
		{
			// Vault names must be 1 to 255 characters of ASCII letters, digits, '.', '-' or '_'.
			if (name == null || W(name) == 0)
				throw new ApiException(202, "Vault name cannot be empty.");
			if (W(name) > 255)
				throw new ApiException(202, "Vault name is too long (must be <= 255).");

			TextBuffer2 buffer = new TextBuffer2();
			buffer.S(name);
			for (int index = 0; index < buffer.W(); index++)
			{
				char ch = buffer.eb(index);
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
						message.v("Invalid character '");
						message.r(ch);
						message.v("' present in vault name.");
						throw new ApiException(202, message.K());
					}
					break;
				}
			}
		}
		private void UpdateUrl()
		{
			TextBuffer2 address = new TextBuffer2();
			address.S("http");
			if (useHttps)
			{
				address.r('s');
			}
			address.v("://glacier.");
			if (region.W() == 0)
			{
				region.S("us-east-1");
			}
			address.v(region.K());
			address.v(".amazonaws.com");
			SetEncryptionKey(address.K());
		}
		private string GetCompletionFilterValue()
		{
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
			if (jobInventoryFormat == 0)
				return "JSON";
			else if (jobInventoryFormat == 1)
				return "CSV";
			return "";
		}
		private int ParseStatusCode(string value)
		{
			if (C(value, "InProgress") == 0)
				return 1;
			else if (C(value, "Succeeded") == 0)
				return 2;
			else if (C(value, "Failed") == 0)
				return 3;
			return 0;
		}
		private string GetStatusFilterValue()
		{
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
			if (C(value, "ArchiveRetrieval") == 0)
				return 0;
			else if (C(value, "InventoryRetrieval") == 0)
				return 1;
			return 0;
		}
		private int ParseEvents(string value)
		{
			TextBuffer2 events = new TextBuffer2();
			events.S(value);
			events.Y();
			bool archiveCompleted = events.eJ("archiveretrievalcompleted");
			bool inventoryCompleted = events.eJ("inventoryretrievalcompleted");
			// Only one event named selects 1 or 2; both or neither give 0, which FormatEvents
			// writes as both events.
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
		/// <summary>
		/// A range "1048576-2097151" gives 2097151 - 1048576 + 1 = 1048576 bytes.
		/// </summary>
		private long GetRangeLength(string range)
		{
			TextBuffer2 buffer = new TextBuffer2();
			buffer.S(range);
			int dash = buffer.ed("-");
			// A dash at index 0 or missing leaves the whole text for parsing.
			if (dash > 0) {
				buffer.C(dash + 1);
			}
			long end = buffer.a();
			long start = GetRangeStart(range);

			return end - start + 1;
		}
		private long GetRangeStart(string range)
		{
			TextBuffer2 buffer = new TextBuffer2();
			buffer.S(range);
			int dash = buffer.ed("-");
			if (dash > 0) {
				buffer.n(0, dash);
			}
			return buffer.a();
		}
		private void ConfigureSigner()
		{
			signer.x();
			signer.C(GetStartByte(), GetAccountId(), "glacier");
		}

		public bool HasMoreJobs()
		{
			return jobMarker.W() > 0;
		}
		public bool HasMoreUploads()
		{
			return uploadMarker.W() > 0;
		}
		public bool HasMoreParts()
		{
			return partMarker.W() > 0;
		}
		public bool HasMoreVaults()
		{
			return vaultMarker.W() > 0;
		}

		private void ParseJobList()
		{
			TextBuffer2 path = new TextBuffer2();
			ReadPath("/json/Marker", jobMarker);
			int count = GetArrayCount("/json/JobList");
			for (int index = 0; index < count; index++)
			{
				path.S("/json/JobList/");
				path.v("[");
				path.M(index + 1);
				path.v("]/");
				ParseJob(path.K(), false, true);
			}
		}
		private void ParseJob(string path, bool clear, bool fireEvent)
		{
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
			job.SetKind(ParseJobAction(action.K()));
			job.SetId(archive.K());
			job.SetTimestamp(archiveBytes.a());
			job.SetName(archiveHash.K());
			job.SetShared(completed.ev("true"));
			job.SetPathLower(completionDate.K());
			job.SetPathDisplay(creationDate.K());
			job.SetBytes(inventoryBytes.a());
			job.SetContentHash(description.K());
			job.SetRev(job_id.K());
			job.SetClientModified(hash.K());
			job.SetServerModified(topic.K());
			job.SetCount(ParseStatusCode(statusCode.K()));
			job.SetMediaInfo(statusMessage.K());
			job.SetSharing(vaultArn.K());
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
			StringList2 values = new StringList2();
			TextBuffer2 itemPath = new TextBuffer2();

			int count = GetArrayCount(path);
			for (int index = 1; index <= count; index++)
			{
				itemPath.S(path);
				itemPath.r('[');
				itemPath.M(index);
				itemPath.r(']');
				itemPath.r('/');
				ReadPath(itemPath.K(), result);
				values.b(result.K());
			}

			TextBuffer2 joined = new TextBuffer2();
			WriteJoinedValues(values, ",", joined);
			result.S("[");
			result.v(joined.K());
			result.v("]");
		}
		private void ParseUploadList()
		{
			TextBuffer2 description = new TextBuffer2();
			TextBuffer2 creationDate = new TextBuffer2();
			TextBuffer2 upload = new TextBuffer2();
			TextBuffer2 partBytes = new TextBuffer2();
			TextBuffer2 vaultArn = new TextBuffer2();
			TextBuffer2 path = new TextBuffer2();
			ReadPath("/json/Marker", uploadMarker);
			int count = GetArrayCount("/json/UploadsList");
			for (int index = 0; index < count; index++)
			{
				UploadEntry entry = new UploadEntry();
				path.S("/json/UploadsList/");
				path.v("[");
				path.M(index + 1);
				path.v("]/");
				ReadValue(path.K(), "ArchiveDescription", description);
				ReadValue(path.K(), "CreationDate", creationDate);
				ReadValue(path.K(), "MultipartUploadId", upload);
				ReadValue(path.K(), "PartSizeInBytes", partBytes);
				ReadValue(path.K(), "VaultARN", vaultArn);
				entry.SetPath(description.K());
				entry.SetTitle(creationDate.K());
				entry.SetToken(upload.K());
				entry.SetHint(vaultArn.K());
				// Reported as whole MiB, so a part size below 1 MiB reads as 0.
				entry.SetStatus((int)(partBytes.a() / 1024 / 1024));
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
			notificationConfig.x(topic.K());
			notificationConfig.I(ParseEvents(events.K()));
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
			ReadPath("/json/ArchiveDescription", description);
			ReadPath("/json/CreationDate", creationDate);
			ReadPath("/json/MultipartUploadId", upload);
			ReadPath("/json/Marker", partMarker);
			ReadPath("/json/PartSizeInBytes", partBytes);
			ReadPath("/json/VaultARN", vaultArn);
			// Converts the reported part size in bytes back to whole MiB, dropping any remainder.
			partSize = (int)(partBytes.o() / 1024 / 1024);
			int count = GetArrayCount("/json/Parts");
			for (int index = 0; index < count; index++)
			{
				PartInfo part = new PartInfo();
				path.S("/json/Parts/");
				path.v("[");
				path.M(index + 1);
				path.v("]/");
				ReadValue(path.K(), "RangeInBytes", range);
				ReadValue(path.K(), "SHA256TreeHash", hash);
				part.C(description.K());
				part.p(creationDate.K());
				part.U(upload.K());
				part.l(GetRangeLength(range.K()));
				part.W(GetRangeStart(range.K()));
				part.x(vaultArn.K());
				part.b(hash.K());
				parts.Add(part);
				FirePartList(part.l(), part.v(), part.I(), part.p(), part.Y(), part.T(), part.W());
			}
		}
		private void ParseVaultList()
		{
			TextBuffer2 path = new TextBuffer2();
			ReadPath("/json/Marker", vaultMarker);
			int count = GetArrayCount("/json/VaultList");
			for (int index = 0; index < count; index++)
			{
				path.S("/json/VaultList/");
				path.v("[");
				path.M(index + 1);
				path.v("]/");
				ParseVault(path.K(), false, true);
			}
		}
		private void ParseVault(string path, bool clear, bool fireEvent)
		{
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
			vault.M(creationDate.K());
			vault.b(inventoryDate.K());
			vault.I(archiveCount.o());
			vault.x(size.a());
			vault.U(vaultArn.K());
			vault.Y(name.K());
			vaults.Add(vault);

			if (fireEvent)
			{
				FireVaultList(vault.C(), vault.T(), vault.K(), vault.p(), vault.H(), vault.r());
			}
		}
		private async System.Threading.Tasks.Task<int> EncryptStreamAsync(TextBuffer2 output, string fileName)
		{
			IAuthMethod stream = UploadStream;
			bool ownsStream = false;
			try {
				try {
					if (W(fileName) > 0)
					{
						stream = new FileUploadStream(fileName);
						ownsStream = true;
					}
					else if (stream == null && LocalFileStore.uz() > 0)
					{
						stream = new FileUploadStream(base.GetLocalFilePath());
						ownsStream = true;
					}

					// Data is copied in 64 KiB reads until the stream reports zero.
					byte[] buffer = new byte[65536];
					int read;
					while ((read = await stream.uy(buffer)) > 0)
					{
						output.e(buffer, read);
					}
				} catch (System.Exception) {
					// Any read failure is reported as one error, dropping the original exception.
					throw new ApiException(2801, "Error encrypting object.");
				}
			} finally {
				// Only streams opened here are closed; a caller's UploadStream is left open.
				if (ownsStream && stream != null)
				{
					try {
						stream.uy();
					}	catch (System.Exception) {
					}
				}
			}
			return 0;
		}
		private void BuildHeaders()
		{
			TextBuffer2 value = new TextBuffer2();
			ico.Clear();
			// Every request carries the API version header.
			AddRequestHeader("x-amz-glacier-version", "2012-06-01");
			if (operation == 8)
			{
				AddRequestHeader("x-amz-archive-description", archiveDescription.K());
			}
			else if (operation == 12)
			{
				if (outputByteRange.W() > 0)
				{
					value.S("bytes=");
					value.v(outputByteRange.K());
					AddRequestHeader("Range", value.K());
				}
			}
			else if (operation == 14)
			{
				// The part size is kept in MiB and sent in bytes; the default of 1 gives 1048576.
				value.J((long)partSize * 1024 * 1024);
				AddRequestHeader("x-amz-archive-description", archiveDescription.K());
				AddRequestHeader("x-amz-part-size", value.K());
			}
			else if (operation == 19)
			{
				AddRequestHeader("Content-Type", "application/octet-stream");
			}
			else if (operation == 15)
			{
				TextBuffer2 hash = new TextBuffer2();
				value.J(archiveSize);
				ComputeArchiveTreeHash(hash);
				AddRequestHeader("x-amz-sha256-tree-hash", hash.K());
				AddRequestHeader("x-amz-archive-size", value.K());
			}

			HeaderParser2 parser = new HeaderParser2();
			Header header = null;
			// Extra headers are given as CRLF-separated "Name: value" lines; a line without a
			// colon is appended to the previous header with a space.
			parser.C(otherHeaders.K(), "\r\n");
			parser.M(true);
			while (parser.o())
			{
				value.S(parser.e());
				int colon = value.eM(':');
				if (colon >= 0)
				{
					header = new Header();
					header.C(value.K(), colon);
					value.eX(colon + 1);
					value.x();
					header.e(value.K());
					ico.Add(header);
				}
				else if (header != null)
				{
					value.x();
					header.l(" ");
					header.l(value.K());
				}
			}
		}
		private void GetHttpMethod(TextBuffer2 method)
		{
			switch (operation)
			{
			case 1: method.S("PUT"); break;
			case 2: method.S("DELETE"); break;
			case 3: method.S("GET"); break;
			case 4: method.S("GET"); break;
			case 5: method.S("PUT"); break;
			case 6: method.S("GET"); break;
			case 7: method.S("DELETE"); break;
			case 8: method.S("POST"); break;
			case 9: method.S("DELETE"); break;
			case 10: method.S("POST"); break;
			case 11: method.S("GET"); break;
			case 12: method.S("GET"); break;
			case 13: method.S("GET"); break;
			case 14: method.S("POST"); break;
			case 15: method.S("POST"); break;
			case 16: method.S("DELETE"); break;
			case 17: method.S("GET"); break;
			case 18: method.S("GET"); break;
			case 19: method.S("PUT"); break;
			default: method.S("GET"); break;
			}
		}
		private void ApplyHeaders()
		{
			TextBuffer2 headers = new TextBuffer2();
			QueryParam header = null;
			for (int index = 0; index < ico.Count; index++)
			{
				header = (QueryParam)ico[index];
				headers.v(header.x());
				headers.v(": ");
				headers.v(header.I());
				headers.v("\r\n");
			}
			base.SetOtherHeaders(headers.K());
		}
		private async System.Threading.Tasks.Task BuildRequestBodyAsync()
		{
			TextBuffer2 body = new TextBuffer2();
			TextBuffer2 hash = new TextBuffer2();
			TextBuffer2 partHash = new TextBuffer2();
			switch (operation)
			{
			case 5:
				body.v("{\r\n");
				body.v("\"SNSTopic\":\"");
				body.v(notificationConfig.r());
				body.v("\",\r\n\"Events\":");
				body.v(FormatEvents(notificationConfig.D()));
				body.v("\r\n}");
				break;
			case 8:
				await UploadDataAsync(body);
				ComputeTreeHash(body, hash, true);
				AddRequestHeader("x-amz-sha256-tree-hash", hash.K());
				break;
			case 10:
				if (jobType == 0)
				{
					body.v("{\r\n");
					body.v("\"Type\":\"archive-retrieval\",\r\n");
					body.v("\"ArchiveId\":\"");
					body.v(archiveId.K());
					body.v("\",\r\n\"Description\":\"");
					body.v(jobDescription.K());
					body.v("\",\r\n");
					if (retrievalByteRange.W() > 0)
					{
						body.v("\"RetrievalByteRange\":\"");
						body.v(retrievalByteRange.K());
						body.v("\",\r\n");
					}
					body.v("\"SNSTopic\":\"");
					body.v(snsTopic.K());
					body.v("\"\r\n}");
				}
				else if (jobType == 1)
				{
					body.v("{\r\n");
					body.v("\"Type\":\"inventory-retrieval\",\r\n");
					body.v("\"Description\":\"");
					body.v(jobDescription.K());
					body.v("\",\r\n\"Format\":\"");
					body.v(GetInventoryFormatValue());
					body.v("\",\r\n\"SNSTopic\":\"");
					body.v(snsTopic.K());
					body.v("\"\r\n}");
				}
				break;
			case 19:
				{
				await UploadDataAsync(body);
				long partBytes = (long)partSize * 1024 * 1024;
				// Part numbers are zero-based here: part 2 with a 4 MiB part size starts at 2 *
				// 4194304 = 8388608, and a 1000-byte body ends at 8389607.
				long rangeStart = partNumber * partBytes;
				// The range end is taken from the actual body length, so a short last part gives a
				// shorter range rather than a full part.
				long rangeEnd = body.W() + rangeStart - 1;
				archiveSize = archiveSize + body.W();
				ComputeTreeHash(body, partHash, false);
				// Each part's raw (not hex) tree hash is kept so the complete call can combine
				// them into the archive tree hash without rereading data.
				partHashes.C(partHash.K(), partHash.W());
				SignatureBuilder.I(partHash, hash);
				AddRequestHeader("x-amz-sha256-tree-hash", hash.K());
				// The partHash buffer is reused for the Content-Range text only after its raw hash
				// has been stored and hex-encoded above.
				partHash.S("bytes ");
				partHash.J(rangeStart);
				partHash.v("-");
				partHash.J(rangeEnd);
				partHash.v("/*");
				AddRequestHeader("Content-Range", partHash.K());
				}
				break;
			}
			// The payload hash is taken over the final body, after any data upload or JSON text is
			// written.
			LF(StringUtil2.Vu(body.K()));
			SignatureBuilder.S(body, payloadHash);
			if (operation == 8 || operation == 19)
			{
				AddRequestHeader("x-amz-content-sha256", payloadHash.K());
			}
		}
		private void BuildRequestUrl(TextBuffer2 path)
		{
			AdditionalHeaders.Clear();
			path.S(GetUrl());
			// Query pairs already in the base URL are moved into the parameter list so they are
			// signed and written back with the operation's own parameters.
			int queryIndex = path.eM('?');
			if (queryIndex > -1)
			{
				StringList2 pairs = new StringList2();
				ParseValues(path.ek(queryIndex + 1), "&", pairs);
				path.n(0, queryIndex);
				TextBuffer2 name = new TextBuffer2();
				TextBuffer2 value = new TextBuffer2();
				for (int index = 0; index < pairs.U(); index++)
				{
					name.S(pairs.U(index));
					int equals = name.eM('=');
					if (equals > 0 && equals < name.W() - 1)
					{
						value.S(name.ek(equals + 1));
					}
					else
					{
						value.D();
					}
					// A pair with no '=' gives -1 here.
					name.n(0, equals);
					AddHeader(name.K(), value.K());
				}
			}

			switch (operation)
			{
			case 1:
			case 2:
			case 3:
				path.v("/-/vaults/[VAULTNAME]");
				break;
			case 4:
				path.v("/-/vaults");
				AddHeaderIfValue("marker", vaultMarker.K());
				// A limit is sent only for values from 1 to 999; 1000 or any value out of range
				// means no limit parameter.
				if (maxVaultResults > 0 && maxVaultResults < 1000) {
					AddHeaderInt("limit", maxVaultResults);
				}
				break;
			case 5:
			case 6:
			case 7:
				path.v("/-/vaults/[VAULTNAME]/notification-configuration");
				break;
			case 8:
				path.v("/-/vaults/[VAULTNAME]/archives");
				break;
			case 9:
				path.v("/-/vaults/[VAULTNAME]/archives/[ARCHIVEID]");
				break;
			case 10:
				path.v("/-/vaults/[VAULTNAME]/jobs");
				break;
			case 13:
				path.v("/-/vaults/[VAULTNAME]/jobs");
				AddHeaderIfValue("completed", GetCompletionFilterValue());
				AddHeaderIfValue("marker", jobMarker.K());
				AddHeaderIfValue("statuscode", GetStatusFilterValue());
				if (maxJobResults > 0 && maxJobResults < 1000) {
					AddHeaderInt("limit", maxJobResults);
				}
				break;
			case 11:
				path.v("/-/vaults/[VAULTNAME]/jobs/[JOBID]");
				break;
			case 12:
				path.v("/-/vaults/[VAULTNAME]/jobs/[JOBID]/output");
				break;
			case 14:
				path.v("/-/vaults/[VAULTNAME]/multipart-uploads");
				break;
			case 18:
				path.v("/-/vaults/[VAULTNAME]/multipart-uploads");
				AddHeaderIfValue("marker", uploadMarker.K());
				if (maxUploadResults > 0 && maxUploadResults < 1000) {
					AddHeaderInt("limit", maxUploadResults);
				}
				break;
			case 15:
			case 16:
			case 19:
				path.v("/-/vaults/[VAULTNAME]/multipart-uploads/[MULUPLOADID]");
				break;
			case 17:
				path.v("/-/vaults/[VAULTNAME]/multipart-uploads/[MULUPLOADID]");
				AddHeaderIfValue("marker", partMarker.K());
				if (maxPartResults > 0 && maxPartResults < 1000) {
					AddHeaderInt("limit", maxPartResults);
				}
				break;
			}

			// Placeholders are filled after the path is chosen; each value is encoded so it stays
			// one path segment.
			path.r("[VAULTNAME]", EncodePathSegment(vaultName.K()));
			path.r("[ARCHIVEID]", EncodePathSegment(archiveId.K()));
			path.r("[JOBID]", EncodePathSegment(jobId.K()));
			path.r("[MULUPLOADID]", EncodePathSegment(uploadId.K()));

			for (int index = 0; index < AdditionalHeaders.Count; index++)
			{
				QueryParam param = (QueryParam)AdditionalHeaders[index];
				path.r(index > 0 ? '&' : '?');
				path.eO(param.x());
				path.r('=');
				path.eO(param.I());
			}
		}
		private async System.Threading.Tasks.Task UploadDataAsync(TextBuffer2 body)
		{
			TextBuffer2 tempFile = new TextBuffer2();
			if (IsEncryptionConfigured())
			{
				GenerateTempPath(tempFile);
				await ProcessFileAsync(tempFile.K(), true, requestData, UploadStream);
				await EncryptStreamAsync(body, tempFile.K());
				DeleteFileQuietly(tempFile.K());
			}
			else if (UploadStream != null)
			{
				await EncryptStreamAsync(body, "");
			}
			else if (LocalFileStore.uz() > 0)
			{
				FileInfo file = new FileInfo(base.GetLocalFilePath());
				if (!file.Y())
				{
					throw new ApiException(611, "Cannot open file \"" + base.GetLocalFilePath() + "\" for reading.");
				}
				await EncryptStreamAsync(body, "");
			}
			else
			{
				body.n(requestData.b());
			}
			BeginNestedProgress(body.W());
		}
		private void ClearResults()
		{
			switch (operation)
			{
			case 1:
				locationUri.D();
				break;
			case 4:
				// When pages accumulate, the list is cleared only on the first page, meaning no
				// marker is set yet.
				if (!AccumulatePages || vaultMarker.W() == 0)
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
				locationUri.D();
				archiveId.D();
				break;
			case 10:
				locationUri.D();
				jobId.D();
				break;
			case 11:
				jobs.Clear();
				break;
			case 13:
				if (!AccumulatePages || jobMarker.W() == 0)
				{
					jobs.Clear();
				}
				break;
			case 14:
				locationUri.D();
				uploadId.D();
				parts.Clear();
				break;
			case 17:
				if (!AccumulatePages || partMarker.W() == 0)
				{
					parts.Clear();
				}
				break;
			case 18:
				if (!AccumulatePages || uploadMarker.W() == 0)
				{
					multipartUploads.Clear();
				}
				break;
			case 15:
				locationUri.D();
				archiveId.D();
				break;
			}
			requestId.D();
		}
		private void ReadResponseText(TextBuffer2 text)
		{
			text.n(tb());
		}
		private void GetRegionFromUrl(string address, TextBuffer2 result)
		{
			try
			{
				result.S(address);
				result.Y();
				// Takes the text between "glacier." and ".amazonaws.com" as the region; if the
				// address does not match, the configured region or us-east-1 is used.
				result.n(result.ed("glacier.") + 8, result.ed(".amazonaws.com"));
			}
			catch
				(System.Exception) {
				// Any failure while cutting the address falls back here rather than aborting the
				// signing.
				result.S(region.W() > 0 ? region.K() : "us-east-1");
			}
		}
		private void SignRequest(string method, string requestUrl)
		{
			TextBuffer2 regionName = new TextBuffer2();
			TextBuffer2 authorization = new TextBuffer2();

			GetRegionFromUrl(requestUrl, regionName);
			ConfigureSigner();
			signer.n(false, method, regionName.K(), requestUrl, AdditionalHeaders, ico, payloadHash.K(), authorization);
			GB(authorization.K());
		}
		private async System.Threading.Tasks.Task SendRequestAsync()
		{
			TextBuffer2 contentType = new TextBuffer2();
			TextBuffer2 path = new TextBuffer2();
			TextBuffer2 method = new TextBuffer2();
			// Result fields are cleared before the request, so a failed call leaves them empty
			// rather than holding the previous result.
			ClearResults();
			BuildRequestUrl(path);
			BuildHeaders();
			await BuildRequestBodyAsync();
			try
			{
				GetHttpMethod(method);
				// Signing must come after the URL, headers and body are built, since it covers the
				// query pairs, header list and payload hash.
				SignRequest(method.K(), path.K());
				ApplyHeaders();
				await ExecuteRequestAsync(method, path.K());
			}	finally
			{
				EndProgress();
			}
			requestId.S(GetHeaderValue("x-amzn-RequestId"));
			switch (operation)
			{
			case 1:
				locationUri.S(GetHeaderValue("Location"));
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
				locationUri.S(GetHeaderValue("Location"));
				archiveId.S(GetHeaderValue("x-amz-archive-id"));
				break;
			case 9:
				break;
			case 10:
				locationUri.S(GetHeaderValue("Location"));
				jobId.S(GetHeaderValue("x-amz-job-id"));
				break;
			case 11:
				ParseJob("/json/", true, false);
				break;
			case 12:
				contentType.S(GetHeaderValue("Content-Type"));
				if (contentType.eJ("application/octet-stream"))
				{
					if (!IsEncryptionConfigured())
					{
						ReadBodyBytes(requestData);
						responseText.D();
						treeHash.S(GetHeaderValue("x-amz-sha256-tree-hash"));
					}
				}
				else
				{
					ReadResponseText(responseText);
					requestData.l();
				}
				break;
			case 13:
				ParseJobList();
				break;
			case 14:
				locationUri.S(GetHeaderValue("Location"));
				uploadId.S(GetHeaderValue("x-amz-multipart-upload-id"));
				break;
			case 15:
				locationUri.S(GetHeaderValue("Location"));
				archiveId.S(GetHeaderValue("x-amz-archive-id"));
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
				treeHash.S(GetHeaderValue("x-amz-sha256-tree-hash"));
				break;
			}
		}
		private async System.Threading.Tasks.Task ExecuteRequestAsync(TextBuffer2 method, string path)
		{
			// Parsers are reset before each request so no previous reply's values are read.
			isJson = false;
			jsonReader.r();
			jsonReader.b(true);
			xmlParser.ia();
			xmlParser.jp(true);

			ApiException error = null;
			try
			{
				if (method.Z("GET"))
				{
					await GetAsync(path);
				}
				else if (method.Z("POST"))
				{
					SetUrl(path);
					await PostAsync();
				}
				else if (method.Z("PUT"))
				{
					await PutAsync(path);
				}
				else if (method.Z("DELETE"))
				{
					await DeleteAsync(path);
				}
				else if (method.Z("HEAD"))
				{
					await HeadAsync(path);
				}
			}	catch (ApiException ex) {
					error = ex;
			}
			// Service errors are rewritten as code 600 with "Code:Message" from a JSON or XML
			// body; with no readable message the original exception is rethrown.
			if (error != null)
			{
				TextBuffer2 body = new TextBuffer2();
				TextBuffer2 message = new TextBuffer2();
				body.n(tb());
				if (body.W() > 0)
				{
					isJson = IsJsonResponse();
					if (isJson)
					{
						await jsonReader.cM(body.K());
						TextBuffer2 value = new TextBuffer2();
						ReadPath("/json/code", value);
						if (value.W() > 0)
						{
							message.S(value.K());
							message.r(':');
						}
						value.D();
						ReadPath("/json/message", value);
						message.v(value.K());
					} else if (IsXmlResponse())
					{
						await xmlParser.jM(body.K());
						if (xmlParser.jn("/Code"))
						{
							xmlParser.jz("/Code");
							message.S(xmlParser.iX());
							message.r(':');
						}
						if (xmlParser.jn("/Message"))
						{
							xmlParser.jz("/Message");
							message.v(xmlParser.iX());
						}
					}
				}
				if (message.W() == 0)
					throw error;
				throw new ApiException(600, message.K());
			}
			else
			{
				isJson = IsJsonResponse();
				if (isJson)
				{
					await jsonReader.cM(StringUtil2.Vm(tb()));
				}
				else if (IsXmlResponse())
				{
					await xmlParser.jM(StringUtil2.Vm(tb()));
				}
			}
		}
		private bool IsJsonResponse()
		{
			TextBuffer2 contentType = new TextBuffer2();
			contentType.S(GetHeaderValue("Content-Type"));
			return contentType.eJ("/json");
		}
		private bool IsXmlResponse()
		{
			TextBuffer2 contentType = new TextBuffer2();
			contentType.S(GetHeaderValue("Content-Type"));
			return contentType.eJ("/xml");
		}
		private void ReadValue(string path, string name, TextBuffer2 result)
		{
			TextBuffer2 fullPath = new TextBuffer2();
			fullPath.v(path);
			fullPath.v(name);
			ReadPath(fullPath.K(), result);
		}
		private void ReadPath(string path, TextBuffer2 result)
		{
			result.D();
			if (isJson)
			{
				if (jsonReader.cU(path))
				{
					jsonReader.cY(path);
					result.S(jsonReader.Lh());
					// A JSON null becomes an empty value, and surrounding quotes are stripped.
					if (result.Z("null"))
					{
						result.D();
					}
					result.eu('"');
				}
			}
			else if (xmlParser.jn(path))
			{
				xmlParser.jz(path);
				result.S(xmlParser.iX());
			}
		}
		private int GetArrayCount(string path)
		{
			if (isJson)
			{
				jsonReader.cY(path);
				return jsonReader.Lm();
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

		private ObjectList2 jobs = new ObjectList2();
		private ObjectList2 multipartUploads = new ObjectList2();
		private ObjectList2 parts = new ObjectList2();
		private ObjectList2 vaults = new ObjectList2();
		private NotificationConfig notificationConfig = new NotificationConfig();
		private TextBuffer2 requestId = new TextBuffer2();
		private ByteBuffer2 requestData = new ByteBuffer2();
		private TextBuffer2 responseText = new TextBuffer2();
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
		private TextBuffer2 payloadHash = new TextBuffer2();
		private TextBuffer2 locationUri = new TextBuffer2();
		private StringList2 partHashes = new StringList2();
		private TextBuffer2 url = new TextBuffer2();
		private TextBuffer2 otherHeaders = new TextBuffer2();
		private TextBuffer2 region = new TextBuffer2();
		private TextBuffer2 accessKey = new TextBuffer2();
		private TextBuffer2 secretKey = new TextBuffer2();

		private int jobCompletionFilter;
		private int jobStatusFilter;
		private int operation;
		private int jobType;
		private int partNumber;
		private int maxVaultResults;
		private int maxJobResults;
		private int maxPartResults;
		private int maxUploadResults;
		private int jobInventoryFormat;
		private int partSize;
		private long archiveSize;
		private bool useHttps;
		private ClientListener listener = null;
		private SignatureBuilder signer;
		private XmlTextParser xmlParser;
		private XmlReader jsonReader;
		private bool isJson;
	}
}
