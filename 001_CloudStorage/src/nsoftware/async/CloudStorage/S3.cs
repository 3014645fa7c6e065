using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using CloudStorage;

namespace nsoftware.async.CloudStorage {
	public partial class S3 : System.ComponentModel.Component, IConfigurable, IInterruptible, ICertificateHolder, ICloudClient {
		/// <summary>
		/// The PartMarker to use for the next request.
		/// </summary>
		/// <remarks>
		/// This property is used when listing multipart upload parts to set what page of parts to return.
		/// </remarks>
		[DefaultValue("")]
		[Description("A marker indicating what page of parts to return next.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		[Category("S3")]
		public string PartMarker {
			get {
			try {
				// Any ApiException from the underlying object is rethrown as
				// CloudStorageS3Exception, so callers catch one exception type for this component.
				// Other exception types pass through unchanged.
				return obj.GetPartMarker();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// The same wrapping applies on set, so a rejected marker value surfaces as a
				// CloudStorageS3Exception at the assignment itself.
				obj.SetPartMarker(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		/// <summary>
		/// A collection of multipart upload parts.
		/// </summary>
		/// <remarks>
		/// This property is a collection of the multipart upload parts returned after a call to listParts.
		/// </remarks>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Description("A collection of multipart upload parts.")]
		[Category("S3")]
		public nsoftware.async.CloudStorage.S3PartList Parts {
			get {
			try {
				// Each read builds a new S3PartList wrapper. Two reads of Parts therefore never
				// return the same reference, so compare contents rather than references. Read it
				// after listing parts, because it reflects whatever the underlying object holds at
				// the time of the read.
				return new nsoftware.async.CloudStorage.S3PartList(obj.GetParts(), true);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		/// <summary>
		/// This property includes a set of properties related to proxy access.
		/// </summary>
		/// <remarks>
		/// This property includes a set of properties related to proxy access.
		/// </remarks>
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("This property includes a set of properties related to proxy access.")]
		[Category("S3")]
		public nsoftware.async.CloudStorage.Proxy Proxy {
			get {
			try {
				// A null proxy from the underlying object is returned as null rather than as an
				// empty wrapper. ShouldSerializeProxy depends on this.
				ProxyData _lret = obj.GetProxy();
				return _lret == null ? null : new nsoftware.async.CloudStorage.Proxy(_lret);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// Null is passed through as null instead of being unwrapped, so assigning null
				// clears the proxy without a NullReferenceException.
				obj.SetProxy(value == null ? null : value.Unwrap());
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		/// <summary>
		/// Hidden from the code editor's member list. The designer finds this method by its name
		/// pattern and calls it to decide whether to write Proxy into generated code. Renaming it
		/// would make the designer always serialize the property.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeProxy() { return Proxy != null; }
		
		
		
		/// <summary>
		/// The collection of additional query parameters.
		/// </summary>
		/// <remarks>
		/// This property holds name-value pairs of additional query parameters to be included in the request.
		/// </remarks>
		[Browsable(true)]
		[Category("S3")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("Additional query parameters to be included in the request.")]
		public nsoftware.async.CloudStorage.S3QueryParamList QueryParams {
			get {
			try {
				// A new wrapper is built on every read, as with Parts, but the second argument
				// here is false where Parts passes true. Keep that difference if either call is
				// changed.
				return new nsoftware.async.CloudStorage.S3QueryParamList(obj.GetQueryParams(), false);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		
		
		/// <summary>
		/// The range of bytes to request.
		/// </summary>
		/// <remarks>
		/// This property is used to specify the range of bytes to request.  Use the syntax specified in RFC 2616.
		/// </remarks>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Description("The range of bytes to request.")]
		[Browsable(false)]
        [Category("S3")]
        [DefaultValue("")]

		public string Range {
			get {
			try {
				// The value is passed through without checks. Its syntax follows the byte-range
				// format named in the remarks above, for example "bytes=0-99" for the first
				// hundred bytes.
				return obj.GetRange();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetRange(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		

		/// <summary>
		/// The region to make requests against.
		/// </summary>
		/// <remarks>
		/// This property should refer to a valid AWS region.
		/// </remarks>
		[Browsable(true)]
		[Category("S3")]
		[DefaultValue("us-east-1")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Description("The region the component will make requests against.")]
		public string Region {
			get {
			try {
				// The DefaultValue of "us-east-1" tells the designer to skip serialization while
				// the value matches. If the underlying default ever differs, the designer output
				// and the runtime default will disagree.
				return obj.GetRegion();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetRegion(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		/// <summary>
		/// The secret key to use for authentication.
		/// </summary>
		/// <remarks>
		/// This property is used to set the secret key to use for authentication.
		/// </remarks>
		[DefaultValue("")]
		[Description("The secret key to use for authentication.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Browsable(true)]
		[Category("S3")]
		public string SecretKey {
			get {
			try {
				// The secret is marked Visible to the designer and is written into generated
				// designer code whenever it differs from the empty default.
				return obj.GetSecretKey();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetSecretKey(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		
		/// <summary>
		/// The S3 service provider to use.
		/// </summary>
		/// <remarks>
		/// This property is used to specify which S3 service provider to interface with.
		/// </remarks>
		[Category("S3")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(S3ServiceProviders.spAmazonS3)]
        [Browsable(false)]
		[Description("The S3 service provider to use.")]
		public S3ServiceProviders ServiceProvider {
			get {
			try {
				// The integer from the underlying object is cast to the enum without a range
				// check. An unknown value becomes an undefined S3ServiceProviders member rather
				// than an error.
				return (S3ServiceProviders)obj.GetServiceProvider();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// The enum's integer values must match the numbers the underlying object expects,
				// so S3ServiceProviders members must not be renumbered.
				obj.SetServiceProvider((int)value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		/// <summary>
		/// Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.
		/// </summary>
		/// <remarks>
		/// This property contains the certificate to handle as a trusted certificate during the handshake process.
		/// <para>Setting this value instructs the component to unconditionally accept the server certificate that matches the supplied certificate.</para>
		/// </remarks>
		[Browsable(true)]
		[Category("S3")]
		[Description("Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Editor("nsoftware.async.CloudStorage.CertificateUITypeEditor, nsoftware.CloudStorage.Design, Version=22.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		public nsoftware.async.CloudStorage.Certificate SSLAcceptServerCert {
			get {
			try {
				// A null handle maps to a null Certificate, so "no certificate accepted" reads as
				// null rather than as an empty object.
				CertificateHandle _lret = obj.GetSSLAcceptServerCert();
				return _lret == null ? null : new nsoftware.async.CloudStorage.Certificate(_lret);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// Assigning null clears the accepted certificate. A non-null value is unwrapped to
				// its handle before being stored.
				obj.SetSSLAcceptServerCert(value == null ? null : value.Unwrap());
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		/// <summary>
		/// The designer writes SSLAcceptServerCert only when one is set.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLAcceptServerCert() { return SSLAcceptServerCert != null; }
		
		
		/// <summary>
		/// The certificate to be used during SSL negotiation.
		/// </summary>
		/// <remarks>
		/// This property contains the certificate to be used during SSL negotiation.
		/// </remarks>
		[Editor("nsoftware.async.CloudStorage.CertificateUITypeEditor, nsoftware.CloudStorage.Design, Version=22.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		[Description("The certificate to be used during SSL negotiation.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Browsable(true)]
        [Category("S3")]
		public nsoftware.async.CloudStorage.Certificate SSLCert {
			get {
			try {
				// Null maps to null, so with no client certificate configured this property reads
				// as null.
				CertificateHandle _lret = obj.GetSSLCert();
				return _lret == null ? null : new nsoftware.async.CloudStorage.Certificate(_lret);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// Null clears the client certificate. A non-null value is passed on as its
				// unwrapped handle.
				obj.SetSSLCert(value == null ? null : value.Unwrap());
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		/// <summary>
		/// The designer writes SSLCert only when it is non-null.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLCert() { return SSLCert != null; }

		
		
		/// <summary>
		/// This specifies the SSL/TLS implementation to use.
		/// </summary>
		/// <remarks>
		/// This property specifies the SSL/TLS implementation to use.
		/// </remarks>
		[DefaultValue(S3SSLProviders.sslpAutomatic)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Browsable(true)]
		[Description("This specifies the SSL/TLS implementation to use.")]
        [Category("S3")]
		public S3SSLProviders SSLProvider {
			get {
			try {
				// The integer is cast to S3SSLProviders without validation, as with
				// ServiceProvider. The enum numbering must match what the underlying object
				// returns.
				return (S3SSLProviders)obj.GetSSLProvider();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// The enum is sent as its integer value, so the member numbers are part of the
				// contract with the underlying object.
				obj.SetSSLProvider((int)value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		

		/// <summary>
		/// The server certificate for the last established connection.
		/// </summary>
		/// <remarks>
		/// This property contains the server certificate for the last established connection.
		/// </remarks>
		[ReadOnly(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Description("The server certificate for the last established connection.")]
		[Browsable(true)]
        [Category("S3")]
        public nsoftware.async.CloudStorage.Certificate SSLServerCert {
			get {
			try {
				// The value reflects the last established connection only. It is null before any
				// connection, and it changes after each new handshake.
				CertificateHandle _lret = obj.GetSSLServerCert();
				return _lret == null ? null : new nsoftware.async.CloudStorage.Certificate(_lret);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		/// <summary>
		/// Always returns false. The server certificate is read-only runtime state and must never
		/// be written into designer code.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLServerCert() { return false; }
		
		
		
		/// <summary>
		/// The byte offset from which to resume the upload or download.
		/// </summary>
		/// <remarks>
		/// This property specifies the starting byte number from which the <see cref="CreateObject(string)"/> or <see cref="GetObject(string)"/> method begins the upload or download.
		/// </remarks>
		[Description("The byte offset from which to resume the upload or download.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [DefaultValue(0L)]
        [Browsable(false)]
        [Category("S3")]
        public long StartByte {
			get {
			try {
				// The offset is a long, so resumes past 2 GB are representable. The default of 0
				// starts the transfer at the first byte.
				return obj.GetStartByte();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// The value is passed as given. Per the remarks, it applies to the next
				// CreateObject or GetObject call, so set it before calling either of them.
				obj.SetStartByte(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		
		/// <summary>
		/// A timeout for the component.
		/// </summary>
		/// <remarks>
		/// This property includes a timeout for the component.  If the timeout expires and the operation has not yet completed, the component fails with an error.
		/// <para>By default, this property is set to 60 (seconds).</para>
		/// </remarks>
		[Description("A timeout for the component.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        [DefaultValue(60)]
        [Category("S3")]
        [Browsable(true)]
        public int Timeout {
			get {
			try {
				// The value is in seconds, with a default of 60. Per the remarks, an operation
				// still running when it expires fails with an error.
				return obj.GetTimeout();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				// No range check happens here, so any int, including zero or a negative value, is
				// forwarded to the underlying object.
				obj.SetTimeout(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}

		
		/// <summary>
		/// Whether to use SSL/TLS when connecting.
		/// </summary>
		/// <remarks>
		/// By default, this property is true. Use of SSL/TLS can be turned off (<i>not recommended</i>) by setting this property to false.
		/// </remarks>
		[Description("Whether to use SSL/TLS when connecting.")]
		[DefaultValue(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		[Category("S3")]

		public bool UseSSL {
			get {
			try {
				// The default is true. Setting this to false sends requests without TLS.
				return obj.GetUseSSL();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetUseSSL(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		
		/// <summary>
		/// Whether or not to use virtual hosting.
		/// </summary>
		/// <remarks>
		/// By default the component performs requests using virtual hosting. With virtual hosting the bucket name is included in the hostname in the request URL (e.g. bucket.s3.amazonaws.com). If this property is set to false, the component will instead perform requests using path-based access, where the bucket name is included in the path of the request URL (e.g. s3.amazonaws.com/bucket).
		/// </remarks>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Description("Determines which URL style to use when making requests.")]
		[DefaultValue(true)]
		[Browsable(false)]
		[Category("S3")]
		public bool UseVirtualHosting {
			get {
			try {
				// True puts the bucket in the hostname, as in bucket.s3.amazonaws.com. False puts
				// it in the path, as in s3.amazonaws.com/bucket.
				return obj.GetUseVirtualHosting();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetUseVirtualHosting(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		
		/// <summary>
		/// The VersionId to make request against.
		/// </summary>
		/// <remarks>
		/// This property is used specify the version of an object to make a request against.
		/// </remarks>
		[Browsable(false)]
		[Description("The object version to make requests against.")]
		[DefaultValue("")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Category("S3")]
		public string VersionId {
			get {
			try {
				// An empty string is the default and means no specific version is requested.
				return obj.GetVersionId();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetVersionId(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		/// <summary>
		/// The VersionMarker to use for the next request.
		/// </summary>
		/// <remarks>
		/// This property is used when listing object versions to set what page of versions to return.
		/// </remarks>
		[DefaultValue("")]
		[Browsable(false)]
		[Description("A marker indicating what page of object versions to return next.")]
		[Category("S3")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string VersionMarker {
			get {
			try {
				// The value is carried between list calls to request the next page of object
				// versions. The empty default starts from the first page.
				return obj.GetVersionMarker();
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
			set {
			try {
				obj.SetVersionMarker(value);
			}catch(ApiException _ex){
				throw new CloudStorageS3Exception(_ex);
			}
			}
		}
		
		
		/// <summary>
		/// Aborts a multipart upload and deletes any uploaded parts.
		/// </summary>
		/// <remarks>
		/// If a multipart upload is in progress, this method will abort the upload and delete any uploaded parts.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="uploadId">The unique identifier of the multipart upload to abort.</param>
		public System.Threading.Tasks.Task AbortMultipartUpload(string objectName, string uploadId) {
			// Delegates with CancellationToken.None, which can never be cancelled, so this
			// overload runs to completion or failure.
			return AbortMultipartUpload(objectName, uploadId, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Aborts a multipart upload and deletes any uploaded parts.
		/// </summary>
		/// <remarks>
		/// If a multipart upload is in progress, this method will abort the upload and delete any uploaded parts.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="uploadId">The unique identifier of the multipart upload to abort.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(AbortMultipartUploadMachine))]
        public System.Threading.Tasks.Task AbortMultipartUpload(string objectName,string uploadId, System.Threading.CancellationToken cancellationToken) {
			// This hand-written equivalent of an async method drives AbortMultipartUploadMachine
			// through the standard builder, so the caller gets a Task like any async method
			// returns.
			AbortMultipartUploadMachine stateMachine = new AbortMultipartUploadMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.uploadId = uploadId;
			// All inputs must be copied into the machine before Start, because Start runs the
			// machine's body immediately on the calling thread.
			stateMachine.cancellationToken = cancellationToken;
			// A state of -1 marks the machine as not yet started, which is the value the machine's
			// first step expects.
			stateMachine._state = -1;
			// Start runs synchronously up to the first pending await. Any exception is captured
			// into the returned task rather than thrown from this call.
			stateMachine._builder.Start(ref stateMachine);
			// The task completes when the machine finishes. It faults if the operation fails and
			// is canceled if the token is honoured.
			return stateMachine._builder.Task;
		}

		/// <summary>Adds metadata to be stored along with the object.</summary>
		/// <remarks>
		/// When storing an object using <see cref="CreateObject(string)"/>, this method can be called to set additional metadata for the object.
		/// </remarks>
		/// <param name="name">Metadata name.</param>
		/// <param name="value">Metadata value.</param>
		public System.Threading.Tasks.Task AddMetadata(string name,string value) {
			// Delegates with a token that never cancels.
			return AddMetadata(name, value, System.Threading.CancellationToken.None);
		}

		/// <summary>Adds metadata to be stored along with the object.</summary>
		/// <remarks>
		/// When storing an object using <see cref="CreateObject(string)"/>, this method can be called to set additional metadata for the object.
		/// </remarks>
		/// <param name="name">Metadata name.</param>
		/// <param name="value">Metadata value.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(AddMetadataMachine))]
        public System.Threading.Tasks.Task AddMetadata(string name,string value, System.Threading.CancellationToken cancellationToken) {
			// The same builder pattern applies as in AbortMultipartUpload: set every field, then
			// set the state to -1, then call Start.
			AddMetadataMachine stateMachine = new AddMetadataMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.name = name;
			stateMachine.value = value;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>Adds a query parameter to be included in the request.</summary>
		/// <remarks>
		/// This method is used to add to the list of query parameters to be included in the request.
		/// </remarks>
		/// <param name="name">Name of the query parameter.</param>
		/// <param name="value">Value of the query parameter.</param>
		public System.Threading.Tasks.Task AddQueryParam(string name,string value) {
			// Delegates with a token that never cancels.
			return AddQueryParam(name, value, System.Threading.CancellationToken.None);
		}

		/// <summary>Adds a query parameter to be included in the request.</summary>
		/// <remarks>
		/// This method is used to add to the list of query parameters to be included in the request.
		/// </remarks>
		/// <param name="name">Name of the query parameter.</param>
		/// <param name="value">Value of the query parameter.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(AddQueryParamMachine))]
        public System.Threading.Tasks.Task AddQueryParam(string name,string value, System.Threading.CancellationToken cancellationToken) {
			// The name and value are captured before Start because the body begins running inside
			// Start.
			AddQueryParamMachine stateMachine = new AddQueryParamMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.name = name;
			stateMachine.value = value;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Appends an object to an existing appendable object.
		/// </summary>
		/// <remarks>
		/// This method is used to append to the end of an appendable object.
		/// </remarks>
		/// <param name="objectName">Name of the object.</param>
		public System.Threading.Tasks.Task AppendObject(string objectName) {
			// Delegates with a token that never cancels.
			return AppendObject(objectName, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Appends an object to an existing appendable object.
		/// </summary>
		/// <remarks>
		/// This method is used to append to the end of an appendable object.
		/// </remarks>
		/// <param name="objectName">Name of the object.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(AppendObjectMachine))]
        public System.Threading.Tasks.Task AppendObject(string objectName, System.Threading.CancellationToken cancellationToken) {
			// The objectName must be assigned before Start, since Start immediately begins
			// executing the append.
			AppendObjectMachine stateMachine = new AppendObjectMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Determines whether the bucket currently exists.
		/// </summary>
		/// <remarks>
		/// This method determines whether the bucket currently exists.
		/// </remarks>
		/// <returns>True if the bucket exists, and false if the bucket does not exist.</returns>
		public System.Threading.Tasks.Task<bool> BucketExists() {
			// Delegates with a token that never cancels.
			return BucketExists(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Determines whether the bucket currently exists.
		/// </summary>
		/// <remarks>
		/// This method determines whether the bucket currently exists.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		/// <returns>True if the bucket exists, and false if the bucket does not exist.</returns>
		[AsyncStateMachine(typeof(BucketExistsMachine))]
        public System.Threading.Tasks.Task<bool> BucketExists(System.Threading.CancellationToken cancellationToken) {
			BucketExistsMachine stateMachine = new BucketExistsMachine();
			// A generic builder is used here so the returned Task carries the bool result.
			stateMachine._builder = AsyncTaskMethodBuilder<bool>.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Determines whether versioning is currently enabled.
		/// </summary>
		/// <remarks>
		/// This method determines whether versioning is currently enabled.
		/// </remarks>
		/// <returns>True if versioning is currently enabled, and false if not.</returns>
		public System.Threading.Tasks.Task<bool> CheckVersioningEnabled() {
			// Delegates with a token that never cancels.
			return CheckVersioningEnabled(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Determines whether versioning is currently enabled.
		/// </summary>
		/// <remarks>
		/// This method determines whether versioning is currently enabled.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		/// <returns>True if versioning is currently enabled, and false if not.</returns>
		[AsyncStateMachine(typeof(CheckVersioningEnabledMachine))]
        public System.Threading.Tasks.Task<bool> CheckVersioningEnabled(System.Threading.CancellationToken cancellationToken) {
			CheckVersioningEnabledMachine stateMachine = new CheckVersioningEnabledMachine();
			// The generic builder carries the bool result that the machine sets on completion.
			stateMachine._builder = AsyncTaskMethodBuilder<bool>.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Completes a multipart upload.
		/// </summary>
		/// <remarks>
		/// This method completes the multipart upload of the specified object.
		/// </remarks>
		/// <param name="objectName">The name of the object the parts were uploaded for.</param>
		/// <param name="uploadId">The unique identifier of the multipart upload.</param>
		public System.Threading.Tasks.Task CompleteMultipartUpload(string objectName,string uploadId) {
			// Delegates with a token that never cancels.
			return CompleteMultipartUpload(objectName, uploadId, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Completes a multipart upload.
		/// </summary>
		/// <remarks>
		/// This method completes the multipart upload of the specified object.
		/// </remarks>
		/// <param name="objectName">The name of the object the parts were uploaded for.</param>
		/// <param name="uploadId">The unique identifier of the multipart upload.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(CompleteMultipartUploadMachine))]
        public System.Threading.Tasks.Task CompleteMultipartUpload(string objectName,string uploadId, System.Threading.CancellationToken cancellationToken) {
			// Both objectName and uploadId are captured before Start. They must name the same
			// upload that the parts were sent for.
			CompleteMultipartUploadMachine stateMachine = new CompleteMultipartUploadMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.uploadId = uploadId;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Builds configuration data from component properties, or configures
		/// the instance with provided data.
		/// </summary>
		/// <param name="configurationString">A string containing configuration settings (name/value pairs) for the component.</param>
		/// <returns>A string containing configuration data for the component.</returns>
		public System.Threading.Tasks.Task<string> Config(string configurationString) {
			// Delegates with a token that never cancels.
			return Config(configurationString, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Builds configuration data from component properties, or configures
		/// the instance with provided data.
		/// </summary>
		/// <param name="configurationString">A string containing configuration settings (name/value pairs) for the component.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		/// <returns>A string containing configuration data for the component.</returns>
		[AsyncStateMachine(typeof(ConfigMachine))]
        public System.Threading.Tasks.Task<string> Config(string configurationString, System.Threading.CancellationToken cancellationToken) {
			ConfigMachine stateMachine = new ConfigMachine();
			// The string builder returns whatever configuration data the machine produces.
			stateMachine._builder = AsyncTaskMethodBuilder<string>.Create();
			stateMachine._this = this;
			stateMachine.configurationString = configurationString;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Copies one object to another bucket.
		/// </summary>
		/// <remarks>
		/// This method copies one object to another bucket.
		/// </remarks>
		/// <param name="srcObjectName">The name of the object to copy.</param>
		/// <param name="destBucket">The bucket to copy the object into.</param>
		/// <param name="destObjectName">The name to use for the newly copied object.</param>
		public System.Threading.Tasks.Task CopyObject(string srcObjectName,string destBucket,string destObjectName) {
			// Delegates with a token that never cancels.
			return CopyObject(srcObjectName, destBucket, destObjectName, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Copies one object to another bucket.
		/// </summary>
		/// <remarks>
		/// This method copies one object to another bucket.
		/// </remarks>
		/// <param name="srcObjectName">The name of the object to copy.</param>
		/// <param name="destBucket">The bucket to copy the object into.</param>
		/// <param name="destObjectName">The name to use for the newly copied object.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(CopyObjectMachine))]
        public System.Threading.Tasks.Task CopyObject(string srcObjectName,string destBucket,string destObjectName, System.Threading.CancellationToken cancellationToken) {
			// All three copy arguments must be set before Start, which begins the copy right away.
			CopyObjectMachine stateMachine = new CopyObjectMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.srcObjectName = srcObjectName;
			stateMachine.destBucket = destBucket;
			stateMachine.destObjectName = destObjectName;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Copies a part for a multipart upload.
		/// </summary>
		/// <remarks>
		/// <para>This method is used to copy data into a part of a multipart upload of another object.</para>
		/// </remarks>
		/// <param name="srcObjectName">The name of the object to copy from.</param>
		/// <param name="destBucket">The bucket to copy the part to.</param>
		/// <param name="destObjectName">The name to use for the object being copied to.</param>
		/// <param name="destPartNumber">The part number to use for the copied part.</param>
		/// <param name="destUploadId">The unique identifier of the multipart upload for the destination object.</param>
		public System.Threading.Tasks.Task CopyPart(string srcObjectName,string destBucket,string destObjectName,int destPartNumber,string destUploadId) {
			// Delegates with a token that never cancels.
			return CopyPart(srcObjectName, destBucket, destObjectName, destPartNumber, destUploadId, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Copies a part for a multipart upload.
		/// </summary>
		/// <remarks>
		/// <para>This method is used to copy data into a part of a multipart upload of another object.</para>
		/// </remarks>
		/// <param name="srcObjectName">The name of the object to copy from.</param>
		/// <param name="destBucket">The bucket to copy the part to.</param>
		/// <param name="destObjectName">The name to use for the object being copied to.</param>
		/// <param name="destPartNumber">The part number to use for the copied part.</param>
		/// <param name="destUploadId">The unique identifier of the multipart upload for the destination object.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(CopyPartMachine))]
        public System.Threading.Tasks.Task CopyPart(string srcObjectName,string destBucket,string destObjectName,int destPartNumber,string destUploadId, System.Threading.CancellationToken cancellationToken) {
			// The destination part number and upload id are captured together. They identify which
			// slot of which multipart upload receives the copied data.
			CopyPartMachine stateMachine = new CopyPartMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.srcObjectName = srcObjectName;
			stateMachine.destBucket = destBucket;
			stateMachine.destObjectName = destObjectName;
			stateMachine.destPartNumber = destPartNumber;
			stateMachine.destUploadId = destUploadId;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Creates a bucket.
		/// </summary>
		/// <remarks>
		/// This method creates the bucket specified in the Bucket property.
		/// </remarks>
		public System.Threading.Tasks.Task CreateBucket() {
			// Delegates with a token that never cancels.
			return CreateBucket(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Creates a bucket.
		/// </summary>
		/// <remarks>
		/// This method creates the bucket specified in the Bucket property.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(CreateBucketMachine))]
        public System.Threading.Tasks.Task CreateBucket(System.Threading.CancellationToken cancellationToken) {
			// This method takes no per-call arguments. The target comes from the component's
			// state, as the remarks say.
			CreateBucketMachine stateMachine = new CreateBucketMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Uploads an object.
		/// </summary>
		/// <remarks>
		/// Call this method to upload an object to the bucket.
		/// If an error occurs during the upload or the transfer is interrupted, an error is thrown.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		public System.Threading.Tasks.Task CreateObject(string objectName) {
			// Delegates with a token that never cancels.
			return CreateObject(objectName, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Uploads an object.
		/// </summary>
		/// <remarks>
		/// Call this method to upload an object to the bucket.
		/// If an error occurs during the upload or the transfer is interrupted, an error is thrown.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(CreateObjectMachine))]
        public System.Threading.Tasks.Task CreateObject(string objectName, System.Threading.CancellationToken cancellationToken) {
			// The upload begins inside Start. Set StartByte and call AddMetadata before calling
			// this method, not after.
			CreateObjectMachine stateMachine = new CreateObjectMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Deletes a bucket.
		/// </summary>
		/// <remarks>
		/// This method deletes the bucket specified in the Bucket property.
		/// </remarks>
		public System.Threading.Tasks.Task DeleteBucket() {
			// Delegates with a token that never cancels.
			return DeleteBucket(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Deletes a bucket.
		/// </summary>
		/// <remarks>
		/// This method deletes the bucket specified in the Bucket property.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(DeleteBucketMachine))]
        public System.Threading.Tasks.Task DeleteBucket(System.Threading.CancellationToken cancellationToken) {
			// The bucket to delete comes from component state, not from an argument.
			DeleteBucketMachine stateMachine = new DeleteBucketMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Deletes the specified object.
		/// </summary>
		/// <remarks>
		/// Call this method to delete the specified object in the bucket.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		public System.Threading.Tasks.Task DeleteObject(string objectName) {
			// Delegates with a token that never cancels.
			return DeleteObject(objectName, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Deletes the specified object.
		/// </summary>
		/// <remarks>
		/// Call this method to delete the specified object in the bucket.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(DeleteObjectMachine))]
        public System.Threading.Tasks.Task DeleteObject(string objectName, System.Threading.CancellationToken cancellationToken) {
			// The objectName is captured before Start. If VersionId is set, it is part of the
			// component state at the time of the call.
			DeleteObjectMachine stateMachine = new DeleteObjectMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Disables versioning of the bucket.
		/// </summary>
		/// <remarks>
		/// This method may be used to disable versioning for all objects the bucket.
		/// </remarks>
		public System.Threading.Tasks.Task DisableVersioning() {
			// Delegates with a token that never cancels.
			return DisableVersioning(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Disables versioning of the bucket.
		/// </summary>
		/// <remarks>
		/// This method may be used to disable versioning for all objects the bucket.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(DisableVersioningMachine))]
        public System.Threading.Tasks.Task DisableVersioning(System.Threading.CancellationToken cancellationToken) {
			// This call has no arguments and acts on the bucket in component state.
			DisableVersioningMachine stateMachine = new DisableVersioningMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Process any 'buffered' events that have occurred.
		/// </summary>
		/// <remarks>
		/// This method will fire any events that have queued up based on activity taking place in the background.
		/// </remarks>
		public System.Threading.Tasks.Task DoEvents() {
			// Delegates with a token that never cancels.
			return DoEvents(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Process any 'buffered' events that have occurred.
		/// </summary>
		/// <remarks>
		/// This method will fire any events that have queued up based on activity taking place in the background.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(DoEventsMachine))]
        public System.Threading.Tasks.Task DoEvents(System.Threading.CancellationToken cancellationToken) {
			// Queued events are raised while this task runs, on whichever thread the machine runs
			// on.
			DoEventsMachine stateMachine = new DoEventsMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Enables versioning of the bucket.
		/// </summary>
		/// <remarks>
		/// This method may be used to enable versioning for all objects the bucket.
		/// </remarks>
		public System.Threading.Tasks.Task EnableVersioning() {
			// Delegates with a token that never cancels.
			return EnableVersioning(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Enables versioning of the bucket.
		/// </summary>
		/// <remarks>
		/// This method may be used to enable versioning for all objects the bucket.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(EnableVersioningMachine))]
        public System.Threading.Tasks.Task EnableVersioning(System.Threading.CancellationToken cancellationToken) {
			// This call has no arguments and acts on the bucket in component state.
			EnableVersioningMachine stateMachine = new EnableVersioningMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Gets a bucket's location.
		/// </summary>
		/// <remarks>
		/// This method gets the specified bucket's location.
		/// </remarks>
		/// <returns>The bucket's location.</returns>
		public System.Threading.Tasks.Task<string> GetBucketLocation() {
			// Delegates with a token that never cancels.
			return GetBucketLocation(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Gets a bucket's location.
		/// </summary>
		/// <remarks>
		/// This method gets the specified bucket's location.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		/// <returns>The bucket's location.</returns>
		[AsyncStateMachine(typeof(GetBucketLocationMachine))]
        public System.Threading.Tasks.Task<string> GetBucketLocation(System.Threading.CancellationToken cancellationToken) {
			GetBucketLocationMachine stateMachine = new GetBucketLocationMachine();
			// The string builder returns the location text produced by the machine.
			stateMachine._builder = AsyncTaskMethodBuilder<string>.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Gets the link required to download a file.
		/// </summary>
		/// <remarks>
		/// This method builds and returns the link required to download a file.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="expires">The expiration (in seconds from the current time) included in the link. This determines how long the link will be valid.</param>
		/// <returns>The generated link.</returns>
		public System.Threading.Tasks.Task<string> GetLink(string objectName,int expires) {
			// Delegates with a token that never cancels.
			return GetLink(objectName, expires, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Gets the link required to download a file.
		/// </summary>
		/// <remarks>
		/// This method builds and returns the link required to download a file.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="expires">The expiration (in seconds from the current time) included in the link. This determines how long the link will be valid.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		/// <returns>The generated link.</returns>
		[AsyncStateMachine(typeof(GetLinkMachine))]
        public System.Threading.Tasks.Task<string> GetLink(string objectName,int expires, System.Threading.CancellationToken cancellationToken) {
			// The expires value is seconds from the time of the call. For example, 3600 yields a
			// link valid for one hour. It is an int, so the largest lifetime it can express is
			// about 68 years.
			GetLinkMachine stateMachine = new GetLinkMachine();
			stateMachine._builder = AsyncTaskMethodBuilder<string>.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.expires = expires;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Downloads an object.
		/// </summary>
		/// <remarks>
		/// Call this method to download the remote object <paramref name="objectName"/>.
		/// If an error occurs during the download or the transfer is interrupted, an error is thrown.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		public System.Threading.Tasks.Task GetObject(string objectName) {
			// Delegates with a token that never cancels.
			return GetObject(objectName, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Downloads an object.
		/// </summary>
		/// <remarks>
		/// Call this method to download the remote object <paramref name="objectName"/>.
		/// If an error occurs during the download or the transfer is interrupted, an error is thrown.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(GetObjectMachine))]
        public System.Threading.Tasks.Task GetObject(string objectName, System.Threading.CancellationToken cancellationToken) {
			// The download starts inside Start. Range, StartByte and VersionId must already be set
			// before this call for them to apply.
			GetObjectMachine stateMachine = new GetObjectMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Gets information about an object.
		/// </summary>
		/// <remarks>
		/// This method gets information about the specified object in the bucket.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		public System.Threading.Tasks.Task GetObjectInfo(string objectName) {
			// Delegates with a token that never cancels.
			return GetObjectInfo(objectName, System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Gets information about an object.
		/// </summary>
		/// <remarks>
		/// This method gets information about the specified object in the bucket.
		/// </remarks>
		/// <param name="objectName">Object name.</param>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(GetObjectInfoMachine))]
        public System.Threading.Tasks.Task GetObjectInfo(string objectName, System.Threading.CancellationToken cancellationToken) {
			// The objectName is captured before Start, since the request begins inside Start.
			GetObjectInfoMachine stateMachine = new GetObjectInfoMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.objectName = objectName;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Interrupt any pending actions.
		/// </summary>
		/// <remarks>
		/// This method interrupts pending actions. It is used with callback functionality
		/// to cancel download/upload operations.
		/// </remarks>
		public System.Threading.Tasks.Task Interrupt() {
			// Delegates with a token that never cancels.
			return Interrupt(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Interrupt any pending actions.
		/// </summary>
		/// <remarks>
		/// This method interrupts pending actions. It is used with callback functionality
		/// to cancel download/upload operations.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(InterruptMachine))]
        public System.Threading.Tasks.Task Interrupt(System.Threading.CancellationToken cancellationToken) {
			// This is itself asynchronous. It interrupts other pending work on this component
			// rather than the task it returns.
			InterruptMachine stateMachine = new InterruptMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Lists the buckets.
		/// </summary>
		/// <remarks>
		/// This method gets a list of buckets corresponding to the provided credentials.
		/// </remarks>
		public System.Threading.Tasks.Task ListBuckets() {
			// Delegates with a token that never cancels.
			return ListBuckets(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Lists the buckets.
		/// </summary>
		/// <remarks>
		/// This method gets a list of buckets corresponding to the provided credentials.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(ListBucketsMachine))]
        public System.Threading.Tasks.Task ListBuckets(System.Threading.CancellationToken cancellationToken) {
			// The buckets listed are those visible to the configured credentials, so set the
			// credentials before calling.
			ListBucketsMachine stateMachine = new ListBucketsMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Gets a list of the multipart uploads in progress.
		/// </summary>
		/// <remarks>
		/// This method gets a list of the multipart uploads in progress for the specified bucket.
		/// </remarks>
		public System.Threading.Tasks.Task ListMultipartUploads() {
			// Delegates with a token that never cancels.
			return ListMultipartUploads(System.Threading.CancellationToken.None);
		}

		/// <summary>
		/// Gets a list of the multipart uploads in progress.
		/// </summary>
		/// <remarks>
		/// This method gets a list of the multipart uploads in progress for the specified bucket.
		/// </remarks>
		/// <param name="cancellationToken">A cancellation token that may be used to cancel the operation.</param>
		[AsyncStateMachine(typeof(ListMultipartUploadsMachine))]
        public System.Threading.Tasks.Task ListMultipartUploads(System.Threading.CancellationToken cancellationToken) {
			// This lists the uploads for the bucket held in component state.
			ListMultipartUploadsMachine stateMachine = new ListMultipartUploadsMachine();
			stateMachine._builder = AsyncTaskMethodBuilder.Create();
			stateMachine._this = this;
			stateMachine.cancellationToken = cancellationToken;
			stateMachine._state = -1;
			stateMachine._builder.Start(ref stateMachine);
			return stateMachine._builder.Task;
		}

		/// <summary>
		/// Lists the objects in the bucket.
		/// </summary>
		/// <remarks>
		/// This method gets a list of objects corresponding to the provided bucket.
		/// </remarks>
		public System.Threading.Tasks.Task ListObjects() {
			// Delegates with a token that never cancels.
			return ListObjects(System.Threading.CancellationToken.None);
		}

	}
}
