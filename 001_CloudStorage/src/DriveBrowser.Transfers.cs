/*
 * Sends item content and item properties to a remote drive for a partial client class.
 * ContentReader picks one of three upload paths: a single direct request for zero-length content,
 * a new upload session followed by a transfer, or resuming an existing session from StartByte.
 * Before any path runs, it can encrypt the content into a temporary file. MetadataUpdater builds a
 * JSON body with name, description, parent reference and file system times, then sends it with an
 * optional If-Match header. ChunkRangeUploader, FragmentUploader and ContentWriter send bodies to
 * the session URL, sharing StartByte, uploadSessionUrl, LogRequestResponse and the
 * preAuthenticatedUrl, completeUrl and decodeQuery flags.
 */
using System.Threading.Tasks;
#pragma warning disable

#nullable disable warnings

namespace CloudStorage {
    partial class DriveBrowser : ClientBase, IRemoteItem, ICertificateHolder, ICloudClient {

        async Task ContentReader(ItemSink Item, bool IsNewUpload) {
            // A resume (AutoCloseFlag set and StartByte past zero) needs a session URL that is
            // already known, so this fails before any local file is read.
            if (AutoCloseFlag && StartByte > 0 && uploadSessionUrl.Length() == 0)
                throw new ApiException(609, "ResumeURL must be set before attempting to resume an upload.");
            ValidateLocalFileReadable();
            TextBuffer2 tempFile = new TextBuffer2();
            bool hasUploaded = false;
            long byteCount = GetUploadSize(chunk);
            // Nothing is sent when ItemType() is nonzero, or when the content is empty and this is not a
            // new upload.
            if (Item.ItemType() == 0 && (byteCount != 0 || IsNewUpload)) {
                // When encryption is configured, the content is written through ProcessFileAsync
                // into a temp file, and byteCount is replaced with that file's size so the size
                // sent matches the file actually uploaded.
                if ((byteCount > 0 || UploadStream != null) && IsEncryptionConfigured()) {
                    GenerateTempPath(tempFile);
                    await ProcessFileAsync(tempFile.GetText(), true, chunk, UploadStream);
                    // Marks that a temp file exists, so the finally block deletes it.
                    hasUploaded = true;
                    byteCount = GetFileSize(tempFile.GetText());
                }
                TextBuffer2 contentType = new TextBuffer2();
                TextBuffer2 metadataBuffer = new TextBuffer2();
                // The current content type, extra headers and redirect limit are saved here,
                // because the branches below change them and the finally block must put them back;
                // chunkIndex holds the redirect limit despite its name.
                int chunkIndex = GetRedirectLimit();
                try {
                    contentType.Set(GetRequestContentType());
                    metadataBuffer.Set(GetOtherHeaders());
                    ClearLogs();
                    // While this is true, ContentWriter keeps the logs instead of clearing them
                    // after each send, so one upload collects a single log; it is reset to false
                    // in the finally block.
                    LogRequestResponse = true;
                    // Zero-length content skips the session and goes out in one request that
                    // carries the conflict-behavior header.
                    if (byteCount == 0) {
                        TextBuffer2 contentBuffer = new TextBuffer2();
                        X("content", Item.Name(), contentBuffer);
                        Ij();
                        AddHeader("@microsoft.graph.conflictBehavior", conflictBehavior.GetText());
                        SetRequestContentType("application/octet-stream");
                        try {
                            // Progress is opened here and closed in the finally block, so it ends
                            // even when the send throws.
                            BeginNestedProgress(0);
                            await SendCommandAsync(contentBuffer.GetText(), 5, "");
                        } finally {
                            EndProgress();
                        }
                    }
                    else if (!AutoCloseFlag || StartByte <= 0) {
                        // A new session is created when this is not a resume. For example, with
                        // AutoCloseFlag set and StartByte 0, the session is created and
                        // TransferFileAsync runs with a redirect limit of 0; with AutoCloseFlag
                        // clear, U runs instead.
                        await CreateUploadSessionAsync(Item, IsNewUpload);
                        SetRequestContentType("application/octet-stream");
                        if (AutoCloseFlag) {
                            SetRedirectLimit(0);
                            await TransferFileAsync(byteCount, chunk, tempFile.GetText());
                        }
                        else
                            await U(byteCount, tempFile.GetText());
                    }
                    else {
                        // Resume path: the check at the top guarantees uploadSessionUrl is
                        // non-empty, so no new session is created.
                        SetRequestContentType("application/octet-stream");
                        SetRedirectLimit(0);
                        await TransferFileAsync(byteCount, chunk, tempFile.GetText());
                    }
                }
                finally {
                    if (hasUploaded)
                        DeleteFileQuietly(tempFile.GetText());
                    SetRequestContentType(contentType.GetText());
                    SetOtherHeaders(metadataBuffer.GetText());
                    SetRedirectLimit(chunkIndex);
                    LogRequestResponse = false;
                    ResetRequestState();
                }
            }
        }

        async Task MetadataUpdater(ItemSink Item) {
            TextBuffer2 responseBuffer = new TextBuffer2();
            TextBuffer2 headerBuffer = new TextBuffer2();
            TextBuffer2 nameBuffer = new TextBuffer2();
            TextBuffer2 pathBuffer = new TextBuffer2();
            // nameBuffer keeps the original extra headers to restore after the send, while
            // headerBuffer is a copy that may gain If-Match.
            nameBuffer.Set(GetOtherHeaders());
            headerBuffer.Set(GetOtherHeaders());
            // A CRLF terminator is added first so If-Match starts its own line, e.g. "X-A: 1"
            // becomes "X-A: 1\r\nIf-Match: abc\r\n".
            if (headerBuffer.Length() > 0 && !headerBuffer.EndsWith("\r\n"))
               headerBuffer.Append("\r\n");
            if (GetLength(Item.ETag()) > 0)
                headerBuffer.AppendFormat("If-Match: %s\r\n", new object[] { Item.ETag() });
            H("", Item.Id(), Item.Path(), responseBuffer);
            Ij();
            ((ClientBase)this).StartNewRequest();
            await JsonBody.BeginObjectAsync();

            await JsonBody.WritePropertyAsync("@microsoft.graph.conflictBehavior", conflictBehavior.GetText(), 2);
            await JsonBody.WritePropertyAsync("name", Item.Name(), 2);
            await ((ClientBase)this).WriteJsonPropertyAsync("description", Item.Description(), 2);
            pathBuffer.Set(Item.ParentId());
            // The parent id, after ResolveRootIdAsync processes it, takes precedence. If it is
            // empty, the parent path is used with "/drive/root:" in front, e.g. "/Docs" becomes
            // "/drive/root:/Docs". If both are empty, no parentReference is written.
            await ResolveRootIdAsync(pathBuffer);
            if (pathBuffer.Length() > 0) {
                await JsonBody.WriteNameAsync("parentReference");
                await JsonBody.BeginObjectAsync();

                await JsonBody.WritePropertyAsync("id", pathBuffer.GetText(), 2);
                await JsonBody.EndObjectAsync();
                
            }
            else if (GetLength(Item.ParentPath()) > 0) {
                pathBuffer.Set("/drive/root:");
                pathBuffer.Append(Item.ParentPath());
                await JsonBody.WriteNameAsync("parentReference");
                await JsonBody.BeginObjectAsync();
                await JsonBody.WritePropertyAsync("path", pathBuffer.GetText(), 2);
                await JsonBody.EndObjectAsync();

            }
            // fileSystemInfo is written only when at least one of the two times is set.
            if (fileSystemCreated.Length() > 0 || fileSystemModified.Length() > 0) {
                await JsonBody.WriteNameAsync("fileSystemInfo");
                await JsonBody.BeginObjectAsync();

                await ((ClientBase)this).WriteJsonPropertyAsync("createdDateTime", fileSystemCreated.GetText(), 2);
                await ((ClientBase)this).WriteJsonPropertyAsync("lastModifiedDateTime", fileSystemModified.GetText(), 2);
                await JsonBody.EndObjectAsync();

            }
            await JsonBody.EndObjectAsync();
            try {
                SetOtherHeaders(headerBuffer.GetText());
                await SendCommandAsync(responseBuffer.GetText(), 7, JsonBody.ToJson());
            }
            finally {
                SetOtherHeaders(nameBuffer.GetText());
            }
            // The times are copied into Item only after the send returns, so an exception leaves
            // Item unchanged.
            if (fileSystemCreated.Length() > 0)
                Item.SetFileSystemCreated(fileSystemCreated.GetText());
            if (fileSystemModified.Length() > 0)
                Item.SetFileSystemModified(fileSystemModified.GetText());
        }

        async Task ChunkRangeUploader(long ChunkStart, string SessionUrl) {
            q(0, ChunkStart - 1, ChunkStart);
            // When isFinal is true, the chunk bytes are sent to the session URL; otherwise a
            // command with an empty body is sent.
            bool isFinal = await CanSkipUploadAsync(SessionUrl);
            // The range request is skipped only when CanSkipUploadAsync returns true and chunk holds
            // no bytes.
            if (!isFinal || chunk.GetLength() != 0) {
                try {
                    BeginNestedProgress(ChunkStart);
                    // With preAuthenticatedUrl set, ContentWriter skips the authorizer and sends
                    // without the current authorization.
                    preAuthenticatedUrl = completeUrl = decodeQuery = true;
                    if (isFinal)
                        await SendChunkAsync(uploadSessionUrl.GetText(), 5, chunk.GetBytes(), chunk.GetLength(), true);
                    else
                        await SendCommandAsync(uploadSessionUrl.GetText(), 5, "");
                }
                finally {
                    EndProgress();
                }
            }
        }

        async Task FragmentUploader(ByteBuffer2 Chunk, long TargetOffset) {
            preAuthenticatedUrl = completeUrl = decodeQuery = true;
            // The range runs from StartByte to StartByte plus the length minus one, e.g. StartByte
            // 0 with 320 bytes gives 0 to 319.
            q(StartByte, StartByte + Chunk.GetLength() - 1, TargetOffset);
            await SendChunkAsync(uploadSessionUrl.GetText(), 5, Chunk.GetBytes(), Chunk.GetLength(), true);
            // StartByte advances to TargetOffset after the send, so the next fragment continues
            // from there.
            StartByte = TargetOffset;
            TextBuffer2 responseBuffer = new TextBuffer2();
            responseBuffer.Set(ReadStatusLine());
            if (responseBuffer.Contains("202"))
                Ix();
        }

        async Task ContentWriter(string Path, int Attempts, byte[] Data, int Length, bool UseFallback) {
            // A negative Length means the whole array is sent.
            if (Length < 0)
                Length = Data.Length;
            // Authorization comes from the authorizer only for requests that are not
            // pre-authenticated and have no explicit access token setting.
            if (authorizer.x() && !preAuthenticatedUrl && accessTokenSetting.Length() == 0) {
                if (authorizer.I())
                    await authorizer.v(false);
                SetRawAuthorization(authorizer.M());
            }
            TextBuffer2 headerBuffer = new TextBuffer2();
            TextBuffer2 extraBuffer = new TextBuffer2();
            try {
                if (preAuthenticatedUrl) {
                    // The current authorization is saved and cleared so the pre-authenticated URL
                    // is sent without it; the finally block restores it only if the saved value is
                    // non-empty.
                    extraBuffer.Set(GetAuthorization());
                    SetRawAuthorization("");
                }
                i(Path, headerBuffer);
                SetTargetUrl(headerBuffer.GetText());
                SetBodyBytes(Data, 0, Length);
                await SendWithRetryAsync(Attempts, UseFallback);
            }
            finally {
                if (extraBuffer.Length() > 0)
                    SetRawAuthorization(extraBuffer.GetText());
                // Logs are cleared after each send unless ContentReader has asked to keep them for
                // the whole upload.
                if (!LogRequestResponse)
                    ClearLogs();
                LogTransfer();
                ResetRequestState();
            }
        }
    }
}
