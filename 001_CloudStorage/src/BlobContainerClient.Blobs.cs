/*
 * Builds and sends blob-service requests for listing containers, listing blobs, reading block and
 * page lists, uploading a block list, writing pages and managing leases. Each request method first
 * checks its arguments, then fills a fresh TextBuffer2 through U and adds query values with
 * AddHeader and request headers with AddRequestHeader variants. It then sends the text with
 * SendCommandAsync or D and hands the response to a parse helper. The methods share instance
 * buffers across calls, such as ExtraBuffer for scratch text, cmi for the lease id and clx or clu
 * for paging markers.
 */
using System;
using System.Threading.Tasks;

using CloudStorage;

namespace CloudStorage{
	internal partial class BlobContainerClient: XmlResponseBase, IStorageComponent, ICertificateHolder, ICloudClient{
		private async Task ListContainersAsync(){
    
			TextBuffer2 request;
    
			request = new TextBuffer2();
			U("", "", request);
			AddHeader("comp", "list");
			AddHeaderIfValue("marker", clx.GetText());
			AddHeaderIfValue("prefix", cmm.GetText());
			AddHeaderIfInt(cmk > 0, "maxresults", cmk);
    
			AddHeaderIf(cmj, "include", "metadata");
			await this.SendCommandAsync(request.GetText(), 1, "");
			// The result list O is cleared unless AccumulatePages is set and a marker was sent, so
			// a first page always starts a fresh list.
			if(!(AccumulatePages) || clx.Length() == 0){O.Clear();}
			await fm();
			// When the response has no NextMarker, clx is emptied, so clx is empty once the last
			// page has been read.
			if(!(await TryReadPathAsync("/EnumerationResults/NextMarker", clx))){clx.Clear();}
		}
    
		public async Task GetBlockListAsync(string blobName, int listType){
    
			TextBuffer2 request;
    
			fk();
			ThrowIfEmpty(blobName, "BlockBlob must be specified when calling this method.", true);
			// The list type is checked only when cmv is empty, because with cmv set the snapshot
			// is sent instead and blocklisttype is left out.
			if(cmv.Length() == 0 && (listType < 0 || listType > 2)){throw new ApiException(202, "BlockListType must be 0, 1, or 2.");}
			request = new TextBuffer2();
			U(clw.GetText(), blobName, request);
			AddHeader("comp", "blocklist");
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", cmi.GetText());
    
			if(cmv.Length() > 0){
				AddHeader("snapshot", cmv.GetText());
			}else{
				M(listType, true, ExtraBuffer);
				AddHeader("blocklisttype", ExtraBuffer.GetText());
			}
			await this.SendCommandAsync(request.GetText(), 1, "");
			await fg();
		}
    
		public async Task ListBlobsAsync(){
    
			TextBuffer2 request;
			StringList2 include;
    
			fk();
			request = new TextBuffer2();
			U(clw.GetText(), "", request);
			AddHeader("restype", "container");
			AddHeader("comp", "list");
			AddHeaderIfValue("marker", clu.GetText());
			AddHeaderIfValue("prefix", cmm.GetText());
			AddHeaderIfValue("delimiter", clt.GetText());
			AddHeaderIfInt(cmk > 0, "maxresults", cmk);
			include = new StringList2();
			// Only flags that are set join the include list, so cmf and cme alone give
			// "deleted,snapshots".
			if(cmf){include.Add("deleted");}
			if(cmj){include.Add("metadata");}
			if(cme){include.Add("snapshots");}
			if(cmg){include.Add("uncommittedblobs");}
			WriteJoinedValues(include, ",", ExtraBuffer);
			AddHeaderIfValue("include", ExtraBuffer.GetText());
			await this.SendCommandAsync(request.GetText(), 1, "");
			// m is cleared unless pages accumulate and a marker was sent; cmn likewise survives
			// only when cmw is set and a marker was sent.
			if(!(AccumulatePages) || clu.Length() == 0){m.Clear();}
			if(!(cmw) || clu.Length() == 0){cmn.Clear();}
			await mZ();
			// When the response has no NextMarker, clu is emptied, so clu is empty once the last
			// page has been read.
			if(!(await TryReadPathAsync("/EnumerationResults/NextMarker", clu))){clu.Clear();}
		}
    
		public async Task GetPageRangesAsync(string blobName){
    
			TextBuffer2 request;
    
			fk();
			ThrowIfEmpty(blobName, "PageBlob must be specified when calling this method.", true);
			request = new TextBuffer2();
			U(clw.GetText(), blobName, request);
			AddHeader("comp", "pagelist");
			AddHeaderIfValue("snapshot", cmv.GetText());
			AddHeaderIfValue("prevsnapshot", cmo.GetText());
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", cmi.GetText());
			AddRequestHeaderIfNotEmpty("If-Match", a.GetText());
			// The x-ms-range header is added only when RangeHeader has text; a RangeHeader of
			// "0-511" is sent as "bytes=0-511".
			if(RangeHeader.Length() > 0){
				ExtraBuffer.Set("bytes=");
				ExtraBuffer.Append(RangeHeader.GetText());
				AddRequestHeaderIfNotEmpty("x-ms-range", ExtraBuffer.GetText());
			}
			await this.SendCommandAsync(request.GetText(), 1, "");
			fO();
		}
    
		public async Task UploadBlockBlobAsync(string blobName, string sourceName){
    
			TextBuffer2 request;
    
			fk();
			ThrowIfEmpty(blobName, "BlockBlob must be specified when calling this method.", true);
			try{
    
				RequestContext blobProperties;
				ObjectList2 uploadOptions;
				TextBuffer2 blockListRequest;
				TextBuffer2 blockRequest;
    
				// Logging is turned on, and the logs cleared, only when it was off.
				if(!(LogRequestResponse)){
					LogRequestResponse = true;
					ClearLogs();
				}
				request = new TextBuffer2();
				blobProperties = new RequestContext();
				uploadOptions = new ObjectList2();
				AddRequestHeaderIfNotEmpty("If-Match", a.GetText());
				request.CopyFrom(cmy);
				cmy.Clear();
				// If h or pX throws, the exception is caught and the upload goes on with
				// blobProperties and uploadOptions as they were.
				try{
					await h(blobName, "", blobProperties);
					pX(uploadOptions);
				}catch(Exception){
				}
				cmy.CopyFrom(request);
				// The upload stops here if the existing blob has a tag and a level other than 0.
				if(this.GetLength(blobProperties.GetTag()) > 0 && blobProperties.GetLevel() != 0){throw new ApiException(604, "The specified blob is not a block blob.");}
				py(sourceName);
				blockListRequest = new TextBuffer2();
				U(clw.GetText(), blobName, blockListRequest);
				AddHeader("comp", "blocklist");
				// The Note value from the existing blob takes precedence over a for If-Match when
				// it is non-empty.
				AddRequestHeaderIfNotEmpty("If-Match", this.GetLength(blobProperties.GetNote()) > 0 ? blobProperties.GetNote() : a.GetText());
				pm(cmr ? k : uploadOptions);
				if(blobProperties.IsReady()){AddRequestHeaderIfNotEmpty("x-ms-lease-id", cmi.GetText());}
				// The existing blob's cache, disposition, encoding, language, MD5 and type values
				// are copied only when cmy holds no text containing "x-ms-blob-".
				if(!(cmy.Contains("x-ms-blob-"))){
					AddRequestHeaderIfNotEmpty("x-ms-blob-cache-control", blobProperties.GetCategory());
					AddRequestHeaderIfNotEmpty("x-ms-blob-content-disposition", blobProperties.GetVersion());
					AddRequestHeaderIfNotEmpty("x-ms-blob-content-encoding", blobProperties.GetSource());
					AddRequestHeaderIfNotEmpty("x-ms-blob-content-language", blobProperties.GetLocale());
					AddRequestHeaderIfNotEmpty("x-ms-blob-content-md5", blobProperties.GetToken());
					AddRequestHeaderIfNotEmpty("x-ms-blob-content-type", blobProperties.GetCulture());
				}
				await K();
				await X.p("BlockList", "");
				blockRequest = new TextBuffer2();
				// Each clm entry is a ServiceFault; its code is formatted by M into blockRequest
				// and passed to S with its message, which is copied through ExtraBuffer when cmc
				// is set.
				for(int blockIndex = 0; blockIndex < clm.Count; blockIndex++){
					ServiceFault block = (ServiceFault)clm[blockIndex];
					M(block.GetCode(), false, blockRequest);
					if(cmc){
						block.CopyMessageTo(ExtraBuffer);
						await S(blockRequest.GetText(), ExtraBuffer.GetText());
					}else{
						await S(blockRequest.GetText(), block.GetMessage());
					}
				}
				await X.Z();
				await X.I();
				await this.SendCommandAsync(blockListRequest.GetText(), 5, X.g());
			}finally{
				LogRequestResponse = false;
				ResetRequestState();
			}
		}
    
		public async Task<string> GetBlockIdAsync(string blobName, string blockId){
    
			fk();
			ThrowIfEmpty(blobName, "BlockBlob must be specified when calling this method.", true);
			CheckNotEmpty(blockId, "BlockId must be specified when calling this method.");
			// q writes the result into ExtraBuffer, whose text is returned.
			await q(blobName, blockId, ExtraBuffer, null);
			return ExtraBuffer.GetText();
		}
    
		public async Task WritePageAsync(string blobName, long writeOffset){
    
			long length;
			TextBuffer2 request;
    
			fk();
			ThrowIfEmpty(blobName, "PageBlob must be specified when calling this method.", true);
			// Offsets must be page-aligned: 1536 passes, 1000 or -512 throws.
			if(writeOffset < 0 || writeOffset % 512 != 0){throw new ApiException(202, "WriteOffset must be greater than or equal to 0, and a multiple of 512.");}
			ValidateLocalFileReadable();
			length = GetUploadSize(cls);
			request = new TextBuffer2();
			U(clw.GetText(), blobName, request);
			AddHeader("comp", "page");
			this.AddRequestHeader("x-ms-page-write", "update");
			// The range is inclusive, so an offset of 1024 with 1000 bytes to upload gives
			// "bytes=1024-2023".
			ExtraBuffer.Format("bytes=%lld-%lld", new object[]{writeOffset, writeOffset + length - 1});
			this.AddRequestHeader("x-ms-range", ExtraBuffer.GetText());
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", cmi.GetText());
			AddRequestHeaderIfNotEmpty("If-Match", a.GetText());
			await D(request.GetText(), false);
		}
		public async Task LeaseAsync(string resourceName, int leaseAction, string proposedLeaseId, int duration){
			// Actions 1 to 3 need a lease id in cmi. Action 2 also needs proposedLeaseId. Action 0
			// takes -1 or 15 to 60 seconds. Action 4 takes -1 or 0 to 60, so a duration of 0 is
			// allowed only for action 4.
			if(leaseAction < 0 || leaseAction > 4){throw new ApiException(202, "LeaseAction must be 0, 1, 2, 3, or 4.");}
			if(leaseAction >= 1 && leaseAction <= 3 && cmi.Length() == 0){throw new ApiException(202, "The LeaseId property must be set before calling this method with a LeaseAction of 1, 2, or 3.");}
			if(leaseAction == 2 && this.GetLength(proposedLeaseId) == 0){throw new ApiException(202, "When LeaseAction is 2, NewLeaseId must be specified.");}
			if(leaseAction == 0 && duration != -1 && (duration < 15 || duration > 60)){throw new ApiException(202, "When LeaseAction is 0, Duration must be -1 (infinite), or a number of seconds in the range 15 to 60.");}
			if(leaseAction == 4 && duration != -1 && (duration < 0 || duration > 60)){throw new ApiException(202, "When LeaseAction is 4, Duration must be -1 (unspecified), or a number of seconds in the range 0 to 60.");}
			{
				TextBuffer2 request;
    
				request = new TextBuffer2();
				U(clw.GetText(), resourceName, request);
				AddHeader("comp", "lease");
				M(leaseAction, ExtraBuffer);
				this.AddRequestHeader("x-ms-lease-action", ExtraBuffer.GetText());
				// An empty resourceName targets the container itself, which gets restype=container
				// and no If-Match header.
				if(this.GetLength(resourceName) == 0){
					AddHeader("restype", "container");
				}else{
					AddRequestHeaderIfNotEmpty("If-Match", a.GetText());
				}
				if(leaseAction >= 1 && leaseAction <= 3){
					this.AddRequestHeader("x-ms-lease-id", cmi.GetText());
				}
				if(leaseAction == 0 || leaseAction == 2){
					AddRequestHeaderIfNotEmpty("x-ms-proposed-lease-id", proposedLeaseId);
				}
				if(leaseAction == 0){AddRequestHeaderInt("x-ms-lease-duration", duration);}
				if(leaseAction == 4 && duration != -1){AddRequestHeaderInt("x-ms-lease-break-period", duration);}
				await this.SendCommandAsync(request.GetText(), 5, "");
				// After the call, cmi tracks the lease id: actions 0 and 1 take it from the
				// response, 2 stores the proposed id, 3 clears it and 4 leaves it unchanged.
				if(leaseAction <= 1){
					cmi.Set(GetHeaderValue("x-ms-lease-id"));
				}else if(leaseAction == 2){
					cmi.Set(proposedLeaseId);
				}else if(leaseAction == 3){
					cmi.Clear();
				}
				// cmh holds the parsed x-ms-lease-time only after action 4; every other action
				// sets it to -1.
				cmh = leaseAction == 4 ? P(GetHeaderValue("x-ms-lease-time")) : -1;
			}
		}
	}
}
