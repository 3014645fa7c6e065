using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // OneDrive's client (DriveBrowser) from its download entry to the Graph requests it sends, on a loopback server
  // of the test's own (BaseURL points at it).
  public class DriveBrowserTests {
    [Fact]
    public async Task DownloadLooksTheItemUpThenGetsItsContent() {
      var listener = new TcpListener(IPAddress.Loopback, 0);
      listener.Start();
      var requests = new BlockingCollection<string>();
      Task.Run(() => {
        try {
          while (true) {
            TcpClient client = listener.AcceptTcpClient();
            Task.Run(() => {
              using (client) {
                Stream stream = client.GetStream();
                while (true) {
                  var head = new StringBuilder();
                  while (!head.ToString().EndsWith("\r\n\r\n")) {
                    int b = stream.ReadByte();
                    if (b < 0) return;
                    head.Append((char)b);
                  }
                  requests.Add(head.ToString());
                  string body = head.ToString().Contains(":/content")
                    ? "hello"
                    : "{\"id\":\"X1\",\"name\":\"a.txt\",\"size\":5,\"file\":{\"mimeType\":\"text/plain\"}}";
                  byte[] answer = Encoding.UTF8.GetBytes("HTTP/1.1 200 OK\r\nContent-Type: " + (body == "hello" ? "text/plain" : "application/json") + "\r\nContent-Length: " + body.Length + "\r\n\r\n" + body);
                  stream.Write(answer, 0, answer.Length);
                }
              }
            });
          }
        } catch (SocketException) { } catch (ObjectDisposedException) { }
      });
      try {
        var browser = new DriveBrowser(null, null);
        browser.SetBaseUrl("http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
        browser.SetAuthorizationValue("Bearer T0KEN");
        await browser.DownloadFileAsync("a.txt");

        string lookup = requests.Take();
        Assert.StartsWith("GET /v1.0/me/drive/root:/a.txt HTTP/1.1", lookup);
        Assert.Contains("Authorization: Bearer T0KEN", lookup);
        Assert.StartsWith("GET /v1.0/me/drive/root:/a.txt:/content HTTP/1.1", requests.Take());
        Assert.Equal("hello", Encoding.UTF8.GetString(browser.GetChunkData()));
      } finally {
        listener.Stop();
      }
    }
  }
}
