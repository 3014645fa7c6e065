/*
 * Builds request URLs, resolves export formats, reads resumable-upload status, forwards events and
 * answers name-keyed settings for the drive client, with each Task-returning entry point starting
 * an IAsyncStateMachine object that carries its arguments. A request URL is built in
 * AppendPathAndQuery: it starts from baseUrl, appends the path, has MergeQueryParameters join
 * every pending "q" filter into one, re-reads any query string already on the path and then writes
 * queryParams out URL-encoded. State shared between calls lives in client fields such as
 * queryParams, queryParameters, the four export-format buffers, requestedFields and StartByte,
 * which ResolveResumeStatus moves forward from a 308 response. PropertyGetterState answers the
 * settings the client holds itself and passes any other name on to credentials or to the base
 * ProcessRequestAsync.
 */
namespace CloudStorage {
    internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient {
        /// <summary>
        /// Creates an InitializeState, links it to this client, marks it as not yet started (-1)
        /// and starts it. Builder.Start runs MoveNext on the calling thread up to the first await
        /// that is still pending, so the returned task may already be complete. The other
        /// Task-returning methods below follow the same pattern with their own machine type and
        /// arguments.
        /// </summary>
        private System.Threading.Tasks.Task InitializeAsync() {
            DriveClient.InitializeState machine;
            machine = new DriveClient.InitializeState();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<DriveClient.InitializeState>(ref machine);
            return machine.Builder.Task;
        }
        /// <summary>
        /// Starts a FileMetadataFetcher that carries fileId and the UploadRequest target.
        /// </summary>
        private System.Threading.Tasks.Task UpdateItemAsync(string fileId, UploadRequest target) {
            DriveClient.FileMetadataFetcher machine;
            machine = new DriveClient.FileMetadataFetcher();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.FileId = fileId;
            machine.Target = target;
            machine.State = -1;
            machine.Builder.Start<DriveClient.FileMetadataFetcher>(ref machine);
            return machine.Builder.Task;
        }
        /// <summary>
        /// Starts a FileListFetcher whose only argument is the isSharedDrive flag.
        /// </summary>
        private System.Threading.Tasks.Task SetFlagAsync(bool isSharedDrive) {
            DriveClient.FileListFetcher machine;
            machine = new DriveClient.FileListFetcher();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.IsSharedDrive = isSharedDrive;
            machine.State = -1;
            machine.Builder.Start<DriveClient.FileListFetcher>(ref machine);
            return machine.Builder.Task;
        }
        /// <summary>
        /// Same start pattern as above, but FlushState names its fields builder, owner and state in
        /// lower case.
        /// </summary>
        private System.Threading.Tasks.Task FlushAsync() {
            DriveClient.FlushState machine;
            machine = new DriveClient.FlushState();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.owner = this;
            machine.state = -1;
            machine.builder.Start<DriveClient.FlushState>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// Starts a CapabilitiesLoader with a file id and a ChunkStatus listener, the same
        /// parameter types that LoadCapabilitiesAsync takes.
        /// </summary>
        private System.Threading.Tasks.Task AddPermissionAsync(string fileId, ChunkStatus listener) {
            DriveClient.CapabilitiesLoader machine;
            machine = new DriveClient.CapabilitiesLoader();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.service = this;
            machine.fileId = fileId;
            machine.listener = listener;
            machine.state = -1;
            machine.builder.Start<DriveClient.CapabilitiesLoader>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// Turns the last response into a resume point: it returns 0 after setting StartByte to one
        /// past the last byte the Range value reports, and returns 600 otherwise.
        /// </summary>
        private int ResolveResumeStatus() {
            TextBuffer2 range;
            range = new TextBuffer2();
            TextBuffer2 status;
            status = new TextBuffer2();
            status.Set(ReadStatusLine());
            // "308" must be found after the first character of the status line; finding it at
            // index 0 does not count.
            if (status.IndexOf("308") > 0) {
                range.Set(cW("Range"));
                if (range.Length() > 0) {
                    // For a Range value of "bytes=0-1048575" the dash is at index 7. Removing the
                    // first 8 characters leaves "1048575", so StartByte becomes 1048576 and the
                    // next chunk starts there.
                    int dash = range.IndexOf("-");
                    if (dash > 0) {
                        range.RemoveStart(dash + 1);
                        StartByte = range.ToLong() + 1L;
                        return 0;
                    }
                }
            }
            // A different status, an empty Range value, or a Range with no dash after its first
            // character all reach this line, and StartByte is left as it was.
            return 600;
        }
        /// <summary>
        /// Starts an UploadSessionCreator with the size, MIME type and parent id, the same three
        /// arguments that CreateUploadSessionAsync takes.
        /// </summary>
        private System.Threading.Tasks.Task UploadChunkAsync(long fileSize, string mimeType, string parentId) {
            DriveClient.UploadSessionCreator machine;
            machine = new DriveClient.UploadSessionCreator();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.service = this;
            machine.fileSize = fileSize;
            machine.mimeType = mimeType;
            machine.parentId = parentId;
            machine.state = -1;
            machine.builder.Start<DriveClient.UploadSessionCreator>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// Starts a MoveToTrashState with the file id and the trashedFlag value.
        /// </summary>
        private System.Threading.Tasks.Task MoveToTrashAsync(string fileId, bool trashedFlag) {
            DriveClient.MoveToTrashState machine;
            machine = new DriveClient.MoveToTrashState();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.owner = this;
            machine.fileId = fileId;
            machine.trashedFlag = trashedFlag;
            machine.state = -1;
            machine.builder.Start<DriveClient.MoveToTrashState>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// Works in place on both buffers: mimeType comes in as the item's own type and leaves as
        /// the export type, and extension is set to "." plus the chosen format. A setting may hold
        /// a bare format with an optional leading dot, such as ".pdf", or an explicit "format,mime"
        /// pair. An unknown bare format throws ApiException 202 naming the setting.
        /// </summary>
        private void ResolveExportMimeType(TextBuffer2 mimeType, TextBuffer2 extension) {
            TextBuffer2 format;
            format = new TextBuffer2();
            if (mimeType.EqualsIgnoreCase("application/vnd.google-apps.document")) {
                format.Set(docsExportFormat.GetText());
                // A leading dot is dropped so that ".docx" and "docx" select the same entry below.
                if (format.IndexOf('.') == 0) {
                    format.RemoveStart(1);
                }
                // With a comma, the text after it is taken as the MIME type and the text before it
                // as the format. For example, "csv,text/plain" gives mimeType "text/plain" and
                // extension ".csv" without consulting the table.
                int comma = format.IndexOf(',');
                if (comma != -1) {
                    mimeType.Set(format.SubstringFrom(comma + 1));
                    format.KeepRange(0, comma);
                } else {
                    // Bare formats are matched one by one through CompareNamesExact. For example,
                    // "docx" selects the wordprocessingml MIME type and later produces extension
                    // ".docx".
                    if (CompareNamesExact(format.GetText(), "docx") == 0) {
                        mimeType.Set("application/vnd.openxmlformats-officedocument.wordprocessingml.document");
                    } else if (CompareNamesExact(format.GetText(), "epub") == 0) {
                        mimeType.Set("application/epub+zip");
                    } else if (CompareNamesExact(format.GetText(), "htm") == 0 || CompareNamesExact(format.GetText(), "html") == 0) {
                        mimeType.Set("text/html");
                    } else if (CompareNamesExact(format.GetText(), "odt") == 0) {
                        mimeType.Set("application/vnd.oasis.opendocument.text");
                    } else if (CompareNamesExact(format.GetText(), "pdf") == 0) {
                        mimeType.Set("application/pdf");
                    } else if (CompareNamesExact(format.GetText(), "rtf") == 0) {
                        mimeType.Set("application/rtf");
                    } else if (CompareNamesExact(format.GetText(), "txt") == 0) {
                        mimeType.Set("text/plain");
                    } else if (CompareNamesExact(format.GetText(), "zip") == 0) {
                        mimeType.Set("application/zip");
                    } else {
                        // Reached for a bare format missing from the table, such as "doc". The
                        // thrown ApiException leaves mimeType unchanged.
                        throw new ApiException(202, "Invalid value set for DocsExportFormat setting.");
                    }
                }
            } else if (mimeType.EqualsIgnoreCase("application/vnd.google-apps.drawing")) {
                format.Set(drawingsExportFormat.GetText());
                if (format.IndexOf('.') == 0) {
                    format.RemoveStart(1);
                }
                int comma = format.IndexOf(',');
                if (comma != -1) {
                    mimeType.Set(format.SubstringFrom(comma + 1));
                    format.KeepRange(0, comma);
                } else {
                    if (CompareNamesExact(format.GetText(), "jpg") == 0 || CompareNamesExact(format.GetText(), "jpeg") == 0) {
                        mimeType.Set("image/jpeg");
                    } else if (CompareNamesExact(format.GetText(), "pdf") == 0) {
                        mimeType.Set("application/pdf");
                    } else if (CompareNamesExact(format.GetText(), "png") == 0) {
                        mimeType.Set("image/png");
                    } else if (CompareNamesExact(format.GetText(), "svg") == 0) {
                        // For svg, mimeType is set to empty while extension still becomes ".svg".
                        mimeType.Set("");
                    } else {
                        throw new ApiException(202, "Invalid value set for DrawingsExportFormat setting.");
                    }
                }
            } else if (mimeType.EqualsIgnoreCase("application/vnd.google-apps.form")) {
                // Forms and scripts have one fixed output each, and no setting is read.
                mimeType.Set("application/zip");
                format.Set("zip");
            } else if (mimeType.EqualsIgnoreCase("application/vnd.google-apps.script")) {
                mimeType.Set("application/vnd.google-apps.script+json");
                format.Set("json");
            } else if (mimeType.EqualsIgnoreCase("application/vnd.google-apps.spreadsheet")) {
                format.Set(sheetsExportFormat.GetText());
                if (format.IndexOf('.') == 0) {
                    format.RemoveStart(1);
                }
                int comma = format.IndexOf(',');
                if (comma != -1) {
                    mimeType.Set(format.SubstringFrom(comma + 1));
                    format.KeepRange(0, comma);
                } else {
                    if (CompareNamesExact(format.GetText(), "csv") == 0) {
                        mimeType.Set("text/csv");
                    } else if (CompareNamesExact(format.GetText(), "ods") == 0) {
                        mimeType.Set("application/vnd.oasis.opendocument.spreadsheet");
                    } else if (CompareNamesExact(format.GetText(), "pdf") == 0) {
                        mimeType.Set("application/pdf");
                    } else if (CompareNamesExact(format.GetText(), "tsv") == 0) {
                        mimeType.Set("text/tab-separated-values");
                    } else if (CompareNamesExact(format.GetText(), "xlsx") == 0) {
                        mimeType.Set("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet");
                    } else if (CompareNamesExact(format.GetText(), "zip") == 0) {
                        mimeType.Set("application/zip");
                    } else {
                        throw new ApiException(202, "Invalid value set for SheetsExportFormat setting.");
                    }
                }
            } else if (mimeType.EqualsIgnoreCase("application/vnd.google-apps.presentation")) {
                format.Set(slidesExportFormat.GetText());
                if (format.IndexOf('.') == 0) {
                    format.RemoveStart(1);
                }
                int comma = format.IndexOf(',');
                if (comma != -1) {
                    mimeType.Set(format.SubstringFrom(comma + 1));
                    format.KeepRange(0, comma);
                } else {
                    if (CompareNamesExact(format.GetText(), "odp") == 0) {
                        mimeType.Set("application/vnd.oasis.opendocument.presentation");
                    } else if (CompareNamesExact(format.GetText(), "pdf") == 0) {
                        mimeType.Set("application/pdf");
                    } else if (CompareNamesExact(format.GetText(), "pptx") == 0) {
                        mimeType.Set("application/vnd.openxmlformats-officedocument.presentationml.presentation");
                    } else if (CompareNamesExact(format.GetText(), "txt") == 0) {
                        mimeType.Set("text/plain");
                    } else {
                        throw new ApiException(202, "Invalid value set for SlidesExportFormat setting.");
                    }
                }
            } else {
                // Any other type clears both buffers. format stays empty, so the step below adds
                // no extension and the caller receives empty strings.
                mimeType.Clear();
                extension.Clear();
            }
            // Runs for every branch that set a format, so an explicit "pdf,application/pdf" and a
            // bare "pdf" both end with ".pdf".
            if (format.Length() > 0) {
                extension.Set(".");
                extension.Append(format.GetText());
            }
        }
        /// <summary>
        /// Overrides the base DownloadAsync by starting a ChunkUploadStateMachine that carries the
        /// chunk buffer and rangeEnd.
        /// </summary>
        protected internal override System.Threading.Tasks.Task DownloadAsync(ByteBuffer2 chunk, long rangeEnd) {
            DriveClient.ChunkUploadStateMachine machine;
            machine = new DriveClient.ChunkUploadStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.owner = this;
            machine.chunk = chunk;
            machine.rangeEnd = rangeEnd;
            machine.state = -1;
            machine.builder.Start<DriveClient.ChunkUploadStateMachine>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// For contentLength 5, rangeStart 10, rangeEnd 14 and totalLength 100 this builds
        /// "Content-Length: 5\r\nContent-Range: bytes 10-14/100\r\n". The values are appended as
        /// given and not checked against each other.
        /// </summary>
        private void WriteContentRangeHeader(long contentLength, long rangeStart, long rangeEnd, long totalLength) {
            TextBuffer2 header;
            header = new TextBuffer2();
            header.Set("Content-Length: ");
            header.Append(contentLength);
            header.Append("\r\nContent-Range: bytes ");
            header.Append(rangeStart);
            header.Append('-');
            header.Append(rangeEnd);
            header.Append('/');
            header.Append(totalLength);
            header.Append("\r\n");
            // Replaces the whole extra-header text, so any other headers set earlier are dropped
            // until a caller restores them.
            base.SetOtherHeaders(header.GetText());
        }
        /// <summary>
        /// Leaves at most one "q" entry in queryParams, combining the filters with " and ". It then
        /// copies the entries of queryParameters across and folds any "q" among them into that same
        /// entry.
        /// </summary>
        private void MergeQueryParameters() {
            TextBuffer2 query;
            query = new TextBuffer2();
            int queryIndex;
            int index = queryParams.Count - 1;
            QueryParam param;
            // The walk runs from the end so that RemoveAt does not shift entries not yet visited.
            // The joined text is built in reverse: q "a" at index 1 and q "b" at index 3 give "(b)
            // and (a)".
            while (!(index < 0)) {
                param = (QueryParam)queryParams[index];
                if (CompareNames(param.GetName(), "q") == 0) {
                    if (query.Length() > 0) {
                        query.Append(" and ");
                    }
                    query.Append('(');
                    query.Append(param.GetValue());
                    query.Append(')');
                    queryParams.RemoveAt(index);
                }
                index--;
            }
            // queryIndex stays -1 when no "q" was gathered. Otherwise it holds the list count
            // taken just before SetQueryParameter stores the combined filter.
            queryIndex = -1;
            if (query.Length() > 0) {
                queryIndex = queryParams.Count;
                SetQueryParameter("q", query.GetText());
            }
            int extraIndex = 0;
            while (extraIndex < queryParameters.Count) {
                QueryParam extra = (QueryParam)queryParameters[extraIndex];
                bool isQuery = CompareNames(extra.GetName(), "q") == 0;
                // When a combined "q" already exists, a non-empty extra q is wrapped around it,
                // for example "((a)) and (c)". An empty extra q is dropped.
                if (isQuery && !(queryIndex < 0)) {
                    if (this.GetLength(extra.GetValue()) > 0) {
                        QueryParam existing = (QueryParam)queryParams[queryIndex];
                        TextBuffer2 combined;
                        combined = new TextBuffer2();
                        combined.Append('(');
                        combined.Append(existing.GetValue());
                        combined.Append(") and (");
                        combined.Append(extra.GetValue());
                        combined.Append(')');
                        existing.SetValue(combined.GetText());
                    }
                } else {
                    // The first extra q seen with no existing filter records its position, so any
                    // later extra q entries are joined onto it.
                    if (isQuery) {
                        queryIndex = queryParams.Count;
                    }
                    SetQueryParameter(extra.GetName(), extra.GetValue());
                }
                extraIndex++;
            }
        }
        private void AppendPathAndQuery(string path, TextBuffer2 url) {
            // The trailing slash is removed because paths supply their own leading one. When
            // isCancelled is set, the base is skipped and the path is used on its own.
            if (!isCancelled) {
                url.Set(baseUrl.GetText());
                if (url.EndsWith("/")) {
                    url.KeepRange(0, url.Length() - 1);
                }
            } else {
                url.Clear();
            }
            url.Append(path);
            // Trimming happens before the search for '?', so surrounding whitespace does not end
            // up in a parameter value.
            url.Trim();
            // Filters are merged before the path's own query is read, so a q written inline on the
            // path is added after merging and is not joined into the combined filter here.
            MergeQueryParameters();
            int questionMark = url.IndexOf('?');
            if (questionMark > -1) {
                StringList2 pairs;
                pairs = new StringList2();
                // The text after '?' is split on "&" and cut off the URL; each piece is then
                // registered again through SetQueryParameter so that it is encoded with the rest.
                AddFieldsQuery(url.SubstringFrom(questionMark + 1), "&", pairs);
                url.KeepRange(0, questionMark);
                TextBuffer2 pair;
                pair = new TextBuffer2();
                TextBuffer2 value;
                value = new TextBuffer2();
                for (int pairIndex = 0; pairIndex < pairs.Count(); pairIndex++) {
                    pair.Set(pairs.Get(pairIndex));
                    int equals = pair.IndexOf('=');
                    // A piece with no '=' or with '=' as its last character is added whole as a
                    // name with an empty value. Otherwise it is split at the first '=' into name
                    // and value.
                    if (equals < 0 || !(equals < pair.Length() - 1)) {
                        value.Clear();
                    } else if (equals > 0) {
                        value.Set(pair.SubstringFrom(equals + 1));
                        pair.KeepRange(0, equals);
                    } else {
                        // A piece that starts with '=' has no name and is skipped.
                        continue;
                    }
                    SetQueryParameter(pair.GetText(), value.GetText());
                }
            }
            // The first parameter is preceded by '?' and each later one by '&'. Names and values
            // are URL-encoded, so values should be passed in unencoded.
            int paramIndex = 0;
            while (paramIndex < queryParams.Count) {
                QueryParam param = (QueryParam)queryParams[paramIndex];
                url.Append(paramIndex > 0 ? '&' : '?');
                url.AppendUrlEncoded(param.GetName());
                url.Append('=');
                url.AppendUrlEncoded(param.GetValue());
                paramIndex++;
            }
        }
        /// <summary>
        /// Does nothing while isDirty is set, so a reset requested at that point is ignored rather
        /// than deferred. Otherwise isCancelled is cleared before the base reset runs.
        /// </summary>
        protected internal override void ResetState() {
            if (!this.isDirty) {
                isCancelled = false;
                base.ResetState();
            }
        }
        /// <summary>
        /// Overrides the base ExecuteRequestAsync by starting an ErrorResponseStateMachine that
        /// carries the request buffer.
        /// </summary>
        protected internal override System.Threading.Tasks.Task ExecuteRequestAsync(TextBuffer2 request) {
            DriveClient.ErrorResponseStateMachine machine;
            machine = new DriveClient.ErrorResponseStateMachine();
            machine.builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.owner = this;
            machine.requestBuilder = request;
            machine.state = -1;
            machine.builder.Start<DriveClient.ErrorResponseStateMachine>(ref machine);
            return machine.builder.Task;
        }
        /// <summary>
        /// This and the Fire methods below pass their arguments to eventSink unchanged. Without a
        /// sink the event is dropped silently, and any interrupt flag array stays as the caller
        /// passed it.
        /// </summary>
        public void FireChangeList(string changeId, string resourceId, bool removed, string changeTime, int changeType) {
            if (eventSink != null) {
                eventSink.FireChangeList(changeId, resourceId, removed, changeTime, changeType);
            }
        }
        public override void FireFragmentComplete(int fragment, int fragmentCount, bool[] interrupt) {
            if (eventSink != null) {
                eventSink.FireFragmentComplete(fragment, fragmentCount, interrupt);
            }
        }
        public void FirePermissionList(string permissionId, int role, int permissionType, string email, string domain, bool deleted) {
            if (eventSink != null) {
                eventSink.FirePermissionList(permissionId, role, permissionType, email, domain, deleted);
            }
        }
        public void FireResourceList(string resourceId, string name, string parentIds, string mimeType, int resourceType, string createdTime, string modifiedTime, string checksum, long size, bool trashed) {
            if (eventSink != null) {
                eventSink.FireResourceList(resourceId, name, parentIds, mimeType, resourceType, createdTime, modifiedTime, checksum, size, trashed);
            }
        }
        public void FireSharedDriveList(string driveId, string name, string createdTime, bool hidden, int index, int count) {
            if (eventSink != null) {
                eventSink.FireSharedDriveList(driveId, name, createdTime, hidden, index, count);
            }
        }
        /// <summary>
        /// These wrappers let nested state machines, which only hold a DriveClient reference and
        /// cannot write base access on it, reach the ClientBase members they call, even where this
        /// class overrides them.
        /// </summary>
        private System.Threading.Tasks.Task InitializeBaseAsync() => base.ConnectAsync();
        private System.Threading.Tasks.Task<string> GetFieldValueAsync(CommandRequest request) => base.ProcessRequestAsync(request);
        private void SetBaseUrl(string url) => base.SetAuthorizationValue(url);
        private void LogWarning(string message) => base.SetTargetUrl(message);
        /// <summary>
        /// Awaits the base ConnectAsync through InitializeBaseAsync and then calls Client.x. The
        /// Task of any method that starts it faults if either step throws.
        /// </summary>
        private sealed class ConnectState : System.Runtime.CompilerServices.IAsyncStateMachine {
            /// <summary>
            /// -1 means running or not yet started, 0 means suspended on the connect await, and -2
            /// means finished.
            /// </summary>
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
            public DriveClient Client;
            private System.Runtime.CompilerServices.TaskAwaiter pendingAwaiter;
            void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
                int state = State;
                try {
                    System.Runtime.CompilerServices.TaskAwaiter awaiter;
                    // On first entry the connect call is made. If it is still pending, the awaiter
                    // is stored, state 0 is recorded and control returns to the caller until the
                    // task completes.
                    if (state != 0) {
                        awaiter = Client.InitializeBaseAsync().GetAwaiter();
                        if (!awaiter.IsCompleted) {
                            State = state = 0;
                            pendingAwaiter = awaiter;
                            DriveClient.ConnectState machine = this;
                            Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveClient.ConnectState>(ref awaiter, ref machine);
                            return;
                        }
                    } else {
                        // On resumption the stored awaiter is taken back and its field cleared
                        // before GetResult, which rethrows any connect failure into the catch
                        // below.
                        awaiter = pendingAwaiter;
                        pendingAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
                        State = state = -1;
                    }
                    awaiter.GetResult();
                    Client.x();
                } catch (System.Exception ex) {
                    State = -2;
                    Builder.SetException(ex);
                    return;
                }
                State = -2;
                Builder.SetResult();
            }
            void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
            }
        }
        /// <summary>
        /// Serves one CommandRequest that reads or writes a setting by name, resolving its string
        /// result through up to two awaits in a fixed order.
        /// </summary>
        private sealed class PropertyGetterState : System.Runtime.CompilerServices.IAsyncStateMachine {
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string> Builder;
            public CommandRequest Request;
            public DriveClient Client;
            private System.Runtime.CompilerServices.TaskAwaiter<string> pendingAwaiter;
            void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
                int state = State;
                string result = "";
                try {
                    System.Runtime.CompilerServices.TaskAwaiter<string> awaiter = default(System.Runtime.CompilerServices.TaskAwaiter<string>);
                    bool pending = true;
                    // A non-negative State means this is a resumption, so the saved awaiter and
                    // the local state value are taken back. The routing below is skipped because
                    // it already happened.
                    if (state >= 0) {
                        awaiter = pendingAwaiter;
                        pendingAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter<string>);
                        State = -1;
                    } else if (HandleLocally(out result)) {
                        pending = false;
                    } else if (Client.credentials == null ? false : Client.credentials.r(Request)) {
                        state = 0;
                        awaiter = Client.credentials.p(Request).GetAwaiter();
                    } else if (Request.Matches("LogLevel") && !Request.IsQuery()) {
                        state = 2;
                        awaiter = Client.credentials.p(Request).GetAwaiter();
                    } else {
                        // Every other request goes straight to the base ProcessRequestAsync (state
                        // 1).
                        state = 1;
                        awaiter = Client.GetFieldValueAsync(Request).GetAwaiter();
                    }
                    // Each pass suspends if the current awaiter is still pending, saving state so
                    // that the resumption knows whether a second call remains.
                    while (pending) {
                        if (!awaiter.IsCompleted) {
                            State = state;
                            pendingAwaiter = awaiter;
                            DriveClient.PropertyGetterState machine = this;
                            Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<string>, DriveClient.PropertyGetterState>(ref awaiter, ref machine);
                            return;
                        }
                        result = awaiter.GetResult();
                        // Only the LogLevel path chains a second await. The result of the
                        // credentials call is overwritten by the base call's result.
                        if (state == 2) {
                            state = 3;
                            awaiter = Client.GetFieldValueAsync(Request).GetAwaiter();
                        } else {
                            pending = false;
                        }
                    }
                } catch (System.Exception ex) {
                    State = -2;
                    Builder.SetException(ex);
                    return;
                }
                State = -2;
                Builder.SetResult(result);
            }
            /// <summary>
            /// Returns true when it handled the request, writing the value to result for a query or
            /// storing the request's value for a set. It returns false for names it does not know
            /// and for sets of the read-only names, and those go on to the routes above.
            /// </summary>
            private bool HandleLocally(out string result) {
                DriveClient client = Client;
                CommandRequest request = Request;
                result = "";
                if (request.Matches("ClientCreatedTime")) {
                    if (request.IsQuery()) result = client.createdTimeFormat.GetText(); else client.createdTimeFormat.Set(request.GetValue());
                    return true;
                }
                if (request.Matches("ClientModifiedTime")) {
                    if (request.IsQuery()) result = client.modifiedTimeFormat.GetText(); else client.modifiedTimeFormat.Set(request.GetValue());
                    return true;
                }
                if (request.Matches("DocsExportFormat")) {
                    if (request.IsQuery()) result = client.docsExportFormat.GetText(); else client.docsExportFormat.Set(request.GetValue());
                    return true;
                }
                if (request.Matches("DrawingsExportFormat")) {
                    if (request.IsQuery()) result = client.drawingsExportFormat.GetText(); else client.drawingsExportFormat.Set(request.GetValue());
                    return true;
                }
                if (request.Matches("HostName")) {
                    if (request.IsQuery()) result = client.baseUrl.GetText(); else client.baseUrl.Set(request.GetValue());
                    return true;
                }
                // Index-based queries need 0 <= index < resources.Count. With 3 resources, index 3
                // or -1 throws ApiException 605 before any item is read.
                if (request.Matches("IconLink") && request.IsQuery()) {
                    int index = request.GetIndex();
                    if (index < 0 || !(index < client.resources.Count)) throw new ApiException(605, "Invalid index.");
                    result = ((UploadRequest)client.resources[index]).GetBody();
                    return true;
                }
                // Boolean settings are reported as "True" or "False" and stored through
                // request.GetBool.
                if (request.Matches("IncludeFolderProperties")) {
                    if (request.IsQuery()) result = client.includeFolderProperties ? "True" : "False"; else client.includeFolderProperties = request.GetBool();
                    return true;
                }
                if (request.Matches("IncludeItemsFromAllDrives")) {
                    if (request.IsQuery()) result = client.includeItemsFromAllDrives ? "True" : "False"; else client.includeItemsFromAllDrives = request.GetBool();
                    return true;
                }
                // Numeric settings are read and written through the client's getter and setter
                // pairs, and are returned as the int's ToString text.
                if (request.Matches("ListResourcesMode")) {
                    if (request.IsQuery()) result = client.GetListResourcesMode().ToString(); else client.SetListResourcesMode(request.GetInt());
                    return true;
                }
                if (request.Matches("ListResourcesScope")) {
                    if (request.IsQuery()) result = client.GetListResourcesScope().ToString(); else client.SetListResourcesScope(request.GetInt());
                    return true;
                }
                if (request.Matches("MaxPermissionResults")) {
                    if (request.IsQuery()) result = client.GetMaxPermissionResults().ToString(); else client.SetMaxPermissionResults(request.GetInt());
                    return true;
                }
                if (request.Matches("MaxResults")) {
                    if (request.IsQuery()) result = client.GetMaxResults().ToString(); else client.SetMaxResults(request.GetInt());
                    return true;
                }
                if (request.Matches("MaxSharedDriveResults")) {
                    if (request.IsQuery()) result = client.GetMaxSharedDriveResults().ToString(); else client.SetMaxSharedDriveResults(request.GetInt());
                    return true;
                }
                if (request.Matches("NormalizedFileName") && request.IsQuery()) {
                    int index = request.GetIndex();
                    if (index < 0 || !(index < client.resources.Count)) throw new ApiException(605, "Invalid index.");
                    TextBuffer2 name = new TextBuffer2();
                    client.MergePermissionEntry((UploadRequest)client.resources[index], name);
                    result = name.GetText();
                    return true;
                }
                if (request.Matches("ResourceKey") && request.IsQuery()) {
                    int index = request.GetIndex();
                    if (index < 0 || !(index < client.resources.Count)) throw new ApiException(605, "Invalid index.");
                    result = ((UploadRequest)client.resources[index]).GetTag();
                    return true;
                }
                if (request.Matches("SearchIncomplete") && request.IsQuery()) {
                    result = client.isFolderOnly.ToString();
                    return true;
                }
                // The SharedDriveId setting is kept through GetMimeType and SetMimeType.
                if (request.Matches("SharedDriveId")) {
                    if (request.IsQuery()) result = client.GetMimeType(); else client.SetMimeType(request.GetValue());
                    return true;
                }
                if (request.Matches("SheetsExportFormat")) {
                    if (request.IsQuery()) result = client.sheetsExportFormat.GetText(); else client.sheetsExportFormat.Set(request.GetValue());
                    return true;
                }
                if (request.Matches("SlidesExportFormat")) {
                    if (request.IsQuery()) result = client.slidesExportFormat.GetText(); else client.slidesExportFormat.Set(request.GetValue());
                    return true;
                }
                // The TransferOwnership setting reads and writes the includeTrashed field.
                if (request.Matches("TransferOwnership")) {
                    if (request.IsQuery()) result = client.includeTrashed ? "True" : "False"; else client.includeTrashed = request.GetBool();
                    return true;
                }
                // The UseDomainAdminAccess setting reads and writes the isDownloadEnabled field.
                if (request.Matches("UseDomainAdminAccess")) {
                    if (request.IsQuery()) result = client.isDownloadEnabled ? "True" : "False"; else client.isDownloadEnabled = request.GetBool();
                    return true;
                }
                // This setting has no storage of its own; it reads and writes requestedFields.
                // Setting it true stores "*", setting it false stores "default", and a query is
                // true only while requestedFields is exactly "*". A RequestedFields value written
                // afterwards therefore changes what this setting reports.
                if (request.Matches("IncludeAllFields")) {
                    if (request.IsQuery()) {
                        result = client.requestedFields.EqualsIgnoreCase("*") ? "True" : "False";
                    } else if (request.GetBool()) {
                        client.requestedFields.Set("*");
                    } else {
                        client.requestedFields.Set("default");
                    }
                    return true;
                }
                if (request.Matches("RequestedFields")) {
                    if (request.IsQuery()) result = client.requestedFields.GetText(); else client.requestedFields.Set(request.GetValue());
                    return true;
                }
                if (request.Matches("RevisionId")) {
                    if (request.IsQuery()) result = client.revisionFilter.GetText(); else client.revisionFilter.Set(request.GetValue());
                    return true;
                }
                // No name matched, or the name was read-only and this was a set, so the caller
                // moves on to credentials or the base handler.
                return false;
            }
            void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
            }
        }
        /// <summary>
        /// Calls RequireResourceId on ResourceId, with its message and a true flag, before any
        /// request; a failure there goes to the task. It then awaits CopyMetadataAsync with an
        /// empty second argument and Value.
        /// </summary>
        private sealed class ResourceIdCheckState : System.Runtime.CompilerServices.IAsyncStateMachine {
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
            public string ResourceId;
            public string Value;
            public DriveClient Client;
            private System.Runtime.CompilerServices.TaskAwaiter pendingAwaiter;
            void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
                int state = State;
                try {
                    System.Runtime.CompilerServices.TaskAwaiter awaiter;
                    if (state != 0) {
                        Client.RequireResourceId(ResourceId, "Must specify a resource Id when calling this method.", true);
                        awaiter = Client.CopyMetadataAsync(ResourceId, "", this.Value).GetAwaiter();
                        if (!awaiter.IsCompleted) {
                            State = state = 0;
                            pendingAwaiter = awaiter;
                            DriveClient.ResourceIdCheckState machine = this;
                            Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveClient.ResourceIdCheckState>(ref awaiter, ref machine);
                            return;
                        }
                    } else {
                        awaiter = pendingAwaiter;
                        pendingAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
                        State = state = -1;
                    }
                    awaiter.GetResult();
                } catch (System.Exception ex) {
                    State = -2;
                    Builder.SetException(ex);
                    return;
                }
                State = -2;
                Builder.SetResult();
            }
            void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
            }
        }
        /// <summary>
        /// Completes in a single step with no await: it calls Client.U on the queryParameters list,
        /// the same list MergeQueryParameters reads later. Any exception is placed on the task, not
        /// thrown to the caller.
        /// </summary>
        private sealed class UpdateResourceState : System.Runtime.CompilerServices.IAsyncStateMachine {
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
            public string Key;
            public string Value;
            public DriveClient Client;
            void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
                try {
                    Client.U(Client.queryParameters, Key, this.Value, false);
                } catch (System.Exception ex) {
                    State = -2;
                    Builder.SetException(ex);
                    return;
                }
                State = -2;
                Builder.SetResult();
            }
            void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
            }
        }
        /// <summary>
        /// Checks its inputs, saves a new permission for DriveId through SaveFileMetadataAsync, and
        /// returns the "/json/id" value from the response as the task's string.
        /// </summary>
        private sealed class CreatePermissionResultState : System.Runtime.CompilerServices.IAsyncStateMachine {
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string> Builder;
            public string DriveId;
            public int Role;
            public int PermissionType;
            public string Email;
            public DriveClient Client;
            private UploadWindow permission;
            private System.Runtime.CompilerServices.TaskAwaiter pendingAwaiter;
            void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
                int state = State;
                string result;
                try {
                    System.Runtime.CompilerServices.TaskAwaiter awaiter;
                    if (state != 0) {
                        Client.RequireResourceId(DriveId, "Must specify a shared drive Id when calling this method.", true);
                        Client.RequireName(this.Email, "Must specify an email when calling this method.");
                        // Role must be 0, 1, 2, 4 or 5, so 3 or 6 throws ApiException 202. These
                        // checks run before any request is sent.
                        if (!(this.Role >= 0 && this.Role <= 5) || this.Role == 3) throw new ApiException(202, "Invalid role, must be 0, 1, 2, 4, or 5.");
                        if (this.PermissionType < 0 || this.PermissionType > 1) throw new ApiException(202, "Invalid permission type, must be 0 or 1.");
                        // Role and PermissionType are stored as the UploadWindow's width and
                        // height and Email as its footer, and the level is set to 1.
                        // SaveFileMetadataAsync receives this object.
                        permission = new UploadWindow();
                        permission.SetWidth(this.Role);
                        permission.SetHeight(this.PermissionType);
                        permission.SetFooter(this.Email);
                        permission.SetLevel(1);
                        awaiter = Client.SaveFileMetadataAsync(DriveId, permission).GetAwaiter();
                        if (!awaiter.IsCompleted) {
                            State = state = 0;
                            pendingAwaiter = awaiter;
                            DriveClient.CreatePermissionResultState machine = this;
                            this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveClient.CreatePermissionResultState>(ref awaiter, ref machine);
                            return;
                        }
                    } else {
                        awaiter = pendingAwaiter;
                        pendingAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
                        State = state = -1;
                    }
                    awaiter.GetResult();
                    // The id is read from the response of the save just awaited, so nothing may
                    // send another request between the await and this read.
                    Client.SelectPath("/json/id");
                    result = Client.GetResponseText();
                } catch (System.Exception ex) {
                    State = -2;
                    // The permission object is released on both failure and success, so the
                    // finished machine holds no reference to it.
                    permission = null;
                    this.Builder.SetException(ex);
                    return;
                }
                State = -2;
                permission = null;
                this.Builder.SetResult(result);
            }
            void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
            }
        }
        private sealed partial class RefreshCredentialsStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine {
            /// <summary>
            /// These fields follow the same pattern as the other machines: State -1 while running,
            /// 0 while suspended, -2 when done, with the pending awaiter saved between steps.
            /// </summary>
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
            public DriveClient Client;
            private System.Runtime.CompilerServices.TaskAwaiter pendingAwaiter;
        }
    }
}
