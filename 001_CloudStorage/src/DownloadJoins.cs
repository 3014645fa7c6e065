using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The names under which FileDownloader reaches each service client's download: the output stream
	/// (TransferBase's DownloadStream), the container or bucket, and the download of one remote path.</summary>
	internal abstract partial class TransferBase {
		public Task SetOutputStream(IAuthMethod value) { return SetDownloadStreamAsync(value); }
	}

	internal partial class BlobContainerClient {
		public void SetContainer(string value) { SetSelectedContainer(value); }
		public Task DownloadFileAsync(string blobName) { return GetBlobAsync(blobName); }
	}

	internal partial class B2Api {
		public void SetContainer(string value) { SetApplicationKeyId(value); }
		public Task DownloadFileAsync(string fileName) { return DownloadFileByName(GetApplicationKeyId(), fileName); }
	}
}
