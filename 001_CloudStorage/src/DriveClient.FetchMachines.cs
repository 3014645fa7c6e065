using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Resources;
namespace CloudStorage{
	internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient
	{
		private sealed partial class PermissionFlagsStateMachine : IAsyncStateMachine
		{
			/// <summary>
			/// Drives the permission read: each of the six paths is looked up in order, and State
			/// is -1 while running, -2 when finished, or the index of the path whose lookup is
			/// pending.
			/// </summary>
			void IAsyncStateMachine.MoveNext()
			{
				int current = state;
				try
				{
					string[] paths = { "/allowFileDiscovery", "/domain", "/emailAddress", "/id", "/role", "/type" };
					// A non-negative State below six means this call resumes the lookup that was
					// pending for that path.
					bool resuming = current >= 0 && current < paths.Length;
					int step = resuming ? current : 0;
					if (!resuming)
					{
						// The level is reset only on first entry, never on a resume.
						permissionRecord.SetLevel(0);
					}
					for (; step < paths.Length; step++)
					{
						TaskAwaiter<bool> awaiter;
						if (resuming)
						{
							awaiter = pendingBoolAwaiter;
							// Clears the stored awaiter so the finished task is not kept alive by
							// the machine.
							pendingBoolAwaiter = default(TaskAwaiter<bool>);
							state = -1;
							resuming = false;
						}
						else
						{
							awaiter = client.TrySelectAsync(permissionJsonPath, paths[step]).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								state = step;
								pendingBoolAwaiter = awaiter;
								PermissionFlagsStateMachine self = this;
								builder.AwaitUnsafeOnCompleted(ref awaiter, ref self);
								return;
							}
						}
						// The result only says whether the path was found; the value itself is
						// read from the client afterwards. When it is false the record's setter is
						// skipped and that field is left untouched.
						bool found = awaiter.GetResult();
						switch (step)
						{
							case 0:
								hasEmailAddress = found;
								if (hasEmailAddress) { permissionRecord.SetEnabled(client.IsSelectedTrue()); }
								break;
							case 1:
								hasDisplayName = found;
								if (hasDisplayName) { permissionRecord.SetCaption(client.GetResponseText()); }
								break;
							case 2:
								hasPhotoLink = found;
								if (hasPhotoLink) { permissionRecord.SetFooter(client.GetResponseText()); }
								break;
							case 3:
								isDeleted = found;
								if (isDeleted) { permissionRecord.SetNotes(client.GetResponseText()); }
								break;
							case 4:
								isEditable = found;
								// The role text is converted through GetRoleLevel before it is
								// stored.
								if (isEditable) { permissionRecord.SetWidth(client.GetRoleLevel(client.GetResponseText())); }
								break;
							case 5:
								isDomainMember = found;
								if (isDomainMember) { permissionRecord.SetHeight(client.GetPermissionTypeLevel(client.GetResponseText())); }
								break;
						}
					}
				}
				catch (Exception ex)
				{
					// Any failure, including one from a lookup, faults the task and ends the
					// machine.
					state = -2;
					builder.SetException(ex);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {}
		}

		/// <summary>
		/// Reads the revision list: one awaited update per item, then stores and announces it.
		/// </summary>
		private sealed class InitializeState : IAsyncStateMachine
		{
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			private TextBuffer2 Query;
			private int RevisionCount;
			private int Index;
			private UploadRequest Record;
			private TaskAwaiter PendingAwaiter;

			void IAsyncStateMachine.MoveNext()
			{
				int current = State;
				try
				{
					// The loop has a single await point, so State 0 always means resume.
					bool resuming = current == 0;
					if (!resuming)
					{
						Query = new TextBuffer2();
						Query.Set("/json/revisions");
						Owner.SelectPath(Query.GetText());
						// The count is read once, so items appended later are not visited; a count
						// of zero stores nothing and raises no event.
						RevisionCount = Owner.GetChildCount();
						Index = 0;
					}
					while (resuming || Index < RevisionCount)
					{
						TaskAwaiter awaiter;
						if (resuming)
						{
							awaiter = PendingAwaiter;
							PendingAwaiter = default(TaskAwaiter);
							State = -1;
							resuming = false;
						}
						else
						{
							Record = new UploadRequest();
							Query.Set("/json/revisions");
							Query.Append("/[");
							// Item positions in the path are 1-based: Index 0 asks for element
							// [1], and Index 2 asks for element [3].
							Query.AppendInt(Index + 1);
							Query.Append(']');
							awaiter = Owner.UpdateItemAsync(Query.GetText(), Record).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								State = 0;
								PendingAwaiter = awaiter;
								InitializeState self = this;
								Builder.AwaitUnsafeOnCompleted(ref awaiter, ref self);
								return;
							}
						}
						awaiter.GetResult();
						// The record is stored before the event fires, so handlers already find it
						// in the list.
						Owner.resources.Add(Record);
						Owner.FireResourceList(Record.GetToken(), Record.Name(), Record.GetHeader(), Record.GetMethod(), Record.GetRetryCount(), Record.GetExtra(), Record.GetUrl(), Record.Md5Checksum(), Record.GetPosition(), Record.IsDone());
						// Drops the reference so a finished item is not held until the next one
						// arrives.
						Record = null;
						Index++;
					}
				}
				catch (Exception ex)
				{
					State = -2;
					// Query is released on both the failure and the success path.
					Query = null;
					// Items stored before a failure stay in the list.
					Builder.SetException(ex);
					return;
				}
				State = -2;
				Query = null;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {}
		}

		private sealed class FileMetadataFetcher : IAsyncStateMachine
		{
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public string FileId;
			public UploadRequest Target;
			public DriveClient Owner;
			private bool HasId;
			private bool HasMimeType;
			private bool HasModifiedTime;
			private bool HasOriginalFilename;
			private bool HasMd5Checksum;
			private bool HasSize;
			private TaskAwaiter<bool> PendingAwaiter;

			void IAsyncStateMachine.MoveNext()
			{
				int current = State;
				try
				{
					string[] paths = { "/id", "/mimeType", "/modifiedTime", "/originalFilename", "/md5Checksum", "/size" };
					bool resuming = current >= 0 && current < paths.Length;
					int step = resuming ? current : 0;
					if (!resuming)
					{
						// The retry count is set to 2 once, before any field is read, and is not
						// reapplied on resume.
						Target.SetRetryCount(2);
					}
					for (; step < paths.Length; step++)
					{
						TaskAwaiter<bool> awaiter;
						if (resuming)
						{
							awaiter = PendingAwaiter;
							PendingAwaiter = default(TaskAwaiter<bool>);
							State = -1;
							resuming = false;
						}
						else
						{
							awaiter = Owner.TrySelectAsync(FileId, paths[step]).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								State = step;
								PendingAwaiter = awaiter;
								FileMetadataFetcher self = this;
								Builder.AwaitUnsafeOnCompleted(ref awaiter, ref self);
								return;
							}
						}
						bool found = awaiter.GetResult();
						switch (step)
						{
							case 0:
								HasId = found;
								if (HasId) { Target.SetToken(Owner.GetResponseText()); }
								break;
							case 1:
								HasMimeType = found;
								if (HasMimeType) { Target.SetSecret(Owner.GetResponseText()); }
								break;
							case 2:
								HasModifiedTime = found;
								if (HasModifiedTime) { Target.SetRegion(Owner.GetResponseText()); }
								break;
							case 3:
								HasOriginalFilename = found;
								if (HasOriginalFilename) { Target.SetPrefix(Owner.GetResponseText()); }
								break;
							case 4:
								HasMd5Checksum = found;
								if (HasMd5Checksum) { Target.SetKey(Owner.GetResponseText()); }
								break;
							case 5:
								HasSize = found;
								// Size is the only value read through Z(); the other paths are
								// read through I().
								if (HasSize) { Target.SetPosition(Owner.GetResponseLong()); }
								break;
						}
					}
				}
				catch (Exception ex)
				{
					State = -2;
					Builder.SetException(ex);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {}
		}

		private sealed class FileListFetcher : IAsyncStateMachine
		{
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public bool IsSharedDrive;
			public DriveClient Owner;
			private TextBuffer2 Query;
			private int FileCount;
			private int Index;
			private UploadRequest Record;
			private TaskAwaiter PendingAwaiter;

			void IAsyncStateMachine.MoveNext()
			{
				int current = State;
				try
				{
					bool resuming = current == 0;
					if (!resuming)
					{
						Query = new TextBuffer2();
						Query.Set("/json/files");
						Owner.SelectPath(Query.GetText());
						FileCount = Owner.GetChildCount();
						Index = 0;
					}
					while (resuming || Index < FileCount)
					{
						TaskAwaiter awaiter;
						if (resuming)
						{
							awaiter = PendingAwaiter;
							PendingAwaiter = default(TaskAwaiter);
							State = -1;
							resuming = false;
						}
						else
						{
							Record = new UploadRequest();
							Query.Set("/json/files");
							Query.Append("/[");
							Query.AppendInt(Index + 1);
							Query.Append(']');
							awaiter = Owner.RetrieveItemAsync(Query.GetText(), Record).GetAwaiter();
							if (!awaiter.IsCompleted)
							{
								State = 0;
								PendingAwaiter = awaiter;
								FileListFetcher self = this;
								Builder.AwaitUnsafeOnCompleted(ref awaiter, ref self);
								return;
							}
						}
						awaiter.GetResult();
						// The same event fires either way; the flag only picks which list keeps
						// the record.
						if (IsSharedDrive)
						{
							Owner.selectedFieldNames.Add(Record);
						}
						else
						{
							Owner.resources.Add(Record);
						}
						Owner.FireResourceList(Record.GetToken(), Record.Name(), Record.GetHeader(), Record.GetMethod(), Record.GetRetryCount(), Record.GetExtra(), Record.GetUrl(), Record.Md5Checksum(), Record.GetPosition(), Record.IsDone());
						Record = null;
						Index++;
					}
				}
				catch (Exception ex)
				{
					State = -2;
					Query = null;
					Builder.SetException(ex);
					return;
				}
				State = -2;
				Query = null;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {}
		}

	}
}
