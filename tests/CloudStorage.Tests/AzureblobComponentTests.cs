/*
 * Runs one test against the Azurite instance supplied by the AzuriteBlob class fixture. The test
 * blocks on each async component call in order: create a container, list containers, put a blob,
 * list blobs, read the blob back, then read a missing one. Listing results arrive through event
 * handlers that fill local lists. The endpoint variable is cleared in finally, whatever the
 * outcome.
 */
using System;
using System.Text;
using nsoftware.async.CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // The public Azureblob component against its own Azurite (AzuriteBlob), its client pointed there by CloudStorageAzureBlobURL.
  [Collection("Async HTTP clients")]
  public class AzureblobComponentTests : IClassFixture<AzuriteBlob> {
    readonly AzuriteBlob azurite;
    public AzureblobComponentTests(AzuriteBlob azurite) { this.azurite = azurite; }

    [Fact]
    public void CreatesAContainerPutsListsAndGetsABlob() {
      // The variable is process-wide, so it is set before the component is made and used.
      Environment.SetEnvironmentVariable("CloudStorageAzureBlobURL", azurite.Url);
      try {
        var blob = new Azureblob { Account = AzuriteBlob.Account, AccessKey = azurite.Key };
        blob.CreateContainer("batches").GetAwaiter().GetResult();
        var containers = new System.Collections.Generic.List<string>();
        // The handler is attached before ListContainers so every name raised during that call
        // lands in the list.
        blob.OnContainerList += (s, e) => containers.Add(e.Name);
        blob.ListContainers().GetAwaiter().GetResult();
        Assert.Contains("batches", containers);
        blob.Container = "batches";
        blob.BlobData = "page 1 of batch 7";
        blob.PutBlob("Batch 7/page1.txt").GetAwaiter().GetResult();
        var names = new System.Collections.Generic.List<string>();
        blob.OnBlobList += (s, e) => names.Add(e.Name);
        blob.ListBlobs().GetAwaiter().GetResult();
        Assert.Equal(new[] { "Batch 7/page1.txt" }, names.ToArray());
        // Blanking BlobData first means the assertion can only pass if GetBlob filled it from the
        // download.
        blob.BlobData = "";
        blob.GetBlob("Batch 7/page1.txt").GetAwaiter().GetResult();
        Assert.Equal("page 1 of batch 7", blob.BlobData);
        // A blob that was never put raises CloudStorageAzureblobException, and its Code is 404.
        Assert.Equal(404, Assert.Throws<CloudStorageAzureblobException>(() => blob.GetBlob("Batch 7/missing.txt").GetAwaiter().GetResult()).Code);
      } finally {
        Environment.SetEnvironmentVariable("CloudStorageAzureBlobURL", null);
      }
    }
  }
}
