/*
 * Wraps a CloudStorage.S3RestClient for callers that await. Settings pass straight to the client,
 * and each call runs on a thread-pool thread through Task.Run. The client receives the component
 * when it is built, and the public Fire methods raise the events on whatever thread calls them.
 * Every property accessor and every call turns the client's ApiException into
 * CloudStorageAmazons3Exception, so callers catch one type, while other exceptions pass through
 * unchanged.
 */
using System;
using System.ComponentModel;

namespace nsoftware.async.CloudStorage {
	/// <summary>The Amazons3 component's other half: the client behind it (obj), the settings that the calls take, its
	/// events, and the calls ListBuckets, ListObjects, GetObjectInfo and Interrupt.</summary>
	public partial class Amazons3 {
		/// <summary>
		/// Created in the parameterless constructor and never replaced, so each component owns
		/// exactly one client for its lifetime.
		/// </summary>
		internal readonly global::CloudStorage.S3RestClient obj;

		/// <summary>
		/// Passes this component to the client, which is how the client can reach the public Fire
		/// methods below.
		/// </summary>
		public Amazons3() { obj = new global::CloudStorage.S3RestClient(this); }
		/// <summary>
		/// Chains to the parameterless constructor so obj exists before the component joins the
		/// container; a null container is skipped.
		/// </summary>
		public Amazons3(IContainer container) : this() { container?.Add(this); }

		/// <summary>The key id that signs the requests.</summary>
		[DefaultValue("")]
		public string AccessKey {
			// A failing get or set surfaces as CloudStorageAmazons3Exception wrapping the
			// ApiException, the same as the calls below.
			get { try { return obj.GetAccessKey(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
			set { try { obj.SetAccessKey(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
		}

		/// <summary>The bucket of the bucket and object calls.</summary>
		[DefaultValue("")]
		public string Bucket {
			get { try { return obj.GetBucket(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
			set { try { obj.SetBucket(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
		}

		/// <summary>The file that GetObject writes and CreateObject/AppendObject send; empty: ObjectData is used.</summary>
		[DefaultValue("")]
		public string LocalFile {
			get { try { return obj.GetLocalFile(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
			set { try { obj.SetLocalFile(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
		}

		/// <summary>The content that GetObject returns and CreateObject/AppendObject send when LocalFile is empty.</summary>
		[Browsable(false)]
		public byte[] ObjectData {
			get { try { return obj.GetObjectData(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
			set { try { obj.SetObjectData(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
		}

		public event EventHandler<Amazons3EndTransferEventArgs> OnEndTransfer;
		/// <summary>
		/// The Fire methods are public so code holding the component can raise the events; each one
		/// does nothing when no handler is attached.
		/// </summary>
		public void FireEndTransfer(int direction) { OnEndTransfer?.Invoke(this, new Amazons3EndTransferEventArgs(direction)); }
		public event EventHandler<Amazons3ErrorEventArgs> OnError;
		public void FireError(int errorCode, string description) { OnError?.Invoke(this, new Amazons3ErrorEventArgs(errorCode, description)); }
		public event EventHandler<Amazons3HeaderEventArgs> OnHeader;
		public void FireHeader(string field, string value) { OnHeader?.Invoke(this, new Amazons3HeaderEventArgs(field, value)); }
		public event EventHandler<Amazons3LogEventArgs> OnLog;
		public void FireLog(int logLevel, string message, string logType) { OnLog?.Invoke(this, new Amazons3LogEventArgs(logLevel, message, logType)); }
		public event EventHandler<Amazons3ProgressEventArgs> OnProgress;
		public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) { OnProgress?.Invoke(this, new Amazons3ProgressEventArgs(direction, bytesTransferred, totalBytes, percentDone)); }
		public event EventHandler<Amazons3StartTransferEventArgs> OnStartTransfer;
		public void FireStartTransfer(int direction) { OnStartTransfer?.Invoke(this, new Amazons3StartTransferEventArgs(direction)); }
		public event EventHandler<Amazons3TransferEventArgs> OnTransfer;
		public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) { OnTransfer?.Invoke(this, new Amazons3TransferEventArgs(direction, bytesTransferred, percentDone, text)); }
		public event EventHandler<Amazons3SSLServerAuthenticationEventArgs> OnSSLServerAuthentication;
		/// <summary>
		/// accept is a one-element array used as an in/out flag. accept[0] seeds e.Accept, and
		/// whatever the handlers leave there is written back. For example, if accept[0] is false
		/// and a handler sets Accept to true, accept[0] becomes true; with no handler the value
		/// comes back unchanged.
		/// </summary>
		public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			Amazons3SSLServerAuthenticationEventArgs e = new Amazons3SSLServerAuthenticationEventArgs(certEncoded, certSubject, certIssuer, status, accept[0]);
			OnSSLServerAuthentication?.Invoke(this, e);
			accept[0] = e.Accept;
		}
		public event EventHandler<Amazons3SSLStatusEventArgs> OnSSLStatus;
		public void FireSSLStatus(string message) { OnSSLStatus?.Invoke(this, new Amazons3SSLStatusEventArgs(message)); }
		public event EventHandler<nsoftware.CloudStorage.Amazons3BucketListEventArgs> OnBucketList;
		/// <summary>
		/// creationDate is dropped, because the shared Amazons3BucketListEventArgs carries only the
		/// name.
		/// </summary>
		public void FireBucketList(string bucketName, string creationDate) { OnBucketList?.Invoke(this, new nsoftware.CloudStorage.Amazons3BucketListEventArgs(bucketName)); }

		/// <summary>Lists the account's buckets: OnBucketList fires once for each.</summary>
		public System.Threading.Tasks.Task ListBuckets() {
			// The token-less overloads pass CancellationToken.None, so those calls cannot be
			// cancelled.
			return ListBuckets(System.Threading.CancellationToken.None);
		}

		public async System.Threading.Tasks.Task ListBuckets(System.Threading.CancellationToken cancellationToken) {
			// Task.Run checks the token only before the delegate starts; once obj.ListBuckets is
			// running, cancelling does not stop it. FireBucketList is handed to the client as the
			// callback, so OnBucketList handlers run on the pool thread.
			await System.Threading.Tasks.Task.Run(() => Call(() => obj.ListBuckets(FireBucketList)), cancellationToken);
		}

		/// <summary>Lists the bucket's objects into Objects.</summary>
		public System.Threading.Tasks.Task ListObjects() {
			return ListObjects(System.Threading.CancellationToken.None);
		}

		public async System.Threading.Tasks.Task ListObjects(System.Threading.CancellationToken cancellationToken) {
			// Passed as a method group, so obj.ListObjects is called here with no arguments.
			await System.Threading.Tasks.Task.Run(() => Call(obj.ListObjects), cancellationToken);
		}

		/// <summary>
		/// GetObjectInfo has only the overload that takes a token; pass CancellationToken.None to
		/// go without one.
		/// </summary>
		public async System.Threading.Tasks.Task GetObjectInfo(string objectName, System.Threading.CancellationToken cancellationToken) {
			await System.Threading.Tasks.Task.Run(() => Call(() => obj.GetObjectInfo(objectName)), cancellationToken);
		}

		/// <summary>Stops the call in progress.</summary>
		public System.Threading.Tasks.Task Interrupt() {
			return Interrupt(System.Threading.CancellationToken.None);
		}

		public async System.Threading.Tasks.Task Interrupt(System.Threading.CancellationToken cancellationToken) {
			// Runs on its own pool thread, so it can start while another call's task is still
			// running on a different thread.
			await System.Threading.Tasks.Task.Run(() => Call(obj.Interrupt), cancellationToken);
		}

		/// <summary>
		/// Only ApiException is translated; any other exception, including one thrown by an event
		/// handler during the call, propagates unchanged out of the awaited task.
		/// </summary>
		private static void Call(Action call) {
			try { call(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); }
		}

		/// <summary>
		/// Does the same translation for calls that return a value, and passes the result through.
		/// </summary>
		private static T Call<T>(Func<T> call) {
			try { return call(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); }
		}
	}
}
