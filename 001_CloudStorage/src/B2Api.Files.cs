/*
 * Implements the file-level B2 operations of this client: uploading a file whole or one part of a
 * multipart upload, writing custom file info as a JSON object, downloading, checking whether a
 * file exists, reading one file's info and paging through file listings. Both upload methods
 * follow the same sequence: validate, turn on request logging, fetch an upload URL into header and
 * body buffers, add headers, perform the request, then turn logging off and reset request state in
 * a finally block. Listing keeps its paging cursor and last mode in fields, so calling again with
 * the same mode fetches the next page.
 */
#pragma warning disable 1591


using System;
using System.IO;

using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class B2Api : ClientBase, IUploadSource, ICertificateHolder, ICloudClient
	{
		
        /// <summary>
        /// Returns the new file's id. Only when chunkSize_ is not -1 is the local file's size
        /// checked; a larger file goes to UploadLargeFileAsync instead. For example, with
        /// chunkSize_ at 100 MB a 250 MB file takes the large path and a 50 MB file is sent in one
        /// request.
        /// </summary>
        public async Task<String> UploadFileAsync(String BucketId, String FileName) 
        {
            await CheckValid();
            String fileId;

            ThrowIfEmpty(BucketId, "BucketId must be specified when calling this method.", true);
            ThrowIfEmpty(FileName, "FileName must be specified when calling this method.", true);

            if (chunkSize_ != -1) 
            {
                ValidateLocalFileReadable();

                long totalSize = GetUploadSize(localFile_);
                if (totalSize > chunkSize_) 
                {
                    fileId = await UploadLargeFileAsync(BucketId, FileName, totalSize);
                    return fileId;
                }
            }

            try 
            {
                // Logging is switched on before ClearLogs and switched off again in the finally
                // block, so it never stays on after a failed request.
                LogRequestResponse = true;
                ClearLogs();
                TextBuffer2 headerBuilder = new TextBuffer2();
                TextBuffer2 bodyBuilder = new TextBuffer2();
                TextBuffer2 valueBuilder = new TextBuffer2();

                await FetchUploadUrlAsync(BucketId, false, headerBuilder, bodyBuilder);

                // set special headers
                valueBuilder.CatEncoded(FileName);
                AddRequestHeader("X-Bz-File-Name", valueBuilder.Value());

                // With no content type set, "b2/x-auto" is sent, which asks the service to pick
                // the type itself.
                SetBodyContentType(contentType_.Length > 0 ? contentType_.Value : "b2/x-auto");

                // Sent only when a source modified time has been set.
                AddRequestHeaderIfNotEmpty("X-Bz-Info-src_last_modified_millis", srcLastModified_.Value);

                FileInfoEntry2 currentInfo = null;
                // Each custom info entry becomes its own header, for example an entry named
                // "author" becomes "X-Bz-Info-author". Both buffers are reset on every pass so
                // earlier names and values do not accumulate.
                for (int loopIndex = 0; loopIndex < nonCoreFields_.Count; loopIndex++) 
                {
                    currentInfo = (FileInfoEntry2) nonCoreFields_[loopIndex];

                    // set this field as a header
                    ExtraBuffer.Set("X-Bz-Info-");
                    ExtraBuffer.Cat(currentInfo.GetName());
                    valueBuilder.Reset();
                    valueBuilder.CatEncoded(currentInfo.GetValue());
                    AddRequestHeader(ExtraBuffer.Value(), valueBuilder.Value());
                }

                intOperation = 2;
                await PerformRequestAsync(headerBuilder.Value(), bodyBuilder.Value(), true);

                headerBuilder = null;
                bodyBuilder = null;
                valueBuilder = null;
                currentInfo = null;
            }
            finally 
            {
                LogRequestResponse = false;
                ResetRequestState();
            }

            // The file id is read from the response JSON at /json/fileId after the request state
            // has been reset.
            this.SetJsonPath("/json/fileId");
            fileId = ReadStringValue();

            return fileId;
        }

        /// <summary>
        /// Same request sequence as a whole upload, but the upload URL is fetched for a multipart
        /// file (second argument true) and the part number is sent as a header. Nothing is read
        /// back from the response.
        /// </summary>
        public async Task UploadPartAsync(String MultipartFileId, int PartNumber) 
        {
            await CheckValid();
            ThrowIfEmpty(MultipartFileId, "MultipartFileId must be specified when calling this method.", true);

            try 
            {
                LogRequestResponse = true;
                ClearLogs();
                TextBuffer2 headerBuilder = new TextBuffer2();
                TextBuffer2 bodyBuilder = new TextBuffer2();

                await FetchUploadUrlAsync(MultipartFileId, true, headerBuilder, bodyBuilder);

                AddRequestHeaderInt("X-Bz-Part-Number", PartNumber);

                intOperation = 2;
                await PerformRequestAsync(headerBuilder.Value(), bodyBuilder.Value(), false);

                headerBuilder = null;
                bodyBuilder = null;
            }
            finally 
            {
                LogRequestResponse = false;
                ResetRequestState();
            }
        }

        /// <summary>
        /// Writes a JSON property named FileName whose value is an object of info fields. Unless
        /// ForceSend is set, nothing is written when there are no custom entries and no source time
        /// to include. src_last_modified_millis is added only when CompareNames reports FileName
        /// equal to "fileInfo" and a time is set; for example "fileInfo" with one entry "a"="1" and
        /// a set time writes both fields.
        /// </summary>
        public async Task WriteFileInfoAsync(String FileName, bool ForceSend) 
        {
            bool hasSrcModified = this.CompareNames("fileInfo", FileName) == 0 && srcLastModified_.Length > 0;
            if (!ForceSend && nonCoreFields_.Count == 0 && !hasSrcModified) 
            {
                return;
            }

            // Writes a property name, so jsonWriter_ must already be positioned inside an open
            // object.
            await jsonWriter_.WritePropertyNameAsync(FileName);
            await jsonWriter_.WriteStartObjectAsync();

            if (hasSrcModified) 
            {
                await this.WriteStringPropertyAsync("src_last_modified_millis", srcLastModified_.Value);
            }

            FileInfoEntry2 currentInfo = null;
            for (int infoIndex = 0; infoIndex < nonCoreFields_.Count; infoIndex++) 
            {
                currentInfo = (FileInfoEntry2) nonCoreFields_[infoIndex];
                await this.WriteStringPropertyAsync(currentInfo.GetName(), currentInfo.GetValue());
            }

            await jsonWriter_.WriteEndObjectAsync();
        }

        public async Task EnsureAuthorizedAsync() 
        {
            // An empty token means no authorization yet, so repeated calls authorize at most once
            // until the token is cleared.
            if (authorizationToken_.Length == 0) 
            {
                await AuthorizeAccountAsync();
                GetChildCount();
            }
        }

        /// <summary>
        /// The Range header is added only when BuildRangeHeader left something in ExtraBuffer.
        /// FinishTransfer runs even when the request throws, and only after that is localFile_
        /// passed to StartUploadAsync.
        /// </summary>
        public async Task DownloadFileAsync(String url, String token) 
        {
            BuildRangeHeader(ExtraBuffer);
            AddRequestHeaderIfNotEmpty("Range", ExtraBuffer.Value());

            try 
            {
                ResumeIfNeeded(true);
                BeginTransfer(true);
                SetDownloadAuthorization(token);
                await SendRequestAsync2(url, 1, "", false);
            }
            finally 
            {
                FinishTransfer();
            }

            await StartUploadAsync(localFile_, true);
        }

        public async Task<bool> FileExistsAsync(String FileId, String FileName) 
        {
            bool result;

            // Builds bucketUrl_ + "/file/" + FileId + "/" + FileName, with both path segments
            // encoded.
            TextBuffer2 urlBuilder = new TextBuffer2();

            urlBuilder.Set(bucketUrl_.Value);
            urlBuilder.Cat("/file/");
            urlBuilder.CatEncoded(FileId);
            urlBuilder.Cat('/');
            urlBuilder.CatEncoded(FileName);

            try 
            {
                await SendCommandAsync(urlBuilder.Value(), 3, "");
                result = true;
            }
            catch(ApiException apiError) 
            {
                result = false;
            }

            urlBuilder = null;

            return result;
        }

        /// <summary>
        /// Calls b2_get_file_info with the given fileId and parses the whole response JSON root
        /// into RequestBody.
        /// </summary>
        public async Task GetFileInfoAsync(String FileId, UploadEvents RequestBody) 
        {
            TextBuffer2 requestBuilder = new TextBuffer2();

            PrepareApiRequest("b2_get_file_info", requestBuilder);

            AddHeader("fileId", FileId);
            await SendCommandAsync(requestBuilder.Value(), 1, "");

            await ReadFileEntryAsync("/json", RequestBody);

            requestBuilder = null;
        }

        public async Task ListFileNamesAsync(int ListMode, String BucketId) 
        {
            TextBuffer2 queryBuilder = new TextBuffer2();

            // ListMode 0 lists names, 1 unfinished large files and 2 versions. A call continues
            // from the stored cursor only if the previous call used the same mode and left a
            // non-empty cursor: lastObjectKey_ for mode 2, startFileName_ otherwise.
            bool isContinuing = lastListMode_ == ListMode && ((ListMode == 2 && lastObjectKey_.Length > 0) || (ListMode != 2 && startFileName_.Length > 0));

            // remotePath_ fills prefix_ only when no prefix was set, and the prefix then stays set
            // for later calls.
            if (this.GetLength(remotePath_.GetValue()) > 0 && prefix_.Length == 0) 
            {
                prefix_.Set(remotePath_.GetValue());
            }

            AddHeader("bucketId", BucketId);
            AddHeaderIfValue(ListMode == 1 ? "namePrefix" : "prefix", prefix_.Value);

            int mode = ListMode;
            switch (mode) 
            {
                 case 0 :
                    PrepareApiRequest("b2_list_file_names", queryBuilder);
                    AddHeaderIfValue("delimiter", delimiter_.Value);
                    // maxFileCount is omitted when it is -1.
                    AddHeaderIfInt(maxFileCount_ != -1, "maxFileCount", maxFileCount_);
                    if (isContinuing) 
                    {
                        AddHeader("startFileName", startFileName_.Value);
                    }
                    break;
                 case 1 :
                    PrepareApiRequest("b2_list_unfinished_large_files", queryBuilder);
                    if (isContinuing) 
                    {
                        // In mode 1 startFileName_ holds the next file id, so it is sent as
                        // startFileId.
                        AddHeader("startFileId", startFileName_.Value);
                    }
                    break;
                 case 2 :
                    PrepareApiRequest("b2_list_file_versions", queryBuilder);
                    AddHeaderIfValue("delimiter", delimiter_.Value);
                    AddHeaderIfInt(maxFileCount_ != -1, "maxFileCount", maxFileCount_);
                    if (isContinuing) 
                    {
                        // The mode 2 cursor stores a name and, optionally, a file id joined by
                        // "<#[|]#>"; "a.txt" alone sends only startFileName, while "a.txt<#[|]#>X"
                        // also sends startFileId "X".
                        StringList2 splitter = new StringList2();
                        ParseValues(lastObjectKey_.Value, "<#[|]#>", splitter);
                        AddHeader("startFileName", splitter.GetItem(0));
                        AddHeaderIf(splitter.GetCount() == 2, "startFileId", splitter.GetItem(1));
                        splitter = null;
                    }
                    break;
            }

            await SendCommandAsync(queryBuilder.Value(), 1, "");
            // Results from earlier pages are kept only when AccumulatePages is on and this call
            // continues the same mode; otherwise the list starts empty.
            if (!(AccumulatePages && lastListMode_ == ListMode) || !isContinuing) 
            {
                fileVersionObjects_.Clear();
            }

            await ReadFileListAsync();

            int listKind = ListMode;
            switch (listKind) 
            {
                 case 0 :
                    // The cursor is reset when the response has no next name, so the next call
                    // starts from the beginning.
                    bool hasNextName = await GetKeyPropsAsync("/json/nextFileName", true, startFileName_);
                    if (!hasNextName) 
                    {
                        startFileName_.Reset();
                    }
                    break;
                 case 1 :
                    bool hasNextId = await GetKeyPropsAsync("/json/nextFileId", true, startFileName_);
                    if (!hasNextId) 
                    {
                        startFileName_.Reset();
                    }
                    break;
                 case 2 :
                    bool hasNextNameAgain = await GetKeyPropsAsync("/json/nextFileName", true, lastObjectKey_);
                    if (hasNextNameAgain) 
                    {
                        // The next file id is appended with the same separator that the
                        // continuation step splits on, except when InDesignerRuntime returns true.
                        bool hasNextFileId = await HasKeyAsync("/json/nextFileId");
                        if (hasNextFileId && !InDesignerRuntime()) 
                        {
                            lastObjectKey_.Cat("<#[|]#>");
                            lastObjectKey_.Cat(ReadStringValue());
                        }
                    }
                    else 
                    {
                        lastObjectKey_.Reset();
                    }
                    break;
            }

            // Recorded so the next call can tell whether it is continuing the same listing.
            lastListMode_ = ListMode;
            queryBuilder = null;
        }
    }
}
