/*
 * Forwards container and blob operations to an AzureBlobClient and turns the client's callbacks
 * into .NET events. Each Fire method returns at once when no handler is attached. Otherwise it
 * builds the event's arguments with the client's charset value and hands them to Raise. Raise
 * either runs the handler inline or passes it to InvokeEvent, and it routes any exception the
 * handler throws back to the client. Each operation runs the client's task through Call, which
 * turns the client's ApiException into a CloudStorageAzureblobException.
 */
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using CloudStorage;

namespace nsoftware.async.CloudStorage {
  /// <summary>
  /// The Azureblob component's other half: the Azure Blob client behind it (obj, an AzureBlobClient), its event
  /// fields and the events the present half does not declare, and the container and blob calls.
  /// </summary>
  public partial class Azureblob {
    /// <summary>
    /// Set only in the constructor, so one client serves the component for its whole life. The
    /// operations, Charset() and the error path in Raise all use it.
    /// </summary>
    internal readonly AzureBlobClient obj;
    /// <summary>
    /// When set to a context other than the current one, Raise passes events to InvokeEvent. When
    /// null, handlers run on whatever thread fires the event.
    /// </summary>
    private System.Threading.SynchronizationContext invoker;
    private readonly object syncObj = new object();
    /// <summary>
    /// jmd and jmh back OnError and OnMetadataList through the explicit accessors below.
    /// </summary>
    private EventHandler<AzureblobErrorEventArgs> jmd;
    private EventHandler<AzureblobMetadataListEventArgs> jmh;
    private EventHandler<AzureblobPrefixListEventArgs> jmi;
    private EventHandler<AzureblobProgressEventArgs> jmj;
    private EventHandler<AzureblobSSLServerAuthenticationEventArgs> jmk;
    private EventHandler<AzureblobSSLStatusEventArgs> jml;
    private EventHandler<AzureblobStartTransferEventArgs> jmm;
    private EventHandler<AzureblobTransferEventArgs> jmn;

    public Azureblob() { obj = new AzureBlobClient(this, this); }
    /// <summary>
    /// Chains to the parameterless constructor first, so obj exists before the component joins the
    /// container. A null container is skipped.
    /// </summary>
    public Azureblob(IContainer container) : this() { container?.Add(this); }

    [Description("Fires when an error occurs inside an event handler.")]
    public event EventHandler<AzureblobErrorEventArgs> OnError { add { jmd += value; } remove { jmd -= value; } }
    [Description("Fires once for each metadata item of a container or blob.")]
    public event EventHandler<AzureblobMetadataListEventArgs> OnMetadataList { add { jmh += value; } remove { jmh -= value; } }
    [Description("Fires once for each blob returned when listing blobs.")]
    public event EventHandler<AzureblobBlobListEventArgs> OnBlobList;
    [Description("Fires once for each block of a block list.")]
    public event EventHandler<AzureblobBlockListEventArgs> OnBlockList;
    [Description("Fires once for each container returned when listing containers.")]
    public event EventHandler<AzureblobContainerListEventArgs> OnContainerList;
    [Description("Fires when a transfer ends.")]
    public event EventHandler<AzureblobEndTransferEventArgs> OnEndTransfer;
    [Description("Fires after each fragment of a chunked upload.")]
    public event EventHandler<AzureblobFragmentCompleteEventArgs> OnFragmentComplete;
    [Description("Fires once for each header of a response.")]
    public event EventHandler<AzureblobHeaderEventArgs> OnHeader;
    [Description("Fires once for each log message.")]
    public event EventHandler<AzureblobLogEventArgs> OnLog;

    /// <summary>Raises an event as the present half does: through InvokeThrough's context when it is another one;
    /// a handler's exception goes to the Error event and to the client.</summary>
    private void Raise<T>(EventHandler<T> handler, T e, string name) where T : EventArgs {
      // A null delegate means no subscriber. The Fire methods make the same check before building
      // arguments.
      if (handler == null) return;
      try {
        // Marshals only when a context is set and differs from the current one, so an event raised
        // on that context runs inline.
        if ((invoker != null) && (invoker != System.Threading.SynchronizationContext.Current)) {
          InvokeEvent(handler, e);
        } else {
          handler(this, e);
        }
      } catch (Exception ex) {
        // Wraps the handler's exception with code -1 and the event's name. For example, a BlobList
        // handler throwing "bad" gives "An unhandled error occurred in the BlobList event handler:
        // bad".
        ApiException err = new ApiException(ex, -1, "An unhandled error occurred in the " + name + " event handler: " + ex.Message);
        ReportEventError(err);
        // The same error is also stored on the client through SetPendingError. The handler's
        // exception is not rethrown here.
        obj.SetPendingError(err);
      }
    }

    /// <summary>
    /// This value is copied into each event's Charset field. In the SSL and transfer arguments, it
    /// is what CertEncoded and Text decode their bytes with.
    /// </summary>
    private string Charset() { return ((CharsetHolder)obj).C(); }

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireBlobList(string name, string snapshot, int blobType, string contentType, long contentLength, string lastModified, string eTag, string accessTier, string deletedTime, bool deleted, bool accessTierInferred, int retentionDaysLeft) {
      // Returning before the arguments are built skips the Charset() call and the allocation when
      // nobody listens.
      if (OnBlobList == null) return;
      Raise(OnBlobList, new AzureblobBlobListEventArgs { Charset = Charset(), _Name = name, _Snapshot = snapshot, _BlobType = blobType, _ContentType = contentType, _ContentLength = contentLength, _LastModified = lastModified, _ETag = eTag, _AccessTier = accessTier, _DeletedTime = deletedTime, _Deleted = deleted, _AccessTierInferred = accessTierInferred, _RetentionDaysLeft = retentionDaysLeft }, "BlobList");
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireBlockList(string blockId, int blockType, int size) {
      if (OnBlockList == null) return;
      Raise(OnBlockList, new AzureblobBlockListEventArgs { Charset = Charset(), _BlockId = blockId, _BlockType = blockType, _Size = size }, "BlockList");
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireContainerList(string name, string lastModified, string eTag, bool locked, int leaseState) {
      if (OnContainerList == null) return;
      Raise(OnContainerList, new AzureblobContainerListEventArgs { Charset = Charset(), _Name = name, _LastModified = lastModified, _ETag = eTag, _Locked = locked, _LeaseState = leaseState }, "ContainerList");
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireEndTransfer(int direction) {
      if (OnEndTransfer == null) return;
      Raise(OnEndTransfer, new AzureblobEndTransferEventArgs { Charset = Charset(), _Direction = direction }, "EndTransfer");
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      // Checks jmd, the field behind OnError's accessors, because an event with explicit add and
      // remove cannot be read as a delegate.
      if (jmd == null) return;
      Raise(jmd, new AzureblobErrorEventArgs { Charset = Charset(), _ErrorCode = errorCode, _Description = description }, "Error");
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt) {
      if (OnFragmentComplete == null) return;
      // interrupt is a one-element array used as an in/out flag. Its current value seeds
      // Interrupt, so handlers see it.
      AzureblobFragmentCompleteEventArgs e = new AzureblobFragmentCompleteEventArgs { Charset = Charset(), _FragmentNumber = fragmentNumber, _FragmentCount = fragmentCount, _Interrupt = interrupt[0] };
      Raise(OnFragmentComplete, e, "FragmentComplete");
      // Copies the handler's choice back. For example, interrupt[0] false plus a handler setting
      // Interrupt = true leaves interrupt[0] true for the caller. The copy also happens when the
      // handler threw, since Raise catches the exception. With no subscriber, the array is
      // untouched.
      interrupt[0] = e.Interrupt;
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireHeader(string field, string value) {
      if (OnHeader == null) return;
      Raise(OnHeader, new AzureblobHeaderEventArgs { Charset = Charset(), _Field = field, _Value = value }, "Header");
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireLog(int logLevel, string message, string logType) {
      if (OnLog == null) return;
      Raise(OnLog, new AzureblobLogEventArgs { Charset = Charset(), _LogLevel = logLevel, _Message = message, _LogType = logType }, "Log");
    }

    /// <summary>
    /// Converts only ApiException, and passes obj so that for service errors (codes 600 and 603)
    /// the exception's Code becomes the HTTP status from the client's last status line. Other
    /// exceptions pass through unchanged.
    /// </summary>
    private async Task Call(Func<Task> call) {
      try {
        await call();
      } catch (ApiException ex) {
        throw new CloudStorageAzureblobException(ex, obj);
      }
    }

    /// <summary>Creates a container, with the Metadata that is set.</summary>
    public Task CreateContainer(string container) { return Call(() => obj.CreateContainerAsync(container)); }
    /// <summary>Deletes a container.</summary>
    public Task DeleteContainer(string container) { return Call(() => obj.DeleteContainerAsync(container)); }
    /// <summary>Lists the account's containers (OnContainerList, Containers); ContainerMarker continues a listing.</summary>
    public Task ListContainers() { return Call(() => obj.ListContainersPageAsync()); }
    /// <summary>Lists the blobs of Container (OnBlobList, OnPrefixList, Blobs); BlobMarker continues a listing.</summary>
    public Task ListBlobs() { return Call(() => obj.ListBlobsAsync()); }
    /// <summary>Uploads a block blob to Container: LocalFile when it is set, else BlobData.</summary>
    public Task PutBlob(string blob) { return Call(() => obj.PutBlobAsync(blob)); }
    /// <summary>Downloads a blob of Container to LocalFile when it is set, else into BlobData.</summary>
    public Task GetBlob(string blob) { return Call(() => obj.GetBlobAsync(blob)); }
    /// <summary>Deletes a blob of Container.</summary>
    public Task DeleteBlob(string blob) { return Call(() => obj.DeleteBlobAsync(blob)); }
  }
}
