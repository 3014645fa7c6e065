/*
 * Feeds a canned b2_list_parts JSON body to the client through OnResponseText. It then calls the
 * non-public ParsePartList by reflection and checks the first part record. The timestamp
 * 1700000000000 exceeds int range, so the test shows it survives as a long.
 */
using System.Reflection;
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // CloudFileClient (B2): a b2_list_parts response read into part records.
  public class CloudFileClientTests {
    [Fact]
    public void ListedPartKeepsItsUploadTimeAndSize() {
      var client = new CloudFileClient(null, null);
      client.OnResponseText(new TextBuffer("{\"parts\":[{\"partNumber\":1,\"contentLength\":5000000,\"contentSha1\":\"abc\",\"uploadTimestamp\":1700000000000}]}"));
      var parts = new ObjectList();
      typeof(CloudFileClient).GetMethod("ParsePartList", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(client, new object[] { false, parts });
      var part = (B2PartInfo)parts[0];
      Assert.Equal(5000000L, part.W());
      Assert.Equal(1700000000000L, part.p());
    }
  }
}
