/*
 * Implements part of a storage client session: thin wrappers that forward to shared operations or
 * to the base client, assembly of a request URL from query parameters, and several explicit async
 * state machines for initialization, authorization, property get and set, ending a resumable
 * session, and a synchronous header update. Each state machine follows the same protocol. A state
 * of 0 or above records which await to resume from, and -2 marks completion. Exceptions go into
 * the builder's task rather than escaping MoveNext. The machines read and write the client's
 * fields directly through their session reference, so the initialization defaults, the
 * skipQueryParameters flag read by BuildRequestUrl, and the session URL and fragment size cleared
 * after a session ends all affect later requests. Listener notifications are forwarded only when a
 * listener is attached.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
  internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {

    /// <summary>
    /// Runs the base class's ExecuteBaseAsync. AuthorizeStateMachine awaits this before it calls
    /// InitializeAsync.
    /// </summary>
    private Task EnsureAuthorizedAsync2() =>
      base.ExecuteBaseAsync();

    /// <summary>
    /// Packs the file name and version into a FileSizeStateMachine with state -1, so its first
    /// MoveNext takes the start path. Builder.Start then runs MoveNext synchronously on the
    /// caller's thread until the first incomplete await. Callers await the builder's Task, which
    /// completes with the size or faults.
    /// </summary>
    private Task<long> ReadSizeAsync(string aa, string ab) {
      FileSizeStateMachine ad = new FileSizeStateMachine();
      ad.Builder = AsyncTaskMethodBuilder<long>.Create();
      ad.Owner = this;
      ad.FileName = aa;
      ad.Version = ab;
      ad.State = -1;
      // The builder must be created before Start, because the machine reports its result and any
      // exception through it. ref lets Start call MoveNext on the very instance that was filled
      // in.
      ad.Builder.Start<FileSizeStateMachine>(ref ad);
      return ad.Builder.Task;
    }


    /// <summary>
    /// Passes both arguments unchanged to SharedLinkOperation and returns that task directly,
    /// without an async frame of its own.
    /// </summary>
    private Task SetFolderAsync(string aa, bool ab) {
      return SharedLinkOperation(aa, ab);
    }

    /// <summary>
    /// All five arguments go to MultipartUploadOperation in the same order, and its task is
    /// returned as is.
    /// </summary>
    private Task SendRequestAsync(string aa, string ab, string ad, TextBuffer2 af, string ah) {
      return MultipartUploadOperation(aa, ab, ad, af, ah);
    }

    /// <summary>
    /// Overrides the base chunk upload by delegating to UploadChunkOperation with the same buffer
    /// and offset.
    /// </summary>
    protected internal override Task UploadChunkAsync(ByteBuffer2 aa, long ab) {
      return UploadChunkOperation(aa, ab);
    }

    /// <summary>
    /// The parameter list for the request is assembled here and then written after the base address
    /// in the same buffer. When skipQueryParameters is true, folderItems are left out. That flag is set by
    /// the resumable-upload clear step and reset by Reset and by initialization.
    /// </summary>
    private void BuildRequestUrl(string aa, TextBuffer2 ab) {
      // The buffer is overwritten with the base address and trimmed, so its earlier contents are
      // discarded. The whole URL is then built in place in ab.
      ab.Set(aa);
      ab.Trim();
      int i;
      if(!skipQueryParameters) {
        // Copy all parameters
        for(i = 0; (i < this.folderItems.Count); i = (i + 1)) {
          QueryParam prm = ((QueryParam)(this.folderItems[i]));
          // Folder items are passed to AddHeader before any pairs parsed from the address itself.
          AddHeader(prm.GetName(), prm.GetValue());
        }
      }
      // Any query already in the address is split off. The text after the first '?' is cut into
      // '&'-separated pairs, and the buffer is truncated to the part before '?', so the final
      // query is rebuilt by the loop at the end.
      i = ab.IndexOf('?');
      if(i > -1) {
        // Parse query out of url
        StringList2 qsPairs = new StringList2();
        this.ParseValues(ab.SubstringFrom((i + 1)), "&", qsPairs);
        ab.KeepRange(0, i);
        TextBuffer2 name = new TextBuffer2();
        TextBuffer2 value = new TextBuffer2();
        int k;
        for(k = 0; (k < qsPairs.Count()); k = (k + 1)) {
          name.Set(qsPairs.Get(k));
          int j = name.IndexOf('=');
          // For 'a=1', j is 1 and the length is 3, so the name becomes 'a' and the value '1'. A
          // pair such as '=1' has j equal to 0 and is skipped by the continue. A pair with no '=',
          // such as 'flag', keeps its whole text as the name and gets an empty value.
          if((j >= 0) && (j < (name.Length() - 1))) {
            // query param exists
            if(j > 0) {
              value.Set(name.SubstringFrom((j + 1))); //get value
              name.KeepRange(0, j);
            } else {
              continue;
            }
          } else {
            // value is reused across iterations, so it must be cleared here or it would carry the
            // previous pair's value.
            value.Clear();
          }
          AddHeader(name.GetText(), value.GetText());
        }
      }

      // Build url string from parameters
      for(i = 0; (i < this.AdditionalHeaders.Count); i = (i + 1)) {
        QueryParam prm = ((QueryParam)(this.AdditionalHeaders[i]));
        // The first appended parameter gets '?' and each later one gets '&', with names and values
        // URL-encoded. For example, entries (n, 5) and (m, 7) give 'base?n=5&m=7'. With no
        // entries, nothing is appended and the address has no query.
        ab.Append(((i > 0) ? ('&') : ('?')));
        ab.AppendUrlEncoded(prm.GetName());
        ab.Append('=');
        ab.AppendUrlEncoded(prm.GetValue());
      }
    }

    /// <summary>
    /// Finishes in a single MoveNext with no awaits. It calls SetHeaderIn on the client's
    /// folderItems with the source path, the destination name and false. A failure there faults the
    /// returned task instead of throwing to whoever drove MoveNext.
    /// </summary>
    private sealed class UpdateFileStateMachine : IAsyncStateMachine {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public string sourcePath;
      public string destinationName;
      public StorageClient session;

      void IAsyncStateMachine.MoveNext() {
        int tmp = this.state;
        try {
          session.SetHeaderIn(session.folderItems, this.sourcePath, destinationName, false);
        } catch(Exception exception) {
          this.state = -2;
          this.builder.SetException(exception);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Forwards the value to the base class's SetUserAgent. AuthorizeMachine calls this with
    /// tokenManager.M().
    /// </summary>
    private void SetUserId(string aa) =>
      base.SetUserAgent(aa);

    /// <summary>
    /// Sends the command to the base client. ReadPropertyMachine uses this for names it does not
    /// handle itself.
    /// </summary>
    private Task<string> ResolvePropertyAsync(CommandRequest aa) =>
      base.ExecuteBaseRequestAsync(aa);

    /// <summary>
    /// Resets the client to defaults in two groups separated by one await on oauthContext.Y(), then
    /// configures the token manager.
    /// </summary>
    private sealed class InitializeStateMachine : IAsyncStateMachine {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public StorageClient session;
      private TaskAwaiter awaiter;

      void IAsyncStateMachine.MoveNext() {
        int num = this.state;
        try {
          TaskAwaiter awaiter;
          if(num != 0) {
            // Before the await, flags and counters return to their defaults. FragmentBufferSize,
            // pendingCount, maxResults and maxSearchResults become -1. Authorization,
            // skipQueryParameters and disposal become false. The request content type becomes
            // JSON, the redirect limit becomes 1, and the default field lists are reloaded.
            this.session.createLinkAccess = 0;
            this.session.createLinkAllowDownloads = true;
            this.session.downloadType = 0;
            session.FragmentBufferSize = -1;
            this.session.hashSimpleUploads = false;
            this.session.isAuthorized = false;
            this.session.skipQueryParameters = false;
            this.session.pendingCount = -1;
            this.session.maxResults = -1;
            this.session.maxSearchResults = -1;
            this.session.isDisposed = false;
            this.session.thumbnailFormat = 0;
            this.session.thumbnailSize = 0;
            this.session.SetRequestContentType("application/json");
            this.session.SetRedirectLimit(1);
            this.session.accountInfo.U();
            this.session.createLinkExpiration.Clear();
            this.session.createLinkPassword.Clear();
            this.session.defaultAccountFields.Set("address,created_at,enterprise,id,login,max_upload_size,modified_at,my_tags,name,phone,role,space_amount,space_used,status,type");
            this.session.defaultResourceFields.Set("content_created_at,content_modified_at,created_at,created_by,description,etag,expires_at,file_version,id,item_status,modified_at,modified_by,name,owned_by,parent,purged_at,sha1,shared_link,size,sync_state,tags,trashed_at,type");
            this.session.metadataItems.Clear();
            this.session.metadataUpdateOrder.Clear();
            // If Y() is still pending, the machine stores state 0 and the awaiter, then returns.
            // The builder resumes it later through the else branch.
            awaiter = this.session.oauthContext.Y().GetAwaiter();
            if(!awaiter.IsCompleted) {
              num = this.state = 0;
              this.awaiter = awaiter;
              InitializeStateMachine stateMachine = this;
              this.builder.AwaitUnsafeOnCompleted<TaskAwaiter, InitializeStateMachine>(ref awaiter, ref stateMachine);
              return;
            }
          } else {
            // On resume, the saved awaiter is taken back, the field is cleared and the state is
            // set to -1 before GetResult. GetResult rethrows any failure of the awaited task into
            // the catch.
            awaiter = this.awaiter;
            this.awaiter = default(TaskAwaiter);
            num = this.state = -1;
          }
          awaiter.GetResult();
          // This second group of buffers is cleared only after the await succeeds. If Y() fails,
          // they keep their previous contents and the task faults.
          this.session.folderItems.Clear();
          this.session.webhookList.Clear();
          this.session.thumbnailBytes.Reset();
          this.session.fileName.Clear();
          this.session.sessionEndpointsStatus.Clear();
          this.session.retryAfter.Clear();
          this.session.description.Clear();
          this.session.uploadTempFile.Clear();
          this.session.clientCreatedTime.Clear();
          this.session.clientModifiedTime.Clear();
          this.session.sessionExpiresAt.Clear();
          this.session.versionId.Clear();
          this.session.fieldList.Clear();
          this.session.userAgentBuilder.Clear();
          // The token manager is given fixed authorization and token endpoint addresses, with an
          // empty third argument.
          this.session.tokenManager.g("https://app.box.com/api/oauth2/authorize", "https://api.box.com/oauth2/token", "");
        } catch(Exception exception) {
          this.state = -2;
          this.builder.SetException(exception);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Runs two awaits in order: EnsureAuthorizedAsync2, which is state 0 while pending, then
    /// InitializeAsync, which is state 1 while pending. The second starts only after the first
    /// completes without error.
    /// </summary>
    private sealed class AuthorizeStateMachine : IAsyncStateMachine {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public StorageClient session;
      private TaskAwaiter awaiter;

      void IAsyncStateMachine.MoveNext() {
        int num = this.state;
        try {
          TaskAwaiter awaiter;
          AuthorizeStateMachine stateMachine;
          // Any state other than 0 or 1 is treated as a fresh start.
          if((num != 0) && (num != 1)) {
            awaiter = this.session.EnsureAuthorizedAsync2().GetAwaiter();
            if(!awaiter.IsCompleted) {
              num = this.state = 0;
              this.awaiter = awaiter;
              stateMachine = this;
              this.builder.AwaitUnsafeOnCompleted<TaskAwaiter, AuthorizeStateMachine>(ref awaiter, ref stateMachine);
              return;
            }
            awaiter.GetResult();
          } else if(num == 0) {
            awaiter = this.awaiter;
            this.awaiter = default(TaskAwaiter);
            num = this.state = -1;
            awaiter.GetResult();
          }
          // Both a fresh start whose first await completed synchronously and a resume from state 0
          // reach this point with num not equal to 1, so both go on to call InitializeAsync. Only
          // a resume from state 1 skips the call and collects its result.
          if(num != 1) {
            awaiter = this.session.InitializeAsync().GetAwaiter();
            if(!awaiter.IsCompleted) {
              num = this.state = 1;
              this.awaiter = awaiter;
              stateMachine = this;
              this.builder.AwaitUnsafeOnCompleted<TaskAwaiter, AuthorizeStateMachine>(ref awaiter, ref stateMachine);
              return;
            }
          } else {
            awaiter = this.awaiter;
            this.awaiter = default(TaskAwaiter);
            num = this.state = -1;
          }
          awaiter.GetResult();
        } catch(Exception exception) {
          this.state = -2;
          this.builder.SetException(exception);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Serves one get-or-set property command. When IsQuery is true, the stored value is read into
    /// the result. Otherwise the request's value is stored and the result is empty. Names this
    /// machine does not handle go to the token manager if it claims them, and otherwise to the base
    /// client.
    /// </summary>
    private sealed class ReadPropertyMachine : IAsyncStateMachine {
      public int state;
      public AsyncTaskMethodBuilder<string> builder;
      public CommandRequest query;
      public StorageClient session;
      private int createdIndex;
      private int modifiedIndex;
      private int expirationIndex;
      private int purgeIndex;
      private int canDownloadIndex;
      private int downloadUrlIndex;
      private int sharedLinkIndex;
      private string pluginValue;
      private string logLevelValue;
      private string mappedValue;
      private string fallbackValue;
      private TaskAwaiter<string> awaiter;

      void IAsyncStateMachine.MoveNext() {
        int num = state;
        string result;
        try {
          TaskAwaiter<string> awaiter;
          ReadPropertyMachine stateMachine;
          // States 0 to 4 are resumes, one for each await site in the default branch. Any other
          // state is the first entry.
          switch(num) {
          case 0:
          case 1:
          case 2:
          case 3:
          case 4:
            awaiter = this.awaiter;
            this.awaiter = default(TaskAwaiter<string>);
            this.state = -1;
            if(num == 0) {
              this.pluginValue = awaiter.GetResult();
              result = this.pluginValue;
            } else if(num == 1) {
              this.logLevelValue = awaiter.GetResult();
              result = this.logLevelValue;
            } else if(num == 2) {
              // State 2 is the LogLevel set path. The token manager call's result is discarded,
              // then ResolvePropertyAsync runs and may suspend again as state 3.
              awaiter.GetResult();
              awaiter = this.session.ResolvePropertyAsync(this.query).GetAwaiter();
              if(!awaiter.IsCompleted) {
                num = this.state = 3;
                this.awaiter = awaiter;
                stateMachine = this;
                this.builder.AwaitUnsafeOnCompleted<TaskAwaiter<string>, ReadPropertyMachine>(ref awaiter, ref stateMachine);
                return;
              }
              this.mappedValue = awaiter.GetResult();
              result = this.mappedValue;
            } else if(num == 3) {
              this.mappedValue = awaiter.GetResult();
              result = this.mappedValue;
            } else {
              this.fallbackValue = awaiter.GetResult();
              result = this.fallbackValue;
            }
            break;
          default:
            // AccountMaxFileSize, the Resource names and UploadExpDate are handled here only as
            // reads. A set request for them matches none of these branches and falls through to
            // the token-manager or fallback handling below.
            if(this.query.Matches("AccountMaxFileSize") && this.query.IsQuery()) {
              result = this.session.accountInfo.S().ToString() ?? "";
            } else if(this.query.Matches("ClientCreatedTime")) {
              if(this.query.IsQuery()) {
                result = this.session.clientCreatedTime.GetText();
              } else {
                this.session.clientCreatedTime.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("ClientModifiedTime")) {
              if(this.query.IsQuery()) {
                result = this.session.clientModifiedTime.GetText();
              } else {
                this.session.clientModifiedTime.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("CreateLinkAccess")) {
              if(this.query.IsQuery()) {
                result = this.session.GetCreateLinkAccess().ToString() ?? "";
              } else {
                this.session.SetCreateLinkAccess(this.query.GetInt());
                result = "";
              }
            } else if(this.query.Matches("CreateLinkAllowDownloads")) {
              if(this.query.IsQuery()) {
                // Booleans are reported as the literal strings True and False.
                result = this.session.createLinkAllowDownloads ? "True" : "False";
              } else {
                this.session.createLinkAllowDownloads = this.query.GetBool();
                result = "";
              }
            } else if(this.query.Matches("CreateLinkExpiration")) {
              if(this.query.IsQuery()) {
                result = this.session.createLinkExpiration.GetText();
              } else {
                this.session.createLinkExpiration.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("CreateLinkPassword")) {
              if(this.query.IsQuery()) {
                result = this.session.createLinkPassword.GetText();
              } else {
                this.session.createLinkPassword.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("DefaultAccountFields")) {
              if(this.query.IsQuery()) {
                result = this.session.defaultAccountFields.GetText();
              } else {
                this.session.defaultAccountFields.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("DefaultResourceFields")) {
              if(this.query.IsQuery()) {
                result = this.session.defaultResourceFields.GetText();
              } else {
                this.session.defaultResourceFields.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("HashSimpleUploads")) {
              if(this.query.IsQuery()) {
                result = this.session.hashSimpleUploads ? "True" : "False";
              } else {
                this.session.hashSimpleUploads = this.query.GetBool();
                result = "";
              }
            } else if(this.query.Matches("MaxResults")) {
              if(this.query.IsQuery()) {
                result = this.session.GetMaxResults().ToString() ?? "";
              } else {
                this.session.SetMaxResults(this.query.GetInt());
                result = "";
              }
            } else if(this.query.Matches("MaxSearchResults")) {
              if(this.query.IsQuery()) {
                result = this.session.GetMaxSearchResults().ToString() ?? "";
              } else {
                this.session.SetMaxSearchResults(this.query.GetInt());
                result = "";
              }
            } else if(this.query.Matches("MetadataUpdateOrder")) {
              if(this.query.IsQuery()) {
                result = this.session.metadataUpdateOrder.GetText();
              } else {
                this.session.metadataUpdateOrder.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("ResourceClientCreatedTime") && this.query.IsQuery()) {
              // Each per-resource read takes an index into webhookList and throws ApiException 605
              // unless 0 <= index < Count. With two entries, indices 0 and 1 pass, while 2 and -1
              // throw.
              this.createdIndex = this.query.GetIndex();
              if(this.createdIndex < 0 || this.createdIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              // If an entry is not a FileRequestOptions, the cast throws and the task faults.
              result = ((FileRequestOptions)this.session.webhookList[this.createdIndex]).n();
            } else if(this.query.Matches("ResourceClientModifiedTime") && this.query.IsQuery()) {
              this.modifiedIndex = this.query.GetIndex();
              if(this.modifiedIndex < 0 || this.modifiedIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              result = ((FileRequestOptions)this.session.webhookList[this.modifiedIndex]).H();
            } else if(this.query.Matches("ResourceExpirationTime") && this.query.IsQuery()) {
              this.expirationIndex = this.query.GetIndex();
              if(this.expirationIndex < 0 || this.expirationIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              result = ((FileRequestOptions)this.session.webhookList[this.expirationIndex]).a();
            } else if(this.query.Matches("ResourcePurgeTime") && this.query.IsQuery()) {
              this.purgeIndex = this.query.GetIndex();
              if(this.purgeIndex < 0 || this.purgeIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              result = ((FileRequestOptions)this.session.webhookList[this.purgeIndex]).bH();
            } else if(this.query.Matches("ResourceSharedLinkCanDownload") && this.query.IsQuery()) {
              this.canDownloadIndex = this.query.GetIndex();
              if(this.canDownloadIndex < 0 || this.canDownloadIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              result = (((FileRequestOptions)this.session.webhookList[this.canDownloadIndex]).bf() ? "True" : "False");
            } else if(this.query.Matches("ResourceSharedLinkDownloadURL") && this.query.IsQuery()) {
              this.downloadUrlIndex = this.query.GetIndex();
              if(this.downloadUrlIndex < 0 || this.downloadUrlIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              result = ((FileRequestOptions)this.session.webhookList[this.downloadUrlIndex]).bj();
            } else if(this.query.Matches("ResourceSharedLinkExpiration") && this.query.IsQuery()) {
              this.sharedLinkIndex = this.query.GetIndex();
              if(this.sharedLinkIndex < 0 || this.sharedLinkIndex >= this.session.webhookList.Count) {
                throw new ApiException(605, "Invalid index.");
              }
              result = ((FileRequestOptions)this.session.webhookList[this.sharedLinkIndex]).bm();
            } else if(this.query.Matches("RetryAfter")) {
              if(this.query.IsQuery()) {
                result = this.session.retryAfter.GetText();
              } else {
                this.session.retryAfter.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("ThumbnailFormat")) {
              if(this.query.IsQuery()) {
                result = this.session.GetThumbnailFormat().ToString() ?? "";
              } else {
                this.session.SetThumbnailFormat(this.query.GetInt());
                result = "";
              }
            } else if(this.query.Matches("ThumbnailSize")) {
              if(this.query.IsQuery()) {
                result = this.session.GetThumbnailSize().ToString() ?? "";
              } else {
                this.session.SetThumbnailSize(this.query.GetInt());
                result = "";
              }
            } else if(this.query.Matches("UploadExpDate") && this.query.IsQuery()) {
              result = this.session.sessionExpiresAt.GetText();
            } else if(this.query.Matches("UploadFragmentSize") || this.query.Matches("FragmentSize")) {
              if(this.query.IsQuery()) {
                result = session.FragmentBufferSize.ToString() ?? "";
              } else {
                session.FragmentBufferSize = this.query.GetInt();
                result = "";
              }
            } else if(this.query.Matches("UploadTempFile")) {
              if(this.query.IsQuery()) {
                result = this.session.uploadTempFile.GetText();
              } else {
                this.session.uploadTempFile.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.query.Matches("VersionId")) {
              if(this.query.IsQuery()) {
                result = this.session.versionId.GetText();
              } else {
                this.session.versionId.Set(this.query.GetValue());
                result = "";
              }
            } else if(this.session.tokenManager != null && this.session.tokenManager.r(this.query)) {
              awaiter = this.session.tokenManager.p(this.query).GetAwaiter();
              if(!awaiter.IsCompleted) {
                num = this.state = 0;
                this.awaiter = awaiter;
                stateMachine = this;
                this.builder.AwaitUnsafeOnCompleted<TaskAwaiter<string>, ReadPropertyMachine>(ref awaiter, ref stateMachine);
                return;
              }
              this.pluginValue = awaiter.GetResult();
              result = this.pluginValue;
            } else if(this.query.Matches("LogLevel")) {
              // A LogLevel read goes straight to ResolvePropertyAsync. A LogLevel set is first
              // passed to the token manager and then to ResolvePropertyAsync, and only the second
              // result is returned.
              if(this.query.IsQuery()) {
                awaiter = this.session.ResolvePropertyAsync(this.query).GetAwaiter();
                if(!awaiter.IsCompleted) {
                  num = this.state = 1;
                  this.awaiter = awaiter;
                  stateMachine = this;
                  this.builder.AwaitUnsafeOnCompleted<TaskAwaiter<string>, ReadPropertyMachine>(ref awaiter, ref stateMachine);
                  return;
                }
                this.logLevelValue = awaiter.GetResult();
                result = this.logLevelValue;
              } else {
                awaiter = this.session.tokenManager.p(this.query).GetAwaiter();
                if(!awaiter.IsCompleted) {
                  num = this.state = 2;
                  this.awaiter = awaiter;
                  stateMachine = this;
                  this.builder.AwaitUnsafeOnCompleted<TaskAwaiter<string>, ReadPropertyMachine>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                awaiter = this.session.ResolvePropertyAsync(this.query).GetAwaiter();
                if(!awaiter.IsCompleted) {
                  num = this.state = 3;
                  this.awaiter = awaiter;
                  stateMachine = this;
                  this.builder.AwaitUnsafeOnCompleted<TaskAwaiter<string>, ReadPropertyMachine>(ref awaiter, ref stateMachine);
                  return;
                }
                this.mappedValue = awaiter.GetResult();
                result = this.mappedValue;
              }
            } else {
              // Every remaining name is resolved by the base client and awaited as state 4.
              awaiter = this.session.ResolvePropertyAsync(this.query).GetAwaiter();
              if(!awaiter.IsCompleted) {
                num = this.state = 4;
                this.awaiter = awaiter;
                stateMachine = this;
                this.builder.AwaitUnsafeOnCompleted<TaskAwaiter<string>, ReadPropertyMachine>(ref awaiter, ref stateMachine);
                return;
              }
              this.fallbackValue = awaiter.GetResult();
              result = this.fallbackValue;
            }
            break;
          }
        } catch(Exception exception) {
          this.state = -2;
          this.builder.SetException(exception);
          return;
        }
        this.state = -2;
        this.builder.SetResult(result);
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }


    /// <summary>
    /// Ends a resumable upload session. It checks the stored session URL and sets
    /// skipQueryParameters. It then calls SendRequestAsync2 with that URL, 6, an empty string and
    /// false. After success, the session state is reset.
    /// </summary>
    private sealed class CreateFolderStateMachine2 : IAsyncStateMachine {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public StorageClient session;
      private TaskAwaiter awaiter;

      void IAsyncStateMachine.MoveNext() {
        int num = this.state;
        try {
          TaskAwaiter awaiter;
          if(num != 0) {
            // The URL check runs first, before skipQueryParameters is set. The message refers to
            // this setting as ResumeURL.
            this.session.CheckNotEmpty(this.session.sessionEndpointsStatus.GetText(), "ResumeURL must be set before calling this method.");
            this.session.skipQueryParameters = true;
            awaiter = this.session.SendRequestAsync2(this.session.sessionEndpointsStatus.GetText(), 6, "", false).GetAwaiter();
            if(!awaiter.IsCompleted) {
              num = this.state = 0;
              this.awaiter = awaiter;
              CreateFolderStateMachine2 stateMachine = this;
              this.builder.AwaitUnsafeOnCompleted<TaskAwaiter, CreateFolderStateMachine2>(ref awaiter, ref stateMachine);
              return;
            }
          } else {
            awaiter = this.awaiter;
            this.awaiter = default(TaskAwaiter);
            num = this.state = -1;
          }
          awaiter.GetResult();
          // These resets run only after the request succeeds. The session URL and expiry are
          // cleared, StartByte returns to 0 and FragmentBufferSize to -1. If the request fails,
          // they keep their previous values.
          this.session.sessionEndpointsStatus.Clear();
          this.session.sessionExpiresAt.Clear();
          this.session.StartByte = 0L;
          session.FragmentBufferSize = -1;
        } catch(Exception exception) {
          this.state = -2;
          this.builder.SetException(exception);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Awaits tokenManager.v(true), which is state 0 while pending. Only after it succeeds is
    /// tokenManager.M() read and passed to SetUserId.
    /// </summary>
    private sealed class AuthorizeMachine : IAsyncStateMachine {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public StorageClient session;
      private TaskAwaiter awaiter;

      void IAsyncStateMachine.MoveNext() {
        int num = this.state;
        try {
          TaskAwaiter awaiter;
          if(num != 0) {
            awaiter = this.session.tokenManager.v(true).GetAwaiter();
            if(!awaiter.IsCompleted) {
              num = this.state = 0;
              this.awaiter = awaiter;
              AuthorizeMachine stateMachine = this;
              this.builder.AwaitUnsafeOnCompleted<TaskAwaiter, AuthorizeMachine>(ref awaiter, ref stateMachine);
              return;
            }
          } else {
            awaiter = this.awaiter;
            this.awaiter = default(TaskAwaiter);
            num = this.state = -1;
          }
          awaiter.GetResult();
          this.session.SetUserId(this.session.tokenManager.M());
        } catch(Exception exception) {
          this.state = -2;
          this.builder.SetException(exception);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }


    /// <summary>
    /// Each Fire method forwards to the listener only when one is attached. With no listener, the
    /// call does nothing.
    /// </summary>
    public override void FireFragmentComplete(int aa, int ab, bool[] ad) {
      if(listener != null) {
        listener.FireFragmentComplete(aa, ab, ad);
      }
    }

    public void FireMetadataList(string aa, string ab, int ad, string af, string ah, string aj) {
      if(listener != null) {
        listener.FireMetadataList(aa, ab, ad, af, ah, aj);
      }
    }

    /// <summary>
    /// All twelve arguments pass through unchanged and in the same order.
    /// </summary>
    public void FireResourceList(string aa, string ab, string ad, int af, string ah, string aj, long al, string an, string ap, string ar, bool @as, string au) {
      if(listener != null) {
        listener.FireResourceList(aa, ab, ad, af, ah, aj, al, an, ap, ar, @as, au);
      }
    }

    /// <summary>
    /// A disposed client keeps its flags. Otherwise clearing skipQueryParameters here makes the next
    /// request copy folderItems again.
    /// </summary>
    protected internal override void Reset() {
      if(!isDisposed) {
        // Besides skipQueryParameters, isAuthorized is cleared. The base class's request state is
        // reset last.
        this.isAuthorized = false;
        this.skipQueryParameters = false;
        base.ResetRequestState();
      }
    }

    /// <summary>
    /// Error handling is delegated to ThrowErrorResponseAsync with the same buffer, and its task is
    /// returned unchanged.
    /// </summary>
    protected internal override Task HandleRemoteErrorAsync(TextBuffer2 aa) {
      return ThrowErrorResponseAsync(aa);
    }
  }
}
