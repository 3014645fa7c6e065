/*
 * Wraps an inner object, obj, as a ShareFile client component: it raises transfer, TLS and
 * user-list events and forwards configuration properties to obj. Each Fire method returns at once
 * when no handler is subscribed. Otherwise it fills an event-args object, including obj's charset,
 * and calls the handlers. It calls them directly, or posts them to the InvokeThrough
 * SynchronizationContext and waits. A handler's exception never leaves a Fire method as is: it
 * becomes an ApiException with code -1, goes to the error event and is passed to
 * obj.SetPendingError. Most properties hand their value to obj and rethrow its ApiException as
 * CloudStorageSharefileException.
 */
using System;
using System.ComponentModel;
using CloudStorage;

namespace nsoftware.@async.CloudStorage {
    public partial class Sharefile : Component, IItemOperations, ICertificateHolder, ICloudClient {
		#region Event-handler declarations
        
		/// <summary>
		/// Fires during an upload or download to indicate transfer progress.
		/// </summary>
		[Description("Fires during an upload or download to indicate transfer progress.")]
		public event EventHandler<SharefileProgressEventArgs> OnProgress {
			// Delegate.Combine returns a new delegate rather than changing the stored one, so the
			// read-and-replace is done under syncObj; without the lock, two threads subscribing at
			// once could drop one of the handlers.
			add { lock (syncObj) { nxz = (EventHandler<SharefileProgressEventArgs>)Delegate.Combine(nxz, value); } }
			// Delegate.Remove returns null once the last handler is removed, and the null field is
			// what makes FireProgress skip building event args.
			remove { lock (syncObj) { nxz = (EventHandler<SharefileProgressEventArgs>)Delegate.Remove(nxz, value); } }
		}

		/// <summary>
		/// Fires during an upload or download to indicate transfer progress.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
			// When nothing is subscribed, no args object is built and nothing reaches obj.
			if (nxz != null) {
				SharefileProgressEventArgs e = new SharefileProgressEventArgs();
				// Sets the same charset that ItemData uses for its byte and string conversions, so
				// the args use the component's current character set.
				e.Charset = ((CharsetHolder)obj).C();
				e._Direction = direction;
				e._BytesTransferred = bytesTransferred;
				e._TotalBytes = totalBytes;
				e._PercentDone = percentDone;
				try {
					// Marshals only when a context is set and the firing thread is not already
					// running in it. InvokeEvent posts the call and then waits for it, so a direct
					// call is used when the thread is already in that context.
					if (invoker != null && invoker != System.Threading.SynchronizationContext.Current) {
						InvokeEvent(nxz, e);
					}
					else {
						nxz(this, e);
					}
				}
				catch (Exception err) {
					// The message includes the handler's own message. When the call went through
					// InvokeEvent, DynamicInvoke wraps handler exceptions in
					// TargetInvocationException, so err is that wrapper.
					ApiException err2 = new ApiException(err, -1, "An unhandled error occurred in the Progress event handler: " + err.Message);
					ReportEventError(err2);
					// Handing the error to obj means the progress report itself returns normally
					// to the transfer code that called it.
					obj.SetPendingError(err2);
				}
			}
		}
        
		/// <summary>
		/// Fired after the server presents its certificate to the client.
		/// </summary>
		[Description("Fired after the server presents its certificate to the client.")]
		public event EventHandler<SharefileSSLServerAuthenticationEventArgs> OnSSLServerAuthentication {
			add { lock (syncObj) { nya = (EventHandler<SharefileSSLServerAuthenticationEventArgs>)Delegate.Combine(nya, value); } }
			remove { lock (syncObj) { nya = (EventHandler<SharefileSSLServerAuthenticationEventArgs>)Delegate.Remove(nya, value); } }
		}

		/// <summary>
		/// Fired after the server presents its certificate to the client.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			if (nya != null) {
				SharefileSSLServerAuthenticationEventArgs e = new SharefileSSLServerAuthenticationEventArgs();
				e.Charset = ((CharsetHolder)obj).C();
				// The encoded certificate array is assigned as is; it is not copied here.
				e._CertEncodedB = certEncoded;
				e._CertSubject = certSubject;
				e._CertIssuer = certIssuer;
				e._Status = status;
				// accept is a one-element in/out array. Its current value seeds the args, and an
				// empty array throws here, before the try, so no handler runs.
				e._Accept = accept[0];
				try {
					if (invoker != null && invoker != System.Threading.SynchronizationContext.Current) {
						InvokeEvent(nya, e);
					}
					else {
						nya(this, e);
					}
				}
				catch (Exception err) {
					ApiException err2 = new ApiException(err, -1, "An unhandled error occurred in the SSLServerAuthentication event handler: " + err.Message);
					ReportEventError(err2);
					obj.SetPendingError(err2);
				}
				// Runs after the catch, so whatever the handler left in the args is written back
				// even if it then threw. For example, accept[0] false on entry and a handler that
				// sets acceptance to true leaves accept[0] true. With no handlers, accept is never
				// touched.
				accept[0] = e._Accept;
			}
		}
        
		/// <summary>
		/// Shows the progress of the secure connection.
		/// </summary>
		[Description("Shows the progress of the secure connection.")]
		public event EventHandler<SharefileSSLStatusEventArgs> OnSSLStatus {
			add { lock (syncObj) { nyb = (EventHandler<SharefileSSLStatusEventArgs>)Delegate.Combine(nyb, value); } }
			remove { lock (syncObj) { nyb = (EventHandler<SharefileSSLStatusEventArgs>)Delegate.Remove(nyb, value); } }
		}

		/// <summary>
		/// Shows the progress of the secure connection.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSLStatus(string message) {
			// FireSSLStatus follows the same pattern as FireProgress, carrying only the message
			// string.
			if (nyb != null) {
				SharefileSSLStatusEventArgs e = new SharefileSSLStatusEventArgs();
				e.Charset = ((CharsetHolder)obj).C();
				e._Message = message;
				try {
					if (invoker != null && invoker != System.Threading.SynchronizationContext.Current) {
						InvokeEvent(nyb, e);
					}
					else {
						nyb(this, e);
					}
				}
				catch (Exception err) {
					ApiException err2 = new ApiException(err, -1, "An unhandled error occurred in the SSLStatus event handler: " + err.Message);
					ReportEventError(err2);
					obj.SetPendingError(err2);
				}
			}
		}
        
		/// <summary>
		/// This event fires when a document starts transferring (after the headers).
		/// </summary>
		[Description("This event fires when a document starts transferring (after the headers).")]
		public event EventHandler<SharefileStartTransferEventArgs> OnStartTransfer {
			add { lock (syncObj) { nyc = (EventHandler<SharefileStartTransferEventArgs>)Delegate.Combine(nyc, value); } }
			remove { lock (syncObj) { nyc = (EventHandler<SharefileStartTransferEventArgs>)Delegate.Remove(nyc, value); } }
		}

		/// <summary>
		/// This event fires when a document starts transferring (after the headers).
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStartTransfer(int direction) {
			// direction is passed through as an int; no range is checked here.
			if (nyc != null) {
				SharefileStartTransferEventArgs e = new SharefileStartTransferEventArgs();
				e.Charset = ((CharsetHolder)obj).C();
				e._Direction = direction;
				try {
					if (invoker != null && invoker != System.Threading.SynchronizationContext.Current) {
						InvokeEvent(nyc, e);
					}
					else {
						nyc(this, e);
					}
				}
				catch (Exception err) {
					ApiException err2 = new ApiException(err, -1, "An unhandled error occurred in the StartTransfer event handler: " + err.Message);
					ReportEventError(err2);
					obj.SetPendingError(err2);
				}
			}
		}
        
		/// <summary>
		/// This event is fired while a document transfers (delivers document).
		/// </summary>
		[Description("This event is fired while a document transfers (delivers document).")]
		public event EventHandler<SharefileTransferEventArgs> OnTransfer {
			add { lock (syncObj) { nyd = (EventHandler<SharefileTransferEventArgs>)Delegate.Combine(nyd, value); } }
			remove { lock (syncObj) { nyd = (EventHandler<SharefileTransferEventArgs>)Delegate.Remove(nyd, value); } }
		}

		/// <summary>
		/// This event is fired while a document transfers (delivers document).
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
			// The Transfer args carry both the running byte count and the raw chunk.
			if (nyd != null) {
				SharefileTransferEventArgs e = new SharefileTransferEventArgs();
				e.Charset = ((CharsetHolder)obj).C();
				e._Direction = direction;
				e._BytesTransferred = bytesTransferred;
				e._PercentDone = percentDone;
				// The chunk array is assigned as is, without a copy.
				e._TextB = text;
				try {
					if (invoker != null && invoker != System.Threading.SynchronizationContext.Current) {
						InvokeEvent(nyd, e);
					}
					else {
						nyd(this, e);
					}
				}
				catch (Exception err) {
					ApiException err2 = new ApiException(err, -1, "An unhandled error occurred in the Transfer event handler: " + err.Message);
					ReportEventError(err2);
					obj.SetPendingError(err2);
				}
			}
		}
        
		/// <summary>
		/// This event fires once for each user returned when ListUsers or GetUserInfo is called.
		/// </summary>
		[Description("This event fires once for each user returned when ListUsers or GetUserInfo is called.")]
		public event EventHandler<SharefileUserListEventArgs> OnUserList {
			add { lock (syncObj) { nye = (EventHandler<SharefileUserListEventArgs>)Delegate.Combine(nye, value); } }
			remove { lock (syncObj) { nye = (EventHandler<SharefileUserListEventArgs>)Delegate.Remove(nye, value); } }
		}

		/// <summary>
		/// This event fires once for each user returned when ListUsers or GetUserInfo is called.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireUserList(string id, string firstName, string lastName, string company, string email, string creationDate) {
			// Called once per returned user, so each call builds a fresh args object. creationDate
			// stays a string exactly as it was given.
			if (nye != null) {
				SharefileUserListEventArgs e = new SharefileUserListEventArgs();
				e.Charset = ((CharsetHolder)obj).C();
				e._Id = id;
				e._FirstName = firstName;
				e._LastName = lastName;
				e._Company = company;
				e._Email = email;
				e._CreationDate = creationDate;
				try {
					if (invoker != null && invoker != System.Threading.SynchronizationContext.Current) {
						InvokeEvent(nye, e);
					}
					else {
						nye(this, e);
					}
				}
				catch (Exception err) {
					ApiException err2 = new ApiException(err, -1, "An unhandled error occurred in the UserList event handler: " + err.Message);
					ReportEventError(err2);
					obj.SetPendingError(err2);
				}
			}
		}

		#endregion
        
		#region Internal implementation

		/// <summary>
		/// Calls the error handler on the current thread, bypassing InvokeThrough. The call is not
		/// inside a try, so an exception from the error handler leaves the Fire method's catch
		/// block and reaches the Fire caller.
		/// </summary>
		private void ReportEventError(ApiException ce) {
			if (nxs != null) {
				SharefileErrorEventArgs e = new SharefileErrorEventArgs();
				e._ErrorCode = ce.GetCode();
				e._Description = ce.GetMessage();
				nxs(this, e);
			}
		}

		/// <summary>
		/// If set to a valid Control, all event calls are synchronized through it.
		/// </summary>
		[Browsable(true)]
		[DefaultValue(null), Description("If set to a valid Control, all event calls are synchronized through it.")]
		public System.Threading.SynchronizationContext InvokeThrough {
			// null, the default, makes every Fire method call handlers on the thread that fires
			// them.
			get { return invoker; }
			// Takes effect on the next event fired. Fire methods read the field without syncObj.
			set { invoker = value; }
		}
		
		/// <summary>
		/// Runs the handler on the InvokeThrough context and blocks the firing thread until it
		/// completes. The handler is wrapped in a SendOrPostCallback and posted. A flag is set in
		/// finally, and the loop calls CollectionUtil.WaitAsync with syncObj and 10 until that flag
		/// is true. The whole round trip holds syncObj, so subscribing or unsubscribing from
		/// another thread waits until the handler finishes.
		/// </summary>
		private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
			lock (syncObj) {
				bool finished = false;
				Exception handlerError = null;
				invoker.Post(new System.Threading.SendOrPostCallback((state) => {
					try {
						// DynamicInvoke calls every handler in the combined delegate with the
						// component as sender.
						onEventDelegate.DynamicInvoke(new object[] { this, onEventArgs });
					}
					catch (Exception ex) {
						// Captured here because an exception thrown on the context thread would
						// not reach the waiting thread.
						handlerError = ex;
					}
					finally {
						// Set in finally so the wait loop ends whether the handler returned or
						// threw.
						finished = true;
					}
				}), null);
				while (!finished) {
					CollectionUtil.WaitAsync(syncObj, 10);
				}
				if (handlerError != null) {
					// Rethrown on the firing thread so the Fire method's catch treats marshalled
					// and direct calls the same way.
					throw handlerError;
				}
			}
		}
		
		/// <summary>
		/// Gets or sets an object that can be used to synchronize access to this component.
		/// </summary>
		[Browsable(false), Description("Gets or sets an object that can be used to synchronize access to this component."), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public object SyncRoot {
			// Unlike the ShareFile properties below, SyncRoot does not translate ApiException;
			// calls to obj go straight through.
			get { return obj.E(); }
			set { obj.w(value); }
		}
        
		#endregion
        
		#region Public properties

		/// <summary>
		/// Represent a ShareFile domain for the account.
		/// </summary>
		[Category("ShareFile"), Description("Represent a ShareFile domain for the account."), DefaultValue(""), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public string AccountSubdomain {
			get {
				// The try/catch on this getter and setter, used by most properties here, rethrows
				// obj's ApiException as CloudStorageSharefileException, so callers deal with one
				// component-specific exception type.
				try {
					return obj.q();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					obj.C(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// OAuth 2.0 Authorization Token.
		/// </summary>
		[Category("ShareFile"), Description("OAuth 2.0 Authorization Token."), DefaultValue(""), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public string Authorization {
			get {
				try {
					// The token string is returned exactly as obj holds it; no formatting or
					// validation happens here.
					return obj.e();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					obj.q(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// Used to set the different options when creating a new link.
		/// </summary>
		[Category("ShareFile"), Description("Used to set the different options when creating a new link."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ShareFileLink CreateLinkOptions {
			get {
				try {
					// Each read builds a new ShareFileLink around the data obj returns, so two
					// reads give different wrapper objects. A null from obj stays null.
					LinkOptionsData val_ = obj.p();
					return val_ != null ? new ShareFileLink(val_) : null;
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// The setter unwraps the caller's ShareFileLink before passing it on;
					// assigning null passes null.
					obj.J(value != null ? value.Unwrap() : null);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}

		/// <summary>
		/// The designer serialization convention calls ShouldSerializeCreateLinkOptions, so code is
		/// generated only when the options are non-null.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeCreateLinkOptions() { return this.CreateLinkOptions != null; }

		/// <summary>
		/// Used to set the different options when creating a new permission.
		/// </summary>
		[Category("ShareFile"), Description("Used to set the different options when creating a new permission."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ShareFilePermission CreatePermissionOptions {
			get {
				try {
					// Same wrap-on-read, unwrap-on-write pattern as CreateLinkOptions, using
					// ShareFilePermission.
					PermissionOptionsData val_ = obj.C();
					return val_ != null ? new ShareFilePermission(val_) : null;
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					obj.p(value != null ? value.Unwrap() : null);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeCreatePermissionOptions() { return this.CreatePermissionOptions != null; }

		/// <summary>
		/// The encryption algorithm.
		/// </summary>
		[Category("ShareFile"), Description("The encryption algorithm."), DefaultValue(SharefileEncryptionAlgorithms.eaAES), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public SharefileEncryptionAlgorithms EncryptionAlgorithm {
			get {
				try {
					// The int from obj is cast straight to the enum. A value with no named member
					// still casts without error.
					return (SharefileEncryptionAlgorithms)obj.GetEncryptionAlgorithm();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// The enum is passed as its underlying int; no range check happens before obj
					// receives it.
					obj.SetEncryptionAlgorithm((int)value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// The encryption password.
		/// </summary>
		[Category("ShareFile"), Description("The encryption password."), DefaultValue(""), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string EncryptionPassword {
			get {
				try {
					return obj.GetEncryptionPassword();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					obj.SetEncryptionPassword(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// A set of properties related to firewall access.
		/// </summary>
		[Category("ShareFile"), Description("A set of properties related to firewall access."), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Firewall Firewall {
			get {
				try {
					// Firewall is wrapped or unwrapped the same way as the option properties. The
					// Content serialization visibility lets the designer write its sub-properties.
					FirewallData val_ = obj.tJ();
					return val_ != null ? new Firewall(val_) : null;
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					obj.oW(value != null ? value.Unwrap() : null);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeFirewall() { return this.Firewall != null; }

		/// <summary>
		/// The current status of the component.
		/// </summary>
		[Category("ShareFile"), Description("The current status of the component."), DefaultValue(true), ReadOnly(true), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool Idle {
			get {
				try {
					// Read-only; only the getter exists, and it returns what obj reports.
					return obj.eP();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}
        
		/// <summary>
		/// The data that was downloaded, or that should be uploaded by the component.
		/// </summary>
		[Category("ShareFile"), Description("The data that was downloaded, or that should be uploaded by the component."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public byte[] ItemDataB {
			get {
				try {
					// The getter returns obj's array directly; no copy is made on this side.
					return obj.Z();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// The setter clones the caller's array, so later changes to that array do not
					// reach the component's data. null passes through as null.
					obj.I(value != null ? (byte[])value.Clone() : null);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}

		/// <summary>
		/// The data that was downloaded, or that should be uploaded by the component.
		/// </summary>
		[Category("ShareFile"), Description("The data that was downloaded, or that should be uploaded by the component."), DefaultValue(""), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string ItemData {
			get {
				try {
					// String view of the same data. Bytes are decoded with obj's current charset,
					// so changing the charset changes what this returns for the same bytes.
					return ByteEncoder.GetString(obj.Z(), ((CharsetHolder)obj).C());
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// Encodes with the same charset, so a string set here and read back through
					// ItemData round-trips under an unchanged charset.
					obj.I(ByteEncoder.ToBytes(value, ((CharsetHolder)obj).C()));
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}

		/// <summary>
		/// The data that was downloaded, or that should be uploaded by the component.
		/// </summary>
		public void SetItemData(byte[] value, int offset, int length) {
			try {
				// Passes the caller's array with offset and length through StringUtil2.Copy and
				// hands the result to obj; no bounds check happens in this method.
				obj.I(StringUtil2.Copy(value, offset, length));
			}
			catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
		}

		/// <summary>
		/// A properties of items.
		/// </summary>
		[Category("ShareFile"), Description("A properties of items."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ShareFileItemList Items {
			get {
				try {
					// Each read wraps obj's collection in a new list object. The list is built
					// with false as its second argument, whereas ParsedHeaders passes true.
					return new ShareFileItemList(obj.W(), false);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}
        
		/// <summary>
		/// A properties of links.
		/// </summary>
		[Category("ShareFile"), Description("A properties of links."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ShareFileLinkList Links {
			get {
				try {
					// Read-only like Items; changes go through the returned list rather than a
					// setter.
					return new ShareFileLinkList(obj.U(), false);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}
        
		/// <summary>
		/// The location of the local file.
		/// </summary>
		[Category("ShareFile"), Description("The location of the local file."), DefaultValue(""), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public string LocalFile {
			get {
				try {
					return obj.GetLocalFile();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// The path is handed to obj unchanged; nothing here checks that the file
					// exists.
					obj.SetLocalFile(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// The name of the local host or user-assigned IP interface through which connections are initiated or accepted.
		/// </summary>
		[Category("ShareFile"), Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted."), DefaultValue(""), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string LocalHost {
			get {
				try {
					return obj.AR();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// The value is passed to obj as given; no parsing happens in this setter.
					obj.E(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// This property holds the OAuth Settings.
		/// </summary>
		[Category("ShareFile"), Description("This property holds the OAuth Settings."), ReadOnly(true), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public OAuthSettings OAuth {
			get {
				try {
					// There is no setter: settings are changed through the returned OAuthSettings,
					// which is wrapped from obj's data on each read.
					OAuthConfig val_ = obj.pJ();
					return val_ != null ? new OAuthSettings(val_) : null;
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}

		/// <summary>
		/// Always false, so the designer never writes OAuth settings into generated code.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeOAuth() { return false; }

		/// <summary>
		/// This property includes other headers as determined by the user (optional).
		/// </summary>
		[Category("ShareFile"), Description("This property includes other headers as determined by the user (optional)."), DefaultValue(""), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string OtherHeaders {
			get {
				try {
					return obj.GetOtherHeaders();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// The header text goes to obj as a single string; no splitting or checking is
					// done here.
					obj.SetOtherHeaders(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// Whether to overwrite the local or remote file.
		/// </summary>
		[Category("ShareFile"), Description("Whether to overwrite the local or remote file."), DefaultValue(false), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public bool Overwrite {
			get {
				try {
					return obj.GetOverwrite();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// Stored through obj; the getter reads it back from obj, not from a local
					// field.
					obj.SetOverwrite(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		/// <summary>
		/// This property includes a collection of headers returned from the last request.
		/// </summary>
		[Category("ShareFile"), Description("This property includes a collection of headers returned from the last request."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public HeaderList ParsedHeaders {
			get {
				try {
					// A new HeaderList is built from obj's data on every read, so holding a
					// reference does not follow later requests.
					return new HeaderList(obj.tw(), true);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}
        
		/// <summary>
		/// A properties of permissions.
		/// </summary>
		[Category("ShareFile"), Description("A properties of permissions."), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ShareFilePermissionList Permissions {
			get {
				try {
					// Read-only like Items and Links, with the list built fresh on each access.
					return new ShareFilePermissionList(obj.I(), false);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}
        
		/// <summary>
		/// This property includes a set of properties related to proxy access.
		/// </summary>
		[Category("ShareFile"), Description("This property includes a set of properties related to proxy access."), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Proxy Proxy {
			get {
				try {
					ProxyData val_ = obj.eo();
					return val_ != null ? new Proxy(val_) : null;
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					// A null Proxy passes null to obj; otherwise the wrapper's unwrapped data is
					// passed.
					obj.LT(value != null ? value.Unwrap() : null);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}

		/// <summary>
		/// Like the other ShouldSerialize methods, lets the designer skip a null Proxy.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeProxy() { return this.Proxy != null; }

		/// <summary>
		/// Additional query parameters to be included in the request.
		/// </summary>
		[Category("ShareFile"), Description("Additional query parameters to be included in the request."), Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public QueryParamList QueryParams {
			get {
				try {
					// No setter exists; parameters are added through the returned list.
					return new QueryParamList(obj.K(), false);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

		}
        
		/// <summary>
		/// The resumable upload URL.
		/// </summary>
		[Category("ShareFile"), Description("The resumable upload URL."), DefaultValue(""), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string ResumeURL {
			get {
				try {
					// Read and written through obj like the other string properties, with the same
					// exception translation.
					return obj.r();
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}

			set {
				try {
					obj.e(value);
				}
				catch (ApiException ex) { throw new CloudStorageSharefileException(ex); }
			}
		}
        
		#endregion
    }
}
