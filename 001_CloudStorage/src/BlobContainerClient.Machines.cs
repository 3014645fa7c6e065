/*
 * Implements asynchronous operations of the container client as state machines that implement
 * IAsyncStateMachine directly. Each machine keeps its resume point in State: below zero means a
 * fresh start, zero or above names the step to continue after an awaited task, and -2 marks
 * completion. Suspend returns false when a task has already finished, so the code carries on in
 * the same call; otherwise it registers the machine with Builder and returns, and the next
 * MoveNext skips the steps already done. Most machines change fields on the shared owner client,
 * such as StartByte, clr, cmc and cmr, and restore the saved flags in finally blocks only when
 * they are not just pausing. The machines cover reading a container listing, sending one block,
 * uploading a file, a chunked upload with a final step, appending one chunk, and sending one
 * request with retry.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
  internal partial class BlobContainerClient : XmlResponseBase, IStorageComponent, ICertificateHolder, ICloudClient {

    private sealed partial class ContainerListMachine : IAsyncStateMachine {
      /// <summary>
      /// Each call runs from the top, and the local state picks up at the first step not yet done
      /// for the current container. Steps 0 to 8 each take the found flag from the previous lookup,
      /// copy that node into the container when found, and start the next lookup.
      /// </summary>
      void IAsyncStateMachine.MoveNext() {
        int state = State;
        try {
          // Setup runs only on a fresh start: it selects the Containers node, takes its child
          // count and starts the 1-based index at 1.
          if (state < 0) {
            Owner.SelectPath("/EnumerationResults/Containers");
            containerCount = Owner.C();
            this.buffer = new TextBuffer2();
            containerIndex = 1;
          }
          // A resumed call enters the loop through state >= 0 even before the index is checked.
          // With a count of 3 the loop handles indexes 1, 2 and 3 and then stops at 4; with a
          // count of 0 the body never runs and the task completes with no events.
          while (state >= 0 || containerIndex <= containerCount) {
            if (state < 0) {
              Owner.SelectChild("/EnumerationResults/Containers", containerIndex);
              this.buffer.Set(Owner.W());
              container = new ResponseDetails();
              // If this lookup has not finished, the machine returns here and resumes at the state
              // < 1 block. If it has finished, the local state is still negative, so the next
              // block runs at once.
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/Etag"), 0)) return;
            }
            if (state < 1) {
              // The found flag gates the read, so a missing element leaves that property of the
              // container unset instead of failing.
              hasContainerName = TakeResult();
              if (hasContainerName) {
                container.SetBody(Owner.GetNodeText());
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/HasImmutabilityPolicy"), 1)) return;
            }
            if (state < 2) {
              hasImmutabilityPolicy = TakeResult();
              if (hasImmutabilityPolicy) {
                container.SetEnabled(Owner.v());
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/HasLegalHold"), 2)) return;
            }
            if (state < 3) {
              hasLegalHold = TakeResult();
              if (hasLegalHold) {
                container.SetVisible(Owner.v());
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/LeaseStatus"), 3)) return;
            }
            if (state < 4) {
              hasLeaseInfo = TakeResult();
              if (hasLeaseInfo) {
                // Locked is true only when CompareNames reports a match (0) between the lease
                // status text and "locked".
                container.SetLocked(Owner.CompareNames("locked", Owner.GetNodeText()) == 0);
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/LeaseDuration"), 4)) return;
            }
            if (state < 5) {
              this.hasInfiniteLease = TakeResult();
              if (this.hasInfiniteLease) {
                container.SetDirty(Owner.CompareNames("infinite", Owner.GetNodeText()) == 0);
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/LeaseState"), 5)) return;
            }
            if (state < 6) {
              this.hasDeleted = TakeResult();
              if (this.hasDeleted) {
                // The lease state text goes through Owner.pr before it is stored as the priority.
                container.SetPriority(Owner.pr(Owner.GetNodeText()));
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/Last-Modified"), 6)) return;
            }
            if (state < 7) {
              this.hasAccessTier = TakeResult();
              if (this.hasAccessTier) {
                // Last-Modified text is parsed with a pattern of day name, day, month name, year,
                // 24-hour time and a literal GMT, with Owner.cml as the extra argument.
                container.SetDetail(Owner.Y(Owner.GetNodeText(), "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'", Owner.cml));
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Name"), 7)) return;
            }
            if (state < 8) {
              hasBlobType = TakeResult();
              if (hasBlobType) {
                container.SetSummary(Owner.GetNodeText());
              }
              if (Suspend(Owner.n(this.buffer.GetText(), "/Properties/PublicAccess"), 8)) return;
            }
            if (state < 9) {
              hasCopyInfo = TakeResult();
              if (hasCopyInfo) {
                container.SetWeight(Owner.pt(Owner.GetNodeText()));
              }
              // The container is stored in Owner.O and reported before its metadata, so metadata
              // events follow the listing event for the same container.
              Owner.O.Add(container);
              Owner.FireContainerList(container.GetSummary(), container.GetDetail(), container.GetBody(), container.IsLocked(), container.GetPriority());
              // Metadata is read only when Owner.cmj is set. When it is not set, the && skips the
              // lookup and hasMetadata stays false, so the block below is also skipped.
              hasContentInfo = Owner.cmj;
              this.hasMetadata = hasContentInfo;
              if (this.hasMetadata && Suspend(Owner.n(this.buffer.GetText(), "/Metadata"), 9)) return;
            }
            // Also reached when resuming at state 9. hasMetadata is a field, so it is still true
            // from before the pause and the lookup result is taken.
            if (this.hasMetadata) {
              hasFlags = TakeResult();
              this.hasMetadata = hasFlags;
            }
            // The metadata node's path is kept in the buffer so each child can be selected by
            // 1-based index. The limit is read once, and children named "x-ms-invalid-name" are
            // not reported.
            if (this.hasMetadata && (Owner.C() > 0)) {
              this.buffer.Set(Owner.W());
              listingLimit = Owner.C();
              for (listingIndex = 1; listingIndex <= listingLimit; listingIndex++) {
                Owner.SelectChild(this.buffer.GetText(), listingIndex);
                if (Owner.CompareNames("x-ms-invalid-name", Owner.q()) != 0) {
                  Owner.FireMetadataList(container.GetSummary(), "", "", Owner.q(), Owner.GetNodeText());
                }
              }
            }
            // Resetting state to -1 makes the next container start again at the first lookup.
            // Without it, a resumed state would skip that container's early steps.
            container = null;
            containerIndex++;
            state = -1;
          }
        } catch (Exception ex) {
          // Any exception, including one rethrown by TakeResult, ends the machine (-2) and faults
          // the builder's task instead of propagating.
          State = -2;
          this.buffer = null;
          this.Builder.SetException(ex);
          return;
        }
        State = -2;
        this.buffer = null;
        this.Builder.SetResult();
      }
      /// <summary>
      /// Returns false when the task has already completed, so the caller continues in the same
      /// call. On true, the caller must return at once, because MoveNext will be called again at
      /// resumeState.
      /// </summary>
      private bool Suspend(Task<bool> task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        if (pendingAwaiter.IsCompleted) return false;
        State = resumeState;
        TaskAwaiter<bool> awaiter = pendingAwaiter;
        ContainerListMachine machine = this;
        this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      /// <summary>
      /// The stored awaiter is cleared and State set back to -1 before GetResult, so a faulted task
      /// throws into MoveNext's catch.
      /// </summary>
      private bool TakeResult() {
        TaskAwaiter<bool> awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter<bool>);
        State = -1;
        return awaiter.GetResult();
      }
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Sends one block for blobName and blockId, with a body from source or without one. When
    /// owner.clr is set, it then awaits owner.f for the same block id.
    /// </summary>
    private sealed class BlockListCommitMachine : IAsyncStateMachine {
      // Locals.
      private TextBuffer2 requestContext;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public string blobName;
      public string blockId;
      public TextBuffer2 blockList;
      public ByteBuffer2 source;
      /// <summary>
      /// Client whose shared request state this machine reads and changes.
      /// </summary>
      public BlobContainerClient owner;
      // Awaiters.
      private TaskAwaiter pendingAwaiter;
      public BlockListCommitMachine() {
      }
      void IAsyncStateMachine.MoveNext() {
        int state = this.State;
        try {
          if (state < 0) {
            requestContext = new TextBuffer2();
            // owner.U fills requestContext from owner.clw and blobName. Its text is the target
            // passed to both send paths below.
            owner.U(owner.clw.GetText(), blobName, requestContext);
            owner.AddHeader("comp", "block");
            blockList.Clear();
            // When owner.cmc is set, the block id passes through blockList.Z with its length
            // before use as the header. Otherwise it is sent as given.
            if (owner.cmc) {
              blockList.Z(blockId, owner.GetLength(blockId));
            } else {
              blockList.Set(blockId);
            }
            owner.AddHeader("blockid", blockList.GetText());
            owner.AddRequestHeaderIfNotEmpty("x-ms-lease-id", owner.cmi.GetText());
            // Both paths resume at different states (0 and 1), but both continue at the same state
            // < 2 step.
            if (source != null) {
              if (Suspend(owner.SendChunkAsync(requestContext.GetText(), 5, source.GetBytes(), source.GetLength(), false), 0)) return;
            } else {
              if (Suspend(owner.D(requestContext.GetText(), false), 1)) return;
            }
          }
          // Only a resume from state 2 still has a pending result from owner.f. States 0 and 1
          // reach it through the state < 2 block, which recomputes committing from owner.clr.
          bool committing = state == 2;
          if (state < 2) {
            TakeResult();
            committing = owner.clr;
            if (committing && Suspend(owner.f(blockId, 1), 2)) return;
          }
          if (committing) {
            TakeResult();
          }
        } catch (Exception ex) {
          this.State = -2;
          requestContext = null;
          Builder.SetException(ex);
          return;
        }
        this.State = -2;
        requestContext = null;
        Builder.SetResult();
      }
      private bool Suspend(Task task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        if (pendingAwaiter.IsCompleted) return false;
        this.State = resumeState;
        TaskAwaiter awaiter = pendingAwaiter;
        BlockListCommitMachine machine = this;
        Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private void TakeResult() {
        TaskAwaiter awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter);
        this.State = -1;
        awaiter.GetResult();
      }
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Uploads to url. When forced and encryption is configured, the content is first processed
    /// into a temp file. Then it either sends the bytes of owner.cls or sends an empty-body
    /// command.
    /// </summary>
    private sealed class FileUploadMachine : IAsyncStateMachine {
      // Locals.
      private TextBuffer2 requestContext;
      /// <summary>
      /// True once the temp file exists, so the finally block knows to delete it.
      /// </summary>
      private bool lockAcquired;
      private long length;
      private bool hasContent;
      private bool checkResult;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public string url;
      public bool forceWrite;
      public BlobContainerClient owner;
      // Awaiters.
      private TaskAwaiter pendingAwaiter;
      /// <summary>
      /// A separate awaiter for Task&lt;bool&gt;, because CanSkipUploadAsync returns a bool while
      /// the sends do not.
      /// </summary>
      private TaskAwaiter<bool> pendingBoolAwaiter;
      public FileUploadMachine() {
      }
      void IAsyncStateMachine.MoveNext() {
        int state = this.State;
        try {
          if (state < 0) {
            // Runs before anything is allocated, so a failure here goes straight to the catch.
            owner.ValidateLocalFileReadable();
            requestContext = new TextBuffer2();
            lockAcquired = false;
            length = owner.GetUploadSize(owner.cls);
            // The temp path is used only when forced, when there is content (positive length or a
            // stream) and when encryption is configured. After a synchronous finish, state is set
            // to 0 so the same state == 0 step runs as on a resume.
            if (forceWrite && ((length > 0) || owner.UploadStream != null) && owner.IsEncryptionConfigured()) {
              owner.GenerateTempPath(requestContext);
              if (Suspend(owner.ProcessFileAsync(requestContext.GetText(), true, owner.cls, owner.UploadStream), 0)) return;
              state = 0;
            }
          }
          if (state == 0) {
            TakeResult();
            lockAcquired = true;
            // The upload size becomes the size of the processed temp file, not the original
            // length.
            length = owner.GetFileSize(requestContext.GetText());
          }
          if (state < 1) {
            if (Suspend(owner.CanSkipUploadAsync(requestContext.GetText()), 1)) return;
          }
          if (state < 2) {
            // A true result selects sending the bytes of owner.cls. A false result sends an
            // empty-body command after owner.cna.n is given the length.
            checkResult = TakeBoolResult();
            hasContent = checkResult;
          }
          // suspended keeps the finally block from cleaning up while the method only pauses.
          // Cleanup then runs once, after the send completes or throws.
          bool suspended = false;
          try {
            if (state < 2) {
              owner.BeginNestedProgress(length);
              if (hasContent) {
                if (Suspend(owner.SendChunkAsync(url, 5, owner.cls.GetBytes(), owner.cls.GetLength(), false), 2)) {
                  suspended = true;
                  return;
                }
              } else {
                owner.cna.n(length);
                if (Suspend(owner.SendCommandAsync(url, 5, ""), 3)) {
                  suspended = true;
                  return;
                }
              }
            }
            // Both sends resume here (states 2 and 3), because the state < 2 block is skipped on
            // resume.
            TakeResult();
          } finally {
            if (!suspended) {
              owner.EndProgress();
              if (lockAcquired) owner.DeleteFileQuietly(requestContext.GetText());
            }
          }
        } catch (Exception ex) {
          this.State = -2;
          requestContext = null;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        requestContext = null;
        this.Builder.SetResult();
      }
      private bool Suspend(Task task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        if (pendingAwaiter.IsCompleted) return false;
        this.State = resumeState;
        TaskAwaiter awaiter = pendingAwaiter;
        FileUploadMachine machine = this;
        this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private bool Suspend(Task<bool> task, int resumeState) {
        pendingBoolAwaiter = task.GetAwaiter();
        if (pendingBoolAwaiter.IsCompleted) return false;
        this.State = resumeState;
        TaskAwaiter<bool> awaiter = pendingBoolAwaiter;
        FileUploadMachine machine = this;
        this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private void TakeResult() {
        TaskAwaiter awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter);
        this.State = -1;
        awaiter.GetResult();
      }
      private bool TakeBoolResult() {
        TaskAwaiter<bool> awaiter = pendingBoolAwaiter;
        pendingBoolAwaiter = default(TaskAwaiter<bool>);
        this.State = -1;
        return awaiter.GetResult();
      }
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Transfers the content from StartByte up to offset, then runs a final owner.p step on
    /// targetPath with changed flags. Shared client state is restored afterwards, and StartByte is
    /// reset only on success.
    /// </summary>
    private sealed class ChunkedUploadMachine : IAsyncStateMachine {
      // Locals.
      private TextBuffer2 requestContext;
      private bool lockAcquired;
      private bool savedRetrying;
      private bool savedEncoding;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public string targetPath;
      public long offset;
      public BlobContainerClient owner;
      // Awaiters.
      private TaskAwaiter pendingAwaiter;
      public ChunkedUploadMachine() {
      }
      void IAsyncStateMachine.MoveNext() {
        int state = State;
        try {
          if (state < 0) {
            requestContext = new TextBuffer2();
            lockAcquired = false;
            // cmr is overwritten with cmp, and cmc set as AppendBlockMachine sent the blocks, during
            // the final step; both are restored in the finally block, whatever the outcome.
            savedRetrying = owner.cmr;
            savedEncoding = owner.cmc;
          }
          bool suspended = false;
          try {
            // On a resume from 0 or 1 a transfer was already under way. A fresh start recomputes
            // this below.
            bool transferring = state == 0 || state == 1;
            if (state < 0) {
              owner.LogRequestResponse = true;
              owner.ClearLogs();
              // A transfer is needed only when StartByte is below offset. For example, StartByte 0
              // with offset 1000 transfers, clearing clm first because it starts from zero.
              // StartByte 1000 with offset 1000 skips straight to the final step.
              transferring = owner.StartByte < offset;
              if (transferring) {
                if (owner.StartByte == 0) {
                  owner.clm.Clear();
                }
                if (((offset > 0) || owner.UploadStream != null) && owner.IsEncryptionConfigured()) {
                  owner.GenerateTempPath(requestContext);
                  if (Suspend(owner.ProcessFileAsync(requestContext.GetText(), true, owner.cls, owner.UploadStream), 0)) {
                    suspended = true;
                    return;
                  }
                  // Marks the synchronous finish so the state == 0 step runs as it would on a
                  // resume.
                  state = 0;
                }
              }
            }
            if (state == 0) {
              TakeResult();
              lockAcquired = true;
              // offset becomes the size of the processed temp file, which is the length then
              // transferred.
              offset = owner.GetFileSize(requestContext.GetText());
            }
            if (transferring && state < 1) {
              // owner.F holds targetPath for the transfer and is cleared in the finally block.
              owner.F.Set(targetPath);
              if (Suspend(owner.TransferFileAsync(offset, owner.cls, requestContext.GetText()), 1)) {
                suspended = true;
                return;
              }
              state = 1;
            }
            if (state == 1) {
              TakeResult();
            }
            if (state < 2) {
              owner.cmr = owner.cmp;
              owner.cmc = true;
              if (Suspend(owner.p(targetPath, ""), 2)) {
                suspended = true;
                return;
              }
            }
            TakeResult();
            // StartByte returns to 0 only after the final step succeeds. A failure leaves it where
            // the transfer reached.
            owner.StartByte = 0;
          } finally {
            if (!suspended) {
              owner.cmr = savedRetrying;
              owner.cmc = savedEncoding;
              owner.LogRequestResponse = false;
              owner.F.Clear();
              if (lockAcquired) owner.DeleteFileQuietly(requestContext.GetText());
              // Restores the saved flags, turns request logging off, clears F, deletes any temp
              // file and resets request state. This happens on success and on failure, but not
              // while pausing.
              owner.ResetRequestState();
            }
          }
        } catch (Exception ex) {
          State = -2;
          requestContext = null;
          Builder.SetException(ex);
          return;
        }
        State = -2;
        requestContext = null;
        Builder.SetResult();
      }
      private bool Suspend(Task task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        if (pendingAwaiter.IsCompleted) return false;
        State = resumeState;
        TaskAwaiter awaiter = pendingAwaiter;
        ChunkedUploadMachine machine = this;
        Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private void TakeResult() {
        TaskAwaiter awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter);
        State = -1;
        awaiter.GetResult();
      }
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Sends one chunk from source through owner.q to the path in owner.F, with clr and cmc forced
    /// true for that call, then advances StartByte by the chunk length.
    /// </summary>
    private sealed class AppendBlockMachine : IAsyncStateMachine {
      // Locals.
      private bool savedAppending;
      private bool savedCommitting;
      private TextBuffer2 requestContext;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public ByteBuffer2 source;
      public long chunkLength;
      public BlobContainerClient owner;
      // Awaiters.
      private TaskAwaiter pendingAwaiter;
      public AppendBlockMachine() {
      }
      void IAsyncStateMachine.MoveNext() {
        int state = this.State;
        try {
          if (state < 0) {
            savedAppending = owner.clr;
            savedCommitting = owner.cmc;
            // The previous values are saved first and restored in the finally block only when the
            // machine is not pausing.
            owner.clr = owner.cmc = true;
          }
          bool suspended = false;
          try {
            if (state < 0) {
              requestContext = new TextBuffer2();
              owner.WriteBoundary(requestContext);
              if (Suspend(owner.q(owner.F.GetText(), requestContext.GetText(), owner.ExtraBuffer, this.source), 0)) {
                suspended = true;
                return;
              }
            }
            TakeResult();
            // Runs only after a successful send. For example, a 4096-byte chunk sent at StartByte
            // 8192 moves StartByte to 12288.
            owner.StartByte = (owner.StartByte + source.GetLength());
            requestContext = null;
          } finally {
            if (!suspended) {
              owner.clr = savedAppending;
              owner.cmc = savedCommitting;
            }
          }
        } catch (Exception ex) {
          this.State = -2;
          Builder.SetException(ex);
          return;
        }
        this.State = -2;
        Builder.SetResult();
      }
      private bool Suspend(Task task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        if (pendingAwaiter.IsCompleted) return false;
        this.State = resumeState;
        TaskAwaiter awaiter = pendingAwaiter;
        AppendBlockMachine machine = this;
        Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private void TakeResult() {
        TaskAwaiter awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter);
        this.State = -1;
        awaiter.GetResult();
      }
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    /// <summary>
    /// Builds one request for url with the given method and body bytes, then sends it with retry
    /// and cleans up request state afterwards.
    /// </summary>
    private sealed class BlockWriteMachine : IAsyncStateMachine {
      // Locals.
      private TextBuffer2 requestContext;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public string url;
      public int method;
      public byte[] buffer;
      public int bufferLength;
      public bool readBody;
      public BlobContainerClient owner;
      // Awaiters.
      private TaskAwaiter pendingAwaiter;
      public BlockWriteMachine() {
      }
      void IAsyncStateMachine.MoveNext() {
        int state = State;
        try {
          if (state < 0) {
            // A negative bufferLength means the whole buffer is sent.
            if (bufferLength < 0) bufferLength = buffer.Length;
            // The owner.cnb call runs only when cnb.x() and cnb.I() are true and both cmx and clo
            // are empty. Its result is then passed on through owner.pN(cnb.M()).
            if (owner.cnb.x() && owner.cnb.I() && owner.cmx.Length() == 0 && owner.clo.Length() == 0) {
              if (Suspend(owner.cnb.v(false), 0)) return;
              state = 0;
            }
          }
          if (state == 0) {
            TakeResult();
            owner.pN(owner.cnb.M());
          }
          bool suspended = false;
          try {
            // Covers a fresh start and a resume from state 0. Only state 1 already has the send in
            // flight.
            if (state != 1) {
              requestContext = new TextBuffer2();
              owner.pv(false);
              owner.z(url, requestContext);
              owner.fj();
              if (bufferLength > 0) {
                // owner.cna.n is given the body length only when there is a body.
                owner.cna.n(bufferLength);
              }
              owner.fC(method, requestContext.GetText());
              owner.fd();
              owner.pZ(requestContext.GetText());
              owner.x(buffer, 0, bufferLength);
              if (Suspend(owner.SendWithRetryAsync(method, readBody), 1)) {
                suspended = true;
                return;
              }
            }
            TakeResult();
            requestContext = null;
          } finally {
            if (!suspended) {
              // Logs are kept while LogRequestResponse is set, as ChunkedUploadMachine sets it.
              // Otherwise they are cleared after each request.
              if (!owner.LogRequestResponse) owner.ClearLogs();
              owner.LogTransfer();
              owner.ResetRequestState();
            }
          }
        } catch (Exception ex) {
          State = -2;
          this.Builder.SetException(ex);
          return;
        }
        State = -2;
        this.Builder.SetResult();
      }
      private bool Suspend(Task task, int resumeState) {
        pendingAwaiter = task.GetAwaiter();
        if (pendingAwaiter.IsCompleted) return false;
        State = resumeState;
        TaskAwaiter awaiter = pendingAwaiter;
        BlockWriteMachine machine = this;
        this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
        return true;
      }
      private void TakeResult() {
        TaskAwaiter awaiter = pendingAwaiter;
        pendingAwaiter = default(TaskAwaiter);
        State = -1;
        awaiter.GetResult();
      }
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
      }
    }

    private sealed partial class FaultReaderStateMachine : IAsyncStateMachine {
      // Locals.
      private TextBuffer2 innerContext;
      private bool hasCode;
      private bool hasReason;
      private bool hasHeader;
      private bool hasQueryName;
      private Exception capturedException;
      // Externals.
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public TextBuffer2 Request;
      public BlobContainerClient Owner;
      // Awaiters.
      private TaskAwaiter pendingAwaiter;
      /// <summary>
      /// One awaiter per awaited task type, as in FileUploadMachine.
      /// </summary>
      private TaskAwaiter<bool> boolAwaiter;
      public FaultReaderStateMachine() {
      }
    }
  }
}
