using System;
using System.Collections.Generic;
using System.Text;
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // The sync family's S3 calls (GlacierRequestBase + RequestSigner + MarkupReader) against moto_server.
  [Collection("S3")]
  public class S3CallsTests : IClassFixture<S3StandIn> {
    readonly S3StandIn s3;
    public S3CallsTests(S3StandIn s3) { this.s3 = s3; }

    [Fact]
    public void PutListAndGetThroughTheSignedRequests() {
      var client = new AmazonS3Transfer(null, null);
      client.setClientId("AKIDEXAMPLE");
      client.setClientSecret("secret");
      Assert.Equal(s3.Url, client.GetUrl());
      client.CreateBucket("calls");
      // The UTF-8 body "héllo" is 6 bytes for 5 characters, so reading it back also checks the
      // byte length.
      client.PutObject("calls", "dir/a b.txt", Encoding.UTF8.GetBytes("héllo"));
      var names = new List<string>();
      client.ListBuckets(names.Add);
      Assert.Contains("calls", names);
      Assert.Equal("héllo", Encoding.UTF8.GetString(client.GetObject("calls", "dir/a b.txt")));
      // The signed-headers line of the canonical request must list these three headers in this
      // order.
      Assert.Contains("\nhost;x-amz-content-sha256;x-amz-date\n", client.Config("LastCanonicalRequest"));
      var ex = Assert.Throws<ServiceException>(() => client.GetObject("calls", "missing"));
      Assert.StartsWith("NoSuchKey", ex.Message);
    }
  }
}
