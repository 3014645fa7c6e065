using System;
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>The error of a call of the S3 component, with its code (an HTTP status for the service's error answer).</summary>
	public class CloudStorageS3Exception : Exception {
		internal CloudStorageS3Exception(ApiException ex) : base(ex.Message, ex) { Code = ex.GetCode(); }
		public int Code { get; }
	}

	/// <summary>The error of a call of the Amazons3 component, with its code (an HTTP status for the service's error answer).</summary>
	public class CloudStorageAmazons3Exception : Exception {
		internal CloudStorageAmazons3Exception(ApiException ex) : base(ex.Message, ex) { Code = ex.GetCode(); }
		public int Code { get; }
	}

	/// <summary>The error of a call of the Azureblob component, with its code (an HTTP status for the service's error answer).</summary>
	public class CloudStorageAzureblobException : Exception {
		internal CloudStorageAzureblobException(ApiException ex) : base(ex.Message, ex) { Code = ex.GetCode(); }
		public int Code { get; }
	}

	/// <summary>The error of a call of the Sharefile component, with its code (an HTTP status for the service's error answer).</summary>
	public class CloudStorageSharefileException : Exception {
		internal CloudStorageSharefileException(ApiException ex) : base(ex.Message, ex) { Code = ex.GetCode(); }
		public int Code { get; }
	}
}
