namespace CloudStorage {
	/// <summary>Marks the file download component (FileDownloader); no member is called through it.</summary>
	internal interface IDownloadable {
	}
}
