namespace CloudStorage {
	/// <summary>BucketClient as the download component's B2 list sink (FileEventSink) sees it: the listing prefix it cuts from each name.</summary>
	internal sealed partial class BucketClient {
		public string GetPrefix() { return prefix.GetText(); }
	}
}
