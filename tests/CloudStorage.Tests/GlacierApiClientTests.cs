using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The Glacier client (GlacierApiClient) against the loopback HTTP server of HttpRequestSenderTests, named by its URL setting.
  public class GlacierApiClientTests {
    // A job description with quotes and a backslash reaches the service as one JSON string, beside the SNS topic.
    [Fact]
    public async Task JobDescriptionIsSentAsOneJsonString() {
      using (var server = new HttpRequestSenderTests.Server()) {
        var glacier = new GlacierApiClient(null, null);
        await glacier.ExecuteBaseRequestAsync(new CommandRequest("URL=" + server.Url("/")));
        await glacier.ExecuteBaseRequestAsync(new CommandRequest("JobDescription=Batch \"7\" from D:\\scans"));
        glacier.SetLocalFile("AKIDEXAMPLE");
        glacier.SetAccountId("wJalrXUtnFEMI/K7MDENG+bPxRfiCYEXAMPLEKEY");
        Assert.Equal("job7", await glacier.InitiateJob("scans", 1, "", "arn:aws:sns:us-east-1:111122223333:scans"));
        string request = server.Requests.Take();
        var json = new XmlReader();
        await json.ParseAsync(request.Substring(request.IndexOf("\r\n\r\n") + 4));
        json.SelectXPath("/json/Description");
        Assert.Equal("Batch \"7\" from D:\\scans", json.GetXText());
        json.SelectXPath("/json/SNSTopic");
        Assert.Equal("arn:aws:sns:us-east-1:111122223333:scans", json.GetXText());
      }
    }
  }
}
