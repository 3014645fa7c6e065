/*
 * Lists the root of an Azure file share through a loopback listener that stands in as the HTTP
 * proxy. A background task accepts one connection, keeps the request line, skips the rest of the
 * head, writes one enumeration holding a directory and a file, and closes. The client's proxy
 * settings point at that listener with HTTPS off, so the request line carries the absolute URL of
 * the share. The test then checks that URL and the entry paths built from the reply.
 */
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The Azure File client (FileShareService); its requests go through a loopback HTTP proxy of the test's own,
  // which records the request line and answers with the service's XML.
  public class FileShareServiceTests {
    [Fact]
    public async Task RootListingGivesEntryPathsWithOneSlash() {
      var proxy = new TcpListener(IPAddress.Loopback, 0);
      proxy.Start();
      var request = Task.Run(() => {
        using (TcpClient client = proxy.AcceptTcpClient()) {
          var reader = new StreamReader(client.GetStream(), Encoding.ASCII);
          string requestLine = reader.ReadLine();
          // Reads header lines up to the blank line that ends the head, so the answer is written
          // only after the whole request head has arrived.
          while (!string.IsNullOrEmpty(reader.ReadLine())) { }
          string xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?><EnumerationResults ShareName=\"docs\" DirectoryPath=\"\"><Entries>" +
            "<Directory><Name>scans</Name><Properties /></Directory>" +
            "<File><Name>batch7.pdf</Name><Properties><Content-Length>1024</Content-Length></Properties></File>" +
            "</Entries><NextMarker /></EnumerationResults>";
          byte[] body = Encoding.UTF8.GetBytes(xml);
          byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Type: application/xml\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
          client.GetStream().Write(head, 0, head.Length);
          client.GetStream().Write(body, 0, body.Length);
          return requestLine;
        }
      });
      try {
        var share = new FileShareService(null, null);
        share.GetProxyInfo().SetServer("127.0.0.1");
        share.GetProxyInfo().SetPort(((IPEndPoint)proxy.LocalEndpoint).Port);
        share.SetUseHttps(false);
        share.SetAccountName("solredor");
        share.SetAccessKey("c20faoQea2AryVClxWZyFIf=");
        share.SetDirectoryPath("docs");
        await share.ListDirectoryAsync("");
        // Awaiting the listener task here also rethrows any exception raised on the proxy side.
        Assert.StartsWith("GET http://solredor.file.core.windows.net/docs?", await request);
        ObjectList2 entries = share.GetEntries();
        Assert.Equal(2, entries.Count);
        // The listing's DirectoryPath is empty, so each name joined to the root gets exactly one
        // leading slash ("/scans", not "//scans").
        Assert.Equal("/scans", ((FileEntry)entries[0]).l());
        Assert.Equal("/batch7.pdf", ((FileEntry)entries[1]).l());
      } finally {
        proxy.Stop();
      }
    }
  }
}
