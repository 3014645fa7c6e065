/*
 * Carries a transfer back end's notifications to the client that owns it. A back end calls a Fire*
 * method on its TransferEventsBase, which passes the same arguments to the matching On* method of
 * the ITransferSink given to its constructor. ITransferEvents is the separate set of Fire* calls
 * that the client's owner receives. Each back end has its own sealed subclass whose setObject
 * records that back end after both objects exist: the events object is created first, then the
 * back end, then setObject is called.
 */
namespace CloudStorage {
	/// <summary>Receives CloudTransferClient's events (the owner of the client).</summary>
	internal interface ITransferEvents {
		/// <summary>
		/// Unlike ITransferSink.OnDirList, this has no extra parameter.
		/// </summary>
		void FireDirList(string itemName, bool isDir, long size, string modified);
		void FireEndTransfer(int direction);
		void FireError(int errorCode, string errorDescription);
		void FireLog(int logLevel, string message, string logType);
		void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone);
		/// <summary>
		/// accept is an array, so the receiver can set its elements and the caller reads the change
		/// after the call returns.
		/// </summary>
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		void FireSSLStatus(string message);
		void FireStartTransfer(int direction);
		void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
	}

	/// <summary>What a transfer back end reports to CloudTransferClient (its On* methods).</summary>
	internal interface ITransferSink {
		/// <summary>
		/// Arguments arrive exactly as the back end passed them; for example,
		/// TransferProvider.WriteDownload reports direction 1 and percentDone 100 for each block it
		/// writes.
		/// </summary>
		void OnDirList(string itemName, bool isDir, long size, string modified, string extra);
		void OnStartTransfer(int direction);
		void OnEndTransfer(int direction);
		void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
		void OnProgress(int direction, long bytesTransferred, long totalBytes, int percentDone);
		void OnError(int errorCode, string errorDescription);
		void OnLog(int logLevel, string message, string logType);
	}

	/// <summary>Hands a back end's events to CloudTransferClient; the back end it serves is set after both exist.</summary>
	internal class TransferEventsBase {
		/// <summary>
		/// May be null; every Fire* method then returns without doing anything, so a back end can
		/// run with no client listening.
		/// </summary>
		private readonly ITransferSink client;
		/// <summary>
		/// Typed as object so that one field serves every back end; in this code only the
		/// subclasses' setObject methods assign it.
		/// </summary>
		protected object transfer;

		/// <summary>
		/// The sink is fixed here and cannot be replaced later; the back end is attached separately
		/// through setObject.
		/// </summary>
		public TransferEventsBase(ITransferSink client) { this.client = client; }

		public void FireDirList(string itemName, bool isDir, long size, string modified, string extra) { if (client != null) client.OnDirList(itemName, isDir, size, modified, extra); }
		public void FireStartTransfer(int direction) { if (client != null) client.OnStartTransfer(direction); }
		public void FireEndTransfer(int direction) { if (client != null) client.OnEndTransfer(direction); }
		/// <summary>
		/// The data array is passed by reference, not copied, so a receiver that changes its bytes
		/// changes the back end's buffer.
		/// </summary>
		public void FireTransfer(int direction, long bytes, int percentDone, byte[] data) { if (client != null) client.OnTransfer(direction, bytes, percentDone, data); }
		public void FireProgress(int direction, long bytes, long total, int percentDone) { if (client != null) client.OnProgress(direction, bytes, total, percentDone); }
		public void FireError(int code, string description) { if (client != null) client.OnError(code, description); }
		public void FireLog(int level, string message, string logType) { if (client != null) client.OnLog(level, message, logType); }
	}

	/// <summary>
	/// Each subclass differs only in the type its setObject accepts, so only the matching back end
	/// type can be attached.
	/// </summary>
	internal sealed class FtpTransferEvents : TransferEventsBase {
		public FtpTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(FtpTransfer value) { transfer = value; }
	}

	internal sealed class AzureBlobTransferV2Events : TransferEventsBase {
		public AzureBlobTransferV2Events(ITransferSink client) : base(client) { }
		public void setObject(AzureBlobTransferV2 value) { transfer = value; }
	}

	internal sealed class AzureFileTransferEvents : TransferEventsBase {
		public AzureFileTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(AzureFileTransfer value) { transfer = value; }
	}

	internal sealed class BackblazeTransferEvents : TransferEventsBase {
		public BackblazeTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(BackblazeTransfer value) { transfer = value; }
	}

	internal sealed class DigitalOceanSpacesTransferEvents : TransferEventsBase {
		public DigitalOceanSpacesTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(DigitalOceanSpacesTransfer value) { transfer = value; }
	}

	internal sealed class S3TransferEvents : TransferEventsBase {
		public S3TransferEvents(ITransferSink client) : base(client) { }
		public void setObject(S3Transfer value) { transfer = value; }
	}

	internal sealed class AzureBlobTransferEvents : TransferEventsBase {
		public AzureBlobTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(AzureBlobTransfer value) { transfer = value; }
	}

	internal sealed class GoogleDriveTransferEvents : TransferEventsBase {
		public GoogleDriveTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(GoogleDriveTransfer value) { transfer = value; }
	}

	internal sealed class B2TransferEvents : TransferEventsBase {
		public B2TransferEvents(ITransferSink client) : base(client) { }
		public void setObject(B2Transfer value) { transfer = value; }
	}

	internal sealed class SftpTransferEvents : TransferEventsBase {
		public SftpTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(SftpTransfer value) { transfer = value; }
	}

	internal sealed class WebDavTransferEvents : TransferEventsBase {
		public WebDavTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(WebDavTransfer value) { transfer = value; }
	}

	internal sealed class DigitalOceanTransferEvents : TransferEventsBase {
		public DigitalOceanTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(DigitalOceanTransfer value) { transfer = value; }
	}

	internal sealed class HttpTransferEvents : TransferEventsBase {
		public HttpTransferEvents(ITransferSink client) : base(client) { }
		public void setObject(HttpTransfer value) { transfer = value; }
	}

	internal sealed class AmazonS3TransferEvents : TransferEventsBase {
		public AmazonS3TransferEvents(ITransferSink client) : base(client) { }
		public void setObject(AmazonS3Transfer value) { transfer = value; }
	}
}
