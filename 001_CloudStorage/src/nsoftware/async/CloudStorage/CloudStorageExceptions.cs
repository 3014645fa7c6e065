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
		internal CloudStorageAzureblobException(ApiException ex, HttpRequestSender client = null) : base(ex.Message, ex) { Code = ServiceStatus.Of(ex, client); }
		public int Code { get; }
	}

	/// <summary>The error of a call of the Sharefile component, with its code (an HTTP status for the service's error answer).</summary>
	public class CloudStorageSharefileException : Exception {
		internal CloudStorageSharefileException(ApiException ex, HttpRequestSender client = null) : base(ex.Message, ex) { Code = ServiceStatus.Of(ex, client); }
		public int Code { get; }
	}

	internal static class ServiceStatus {
		/// <summary>The code of a client's error: for a service's error answer (600, or 603 for refused access) the HTTP status of its last answer.</summary>
		internal static int Of(ApiException ex, HttpRequestSender client) {
			return client != null && (ex.GetCode() == 600 || ex.GetCode() == 603) ? int.Parse(client.ParseStatusCode(client.GetStatusLine())) : ex.GetCode();
		}
	}
}
