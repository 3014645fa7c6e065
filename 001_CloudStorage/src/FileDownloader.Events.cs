namespace CloudStorage {
	/// <summary>
	/// The download component's creation and the On* handlers that every service client's list and transfer
	/// sinks (StorageClient.Types.cs) call. Each hands the event on to the owner that takes transfer events
	/// (ITransferEvents), as CloudTransferClient does for its back ends; the TLS events go up the ICloudClient chain.
	/// </summary>
	internal sealed partial class FileDownloader : IConnectionSettings, IDownloadable, ICloudClient {
		public FileDownloader(object owner) : base(owner) {
		}

		private ITransferEvents Events { get { return owner as ITransferEvents; } }

		/// <summary>A listed item (extra is not handed on: the owner's DirList has no place for it).</summary>
		public void OnListItem(string name, bool isFolder, long size, string modified, string extra) {
			if (Events != null) Events.FireDirList(name, isFolder, size, modified);
		}
		public void OnStartTransfer(int direction) {
			if (Events != null) Events.FireStartTransfer(direction);
		}
		public void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
			if (Events != null) Events.FireTransfer(direction, bytesTransferred, percentDone, text);
		}
		public void OnEndTransfer(int direction) {
			if (Events != null) Events.FireEndTransfer(direction);
		}
		public void OnProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
			if (Events != null) Events.FireProgress(direction, bytesTransferred, totalBytes, percentDone);
		}
		public void OnError(int errorCode, string errorDescription) {
			if (Events != null) Events.FireError(errorCode, errorDescription);
		}
		public void OnLog(int logLevel, string message, string logType) {
			if (Events != null) Events.FireLog(logLevel, message, logType);
		}
		public void OnSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		}
		public void OnSSLStatus(string message) {
			FireSSLStatus(message);
		}
	}
}
