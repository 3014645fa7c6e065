/*
 * Exercises Azure Blob request signing and the sync BlobStorage component in two ways. AzuriteBlob
 * starts an in-memory azurite-blob once per test class on a free loopback port, with a fresh
 * random key for the fixed account, and waits until the port accepts connections.
 * SignedRequestsCreateListPutAndGetABlob builds requests by hand, signs them with SharedKeySigner
 * and sends them to Azurite, so the service's own check decides whether each signature is right.
 * The other tests send BlobStorage through RecordingProxy, a minimal HTTP proxy that stores every
 * request and gives canned answers, then inspect the recorded heads and bodies.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace CloudStorage.Tests {
  // Starts Azurite's Blob service on a free loopback port, in memory, with an account of its own (AZURITE_ACCOUNTS).
  public sealed class AzuriteBlob : IDisposable {
    readonly Process server;
    public readonly string Url;
    public const string Account = "solredor";
    /// <summary>
    /// Base64 of the 16 bytes of a new GUID, so each fixture's account gets a key of its own.
    /// </summary>
    public readonly string Key = Convert.ToBase64String(Guid.NewGuid().ToByteArray());

    public AzuriteBlob() {
      var l = new TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      // With product-style URLs disabled, Azurite takes the account name from the first path
      // segment, so it is part of every address built from Url.
      Url = "http://127.0.0.1:" + port + "/" + Account;
      var psi = new ProcessStartInfo("azurite-blob", "--blobHost 127.0.0.1 --blobPort " + port + " --inMemoryPersistence --silent --disableTelemetry --disableProductStyleUrl") {
        UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
      // Gives Azurite the test account in name:key form, with the same key the tests sign with.
      psi.EnvironmentVariables["AZURITE_ACCOUNTS"] = Account + ":" + Key;
      server = Process.Start(psi);
      server.ErrorDataReceived += (s, e) => { };
      server.OutputDataReceived += (s, e) => { };
      server.BeginErrorReadLine();
      server.BeginOutputReadLine();
      for (int i = 0; ; i++) {
        // Readiness here means only an open TCP port; up to 101 tries 200 ms apart, and after the
        // hundredth retry the SocketException escapes and fails the fixture.
        try { using (var c = new TcpClient("127.0.0.1", port)) break; } catch (SocketException) when (i < 100) { Thread.Sleep(200); }
      }
    }

    public void Dispose() {
      server.Kill();
      server.WaitForExit();
    }
  }

  // The Azure Blob client signs every request with SharedKeySigner (BlobContainerClient.SignAndSend: R(account, key),
  // W(method, url, query, headers)); Azurite checks each signature as the service does.
  public class AzureBlobTests : IClassFixture<AzuriteBlob> {
    readonly AzuriteBlob azurite;
    public AzureBlobTests(AzuriteBlob azurite) { this.azurite = azurite; }

    /// <summary>
    /// Signs and sends one request. The query must hold name=value pairs joined by '&amp;', each
    /// with an '=', or nv[1] fails. x-ms-version always goes into the header list first, and the
    /// extra headers come as alternating name and value. The signer calls go n (only when there is
    /// a body), then R, then W, which writes the Authorization value into auth from the full URL
    /// without the query, the parsed query pairs and the header list.
    /// </summary>
    string Send(string key, string method, string path, string query, byte[] body, params string[] headers) {
      var signer = new SharedKeySigner(null);
      var queryParams = new ObjectList2();
      foreach (string pair in query.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries)) {
        string[] nv = pair.Split('=');
        queryParams.Add(new QueryParam(nv[0], nv[1]));
      }
      var headerList = new ObjectList2();
      headerList.Add(new Header("x-ms-version", "2019-12-12"));
      for (int i = 0; i < headers.Length; i += 2) headerList.Add(new Header(headers[i], headers[i + 1]));
      if (body != null) signer.n(body.Length);
      var auth = new TextBuffer2();
      signer.R(AzuriteBlob.Account, key);
      signer.W(method, azurite.Url + path, queryParams, headerList, auth);

      // The URL given to W had no query string; the one actually sent appends it, so both describe
      // the same request.
      var req = (HttpWebRequest)WebRequest.Create(azurite.Url + path + (query == "" ? "" : "?" + query));
      req.Method = method;
      // The same headerList that W saw is copied onto the request, so the sent headers match the
      // signed ones; only Authorization is added afterwards.
      for (int i = 0; i < headerList.Count; i++) {
        var h = (QueryParam)headerList[i];
        // Content-Type is a restricted header for HttpWebRequest: it must be set through the
        // ContentType property, and setting it through Headers throws.
        if (h.GetName() == "Content-Type") req.ContentType = h.GetValue(); else req.Headers[h.GetName()] = h.GetValue();
      }
      req.Headers["Authorization"] = auth.GetText();
      if (body != null) {
        req.ContentLength = body.Length;
        using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
      } else if (method == "PUT") req.ContentLength = 0;
      using (var resp = req.GetResponse()) return new StreamReader(resp.GetResponseStream()).ReadToEnd();
    }

    [Fact]
    public void SignedRequestsCreateListPutAndGetABlob() {
      // restype=container on a PUT creates the container; comp=list on the account root lists the
      // containers.
      Send(azurite.Key, "PUT", "/scans", "restype=container", null);
      Assert.Contains("<Name>scans</Name>", Send(azurite.Key, "GET", "/", "comp=list", null));

      // The blob's address as BuildBlobUri writes it: the name's segments percent-encoded by SharedKeySigner.C.
      var blob = new TextBuffer2("/scans/");
      // The name is encoded segment by segment, so the slash stays a path separator and the
      // listing below shows the name exactly as given.
      SharedKeySigner.C("Batch 7/page1.txt", blob);
      byte[] data = Encoding.UTF8.GetBytes("page 1 of batch 7");
      // Put Blob needs x-ms-blob-type; Content-Type is also in the signed list, so the value sent
      // is the one the signer saw.
      Send(azurite.Key, "PUT", blob.GetText(), "", data, "x-ms-blob-type", "BlockBlob", "Content-Type", "text/plain");
      Assert.Contains("<Name>Batch 7/page1.txt</Name>", Send(azurite.Key, "GET", "/scans", "restype=container&comp=list", null));
      // Reading the blob back through the same encoded address completes the round trip.
      Assert.Equal("page 1 of batch 7", Send(azurite.Key, "GET", blob.GetText(), "", null));
    }

    // A loopback HTTP proxy of the test's own: it records each request (its head, then its body) and gives the answer
    // that answerFor makes of the request line.
    static TcpListener RecordingProxy(System.Collections.Concurrent.ConcurrentQueue<string> requests, Func<string, string> answerFor) {
      var proxy = new TcpListener(IPAddress.Loopback, 0);
      proxy.Start();
      System.Threading.Tasks.Task.Run(() => {
        try {
          // One connection at a time and one request per connection; each answer ends the
          // connection with Connection: close.
          while (true) using (TcpClient client = proxy.AcceptTcpClient()) {
            var reader = new StreamReader(client.GetStream(), Encoding.ASCII);
            string requestLine = reader.ReadLine();
            var head = new StringBuilder(requestLine + "\n");
            int length = 0;
            // The head ends at the first empty line or at end of stream; Content-Length is the
            // only header acted on, and without one no body is read.
            for (string line = reader.ReadLine(); !string.IsNullOrEmpty(line); line = reader.ReadLine()) {
              head.Append(line).Append("\n");
              if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase)) length = int.Parse(line.Substring(15).Trim());
            }
            var body = new char[length];
            // Read can return fewer characters than asked, so the loop continues until the whole
            // body is in; ASCII decoding makes characters and bytes the same count for ASCII
            // bodies.
            for (int read = 0; read < length; ) read += reader.Read(body, read, length - read);
            requests.Enqueue(head + new string(body));
            // answerFor supplies the status line and any headers joined by \r\n; this appends the
            // closing header and the blank line that ends the head, so each answer has to carry
            // its own Content-Length, as both callers' do.
            byte[] answer = Encoding.ASCII.GetBytes(answerFor(requestLine) + "\r\nConnection: close\r\n\r\n");
            client.GetStream().Write(answer, 0, answer.Length);
          }
        } catch (SocketException) {
        } catch (ObjectDisposedException) {
        }
      });
      return proxy;
    }

    // The sync family's BlobStorage on the account's "scans" container, sent through the proxy.
    BlobStorage BlobThrough(TcpListener proxy) {
      var blob = new BlobStorage(null, null);
      blob.setProxy(new ProxySettings { Server = "127.0.0.1", Port = ((IPEndPoint)proxy.LocalEndpoint).Port });
      blob.SetAccount(AzuriteBlob.Account);
      blob.SetAccessKey(azurite.Key);
      // Plain HTTP keeps each request readable by the proxy, which would otherwise be handed an
      // encrypted tunnel.
      blob.SetUseHttps(false);
      blob.SetContainer("scans");
      return blob;
    }

    // The sync family's BlobStorage copying a snapshot with a shared access signature, through the recording proxy,
    // which answers that the copy is pending.
    [Fact]
    public void CopyOfASnapshotWithASignatureNamesTheSourceWithOneQuery() {
      var requests = new System.Collections.Concurrent.ConcurrentQueue<string>();
      var proxy = RecordingProxy(requests, requestLine => "HTTP/1.1 202 Accepted\r\nx-ms-copy-id: copy7\r\nx-ms-copy-status: pending\r\nContent-Length: 0");
      try {
        var blob = BlobThrough(proxy);
        blob.SetSnapshot("2024-05-01T10:00:00.0000000Z");
        blob.Config("SharedAccessSignature=?sv=2019-12-12&sr=b&sp=r&sig=abc");
        // StartCopyBlob returns the x-ms-copy-id of the canned 202 answer, here copy7.
        Assert.Equal("copy7", blob.StartCopyBlob("page1.txt", "page1-copy.txt", ""));
        string source = "";
        // Keeps the x-ms-copy-source value of the last recorded request that carries one.
        foreach (string request in requests)
          foreach (string line in request.Split('\n'))
            if (line.StartsWith("x-ms-copy-source:", StringComparison.OrdinalIgnoreCase)) source = line.Substring(17).Trim();
        // Worked expectation: the blob's public https address, then the signature's own query with
        // its leading ? kept, then snapshot appended with & and its colons encoded as %3A, so the
        // address holds exactly one ?.
        Assert.Equal("https://" + AzuriteBlob.Account + ".blob.core.windows.net/scans/page1.txt?sv=2019-12-12&sr=b&sp=r&sig=abc&snapshot=2024-05-01T10%3A00%3A00.0000000Z", source);
      } finally {
        proxy.Stop();
      }
    }

    // The sync family's BlobStorage creating a blob above SimpleUploadLimit, through the recording proxy (the probe
    // before the commit finds no blob): whatever EncodeBlockIds is, the block list of the commit names each block by
    // the id its Put Block sent.
    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void BlockUploadCommitsTheIdsItsBlocksWereSentWith(bool encodeBlockIds) {
      var requests = new System.Collections.Concurrent.ConcurrentQueue<string>();
      // HEAD is the probe before the commit and gets 404; every other request, each Put Block and
      // then the Put Block List, gets 201.
      var proxy = RecordingProxy(requests, requestLine => (requestLine.StartsWith("HEAD ") ? "HTTP/1.1 404 Not Found" : "HTTP/1.1 201 Created") + "\r\nContent-Length: 0");
      try {
        var blob = BlobThrough(proxy);
        blob.Config("EncodeBlockIds=" + encodeBlockIds);
        // Limit and fragment are both 4 bytes; "page one of ten" is 15 bytes, over the limit, so
        // it goes up in blocks of 4, 4, 4 and 3, which is why four block ids are expected.
        blob.SetSimpleUploadLimit(4);
        blob.SetFragmentSize(4);
        blob.SetBlobData(Encoding.ASCII.GetBytes("page one of ten"));
        blob.CreateBlob("page1.txt", 0, 0);

        var sent = new System.Collections.Generic.List<string>();
        string commit = "";
        foreach (string request in requests) {
          // The id ends at the next & or at the space before the HTTP version, and is unescaped so
          // that it can be compared with the id as written in the block list XML.
          var id = System.Text.RegularExpressions.Regex.Match(request, "[?&]blockid=([^& ]*)");
          if (id.Success) sent.Add(Uri.UnescapeDataString(id.Groups[1].Value));
          // The Put Block List is found by comp=blocklist; its body, recorded after the head,
          // holds the committed ids.
          if (request.Contains("comp=blocklist")) commit = request;
        }
        Assert.Equal(4, sent.Count);
        var committed = new System.Collections.Generic.List<string>();
        // The ids are taken in document order, so the list equality also checks that the commit
        // keeps the order in which the blocks were sent.
        foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(commit, "<Uncommitted>([^<]*)</Uncommitted>")) committed.Add(m.Groups[1].Value);
        Assert.Equal(sent, committed);
      } finally {
        proxy.Stop();
      }
    }
  }
}
