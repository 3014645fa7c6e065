using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // Google Drive's client (DriveClient) against DriveBrowserTests' loopback server (its HostName setting points at it).
  public class DriveClientTests {
    // The value of SetUserAgent is the revision that a delete names.
    [Fact]
    public async Task DeleteNamesTheRevisionSetBySetUserAgent() {
      using (var server = new DriveBrowserTests.GraphServer()) {
        var drive = new DriveClient(null, null);
        await drive.ProcessRequestAsync(new CommandRequest("HostName=" + server.Url));
        drive.SetAuthorizationValue("Bearer T0KEN");
        drive.SetUserAgent("R7");
        await drive.DeleteFileAsync("F1");
        Assert.StartsWith("DELETE /drive/v3/files/F1/revisions/R7 HTTP/1.1", server.Requests.Take());
      }
    }
  }
}
