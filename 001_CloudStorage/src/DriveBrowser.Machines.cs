/*
 * Three hand-written async state machines that drive requests for the drive browser and share its
 * request and response state through Owner. FetchStateMachine looks up a fixed list of JSON paths
 * for one item, one at a time, and copies each value it finds into the item sink. It then picks a
 * hash slot. UploadSessionCreator builds a JSON body, sends it with temporary extra headers and
 * reads the session expiration and upload URL back. RootIdReader swaps the literal "root" for the
 * id the service returns. Each uses State -1 while running, a non-negative value while suspended
 * and -2 once finished.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
	internal partial class DriveBrowser : ClientBase, IRemoteItem, ICertificateHolder, ICloudClient {

		private sealed partial class FetchStateMachine : IAsyncStateMachine
		{
			/// <summary>
			/// An entry's index is the step number that ApplyField switches on, so reordering or
			/// inserting paths needs the same change in that switch.
			/// </summary>
			private static readonly string[] FieldPaths = new string[] {
				"/folder/childCount",
				"/fileSystemInfo/createdDateTime",
				"/fileSystemInfo/lastModifiedDateTime",
				"/file/hashes/crc32Hash",
				"/createdDateTime",
				"/deleted",
				"/description",
				"/parentReference/driveId",
				"/eTag",
				"/id",
				"/file/mimeType",
				"/lastModifiedDateTime",
				"/name",
				"/parentReference/id",
				"/parentReference/path",
				"/file/hashes/quickXorHash",
				"/file/hashes/sha1Hash",
				"/size",
				"/file",
				"/webUrl"
			};

			void IAsyncStateMachine.MoveNext()
			{
				// State holds the index of the step whose await is pending. Any value outside
				// 0..19, such as the initial -1, starts the walk from step 0.
				int resumeStep = State;
				try
				{
					bool resuming = resumeStep >= 0 && resumeStep < FieldPaths.Length;
					int step = resuming ? resumeStep : 0;
					if (!resuming)
						pathBuilder = new TextBuffer2();
					for (; step < FieldPaths.Length; step++)
					{
						TaskAwaiter<bool> awaiter;
						if (resuming)
						{
							awaiter = pendingAwaiter;
							pendingAwaiter = default(TaskAwaiter<bool>);
							State = -1;
							resuming = false;
						}
						else
						{
							// Lookups are awaited one after another, and ApplyField reads the
							// owner's response values right after each one, before the next lookup
							// starts.
							awaiter = Owner.TrySelectAsync(ItemId, FieldPaths[step]).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								// Saving the step lets the resumed call finish this same step
								// first. For example, if it suspends at step 7, the resume passes
								// the saved result to ApplyField(7, …) and then continues with
								// step 8.
								State = step;
								pendingAwaiter = awaiter;
								FetchStateMachine self = this;
								Builder.AwaitUnsafeOnCompleted<TaskAwaiter<bool>, FetchStateMachine>(ref awaiter, ref self);
								return;
							}
						}
						ApplyField(step, awaiter.GetResult());
					}
					// Tries hash slots 2, 1 and 0 in that order and stops at the first whose
					// Hash() is non-empty. If slot 2 is empty and slot 1 is not, slot 1 stays
					// selected. If all are empty, loopIndex ends at -1 and slot 0 was the last one
					// selected.
					for (loopIndex = 2; loopIndex >= 0; loopIndex--)
					{
						Sink.SelectHash(loopIndex);
						if (Owner.GetLength(Sink.Hash()) > 0)
							break;
					}
				}
				catch (Exception localException)
				{
					// Marks the machine finished and drops the buffer before the exception is
					// handed to the awaiting task.
					State = -2;
					pathBuilder = null;
					Builder.SetException(localException);
					return;
				}
				State = -2;
				pathBuilder = null;
				Builder.SetResult();
			}

			/// <summary>
			/// Each case stores whether its path was found in a flag and copies the owner's current
			/// response value into the sink only when it was found. Steps 5, 13 and 18 also act
			/// when it was not found.
			/// </summary>
			private void ApplyField(int step, bool found)
			{
				switch (step)
				{
					case 0:
						hasChildCount = found;
						if (hasChildCount)
							Sink.SetChildCount(Owner.GetResponseInt());
						break;
					case 1:
						hasCreatedTime = found;
						if (hasCreatedTime)
							Sink.SetFileSystemCreated(Owner.GetResponseText());
						break;
					case 2:
						hasFolder = found;
						if (hasFolder)
							Sink.SetFileSystemModified(Owner.GetResponseText());
						break;
					case 3:
						hasCrc32 = found;
						if (hasCrc32)
							Sink.SetCrc32(Owner.GetResponseText());
						break;
					case 4:
						hasCreated = found;
						if (hasCreated)
							Sink.SetCreated(Owner.GetResponseText());
						// The reference set here is used and cleared at step 5, so step 4 must run
						// before step 5.
						sharedItem = Sink;
						break;
					case 5:
						hasSearch = found;
						// Called whether or not "/deleted" was found, so the flag itself becomes
						// the deleted state.
						sharedItem.SetDeleted(hasSearch);
						sharedItem = null;
						break;
					case 6:
						hasChildren = found;
						if (hasChildren)
							Sink.SetDescription(Owner.GetResponseText());
						break;
					case 7:
						hasDeleted = found;
						if (hasDeleted)
							Sink.SetDriveId(Owner.GetResponseText());
						break;
					case 8:
						hasETag = found;
						if (hasETag)
							Sink.SetETag(Owner.GetResponseText());
						break;
					case 9:
						hasId = found;
						if (hasId)
							Sink.SetId(Owner.GetResponseText());
						break;
					case 10:
						hasMimeType = found;
						if (hasMimeType)
							Sink.SetMimeType(Owner.GetResponseText());
						break;
					case 11:
						hasLastModified = found;
						if (hasLastModified)
							Sink.SetModified(Owner.GetResponseText());
						break;
					case 12:
						hasDescription = found;
						if (hasDescription)
							Sink.SetName(Owner.GetResponseText());
						break;
					case 13:
						hasId2 = found;
						if (hasId2)
							Sink.SetParentId(Owner.GetResponseText());
						// Resetting Path here means an item with no parent path keeps an empty
						// path, because step 14 only sets it when a parent path is found.
						Sink.SetPath("");
						break;
					case 14:
						hasParentPath = found;
						if (hasParentPath)
						{
							pathBuilder.Set(Owner.GetResponseText());
							// The parent path is the text after the first ':'. For example,
							// "/drive/root:/Docs" gives "/Docs".
							Sink.SetParentPath(pathBuilder.SubstringFrom(pathBuilder.IndexOf(':') + 1));
							if (pathBuilder.Length() > 0)
							{
								// Builds the full path from the parent path and the name, so
								// "/Docs" and "report.txt" give "/Docs/report.txt". Step 12 must
								// already have set the name.
								pathBuilder.Format("%s/%s", new object[] { Sink.ParentPath(), Sink.Name() });
								Sink.SetPath(pathBuilder.GetText());
							}
						}
						break;
					case 15:
						hasParent = found;
						if (hasParent)
							Sink.SetQuickXor(Owner.GetResponseText());
						break;
					case 16:
						hasDrive = found;
						if (hasDrive)
							Sink.SetSha1(Owner.GetResponseText());
						break;
					case 17:
						hasSize = found;
						if (hasSize)
							Sink.SetSize(Owner.GetResponseLong());
						// Step 18 depends on this reference, so step 17 must run first. The
						// "/file" lookup passes 0 to SetItemType when the key is present and 1 when it is
						// absent.
						fileSink = Sink;
						break;
					case 18:
						hasRemote = found;
						fileSink.SetItemType(hasRemote ? 0 : 1);
						fileSink = null;
						break;
					case 19:
						hasCreated2 = found;
						if (hasCreated2)
							Sink.SetWebUrl(Owner.GetResponseText());
						break;
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
			{
			}
		}

		/// <summary>
		/// Creates an upload session for Sink. MoveNext only runs CreateSessionAsync and passes its
		/// completion or exception to Builder, then clears the three buffers.
		/// </summary>
		private sealed class UploadSessionCreator : IAsyncStateMachine
		{
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public ItemSink Sink;
			public bool isOverwrite;
			public DriveBrowser Owner;
			private TextBuffer2 requestBuffer;
			private TextBuffer2 headerBuffer;
			private TextBuffer2 parentBuffer;
			private bool hasExpiration;
			private bool isNotExpired;
			private bool hasNoUploadUrl;
			private bool hasUploadUrl;
			private TaskAwaiter savedAwaiter;

			void IAsyncStateMachine.MoveNext()
			{
				try
				{
					TaskAwaiter awaiter;
					// State 0 means an await is pending and this call resumes it. Any other value
					// starts the session request.
					if (State != 0)
					{
						awaiter = CreateSessionAsync().GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							State = 0;
							savedAwaiter = awaiter;
							UploadSessionCreator self = this;
							Builder.AwaitUnsafeOnCompleted<TaskAwaiter, UploadSessionCreator>(ref awaiter, ref self);
							return;
						}
					}
					else
					{
						awaiter = savedAwaiter;
						savedAwaiter = default(TaskAwaiter);
						State = -1;
					}
					awaiter.GetResult();
				}
				catch (Exception localException)
				{
					State = -2;
					requestBuffer = null;
					headerBuffer = null;
					parentBuffer = null;
					Builder.SetException(localException);
					return;
				}
				State = -2;
				requestBuffer = null;
				headerBuffer = null;
				parentBuffer = null;
				Builder.SetResult();
			}

			private async Task CreateSessionAsync()
			{
				requestBuffer = new TextBuffer2();
				headerBuffer = new TextBuffer2();
				parentBuffer = new TextBuffer2();
				// Keeps the owner's original headers so the finally block can restore them after
				// the send.
				parentBuffer.Set(Owner.GetOtherHeaders());
				headerBuffer.Set(Owner.GetOtherHeaders());
				// Adds a line break only when the existing headers lack one, so the If-Match
				// header starts on its own line.
				if (headerBuffer.Length() > 0 && !headerBuffer.EndsWith("\r\n"))
					headerBuffer.Append("\r\n");
				// When not overwriting and an ETag is known, the request is made conditional on
				// that ETag.
				if (!isOverwrite && Owner.GetLength(Sink.ETag()) > 0)
					headerBuffer.AppendFormat("If-Match: %s\r\n", new object[] { Sink.ETag() });
				if (isOverwrite)
					Owner.X("createUploadSession", Sink.Name(), requestBuffer);
				else
					Owner.H("createUploadSession", "", Sink.Path(), requestBuffer);
				Owner.Ij();
				Owner.StartNewRequest();
				await Owner.JsonBody.BeginObjectAsync();
				await Owner.JsonBody.WriteNameAsync("item");
				await Owner.JsonBody.BeginObjectAsync();
				// Overwrite uses the owner's configured conflict behavior. Otherwise the value is
				// always "replace".
				await Owner.JsonBody.WritePropertyAsync("@microsoft.graph.conflictBehavior", isOverwrite ? Owner.conflictBehavior.GetText() : "replace", 2);
				if (isOverwrite)
				{
					await Owner.JsonBody.WritePropertyAsync("name", Sink.Name(), 2);
					// The fileSystemInfo object is written only when at least one timestamp is
					// set.
					if (Owner.fileSystemCreated.Length() > 0 || Owner.fileSystemModified.Length() > 0)
					{
						await Owner.JsonBody.WriteNameAsync("fileSystemInfo");
						await Owner.JsonBody.BeginObjectAsync();
						await Owner.WriteJsonPropertyAsync("createdDateTime", Owner.fileSystemCreated.GetText(), 2);
						await Owner.WriteJsonPropertyAsync("lastModifiedDateTime", Owner.fileSystemModified.GetText(), 2);
						await Owner.JsonBody.EndObjectAsync();
					}
				}
				await Owner.JsonBody.EndObjectAsync();
				await Owner.JsonBody.EndObjectAsync();
				// The modified headers apply to this send only. The finally block restores the
				// saved ones even if the send throws.
				try
				{
					Owner.SetOtherHeaders(headerBuffer.GetText());
					await Owner.SendCommandAsync(requestBuffer.GetText(), 2, Owner.JsonBody.ToJson());
				}
				finally
				{
					Owner.SetOtherHeaders(parentBuffer.GetText());
				}
				// Both values must be present. If the expiration is missing, the upload URL is
				// never read and the method throws.
				hasExpiration = await Owner.TryReadValueAsync("/json/expirationDateTime", Owner.expiration);
				isNotExpired = !hasExpiration;
				hasNoUploadUrl = isNotExpired;
				if (!hasNoUploadUrl)
				{
					hasUploadUrl = await Owner.TryReadValueAsync("/json/uploadUrl", Owner.uploadSessionUrl);
					hasNoUploadUrl = !hasUploadUrl;
				}
				if (hasNoUploadUrl)
					throw new ApiException(600, "Failed to create upload session.");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
			{
			}
		}

		/// <summary>
		/// Turns the placeholder "root" in Buffer into the real root item id by asking the service
		/// for it.
		/// </summary>
		private sealed class RootIdReader : IAsyncStateMachine
		{
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public TextBuffer2 Buffer;
			public DriveBrowser Owner;
			private TextBuffer2 pathBuilder;
			private TaskAwaiter savedAwaiter;

			void IAsyncStateMachine.MoveNext()
			{
				try
				{
					TaskAwaiter awaiter;
					if (State != 0)
					{
						awaiter = ReadRootIdAsync().GetAwaiter();
						if (!awaiter.IsCompleted)
						{
							State = 0;
							savedAwaiter = awaiter;
							RootIdReader self = this;
							Builder.AwaitUnsafeOnCompleted<TaskAwaiter, RootIdReader>(ref awaiter, ref self);
							return;
						}
					}
					else
					{
						awaiter = savedAwaiter;
						savedAwaiter = default(TaskAwaiter);
						State = -1;
					}
					awaiter.GetResult();
				}
				catch (Exception localException)
				{
					State = -2;
					pathBuilder = null;
					Builder.SetException(localException);
					return;
				}
				State = -2;
				pathBuilder = null;
				Builder.SetResult();
			}

			private async Task ReadRootIdAsync()
			{
				// Only an exact "root" triggers a request. Any other value in Buffer is left
				// untouched.
				if (!Buffer.IsEqual("root"))
					return;
				pathBuilder = new TextBuffer2();
				Owner.ct(pathBuilder);
				pathBuilder.Append("/root");
				// Asks for just the id field of the root item.
				Owner.AddHeader("$select", "id");
				await Owner.SendCommandAsync(pathBuilder.GetText(), 1, "");
				Owner.SelectPath("/json/id");
				// Overwrites the caller's buffer in place, so the caller sees the id instead of
				// "root".
				Buffer.Set(Owner.GetResponseText());
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
			{
			}
		}

	}
}
