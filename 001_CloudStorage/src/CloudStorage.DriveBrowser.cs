/*
 * Implements DriveBrowser's asynchronous operations as nested IAsyncStateMachine classes, each
 * holding its owner DriveBrowser, an AsyncTaskMethodBuilder and a saved TaskAwaiter. A MoveNext
 * call runs until an awaited task is not yet complete, stores that awaiter and a resume State,
 * registers itself through AwaitUnsafeOnCompleted and returns; the next call jumps straight to
 * that state. The operations read an item and download its content, list drives page by page
 * through a next link, poll a copy status, resume an upload session, send a caller-built request
 * and resolve an item by id or path. The machines share no state with each other except through
 * owner's fields, such as completeUrl, decodeQuery and the next-link text, so the order in which
 * those are set before a send matters. A thrown exception sets State to -2 and faults the
 * builder's task.
 */
using System;

namespace CloudStorage
{
    internal partial class DriveBrowser : ClientBase, IRemoteItem, ICertificateHolder, ICloudClient
    { 

		/// <summary>
		/// Runs the download of the selected item in two awaited steps: a lookup into a fresh
		/// ItemSink, then DownloadContentAsync. State 0 resumes after the lookup and state 1 after DownloadContentAsync. -1 means
		/// running and -2 means done.
		/// </summary>
		private sealed class DownloadItemStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			/// <summary>
			/// In MoveNext, any value other than 0 and 1 runs from the start, so a machine that has
			/// not yet suspended begins with II and the lookup.
			/// </summary>
			public int State;
			/// <summary>
			/// Produces the Task the caller awaits. In each machine, SetResult or SetException ends
			/// a run, and only after State has been set to -2.
			/// </summary>
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			/// <summary>
			/// Every step reads and writes through this instance, so it must be set before the
			/// first MoveNext.
			/// </summary>
			public DriveBrowser owner;
			/// <summary>
			/// Keeps the ItemSink across the lookup's await, so that the type check and Size()
			/// after a resume see what the lookup filled in. It is set to null on both the success
			/// and the failure exit.
			/// </summary>
			private ItemSink item;
			/// <summary>
			/// Holds the pending awaiter only while suspended. A resume copies it into the local
			/// and resets the field to default.
			/// </summary>
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				// num takes State at entry, so the branch choice uses the resume point even though
				// State is set to -1 as soon as a resume starts.
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					DriveBrowser.DownloadItemStateMachine stateMachine;
					if (num == 1)
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					else
					{
						if (num == 0)
						{
							awaiter = this.awaiter;
							this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (num = -1);
						}
						else
						{
							// II runs before the ItemSink is created, and jf(), jR() and
							// itemName's text are read in that order on the next line, so only
							// their values at this moment feed the lookup.
							this.owner.II();
							this.item = new ItemSink();
							awaiter = this.owner.ReadItemMetadataAsync(this.owner.jf(), this.owner.jR(), this.owner.itemName.GetText(), this.item).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 0);
								this.awaiter = awaiter;
								stateMachine = this;
								// AwaitUnsafeOnCompleted makes MoveNext run again when the lookup
								// finishes. Returning here leaves State at 0, so that call takes
								// the resume branch above instead of repeating the lookup.
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.DownloadItemStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
						// GetResult rethrows a failed lookup. The exception reaches the catch
						// below, so the type check and the download never run.
						awaiter.GetResult();
						// Any nonzero ItemType() stops the download with error 607 before any transfer
						// starts. Only items reporting zero reach DownloadContentAsync.
						if (this.item.ItemType() != 0)
						{
							throw new ApiException(607, "The currently selected resource is a folder and cannot be downloaded.");
						}
						// Size() from the looked-up item is handed to DownloadContentAsync. The item must already be
						// resolved by X here, or the value would be empty.
						awaiter = this.owner.DownloadContentAsync(this.item.Size()).GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 1);
							this.awaiter = awaiter;
							stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.DownloadItemStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					// The resumed path and the synchronous path meet here. GetResult either
					// returns or rethrows the download's failure into the catch.
					awaiter.GetResult();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.item = null;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.item = null;
				this.Builder.SetResult();
			}
			/// <summary>
			/// Does nothing. The builder keeps driving this same instance, whose fields already
			/// carry the state across awaits.
			/// </summary>
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Sets "latest" through SetDeltaNextLink before ju runs. The order matters because ju reads what SetDeltaNextLink has
		/// just set.
		/// </summary>
		private sealed class SelectLatestStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						this.owner.SetDeltaNextLink("latest");
						// Only ju is awaited. An exception from SetDeltaNextLink or from ju's
						// synchronous part still lands in the catch and faults the returned task.
						awaiter = this.owner.ju().GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.SelectLatestStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.SelectLatestStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					// Reached both after a resume from state 0 and when ju finished at once. Any
					// failure of ju is rethrown here.
					awaiter.GetResult();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Lists resources in two awaited steps. First a request whose URL ct writes into a fresh
		/// buffer, then a parse of "/json" into SessionInfo, and only after both does it raise
		/// the result through u.
		/// </summary>
		private sealed class ListResourcesStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			/// <summary>
			/// A fresh buffer for each run. ct writes into it before its text is sent, and it is
			/// set to null on both exits.
			/// </summary>
			private TextBuffer2 request;
			/// <summary>
			/// Filled by R from the "/json" response. Its six values are read only after both
			/// awaits have succeeded.
			/// </summary>
			private SessionInfo options;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					DriveBrowser.ListResourcesStateMachine stateMachine;
					if (num == 1)
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					else
					{
						if (num == 0)
						{
							awaiter = this.awaiter;
							this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (num = -1);
						}
						else
						{
							this.request = new TextBuffer2();
							this.options = new SessionInfo();
							this.owner.ct(this.request);
							// The text is taken from request after ct has returned, so anything ct
							// wrote is part of the command.
							awaiter = this.owner.SendCommandAsync(this.request.GetText(), 1, "").GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 0);
								this.awaiter = awaiter;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ListResourcesStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
						awaiter.GetResult();
						// The parse starts only after the send has completed, because R reads the
						// response that the send produced.
						awaiter = this.owner.R("/json", this.options).GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 1);
							this.awaiter = awaiter;
							stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ListResourcesStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					awaiter.GetResult();
					// dO, Gf and u run in this order and only after both awaits succeed. If either
					// the send or the parse fails, none of them runs.
					this.owner.dO();
					this.owner.Gf(this.options);
					this.owner.u(this.options.W(), this.options.x(), this.options.D(), this.options.n(), this.options.I(), this.options.b());
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.request = null;
					this.options = null;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.request = null;
				this.options = null;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Performs the same lookup as the download machine: II, a fresh ItemSink, then
		/// ReadItemMetadataAsync with jf(), jR() and itemName. It then reports the item instead of
		/// downloading it. There is no ItemType() check, so any item type is passed on.
		/// </summary>
		private sealed class FireResourceListStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			private ItemSink item;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						this.owner.II();
						this.item = new ItemSink();
						awaiter = this.owner.ReadItemMetadataAsync(this.owner.jf(), this.owner.jR(), this.owner.itemName.GetText(), this.item).GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.FireResourceListStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.FireResourceListStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					awaiter.GetResult();
					// ds and Gm(item) run before FireResourceList, and only when the lookup did
					// not throw.
					this.owner.ds();
					this.owner.Gm(this.item);
					// FireResourceList receives the item's ten values in this fixed order: id,
					// name, path, description, type, created, modified, size, ETag and deleted.
					this.owner.FireResourceList(this.item.Id(), this.item.Name(), this.item.Path(), this.item.Description(), this.item.ItemType(), this.item.Created(), this.item.Modified(), this.item.Size(), this.item.ETag(), this.item.Deleted());
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.item = null;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.item = null;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Awaits a(0, "") once and then completes. A failure inside a reaches the catch and faults
		/// the returned task.
		/// </summary>
		private sealed class RefreshStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						awaiter = this.owner.a(0, "").GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.RefreshStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.RefreshStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					awaiter.GetResult();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		private sealed class ListDrivesStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			/// <summary>
			/// Receives either the stored continuation link or a path built from the scope, and is
			/// set to null on both exits.
			/// </summary>
			private TextBuffer2 urlBuilder;
			/// <summary>
			/// A copy of owner.drivesScope taken at the start, so the switch sees one fixed value.
			/// For example, 1 with groupId "g1" builds "/groups/g1/drives", 2 with an empty siteId
			/// builds "/sites/root/drives", and 0 with an empty userId builds "/me/drives".
			/// </summary>
			private int driveScope;
			private bool hasNextLink;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			/// <summary>
			/// A separate awaiter is needed because TrySelectAsync returns Task&lt;bool&gt;. States
			/// 0 and 1 use awaiter, and state 2 uses this field.
			/// </summary>
			private System.Runtime.CompilerServices.TaskAwaiter<bool> boolAwaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter<bool> awaiter2;
					DriveBrowser.ListDrivesStateMachine stateMachine;
					if (num == 2)
					{
						awaiter2 = this.boolAwaiter;
						this.boolAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter<bool>);
						this.State = (num = -1);
					}
					else
					{
						System.Runtime.CompilerServices.TaskAwaiter awaiter;
						if (num == 1)
						{
							awaiter = this.awaiter;
							this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (num = -1);
						}
						else
						{
							if (num == 0)
							{
								awaiter = this.awaiter;
								this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
								this.State = (num = -1);
							}
							else
							{
								this.urlBuilder = new TextBuffer2();
								// A non-empty drivesNextLink holds a full link to continue from. It is used
								// verbatim and both completeUrl and skipQuery are set. The scope switch and the
								// $top option are skipped, because that link already carries its
								// own query.
								if (this.owner.drivesNextLink.Length() > 0)
								{
									// Only this path sets completeUrl and skipQuery to true. The
									// scope path leaves both as they already were.
									this.owner.completeUrl = (this.owner.skipQuery = true);
									this.urlBuilder.Set(this.owner.drivesNextLink.GetText());
								}
								else
								{
									this.driveScope = this.owner.drivesScope;
									switch (this.driveScope)
									{
									case 1:
										if (this.owner.groupId.Length() > 0)
										{
											this.urlBuilder.Set("/groups/");
											// The group id is appended through AppendUrlEncoded
											// between the fixed "/groups/" and "/drives" parts.
											this.urlBuilder.AppendUrlEncoded(this.owner.groupId.GetText());
											this.urlBuilder.Append("/drives");
										}
										else
										{
											this.urlBuilder.Set("/drives");
										}
										break;
									case 2:
										if (this.owner.siteId.Length() > 0)
										{
											this.urlBuilder.Set("/sites/");
											this.urlBuilder.AppendUrlEncoded(this.owner.siteId.GetText());
											this.urlBuilder.Append("/drives");
										}
										else
										{
											this.urlBuilder.Set("/sites/root/drives");
										}
										break;
									// Any scope other than 1 or 2, including 0 and negative
									// values, takes the user branch.
									default:
										if (this.owner.userId.Length() > 0)
										{
											// The user id goes into the path through Format's %s.
											// For example, userId "abc" gives "/users/abc/drives".
											this.urlBuilder.Format("/users/%s/drives", new object[]
											{
												this.owner.userId.GetText()
											});
										}
										else
										{
											this.urlBuilder.Set("/me/drives");
										}
										break;
									}
									// $top is added only for a positive maxResults. Zero or a negative
									// value leaves the page size to the service.
									if (this.owner.maxResults > 0)
									{
										this.owner.AddHeaderInt("$top", this.owner.maxResults);
									}
								}
								// Both paths send the same way. Only the URL text, plus the $top
								// header on the scope path, differs.
								awaiter = this.owner.SendCommandAsync(this.urlBuilder.GetText(), 1, "").GetAwaiter();
								if (!awaiter.IsCompleted)
								{
									this.State = (num = 0);
									this.awaiter = awaiter;
									stateMachine = this;
									this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ListDrivesStateMachine>(ref awaiter, ref stateMachine);
									return;
								}
							}
							awaiter.GetResult();
							// dO runs unless accumulateResults is set and a continuation link was used. So a
							// follow-up page with accumulateResults set keeps what earlier pages produced, and
							// any first page starts fresh.
							if (!this.owner.accumulateResults || this.owner.drivesNextLink.Length() == 0)
							{
								this.owner.dO();
							}
							// jS is awaited only after the dO decision, so when dO runs it runs
							// before jS.
							awaiter = this.owner.jS().GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 1);
								this.awaiter = awaiter;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ListDrivesStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
						awaiter.GetResult();
						// The next link is checked only after jS has completed. A true result
						// means GetResponseText holds the link.
						awaiter2 = this.owner.TrySelectAsync("/json/@odata.nextLink").GetAwaiter();
						if (!awaiter2.IsCompleted)
						{
							this.State = (num = 2);
							this.boolAwaiter = awaiter2;
							stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<bool>, DriveBrowser.ListDrivesStateMachine>(ref awaiter2, ref stateMachine);
							return;
						}
					}
					this.hasNextLink = awaiter2.GetResult();
					// drivesNextLink is still the link used for this request until this line
					// replaces it. Example: the first call stores a returned next link, the second
					// call sends that link verbatim, and a last page without "@odata.nextLink"
					// stores "", so the following call builds a URL from the scope again.
					this.owner.SetDrivesNextLink(this.hasNextLink ? owner.GetResponseText() : "");
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.urlBuilder = null;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.urlBuilder = null;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Mode 3 is requested when listSharedItems is set and mode 1 otherwise. Both go through the same a()
		/// call as Refresh (mode 0) and ExecuteRequest (mode 2).
		/// </summary>
		private sealed class RequestMetadataStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						// The mode is chosen when the call starts. Changing listSharedItems later
						// does not affect a request already under way.
						awaiter = this.owner.a(this.owner.listSharedItems ? 3 : 1, "").GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.RequestMetadataStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.RequestMetadataStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					awaiter.GetResult();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Needs a non-empty parentId, then awaits MoveOrCopyAsync(parentId, "", false) once.
		/// </summary>
		private sealed class ValidateParentStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public string parentId;
			public DriveBrowser owner;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						// II runs before the parentId check, so it runs even when the check
						// rejects the call.
						this.owner.II();
						this.owner.ThrowIfEmpty(this.parentId, "ParentId must be specified when calling this method.", true);
						awaiter = this.owner.MoveOrCopyAsync(this.parentId, "", false).GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.ValidateParentStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ValidateParentStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					awaiter.GetResult();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Polls the copy-status URL and normalises three outputs: O (percent text), k (status) and
		/// copiedResourceId (resource id). States 1 to 4 resume after each of the four JSON lookups.
		/// </summary>
		private sealed class MonitorCopyStatusStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			/// <summary>
			/// True when "/json/percentageComplete" was read into copyPercentDone.
			/// </summary>
			private bool percentageCompleteReached;
			private bool notComplete;
			/// <summary>
			/// Starts as the inverse of percentageCompleteReached. It stays true only when neither
			/// percent key was read, and as a field it survives the state-2 await.
			/// </summary>
			private bool needsPercentFallback;
			private bool percentFallbackComplete;
			/// <summary>
			/// The result of reading "/json/status". When false, copyStatus is cleared.
			/// </summary>
			private bool statusCompleted;
			/// <summary>
			/// The result of reading "/json/resourceId". When false, copiedResourceId is cleared.
			/// </summary>
			private bool hasResourceId;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			private System.Runtime.CompilerServices.TaskAwaiter<bool> boolAwaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					// Starts as default because the state-0 path assigns the first bool awaiter
					// only after the send.
					System.Runtime.CompilerServices.TaskAwaiter<bool> awaiter2 = default(System.Runtime.CompilerServices.TaskAwaiter<bool>);
					DriveBrowser.MonitorCopyStatusStateMachine stateMachine;
					if (num == 4)
					{
						awaiter2 = this.boolAwaiter;
						this.boolAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter<bool>);
						this.State = (num = -1);
					}
					else
					{
						if (num == 3)
						{
							awaiter2 = this.boolAwaiter;
							this.boolAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter<bool>);
							this.State = (num = -1);
						}
						else
						{
							if (num == 2)
							{
								awaiter2 = this.boolAwaiter;
								this.boolAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter<bool>);
								this.State = (num = -1);
							}
							else
							{
								if (num == 1)
								{
									awaiter2 = this.boolAwaiter;
									this.boolAwaiter = default(System.Runtime.CompilerServices.TaskAwaiter<bool>);
									this.State = (num = -1);
								}
								else
								{
									System.Runtime.CompilerServices.TaskAwaiter awaiter;
									if (num == 0)
									{
										awaiter = this.awaiter;
										this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
										this.State = (num = -1);
									}
									else
									{
										// jy checks that j is set before the flags are raised. A
										// missing URL fails with this message and leaves decodeQuery, completeUrl
										// and preAuthenticatedUrl as they were.
										this.owner.CheckNotEmpty(this.owner.copyStatusUrl.GetText(), "CopyStatusURL must be set before calling this method.");
										bool flag;
										this.owner.decodeQuery = (flag = true);
										this.owner.completeUrl = flag;
										this.owner.preAuthenticatedUrl = flag;
										// The URL is read again here after the check, so its value
										// at this point is the one sent.
										awaiter = this.owner.SendCommandAsync(this.owner.copyStatusUrl.GetText(), 1, "").GetAwaiter();
										if (!awaiter.IsCompleted)
										{
											this.State = (num = 0);
											this.awaiter = awaiter;
											stateMachine = this;
											this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.MonitorCopyStatusStateMachine>(ref awaiter, ref stateMachine);
											return;
										}
									}
									awaiter.GetResult();
									// The first key tried is "percentageComplete".
									// "percentComplete" is tried only if this read returns false,
									// and both write into copyPercentDone.
									awaiter2 = this.owner.TryReadValueAsync("/json/percentageComplete", this.owner.copyPercentDone).GetAwaiter();
									if (!awaiter2.IsCompleted)
									{
										this.State = (num = 1);
										this.boolAwaiter = awaiter2;
										stateMachine = this;
										this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<bool>, DriveBrowser.MonitorCopyStatusStateMachine>(ref awaiter2, ref stateMachine);
										return;
									}
								}
								this.percentageCompleteReached = awaiter2.GetResult();
								this.needsPercentFallback = (this.notComplete = !this.percentageCompleteReached);
								if (this.needsPercentFallback)
								{
									awaiter2 = this.owner.TryReadValueAsync("/json/percentComplete", this.owner.copyPercentDone).GetAwaiter();
									if (!awaiter2.IsCompleted)
									{
										this.State = (num = 2);
										this.boolAwaiter = awaiter2;
										stateMachine = this;
										this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<bool>, DriveBrowser.MonitorCopyStatusStateMachine>(ref awaiter2, ref stateMachine);
										return;
									}
								}
							}
							// On a resume from state 2 this field is still true, so the fallback's
							// result is read. When the first key succeeded, it is false and this
							// is skipped.
							if (this.needsPercentFallback)
							{
								this.percentFallbackComplete = awaiter2.GetResult();
								this.needsPercentFallback = !this.percentFallbackComplete;
							}
							if (this.needsPercentFallback)
							{
								// Reached only when neither percent key was found. copyPercentDone
								// then holds "0.0", whatever an earlier poll left in it.
								this.owner.copyPercentDone.Set("0.0");
							}
							awaiter2 = this.owner.TryReadValueAsync("/json/status", this.owner.copyStatus).GetAwaiter();
							if (!awaiter2.IsCompleted)
							{
								this.State = (num = 3);
								this.boolAwaiter = awaiter2;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<bool>, DriveBrowser.MonitorCopyStatusStateMachine>(ref awaiter2, ref stateMachine);
								return;
							}
						}
						this.statusCompleted = awaiter2.GetResult();
						if (!this.statusCompleted)
						{
							// A false result clears copyStatus, so a response without a status
							// leaves it empty.
							this.owner.copyStatus.Clear();
						}
						awaiter2 = this.owner.TryReadValueAsync("/json/resourceId", this.owner.copiedResourceId).GetAwaiter();
						if (!awaiter2.IsCompleted)
						{
							this.State = (num = 4);
							this.boolAwaiter = awaiter2;
							stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<bool>, DriveBrowser.MonitorCopyStatusStateMachine>(ref awaiter2, ref stateMachine);
							return;
						}
					}
					this.hasResourceId = awaiter2.GetResult();
					if (!this.hasResourceId)
					{
						this.owner.copiedResourceId.Clear();
					}
					// A non-empty resource id overrides any status read above. For example, status
					// "inProgress" with resourceId "r1" becomes "completed", and the percent then
					// becomes "100.0".
					if (this.owner.copiedResourceId.Length() > 0)
					{
						this.owner.copyStatus.Set("completed");
					}
					// The comparison ignores case, so a response status of "Completed" also forces
					// the percent to "100.0", even without a resource id.
					if (this.owner.copyStatus.EqualsIgnoreCase("completed"))
					{
						this.owner.copyPercentDone.Set("100.0");
					}
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Resumes an upload session by requesting the URL in uploadSessionUrl. jy rejects an empty uploadSessionUrl first,
		/// and the three flags are raised before the request, as in the copy-status poll.
		/// </summary>
		private sealed class ResumeSessionStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						// The check runs before the flags are raised, so an empty uploadSessionUrl
						// leaves decodeQuery, completeUrl and preAuthenticatedUrl unchanged.
						this.owner.CheckNotEmpty(this.owner.uploadSessionUrl.GetText(), "ResumeURL must be set before calling this method.");
						bool flag;
						this.owner.decodeQuery = (flag = true);
						this.owner.completeUrl = flag;
						this.owner.preAuthenticatedUrl = flag;
						awaiter = this.owner.SendCommandAsync(this.owner.uploadSessionUrl.GetText(), 1, "").GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.ResumeSessionStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ResumeSessionStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					awaiter.GetResult();
					// Ix runs only after the session request has completed without throwing.
					this.owner.Ix();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		/// <summary>
		/// Awaits a(2, path) once, passing the caller's path through unchanged.
		/// </summary>
		private sealed class ExecuteRequestStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public string path;
			public DriveBrowser owner;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (num != 0)
					{
						awaiter = this.owner.a(2, this.path).GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							this.State = (num = 0);
							this.awaiter = awaiter;
							DriveBrowser.ExecuteRequestStateMachine stateMachine = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ExecuteRequestStateMachine>(ref awaiter, ref stateMachine);
							return;
						}
					}
					else
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					awaiter.GetResult();
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}

		/// <summary>
		/// Sends a caller-built request. It checks the method and the path, builds the URL, sends
		/// it through p, then handles the response through a(chunk) and, when S() reports one, a
		/// follow-up read into a fresh buffer.
		/// </summary>
		private sealed class SendRequestStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			/// <summary>
			/// Passed to x to obtain the method number that is checked below.
			/// </summary>
			public string resourcePath;
			/// <summary>
			/// Either a full URL that starts with baseUrl, or a path relative to it.
			/// </summary>
			public string requestPath;
			/// <summary>
			/// The body handed to SendRequestAsync2 together with the URL and the method number.
			/// </summary>
			public string content;
			public DriveBrowser owner;
			private int httpMethod;
			private TextBuffer2 urlBuilder;
			private TextBuffer2 queryBuilder;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					DriveBrowser.SendRequestStateMachine stateMachine;
					// A local that is set to true again on every MoveNext call. A resume from
					// state 2 therefore skips the IsResponseTrue test and goes straight to the
					// follow-up's GetResult.
					bool hasQuery = true;
					if (num == 2)
					{
						awaiter = this.awaiter;
						this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (num = -1);
					}
					else
					{
						if (num == 1)
						{
							awaiter = this.awaiter;
							this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (num = -1);
						}
						else
						{
							if (num == 0)
							{
								awaiter = this.awaiter;
								this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
								this.State = (num = -1);
							}
							else
							{
								this.httpMethod = this.owner.x(this.resourcePath, 1);
								// Only 1, 2, 3, 5, 6 and 7 are accepted. For example, 4 or 0 from
								// x throws 202 before any buffer is built or anything is sent.
								if (this.httpMethod != 1 && this.httpMethod != 3 && this.httpMethod != 2 && this.httpMethod != 5 && this.httpMethod != 7 && this.httpMethod != 6)
								{
									throw new ApiException(202, "HttpMethod must be GET, HEAD, POST, PUT, PATCH, or DELETE.");
								}
								// Checked before requestPath[0] is read below, so an empty path
								// throws 202 here and never indexes past the end.
								if (owner.GetLength(this.requestPath) == 0)
								{
									throw new ApiException(202, "RequestPath must not be empty.");
								}
								this.urlBuilder = new TextBuffer2();
								// A path that starts with the baseUrl prefix is taken as a full URL.
								// It is used unchanged and sets completeUrl and decodeQuery. The length test comes
								// first, so the prefix comparison never runs on a shorter string.
								if (owner.GetLength(this.requestPath) >= this.owner.baseUrl.Length() && owner.W(this.owner.baseUrl.GetText(), this.requestPath, this.owner.baseUrl.Length()) == 0)
								{
									this.urlBuilder.Set(this.requestPath);
									this.owner.completeUrl = (this.owner.decodeQuery = true);
								}
								else
								{
									// A relative path gets a leading slash when it has none. For
									// example, "me/drive" becomes "/me/drive", while "/me/drive"
									// is kept as it is.
									if (this.requestPath[0] != '/')
									{
										this.urlBuilder.Append('/');
									}
									this.urlBuilder.Append(this.requestPath);
								}
								// BeginTransferCore runs before the send, and is called even when
								// the URL was taken from a full link.
								this.owner.BeginTransferCore(false, -1L, false);
								awaiter = this.owner.SendRequestAsync2(this.urlBuilder.GetText(), this.httpMethod, this.content, false).GetAwaiter();
								if (!awaiter.IsCompleted)
								{
									this.State = (num = 0);
									this.awaiter = awaiter;
									stateMachine = this;
									this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.SendRequestStateMachine>(ref awaiter, ref stateMachine);
									return;
								}
							}
							awaiter.GetResult();
							// Starts only after SendRequestAsync2 has completed, using owner's
							// chunk at that moment.
							awaiter = this.owner.StartUploadAsync(this.owner.chunk, false).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 1);
								this.awaiter = awaiter;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.SendRequestStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
						awaiter.GetResult();
						// IsResponseTrue() decides whether the response gets a follow-up read. ce prepares the
						// buffer and Gs fills it. When IsResponseTrue() is false, the last awaited step is
						// a(chunk).
						hasQuery = owner.IsResponseTrue();
						if (hasQuery)
						{
							this.queryBuilder = new TextBuffer2();
							// ReadBodyText fills queryBuilder before SendBodyAsync receives it.
							// The buffer is set to null only after that step succeeds.
							this.owner.ReadBodyText(this.queryBuilder);
							awaiter = this.owner.SendBodyAsync(this.queryBuilder).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 2);
								this.awaiter = awaiter;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.SendRequestStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
					}
					if (hasQuery)
					{
						awaiter.GetResult();
						this.queryBuilder = null;
					}
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.urlBuilder = null;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.urlBuilder = null;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
		private sealed partial class ResolveItemStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine
		{
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public DriveBrowser owner;
			/// <summary>
			/// Set by c from remoteId and remotePath. A null result ends the run with error 604
			/// before anything is awaited.
			/// </summary>
			private ItemSink item;
			/// <summary>
			/// Filled from "/json" by ReadItemAsync and then passed to D. It exists only on the
			/// ItemType() == 0 path and is set to null on both exits.
			/// </summary>
			private ItemSink folder;
			private TextBuffer2 errorBuilder;
			private System.Runtime.CompilerServices.TaskAwaiter awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int num = this.State;
				try
				{
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					DriveBrowser.ResolveItemStateMachine stateMachine;
					// States 1 and 2 resume inside the folder branch, so the lookup and the ItemType()
					// check are skipped there. The item was already checked on the first pass.
					if (num != 1 && num != 2)
					{
						if (num == 0)
						{
							awaiter = this.awaiter;
							this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (num = -1);
						}
						else
						{
							this.owner.II();
							// Both the id text and the path text are passed to c. The error
							// message below names "id" whenever remoteId is non-empty.
							this.item = this.owner.c(this.owner.remoteId.GetText(), this.owner.remotePath.GetText());
							if (this.item == null)
							{
								this.errorBuilder = new TextBuffer2();
								// The parts join into "Could not find an item in the Resources
								// collection property with the specified resource id." The message
								// says "path" when remoteId is empty, which matches which key was used
								// for the lookup.
								this.errorBuilder.Set("Could not find an item in the Resource");
								this.errorBuilder.Append("s collection property");
								this.errorBuilder.AppendFormat(" with the specified resource %s.", new object[]
								{
									(this.owner.remoteId.Length() > 0) ? "id" : "path"
								});
								throw new ApiException(604, this.errorBuilder.GetText());
							}
							// cV(item) is awaited for every item that was found, before its type
							// is tested. Items with a nonzero ItemType() end the run right after
							// this step.
							awaiter = this.owner.cV(this.item).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 0);
								this.awaiter = awaiter;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ResolveItemStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
						awaiter.GetResult();
					}
					// The ItemType() test runs only on the first pass. On resume, num alone keeps the
					// machine in this branch.
					if (num == 1 || num == 2 || this.item.ItemType() == 0)
					{
						if (num == 2)
						{
							awaiter = this.awaiter;
							this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (num = -1);
						}
						else
						{
							if (num == 1)
							{
								awaiter = this.awaiter;
								this.awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
								this.State = (num = -1);
							}
							else
							{
								this.folder = new ItemSink();
								// Reads "/json" into the fresh folder sink. This read starts only
								// after cV has completed.
								awaiter = this.owner.ReadItemAsync("/json", this.folder).GetAwaiter();
								if (!awaiter.IsCompleted)
								{
									this.State = (num = 1);
									this.awaiter = awaiter;
									stateMachine = this;
									this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ResolveItemStateMachine>(ref awaiter, ref stateMachine);
									return;
								}
							}
							awaiter.GetResult();
							// D receives folder only after ReadItemAsync has filled it, and it is
							// the last awaited step on this path.
							awaiter = this.owner.D(this.folder, false).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								this.State = (num = 2);
								this.awaiter = awaiter;
								stateMachine = this;
								this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, DriveBrowser.ResolveItemStateMachine>(ref awaiter, ref stateMachine);
								return;
							}
						}
						awaiter.GetResult();
					}
				}
				catch (Exception exception)
				{
					this.State = -2;
					this.item = null;
					this.folder = null;
					this.Builder.SetException(exception);
					return;
				}
				this.State = -2;
				this.item = null;
				this.folder = null;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine)
			{
			}
		}
	}
}
