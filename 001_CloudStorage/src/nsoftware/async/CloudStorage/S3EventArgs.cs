using System;

namespace nsoftware.async.CloudStorage {
	/// <summary>Event data of S3: the end of a transfer (Direction 0: upload, 1: download).</summary>
	public class S3EndTransferEventArgs : EventArgs {
		internal S3EndTransferEventArgs(int direction) { Direction = direction; }
		public int Direction { get; }
	}

	/// <summary>Event data of S3: an error in the component's background work.</summary>
	public class S3ErrorEventArgs : EventArgs {
		internal S3ErrorEventArgs(int errorCode, string description) { ErrorCode = errorCode; Description = description; }
		public int ErrorCode { get; }
		public string Description { get; }
	}

	/// <summary>Event data of S3: a header of a response.</summary>
	public class S3HeaderEventArgs : EventArgs {
		internal S3HeaderEventArgs(string field, string value) { Field = field; Value = value; }
		public string Field { get; }
		public string Value { get; }
	}

	/// <summary>Event data of S3: a line of the component's log.</summary>
	public class S3LogEventArgs : EventArgs {
		internal S3LogEventArgs(int logLevel, string message, string logType) { LogLevel = logLevel; Message = message; LogType = logType; }
		public int LogLevel { get; }
		public string Message { get; }
		public string LogType { get; }
	}

	/// <summary>Event data of S3: the progress of a transfer.</summary>
	public class S3ProgressEventArgs : EventArgs {
		internal S3ProgressEventArgs(int direction, long bytesTransferred, long totalBytes, int percentDone) { Direction = direction; BytesTransferred = bytesTransferred; TotalBytes = totalBytes; PercentDone = percentDone; }
		public int Direction { get; }
		public long BytesTransferred { get; }
		public long TotalBytes { get; }
		public int PercentDone { get; }
	}

	/// <summary>Event data of S3: the start of a transfer (Direction 0: upload, 1: download).</summary>
	public class S3StartTransferEventArgs : EventArgs {
		internal S3StartTransferEventArgs(int direction) { Direction = direction; }
		public int Direction { get; }
	}

	/// <summary>Event data of S3: data sent (Direction 0) or received (Direction 1).</summary>
	public class S3TransferEventArgs : EventArgs {
		internal S3TransferEventArgs(int direction, long bytesTransferred, int percentDone, byte[] text) { Direction = direction; BytesTransferred = bytesTransferred; PercentDone = percentDone; TextB = text; }
		public int Direction { get; }
		public long BytesTransferred { get; }
		public int PercentDone { get; }
		public byte[] TextB { get; }
		public string Text { get { return global::CloudStorage.ByteEncoder.GetString(TextB, "UTF-8"); } }
	}

	/// <summary>Event data of S3: the server's certificate during the TLS handshake; set Accept to accept a certificate that did not verify.</summary>
	public class S3SSLServerAuthenticationEventArgs : EventArgs {
		internal S3SSLServerAuthenticationEventArgs(byte[] certEncoded, string certSubject, string certIssuer, string status, bool accept) { CertEncoded = certEncoded; CertSubject = certSubject; CertIssuer = certIssuer; Status = status; Accept = accept; }
		public byte[] CertEncoded { get; }
		public string CertSubject { get; }
		public string CertIssuer { get; }
		public string Status { get; }
		public bool Accept { get; set; }
	}

	/// <summary>Event data of S3: the progress of the TLS connection.</summary>
	public class S3SSLStatusEventArgs : EventArgs {
		internal S3SSLStatusEventArgs(string message) { Message = message; }
		public string Message { get; }
	}

	/// <summary>Event data of S3: a bucket that ListBuckets returns.</summary>
	public class S3BucketListEventArgs : EventArgs {
		internal S3BucketListEventArgs(string bucketName, string creationDate) { BucketName = bucketName; CreationDate = creationDate; }
		public string BucketName { get; }
		public string CreationDate { get; }
	}
}
