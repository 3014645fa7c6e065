using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

// The async state machines that DriveClient's launchers (DriveClient.cs, DriveClient.Core.cs) start.
// Many run the readable body of their call in the other DriveClient files (AboutLoader: LoadAbout, ...); the others make the
// Drive v3 calls (copy, create folder and shared drive, delete, empty trash, download and export, list files,
// permissions, parents, changes) and read their answers.
namespace CloudStorage {
	internal partial class DriveClient {
		/// <summary>Copies a file (files.copy).</summary>
		private sealed class CopyFileStateMachine : IAsyncStateMachine {
			public int R;
			public AsyncTaskMethodBuilder<string> m;
			public DriveClient X;
			public string S;
			public string o;
			public string b;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (R != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							R = 0;
							CopyFileStateMachine machine = this;
							m.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					R = -1;
					result = awaiter.GetResult();
				} catch (Exception error) {
					R = -2;
					m.SetException(error);
					return;
				}
				R = -2;
				m.SetResult(result);
			}

			private async Task<string> RunAsync() {
				// S is the file to copy, o the copy's name ("" keeps the name) and b the folder it goes to ("" the same folders):
				// POST files/{id}/copy; the result is the new file's id.
				DriveClient c = X;
				c.RequireResourceId(S, "Must specify a resource Id when calling this method.", true);
				c.StartNewRequest();
				c.RequestJson.StartObject(null);
				await c.WriteJsonPropertyAsync("name", o, 2);
				if (c.GetLength(b) > 0) {
					c.RequestJson.StartArray("parents");
					c.RequestJson.String(null, b);
					c.RequestJson.EndArray();
				}
				c.RequestJson.EndObject();
				c.SetQueryParameter("supportsAllDrives", "true");
				c.SetQueryParameter("fields", "id");
				await c.SendCommandAsync("/drive/v3/files/" + Uri.EscapeDataString(S) + "/copy", 2, c.RequestJson.GetOutput());
				return c.Text("/json/id");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Creates a folder (files.create).</summary>
		private sealed class CreateFolderStateMachine : IAsyncStateMachine {
			public int v;
			public AsyncTaskMethodBuilder<string> E;
			public DriveClient m;
			public string een;
			public string f;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (v != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							v = 0;
							CreateFolderStateMachine machine = this;
							E.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					v = -1;
					result = awaiter.GetResult();
				} catch (Exception error) {
					v = -2;
					E.SetException(error);
					return;
				}
				v = -2;
				E.SetResult(result);
			}

			private async Task<string> RunAsync() {
				// een is the folder's name, f the parent folder ("" the root): POST files with the folder MIME type; the result is
				// the new folder's id.
				DriveClient c = m;
				c.RequireName(een, "Must specify a folder name when calling this method.");
				c.StartNewRequest();
				c.RequestJson.StartObject(null);
				await c.WriteJsonStringAsync("name", een);
				await c.WriteJsonStringAsync("mimeType", "application/vnd.google-apps.folder");
				if (c.GetLength(f) > 0) {
					c.RequestJson.StartArray("parents");
					c.RequestJson.String(null, f);
					c.RequestJson.EndArray();
				}
				c.RequestJson.EndObject();
				c.SetQueryParameter("supportsAllDrives", "true");
				c.SetQueryParameter("fields", "id");
				await c.SendCommandAsync("/drive/v3/files", 2, c.RequestJson.GetOutput());
				return c.Text("/json/id");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Creates a shared drive (drives.create).</summary>
		private sealed class GetDriveStateMachine : IAsyncStateMachine {
			public int v;
			public AsyncTaskMethodBuilder<string> M;
			public DriveClient C;
			public string eep;
			public string S;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (v != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							v = 0;
							GetDriveStateMachine machine = this;
							M.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					v = -1;
					result = awaiter.GetResult();
				} catch (Exception error) {
					v = -2;
					M.SetException(error);
					return;
				}
				v = -2;
				M.SetResult(result);
			}

			private async Task<string> RunAsync() {
				// eep is the shared drive's name and S the request id that makes the call idempotent (a new one when empty):
				// POST drives; the result is the new drive's id.
				DriveClient c = C;
				c.RequireName(eep, "Must specify a shared drive name when calling this method.");
				c.StartNewRequest();
				c.RequestJson.StartObject(null);
				await c.WriteJsonStringAsync("name", eep);
				c.RequestJson.EndObject();
				c.SetQueryParameter("requestId", c.GetLength(S) > 0 ? S : Guid.NewGuid().ToString());
				c.SetQueryParameter("fields", "id");
				await c.SendCommandAsync("/drive/v3/drives", 2, c.RequestJson.GetOutput());
				return c.Text("/json/id");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Deletes a revision of a file (revisions.delete).</summary>
		private sealed class DeleteRevisionStateMachine : IAsyncStateMachine {
			public int C;
			public AsyncTaskMethodBuilder J;
			public DriveClient eer;
			public string eeq;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (C != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							C = 0;
							DeleteRevisionStateMachine machine = this;
							J.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					C = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					C = -2;
					J.SetException(error);
					return;
				}
				C = -2;
				J.SetResult();
			}

			private async Task RunAsync() {
				// The revision is the one the RevisionId setting names (userAgent, as in SaveResourceAsync).
				DriveClient c = eer;
				c.RequireResourceId(eeq, "Must specify a file Id when calling this method.", true);
				c.RequireName(c.userAgent.GetText(), "RevisionId must be set before calling this method.");
				await c.SendCommandAsync("/drive/v3/files/" + Uri.EscapeDataString(eeq) + "/revisions/" + Uri.EscapeDataString(c.userAgent.GetText()), 6, "");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Deletes a shared drive (drives.delete).</summary>
		private sealed class DeleteDriveStateMachine : IAsyncStateMachine {
			public int P;
			public AsyncTaskMethodBuilder M;
			public DriveClient v;
			public string l;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (P != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							P = 0;
							DeleteDriveStateMachine machine = this;
							M.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					P = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					P = -2;
					M.SetException(error);
					return;
				}
				P = -2;
				M.SetResult();
			}

			private async Task RunAsync() {
				DriveClient c = v;
				c.RequireResourceId(l, "Must specify a shared drive Id when calling this method.", true);
				c.v(c.domainAdminAccess, "useDomainAdminAccess", "true");
				await c.SendCommandAsync("/drive/v3/drives/" + Uri.EscapeDataString(l), 6, "");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Downloads a file (files.get alt=media, or files.export).</summary>
		private sealed class DownloadFileStateMachine2 : IAsyncStateMachine {
			public int Q;
			public AsyncTaskMethodBuilder C;
			public DriveClient J;
			public string eet;
			public string e;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (Q != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							Q = 0;
							DownloadFileStateMachine2 machine = this;
							C.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					Q = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					Q = -2;
					C.SetException(error);
					return;
				}
				Q = -2;
				C.SetResult();
			}

			private async Task RunAsync() {
				// eet is the file, e the local file it goes to ("" keeps LocalFile, or the data in memory). A Google document is
				// exported (ExportFileStateMachine), any other file downloaded with alt=media (DownloadFileStateMachine).
				DriveClient c = J;
				c.RequireResourceId(eet, "Must specify a resource Id when calling this method.", true);
				if (c.GetLength(e) > 0) c.SetLocalFile(e);
				UploadRequest info = new UploadRequest();
				await c.FetchFileMetadata(eet, "id,mimeType,name,size", info);
				if (info.MimeType().StartsWith("application/vnd.google-apps.", StringComparison.Ordinal)) {
					await c.ValidateAccountAsync(eet, info.MimeType());
				} else {
					c.SetQueryParameter("alt", "media");
					await c.SetFileSizeAsync("/drive/v3/files/" + Uri.EscapeDataString(eet), info.GetPosition());
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Empties the trash (files.emptyTrash).</summary>
		private sealed class TrashFileStateMachine : IAsyncStateMachine {
			public int J;
			public AsyncTaskMethodBuilder eew;
			public DriveClient v;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (J != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							J = 0;
							TrashFileStateMachine machine = this;
							eew.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					J = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					J = -2;
					eew.SetException(error);
					return;
				}
				J = -2;
				eew.SetResult();
			}

			private async Task RunAsync() {
				DriveClient c = v;
				await c.SendCommandAsync("/drive/v3/files/trash", 6, "");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class AboutLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadAbout().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							AboutLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class StartPageTokenLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadStartPageToken().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							StartPageTokenLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class PermissionLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			public string FileId;
			public string PermissionId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadPermission(FileId, PermissionId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							PermissionLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class FileListLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			public string FolderIds;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadFileList(FolderIds).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							FileListLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class SharedDriveLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			public string DriveId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadSharedDrive(DriveId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							SharedDriveLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UploadStatusChecker : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.CheckUploadStatus().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UploadStatusChecker machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ChangesListLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadChangesList().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ChangesListLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class FolderQueryLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			public string FolderIds;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadFolderQuery(FolderIds).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							FolderQueryLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ParentsLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Owner;
			public string ResourceId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.LoadParents(ResourceId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ParentsLoader machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ListPermissionsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string FileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListPermissions(FileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListPermissionsStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class SetupStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.Setup().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							SetupStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ListRevisionsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string FileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListRevisions(FileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListRevisionsStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ListDrivesStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListDrives().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListDrivesStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UpdateParentsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string FileId;
			public string RemoveParents;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.UpdateParents(FileId, RemoveParents).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UpdateParentsStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class RemoveItemStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string ResourceId;
			public string Name;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.RemoveItem(ResourceId, Name).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							RemoveItemStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UpdatePermissionStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string DriveId;
			public string PermissionId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.UpdatePermission(DriveId, PermissionId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UpdatePermissionStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class FetchResourceStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string ResourceId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.FetchResource(ResourceId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							FetchResourceStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class SendRequestStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string HttpMethodName;
			public string RequestPath;
			public string Content;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.SendCustomRequest(HttpMethodName, RequestPath, Content).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							SendRequestStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class FetchFlaggedResourceStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string ResourceId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.FetchFlaggedResource(ResourceId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							FetchFlaggedResourceStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UpdatePermissionsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string ResourceId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.UpdatePermissions(ResourceId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UpdatePermissionsStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class GetResourceStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string ResourceId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.GetResource(ResourceId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							GetResourceStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Lists a shared drive's files (files.list, corpora=drive).</summary>
		private sealed class PagedRequestStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string DriveId;
			public string Key;
			public int MaxResults;
			public int StartIndex;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							PagedRequestStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			private async Task RunAsync() {
				// One page of a shared drive's files: Key is the search (q), MaxResults the page size (-1 the service's), and a
				// StartIndex above 0 asks for the page after the last one read. The files are kept apart from the resource list.
				DriveClient c = Client;
				c.RequireResourceId(DriveId, "Must specify a shared drive Id when calling this method.", true);
				c.SetQueryParameter("corpora", "drive");
				c.SetQueryParameter("driveId", DriveId);
				c.SetQueryParameter("includeItemsFromAllDrives", "true");
				c.SetQueryParameter("supportsAllDrives", "true");
				c.jM("q", Key);
				c.SetQueryParameterIf(MaxResults > 0, "pageSize", MaxResults);
				if (StartIndex > 0) c.jM("pageToken", c.pageToken.GetText());
				c.ApplyDefaultFields("files(id,name,mimeType,parents,createdTime,modifiedTime,md5Checksum,size,trashed,driveId),nextPageToken");
				await c.SendCommandAsync("/drive/v3/files", 1, "");
				if (StartIndex <= 0) c.selectedFieldNames.Clear();
				await c.SetFlagAsync(true);
				c.Z(c.Text("/json/nextPageToken"));
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Changes a permission's role.</summary>
		private sealed class UpdatePermissionRoleStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string DriveId;
			public string PermissionId;
			public int Role;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UpdatePermissionRoleStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			private async Task RunAsync() {
				DriveClient c = Client;
				c.RequireResourceId(DriveId, "Must specify a file, folder, or shared drive Id when calling this method.", true);
				c.RequireResourceId(PermissionId, "Must specify a permission Id when calling this method.", true);
				UploadWindow permission = new UploadWindow();
				permission.SetNotes(PermissionId);
				permission.SetWidth(Role);
				permission.SetLevel(2);
				await c.ApplyPermission(DriveId, permission);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Uploads a new file.</summary>
		private sealed class UploadFileStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public DriveClient Client;
			public string FileName;
			public string LocalPath;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UploadFileStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					result = awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult(result);
			}

			private async Task<string> RunAsync() {
				// FileName is the new file's name and LocalPath the folder it goes to; the data is LocalFile (or the data in
				// memory). The result is the new file's id.
				DriveClient c = Client;
				UploadRequest record = new UploadRequest();
				await c.SaveResourceAsync(LocalPath, FileName, record, false);
				return c.Text("/json/id");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Creates, changes or deletes a permission of a file or shared drive.</summary>
		private sealed class CreatePermissionStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string FileId;
			public UploadWindow Source;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							CreatePermissionStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			private async Task RunAsync() {
				// The permission's level says what is done: 1 create (POST), 2 change the role (PATCH), 3 delete (DELETE).
				DriveClient c = Client;
				string path = "/drive/v3/files/" + Uri.EscapeDataString(FileId) + "/permissions";
				TextBuffer2 role = new TextBuffer2();
				TextBuffer2 type = new TextBuffer2();
				c.WriteRoleName(Source.GetWidth(), role);
				c.WritePermissionTypeName(Source.GetHeight(), type);
				c.StartNewRequest();
				c.SetQueryParameter("supportsAllDrives", "true");
				c.v(c.domainAdminAccess, "useDomainAdminAccess", "true");
				switch (Source.GetLevel()) {
					case 1:
						c.RequestJson.StartObject(null);
						await c.WriteJsonStringAsync("role", role.GetText());
						await c.WriteJsonStringAsync("type", type.GetText());
						if (type.EqualsIgnoreCase("domain")) await c.WriteJsonPropertyAsync("domain", Source.GetCaption(), 2);
						else await c.WriteJsonPropertyAsync("emailAddress", Source.GetFooter(), 2);
						c.RequestJson.EndObject();
						await c.SendCommandAsync(path, 2, c.RequestJson.GetOutput());
						break;
					case 2:
						c.RequestJson.StartObject(null);
						await c.WriteJsonStringAsync("role", role.GetText());
						c.RequestJson.EndObject();
						await c.SendCommandAsync(path + "/" + Uri.EscapeDataString(Source.GetNotes()), 7, c.RequestJson.GetOutput());
						break;
					case 3:
						await c.SendCommandAsync(path + "/" + Uri.EscapeDataString(Source.GetNotes()), 6, "");
						break;
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Writes the metadata of an upload (name, MIME type, description, folder).</summary>
		private sealed class GetFileMetadataStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string FileName;
			public string MimeType;
			public UploadRequest File;
			public bool Trashed;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							GetFileMetadataStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			private async Task RunAsync() {
				// The metadata body of an upload: File's name is MimeType (the title) when given, its MIME type and description;
				// a new file (Trashed false: not an update) is put into the folder FileName.
				DriveClient c = Client;
				c.ResetJsonWriter();
				c.RequestJson.StartObject(null);
				await c.WriteJsonPropertyAsync("name", MimeType, 2);
				await c.WriteJsonPropertyAsync("mimeType", c.GetLength(File.MimeType()) > 0 ? File.MimeType() : c.mimeType.GetText(), 2);
				await c.WriteJsonPropertyAsync("description", File.GetMethod(), 2);
				if (!Trashed && c.GetLength(FileName) > 0) {
					StringList2 parents = new StringList2();
					c.AddFieldsQuery(FileName, ",", parents);
					c.RequestJson.StartArray("parents");
					for (int index = 0; index < parents.Count(); index++) c.RequestJson.String(null, parents.Get(index));
					c.RequestJson.EndArray();
				}
				c.RequestJson.EndObject();
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Receives a file's content.</summary>
		private sealed class DownloadFileStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public DriveClient Client;
			public string Name;
			public long Size;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DownloadFileStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					State = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			private async Task RunAsync() {
				// Name is the request path (its query parameters already added) and Size the length expected (-1: unknown). The
				// body goes to the local file (or the data in memory) from StartByte on, with the Range of the transfer settings.
				DriveClient c = Client;
				c.SetQueryParameter("supportsAllDrives", "true");
				TextBuffer2 range = new TextBuffer2();
				c.BuildRangeHeader(range);
				c.AddRequestHeaderIfNotEmpty("Range", range.GetText());
				try {
					c.ResumeIfNeeded(true);
					c.BeginTransferAt(true, Size);
					await c.SendRequestAsync2(Name, 1, "", false);
				} finally {
					c.FinishTransfer();
				}
				await c.StartUploadAsync(c.fileContent, true);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Exports a Google document (files.export).</summary>
		private sealed class ExportFileStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			public string fileId;
			public string mimeType;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							ExportFileStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// A Google document in the export format its setting names (DocsExportFormat, SheetsExportFormat ...).
				DriveClient c = client;
				TextBuffer2 type = new TextBuffer2();
				TextBuffer2 extension = new TextBuffer2();
				type.Set(mimeType);
				c.ResolveExportMimeType(type, extension);
				if (type.Length() == 0) throw new ApiException(202, "The resource of type " + mimeType + " cannot be exported.");
				c.SetQueryParameter("mimeType", type.GetText());
				await c.SetFileSizeAsync("/drive/v3/files/" + Uri.EscapeDataString(fileId) + "/export", -1L);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Updates a resource from its record.</summary>
		private sealed class SetFlagAndRunStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			public string targetId;
			public string targetName;
			public UploadRequest options;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							SetFlagAndRunStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// The resource is updated from the record (its content when LocalFile or data is set); targetId and targetName,
				// when given, name the file and its new name.
				DriveClient c = client;
				if (c.GetLength(targetId) > 0) options.SetToken(targetId);
				c.RequireResourceId(options.GetToken(), "Must specify a resource Id when calling this method.", true);
				await c.SaveResourceAsync("", c.GetLength(targetName) > 0 ? targetName : options.GetTitle(), options, true);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads a file's metadata (files.get) into a record.</summary>
		private sealed class GetFileStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			public string fileId;
			public string fields;
			public UploadRequest options;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							GetFileStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				DriveClient c = client;
				c.RequireResourceId(fileId, "Must specify a resource Id when calling this method.", true);
				c.SetQueryParameter("supportsAllDrives", "true");
				c.jM("fields", fields);
				await c.SendCommandAsync("/drive/v3/files/" + Uri.EscapeDataString(fileId), 1, "");
				await c.RetrieveItemAsync("/json", options);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Lists files (files.list).</summary>
		private sealed class ListFilesStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			public bool isNextPage;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							ListFilesStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// One page of files.list. Unless the caller has put its own query in place (isNextPage), the query is built from
				// the settings: the search, trashed files left out unless asked for, folders only. The scope, page size, token,
				// order and fields come from the settings; the files are read by FileListFetcher.
				DriveClient c = client;
				if (!isNextPage) {
					if (c.searchQuery.Length() > 0) c.U(c.queryParams, "q", c.searchQuery.GetText(), true);
					if (!c.includeTrashed) c.U(c.queryParams, "q", "trashed = false", true);
					if (c.isFolderOnly) c.U(c.queryParams, "q", "mimeType = 'application/vnd.google-apps.folder'", true);
				}
				TextBuffer2 corpora = new TextBuffer2();
				c.WriteResourcesMode(c.listResourcesScope, corpora);
				c.SetQueryParameter("corpora", corpora.GetText());
				if (c.listResourcesScope == 2) c.SetQueryParameter("driveId", c.driveId.GetText());
				if (c.listResourcesScope >= 2) c.SetQueryParameter("includeItemsFromAllDrives", "true");
				c.SetQueryParameter("supportsAllDrives", "true");
				c.SetQueryParameterIf(c.maxResults != -1, "pageSize", c.maxResults);
				c.jM("pageToken", c.pageToken.GetText());
				c.jM("orderBy", c.sortOrder.GetText());
				c.ApplyDefaultFields("files(copyRequiresWriterPermission,createdTime,description,fullFileExtension,iconLink,id,md5Checksum,mimeType,modifiedTime,name,originalFilename,owners(displayName,emailAddress),parents,driveId,resourceKey,size,starred,trashed,viewedByMe,webViewLink),nextPageToken");
				bool continuing = c.pageToken.Length() > 0;
				await c.SendCommandAsync("/drive/v3/files", 1, "");
				if (!c.AccumulatePages || !continuing) c.resources.Clear();
				await c.SetFlagAsync(false);
				c.Z(c.Text("/json/nextPageToken"));
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Changes a file's parent folders (files.update).</summary>
		private sealed class UpdateParentsStateMachine2 : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			public string fileId;
			public string oldParents;
			public string newParents;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							UpdateParentsStateMachine2 machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// oldParents are removed from and newParents added to the file's folders (comma separated ids).
				DriveClient c = client;
				c.RequireResourceId(fileId, "Must specify a resource Id when calling this method.", true);
				c.SetQueryParameter("supportsAllDrives", "true");
				c.jM("removeParents", oldParents);
				c.jM("addParents", newParents);
				await c.SendCommandAsync("/drive/v3/files/" + Uri.EscapeDataString(fileId), 7, "{}");
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads the changes of a changes.list answer.</summary>
		private sealed class FetchChangesStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							FetchChangesStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// Each change of the answer is read by ProcessChangeStateMachine, kept and given to ChangeList.
				DriveClient c = client;
				string path = "/json/changes";
				if (!c.ResponseJson.HasXPath(path)) return;
				c.SelectPath(path);
				for (int count = c.GetChildCount(), index = 1; index <= count; index++) {
					UploadOptions change = new UploadOptions();
					await c.ApplyFileInfoAsync(path + "/[" + index + "]", change);
					c.changes.Add(change);
					c.FireChangeList(change.GetExtension(), change.GetName(), change.IsOpen(), change.GetMime(), change.GetStatus());
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads one change into a record.</summary>
		private sealed class ProcessChangeStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			public string changeJsonPath;
			public UploadOptions changeRecord;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							ProcessChangeStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// The change record: status 0 a file, 1 a shared drive; name the file's or drive's id; open when it was removed;
				// mime the time of the change; extension the item's name.
				DriveClient c = client;
				changeRecord.Reset();
				bool drive = c.Text(changeJsonPath + "/changeType") == "drive";
				changeRecord.SetStatus(drive ? 1 : 0);
				changeRecord.SetName(c.Text(changeJsonPath + (drive ? "/driveId" : "/fileId")));
				changeRecord.SetOpen(c.Text(changeJsonPath + "/removed") == "true");
				changeRecord.SetMime(c.Text(changeJsonPath + "/time"));
				changeRecord.SetExtension(c.Text(changeJsonPath + (drive ? "/drive/name" : "/file/name")));
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads the permissions of a permissions.list answer.</summary>
		private sealed class FetchPermissionsStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							FetchPermissionsStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// Each permission of the answer is read by PermissionFlagsStateMachine, kept and given to PermissionList.
				DriveClient c = client;
				string path = "/json/permissions";
				if (!c.ResponseJson.HasXPath(path)) return;
				c.SelectPath(path);
				for (int count = c.GetChildCount(), index = 1; index <= count; index++) {
					UploadWindow permission = new UploadWindow();
					await c.SaveMetadataAsync(path + "/[" + index + "]", permission);
					c.permissionList.Add(permission);
					c.FirePermissionList(permission.PermissionId(), permission.GetWidth(), permission.GetHeight(), permission.GetFooter(), permission.GetCaption(), permission.GetEnabled());
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Ends a batch of requests.</summary>
		private sealed class FlushState : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							FlushState machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			private async Task RunAsync() {
				// Ends a run of requests that kept their state (keepRequestState): the flag is lowered and the request state reset.
				DriveClient c = owner;
				c.batchInProgress = false;
				c.ResetState();
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class CapabilitiesLoader : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient service;
			public string fileId;
			public ChunkStatus listener;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = service.LoadCapabilitiesAsync(fileId, listener).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							CapabilitiesLoader machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UploadSessionCreator : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient service;
			public long fileSize;
			public string mimeType;
			public string parentId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = service.CreateUploadSessionAsync(fileSize, mimeType, parentId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							UploadSessionCreator machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class MoveToTrashState : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient owner;
			public string fileId;
			public bool trashedFlag;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.SetFileSharedAsync(fileId, trashedFlag).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							MoveToTrashState machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ChunkUploadStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient owner;
			public ByteBuffer2 chunk;
			public long rangeEnd;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.UploadBlockAsync(rangeEnd, chunk).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							ChunkUploadStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ErrorResponseStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public DriveClient owner;
			public TextBuffer2 requestBuilder;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.ThrowErrorResponseAsync(requestBuilder).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							ErrorResponseStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private Task ExecuteRequestAsync(string path, int method, string body, bool readBody) { return SendRequestAsync2(path, method, body, readBody); }
		/// <summary>An error answer goes to ErrorResponseStateMachine (ThrowErrorResponseAsync).</summary>
		protected internal override Task HandleRemoteErrorAsync(TextBuffer2 response) { return ExecuteRequestAsync(response); }

		private sealed partial class PermissionFlagsStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public string permissionJsonPath;
			public UploadWindow permissionRecord;
			public DriveClient client;
			private TaskAwaiter<bool> pendingBoolAwaiter;
			private bool hasEmailAddress;
			private bool hasDisplayName;
			private bool hasPhotoLink;
			private bool isDeleted;
			private bool isEditable;
			private bool isDomainMember;
		}

		/// <summary>RefreshToken: a new access token from the OAuth authorizer, made the Authorization of the next requests.</summary>
		private sealed partial class RefreshCredentialsStateMachine {
			void IAsyncStateMachine.MoveNext() {
				int state = State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						awaiter = Client.authorizer.RefreshAsync(true).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = state = 0;
							pendingAwaiter = awaiter;
							RefreshCredentialsStateMachine machine = this;
							Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					} else {
						awaiter = pendingAwaiter;
						pendingAwaiter = default(TaskAwaiter);
						State = state = -1;
					}
					awaiter.GetResult();
					Client.SetBaseUrl(Client.authorizer.GetAuthorizationValue());
				} catch (Exception error) {
					State = -2;
					Builder.SetException(error);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}
	}
}
