/*
 * Extends the partial DropboxFolderLister with event forwarders, thin wrappers over ClientBase,
 * and a set of async state machines that run its option handling and its Dropbox requests. Each
 * machine holds its owner, builder and pending awaiter in fields and keeps one state rule: -1
 * while running, a non-negative step number while suspended on an awaiter, and -2 once it has set
 * a result or an exception. The request machines start a new request on the owner, write a JSON
 * body through the owner's shared JsonBody, send it to a Dropbox endpoint, and then read one field
 * of the response with SelectPath and GetResponseText. Because the body and the response live on
 * the owner, two such requests running at once on one instance would write into the same state.
 */
using System;

namespace CloudStorage {
	internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient {

		/// <summary>
		/// Forwards fragment progress to eventSink; when no sink is attached, the notification is
		/// dropped.
		/// </summary>
		public override void FireFragmentComplete(int fragmentCount, int lastFragment, bool[] fragmentsComplete) {
			if (eventSink != null) eventSink.FireFragmentComplete(fragmentCount, lastFragment, fragmentsComplete);
		}

		/// <summary>
		/// Passes one listed resource's details to eventSink unchanged; with a null sink nothing
		/// happens.
		/// </summary>
		public void FireResourceList(string path, string id, string type, int resourceSize, string accessLevel, long createdTime, int childCount, string contentHash, string highlight, bool isDeleting) {
			if (eventSink != null) eventSink.FireResourceList(path, id, type, resourceSize, accessLevel, createdTime, childCount, contentHash, highlight, isDeleting);
		}

		/// <summary>
		/// Relays one shared-link entry to eventSink if one is attached.
		/// </summary>
		public void FireSharedLinkList(string path, string id, string type, string url, int visibility, int expires, string expired) {
			if (eventSink != null) eventSink.FireSharedLinkList(path, id, type, url, visibility, expires, expired);
		}

		/// <summary>
		/// Private wrapper around base.StartAsync so the nested InitialSyncStateMachine can await
		/// it.
		/// </summary>
		private System.Threading.Tasks.Task RefreshAccountAsync() {
			return base.StartAsync();
		}

		/// <summary>
		/// Despite its name, this sends the request through base.SendRequestBodyAsync and returns
		/// that call's text. SendRequestBodyAsyncState uses it for any request that is not answered
		/// locally.
		/// </summary>
		private System.Threading.Tasks.Task<string> GetSettingAsync(CommandRequest request) {
			return base.SendRequestBodyAsync(request);
		}

		/// <summary>
		/// Stores value as the base client's access token; ReloadAccountStateMachine calls it with
		/// the token taken from oauthFlow.M().
		/// </summary>
		private void ApplyFolderName(string value) {
			base.SetAccessToken(value);
		}

		/// <summary>
		/// Returns the base client's current access token.
		/// </summary>
		private string GetCachedValue() {
			return base.GetAccessToken();
		}

    /// <summary>
    /// Awaits RefreshAccountAsync and then calls owner.ResetFields, so the fields are reset only
    /// after the start task has succeeded; if it fails, the exception goes to the builder and
    /// ResetFields is skipped.
    /// </summary>
    private sealed class InitialSyncStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      /// <summary>
      /// -1 while running, 0 while suspended on awaiter, -2 when complete.
      /// </summary>
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder builder;
      public DropboxFolderLister owner;
      private System.Runtime.CompilerServices.TaskAwaiter awaiter;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        try
        {
          System.Runtime.CompilerServices.TaskAwaiter pending;
          // Any state other than 0 means a first entry, so the start task is created; state 0
          // means a resume after the earlier await.
          if (this.state != 0)
          {
            pending = this.owner.RefreshAccountAsync().GetAwaiter();
            if (!pending.IsCompleted)
            {
              this.state = 0;
              this.awaiter = pending;
              var machine = this;
              // Stores the awaiter and state before scheduling the callback, so the next MoveNext
              // takes the resume branch.
              this.builder.AwaitUnsafeOnCompleted(ref pending, ref machine);
              return;
            }
          }
          else
          {
            pending = this.awaiter;
            // Clears the stored awaiter so the finished task is not kept alive by this machine.
            this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
            this.state = -1;
          }
          pending.GetResult();
          this.owner.ResetFields();
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }
    /// <summary>
    /// Answers one option request for the owner and returns its text. Local options are handled
    /// first by TryApplyOption; the rest go to oauthFlow or to GetSettingAsync, with LogLevel
    /// taking a special path.
    /// </summary>
    private sealed class SendRequestBodyAsyncState : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string> builder;
      public CommandRequest request;
      public DropboxFolderLister owner;
      /// <summary>
      /// The four string fields each hold the result of one branch; which one is filled depends on
      /// the resume state chosen in Advance.
      /// </summary>
      private string storedValue;
      private string logLevel;
      private string linkVisibility;
      private string fallbackValue;
      private System.Runtime.CompilerServices.TaskAwaiter<string> awaiter;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        string result;
        try
        {
          // Advance returns false when it has suspended on an awaiter; MoveNext then returns
          // without completing the builder.
          if (!Advance(out result)) return;
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.builder.SetResult(result);
      }

      /// <summary>
      /// Returns true once result is known and false after scheduling a resume. The resume state
      /// also records which branch was taken: 0 is the oauthFlow.p path, 1 a LogLevel query, 2 a
      /// LogLevel set waiting on oauthFlow.p, 3 the send that follows it, and 4 any other option.
      /// </summary>
      private bool Advance(out string result)
      {
        result = null;
        System.Runtime.CompilerServices.TaskAwaiter<string> pending;
        int resumeState = this.state;
        // A non-negative state means a resume: the saved awaiter is picked up and resumeState
        // keeps the branch that was suspended.
        if (resumeState >= 0)
        {
          pending = this.awaiter;
          this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter<string>);
          this.state = -1;
        }
        else
        {
          // Options held on the owner are answered at once, without any await.
          if (TryApplyOption(out result)) return true;
          // A null oauthFlow counts as false, so the request falls through to the option-name
          // checks.
          if (this.owner.oauthFlow == null ? false : this.owner.oauthFlow.r(this.request))
          {
            resumeState = 0;
            pending = this.owner.oauthFlow.p(this.request).GetAwaiter();
          }
          else if (!this.request.Matches("LogLevel"))
          {
            resumeState = 4;
            pending = this.owner.GetSettingAsync(this.request).GetAwaiter();
          }
          else if (this.request.IsQuery())
          {
            resumeState = 1;
            pending = this.owner.GetSettingAsync(this.request).GetAwaiter();
          }
          else
          {
            resumeState = 2;
            pending = this.owner.oauthFlow.p(this.request).GetAwaiter();
          }
          if (!pending.IsCompleted) return Suspend(resumeState, ref pending);
        }
        // State 2 reaches here on its first pass and after a resume alike. The result of
        // oauthFlow.p is read and discarded, and then the request is sent; a suspend there resumes
        // as state 3 and skips this block.
        if (resumeState == 2)
        {
          pending.GetResult();
          pending = this.owner.GetSettingAsync(this.request).GetAwaiter();
          if (!pending.IsCompleted) return Suspend(3, ref pending);
          resumeState = 3;
        }
        // For example, a LogLevel query has resumeState 1, so the sent request's text is kept in
        // logLevel and returned.
        string value = pending.GetResult();
        switch (resumeState)
        {
          case 0:
            this.storedValue = value;
            result = this.storedValue;
            break;
          case 1:
            this.logLevel = value;
            result = this.logLevel;
            break;
          case 3:
            this.linkVisibility = value;
            result = this.linkVisibility;
            break;
          default:
            this.fallbackValue = value;
            result = this.fallbackValue;
            break;
        }
        return true;
      }

      /// <summary>
      /// Records the step and awaiter and schedules MoveNext to run when the awaiter completes; it
      /// returns false so the callers unwind without a result.
      /// </summary>
      private bool Suspend(int nextState, ref System.Runtime.CompilerServices.TaskAwaiter<string> pending)
      {
        this.state = nextState;
        this.awaiter = pending;
        var machine = this;
        this.builder.AwaitUnsafeOnCompleted(ref pending, ref machine);
        return false;
      }

      /// <summary>
      /// Looks the request up among the options held on the owner. A query returns the current
      /// value as text, with bools as "True" or "False"; a set stores the value and returns an
      /// empty string. Returns false for any other option.
      /// </summary>
      private bool TryApplyOption(out string value)
      {
        // The three account options are answered only for queries; a set of one of them matches
        // nothing below and is passed on by Advance.
        if (this.request.Matches("AccountHomeNamespace") && this.request.IsQuery())
        {
          value = this.owner.account.e();
          return true;
        }
        if (this.request.Matches("AccountHomePath") && this.request.IsQuery())
        {
          value = this.owner.account.T();
          return true;
        }
        if (this.request.Matches("AccountRootNamespace") && this.request.IsQuery())
        {
          value = this.owner.account.I();
          return true;
        }
        if (this.request.Matches("AllowCopySharedFolders"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.allowCopySharedFolders ? "True" : "False";
            return true;
          }
          this.owner.allowCopySharedFolders = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("AllowFolderDownloads"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.allowFolderDownloads ? "True" : "False";
            return true;
          }
          this.owner.allowFolderDownloads = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("AllowOwnershipTransfers"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.allowOwnershipTransfers ? "True" : "False";
            return true;
          }
          this.owner.allowOwnershipTransfers = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("ClientModifiedTime"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.clientModifiedTime.GetText();
            return true;
          }
          this.owner.clientModifiedTime.Set(this.request.GetValue());
          value = "";
          return true;
        }
        if (this.request.Matches("CreateLinkExpiration"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.createLinkExpiration.GetText();
            return true;
          }
          this.owner.createLinkExpiration.Set(this.request.GetValue());
          value = "";
          return true;
        }
        if (this.request.Matches("CreateLinkPassword"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.createLinkPassword.GetText();
            return true;
          }
          this.owner.createLinkPassword.Set(this.request.GetValue());
          value = "";
          return true;
        }
        if (this.request.Matches("CreateLinkVisibility"))
        {
          if (this.request.IsQuery())
          {
            // Numeric options are stored through getter and setter methods and returned as their
            // ToString text.
            value = this.owner.GetCreateLinkVisibility().ToString() ?? "";
            return true;
          }
          this.owner.SetCreateLinkVisibility(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("DateFormat"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.dateFormat.GetText();
            return true;
          }
          this.owner.dateFormat.Set(this.request.GetValue());
          value = "";
          return true;
        }
        if (this.request.Matches("IfRevision"))
        {
          if (this.request.IsQuery())
          {
            // IfRevision uses the owner's revision-id getter and setter rather than a field of its
            // own.
            value = this.owner.GetRevisionId();
            return true;
          }
          this.owner.SetRevisionId(this.request.GetValue());
          value = "";
          return true;
        }
        if (this.request.Matches("IncludeDeleted"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.includeDeletedEntries ? "True" : "False";
            return true;
          }
          this.owner.includeDeletedEntries = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("IncludeMounted"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.includeMounted ? "True" : "False";
            return true;
          }
          this.owner.includeMounted = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("ListRevisionsMode"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetListRevisionsMode().ToString() ?? "";
            return true;
          }
          this.owner.SetListRevisionsMode(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("MaxResults"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetMaxResults().ToString() ?? "";
            return true;
          }
          this.owner.SetMaxResults(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("MaxRevisionResults"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetMaxRevisionResults().ToString() ?? "";
            return true;
          }
          this.owner.SetMaxRevisionResults(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("MaxSearchResults"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetMaxSearchResults().ToString() ?? "";
            return true;
          }
          this.owner.SetMaxSearchResults(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("MuteFileUploads"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.muteFileUploads ? "True" : "False";
            return true;
          }
          this.owner.muteFileUploads = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("PermanentlyDelete"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.permanentlyDelete ? "True" : "False";
            return true;
          }
          this.owner.permanentlyDelete = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("RecurseSubfolders"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.recurseSubfolders ? "True" : "False";
            return true;
          }
          this.owner.recurseSubfolders = this.request.GetBool();
          value = "";
          return true;
        }
        if (this.request.Matches("RenameIfExists"))
        {
          if (this.request.IsQuery())
          {
            // RenameIfExists goes through IsRenameIfExists and SetRenameIfExists;
            // CopyResourceStateMachine and CreateFolderStateMachine read owner.renameIfExists
            // directly.
            value = this.owner.IsRenameIfExists() ? "True" : "False";
            return true;
          }
          this.owner.SetRenameIfExists(this.request.GetBool());
          value = "";
          return true;
        }
        if (this.request.Matches("ThumbnailFormat"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetThumbnailFormat().ToString() ?? "";
            return true;
          }
          this.owner.SetThumbnailFormat(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("ThumbnailMode"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetThumbnailMode().ToString() ?? "";
            return true;
          }
          this.owner.SetThumbnailMode(this.request.GetInt());
          value = "";
          return true;
        }
        if (this.request.Matches("ThumbnailSize"))
        {
          if (this.request.IsQuery())
          {
            value = this.owner.GetThumbnailSize().ToString() ?? "";
            return true;
          }
          this.owner.SetThumbnailSize(this.request.GetInt());
          value = "";
          return true;
        }
        value = null;
        return false;
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }
    /// <summary>
    /// Completes in a single pass with no await: it calls owner.U with the owner's headers, both
    /// paths and false, and turns any exception into a faulted task.
    /// </summary>
    private sealed class CopyFileAsyncState : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder builder;
      public string localPath;
      public string remotePath;
      public DropboxFolderLister owner;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        try
        {
          this.owner.U(this.owner.headers, this.localPath, this.remotePath, false);
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }
    /// <summary>
    /// Awaits oauthFlow.v(true) and then installs the token from oauthFlow.M() as the access token
    /// through ApplyFolderName; if the await throws, the token is left as it was.
    /// </summary>
    private sealed class ReloadAccountStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder builder;
      public DropboxFolderLister owner;
      private System.Runtime.CompilerServices.TaskAwaiter awaiter;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        try
        {
          System.Runtime.CompilerServices.TaskAwaiter pending;
          if (this.state != 0)
          {
            pending = this.owner.oauthFlow.v(true).GetAwaiter();
            if (!pending.IsCompleted)
            {
              this.state = 0;
              this.awaiter = pending;
              var machine = this;
              this.builder.AwaitUnsafeOnCompleted(ref pending, ref machine);
              return;
            }
          }
          else
          {
            pending = this.awaiter;
            this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
            this.state = -1;
          }
          pending.GetResult();
          this.owner.ApplyFolderName(this.owner.oauthFlow.M());
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.builder.SetResult();
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }
    /// <summary>
    /// Copies one resource to another path and returns the id from the response's metadata.
    /// </summary>
    private sealed class CopyResourceStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string> builder;
      public string fromPath;
      public string toPath;
      public DropboxFolderLister owner;
      private TextBuffer2 fromRequest;
      private TextBuffer2 toRequest;
      private System.Runtime.CompilerServices.TaskAwaiter awaiter;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        string result;
        try
        {
          System.Runtime.CompilerServices.TaskAwaiter pending;
          if (this.state != 0)
          {
            // Both paths are validated into fresh buffers before anything is sent, so a path
            // rejected by ValidatePath stops the copy before any request.
            this.fromRequest = new TextBuffer2();
            this.toRequest = new TextBuffer2();
            this.owner.ValidatePath("FromResource", this.fromPath, true, false, true, false, false, this.fromRequest);
            // The owner's renameIfExists value is passed into the validation of the target path.
            this.owner.ValidatePath("ToResourcePath", this.toPath, true, true, this.owner.renameIfExists, false, false, this.toRequest);
            pending = this.owner.SendRequestAsync(this.fromRequest.GetText(), this.toRequest.GetText(), true).GetAwaiter();
            if (!pending.IsCompleted)
            {
              this.state = 0;
              this.awaiter = pending;
              var machine = this;
              this.builder.AwaitUnsafeOnCompleted(ref pending, ref machine);
              return;
            }
          }
          else
          {
            pending = this.awaiter;
            this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
            this.state = -1;
          }
          pending.GetResult();
          // The response is read only after the awaited send has completed, since GetResult
          // rethrows a failed send before this line.
          owner.SelectPath("/json/metadata/id");
          result = this.owner.GetResponseText();
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          // The buffers are released on both the failure path and the success path, so a finished
          // machine holds no request text.
          this.fromRequest = null;
          this.toRequest = null;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.fromRequest = null;
        this.toRequest = null;
        this.builder.SetResult(result);
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }
    /// <summary>
    /// Creates a folder in six steps (validate, open the JSON object, write path, write autorename,
    /// close, send) and returns the new folder's id from the response metadata.
    /// </summary>
    private sealed class CreateFolderStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string> builder;
      public string folderPath;
      public DropboxFolderLister owner;
      private TextBuffer2 pathRequest;
      private System.Runtime.CompilerServices.TaskAwaiter awaiter;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        string result;
        try
        {
          if (!Advance(out result)) return;
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          this.pathRequest = null;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.pathRequest = null;
        this.builder.SetResult(result);
      }

      /// <summary>
      /// Runs the steps in a loop. Before each new step the previous step's awaiter is checked with
      /// GetResult, so a failed write or send ends the run with its exception. For example, a
      /// resume with state 3 rechecks step 3's awaiter, moves on to step 4 and continues; step 6
      /// leaves the loop.
      /// </summary>
      private bool Advance(out string result)
      {
        result = null;
        System.Runtime.CompilerServices.TaskAwaiter pending = default(System.Runtime.CompilerServices.TaskAwaiter);
        // -1 means no step has run yet, so the first pass has no awaiter to check.
        int step = -1;
        if (this.state >= 0)
        {
          step = this.state;
          pending = this.awaiter;
          this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
          this.state = -1;
        }
        while (true)
        {
          if (step >= 0) pending.GetResult();
          step++;
          // After step 5, the send, has been checked, the response is read.
          if (step == 6) break;
          pending = BeginStep(step).GetAwaiter();
          if (!pending.IsCompleted)
          {
            // The suspended step number becomes the state, so on resume the loop picks up after
            // that step.
            this.state = step;
            this.awaiter = pending;
            var machine = this;
            this.builder.AwaitUnsafeOnCompleted(ref pending, ref machine);
            return false;
          }
        }
        owner.SelectPath("/json/metadata/id");
        result = this.owner.GetResponseText();
        return true;
      }

      private System.Threading.Tasks.Task BeginStep(int step)
      {
        switch (step)
        {
          case 0:
            this.pathRequest = new TextBuffer2();
            // The validated path is written into pathRequest, which step 2 later puts into the
            // JSON body.
            this.owner.ValidatePath("NewFolderPath", this.folderPath, true, true, false, false, false, this.pathRequest);
            return this.owner.BuildRequestAsync(this.pathRequest);
          case 1:
            // Starts a new request on the owner before the body is built, so the object begun next
            // is a fresh body.
            owner.StartNewRequest();
            return this.owner.JsonBody.BeginObjectAsync();
          case 2:
            return this.owner.WriteJsonStringAsync("path", this.pathRequest.GetText());
          case 3:
            // With autorename true, Dropbox picks a free name on conflict instead of failing. The
            // flag comes from renameIfExists.
            return owner.WriteJsonBooleanAsync("autorename", this.owner.renameIfExists);
          case 4:
            return this.owner.JsonBody.EndObjectAsync();
          default:
            // Posts the finished JSON, for example {"path":…,"autorename":false}, to
            // create_folder_v2.
            return this.owner.SendCommandAsync("https://api.dropboxapi.com/2/files/create_folder_v2", 2, this.owner.JsonBody.ToJson());
        }
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }
    /// <summary>
    /// Creates a shared link for one resource and returns the link's url from the response. The
    /// body is path plus a nested settings object with requested_visibility, link_password and
    /// expires.
    /// </summary>
    private sealed class CreateSharedLinkStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
    {
      public int state;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string> builder;
      public string resourcePath;
      public DropboxFolderLister owner;
      private TextBuffer2 linkRequest;
      private System.Runtime.CompilerServices.TaskAwaiter awaiter;

      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
      {
        string result;
        try
        {
          if (!Advance(out result)) return;
        }
        catch (System.Exception ex)
        {
          this.state = -2;
          this.linkRequest = null;
          this.builder.SetException(ex);
          return;
        }
        this.state = -2;
        this.linkRequest = null;
        this.builder.SetResult(result);
      }

      private bool Advance(out string result)
      {
        result = null;
        System.Runtime.CompilerServices.TaskAwaiter pending = default(System.Runtime.CompilerServices.TaskAwaiter);
        // Uses the same step loop as CreateFolderStateMachine, with ten steps: 0 to 8 build the
        // body and 9 sends it.
        int step = -1;
        if (this.state >= 0)
        {
          step = this.state;
          pending = this.awaiter;
          this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
          this.state = -1;
        }
        while (true)
        {
          if (step >= 0) pending.GetResult();
          step++;
          if (step == 10) break;
          pending = BeginStep(step).GetAwaiter();
          if (!pending.IsCompleted)
          {
            this.state = step;
            this.awaiter = pending;
            var machine = this;
            this.builder.AwaitUnsafeOnCompleted(ref pending, ref machine);
            return false;
          }
        }
        owner.SelectPath("/json/url");
        result = this.owner.GetResponseText();
        return true;
      }

      private System.Threading.Tasks.Task BeginStep(int step)
      {
        switch (step)
        {
          case 0:
            this.linkRequest = new TextBuffer2();
            this.owner.ValidatePath("Resource", this.resourcePath, true, true, true, false, false, this.linkRequest);
            // Visibility 2 needs a password: with an empty CreateLinkPassword, ApiException 202 is
            // thrown here, before any body is written, and MoveNext turns it into a faulted task.
            if ((this.owner.createLinkVisibility == 2) && (this.owner.createLinkPassword.Length() == 0)) throw new ApiException(202, "Must set CreateLinkPassword before calling this method when CreateLinkVisibility is set to 2.");
            owner.StartNewRequest();
            return this.owner.JsonBody.BeginObjectAsync();
          case 1:
            return this.owner.WriteJsonStringAsync("path", this.linkRequest.GetText());
          case 2:
            // Opens the nested settings object; steps 3 to 7 fill and close it, and step 8 closes
            // the outer object.
            return this.owner.JsonBody.WriteNameAsync("settings");
          case 3:
            return this.owner.JsonBody.BeginObjectAsync();
          case 4:
            // linkRequest is reused: the path was already written in step 1, so WriteSharingPolicy
            // can overwrite the buffer with the visibility text that is sent next.
            this.owner.WriteSharingPolicy(this.owner.createLinkVisibility, this.linkRequest);
            return this.owner.WriteJsonStringAsync("requested_visibility", this.linkRequest.GetText());
          case 5:
            // The password is sent only for visibility 2; any other visibility puts an empty
            // string into the buffer.
            this.linkRequest.Set((this.owner.createLinkVisibility == 2) ? this.owner.createLinkPassword.GetText() : "");
            return this.owner.WriteJsonPropertyAsync("link_password", this.linkRequest.GetText(), 2);
          case 6:
            return this.owner.WriteJsonPropertyAsync("expires", this.owner.createLinkExpiration.GetText(), 2);
          case 7:
            return this.owner.JsonBody.EndObjectAsync();
          case 8:
            return this.owner.JsonBody.EndObjectAsync();
          default:
            // Posts the body to create_shared_link_with_settings; the loop's last GetResult check
            // on this send comes before /json/url is read.
            return this.owner.SendCommandAsync("https://api.dropboxapi.com/2/sharing/create_shared_link_with_settings", 2, this.owner.JsonBody.ToJson());
        }
      }

      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) { }
    }

  }
}
