namespace CloudStorage {
	/// <summary>What a transfer back end reports to CloudTransferClient (its On* methods).</summary>
	internal interface ITransferSink {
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
		private readonly ITransferSink client;
		protected object transfer;

		public TransferEventsBase(ITransferSink client) { this.client = client; }

		public void FireDirList(string itemName, bool isDir, long size, string modified, string extra) { if (client != null) client.OnDirList(itemName, isDir, size, modified, extra); }
		public void FireStartTransfer(int direction) { if (client != null) client.OnStartTransfer(direction); }
		public void FireEndTransfer(int direction) { if (client != null) client.OnEndTransfer(direction); }
		public void FireTransfer(int direction, long bytes, int percentDone, byte[] data) { if (client != null) client.OnTransfer(direction, bytes, percentDone, data); }
		public void FireProgress(int direction, long bytes, long total, int percentDone) { if (client != null) client.OnProgress(direction, bytes, total, percentDone); }
		public void FireError(int code, string description) { if (client != null) client.OnError(code, description); }
		public void FireLog(int level, string message, string logType) { if (client != null) client.OnLog(level, message, logType); }
	}

	internal sealed class AmazonS3TransferEvents : TransferEventsBase {
		public AmazonS3TransferEvents(ITransferSink client) : base(client) { }
		public void setObject(AmazonS3Transfer value) { transfer = value; }
	}
}
