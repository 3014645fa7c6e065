using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // OneDrive's client (DriveBrowser) from its download entry to the Graph requests it sends, on a loopback server
  // of the test's own (BaseURL points at it).
  public class DriveBrowserTests {
    [Fact]
    public async Task DownloadLooksTheItemUpThenGetsItsContent() {
      using (var server = new GraphServer()) {
        var browser = new DriveBrowser(null, null);
        browser.SetBaseUrl(server.Url);
        browser.SetAuthorizationValue("Bearer T0KEN");
        await browser.DownloadFileAsync("a.txt");

        string lookup = server.Requests.Take();
        Assert.StartsWith("GET /v1.0/me/drive/root:/a.txt HTTP/1.1", lookup);
        Assert.Contains("Authorization: Bearer T0KEN", lookup);
        Assert.StartsWith("GET /v1.0/me/drive/root:/a.txt:/content HTTP/1.1", server.Requests.Take());
        Assert.Equal("hello", Encoding.UTF8.GetString(browser.GetChunkData()));
      }
    }

    // A loopback Graph (and Drive) stand-in for these cases: a content path answers Content, a DELETE answers
    // 204, anything else Json (the file item a.txt unless a case sets it); each request head is kept.
    internal sealed class GraphServer : IDisposable {
      readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
      public readonly BlockingCollection<string> Requests = new BlockingCollection<string>();
      public string Content = "hello";
      public string Json = "{\"id\":\"X1\",\"name\":\"a.txt\",\"size\":5,\"file\":{\"mimeType\":\"text/plain\"}}";
      public string Url { get { return "http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port; } }

      public GraphServer() {
        listener.Start();
        // Threads of its own, not the pool's: a kept-alive connection holds its thread until the client closes it.
        new Thread(() => { try { while (true) { TcpClient client = listener.AcceptTcpClient(); new Thread(() => Serve(client)) { IsBackground = true }.Start(); } } catch (SocketException) { } catch (ObjectDisposedException) { } }) { IsBackground = true }.Start();
      }

      void Serve(TcpClient client) {
        using (client) {
          Stream stream = client.GetStream();
          while (true) {
            var head = new StringBuilder();
            while (!head.ToString().EndsWith("\r\n\r\n")) {
              int b = stream.ReadByte();
              if (b < 0) return;
              head.Append((char)b);
            }
            Requests.Add(head.ToString());
            string answer = head.ToString().StartsWith("DELETE ") ? "HTTP/1.1 204 No Content\r\n\r\n"
              : head.ToString().Contains(":/content") ? "HTTP/1.1 200 OK\r\nContent-Type: text/plain\r\nContent-Length: " + Content.Length + "\r\n\r\n" + Content
              : "HTTP/1.1 200 OK\r\nContent-Type: application/json\r\nContent-Length: " + Encoding.UTF8.GetByteCount(Json) + "\r\n\r\n" + Json;
            byte[] bytes = Encoding.UTF8.GetBytes(answer);
            stream.Write(bytes, 0, bytes.Length);
          }
        }
      }

      public void Dispose() { listener.Stop(); }
    }

    // An item name set before a download is no byte range: the existing local file is kept (Overwrite off).
    [Fact]
    public async Task ItemNameLeavesTheLocalFileOfADownloadAlone() {
      string file = Path.GetTempFileName();
      File.WriteAllText(file, "mine");
      using (var server = new GraphServer { Content = "" }) {
        try {
          var browser = new DriveBrowser(null, null);
          browser.SetBaseUrl(server.Url);
          browser.SetAuthorizationValue("Bearer T0KEN");
          browser.SetItemName("b.txt");
          browser.SetLocalFile(file);
          var error = await Assert.ThrowsAsync<ApiException>(() => browser.DownloadFileAsync("a.txt"));
          Assert.Equal(608, error.GetCode());
          Assert.Equal("mine", File.ReadAllText(file));
        } finally {
          File.Delete(file);
        }
      }
    }

    // The sync OneDrive client: a download without a range keeps the caller's own headers for later requests.
    [Fact]
    public void DownloadKeepsTheCustomHeaders() {
      using (var server = new GraphServer()) {
        var drive = new DriveResourceRequest(null, null);
        drive.SetEndpoint(server.Url);
        drive.SetAccessToken("T0KEN");
        drive.SetResponseMode(0); // the REST base reads the JSON replies under mode 0 only
        drive.SetOtherHeaders("X-Mine: 1");
        drive.SetRemotePath("a.txt");
        drive.DownloadContent();
        Assert.Contains("X-Mine: 1", server.Requests.Take());
        Assert.StartsWith("GET /v1.0/me/drive/root:/a.txt:/content HTTP/1.1", server.Requests.Take());
        Assert.Equal("X-Mine: 1", drive.GetOtherHeaders());
      }
    }

    // The sync OneDrive client listing the items shared with the user: the next ListItems asks for the page
    // that the first page's nextLink names.
    [Fact]
    public void SharedItemsListingFollowsTheNextPageLink() {
      using (var server = new GraphServer()) {
        server.Json = "{\"value\":[{\"remoteItem\":{\"id\":\"R1\",\"name\":\"s.txt\"}}],\"@odata.nextLink\":\"" + server.Url + "/v1.0/me/drive/sharedWithMe?$skiptoken=P2\"}";
        var drive = new DriveResourceRequest(null, null);
        drive.SetEndpoint(server.Url);
        drive.SetAccessToken("T0KEN");
        drive.SetResponseMode(0); // the REST base reads the JSON replies under mode 0 only
        drive.Config("ListSharedResources=true");
        drive.ListItems();
        Assert.StartsWith("GET /v1.0/me/drive/sharedWithMe HTTP/1.1", server.Requests.Take());
        drive.ListItems();
        Assert.StartsWith("GET /v1.0/me/drive/sharedWithMe?$skiptoken=P2 HTTP/1.1", server.Requests.Take());
      }
    }
  }
}
