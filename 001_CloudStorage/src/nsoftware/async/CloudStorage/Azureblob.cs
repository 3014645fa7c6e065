/*
 * Exposes, as one part of a partial blob-storage component, the events raised while listing,
 * transferring and securing connections, plus properties that forward to a backing object held in
 * obj. Each Fire method builds its event arguments only when a handler is subscribed and stamps
 * them with the charset read from obj. It then either calls the handlers directly or, when
 * InvokeThrough holds a SynchronizationContext other than the current one, marshals them through
 * InvokeEvent, which blocks until the posted call has finished. A handler exception is wrapped in
 * an ApiException with code -1, raised to the Error handlers through ReportEventError and passed
 * to obj.SetPendingError. Property accessors delegate to obj and convert an ApiException into
 * CloudStorageAzureblobException.
 */
using System;
using System.ComponentModel;
using nsoftware.CloudStorage;

namespace nsoftware.async.CloudStorage {
  public partial class Azureblob : System.ComponentModel.Component, global::CloudStorage.IStorageComponent, global::CloudStorage.ICertificateHolder, global::CloudStorage.ICloudClient {

    /// <summary>
    /// Raises the handlers held in jmh with one name/value pair plus the container, blob and
    /// snapshot it is given, all copied into the event arguments unchanged.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireMetadataList(string container, string blob, string snapshot, string name, string value) {
      // Arguments are allocated only after this check, so a call with no subscriber does no work;
      // the same guard opens every Fire method in this file.
      if (jmh != null) {
        AzureblobMetadataListEventArgs e = new AzureblobMetadataListEventArgs();
        // The charset is read from obj through the CharsetHolder type at fire time, so a charset
        // change affects only later events; if obj is not a CharsetHolder the cast throws here,
        // outside the try block, and that exception is not wrapped.
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._Container = container;
        e._Blob = blob;
        e._Snapshot = snapshot;
        e._Name = name;
        e._Value = value;
        try {
          // Marshals only when a context was supplied and the raising thread is not already
          // running under it. Calling InvokeEvent from inside that same context would post work to
          // it and then block waiting for it, so that case takes the direct branch.
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jmh, e);
          } else {
            // A direct call runs the subscribed handlers in order on the current thread; if one
            // throws, the handlers after it in the invocation list are not called.
            jmh(this,e);
          }
        }        catch(Exception ex) {
          // When InvokeEvent was used, ex is what DynamicInvoke threw, a
          // TargetInvocationException, so ex.Message is that wrapper's text and the handler's own
          // exception sits in its InnerException.
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the MetadataList event handler: " + ex.Message);
          // ReportEventError calls the Error handlers directly rather than through InvokeThrough,
          // and has no try block of its own. An exception thrown there leaves this Fire method,
          // and the SetPendingError call below is then skipped.
          ReportEventError(err);
          // The handler failure is not rethrown to whoever called the Fire method; it is only
          // handed to obj.SetPendingError.
          obj.SetPendingError(err);
        }
      }
    }

    /// <summary>
    /// Add and remove combine the handler into the jmi delegate, so several subscribers are
    /// allowed, and removing a handler that was never added leaves the list unchanged.
    /// </summary>
    [Description("Fires once for each common prefix returned when listing blobs.")]
    public event System.EventHandler<AzureblobPrefixListEventArgs> OnPrefixList {
      add { jmi += value; }
      remove { jmi -= value; }
    }

    /// <summary>
    /// Raises the handlers held in jmi with one common prefix, using the same guard, dispatch and
    /// error path as FireMetadataList.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FirePrefixList(string prefix) {
      if (jmi != null) {
        AzureblobPrefixListEventArgs e = new AzureblobPrefixListEventArgs();
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._Prefix = prefix;
        try {
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jmi, e);
          } else {
            jmi(this,e);
          }
        }        catch(Exception ex) {
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the PrefixList event handler: " + ex.Message);
          ReportEventError(err);
          obj.SetPendingError(err);
        }
      }
    }

    [Description("Fires during an upload or download to indicate transfer progress.")]
    public event System.EventHandler<AzureblobProgressEventArgs> OnProgress {
      add { jmj += value; }
      remove { jmj -= value; }
    }

    /// <summary>
    /// Direction, byte counts and percentDone are passed through exactly as given. Nothing is
    /// computed or range-checked here, so a totalBytes of 0 or -1 reaches handlers unchanged.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
      if (jmj != null) {
        AzureblobProgressEventArgs e = new AzureblobProgressEventArgs();
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._Direction = direction;
        e._BytesTransferred = bytesTransferred;
        e._TotalBytes = totalBytes;
        e._PercentDone = percentDone;
        try {
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jmj, e);
          } else {
            jmj(this,e);
          }
        }        catch(Exception ex) {
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the Progress event handler: " + ex.Message);
          ReportEventError(err);
          obj.SetPendingError(err);
        }
      }
    }

    [Description("Fired after the server presents its certificate to the client.")]
    public event System.EventHandler<AzureblobSSLServerAuthenticationEventArgs> OnSSLServerAuthentication {
      add { jmk += value; }
      remove { jmk -= value; }
    }

    /// <summary>
    /// accept is a one-element array used as an in/out flag: its first element seeds e._Accept
    /// before the handlers run and receives their final choice afterwards. A null or empty array
    /// throws before the try block, so that exception is not wrapped or reported.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
      if (jmk != null) {
        AzureblobSSLServerAuthenticationEventArgs e = new AzureblobSSLServerAuthenticationEventArgs();
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._CertEncodedB = certEncoded;
        e._CertSubject = certSubject;
        e._CertIssuer = certIssuer;
        e._Status = status;
        e._Accept = accept[0];
        try {
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jmk, e);
          } else {
            jmk(this,e);
          }
        }        catch(Exception ex) {
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the SSLServerAuthentication event handler: " + ex.Message);
          ReportEventError(err);
          obj.SetPendingError(err);
        }
        // Written back after the try/catch, so a change a handler made to Accept before throwing
        // still reaches the caller. With no subscribers this block is skipped and the array is
        // left untouched.
        accept[0] = e._Accept;
      }
    }

    [Description("Shows the progress of the secure connection.")]
    public event System.EventHandler<AzureblobSSLStatusEventArgs> OnSSLStatus {
      add { jml += value; }
      remove { jml -= value; }
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSSLStatus(string message) {
      if (jml != null) {
        AzureblobSSLStatusEventArgs e = new AzureblobSSLStatusEventArgs();
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._Message = message;
        try {
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jml, e);
          } else {
            jml(this,e);
          }
        }        catch(Exception ex) {
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the SSLStatus event handler: " + ex.Message);
          ReportEventError(err);
          obj.SetPendingError(err);
        }
      }
    }

    [Description("This event fires when a document starts transferring (after the headers).")]
    public event System.EventHandler<AzureblobStartTransferEventArgs> OnStartTransfer {
      add { jmm += value; }
      remove { jmm -= value; }
    }

    /// <summary>
    /// Raises the handlers held in jmm with only the direction, using the same guard and error path
    /// as the other Fire methods.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStartTransfer(int direction) {
      if (jmm != null) {
        AzureblobStartTransferEventArgs e = new AzureblobStartTransferEventArgs();
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._Direction = direction;
        try {
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jmm, e);
          } else {
            jmm(this,e);
          }
        }        catch(Exception ex) {
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the StartTransfer event handler: " + ex.Message);
          ReportEventError(err);
          obj.SetPendingError(err);
        }
      }
    }

    [Description("This event is fired while a document transfers (delivers document).")]
    public event System.EventHandler<AzureblobTransferEventArgs> OnTransfer {
      add { jmn += value; }
      remove { jmn -= value; }
    }

    /// <summary>
    /// The text array is not cloned here, unlike in the BlobDataB setter; bytesTransferred and
    /// percentDone are passed through as given.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
      if (jmn != null) {
        AzureblobTransferEventArgs e = new AzureblobTransferEventArgs();
        e.Charset = ((global::CloudStorage.CharsetHolder)(obj)).C();
        e._Direction = direction;
        e._BytesTransferred = bytesTransferred;
        e._PercentDone = percentDone;
        e._TextB = text;
        try {
          if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(jmn, e);
          } else {
            jmn(this,e);
          }
        }        catch(Exception ex) {
          global::CloudStorage.ApiException err = new global::CloudStorage.ApiException(ex, -1,"An unhandled error occurred in the Transfer event handler: " + ex.Message);
          ReportEventError(err);
          obj.SetPendingError(err);
        }
      }
    }

    /// <summary>
    /// Copies the code and message of the ApiException into Error event arguments and calls the
    /// handlers held in jmd synchronously on the current thread. With no subscriber nothing is
    /// raised, but the Fire methods still pass the error to obj.SetPendingError.
    /// </summary>
    private void ReportEventError(global::CloudStorage.ApiException ce) {
      if (jmd != null) {
        AzureblobErrorEventArgs eea = new AzureblobErrorEventArgs();
        eea._ErrorCode = ce.GetCode();
        eea._Description = ce.GetMessage();
        jmd(this, eea);
      }
    }
    /// <summary>
    /// Storing null turns marshalling off, so Fire methods call handlers on whichever thread raises
    /// them. The setter does not check the value, and a change applies from the next Fire call.
    /// </summary>
    [DefaultValue(null)]
    [Description("If set to a valid Control, all event calls are synchronized through it.")]
    [Browsable(true)]
    public System.Threading.SynchronizationContext InvokeThrough {
      set { invoker = value; }
      get { return invoker; }
    }

    /// <summary>
    /// Posts the handler call to the InvokeThrough context and blocks the raising thread until it
    /// has run. This turns the asynchronous Post into a synchronous call, so values handlers set,
    /// such as Accept, can be read back afterwards. Everything runs inside lock(syncObj), and the
    /// wait below also uses syncObj.
    /// </summary>
    private void InvokeEvent(System.Delegate onEventDelegate, object onEventArgs) { lock (syncObj) {
      bool finished = false;
      Exception handlerError = null;
      // The anonymous delegate captures finished and handlerError, so the context thread writes
      // them and this thread reads them after the loop. The state argument is not used, so null is
      // passed.
      invoker.Post(new System.Threading.SendOrPostCallback(delegate(object state) {
        try {
          // DynamicInvoke passes this as the sender and the prepared arguments, matching the
          // EventHandler<T> signature of every event here.
          onEventDelegate.DynamicInvoke(new object[] { this, onEventArgs });
        } catch (Exception ex) {
          // The exception is caught rather than left to escape so that it does not surface on the
          // context's thread; it is carried back to the raising thread instead.
          handlerError = ex;
        } finally {
          // Set in finally so the waiting loop ends even when the handler throws. The exception
          // is rethrown below, inside the caller's try block.
          finished = true;
        }
      }), null);
      // Polls in steps of 10 through CollectionUtil.WaitAsync on syncObj until the posted callback
      // sets finished. The context must be able to run that callback while this thread waits, or
      // the loop does not end.
      while (!finished) {
        global::CloudStorage.CollectionUtil.WaitAsync(syncObj, 10);
      }
      // Rethrowing moves the handler failure back onto the raising thread, so the Fire method's
      // catch block wraps and reports it just as it does in the direct branch.
      if (handlerError != null) throw handlerError;
    }}

    /// <summary>
    /// Forwards to obj in both directions with no wrapper. Unlike the other properties here, an
    /// ApiException from it is not converted.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
    public object SyncRoot { set { obj.w(value); } get { return obj.E(); } }

    // AccessKey Property.
    [Description("The Azure access key to use for authentication.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string AccessKey {
      // Every accessor below follows this shape: forward to obj, and turn a thrown ApiException
      // into CloudStorageAzureblobException so callers see one exception type. Other exception
      // types pass through unconverted.
      get { try { return obj.v(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.J(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // AccessPolicies Property.
    [Description("A collection of access policies.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content) ]
    [Category("AzureBlob")]
    public AzureAccessPolicyList AccessPolicies {
      // Each read builds a new AzureAccessPolicyList around the collection obj returns, so two
      // reads give distinct wrapper objects. The false second argument is the same one Blobs,
      // Blocks and Metadata use.
      get { try { return new AzureAccessPolicyList(obj.H(), false); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Account Property.
    [Description("The Azure storage account name.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string Account {
      get { try { return obj.S(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.p(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Authorization Property.
    [Description("OAuth 2.0 Authorization Token.")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string Authorization {
      get { try { return obj.q(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.q(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // BlobData Property.
    [Description("The data that was downloaded, or that should be uploaded.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    public byte[] BlobDataB {
      get { try { return obj.C(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      // The incoming array is cloned before it is stored, so later changes to the caller's array
      // do not alter the stored data, and null passes through as null. The getter returns obj.C()
      // with no clone.
      set { try { obj.e(value == null ? null : (byte[])value.Clone()); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }
    // (convenience)
    [Description("The data that was downloaded, or that should be uploaded.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string BlobData {
      // A string view of the same bytes, decoded with the charset read from obj at call time, so
      // reading after a charset change decodes the same bytes differently.
      get { try { return global::CloudStorage.ByteEncoder.GetString(obj.C(), ((global::CloudStorage.CharsetHolder)(obj)).C()); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      // Encodes the string with the current charset before storing it, so BlobDataB then holds the
      // encoded bytes rather than the characters.
      set { try { obj.e(global::CloudStorage.ByteEncoder.ToBytes(value, ((global::CloudStorage.CharsetHolder)(obj)).C())); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }
    /// <summary>
    /// Passes value, offset and length to StringUtil2.Copy and stores the result, whereas the
    /// BlobDataB setter clones the whole array.
    /// </summary>
    public void SetBlobData(byte[] value, int offset, int length) { try { obj.e(global::CloudStorage.StringUtil2.Copy(value, offset, length)); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }

    // BlobDelimiter Property.
    [Description("The delimiter string to use when listing blobs.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string BlobDelimiter {
      get { try { return obj.T(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.W(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // BlobMarker Property.
    [Description("A marker indicating what page of blobs to return next.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string BlobMarker {
      get { try { return obj.b(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.U(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Blobs Property.
    [Description("A collection of blobs.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content) ]
    [Category("AzureBlob")]
    public AzureBlobBlobList Blobs {
      // A new wrapper is built on every read; the parameterless p() used here is a different
      // overload from the p(string) that the Account setter calls.
      get { try { return new AzureBlobBlobList(obj.p(), false); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Blocks Property.
    [Description("A collection of blocks.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content) ]
    [Category("AzureBlob")]
    public AzureBlobBlockList Blocks {
      get { try { return new AzureBlobBlockList(obj.I(), false); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Container Property.
    [Description("Selects a container.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string Container {
      get { try { return obj.Z(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.I(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // ContainerMarker Property.
    [Description("A marker indicating what page of containers to return next.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string ContainerMarker {
      get { try { return obj.mm(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.S(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Containers Property.
    [Description("A collection of containers.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible) ]
    [Category("AzureBlob")]
    public AzureBlobContainerList Containers {
      // Unlike the other list wrappers in this file, this one is constructed with true as its
      // second argument, and its designer visibility is Visible rather than Content.
      get { try { return new AzureBlobContainerList(obj.mg(), true); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // EncryptionAlgorithm Property.
    [Description("The encryption algorithm.")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Category("AzureBlob")]
    [DefaultValue(AzureblobEncryptionAlgorithms.eaAES)]
    public AzureblobEncryptionAlgorithms EncryptionAlgorithm {
      // The int from obj is cast straight to the enum with no range check, so a value outside the
      // defined members comes back as an undefined enum value rather than raising an exception.
      get { try { return (AzureblobEncryptionAlgorithms) obj.GetEncryptionAlgorithm(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.SetEncryptionAlgorithm((int)value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // EncryptionPassword Property.
    [Description("The encryption password.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string EncryptionPassword {
      get { try { return obj.GetEncryptionPassword(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.SetEncryptionPassword(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Firewall Property.
    [Description("A set of properties related to firewall access.")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content) ]
    [Category("AzureBlob")]
    public Firewall Firewall {
      // A null FirewallData from obj maps to a null Firewall; otherwise each read creates a new
      // Firewall wrapper.
      get { try { global::CloudStorage.FirewallData ret = obj.tJ(); return ret == null ? null : new Firewall(ret); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      // Unwrap hands obj the underlying data object, and assigning null passes null through.
      set { try { obj.oW((value == null) ? null : value.Unwrap()); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }
    /// <summary>
    /// Follows the designer's ShouldSerialize convention, so Firewall is written only when the
    /// getter returns non-null. Calling the getter here can itself throw
    /// CloudStorageAzureblobException.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeFirewall() { return this.Firewall != null; }

    // Idle Property.
    [Description("The current status of the component.")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [ReadOnly(true)]
    [DefaultValue(true)]
    public bool Idle {
      // There is no setter, and the value is read from obj on each access.
      get { try { return obj.eP(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // LeaseId Property.
    [Description("The lease Id to include when making requests.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string LeaseId {
      get { try { return obj.mO(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.r(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // LocalFile Property.
    [Description("The location of the local file.")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string LocalFile {
      get { try { return obj.GetLocalFile(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.SetLocalFile(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // LocalHost Property.
    [Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [DefaultValue("")]
    public string LocalHost {
      get { try { return obj.AR(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
      set { try { obj.E(value); } catch(global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // Metadata Property.
    [Description("A collection of metadata items.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content) ]
    [Category("AzureBlob")]
    public AzureMetadataList Metadata {
      get { try { return new AzureMetadataList(obj.mj(), false); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }

    // OAuth Property.
    [Description("This property holds the OAuth Settings.")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("AzureBlob")]
    [ReadOnly(true)]
    public OAuthSettings OAuth {
      // Returns null when obj has no OAuthConfig; otherwise each read creates a new OAuthSettings
      // wrapper.
      get { try { global::CloudStorage.OAuthConfig ret = obj.mN(); return ret == null ? null : new OAuthSettings(ret); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAzureblobException(ex); } }
    }
    /// <summary>
    /// Always false, so the designer never writes OAuth into generated code, whatever its contents.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeOAuth() { return false; }
  }
}
