using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

// The async state machines that B2Api's launchers (B2Api.cs) start. Most run the readable body
// of their call in its other files (CopyFileStateMachine: CopyFileAsync, ...); the others read the B2 answers (account,
// buckets, files, parts), list file versions and parts, get upload URLs and upload small and large files.
namespace CloudStorage {
	internal partial class B2Api {
		/// <summary>The Reset action (ExecuteBaseAsync): the transfer settings' reset, then every B2 setting and buffer back to its start value.</summary>
		private sealed class EnsureAuthorizedStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public B2Api owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							EnsureAuthorizedStateMachine machine = this;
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
				await owner.BaseExecuteAsync();
				owner.Reset();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class PropertyResolveStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder<string> builder;
			public B2Api owner;
			public CommandRequest request;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (state != 0) {
						awaiter = owner.ResolvePropertyAsync(request).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							PropertyResolveStateMachine machine = this;
							builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					state = -1;
					result = awaiter.GetResult();
				} catch (Exception error) {
					state = -2;
					builder.SetException(error);
					return;
				}
				state = -2;
				builder.SetResult(result);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class CancelLargeFileStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public B2Api owner;
			public string fileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.CancelLargeFileAsync(fileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							CancelLargeFileStateMachine machine = this;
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

		private sealed class AddFileEntryStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public B2Api owner;
			public string name;
			public string entryValue;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.AddFileEntryAsync(name, entryValue).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							AddFileEntryStateMachine machine = this;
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

		private sealed class SendWithHeadersStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public B2Api owner;
			public string primaryValue;
			public string secondaryValue;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.AddRequestHeaderAsync(primaryValue, secondaryValue).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							SendWithHeadersStateMachine machine = this;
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

		private sealed class AuthorizeAccountStateMachine2 : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public B2Api owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.AuthorizeAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							AuthorizeAccountStateMachine2 machine = this;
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

		private sealed class FinishLargeFileStateMachine : IAsyncStateMachine {
			public int state;
			public AsyncTaskMethodBuilder builder;
			public B2Api owner;
			public string fileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (state != 0) {
						awaiter = owner.FinishLargeFileAsync(fileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = 0;
							FinishLargeFileStateMachine machine = this;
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

		private sealed class CopyFileStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Client;
			public string SourceFileId;
			public string DestinationBucketId;
			public string FileName;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Client.CopyFileAsync(SourceFileId, DestinationBucketId, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							CopyFileStateMachine machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class CopyPartStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string SourceFileId;
			public string MultipartFileId;
			public int PartNumber;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.CopyPartAsync(SourceFileId, MultipartFileId, PartNumber).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							CopyPartStateMachine machine = this;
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

		private sealed class CreateKeyStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Client;
			public string KeyName;
			public string Capabilities;
			public string BucketId;
			public string AllowedPrefix;
			public long ValidDurationInSeconds;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Client.CreateKeyAsync(KeyName, Capabilities, BucketId, AllowedPrefix, ValidDurationInSeconds).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							CreateKeyStateMachine machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class CreateBucketStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Client;
			public string BucketName;
			public string BucketType;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Client.CreateBucketAsync(BucketName, BucketType).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							CreateBucketStateMachine machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class DeleteKeyOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string KeyId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.DeleteKey(KeyId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DeleteKeyOperation machine = this;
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

		private sealed class DeleteBucketOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string BucketId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.DeleteBucket(BucketId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DeleteBucketOperation machine = this;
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

		private sealed class DeleteAllFileVersionsOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string BucketId;
			public string FileName;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.DeleteFileVersion(BucketId, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DeleteAllFileVersionsOperation machine = this;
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

		private sealed class DownloadFileByNameOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string BucketName;
			public string FileName;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.DownloadFileByName(BucketName, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DownloadFileByNameOperation machine = this;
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

		private sealed class DownloadFileByIdOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string FileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.DownloadFileById(FileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DownloadFileByIdOperation machine = this;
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

		private sealed class GetDownloadAuthorizationOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Client;
			public string AllowedBucketId;
			public string AllowedPrefix;
			public int ValidityDuration;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Client.GetDownloadAuthorization(AllowedBucketId, AllowedPrefix, ValidityDuration).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							GetDownloadAuthorizationOperation machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class GetFileInfoOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string FileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.GetFileInfo(FileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							GetFileInfoOperation machine = this;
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

		private sealed class HideFileOperation : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Client;
			public string BucketId;
			public string FileName;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Client.HideFile(BucketId, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							HideFileOperation machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ListBucketsState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListBucketsAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListBucketsState machine = this;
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

		private sealed class ListNamesState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string bucketId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListNamesAsync(bucketId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListNamesState machine = this;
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

		private sealed class ListVersionsState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string bucketId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListVersionsAsync(bucketId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListVersionsState machine = this;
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

		private sealed class ListUnfinishedFilesState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string bucketId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListUnfinishedFilesAsync(bucketId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListUnfinishedFilesState machine = this;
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

		private sealed class ListLargeFilePartsState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string multipartFileId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListLargeFilePartsAsync(multipartFileId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListLargeFilePartsState machine = this;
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

		private sealed class SendRequestState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string httpMethodName;
			public string operation;
			public string authToken;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.SendRequestAsync(httpMethodName, operation, authToken).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							SendRequestState machine = this;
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

		private sealed class StartLargeFileState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Client;
			public string bucketId;
			public string fileName;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Client.StartLargeFileAsync(bucketId, fileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							StartLargeFileState machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UpdateBucketState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string bucketId;
			public string bucketType;
			public bool includeBucketInfo;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.UpdateBucketAsync(bucketId, bucketType, includeBucketInfo).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UpdateBucketState machine = this;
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

		private sealed class UploadFileState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Owner;
			public string BucketId;
			public string FileName;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = Owner.UploadFileAsync(BucketId, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UploadFileState machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class UploadPartState2 : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string MultipartFileId;
			public int PartNumber;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.UploadPartAsync(MultipartFileId, PartNumber).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UploadPartState2 machine = this;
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

		private sealed class SendFileInfoState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string FileName;
			public bool ForceSend;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.WriteFileInfoAsync(FileName, ForceSend).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							SendFileInfoState machine = this;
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

		private sealed class WaitForAuthState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.EnsureAuthorizedAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							WaitForAuthState machine = this;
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

		private sealed class DownloadFileState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string BucketId;
			public string FileName;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.DownloadFileAsync(BucketId, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							DownloadFileState machine = this;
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

		private sealed class FileExistsState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<bool> Builder;
			public B2Api Owner;
			public string FileId;
			public string FileName;
			private TaskAwaiter<bool> awaiter;

			public void MoveNext() {
				bool result;
				try {
					if (State != 0) {
						awaiter = Owner.FileExistsAsync(FileId, FileName).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							FileExistsState machine = this;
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

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class GetFileInfoState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string FileId;
			public UploadEvents RequestBody;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.GetFileInfoAsync(FileId, RequestBody).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							GetFileInfoState machine = this;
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

		private sealed class ListFileNamesState : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public int ListMode;
			public string BucketId;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Owner.ListFileNamesAsync(ListMode, BucketId).GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListFileNamesState machine = this;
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

		/// <summary>The ids of every version of a file name in a bucket (b2_list_file_versions).</summary>
		private sealed class ListFileVersionsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string BucketId2;
			public string BucketId;
			public StringList2 FileIds;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListFileVersionsStateMachine machine = this;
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
				// BucketId2 is the bucket, BucketId the file name whose versions are collected: b2_list_file_versions from that
				// name on, page by page while the next name is still the same file.
				B2Api c = Client;
				TextBuffer2 nextName = new TextBuffer2();
				TextBuffer2 nextId = new TextBuffer2();
				nextName.Set(BucketId);
				bool more;
				do {
					c.ResetRequestState();
					TextBuffer2 url = new TextBuffer2();
					c.BuildApiUrl("b2_list_file_versions", url);
					c.AddHeader("bucketId", BucketId2);
					c.AddHeader("prefix", BucketId);
					c.AddHeader("startFileName", nextName.GetText());
					c.AddHeaderIfValue("startFileId", nextId.GetText());
					await c.SendCommandAsync(url.GetText(), 1, "");
					string path = "/json/files";
					int count = 0;
					if (c.ResponseJson.HasXPath(path)) {
						c.SelectPath(path);
						count = c.GetChildCount();
					}
					for (int index = 1; index <= count; index++) {
						string item = path + "/[" + index + "]";
						if (c.Text(item + "/fileName") == BucketId) FileIds.Add(c.Text(item + "/fileId"));
					}
					more = c.Text("/json/nextFileName") == BucketId && c.Text("/json/nextFileId").Length > 0;
					if (more) nextId.Set(c.Text("/json/nextFileId"));
				} while (more);
				c.ResetRequestState();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>One page of the parts of an unfinished large file (b2_list_parts).</summary>
		private sealed class ListPartsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public string FileId;
			public int MaxPartCount;
			public bool IncludeStart;
			public ObjectList2 Parts;
			public TextBuffer2 StartPartNumber;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListPartsStateMachine machine = this;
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
				// b2_list_parts from StartPartNumber on; the parts are read by ProcessListAsync and StartPartNumber becomes the
				// answer's nextPartNumber ("" on the last page). A listing for the caller (IncludeStart) fires PartList and starts
				// its list afresh unless it continues an accumulated listing.
				B2Api c = Client;
				if (IncludeStart && (!c.AccumulatePages || StartPartNumber.Length() == 0)) Parts.Clear();
				TextBuffer2 url = new TextBuffer2();
				c.BuildApiUrl("b2_list_parts", url);
				c.AddHeader("fileId", FileId);
				c.AddHeaderIfInt(MaxPartCount > 0, "maxPartCount", MaxPartCount);
				c.AddHeaderIfValue("startPartNumber", StartPartNumber.GetText());
				await c.SendCommandAsync(url.GetText(), 1, "");
				await c.RunReadPartListAsync(IncludeStart, Parts);
				if (!await c.a("/json/nextPartNumber", true, StartPartNumber)) StartPartNumber.Clear();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads the account from the b2_authorize_account answer.</summary>
		private sealed class AuthorizeAccountStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							AuthorizeAccountStateMachine machine = this;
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
				// The answer of b2_authorize_account: the account, its token (the Authorization of every later call), the API and
				// download URLs, the bucket a restricted key may use and the recommended part size.
				B2Api c = Client;
				c.accountState.v();
				c.accountState.SetAccountId(c.Text("/json/accountId"));
				c.accountState.SetAllowedBucketId(c.Text("/json/allowed/bucketId"));
				c.accountState.SetRecommendedPartSize(c.Number("/json/recommendedPartSize"));
				c.authorizationToken.Set(c.Text("/json/authorizationToken"));
				c.apiUrl.Set(c.Text("/json/apiUrl"));
				c.downloadUrl.Set(c.Text("/json/downloadUrl"));
				c.authStage = 0;
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		private sealed class ListKeysStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = Client.ListKeysAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListKeysStateMachine machine = this;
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

		/// <summary>Reads the buckets of a b2_list_buckets answer.</summary>
		private sealed class ListBucketsStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			public bool IncludeBucketInfo;
			public bool FilterByType;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListBucketsStateMachine machine = this;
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
				// Each bucket of the answer is kept and given to BucketList; with IncludeBucketInfo its bucketInfo fields go to
				// MetadataList, and with FilterByType (a single bucket asked for) they are also kept in the file info list.
				B2Api c = Client;
				string path = "/json/buckets";
				if (!c.ResponseJson.HasXPath(path)) return;
				c.SelectPath(path);
				for (int count = c.GetChildCount(), index = 1; index <= count; index++) {
					string item = path + "/[" + index + "]";
					BucketEntry bucket = new BucketEntry(c.Text(item + "/bucketId"), c.Text(item + "/bucketName"), c.Text(item + "/bucketType"), c.Number(item + "/revision"));
					c.cwd.Add(bucket);
					c.FireBucketList(bucket.p(), bucket.b(), bucket.GetBucketType(), bucket.GetRevision());
					if (IncludeBucketInfo && c.ResponseJson.HasXPath(item + "/bucketInfo")) c.AddMetadataList(item + "/bucketInfo", bucket.b(), bucket.p(), FilterByType ? c.cwf : null);
				}
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads the files of a b2_list_file_names, b2_list_file_versions or b2_list_unfinished_large_files answer.</summary>
		private sealed class ListFilesStateMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Client;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							ListFilesStateMachine machine = this;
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
				// Each file of a listing answer is read by FileInfoReader, kept and given to FileList; with ListWithMetadata its
				// fileInfo fields go to MetadataList (the events as GetFileInfo raises them).
				B2Api c = Client;
				string path = "/json/files";
				if (!c.ResponseJson.HasXPath(path)) return;
				c.SelectPath(path);
				for (int count = c.GetChildCount(), index = 1; index <= count; index++) {
					string item = path + "/[" + index + "]";
					UploadEvents file = new UploadEvents();
					await c.ReadFileEntryAsync(item, file);
					c.cwe.Add(file);
					c.FireFileList(file.l(), file.F(), file.v(), file.e(), file.a(), file.q(), file.o(), file.D(), file.T());
					if (c.cws && c.ResponseJson.HasXPath(item + "/fileInfo")) c.AddMetadataList(item + "/fileInfo", file.v(), file.l(), null);
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads a file object of the answer (at the path Json) into a file record.</summary>
		private sealed class FileInfoReader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string Json;
			public UploadEvents Handler;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							FileInfoReader machine = this;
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
				B2Api c = Owner;
				Handler.SetFileId(c.Text(Json + "/fileId"));
				Handler.SetFileName(c.Text(Json + "/fileName"));
				Handler.SetContentType(c.Text(Json + "/contentType"));
				Handler.SetContentLength(c.Number(Json + "/contentLength"));
				Handler.SetContentSha1(c.Text(Json + "/contentSha1"));
				Handler.SetContentMd5(c.Text(Json + "/contentMd5"));
				Handler.SetUploadTimestamp(c.Number(Json + "/uploadTimestamp"));
				Handler.SetAction(c.Text(Json + "/action"));
				Handler.SetLastModified(c.Number(Json + "/fileInfo/src_last_modified_millis"));
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Reads the parts of a b2_list_parts answer into PartList (PartList events when IsFirstPage: a listing for the caller).</summary>
		private sealed class PartListLoader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public bool IsFirstPage;
			public ObjectList2 PartList;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							PartListLoader machine = this;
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
				B2Api c = Owner;
				string path = "/json/parts";
				if (!c.ResponseJson.HasXPath(path)) return;
				c.SelectPath(path);
				for (int count = c.GetChildCount(), index = 1; index <= count; index++) {
					string item = path + "/[" + index + "]";
					PartInfo2 part = new PartInfo2((int)c.Number(item + "/partNumber"), c.Text(item + "/contentSha1"), c.Number(item + "/contentLength"),
						c.Number(item + "/uploadTimestamp"), c.Text(item + "/contentMd5"));
					PartList.Add(part);
					if (IsFirstPage) c.FirePartList(part.GetPartNumber(), part.T(), part.GetContentLength(), part.GetUploadTimestamp(), part.GetContentMd5());
				}
				await Task.FromResult(0);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Gets an upload URL and its authorization token.</summary>
		private sealed class UploadUrlFetcher : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string BucketOrFileId;
			public bool IsPartUpload;
			public TextBuffer2 UrlRequest;
			public TextBuffer2 TokenRequest;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UploadUrlFetcher machine = this;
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
				// b2_get_upload_url for a bucket, or b2_get_upload_part_url for a large file: where to send the data and the token
				// that authorizes it.
				B2Api c = Owner;
				await c.pd();
				TextBuffer2 url = new TextBuffer2();
				c.BuildApiUrl(IsPartUpload ? "b2_get_upload_part_url" : "b2_get_upload_url", url);
				c.AddHeader(IsPartUpload ? "fileId" : "bucketId", BucketOrFileId);
				await c.SendCommandAsync(url.GetText(), 1, "");
				UrlRequest.Set(c.Text("/json/uploadUrl"));
				TokenRequest.Set(c.Text("/json/authorizationToken"));
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Uploads a file larger than SimpleUploadLimit as a B2 large file.</summary>
		private sealed class LargeFileUploader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public B2Api Owner;
			public string remoteName;
			public string contentType;
			public long partOffset;
			private TaskAwaiter<string> awaiter;

			public void MoveNext() {
				string result;
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							LargeFileUploader machine = this;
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
				// remoteName is the bucket, contentType the file name, partOffset the size. A large file is started (or, with
				// resume on, the saved one continued), its parts are sent fragment by fragment (SendFragmentAsync) to a part upload
				// URL, and the file is finished; the result is its id.
				B2Api c = Owner;
				string fileId;
				if (!c.DisableResume && c.resumableUploadId.Length() > 0 && c.resumablePartNumber > 0) {
					fileId = c.resumableUploadId.GetText();
				} else {
					fileId = await c.StartLargeFileAsync(remoteName, contentType);
					c.resumableUploadId.Set(fileId);
					c.resumablePartNumber = 1;
					c.partUploadToken.Clear();
					c.partUploadUrl.Clear();
				}
				if (c.FragmentBufferSize <= 0) {
					long recommended = c.accountState.GetRecommendedPartSize();
					c.FragmentBufferSize = (int)Math.Min(int.MaxValue, Math.Max(5242880L, recommended > 0 ? recommended : 104857600L));
				}
				if (c.partUploadUrl.Length() == 0 || c.partUploadToken.Length() == 0) await c.RunFetchUploadUrlAsync(fileId, true, c.partUploadUrl, c.partUploadToken);
				c.StartByte = (long)(c.resumablePartNumber - 1) * c.FragmentBufferSize;
				await c.TransferFileAsync(partOffset, c.bufferedData, "");
				await c.FinishLargeFileAsync(fileId);
				c.resumablePartNumber = 0;
				c.resumableUploadId.Clear();
				c.partUploadToken.Clear();
				c.partUploadUrl.Clear();
				return fileId;
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Uploads a whole file (or one part) to an upload URL.</summary>
		private sealed class SmallFileUploader : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public string fileName;
			public string contentType;
			public bool preserveTimestamp;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							SmallFileUploader machine = this;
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
				// fileName is the upload URL and contentType its token: the data (the local file, else the buffered data) is
				// POSTed there with its SHA-1; with preserveTimestamp the answer (the new file) is read.
				B2Api c = Owner;
				byte[] data = c.GetLocalFile().Length > 0 ? System.IO.File.ReadAllBytes(c.GetLocalFile()) : c.bufferedData.GetBytes();
				using (System.Security.Cryptography.SHA1 sha1 = System.Security.Cryptography.SHA1.Create())
					c.AddRequestHeader("X-Bz-Content-Sha1", RequestSigner.Hex(sha1.ComputeHash(data)));
				c.SetUploadAuthorization(contentType);
				await c.WriteBytesAsync(fileName, 2, data, data.Length, preserveTimestamp);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}

		/// <summary>Sends one fragment of a large file (TransferBase.SendFragmentAsync).</summary>
		private sealed class UploadRetrier : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public B2Api Owner;
			public ByteBuffer2 Options;
			public long Offset;
			private TaskAwaiter awaiter;

			public void MoveNext() {
				try {
					if (State != 0) {
						awaiter = RunAsync().GetAwaiter();
						if (!awaiter.IsCompleted) {
							State = 0;
							UploadRetrier machine = this;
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
				// One fragment of a large file, sent as the next part with its SHA-1. An expired or busy part URL (702) is
				// replaced by a new one and the part sent again, up to three times.
				B2Api c = Owner;
				string sha1Hex;
				using (System.Security.Cryptography.SHA1 sha1 = System.Security.Cryptography.SHA1.Create())
					sha1Hex = RequestSigner.Hex(sha1.ComputeHash(Options.GetBuffer(), 0, Options.GetLength()));
				for (int attempt = 1; ; attempt++) {
					try {
						await c.WriteBytesAsync(Options, sha1Hex);
						return;
					} catch (ApiException error) {
						if (error.GetCode() != 702 || attempt >= 3) throw;
					}
					await c.RunFetchUploadUrlAsync(c.resumableUploadId.GetText(), true, c.partUploadUrl, c.partUploadToken);
				}
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
				// A class machine is not boxed: the builder keeps this instance itself.
			}
		}
	}
}
