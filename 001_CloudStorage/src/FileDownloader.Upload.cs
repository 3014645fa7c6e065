/*
 * Runs one upload as a hand-built async state machine. MoveNext checks the owner's remote and
 * local file settings, passes a new staging buffer to Owner.x and fixes resumePoint from
 * Owner.dqf; RunStage then hands control to the one RunPoint method that value selects. Each
 * RunPoint awaits a chain of calls on one owner member, always including a cf call with Owner.dqx
 * and an a(0L) call, and several also throw 608 first when a name check finds an existing item.
 * Every await goes through Suspend or SuspendOnBool, which store a state number from 0 to 38 and
 * let MoveNext return. The next MoveNext reads that number back as resume and skips every block
 * already passed, while Complete and CompleteBool take each result and rethrow its failure.
 */
using System;
using System.Runtime.CompilerServices;

namespace CloudStorage
{
    internal sealed partial class FileDownloader : IConnectionSettings, IDownloadable, ICloudClient
    {
        private sealed partial class UploadStateMachine : IAsyncStateMachine
        {
            /// <summary>
            /// Called once to start and again after each pending await finishes; State carries the
            /// await number between calls, and the builder receives either the result or the first
            /// exception.
            /// </summary>
            void IAsyncStateMachine.MoveNext()
            {
                // State is read once here and passed down as resume, because Complete and
                // CompleteBool later overwrite State with -1.
                int resume = State;

                try
                {
                    // Numbers 0 to 38 are the await points used by the RunPoint methods, so any
                    // other value, including the starting -1, runs the setup once and continues
                    // with resume = -1.
                    if (resume < 0 || resume > 38)
                    {
                        resume = -1;
                        // stagingArea is created before validation so that it exists for every
                        // later stage, which reads it through GetText.
                        stagingArea = new TextBuffer2();

                        // Setup stops with error 604 when Owner.dqc.W() returns 0, before Owner.x
                        // or any await runs.
                        if (Owner.dqc.W() == 0)
                            throw new ApiException(604, "Please specify a remote file for upload.");
                        // Error 611 is raised only when Owner.dqa.uz() is 0 and Owner.dqx is null
                        // as well; either one being set lets setup continue.
                        if (Owner.dqa.uz() == 0 && Owner.dqx == null)
                            throw new ApiException(611, "Please specify a local file for upload.");

                        Owner.x(Owner.dqc.K(), Owner.dqd.K(), stagingArea);
                        // resumePoint is copied only on a fresh start, so later changes to
                        // Owner.dqf cannot move a paused upload into a different RunPoint.
                        resumePoint = Owner.dqf;
                    }

                    // A false return means an await is still pending and its continuation is
                    // already scheduled, so MoveNext must leave without touching State or the
                    // builder.
                    if (!RunStage(resume))
                        return;
                }
                catch (Exception ex)
                {
                    // State -2 marks the machine finished, which makes the builder's task fault
                    // with ex; clearing stagingArea drops the buffer.
                    State = -2;
                    stagingArea = null;
                    Builder.SetException(ex);

                    return;
                }
                // Reached only after a RunPoint returns true, meaning its last await completed
                // without throwing.
                State = -2;
                stagingArea = null;
                Builder.SetResult();
            }

            /// <summary>
            /// The machine is a class, so the instance passed to AwaitUnsafeOnCompleted is already
            /// the object the builder resumes and nothing needs to be stored here.
            /// </summary>
            void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine statemachine)
            {
            }

            // Returns true when the upload has finished, false while an await is pending.
            private bool RunStage(int resume)
            {
                // Keys on resumePoint rather than resume: resume only says how far the chosen
                // branch got, and each branch uses its own range of await numbers.
                switch (resumePoint)
                {
                    case 0:
                        return RunPoint0(resume);
                    case 1:
                        return RunPoint1(resume);
                    case 2:
                        return RunPoint2(resume);
                    case 3:
                        return RunPoint3(resume);
                    case 4:
                        return RunPoint4(resume);
                    case 6:
                        return RunPoint6(resume);
                    case 7:
                        return RunPoint7(resume);
                    case 8:
                        return RunPoint8(resume);
                    case 9:
                        return RunPoint9(resume);
                    case 10:
                        return RunPoint10(resume);
                    case 11:
                        return RunPoint11(resume);
                    case 12:
                        return RunPoint12(resume);
                    case 13:
                        return RunPoint13(resume);
                    case 14:
                        return RunPoint14(resume);
                    // Any value without a case, including 5 and negatives, returns true, so
                    // MoveNext sets the result without any transfer call.
                    default:
                        return true;
                }
            }

            // Each block below runs only while the machine has not yet passed the await that ends it.
            private bool RunPoint0(int resume)
            {
                // Setup that has no await of its own runs only on the fresh pass; a resumed call
                // would otherwise split the path and reset dqh a second time.
                if (resume < 0)
                {
                    remoteTempPath = new TextBuffer2();
                    remoteTempName = new TextBuffer2();
                    TransferBase.SplitPath(stagingArea.GetText(), remoteTempPath, remoteTempName, true);
                    Owner.XB(remoteTempPath);
                    Owner.dqh.a(0L);
                    Owner.dqh.e(remoteTempPath.GetText());
                }

                // The check is entered on a fresh pass when Owner.Q is false, or when resuming at
                // await 0, so that the completion of that await also happens inside the try below.
                if (resume == 0 || (resume < 0 && !Owner.Q))
                {
                    if (resume < 0)
                        nameTaken = false;

                    try
                    {
                        // On resume 0 this call is skipped and Complete takes the stored result;
                        // if it was already complete, control also falls straight to Complete.
                        if (resume < 0 && Suspend(Owner.dqh.pg(remoteTempName.GetText()).GetAwaiter(), 0))
                            return false;
                        // GetResult rethrows a failure of the pg call here, inside the try, so an
                        // ApiException lands in the catch and nameTaken stays false.
                        Complete();

                        nameTaken = true;
                    }
                    catch (ApiException eq)
                    {
                        // An ApiException from pg is kept in caughtError and the upload continues;
                        // any other exception type leaves the method and faults the task.
                        caughtError = eq;
                    }

                    // A pg call that finishes without an ApiException sets nameTaken, which ends
                    // the upload with 608.
                    if (nameTaken)
                        throw new ApiException(608, "Item with the same name already exists.");
                }

                // Resuming at 0 also reaches this line, because 0 < 1, so the cf call runs right
                // after the name check.
                if (resume < 1 && Suspend(Owner.dqh.cf(Owner.dqx).GetAwaiter(), 1))
                    return false;

                // Example: resuming at 1 skips the cf call above, takes its result here, then
                // starts pt and may pause at 2.
                if (resume < 2)
                {
                    Complete();
                    if (Suspend(Owner.dqh.pt(remoteTempName.GetText()).GetAwaiter(), 2))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint6(int resume)
            {
                // Starting fresh (resume -1) pauses here at 3 if cf is pending; the next MoveNext,
                // with resume 3, skips this line and completes cf inside the block below.
                if (resume < 3 && Suspend(Owner.dqi.cf(Owner.dqx).GetAwaiter(), 3))
                    return false;

                // The a(0L) reset happens only after cf has completed, never before it.
                if (resume < 4)
                {
                    Complete();
                    Owner.dqi.a(0L);
                    if (Suspend(Owner.dqi.U(stagingArea.GetText()).GetAwaiter(), 4))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint11(int resume)
            {
                // RunPoint11, RunPoint12, RunPoint9, RunPoint13 and RunPoint14 follow the same
                // two-await pattern as RunPoint6, each on its own member and with its own pair of
                // state numbers.
                if (resume < 5 && Suspend(Owner.dqj.cf(Owner.dqx).GetAwaiter(), 5))
                    return false;

                if (resume < 6)
                {
                    Complete();
                    Owner.dqj.a(0L);
                    if (Suspend(Owner.dqj.W(stagingArea.GetText()).GetAwaiter(), 6))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint12(int resume)
            {
                if (resume < 7 && Suspend(Owner.dqk.cf(Owner.dqx).GetAwaiter(), 7))
                    return false;

                if (resume < 8)
                {
                    Complete();
                    Owner.dqk.a(0L);
                    // This stage and RunPoint9, RunPoint13 and RunPoint14 also pass Owner.Q to the
                    // final call, while RunPoint6 and RunPoint11 pass only the staging text.
                    if (Suspend(Owner.dqk.a(stagingArea.GetText(), Owner.Q).GetAwaiter(), 8))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint1(int resume)
            {
                if (resume < 9)
                {
                    // These buffers and keepExisting are set only before await 9, so their values
                    // carry over as fields when the machine resumes later.
                    chunkSource = new TextBuffer2();
                    chunkTarget = new TextBuffer2();

                    keepExisting = false;

                    if (SuspendOnBool(Owner.dql.M(stagingArea.GetText()).GetAwaiter(), 9))
                        return false;
                }

                if (resume < 10)
                {
                    // Taken in the block for resume < 10, so resuming at 9 reads the stored M
                    // result here.
                    nameExists = CompleteBool();

                    if (nameExists)
                    {
                        if (!Owner.Q)
                            throw new ApiException(608, "Item with the same name already exists.");

                        // With Owner.t set, an existing item is kept and the U await is skipped;
                        // otherwise U is awaited with state 10.
                        if (Owner.t)
                            keepExisting = true;
                        else if (Suspend(Owner.dql.U(stagingArea.GetText()).GetAwaiter(), 10))
                            return false;
                    }
                }

                if (resume < 11)
                {
                    // Complete must run only when the U await at 10 was actually started, meaning
                    // the name existed and keepExisting is false; calling it with no stored
                    // awaiter would read an empty default.
                    if (nameExists && !keepExisting)
                        Complete();
                    if (Suspend(Owner.dql.cf(Owner.dqx).GetAwaiter(), 11))
                        return false;
                }

                if (resume < 12)
                {
                    Complete();
                    Owner.dql.a(0L);

                    // The choice made before await 10 decides the final call: x on the whole
                    // staging text (await 12), or f on the two parts SplitPath yields (await 13).
                    if (keepExisting)
                    {
                        if (Suspend(Owner.dql.x(stagingArea.GetText()).GetAwaiter(), 12))
                            return false;
                    }
                    else
                    {
                        // Both buffers are filled again on every pass through this line, which
                        // happens only once because resume < 12 is false after either await.
                        TransferBase.SplitPath(stagingArea.GetText(), chunkSource, chunkTarget, false);
                        if (Suspend(Owner.dql.f(chunkSource.GetText(), chunkTarget.GetText()).GetAwaiter(), 13))
                            return false;
                    }
                }

                Complete();
                return true;
            }

            private bool RunPoint8(int resume)
            {
                if (resume < 0)
                {
                    // Same setup as RunPoint0 but on dqm and its own buffers; its name check uses
                    // await 14 and its later awaits 15 and 16.
                    fileStage = new TextBuffer2();
                    fileStageName = new TextBuffer2();
                    TransferBase.SplitPath(stagingArea.GetText(), fileStage, fileStageName, true);
                    Owner.XB(fileStage);
                    Owner.dqm.a(0L);
                    Owner.dqm.e(fileStage.GetText());
                }

                // Example: resume 14 re-enters the check so Complete runs inside the try; resume
                // 15 or 16 skips it because neither is 14 nor negative.
                if (resume == 14 || (resume < 0 && !Owner.Q))
                {
                    if (resume < 0)
                        tempNameTaken = false;

                    try
                    {
                        if (resume < 0 && Suspend(Owner.dqm.pg(fileStageName.GetText()).GetAwaiter(), 14))
                            return false;
                        Complete();

                        tempNameTaken = true;
                    }
                    catch (ApiException kc)
                    {
                        // The caught ApiException is kept in tempError and does not stop the
                        // upload.
                        tempError = kc;
                    }

                    if (tempNameTaken)
                        throw new ApiException(608, "Item with the same name already exists.");
                }

                if (resume < 15 && Suspend(Owner.dqm.cf(Owner.dqx).GetAwaiter(), 15))
                    return false;

                if (resume < 16)
                {
                    Complete();
                    if (Suspend(Owner.dqm.pt(fileStageName.GetText()).GetAwaiter(), 16))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint2(int resume)
            {
                if (resume < 17)
                {
                    // The existence check runs only when Owner.Q is false; with Owner.Q true,
                    // freshCheck stays false and the T await is never started.
                    isFresh = !Owner.Q;
                    freshCheck = isFresh;

                    // Because && short-circuits, T is called only when freshCheck is true, so no
                    // awaiter is stored otherwise.
                    if (freshCheck && SuspendOnBool(Owner.dqn.T(stagingArea.GetText()).GetAwaiter(), 17))
                        return false;
                }

                if (resume < 18)
                {
                    if (freshCheck)
                    {
                        // freshCheck is still true on resume 17, so the stored T result is taken
                        // here; it then decides whether 608 is thrown.
                        existsResult = CompleteBool();
                        freshCheck = existsResult;
                    }

                    // Example: Owner.Q false and T returns true ends with 608; T returning false,
                    // or Owner.Q true, goes on to the cf await at 18.
                    if (freshCheck)
                        throw new ApiException(608, "Item with the same name already exists.");

                    if (Suspend(Owner.dqn.cf(Owner.dqx).GetAwaiter(), 18))
                        return false;
                }

                if (resume < 19)
                {
                    Complete();
                    Owner.dqn.a(0L);
                    if (Suspend(Owner.dqn.I(stagingArea.GetText()).GetAwaiter(), 19))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint3(int resume)
            {
                if (resume < 20)
                {
                    altSource = new TextBuffer2();
                    altTarget = new TextBuffer2();
                    // H is awaited regardless of Owner.Q; Owner.Q is consulted only after the
                    // result shows the item exists.
                    if (SuspendOnBool(Owner.dqo.H(stagingArea.GetText()).GetAwaiter(), 20))
                        return false;
                }

                if (resume < 21)
                {
                    altExists = CompleteBool();

                    if (altExists)
                    {
                        if (!Owner.Q)
                            throw new ApiException(608, "Item with the same name already exists.");

                        // When the item exists and Owner.Q is true, g is awaited at 21 before the
                        // cf call.
                        if (Suspend(Owner.dqo.g(stagingArea.GetText()).GetAwaiter(), 21))
                            return false;
                    }
                }

                if (resume < 22)
                {
                    // Completes the g await only when it was started, that is, when altExists is
                    // true.
                    if (altExists)
                        Complete();
                    if (Suspend(Owner.dqo.cf(Owner.dqx).GetAwaiter(), 22))
                        return false;
                }

                if (resume < 23)
                {
                    Complete();
                    Owner.dqo.a(0L);
                    // SplitPath with false fills altSource and altTarget, which become the two
                    // arguments of x.
                    TransferBase.SplitPath(stagingArea.GetText(), altSource, altTarget, false);
                    if (Suspend(Owner.dqo.x(altSource.GetText(), altTarget.GetText()).GetAwaiter(), 23))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint9(int resume)
            {
                if (resume < 24 && Suspend(Owner.dqp.cf(Owner.dqx).GetAwaiter(), 24))
                    return false;

                if (resume < 25)
                {
                    Complete();
                    Owner.dqp.a(0L);
                    if (Suspend(Owner.dqp.Q(stagingArea.GetText(), Owner.Q).GetAwaiter(), 25))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint10(int resume)
            {
                if (resume < 26)
                {
                    // Same pattern as RunPoint2, on dqq with awaits 26 to 28 and g as the
                    // existence check.
                    notFresh = !Owner.Q;
                    notFreshCheck = notFresh;

                    if (notFreshCheck && SuspendOnBool(Owner.dqq.g(stagingArea.GetText()).GetAwaiter(), 26))
                        return false;
                }

                if (resume < 27)
                {
                    if (notFreshCheck)
                    {
                        // On resume 26 the stored g result replaces notFreshCheck and decides
                        // whether 608 is thrown.
                        notFreshResult = CompleteBool();
                        notFreshCheck = notFreshResult;
                    }

                    if (notFreshCheck)
                        throw new ApiException(608, "Item with the same name already exists.");

                    if (Suspend(Owner.dqq.cf(Owner.dqx).GetAwaiter(), 27))
                        return false;
                }

                if (resume < 28)
                {
                    Complete();
                    Owner.dqq.a(0L);
                    if (Suspend(Owner.dqq.S(stagingArea.GetText()).GetAwaiter(), 28))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint13(int resume)
            {
                if (resume < 29 && Suspend(Owner.dqr.cf(Owner.dqx).GetAwaiter(), 29))
                    return false;

                if (resume < 30)
                {
                    Complete();
                    Owner.dqr.a(0L);
                    if (Suspend(Owner.dqr.v(stagingArea.GetText(), Owner.Q).GetAwaiter(), 30))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint14(int resume)
            {
                if (resume < 31 && Suspend(Owner.R.cf(Owner.dqx).GetAwaiter(), 31))
                    return false;

                if (resume < 32)
                {
                    Complete();
                    Owner.R.a(0L);
                    if (Suspend(Owner.R.Q(stagingArea.GetText(), Owner.Q).GetAwaiter(), 32))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint4(int resume)
            {
                if (resume < 33)
                {
                    mirrorSource = new TextBuffer2();
                    mirrorTarget = new TextBuffer2();

                    // mirrorExists first holds !Owner.Q only as the flag for running the M check,
                    // and is then overwritten with M's result.
                    mirrorFresh = !Owner.Q;
                    mirrorExists = mirrorFresh;

                    if (mirrorExists && SuspendOnBool(Owner.dqs.M(stagingArea.GetText()).GetAwaiter(), 33))
                        return false;
                }

                if (resume < 34)
                {
                    if (mirrorExists)
                    {
                        // With Owner.Q true, M is never called and mirrorExists stays false, so no
                        // 608 can be raised here.
                        mirrorResult = CompleteBool();
                        mirrorExists = mirrorResult;
                    }

                    if (mirrorExists)
                        throw new ApiException(608, "Item with the same name already exists.");

                    if (Suspend(Owner.dqs.cf(Owner.dqx).GetAwaiter(), 34))
                        return false;
                }

                if (resume < 35)
                {
                    Complete();
                    Owner.dqs.a(0L);
                    // The split happens after the cf await, at await 35, as in RunPoint3.
                    TransferBase.SplitPath(stagingArea.GetText(), mirrorSource, mirrorTarget, false);
                    if (Suspend(Owner.dqs.C(mirrorSource.GetText(), mirrorTarget.GetText()).GetAwaiter(), 35))
                        return false;
                }

                Complete();
                return true;
            }

            private bool RunPoint7(int resume)
            {
                // Same layout as RunPoint0 on dqt, using awaits 36 to 38; backupTarget supplies
                // the name for the pg and pt calls.
                if (resume < 0)
                {
                    backupSource = new TextBuffer2();
                    backupTarget = new TextBuffer2();
                    TransferBase.SplitPath(stagingArea.GetText(), backupSource, backupTarget, true);
                    Owner.XB(backupSource);
                    Owner.dqt.a(0L);
                    Owner.dqt.e(backupSource.GetText());
                }

                // Only resume 36, or a fresh pass with Owner.Q false, re-enters the try so that
                // the pg result is taken where an ApiException can be caught.
                if (resume == 36 || (resume < 0 && !Owner.Q))
                {
                    if (resume < 0)
                        backupExists = false;

                    try
                    {
                        if (resume < 0 && Suspend(Owner.dqt.pg(backupTarget.GetText()).GetAwaiter(), 36))
                            return false;
                        Complete();

                        backupExists = true;
                    }
                    catch (ApiException ti)
                    {
                        // The caught ApiException is kept in backupError and the upload goes on to
                        // the cf await.
                        backupError = ti;
                    }

                    if (backupExists)
                        throw new ApiException(608, "Item with the same name already exists.");
                }

                // Resuming at 36 also passes this test (36 < 37), so the cf call follows directly
                // after the name check.
                if (resume < 37 && Suspend(Owner.dqt.cf(Owner.dqx).GetAwaiter(), 37))
                    return false;

                if (resume < 38)
                {
                    Complete();
                    if (Suspend(Owner.dqt.pt(backupTarget.GetText()).GetAwaiter(), 38))
                        return false;
                }

                Complete();
                return true;
            }

            // Stores the awaiter; when it has not completed yet, schedules the continuation and returns true.
            private bool Suspend(TaskAwaiter awaiter, int state)
            {
                // The awaiter is stored even when it has already completed, because Complete reads
                // it from this field on the synchronous path too.
                pendingAwaiter = awaiter;
                // A completed awaiter lets the caller carry on in the same MoveNext call without
                // scheduling anything.
                if (awaiter.IsCompleted)
                    return false;

                // State is set before scheduling, since the continuation may run MoveNext at once
                // on another thread and must see the right await number.
                State = state;
                // AwaitUnsafeOnCompleted takes the machine by ref, so a local copy of this is
                // passed.
                UploadStateMachine machine = this;
                Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
                return true;
            }

            private void Complete()
            {
                // The field is cleared before GetResult so that a thrown exception leaves no
                // awaiter behind.
                TaskAwaiter awaiter = pendingAwaiter;
                pendingAwaiter = default(TaskAwaiter);
                // State -1 marks the machine as running again, so the earlier await number is no
                // longer taken as a pause point.
                State = -1;
                // GetResult rethrows a failure of the awaited task here, which sends it to the
                // nearest catch or to MoveNext's handler.
                awaiter.GetResult();
            }

            private bool SuspendOnBool(TaskAwaiter<bool> awaiter, int state)
            {
                // Same contract as Suspend, but for awaits that yield a bool and use the separate
                // pendingBoolAwaiter field.
                pendingBoolAwaiter = awaiter;
                if (awaiter.IsCompleted)
                    return false;

                State = state;
                UploadStateMachine machine = this;
                Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
                return true;
            }

            private bool CompleteBool()
            {
                // Must follow a SuspendOnBool call; otherwise the field holds a default awaiter.
                TaskAwaiter<bool> awaiter = pendingBoolAwaiter;
                pendingBoolAwaiter = default(TaskAwaiter<bool>);
                State = -1;
                // The returned bool is what the existence checks in RunPoint1 to RunPoint4 and
                // RunPoint10 test.
                return awaiter.GetResult();
            }
        }
    }
}
