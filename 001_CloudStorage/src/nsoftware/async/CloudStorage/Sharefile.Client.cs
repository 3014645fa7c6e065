/*
 * Connects the Sharefile component to its ShareFileClient. The Fire methods build event-args
 * objects, tagging most of them with the client's charset, and pass them to Raise. Raise runs the
 * handlers directly or through InvokeEvent, and turns a handler's exception into an error the
 * client keeps as pending. The item calls await the client's async methods and rethrow its
 * ApiException as CloudStorageSharefileException, which also receives obj. The Error event keeps
 * its handlers in nxs under a lock, while the other events declared here are field-like.
 */
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using CloudStorage;

namespace nsoftware.@async.CloudStorage {
	/// <summary>
	/// The Sharefile component's other half: the ShareFile client behind it (obj, a ShareFileClient), its event
	/// fields and the events the present half does not declare, and the item calls.
	/// </summary>
	public partial class Sharefile {
		/// <summary>
		/// Built in the constructor with this component passed as both arguments; Charset, Raise
		/// and the item calls all go through it.
		/// </summary>
		internal readonly ShareFileClient obj;
		/// <summary>
		/// While null, Raise runs handlers directly on the raising thread.
		/// </summary>
		private System.Threading.SynchronizationContext invoker;
		private readonly object syncObj = new object();
		/// <summary>
		/// Backing delegate of OnError. FireError reads it without the lock, which holds up because
		/// Combine and Remove return new delegates instead of changing the stored one.
		/// </summary>
		private EventHandler<SharefileErrorEventArgs> nxs;
		private EventHandler<SharefileProgressEventArgs> nxz;
		private EventHandler<SharefileSSLServerAuthenticationEventArgs> nya;
		private EventHandler<SharefileSSLStatusEventArgs> nyb;
		private EventHandler<SharefileStartTransferEventArgs> nyc;
		private EventHandler<SharefileTransferEventArgs> nyd;
		private EventHandler<SharefileUserListEventArgs> nye;

		public Sharefile() { obj = new ShareFileClient(this, this); }
		public Sharefile(IContainer container) : this() { container?.Add(this); }

		[Description("Fires when an error occurs inside an event handler.")]
		public event EventHandler<SharefileErrorEventArgs> OnError {
			// The lock keeps two threads that subscribe at once from both combining with the same
			// old value and losing a handler. Removing a handler that was never added leaves nxs
			// as it was.
			add { lock (syncObj) { nxs = (EventHandler<SharefileErrorEventArgs>)Delegate.Combine(nxs, value); } }
			remove { lock (syncObj) { nxs = (EventHandler<SharefileErrorEventArgs>)Delegate.Remove(nxs, value); } }
		}
		[Description("Fires once for each item of a listing, a search or an item's details.")]
		public event EventHandler<SharefileItemListEventArgs> OnItemList;
		[Description("Fires once for each share link of a listing, and for a new link.")]
		public event EventHandler<SharefileLinkListEventArgs> OnLinkList;
		[Description("Fires once for each permission of a listing.")]
		public event EventHandler<SharefilePermissionListEventArgs> OnPermissionList;
		[Description("Fires when a transfer ends.")]
		public event EventHandler<SharefileEndTransferEventArgs> OnEndTransfer;
		[Description("Fires after each chunk of a resumable upload.")]
		public event EventHandler<SharefileFragmentCompleteEventArgs> OnFragmentComplete;
		[Description("Fires once for each header of a response.")]
		public event EventHandler<SharefileHeaderEventArgs> OnHeader;
		[Description("Fires once for each log message.")]
		public event EventHandler<SharefileLogEventArgs> OnLog;

		/// <summary>Raises an event as the present half does: through InvokeThrough's context when it is another one;
		/// a handler's exception goes to the Error event and to the client.</summary>
		private void Raise<T>(EventHandler<T> handler, T e, string name) where T : EventArgs {
			// No handler: nothing runs and no error is recorded.
			if (handler == null) return;
			try {
				// InvokeEvent is used only when a context is set and the current one differs; on
				// that context, or with none set, handlers run inline.
				if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
					InvokeEvent(handler, e);
				} else {
					handler(this, e);
				}
			} catch (Exception ex) {
				// Example: a Log handler that throws "boom" gives code -1 and the text "An
				// unhandled error occurred in the Log event handler: boom". The exception is not
				// rethrown, so the Fire method still returns. Instead it goes to ReportEventError
				// and stays with the client as its pending error.
				ApiException err = new ApiException(ex, -1, "An unhandled error occurred in the " + name + " event handler: " + ex.Message);
				ReportEventError(err);
				obj.SetPendingError(err);
			}
		}

		/// <summary>
		/// Read anew for each event, so the args carry whatever charset the client holds when the
		/// event fires.
		/// </summary>
		private string Charset() { return ((CharsetHolder)obj).C(); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireItemList(string itemId, string name, string parentId, string path, string creatorFirstName, int itemType, string creatorLastName, string creationDate, string description, string expirationDate, long size) {
			// The early return skips building the args and reading Charset when no one listens;
			// Raise repeats the null check.
			if (OnItemList == null) return;
			Raise(OnItemList, new SharefileItemListEventArgs { Charset = Charset(), _ItemId = itemId, _Name = name, _ParentId = parentId, _Path = path, _CreatorFirstName = creatorFirstName, _ItemType = itemType, _CreatorLastName = creatorLastName, _CreationDate = creationDate, _Description = description, _ExpirationDate = expirationDate, _Size = size }, "ItemList");
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireLinkList(string linkId, string title, string uri, int shareType, int accessLevel, string expirationDate, string creationDate, bool viewOnly, int maxDownloads, int totalDownloads, bool notifyOnUse) {
			if (OnLinkList == null) return;
			Raise(OnLinkList, new SharefileLinkListEventArgs { Charset = Charset(), _LinkId = linkId, _Title = title, _Uri = uri, _ShareType = shareType, _AccessLevel = accessLevel, _ExpirationDate = expirationDate, _CreationDate = creationDate, _ViewOnly = viewOnly, _MaxDownloads = maxDownloads, _TotalDownloads = totalDownloads, _NotifyOnUse = notifyOnUse }, "LinkList");
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FirePermissionList(string itemId, string userId, bool canDelete, bool canDownload, bool canManagePermissions, bool canUpload, bool canView, bool isOwner, bool notifyOnDownload, bool notifyOnUpload) {
			if (OnPermissionList == null) return;
			Raise(OnPermissionList, new SharefilePermissionListEventArgs { Charset = Charset(), _ItemId = itemId, _UserId = userId, _CanDelete = canDelete, _CanDownload = canDownload, _CanManagePermissions = canManagePermissions, _CanUpload = canUpload, _CanView = canView, _IsOwner = isOwner, _NotifyOnDownload = notifyOnDownload, _NotifyOnUpload = notifyOnUpload }, "PermissionList");
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireEndTransfer(int direction) {
			if (OnEndTransfer == null) return;
			Raise(OnEndTransfer, new SharefileEndTransferEventArgs { Charset = Charset(), _Direction = direction }, "EndTransfer");
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireError(int errorCode, string description) {
			if (nxs == null) return;
			// Unlike the other Fire methods, this one sets no Charset, so the args keep null
			// there.
			Raise(nxs, new SharefileErrorEventArgs { _ErrorCode = errorCode, _Description = description }, "Error");
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt) {
			if (OnFragmentComplete == null) return;
			// interrupt is a one-element in/out slot. Its entry seeds e.Interrupt, and the value
			// left after the handlers is copied back, even when Raise swallowed a handler's
			// exception.
			SharefileFragmentCompleteEventArgs e = new SharefileFragmentCompleteEventArgs { Charset = Charset(), _FragmentNumber = fragmentNumber, _FragmentCount = fragmentCount, _Interrupt = interrupt[0] };
			Raise(OnFragmentComplete, e, "FragmentComplete");
			interrupt[0] = e.Interrupt;
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireHeader(string field, string value) {
			if (OnHeader == null) return;
			Raise(OnHeader, new SharefileHeaderEventArgs { Charset = Charset(), _Field = field, _Value = value }, "Header");
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireLog(int logLevel, string message, string logType) {
			if (OnLog == null) return;
			Raise(OnLog, new SharefileLogEventArgs { Charset = Charset(), _LogLevel = logLevel, _Message = message, _LogType = logType }, "Log");
		}

		/// <summary>
		/// Only ApiException is converted; other exceptions, cancellation included, pass through as
		/// they are. call() runs inside the try, so a synchronous throw is converted too.
		/// </summary>
		private async Task Call(Func<Task> call) {
			try {
				await call();
			} catch (ApiException ex) {
				throw new CloudStorageSharefileException(ex, obj);
			}
		}

		/// <summary>Lists a folder's items ("home" the user's root): OnItemList, Items.</summary>
		public Task ListItems(string folderId) { return Call(() => obj.ListItemsAsync(folderId)); }
		/// <summary>Reads an item's details: OnItemList, Items.</summary>
		public Task GetItemInfo(string itemId) { return Call(() => obj.GetItemInfoAsync(itemId)); }
		/// <summary>Uploads LocalFile (else ItemData) into a folder as fileName; returns the new item's id.</summary>
		public async Task<string> UploadFile(string fileName, string folderId) {
			// Same conversion as Call, written out here because Call takes only a task without a
			// result.
			try {
				return await obj.UploadFileAsync(fileName, folderId);
			} catch (ApiException ex) {
				throw new CloudStorageSharefileException(ex, obj);
			}
		}
		/// <summary>Downloads a file item to LocalFile, else into ItemData.</summary>
		public Task DownloadFile(string itemId) { return Call(() => obj.DownloadFileAsync(itemId)); }
		/// <summary>Deletes an item.</summary>
		public Task DeleteItem(string itemId) { return Call(() => obj.DeleteItemAsync(itemId)); }
	}
}
