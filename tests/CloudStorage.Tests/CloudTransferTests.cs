/*
 * Runs CloudTransferClient with provider 6 against the S3StandIn fixture. A file is written to a
 * unique temp directory and uploaded, and its key is checked through a raw list request. It is
 * then downloaded under a second local name and found by listing the remote folder. The temp
 * directory is removed in finally. A second class checks that a failing setup still leaves the
 * client idle.
 */
using System;
using System.IO;
using System.Text;
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // CloudTransferClient's Amazon S3 back end (provider 6) against moto_server: a local file goes to a bucket
  // folder and back, and the folder lists it.
  [Collection("S3")]
  public class CloudTransferTests : IClassFixture<S3StandIn> {
    readonly S3StandIn s3;
    public CloudTransferTests(S3StandIn s3) { this.s3 = s3; }

    [Fact]
    public void UploadsDownloadsAndListsThroughTheS3BackEnd() {
      // The bucket has to exist before the upload, so it is created with a raw PUT.
      s3.Request("PUT", "/transfer");
      string dir = Path.Combine(Path.GetTempPath(), "ctc" + Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(dir);
      try {
        File.WriteAllText(Path.Combine(dir, "scan 1.txt"), "page one");
        var client = new CloudTransferClient(null, null);
        client.setServiceProvider(6);
        client.TransferOptions().SetClientId("AKIDEXAMPLE");
        client.TransferOptions().SetClientSecret("secret");
        client.setLocalFile(Path.Combine(dir, "scan 1.txt"));
        client.setRemotePath("/transfer/docs/scan 1.txt");
        client.CreateDirectory();   // action 3: UploadFile
        Assert.Contains("<Key>docs/scan 1.txt</Key>", s3.Request("GET", "/transfer?list-type=2"));
        // Uploading to the same remote path a second time fails, and the asserted code is 608.
        var ex = Assert.Throws<ServiceException>(() => client.CreateDirectory());
        Assert.Equal(608, ex.getCode());

        client.setLocalFile(Path.Combine(dir, "back.txt"));
        client.Delete();            // action 4: DownloadFile
        Assert.Equal("page one", File.ReadAllText(Path.Combine(dir, "back.txt")));

        // Clearing the remote path makes the listing use the folder set by ChangeDirectory.
        client.setRemotePath("");
        client.ChangeDirectory("/transfer/docs");
        client.ListDirectory();
        var entry = Assert.Single(client.FileList().ToArray(typeof(object)));
        Assert.Equal("scan 1.txt", ((DirectoryEntry)entry).getFileName());
      } finally {
        Directory.Delete(dir, true);
      }
    }
  }

  // A failure while the provider is set up for an action ends that action only.
  public class CloudTransferSetupTests {
    [Fact]
    public void FailedProviderSetupLeavesTheClientIdle() {
      var client = new CloudTransferClient(null, null);
      client.setServiceProvider(6);
      // With null transfer options the provider setup cannot complete, so the next action throws.
      client.setTransferOptions(null);
      Assert.ThrowsAny<Exception>(() => client.ListDirectory());
      // The client is idle afterward, so the failure ended only that action.
      Assert.True(client.isIdle());
    }
  }
}
