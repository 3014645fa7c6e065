using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The Glacier client (GlacierApiClient) against a loopback HTTP server of the test's own, named by its URL setting.
  public class GlacierApiClientTests {
    // A job description with quotes and a backslash reaches the service as one JSON string, beside the SNS topic.
    [Fact]
    public async Task JobDescriptionIsSentAsOneJsonString() {
      var free = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
      free.Start();
      string url = "http://127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port + "/";
      free.Stop();
      var http = new HttpListener();
      http.Prefixes.Add(url);
      http.Start();
      var body = Task.Run(() => {
        HttpListenerContext context = http.GetContext();
        string text = new StreamReader(context.Request.InputStream).ReadToEnd();
        context.Response.StatusCode = 202;
        context.Response.AddHeader("x-amz-job-id", "job7");
        context.Response.Close();
        return text;
      });
      try {
        var glacier = new GlacierApiClient(null, null);
        await glacier.ExecuteBaseRequestAsync(new CommandRequest("URL=" + url));
        await glacier.ExecuteBaseRequestAsync(new CommandRequest("JobDescription=Batch \"7\" from D:\\scans"));
        glacier.SetLocalFile("AKIDEXAMPLE");
        glacier.SetAccountId("wJalrXUtnFEMI/K7MDENG+bPxRfiCYEXAMPLEKEY");
        Assert.Equal("job7", await glacier.InitiateJob("scans", 1, "", "arn:aws:sns:us-east-1:111122223333:scans"));
        var json = new XmlReader();
        await json.ParseAsync(await body);
        json.SelectXPath("/json/Description");
        Assert.Equal("Batch \"7\" from D:\\scans", json.GetXText());
        json.SelectXPath("/json/SNSTopic");
        Assert.Equal("arn:aws:sns:us-east-1:111122223333:scans", json.GetXText());
      } finally {
        http.Close();
      }
    }
  }
}
