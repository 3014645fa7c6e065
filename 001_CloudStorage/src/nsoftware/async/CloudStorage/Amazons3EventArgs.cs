using System;

namespace nsoftware.async.CloudStorage {
	/// <summary>Event data of Amazons3: the end of a transfer (Direction 0: upload, 1: download).</summary>
	public class Amazons3EndTransferEventArgs : EventArgs {
		internal Amazons3EndTransferEventArgs(int direction) { Direction = direction; }
		public int Direction { get; }
	}

	/// <summary>Event data of Amazons3: an error in the component's background work.</summary>
	public class Amazons3ErrorEventArgs : EventArgs {
		internal Amazons3ErrorEventArgs(int errorCode, string description) { ErrorCode = errorCode; Description = description; }
		public int ErrorCode { get; }
		public string Description { get; }
	}

	/// <summary>Event data of Amazons3: a header of a response.</summary>
	public class Amazons3HeaderEventArgs : EventArgs {
		internal Amazons3HeaderEventArgs(string field, string value) { Field = field; Value = value; }
		public string Field { get; }
		public string Value { get; }
	}

	/// <summary>Event data of Amazons3: a line of the component's log.</summary>
	public class Amazons3LogEventArgs : EventArgs {
		internal Amazons3LogEventArgs(int logLevel, string message, string logType) { LogLevel = logLevel; Message = message; LogType = logType; }
		public int LogLevel { get; }
		public string Message { get; }
		public string LogType { get; }
	}

	/// <summary>Event data of Amazons3: the progress of a transfer.</summary>
	public class Amazons3ProgressEventArgs : EventArgs {
		internal Amazons3ProgressEventArgs(int direction, long bytesTransferred, long totalBytes, int percentDone) { Direction = direction; BytesTransferred = bytesTransferred; TotalBytes = totalBytes; PercentDone = percentDone; }
		public int Direction { get; }
		public long BytesTransferred { get; }
		public long TotalBytes { get; }
		public int PercentDone { get; }
	}

	/// <summary>Event data of Amazons3: the start of a transfer (Direction 0: upload, 1: download).</summary>
	public class Amazons3StartTransferEventArgs : EventArgs {
		internal Amazons3StartTransferEventArgs(int direction) { Direction = direction; }
		public int Direction { get; }
	}

	/// <summary>Event data of Amazons3: data sent (Direction 0) or received (Direction 1).</summary>
	public class Amazons3TransferEventArgs : EventArgs {
		internal Amazons3TransferEventArgs(int direction, long bytesTransferred, int percentDone, byte[] text) { Direction = direction; BytesTransferred = bytesTransferred; PercentDone = percentDone; TextB = text; }
		public int Direction { get; }
		public long BytesTransferred { get; }
		public int PercentDone { get; }
		public byte[] TextB { get; }
		public string Text { get { return global::CloudStorage.ByteEncoder.GetString(TextB, "UTF-8"); } }
	}

	/// <summary>Event data of Amazons3: the server's certificate during the TLS handshake; set Accept to accept a certificate that did not verify.</summary>
	public class Amazons3SSLServerAuthenticationEventArgs : EventArgs {
		internal Amazons3SSLServerAuthenticationEventArgs(byte[] certEncoded, string certSubject, string certIssuer, string status, bool accept) { CertEncoded = certEncoded; CertSubject = certSubject; CertIssuer = certIssuer; Status = status; Accept = accept; }
		public byte[] CertEncoded { get; }
		public string CertSubject { get; }
		public string CertIssuer { get; }
		public string Status { get; }
		public bool Accept { get; set; }
	}

	/// <summary>Event data of Amazons3: the progress of the TLS connection.</summary>
	public class Amazons3SSLStatusEventArgs : EventArgs {
		internal Amazons3SSLStatusEventArgs(string message) { Message = message; }
		public string Message { get; }
	}
}
