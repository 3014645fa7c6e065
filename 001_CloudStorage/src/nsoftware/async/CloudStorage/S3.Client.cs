/*
 * Connects the S3 component to its S3RestClient. Each property forwards to obj and rethrows the
 * client's ApiException as CloudStorageS3Exception. Each public Fire method raises its event
 * synchronously on the calling thread, and invokes nothing when no handler is attached.
 * ListObjects starts a ListObjectsMachine through an AsyncTaskMethodBuilder. All the machine
 * classes follow one pattern: MoveNext runs the machine's Run, mostly a single call on _this.obj,
 * then sets _state to -2 and completes the builder's task with the result or the wrapped
 * exception. The caller's cancellation token is copied into the machine and handed on to the
 * client's async calls that take one.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>The S3 component's other half: the client behind it (obj), the settings that the calls take, its events,
	/// ListObjects, and the state machines that its calls start.</summary>
	public partial class S3 {
		/// <summary>
		/// Created in the constructor with this S3 passed in, and never replaced. Each property
		/// below reads or writes the client's state rather than a field of S3, and each machine
		/// reaches the client through _this.obj.
		/// </summary>
		internal readonly S3RestClient obj;

		public S3() { obj = new S3RestClient(this); }
		/// <summary>
		/// A null container is skipped, so the component is then only created, not registered.
		/// </summary>
		public S3(IContainer container) : this() { container?.Add(this); }

		/// <summary>The key id that signs the requests.</summary>
		[DefaultValue("")]
		public string AccessKey {
			// Both accessors convert the client's ApiException to CloudStorageS3Exception, and any
			// other exception passes through unchanged. Every property in this file follows the
			// same pattern.
			get { try { return obj.GetAccessKey(); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
			set { try { obj.SetAccessKey(value); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		/// <summary>The bucket of the bucket and object calls.</summary>
		[DefaultValue("")]
		public string Bucket {
			get { try { return obj.GetBucket(); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
			set { try { obj.SetBucket(value); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		/// <summary>The file that GetObject writes and CreateObject/AppendObject send; empty: ObjectData is used.</summary>
		[DefaultValue("")]
		public string LocalFile {
			get { try { return obj.GetLocalFile(); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
			set { try { obj.SetLocalFile(value); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		/// <summary>The content that GetObject returns and CreateObject/AppendObject send when LocalFile is empty.</summary>
		[Browsable(false)]
		public byte[] ObjectData {
			get { try { return obj.GetObjectData(); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
			set { try { obj.SetObjectData(value); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		/// <summary>The objects that ListObjects (or the uploads that ListMultipartUploads) returned.</summary>
		[Browsable(false)]
		public S3ObjectList Objects {
			// Each read builds a new S3ObjectList around what obj.Objects() returns, so two reads
			// give two distinct wrapper objects. ParsedHeaders does the same with HeaderList.
			get { try { return new S3ObjectList(obj.Objects(), true); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		/// <summary>The headers of the last response (GetObjectInfo: the object's).</summary>
		[Browsable(false)]
		public HeaderList ParsedHeaders {
			get { try { return new HeaderList(obj.ParsedHeaders(), true); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		/// <summary>Whether GetObject may replace an existing LocalFile.</summary>
		[DefaultValue(false)]
		public bool Overwrite {
			get { try { return obj.GetOverwrite(); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
			set { try { obj.SetOverwrite(value); } catch (ApiException ex) { throw new CloudStorageS3Exception(ex); } }
		}

		public event EventHandler<S3EndTransferEventArgs> OnEndTransfer;
		/// <summary>
		/// Runs the handlers synchronously on the calling thread. With no subscriber, the ?. skips
		/// the whole call, including building the args object. The other Fire methods follow the
		/// same pattern.
		/// </summary>
		public void FireEndTransfer(int direction) { OnEndTransfer?.Invoke(this, new S3EndTransferEventArgs(direction)); }
		public event EventHandler<S3ErrorEventArgs> OnError;
		public void FireError(int errorCode, string description) { OnError?.Invoke(this, new S3ErrorEventArgs(errorCode, description)); }
		public event EventHandler<S3HeaderEventArgs> OnHeader;
		public void FireHeader(string field, string value) { OnHeader?.Invoke(this, new S3HeaderEventArgs(field, value)); }
		public event EventHandler<S3LogEventArgs> OnLog;
		public void FireLog(int logLevel, string message, string logType) { OnLog?.Invoke(this, new S3LogEventArgs(logLevel, message, logType)); }
		public event EventHandler<S3ProgressEventArgs> OnProgress;
		public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) { OnProgress?.Invoke(this, new S3ProgressEventArgs(direction, bytesTransferred, totalBytes, percentDone)); }
		public event EventHandler<S3StartTransferEventArgs> OnStartTransfer;
		public void FireStartTransfer(int direction) { OnStartTransfer?.Invoke(this, new S3StartTransferEventArgs(direction)); }
		public event EventHandler<S3TransferEventArgs> OnTransfer;
		public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) { OnTransfer?.Invoke(this, new S3TransferEventArgs(direction, bytesTransferred, percentDone, text)); }
		public event EventHandler<S3SSLServerAuthenticationEventArgs> OnSSLServerAuthentication;
		/// <summary>
		/// accept is a one-element in/out slot. Its first entry seeds e.Accept, and after the
		/// handlers run, the value left in e.Accept is written back for the caller. With no
		/// handler, the original value comes back unchanged; an empty array throws
		/// IndexOutOfRangeException.
		/// </summary>
		public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			S3SSLServerAuthenticationEventArgs e = new S3SSLServerAuthenticationEventArgs(certEncoded, certSubject, certIssuer, status, accept[0]);
			OnSSLServerAuthentication?.Invoke(this, e);
			accept[0] = e.Accept;
		}
		public event EventHandler<S3SSLStatusEventArgs> OnSSLStatus;
		public void FireSSLStatus(string message) { OnSSLStatus?.Invoke(this, new S3SSLStatusEventArgs(message)); }
		public event EventHandler<S3BucketListEventArgs> OnBucketList;
		/// <summary>
		/// ListBucketsMachine hands this method to the client as a delegate, so it runs wherever
		/// the client invokes that callback.
		/// </summary>
		public void FireBucketList(string bucketName, string creationDate) { OnBucketList?.Invoke(this, new S3BucketListEventArgs(bucketName, creationDate)); }

		[AsyncStateMachine(typeof(ListObjectsMachine))]
		public System.Threading.Tasks.Task ListObjects(System.Threading.CancellationToken cancellationToken) {
			ListObjectsMachine stateMachine = new ListObjectsMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			// -1 marks the call as still running; RunAsync sets -2 once the task is completed,
			// whether with a result or with an exception.
			stateMachine._state = -1;
			// Start calls MoveNext on this thread, so the client call begins before ListObjects
			// returns. The machine is a class, so the builder read on the next line is the same
			// field that RunAsync completes, and the task returned is the one the caller will see
			// finish.
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>Base of the call machines: MoveNext runs the call; the client's ApiException reaches the caller as
		/// CloudStorageS3Exception.</summary>
		private abstract class MachineBase : IAsyncStateMachine {
			public int _state;
			public S3 _this;
			/// <summary>
			/// Copied from the caller and handed on only to the client calls that accept a token.
			/// </summary>
			public System.Threading.CancellationToken cancellationToken;

			/// <summary>
			/// The task of RunAsync is discarded; the caller learns the outcome only through the
			/// builder, which RunAsync completes.
			/// </summary>
			void IAsyncStateMachine.MoveNext() { _ = RunAsync(); }
			protected abstract Task RunAsync();
			/// <summary>
			/// Only ApiException is converted. An OperationCanceledException keeps its type, and
			/// SetException then leaves the builder's task cancelled rather than faulted.
			/// </summary>
			protected static Exception Wrap(Exception ex) { return ex is ApiException api ? new CloudStorageS3Exception(api) : ex; }
			/// <summary>
			/// Left empty: the machines are classes, so the builder has no boxed copy to re-attach.
			/// </summary>
			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
			}
		}

		private abstract class Machine : MachineBase {
			public AsyncTaskMethodBuilder _builder;
			protected abstract Task Run();

			protected override async Task RunAsync() {
				// The builder's task is made here, on the starting thread, before the call can finish on another.
				_ = _builder.Task;
				try {
					// Run() is called inside the try, so a synchronous throw, as from AddMetadata
					// or Config, is caught just like a faulted task.
					await Run();
				} catch (Exception ex) {
					// _state is set before the task completes, so code resumed by the completion
					// already sees -2.
					_state = -2;
					_builder.SetException(Wrap(ex));
					return;
				}
				_state = -2;
				_builder.SetResult();
			}
		}

		private abstract class Machine<T> : MachineBase {
			public AsyncTaskMethodBuilder<T> _builder;
			protected abstract Task<T> Run();

			protected override async Task RunAsync() {
				// Touched first for the same reason as in Machine.RunAsync.
				_ = _builder.Task;
				T result;
				try {
					// result is assigned only on success; the catch path returns before SetResult.
					result = await Run();
				} catch (Exception ex) {
					_state = -2;
					_builder.SetException(Wrap(ex));
					return;
				}
				_state = -2;
				_builder.SetResult(result);
			}
		}

		private sealed class AbortMultipartUploadMachine : Machine {
			/// <summary>
			/// Fields such as these must be set before Start, because Start runs MoveNext, and with
			/// it Run, at once.
			/// </summary>
			public string objectName;
			public string uploadId;
			protected override Task Run() { return _this.obj.AbortMultipartUploadAsync(objectName, uploadId, cancellationToken); }
		}

		private sealed class AddMetadataMachine : Machine {
			public string name;
			public string value;
			/// <summary>
			/// The client call is synchronous and Task.CompletedTask is returned, so the await in
			/// RunAsync continues at once and the task completes during Start.
			/// </summary>
			protected override Task Run() { _this.obj.AddMetadata(name, value); return Task.CompletedTask; }
		}

		private sealed class AddQueryParamMachine : Machine {
			public string name;
			public string value;
			protected override Task Run() { _this.obj.AddQueryParam(name, value); return Task.CompletedTask; }
		}

		private sealed class AppendObjectMachine : Machine {
			public string objectName;
			protected override Task Run() { return _this.obj.AppendObjectAsync(objectName, cancellationToken); }
		}

		private sealed class BucketExistsMachine : Machine<bool> {
			protected override Task<bool> Run() { return _this.obj.BucketExistsAsync(cancellationToken); }
		}

		private sealed class CheckVersioningEnabledMachine : Machine<bool> {
			protected override Task<bool> Run() { return _this.obj.CheckVersioningEnabledAsync(cancellationToken); }
		}

		private sealed class CompleteMultipartUploadMachine : Machine {
			public string objectName;
			public string uploadId;
			protected override Task Run() { return _this.obj.CompleteMultipartUploadAsync(objectName, uploadId, cancellationToken); }
		}

		private sealed class ConfigMachine : Machine<string> {
			public string configurationString;
			/// <summary>
			/// Config's return value becomes the machine's result through Task.FromResult. A throw
			/// from Config happens before FromResult and reaches the catch in RunAsync.
			/// </summary>
			protected override Task<string> Run() { return Task.FromResult(_this.obj.Config(configurationString)); }
		}

		private sealed class CopyObjectMachine : Machine {
			public string srcObjectName;
			public string destBucket;
			public string destObjectName;
			protected override Task Run() { return _this.obj.CopyObjectAsync(srcObjectName, destBucket, destObjectName, cancellationToken); }
		}

		private sealed class CopyPartMachine : Machine {
			public string srcObjectName;
			public string destBucket;
			public string destObjectName;
			public int destPartNumber;
			public string destUploadId;
			protected override Task Run() { return _this.obj.CopyPartAsync(srcObjectName, destBucket, destObjectName, destPartNumber, destUploadId, cancellationToken); }
		}

		private sealed class CreateBucketMachine : Machine {
			protected override Task Run() { return _this.obj.CreateBucketAsync(cancellationToken); }
		}

		private sealed class CreateObjectMachine : Machine {
			public string objectName;
			protected override Task Run() { return _this.obj.CreateObjectAsync(objectName, cancellationToken); }
		}

		private sealed class DeleteBucketMachine : Machine {
			protected override Task Run() { return _this.obj.DeleteBucketAsync(cancellationToken); }
		}

		private sealed class DeleteObjectMachine : Machine {
			public string objectName;
			protected override Task Run() { return _this.obj.DeleteObjectAsync(objectName, cancellationToken); }
		}

		private sealed class DisableVersioningMachine : Machine {
			/// <summary>
			/// Both versioning machines call SetVersioningAsync and differ only in the flag: false
			/// here, true in EnableVersioningMachine.
			/// </summary>
			protected override Task Run() { return _this.obj.SetVersioningAsync(false, cancellationToken); }
		}

		private sealed class DoEventsMachine : Machine {
			/// <summary>Yields once, so that the events and continuations waiting for this thread run.</summary>
			protected override Task Run() { return YieldAsync(); }
			private static async Task YieldAsync() { await Task.Yield(); }
		}

		private sealed class EnableVersioningMachine : Machine {
			protected override Task Run() { return _this.obj.SetVersioningAsync(true, cancellationToken); }
		}

		private sealed class GetBucketLocationMachine : Machine<string> {
			protected override Task<string> Run() { return _this.obj.GetBucketLocationAsync(cancellationToken); }
		}

		private sealed class GetLinkMachine : Machine<string> {
			public string objectName;
			public int expires;
			/// <summary>
			/// As in ConfigMachine, the client call is synchronous and its return value becomes the
			/// result.
			/// </summary>
			protected override Task<string> Run() { return Task.FromResult(_this.obj.GetLink(objectName, expires)); }
		}

		private sealed class GetObjectMachine : Machine {
			public string objectName;
			protected override Task Run() { return _this.obj.GetObjectAsync(objectName, cancellationToken); }
		}

		private sealed class GetObjectInfoMachine : Machine {
			public string objectName;
			protected override Task Run() { return _this.obj.GetObjectInfoAsync(objectName, cancellationToken); }
		}

		private sealed class InterruptMachine : Machine {
			protected override Task Run() { _this.obj.Interrupt(); return Task.CompletedTask; }
		}

		private sealed class ListBucketsMachine : Machine {
			/// <summary>
			/// Passes FireBucketList as the callback, so the buckets the client reports surface as
			/// OnBucketList events during the call.
			/// </summary>
			protected override Task Run() { return _this.obj.ListBucketsAsync(_this.FireBucketList, cancellationToken); }
		}

		private sealed class ListMultipartUploadsMachine : Machine {
			protected override Task Run() { return _this.obj.ListMultipartUploadsAsync(cancellationToken); }
		}

		private sealed class ListObjectsMachine : Machine {
			protected override Task Run() { return _this.obj.ListObjectsAsync(cancellationToken); }
		}
	}
}
