namespace CloudStorage
{
    /// <summary>
    /// The Azure Blob service client as the download component's blob list sink (BlobEventSink)
    /// sees it: the sibling of AzureFileStore over BlobContainerClient.
    /// </summary>
    internal sealed class AzureBlobStore : BlobContainerClient
    {
        /// <summary>While true (an existence probe is running) the sink reports no listed blob.</summary>
        public bool IsFlagged;

        public AzureBlobStore(object owner, object config) : base(owner, config)
        {
            this.IsFlagged = false;
        }

        /// <summary>The listing prefix (the client's cmm), which the sink cuts from each listed name.</summary>
        public string GetPrefix()
        {
            return GetListPrefix();
        }
    }
}
