/*
 * Runs file uploads and remote file-size lookups as hand-written async state machines nested in
 * StorageClient, each resuming at a numbered state after every awaited call on the owning client.
 * The upload machine may first write the local data into a temporary copy, then either sends it in
 * one request to the content endpoint or, when chunked, opens or reuses an upload session,
 * transfers the data, computes a digest and commits the parts. Both machines change request state
 * on Owner (headers, content type, JSON body, logging flag), so the upload saves those settings
 * first and restores them when it finishes or fails. The size lookup yields -1 when the name is
 * not a file id, the size field is absent, or an ApiException occurs.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient
    {
        private sealed partial class UploadStateMachine : IAsyncStateMachine
        {
            /// <summary>
            /// Named steps start at 100 so they never collide with resume states 0 to 26; a step is
            /// only a jump target inside Transfer, while a resume state is also stored in State
            /// across suspensions.
            /// </summary>
            private const int StepStart = 100;

            /// <summary>
            /// Entry point for chunk fields; Transfer jumps here after the optional name property.
            /// </summary>
            private const int StepFileFields = 101;

            /// <summary>
            /// Entry point for the simple-upload JSON fields, reached when the upload is not
            /// chunked.
            /// </summary>
            private const int StepTimestamps = 102;

            private const int StepCloseBody = 103;

            /// <summary>
            /// Builds the target URL; resumed uploads jump straight here and send no metadata body.
            /// </summary>
            private const int StepUploadUrl = 104;

            /// <summary>
            /// Transfers data and builds the commit request; reached directly on resume, or after
            /// the session has been created.
            /// </summary>
            private const int StepSendParts = 105;

            private const int StepCommitParts = 106;

            private const int StepSimpleUpload = 107;

            /// <summary>
            /// Run returns false only when it has registered a continuation, so any other exit is
            /// completion or failure and must finalize the builder exactly once.
            /// </summary>
            void IAsyncStateMachine.MoveNext()
            {
                int state = State;
                try
                {
                    if (!Run(ref state))
                    {
                        return;
                    }
                }
                catch (Exception exception)
                {
                    // -2 marks the machine finished; the buffers are dropped so no upload text is
                    // kept alive after the task completes.
                    State = -2;
                    SessionBody = null;
                    HeaderBuilder = null;
                    ExtraHeaders = null;
                    Builder.SetException(exception);
                    return;
                }
                State = -2;
                SessionBody = null;
                HeaderBuilder = null;
                ExtraHeaders = null;
                Builder.SetResult();
            }

            /// <summary>
            /// Three phases keyed on state: fresh start (outside 0..26), return from the
            /// temporary-file processing (0), and return from a Transfer await (1..26); each
            /// phase's setup is skipped when resuming into a later one.
            /// </summary>
            private bool Run(ref int state)
            {
                // step carries the resume point; it stays equal to state unless Suspend moves it
                // to 0 after a synchronous completion.
                int step = state;
                if (state < 0 || state > 26)
                {
                    // A resume needs both the auto-close flag and a positive start byte, and it
                    // reuses the existing session URL, which is checked on the next line.
                    IsResume = Owner.AutoCloseFlag && Owner.StartByte > 0L;
                    if (IsResume && Owner.uploadSessionUrl.Length() == 0) throw new ApiException(609, "UploadSessionId must be set before attempting to resume an upload.");
                    Owner.ValidateLocalFileReadable();
                    SessionBody = new TextBuffer2();
                    IsSessionCreated = false;
                    FileSize = Owner.GetUploadSize(Owner.uploadBuffer);
                    // Returning true here ends the upload with no request sent; a zero-byte new
                    // version is one such case.
                    if (Request.bl() != 0 || (FileSize == 0L && IsNewVersion))
                    {
                        return true;
                    }
                    // Only non-empty or stream-backed data is processed into the temporary path;
                    // otherwise the original source is uploaded and SessionBody keeps whatever
                    // text GenerateTempPath never wrote.
                    if ((FileSize > 0L || Owner.UploadStream != null) && Owner.IsEncryptionConfigured())
                    {
                        Owner.GenerateTempPath(SessionBody);
                        // Resume state 0 sits outside the try/finally below, so suspending here
                        // skips the cleanup; the finally runs only once Transfer is reached.
                        if (Suspend(Owner.ProcessFileAsync(SessionBody.GetText(), true, Owner.uploadBuffer, Owner.UploadStream), 0, ref state, ref step))
                        {
                            return false;
                        }
                    }
                }
                // Reached both after a real suspension at state 0 and when Suspend found
                // ProcessFileAsync already done, since Suspend sets step to 0 either way.
                if (step == 0)
                {
                    Resume(ref state);
                    // Marks that a temporary file now exists so the finally block deletes it, and
                    // the size is re-read from that file because processing can change its length.
                    IsSessionCreated = true;
                    FileSize = Owner.GetFileSize(SessionBody.GetText());
                }
                // Resume set state to -1, so this setup runs after the state-0 phase as well as on
                // a fresh start, but not when returning into Transfer.
                if (state < 1 || state > 26)
                {
                    // Example: a fresh upload with the auto-close flag and a 5000-byte file is
                    // chunked; with the flag off, or an empty file, it goes through the single
                    // content request.
                    IsChunked = IsResume || (Owner.AutoCloseFlag && FileSize > 0L);
                    ResumeOffset = -1L;
                    if (IsChunked && !IsSessionCreated && Owner.UploadStream != null)
                    {
                        // Records the stream position before any bytes are read so case 13 can
                        // seek back to it before computing the digest; -1 means there is nothing
                        // to seek.
                        ResumeOffset = Owner.GetUploadPosition();
                    }
                    UseSha1 = Owner.eo();
                    HeaderBuilder = new TextBuffer2();
                    ExtraHeaders = new TextBuffer2();
                }
                try
                {
                    // Transfer returns false on suspension, leaving state at a value from 1 to 26,
                    // which keeps the finally block from running its cleanup.
                    return Transfer(ref state);
                }
                finally
                {
                    // state is negative only when Transfer ran to the end or threw, so headers,
                    // content type, logging and the hash setting are restored exactly once per
                    // upload.
                    if (state < 0)
                    {
                        if (IsSessionCreated) Owner.DeleteFileQuietly(SessionBody.GetText());
                        Owner.SetRequestContentType(HeaderBuilder.GetText());
                        Owner.SetOtherHeaders(ExtraHeaders.GetText());
                        Owner.LogRequestResponse = false;
                        Owner.ResetRequestState();
                        Owner.SetUsePlatformHash(UseSha1);
                    }
                }
            }

            private bool Transfer(ref int state)
            {
                // A state outside 1..26 means Transfer is entered for the first time and starts at
                // StepStart; otherwise it continues right after the await that suspended it.
                int step = state >= 1 && state <= 26 ? state : StepStart;
                while (true)
                {
                    switch (step)
                    {
                        case StepStart:
                            // Saves the caller's content type and extra headers before they are
                            // replaced, so the finally block in Run can put them back.
                            HeaderBuilder.Set(Owner.GetRequestContentType());
                            ExtraHeaders.Set(Owner.GetOtherHeaders());
                            Owner.ClearLogs();
                            Owner.LogRequestResponse = true;
                            BodyBuilder = new TextBuffer2();
                            if (IsResume)
                            {
                                step = StepUploadUrl;
                                break;
                            }
                            Owner.StartNewRequest();
                            // Every JSON write is awaited through Suspend; when the task is
                            // already complete the loop falls through to the resume case without
                            // leaving the method.
                            if (Suspend(Owner.JsonBody.BeginObjectAsync(), 1, ref state, ref step)) return false;
                            break;
                        case 1:
                            Resume(ref state);
                            if (IsNewVersion)
                            {
                                step = StepFileFields;
                                break;
                            }
                            // New versions skip the name property; chunked sessions name the field
                            // file_name, while simple uploads use name.
                            if (Suspend(Owner.WriteJsonStringAsync(IsChunked ? "file_name" : "name", Request.bR()), 2, ref state, ref step)) return false;
                            break;
                        case 2:
                            Resume(ref state);
                            step = StepFileFields;
                            break;
                        case StepFileFields:
                            if (!IsChunked)
                            {
                                step = StepTimestamps;
                                break;
                            }
                            // Chunked bodies carry the byte count measured in Run, which is the
                            // processed file's size when a temporary copy was made.
                            if (Suspend(Owner.WriteJsonValueAsync("file_size", FileSize), 3, ref state, ref step)) return false;
                            break;
                        case 3:
                            Resume(ref state);
                            if (IsNewVersion)
                            {
                                step = StepCloseBody;
                                break;
                            }
                            if (Suspend(Owner.WriteJsonStringAsync("folder_id", Owner.StripResourcePrefix(Request.bn())), 4, ref state, ref step)) return false;
                            break;
                        case 4:
                            Resume(ref state);
                            step = StepCloseBody;
                            break;
                        case StepTimestamps:
                            // Simple uploads nest the modified and created times and a parent
                            // object holding the stripped folder id; new versions stop after the
                            // modified time.
                            if (Suspend(Owner.WriteJsonPropertyAsync("content_modified_at", Owner.clientModifiedTime.GetText(), 2), 5, ref state, ref step)) return false;
                            break;
                        case 5:
                            Resume(ref state);
                            if (IsNewVersion)
                            {
                                step = StepCloseBody;
                                break;
                            }
                            if (Suspend(Owner.WriteJsonPropertyAsync("content_created_at", Owner.clientCreatedTime.GetText(), 2), 6, ref state, ref step)) return false;
                            break;
                        case 6:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.WriteNameAsync("parent"), 7, ref state, ref step)) return false;
                            break;
                        case 7:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.BeginObjectAsync(), 8, ref state, ref step)) return false;
                            break;
                        case 8:
                            Resume(ref state);
                            if (Suspend(Owner.WriteJsonStringAsync("id", Owner.StripResourcePrefix(Request.bn())), 9, ref state, ref step)) return false;
                            break;
                        case 9:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.EndObjectAsync(), 10, ref state, ref step)) return false;
                            break;
                        case 10:
                            Resume(ref state);
                            step = StepCloseBody;
                            break;
                        case StepCloseBody:
                            if (Suspend(Owner.JsonBody.EndObjectAsync(), 11, ref state, ref step)) return false;
                            break;
                        case 11:
                            Resume(ref state);
                            // When the JSON serializes to an empty object it is cleared, so the
                            // later request gets an empty body instead of {}.
                            BodyBuilder.Set(Owner.JsonBody.ToJson());
                            if (BodyBuilder.EqualsIgnoreCase("{}"))
                            {
                                BodyBuilder.Clear();
                            }
                            step = StepUploadUrl;
                            break;
                        case StepUploadUrl:
                            UrlBuilder = new TextBuffer2();
                            UrlBuilder.Set("https://upload.box.com/api/2.0/files");
                            if (IsNewVersion && !IsResume)
                            {
                                // A new version targets the existing file id under the files path;
                                // a resumed upload keeps the base path because it goes on to use
                                // the stored session URL.
                                UrlBuilder.AppendFormat("/%s", new object[] { Owner.StripResourcePrefix(Request.I()) });
                            }
                            if (!IsChunked)
                            {
                                step = StepSimpleUpload;
                                break;
                            }
                            if (IsResume)
                            {
                                step = StepSendParts;
                                break;
                            }
                            UrlBuilder.Append("/upload_sessions");
                            // Opens the upload session by posting the metadata body; on resume
                            // this request is skipped and the session URL from the earlier attempt
                            // is used.
                            if (Suspend(Owner.CompleteRequestAsync(UrlBuilder.GetText(), BodyBuilder.GetText()), 12, ref state, ref step)) return false;
                            break;
                        case 12:
                            Resume(ref state);
                            step = StepSendParts;
                            break;
                        case StepSendParts:
                            // A recorded stream offset turns off the platform hash before the
                            // transfer; Run's finally restores the value captured in UseSha1.
                            if (ResumeOffset > -1L)
                            {
                                Owner.SetUsePlatformHash(false);
                            }
                            if (Suspend(Owner.TransferFileAsync(FileSize, Owner.uploadBuffer, SessionBody.GetText()), 13, ref state, ref step)) return false;
                            break;
                        case 13:
                            Resume(ref state);
                            RequestHeaders = new TextBuffer2();
                            DigestBuilder = new TextBuffer2();
                            // Seeks back to the offset recorded in Run, after the transfer has
                            // read the stream, so the digest below is computed over the same data.
                            Owner.SeekUploadStream(ResumeOffset);
                            // The digest text is reused twice: in the Digest header and, after
                            // ListUploadedFragmentsAsync receives the same buffer, as the raw
                            // content of the parts array.
                            Owner.ComputeDigest(null, SessionBody.GetText(), UseSha1, true, DigestBuilder);
                            RequestHeaders.Format("Digest: sha=%s\r\n", new object[] { DigestBuilder.GetText() });
                            // If-Match is sent only for new versions with a non-empty value, so a
                            // plain upload never makes the commit conditional.
                            if (IsNewVersion && Owner.GetLength(Request.v()) > 0)
                            {
                                RequestHeaders.AppendFormat("If-Match: %s\r\n", new object[] { Request.v() });
                            }
                            Owner.SetOtherHeaders(RequestHeaders.GetText());
                            Owner.SetRequestContentType("application/json");
                            if (Suspend(Owner.ListUploadedFragmentsAsync(DigestBuilder), 14, ref state, ref step)) return false;
                            break;
                        case 14:
                            Resume(ref state);
                            Owner.StartNewRequest();
                            if (Suspend(Owner.JsonBody.BeginObjectAsync(), 15, ref state, ref step)) return false;
                            break;
                        case 15:
                            Resume(ref state);
                            // The attributes object is written only when a modified time was
                            // given; otherwise the body holds only the parts array.
                            if (Owner.clientModifiedTime.Length() <= 0)
                            {
                                step = StepCommitParts;
                                break;
                            }
                            if (Suspend(Owner.JsonBody.WriteNameAsync("attributes"), 16, ref state, ref step)) return false;
                            break;
                        case 16:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.BeginObjectAsync(), 17, ref state, ref step)) return false;
                            break;
                        case 17:
                            Resume(ref state);
                            if (Suspend(Owner.WriteJsonStringAsync("content_modified_at", Owner.clientModifiedTime.GetText()), 18, ref state, ref step)) return false;
                            break;
                        case 18:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.EndObjectAsync(), 19, ref state, ref step)) return false;
                            break;
                        case 19:
                            Resume(ref state);
                            step = StepCommitParts;
                            break;
                        case StepCommitParts:
                            if (Suspend(Owner.JsonBody.WriteNameAsync("parts"), 20, ref state, ref step)) return false;
                            break;
                        case 20:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.BeginArrayAsync(), 21, ref state, ref step)) return false;
                            break;
                        case 21:
                            Resume(ref state);
                            // Writes the buffer text unescaped as the array item, so it must
                            // already be valid JSON when this step runs.
                            if (Suspend(Owner.JsonBody.WriteRawItemAsync(DigestBuilder.GetText()), 22, ref state, ref step)) return false;
                            break;
                        case 22:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.EndArrayAsync(), 23, ref state, ref step)) return false;
                            break;
                        case 23:
                            Resume(ref state);
                            if (Suspend(Owner.JsonBody.EndObjectAsync(), 24, ref state, ref step)) return false;
                            break;
                        case 24:
                            Resume(ref state);
                            UrlBuilder.Set(Owner.uploadSessionUrl.GetText());
                            UrlBuilder.Append("/commit");
                            // Set before the commit so the session URL is sent as-is with no query
                            // parameters appended.
                            Owner.skipQueryParameters = true;
                            if (Suspend(Owner.SendCommandAsync(UrlBuilder.GetText(), 2, Owner.JsonBody.ToJson()), 25, ref state, ref step)) return false;
                            break;
                        case 25:
                            Resume(ref state);
                            RequestHeaders = null;
                            DigestBuilder = null;
                            // -1 matches no case and falls to default, which ends the loop and
                            // reports completion.
                            step = -1;
                            break;
                        case StepSimpleUpload:
                            UrlBuilder.Append("/content");
                            // The simple path sends everything in one request with the JSON
                            // metadata body and the temporary file path, plus a version match
                            // value only for new versions.
                            if (Suspend(Owner.SendRequestAsync(UrlBuilder.GetText(), Request.bR(), IsNewVersion ? Request.v() : "", BodyBuilder, SessionBody.GetText()), 26, ref state, ref step)) return false;
                            break;
                        case 26:
                            Resume(ref state);
                            step = -1;
                            break;
                        default:
                            // Shared exit for both upload paths; the per-request builders are
                            // dropped before Run's finally restores the client state.
                            BodyBuilder = null;
                            UrlBuilder = null;
                            return true;
                    }
                }
            }

            /// <summary>
            /// Always records resumeState in step; returns false when the task is already done so
            /// the caller continues synchronously, and true after storing the state and registering
            /// this machine as the continuation.
            /// </summary>
            private bool Suspend(Task task, int resumeState, ref int state, ref int step)
            {
                TaskAwaiter awaiter = task.GetAwaiter();
                Awaiter = awaiter;
                step = resumeState;
                if (awaiter.IsCompleted)
                {
                    return false;
                }
                // State is written before registering so a continuation that runs at once on
                // another thread already sees the correct resume point.
                State = state = resumeState;
                UploadStateMachine stateMachine = this;
                Builder.AwaitUnsafeOnCompleted(ref awaiter, ref stateMachine);
                return true;
            }

            /// <summary>
            /// Clears the stored awaiter and sets state to -1 before GetResult, so a faulted task
            /// rethrows while the machine is already marked as running and Run's cleanup applies.
            /// </summary>
            private void Resume(ref int state)
            {
                TaskAwaiter awaiter = Awaiter;
                Awaiter = default(TaskAwaiter);
                State = state = -1;
                awaiter.GetResult();
            }

            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
            {
            }
        }

        /// <summary>
        /// Asks the server for one file's size and produces -1 instead of failing when the lookup
        /// cannot give a value.
        /// </summary>
        private sealed class FileSizeStateMachine : IAsyncStateMachine
        {
            /// <summary>
            /// -1 while running, 0 while awaiting the request, 1 while awaiting the field lookup,
            /// -2 once finished.
            /// </summary>
            public int State;

            public AsyncTaskMethodBuilder<long> Builder;

            public string FileName;

            public string Version;

            public StorageClient Owner;

            private long Size;

            private TextBuffer2 QueryBuilder;

            private bool Exists;

            /// <summary>
            /// Holds an ApiException raised by the request or lookup; catching it lets the task
            /// complete normally with the default size.
            /// </summary>
            private ApiException Exception;

            private TaskAwaiter Awaiter;

            private TaskAwaiter<bool> BoolAwaiter;

            void IAsyncStateMachine.MoveNext()
            {
                int state = State;
                try
                {
                    if (!Run(ref state))
                    {
                        return;
                    }
                }
                catch (System.Exception exception)
                {
                    State = -2;
                    QueryBuilder = null;
                    Builder.SetException(exception);
                    return;
                }
                State = -2;
                QueryBuilder = null;
                Builder.SetResult(Size);
            }

            private bool Run(ref int state)
            {
                // Headers and the resource path are set up only on the first entry; resuming at 0
                // or 1 must not add them again.
                if (state < 0 || state > 1)
                {
                    Size = -1L;
                    // A name that is not a file id yields -1 with no request sent.
                    if (!Owner.IsFileId(FileName))
                    {
                        return true;
                    }
                    QueryBuilder = new TextBuffer2();
                    Owner.AppendResourcePath("", FileName, QueryBuilder);
                    Owner.AddHeaderIfValue("version", Version);
                    Owner.AddHeader("fields", "size");
                }
                try
                {
                    // State 1 jumps straight to reading the lookup result; state 0 skips sending
                    // and collects the finished request.
                    if (state != 1)
                    {
                        if (state != 0)
                        {
                            // The command is sent with an empty body, so the file is identified
                            // only by the path and the version and fields headers.
                            TaskAwaiter sendAwaiter = Owner.SendCommandAsync(QueryBuilder.GetText(), 1, "").GetAwaiter();
                            Awaiter = sendAwaiter;
                            if (!sendAwaiter.IsCompleted)
                            {
                                State = state = 0;
                                FileSizeStateMachine stateMachine = this;
                                Builder.AwaitUnsafeOnCompleted(ref sendAwaiter, ref stateMachine);
                                return false;
                            }
                        }
                        TaskAwaiter sent = Awaiter;
                        Awaiter = default(TaskAwaiter);
                        State = state = -1;
                        sent.GetResult();
                        TaskAwaiter<bool> sizeAwaiter = Owner.TrySelectAsync("/json/size").GetAwaiter();
                        BoolAwaiter = sizeAwaiter;
                        if (!sizeAwaiter.IsCompleted)
                        {
                            State = state = 1;
                            FileSizeStateMachine stateMachine = this;
                            Builder.AwaitUnsafeOnCompleted(ref sizeAwaiter, ref stateMachine);
                            return false;
                        }
                    }
                    TaskAwaiter<bool> found = BoolAwaiter;
                    BoolAwaiter = default(TaskAwaiter<bool>);
                    State = state = -1;
                    Exists = found.GetResult();
                    // The size is read only when the lookup reports the field present; otherwise
                    // the result stays -1.
                    if (Exists) Size = Owner.GetResponseLong();
                }
                catch (ApiException exception)
                {
                    Exception = exception;
                }
                return true;
            }

            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
            {
            }
        }

    }
}
