/*
 * Builds JSON request bodies for Dropbox API v2 file endpoints and either sends them or hands them
 * back in a buffer. Each request method first calls StartNewRequest, then writes one object into
 * the shared JsonBody before sending it. Metadata requests send to get_metadata and then load the
 * "/json" part of the response into the caller's UploadPlan. UploadRangeAsync adds a Range header
 * for the length of one send and restores the earlier headers afterwards.
 */
using System;
using System.Threading.Tasks;
using CloudStorage;

namespace CloudStorage
{
    internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient {
        public async Task GetMetadataAsync(string path, UploadPlan options) {
            StartNewRequest();
            await JsonBody.BeginObjectAsync();
            await WriteJsonStringAsync("path", path);
            await WriteJsonBooleanAsync("include_deleted", ProgressAbsolute);
            await JsonBody.EndObjectAsync();
            await SendCommandAsync("https://api.dropboxapi.com/2/files/get_metadata", 2, JsonBody.ToJson());
            await LoadMetadataAsync("/json", options);
        }

        /// <summary>
        /// When allowShared is true this calls copy_v2 with allow_shared_folder; when it is false
        /// it calls move_v2 with allow_ownership_transfer, each flag taken from its own field.
        /// </summary>
        public async Task MoveOrCopyAsync(string fromPath, string toPath, bool allowShared) {
            StartNewRequest();
            await JsonBody.BeginObjectAsync();
            await WriteJsonStringAsync("from_path", fromPath);
            await WriteJsonStringAsync("to_path", toPath);
            await WriteJsonBooleanAsync("autorename", dwh);
            await WriteJsonBooleanAsync(allowShared ? @"allow_shared_folder" : @"allow_ownership_transfer", allowShared ? allowCopySharedFolders : allowOwnershipTransfers);
            await JsonBody.EndObjectAsync();
            await SendCommandAsync(allowShared ? @"https://api.dropboxapi.com/2/files/copy_v2" : @"https://api.dropboxapi.com/2/files/move_v2", 2, JsonBody.ToJson());
        }

        public async Task CommitUploadSessionAsync(string folderPath, string cursor, long sinceTicks, TextBuffer2 buffer) {
            StartNewRequest();
            await JsonBody.BeginObjectAsync();
            // When resuming, the fields are nested. For example, sinceTicks 1024 gives
            // {"cursor":{"session_id":...,"offset":1024},"commit":{"path":...}}. Otherwise the
            // object stays flat.
            if (sinceTicks > 0 && AutoCloseFlag) {
                // A resumed commit with an empty session id fails here with code 508, before any
                // cursor is written.
                if (uploadSessionId.Length() == 0) throw new ApiException(508, @"UploadSessionId must be set before attempting to commit a resumable upload.");
                await JsonBody.WriteNameAsync("cursor");
                await JsonBody.BeginObjectAsync();
                await WriteJsonStringAsync("session_id", uploadSessionId.GetText());
                await WriteJsonValueAsync("offset", sinceTicks);
                await JsonBody.EndObjectAsync();
                await JsonBody.WriteNameAsync("commit");
                await JsonBody.BeginObjectAsync();
            };
            await WriteJsonStringAsync("path", folderPath);
            // Update mode needs an object holding ".tag" and the revision to replace. Every other
            // mode is written as a plain string.
            if (CompareNames(cursor, @"update") == 0) {
                await JsonBody.WriteNameAsync("mode");
                await JsonBody.BeginObjectAsync();
                await WriteJsonStringAsync(".tag", cursor);
                await WriteJsonStringAsync("update", updateRevision.GetText());
                await JsonBody.EndObjectAsync();
            } else {
                await WriteJsonStringAsync("mode", cursor);
            };
            await WriteJsonBooleanAsync("autorename", dwh);
            await WriteJsonPropertyAsync("client_modified", f(clientModifiedTime.GetText(), dateFormat.GetText(), @"yyyy-MM-ddTHH:mm:ssZ"), 2);
            await WriteJsonBooleanAsync("mute", muteFileUploads);
            await JsonBody.EndObjectAsync();
            // This closes the commit object opened above. The condition must match the first one
            // or the braces will not balance.
            if (sinceTicks > 0 && AutoCloseFlag) {
                await JsonBody.EndObjectAsync();
            };
            // The body is only stored in the caller's buffer and is never sent from here.
            buffer.Set(JsonBody.ToJson());
        }

        public async Task UploadRangeAsync(string path, bool overwrite) {
            TextBuffer2 rangeBuffer = new TextBuffer2();
            TextBuffer2 headerBuffer = new TextBuffer2();
            // Keeps the current headers so the finally block can put them back.
            headerBuffer.Set(GetOtherHeaders());
            try {
                ResumeIfNeeded(overwrite);
                if (StartByte > 0) {
                    rangeBuffer.Set(GetOtherHeaders());
                    // Puts the Range header on its own line when other headers already exist.
                    if (rangeBuffer.Length() > 0 && !rangeBuffer.EndsWith("\r\n")) {
                        rangeBuffer.Append("\r\n");
                    };
                    // Writes an open-ended range. For example, StartByte 500 gives "Range:
                    // bytes=500-".
                    rangeBuffer.Append(@"Range: bytes=");
                    rangeBuffer.Append(StartByte);
                    rangeBuffer.Append("-\r\n");
                    SetOtherHeaders(rangeBuffer.GetText());
                }
                skipContentType = true;
                BeginTransfer(overwrite);
                await SendRequestAsync2(path, 2, @"", false);
            }
            finally {
                // Runs even if the send throws, so the Range header does not carry over into later
                // requests.
                SetOtherHeaders(headerBuffer.GetText());
                FinishTransfer();
            };
            // Reached only when the send returned without throwing, since it comes after the
            // try/finally.
            await StartUploadAsync(content, overwrite);
        }

        public async Task LoadCachedEntryAsync(string name, UploadPlan entry) {
            // A matching preview entry is copied into the caller's entry, which skips
            // ProcessEntryAsync.
            UploadPlan cachedEntry = FindPreviewEntry(name);
            if (cachedEntry != null) {
                entry.CopyFrom(cachedEntry);
                return;
            };
            await ProcessEntryAsync(name, entry);
        }
    }
}
