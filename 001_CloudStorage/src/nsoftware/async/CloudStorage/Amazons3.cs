using System;

using System.ComponentModel;
using System.ComponentModel.Design;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace nsoftware.async.CloudStorage{
    public partial class Amazons3 : System.ComponentModel.Component, global::CloudStorage.ICloudComponent, global::CloudStorage.IConfigurable, global::CloudStorage.IInterruptible, global::CloudStorage.ICertificateHolder, global::CloudStorage.ICloudClient
    {
        #region Objects

        /// <summary>
        /// A collection of objects.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("A collection of objects.")]
        public S3ObjectList Objects {
            // Each read builds a new S3ObjectList around the current list from obj, so keep the
            // returned list only as long as it matches the last request. An ApiException is
            // rethrown as CloudStorageAmazons3Exception so callers catch one type; any other
            // exception passes through unchanged. Every accessor in this class follows this
            // pattern.
            get { try { return new S3ObjectList(obj.Objects(), true); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion Objects

        #region OtherHeaders

        /// <summary>
        /// This property includes other headers as determined by the user (optional).
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("This property includes other headers as determined by the user (optional).")]
        [DefaultValue("")]
        public string OtherHeaders {
            // The value is handed to obj as a string without any checks here, so its format is
            // whatever obj accepts.
            get { try { return obj.OtherHeaders(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetOtherHeaders(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion OtherHeaders

        #region Overwrite

        /// <summary>
        /// Determines if local files are overwritten.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("Determines if local files are overwritten.")]
        [DefaultValue(false)]
        public bool Overwrite {
            // Reads and writes go straight to obj with no cached copy, so a value changed inside
            // obj is seen on the next read.
            get { try { return obj.GetOverwrite(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetOverwrite(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion Overwrite

        #region ParsedHeaders

        /// <summary>
        /// This property includes a collection of headers returned from the last request.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("This property includes a collection of headers returned from the last request.")]
        public HeaderList ParsedHeaders {
            // The headers come from the last request only. Another request replaces them, so read
            // this before starting the next call.
            get { try { return new HeaderList(obj.ParsedHeaders(), true); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion ParsedHeaders

        #region PartMarker

        /// <summary>
        /// A marker indicating what page of parts to return next.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("A marker indicating what page of parts to return next.")]
        [DefaultValue("")]
        public string PartMarker {
            // This is kept between calls. Set it to the marker from the previous page to get the
            // next page of parts, and clear it to start from the first page again.
            get { try { return obj.PartMarker(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetPartMarker(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion PartMarker

        #region Parts

        /// <summary>
        /// A collection of multipart upload parts.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("A collection of multipart upload parts.")]
        public S3PartList Parts {
            // This wraps the current parts list from obj. Like Objects, it is rebuilt on every
            // read and not cached.
            get { try { return new S3PartList(obj.Parts(), true); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion Parts

        #region Proxy

        /// <summary>
        /// This property includes a set of properties related to proxy access.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Category("AmazonS3")]
        [Description("This property includes a set of properties related to proxy access.")]
        public Proxy Proxy {
            // A null from obj becomes a null Proxy here instead of an empty wrapper, so callers
            // must check for null.
            get { try { global::CloudStorage.ProxyData cfg = obj.GetProxy(); return cfg != null ? new Proxy(cfg) : null; } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            // A null value is passed on as null, not unwrapped, so setting null is valid here.
            set { try { obj.SetProxy(value != null ? value.Unwrap() : null); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeProxy() {
            // This follows the designer's ShouldSerialize naming rule. It returns false when there
            // is no proxy, so the designer writes no proxy code. It calls the getter, which runs a
            // call into obj.
            return Proxy != null;
        }

        #endregion Proxy

        #region QueryParams

        /// <summary>
        /// Additional query parameters to be included in the request.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Category("AmazonS3")]
        [Description("Additional query parameters to be included in the request.")]
        public QueryParamList QueryParams {
            // The collection is live: items added through it or through AddQueryParam go into
            // obj's list used by the next request. The second constructor argument differs from
            // the read-only lists above.
            get { try { return new QueryParamList(obj.QueryParams(), false); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion QueryParams

        #region Range

        /// <summary>
        /// The range of bytes to request.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("The range of bytes to request.")]
        [DefaultValue("")]
        public string Range {
            // This is kept between calls and used on later requests until it is reset.
            get { try { return obj.Range(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetRange(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion Range

        #region Region

        /// <summary>
        /// The region the component will make requests against.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("The region the component will make requests against.")]
        [DefaultValue("us-east-1")]
        public string Region {
            // The default shown to the designer is us-east-1. If obj starts with a different
            // value, the designer marks it as changed.
            get { try { return obj.Region(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetRegion(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion Region

        #region SecretKey

        /// <summary>
        /// The secret key to use for authentication.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("The secret key to use for authentication.")]
        [DefaultValue("")]
        public string SecretKey {
            // The value is stored in obj and read back in plain form. It is also written into
            // designer code, because its serialization is Visible.
            get { try { return obj.SecretKey(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetSecretKey(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion SecretKey

        #region SSLAcceptServerCert

        /// <summary>
        /// Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Category("AmazonS3")]
        [Description("Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.")]
        [Editor("nsoftware.async.CloudStorage.CertificateUITypeEditor, nsoftware.CloudStorage.Design, Version=22.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public Certificate SSLAcceptServerCert {
            // The getter reads through a cast of obj to ChatSession. If obj is not that type, the
            // cast throws InvalidCastException, and that is not wrapped. A null handle gives a
            // null Certificate.
            get { try { global::CloudStorage.CertificateHandle cfg = obj.GetSSLAcceptServerCert(); return cfg != null ? new Certificate(cfg) : null; } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            // A null value clears the accepted certificate. Otherwise the unwrapped handle is
            // passed to obj.
            set { try { obj.SetSSLAcceptServerCert(value != null ? value.Unwrap() : null); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeSSLAcceptServerCert() {
            // Returning false when unset stops the designer from writing an empty certificate.
            return SSLAcceptServerCert != null;
        }

        #endregion SSLAcceptServerCert

        #region SSLCert

        /// <summary>
        /// The certificate to be used during SSL negotiation.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Category("AmazonS3")]
        [Description("The certificate to be used during SSL negotiation.")]
        [Editor("nsoftware.async.CloudStorage.CertificateUITypeEditor, nsoftware.CloudStorage.Design, Version=22.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public Certificate SSLCert {
            // This uses the same cast as SSLAcceptServerCert. It returns null when no client
            // certificate is set.
            get { try { global::CloudStorage.CertificateHandle cfg = obj.GetSSLCert(); return cfg != null ? new Certificate(cfg) : null; } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            // A null value removes the client certificate for later connections.
            set { try { obj.SetSSLCert(value != null ? value.Unwrap() : null); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeSSLCert() {
            // The designer serializes this only when a certificate is present.
            return SSLCert != null;
        }

        #endregion SSLCert

        #region SSLProvider

        /// <summary>
        /// This specifies the SSL/TLS implementation to use.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("This specifies the SSL/TLS implementation to use.")]
        [DefaultValue(Amazons3SSLProviders.sslpAutomatic)]
        public Amazons3SSLProviders SSLProvider {
            // The int from obj is cast to the enum unchecked. A value with no matching member
            // still comes back as that number.
            get { try { return (Amazons3SSLProviders)obj.GetSSLProvider(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            // The enum is sent as its underlying int, so the member values must stay the same as
            // the numbers obj expects.
            set { try { obj.SetSSLProvider((int) value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion SSLProvider

        #region SSLServerCert

        /// <summary>
        /// The server certificate for the last established connection.
        /// </summary>
        [  ReadOnly(true)  ]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Category("AmazonS3")]
        [Description("The server certificate for the last established connection.")]
        public Certificate SSLServerCert {
            // This is filled only after a connection has been made. Before that it can be null.
            get { try { global::CloudStorage.CertificateHandle cfg = obj.GetSSLServerCert(); return cfg != null ? new Certificate(cfg) : null; } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        private bool ShouldSerializeSSLServerCert() {
            // This always returns false. The certificate is a result of connecting, so it is never
            // written into designer code.
            return false;
        }

        #endregion SSLServerCert

        #region StartByte

        /// <summary>
        /// The byte offset from which to resume the upload or download.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("The byte offset from which to resume the upload or download.")]
        [DefaultValue((long) (0))]
        public long StartByte {
            // The read goes through a cast to TransferBase, while the write calls obj directly.
            // The value is an offset in bytes. For example, 1048576 resumes after the first MiB.
            get { try { return obj.GetStartByte(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetStartByte(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion StartByte

        #region Timeout

        /// <summary>
        /// A timeout for the component.
        /// </summary>
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [Category("AmazonS3")]
        [Description("A timeout for the component.")]
        [DefaultValue(60)]
        public int Timeout {
            // The read goes through the IConnectionSettings cast. The default of 60 is what the
            // designer assumes.
            get { try { return obj.GetTimeout(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetTimeout(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion Timeout

        #region UseSSL

        /// <summary>
        /// Whether to use SSL/TLS when connecting.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("Whether to use SSL/TLS when connecting.")]
        [DefaultValue(true)]
        public bool UseSSL {
            // This is kept in obj and used for every later connection.
            get { try { return obj.UseSSL(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetUseSSL(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion UseSSL

        #region UseVirtualHosting

        /// <summary>
        /// Determines which URL style to use when making requests.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("Determines which URL style to use when making requests.")]
        [DefaultValue(true)]
        public bool UseVirtualHosting {
            // This picks between the two URL styles for later requests. The choice is left to obj.
            get { try { return obj.UseVirtualHosting(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetUseVirtualHosting(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion UseVirtualHosting

        #region VersionId

        /// <summary>
        /// The object version to make requests against.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("The object version to make requests against.")]
        [DefaultValue("")]
        public string VersionId {
            // This is kept between calls, so a version set for one request also applies to later
            // ones until it is cleared.
            get { try { return obj.VersionId(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetVersionId(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion VersionId

        #region VersionMarker

        /// <summary>
        /// A marker indicating what page of object versions to return next.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Category("AmazonS3")]
        [Description("A marker indicating what page of object versions to return next.")]
        [DefaultValue("")]
        public string VersionMarker {
            // Set this to the marker from the previous listing to get the next page of versions.
            // Clear it to start over.
            get { try { return obj.VersionMarker(); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
            set { try { obj.SetVersionMarker(value); } catch (global::CloudStorage.ApiException ex) { throw new CloudStorageAmazons3Exception(ex); } }
        }

        #endregion VersionMarker
        /// <summary>
        /// Aborts a multipart upload operation.
        /// </summary>
        public System.Threading.Tasks.Task AbortMultipartUpload(string objectName, string uploadId)
        {
            // This passes CancellationToken.None, so the call can't be cancelled. Every token-less
            // overload below does the same.
            return AbortMultipartUpload(objectName, uploadId, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Aborts a multipart upload operation.
        /// </summary>
        public async System.Threading.Tasks.Task AbortMultipartUpload(string objectName, string uploadId, System.Threading.CancellationToken cancellationToken)
 { 
            // The blocking call on obj runs on a thread-pool thread. The token only stops the work
            // if it is cancelled before the work starts; once obj is running it is not
            // interrupted. An ApiException from obj reaches the awaiting caller as
            // CloudStorageAmazons3Exception (Call).
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.AbortMultipartUpload(objectName, uploadId)), cancellationToken);
        }

        /// <summary>
        /// Adds a metadata element.
        /// </summary>
        public System.Threading.Tasks.Task AddMetadata(string name, string value)
        {
            return AddMetadata(name, value, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Adds a metadata element.
        /// </summary>
        public async System.Threading.Tasks.Task AddMetadata(string name, string value, System.Threading.CancellationToken cancellationToken)
 { 
            // The metadata is kept in obj for a later request. This call itself sends nothing.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.AddMetadata(name, value)), cancellationToken);
        }

        /// <summary>
        /// Adds a query parameter to include in the request URL.
        /// </summary>
        public System.Threading.Tasks.Task AddQueryParam(string name, string value)
        {
            return AddQueryParam(name, value, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Adds a query parameter to include in the request URL.
        /// </summary>
        public async System.Threading.Tasks.Task AddQueryParam(string name, string value, System.Threading.CancellationToken cancellationToken)
 { 
            // The parameter is added to the same list exposed through QueryParams.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.AddQueryParam(name, value)), cancellationToken);
        }

        /// <summary>
        /// Appends data to an object.
        /// </summary>
        public System.Threading.Tasks.Task AppendObject(string objectName)
        {
            return AppendObject(objectName, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Appends data to an object.
        /// </summary>
        public async System.Threading.Tasks.Task AppendObject(string objectName, System.Threading.CancellationToken cancellationToken)
 { 
            // The data comes from whatever source obj is set to for uploads. Only the object name
            // is passed here.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.AppendObject(objectName)), cancellationToken);
        }

        /// <summary>
        /// Returns whether the bucket exists.
        /// </summary>
        public System.Threading.Tasks.Task<bool> BucketExists()
        {
            return BucketExists(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Returns whether the bucket exists.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> BucketExists(System.Threading.CancellationToken cancellationToken)
        {
            // The result comes from obj, and this wrapper adds no check of its own. Cancellation
            // only works before the task starts.
            return await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.BucketExists()), cancellationToken);
        }

        /// <summary>
        /// Determines if versioning is enabled.
        /// </summary>
        public System.Threading.Tasks.Task<bool> CheckVersioningEnabled()
        {
            return CheckVersioningEnabled(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Determines if versioning is enabled.
        /// </summary>
        public async System.Threading.Tasks.Task<bool> CheckVersioningEnabled(System.Threading.CancellationToken cancellationToken)
        {
            // The result of obj is returned through the task unchanged.
            return await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.CheckVersioningEnabled()), cancellationToken);
        }

        /// <summary>
        /// Completes a multipart upload operation.
        /// </summary>
        public System.Threading.Tasks.Task CompleteMultipartUpload(string objectName, string uploadId)
        {
            return CompleteMultipartUpload(objectName, uploadId, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Completes a multipart upload operation.
        /// </summary>
        public async System.Threading.Tasks.Task CompleteMultipartUpload(string objectName, string uploadId, System.Threading.CancellationToken cancellationToken)
        {
            // The part list used to complete the upload comes from the state in obj, not from a
            // parameter.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.CompleteMultipartUpload(objectName, uploadId)), cancellationToken);
        }

        /// <summary>
        /// Sets or retrieves a configuration setting.
        /// </summary>
        public System.Threading.Tasks.Task<string> Config(string configurationString)
        {
            return Config(configurationString, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Sets or retrieves a configuration setting.
        /// </summary>
        public async System.Threading.Tasks.Task<string> Config(string configurationString, System.Threading.CancellationToken cancellationToken)
        {
            // The same call both reads and writes a setting, depending on the string. The result
            // string comes back through the task.
            return await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.Config(configurationString)), cancellationToken);
        }

        /// <summary>
        /// Copies an object from one bucket to another bucket.
        /// </summary>
        public System.Threading.Tasks.Task CopyObject(string srcObjectName, string destBucket, string destObjectName)
        {
            return CopyObject(srcObjectName, destBucket, destObjectName, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Copies an object from one bucket to another bucket.
        /// </summary>
        public async System.Threading.Tasks.Task CopyObject(string srcObjectName, string destBucket, string destObjectName, System.Threading.CancellationToken cancellationToken)
        {
            // The source bucket comes from the component's state, not from a parameter here.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.CopyObject(srcObjectName, destBucket, destObjectName)), cancellationToken);
        }

        /// <summary>
        /// Copies a part from an existing object to become a part of another object.
        /// </summary>
        public System.Threading.Tasks.Task CopyPart(string srcObjectName, string destBucket, string destObjectName, int destPartNumber, string destUploadId)
        {
            return CopyPart(srcObjectName, destBucket, destObjectName, destPartNumber, destUploadId, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Copies a part from an existing object to become a part of another object.
        /// </summary>
        public async System.Threading.Tasks.Task CopyPart(string srcObjectName, string destBucket, string destObjectName, int destPartNumber, string destUploadId, System.Threading.CancellationToken cancellationToken)
 { 
            // The part number and upload ID must name an upload that is already open. This wrapper
            // does not check them.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.CopyPart(srcObjectName, destBucket, destObjectName, destPartNumber, destUploadId)), cancellationToken);
        }

        /// <summary>
        /// Create a new bucket on the server.
        /// </summary>
        public System.Threading.Tasks.Task CreateBucket()
        {
            return CreateBucket(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Create a new bucket on the server.
        /// </summary>
        public async System.Threading.Tasks.Task CreateBucket(System.Threading.CancellationToken cancellationToken)
        {
            // The bucket to create comes from the component's state, because no name is passed.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.CreateBucket()), cancellationToken);
        }

        /// <summary>
        /// Create a new object on the server.
        /// </summary>
        public System.Threading.Tasks.Task CreateObject(string objectName)
        {
            return CreateObject(objectName, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Create a new object on the server.
        /// </summary>
        public async System.Threading.Tasks.Task CreateObject(string objectName, System.Threading.CancellationToken cancellationToken)
        {
            // The object's contents come from obj's configured upload source.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.CreateObject(objectName)), cancellationToken);
        }

        /// <summary>
        /// Deletes a bucket.
        /// </summary>
        public System.Threading.Tasks.Task DeleteBucket()
        {
            return DeleteBucket(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Deletes a bucket.
        /// </summary>
        public async System.Threading.Tasks.Task DeleteBucket(System.Threading.CancellationToken cancellationToken)
        {
            // This acts on the current bucket in the component's state.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.DeleteBucket()), cancellationToken);
        }

        /// <summary>
        /// Deletes an object.
        /// </summary>
        public System.Threading.Tasks.Task DeleteObject(string objectName)
        {
            return DeleteObject(objectName, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Deletes an object.
        /// </summary>
        public async System.Threading.Tasks.Task DeleteObject(string objectName, System.Threading.CancellationToken cancellationToken)
        {
            // Any VersionId that is set stays in obj and can affect this call.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.DeleteObject(objectName)), cancellationToken);
        }

        /// <summary>
        /// Disables versioning on a bucket.
        /// </summary>
        public System.Threading.Tasks.Task DisableVersioning()
        {
            return DisableVersioning(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Disables versioning on a bucket.
        /// </summary>
        public async System.Threading.Tasks.Task DisableVersioning(System.Threading.CancellationToken cancellationToken)
        {
            // This works on the bucket held in the component's state.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.DisableVersioning()), cancellationToken);
        }

        /// <summary>
        /// Processes events from the internal message queue.
        /// </summary>
        public System.Threading.Tasks.Task DoEvents()
        {
            return DoEvents(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Processes events from the internal message queue.
        /// </summary>
        public async System.Threading.Tasks.Task DoEvents(System.Threading.CancellationToken cancellationToken)
        {
            // This runs on a thread-pool thread, so event handlers raised here may not run on the
            // caller's thread.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.DoEvents()), cancellationToken);
        }

        /// <summary>
        /// Enables versioning on a bucket.
        /// </summary>
        public System.Threading.Tasks.Task EnableVersioning()
        {
            return EnableVersioning(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Enables versioning on a bucket.
        /// </summary>
        public async System.Threading.Tasks.Task EnableVersioning(System.Threading.CancellationToken cancellationToken)
        {
            // This works on the bucket held in the component's state.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.EnableVersioning()), cancellationToken);
        }

        /// <summary>
        /// Returns the region in which an existing bucket resides.
        /// </summary>
        public System.Threading.Tasks.Task<string> GetBucketLocation()
        {
            return GetBucketLocation(System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Returns the region in which an existing bucket resides.
        /// </summary>
        public async System.Threading.Tasks.Task<string> GetBucketLocation(System.Threading.CancellationToken cancellationToken)
        {
            // The region text comes from obj unchanged.
            return await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.GetBucketLocation()), cancellationToken);
        }

        /// <summary>
        /// Computes a pre-signed URL that points to a resource.
        /// </summary>
        public System.Threading.Tasks.Task<string> GetLink(string objectName, int expires)
        {
            return GetLink(objectName, expires, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Computes a pre-signed URL that points to a resource.
        /// </summary>
        public async System.Threading.Tasks.Task<string> GetLink(string objectName, int expires, System.Threading.CancellationToken cancellationToken)
        {
            // The link is built by obj. The value of expires is passed through with no range check
            // here.
            return await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.GetLink(objectName, expires)), cancellationToken);
        }

        /// <summary>
        /// Downloads an object.
        /// </summary>
        public System.Threading.Tasks.Task GetObject(string objectName)
        {
            return GetObject(objectName, System.Threading.CancellationToken.None);
        }

        /// <summary>
        /// Downloads an object.
        /// </summary>
        public async System.Threading.Tasks.Task GetObject(string objectName, System.Threading.CancellationToken cancellationToken)
        {
            // Whether an existing local file is replaced depends on Overwrite, and resuming
            // depends on StartByte and Range.
            await System.Threading.Tasks.Task.Run(()=>Call(()=>obj.GetObject(objectName)), cancellationToken);
        }

        /// <summary>
        /// Gets information about an object.
        /// </summary>
        public System.Threading.Tasks.Task GetObjectInfo(string objectName)
        {
            // This passes CancellationToken.None to the overload that takes a token.
            return GetObjectInfo(objectName, System.Threading.CancellationToken.None);
        }

    }
}
