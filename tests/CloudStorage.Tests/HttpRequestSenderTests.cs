/*
 * Runs HttpRequestSender against an in-process HTTP/1.1 server. The server reads each request head
 * and its Content-Length body, records both in a blocking queue, and picks a canned answer by
 * path. Tests take one recorded request per round trip, in order, so each Take matches the request
 * just made; a request left untaken would shift every later check. Other test classes reuse the
 * server through Url and Requests.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The async HTTP client (HttpRequestSender) on a loopback HTTP/1.1 server of the test's own.
  public class HttpRequestSenderTests {
    // Answers each request of a kept-alive connection by its path; records what it was sent.
    internal sealed class Server : IDisposable {
      /// <summary>
      /// Port 0 lets the system pick a free port; Port and Url read it back once Start has bound
      /// the listener.
      /// </summary>
      readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
      /// <summary>
      /// Each entry is a request head, the blank line and the body decoded as UTF-8; Take waits
      /// until the server has added one.
      /// </summary>
      public readonly BlockingCollection<string> Requests = new BlockingCollection<string>();
      public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }
      public string Url(string path) { return "http://127.0.0.1:" + Port + path; }

      public Server() {
        listener.Start();
        // The accept loop ends when Dispose stops the listener, which makes AcceptTcpClient throw
        // one of the two caught exceptions. Each connection is served on its own task, so a
        // kept-alive connection does not hold up new accepts.
        Task.Run(() => { try { while (true) { TcpClient client = listener.AcceptTcpClient(); Task.Run(() => Serve(client)); } } catch (SocketException) { } catch (ObjectDisposedException) { } });
      }

      void Serve(TcpClient client) {
        using (client) {
          Stream stream = client.GetStream();
          while (true) {
            // Keeps answering on this connection until the client closes it, which is when
            // ReadHead returns null.
            string head = ReadHead(stream);
            if (head == null) return;
            int length = 0;
            // Content-Length is matched case-insensitively, and the 15 skipped characters are the
            // name with its colon, so "Content-Length: 12" gives 12 after Trim; a head without it
            // gives an empty body.
            foreach (string line in head.Split(new[] { "\r\n" }, StringSplitOptions.None))
              if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase)) length = int.Parse(line.Substring(15).Trim());
            byte[] body = new byte[length];
            // Read may return fewer bytes than asked for, so the loop repeats until the whole body
            // is in.
            for (int read = 0; read < length;) read += stream.Read(body, read, length - read);
            // The request is recorded before the answer is written, so once the client's call
            // returns its request is already in the queue.
            Requests.Add(head + "\r\n\r\n" + Encoding.UTF8.GetString(body));
            // The request target is the second space-separated word, e.g. "/echo" from "GET /echo
            // HTTP/1.1"; a path matching none of the cases below gets the 404.
            string path = head.Split(' ')[1];
            string answer;
            if (path == "/ntlm") answer = Ntlm(head);
            else if (path == "/plain") answer = "HTTP/1.1 200 OK\r\nContent-Type: text/plain\r\nX-Test: yes\r\nContent-Length: 5\r\n\r\nhello";
            else if (path == "/chunked") answer = "HTTP/1.1 200 OK\r\nTransfer-Encoding: chunked\r\n\r\n3\r\nabc\r\n5\r\ndefgh\r\n0\r\n\r\n";
            else if (path == "/moved") answer = "HTTP/1.1 302 Found\r\nLocation: /plain\r\nContent-Length: 0\r\n\r\n";
            else if (path == "/token") answer = "HTTP/1.1 200 OK\r\nContent-Type: application/json\r\nContent-Length: 81\r\n\r\n{\"access_token\":\"tok123\",\"token_type\":\"Bearer\",\"expires_in\":3600,\"scope\":\"files\"}";
            else if (path == "/close") answer = "HTTP/1.0 200 OK\r\nContent-Type: text/plain\r\n\r\nto the close";
            else if (path.EndsWith("/jobs")) answer = "HTTP/1.1 202 Accepted\r\nx-amz-job-id: job7\r\nContent-Length: 0\r\n\r\n";
            else if (path == "/echo") answer = "HTTP/1.1 200 OK\r\nContent-Length: " + length + "\r\n\r\n" + Encoding.UTF8.GetString(body);
            else answer = "HTTP/1.1 404 Not Found\r\nContent-Length: 9\r\n\r\nnot found";
            byte[] bytes = Encoding.UTF8.GetBytes(answer);
            stream.Write(bytes, 0, bytes.Length);
            // The /close answer is HTTP/1.0 with no length, so the body only ends for the client
            // when this connection is closed.
            if (path == "/close") return;
          }
        }
      }

      // NTLM: no credentials, then the negotiate message, then the answer (user and domain checked) on the one connection.
      static string Ntlm(string head) {
        string auth = "";
        foreach (string line in head.Split(new[] { "\r\n" }, StringSplitOptions.None))
          if (line.StartsWith("Authorization: NTLM ")) auth = line.Substring(20);
        // A request without NTLM credentials gets the 401 that asks for NTLM, the first of the
        // three steps on one connection.
        if (auth.Length == 0) return "HTTP/1.1 401 Unauthorized\r\nWWW-Authenticate: NTLM\r\nContent-Length: 0\r\n\r\n";
        byte[] message = Convert.FromBase64String(auth);
        // Byte 8 is the NTLM message type. Type 1 (negotiate) is answered with a 48-byte type 2
        // challenge that starts with the NTLMSSP signature and carries the bytes 1 to 8 at offset
        // 24 as the server challenge.
        if (message[8] == 1) {
          byte[] challenge = new byte[48];
          Encoding.ASCII.GetBytes("NTLMSSP").CopyTo(challenge, 0);
          challenge[8] = 2;
          for (int i = 0; i < 8; i++) challenge[24 + i] = (byte)(i + 1);
          return "HTTP/1.1 401 Unauthorized\r\nWWW-Authenticate: NTLM " + Convert.ToBase64String(challenge) + "\r\nContent-Length: 0\r\n\r\n";
        }
        // In the type 3 message the domain and user are length and offset pairs (length ushort at
        // 28 and 36, offset int at 32 and 40), read as UTF-16LE text.
        string domain = Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 32), BitConverter.ToUInt16(message, 28));
        string user = Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 40), BitConverter.ToUInt16(message, 36));
        // The ushort at offset 20 is the NT response length; more than 24 bytes means an NTLMv2
        // response rather than a 24-byte NTLMv1 one.
        bool answered = message[8] == 3 && BitConverter.ToUInt16(message, 20) > 24;
        return domain + "\\" + user == "DOM\\user" && answered ? "HTTP/1.1 200 OK\r\nContent-Length: 2\r\n\r\nin" : "HTTP/1.1 403 Forbidden\r\nContent-Length: 0\r\n\r\n";
      }

      /// <summary>
      /// Reads one byte at a time up to the blank line so that no body byte is consumed. Returns
      /// the head without its final CRLFCRLF, or null if the connection closes before a full head.
      /// </summary>
      static string ReadHead(Stream stream) {
        var head = new StringBuilder();
        while (!head.ToString().EndsWith("\r\n\r\n")) {
          int b = stream.ReadByte();
          if (b < 0) return null;
          head.Append((char)b);
        }
        return head.ToString(0, head.Length - 4);
      }

      public void Dispose() { listener.Stop(); }
    }

    [Fact]
    public async Task GetsPostsFollowsRedirectsAndReportsErrors() {
      using (var server = new Server()) {
        var http = new HttpRequestSender(null, null);
        await http.GetAsync(server.Url("/plain"));
        Assert.Contains("200", http.GetStatusLine());
        Assert.Contains("X-Test: yes", http.GetResponseHeaderText());
        Assert.Equal("hello", Encoding.UTF8.GetString(http.GetRawBody()));
        Assert.StartsWith("GET /plain HTTP/1.1", server.Requests.Take());

        await http.GetAsync(server.Url("/chunked"));
        Assert.Equal("abcdefgh", Encoding.UTF8.GetString(http.GetRawBody()));
        // Requests that are not checked are still taken, so later Takes stay matched to their own
        // requests.
        server.Requests.Take();

        // An HTTP/1.0 answer without a length: its body ends where the server closes the connection.
        await http.GetAsync(server.Url("/close"));
        Assert.Equal("to the close", Encoding.UTF8.GetString(http.GetRawBody()));
        server.Requests.Take();

        http.SetUrl(server.Url("/echo"));
        http.SetPostData(Encoding.UTF8.GetBytes("name=value"));
        await http.PostAsync();
        Assert.EndsWith("\r\n\r\nname=value", server.Requests.Take());
        Assert.Equal("name=value", Encoding.UTF8.GetString(http.GetRawBody()));

        string file = Path.GetTempFileName();
        File.WriteAllText(file, "file contents");
        // With the post data cleared, the attached file becomes the request body; the path is
        // reset to empty after this check.
        http.SetPostData(null);
        http.SetAttachedFilePath(file);
        await http.PostAsync();
        Assert.EndsWith("\r\n\r\nfile contents", server.Requests.Take());
        File.Delete(file);
        http.SetAttachedFilePath("");

        // A redirect is an error until FollowRedirects (here 1, always) lets the client follow it.
        var error = await Assert.ThrowsAsync<ApiException>(() => http.GetAsync(server.Url("/moved")));
        // The unfollowed 302 and the 404 below both give code 151, with the status text carried in
        // the message.
        Assert.Equal(151, error.GetCode());
        Assert.Contains("302 Found", error.Message);
        server.Requests.Take();
        http.SetMaxRedirects(1);
        await http.GetAsync(server.Url("/moved"));
        // Following the redirect makes two requests on the server: the original path, then the
        // Location target.
        Assert.StartsWith("GET /moved ", server.Requests.Take());
        Assert.StartsWith("GET /plain ", server.Requests.Take());
        Assert.Equal("hello", Encoding.UTF8.GetString(http.GetRawBody()));

        error = await Assert.ThrowsAsync<ApiException>(() => http.GetAsync(server.Url("/missing")));
        Assert.Equal(151, error.GetCode());
        Assert.Contains("404 Not Found", error.Message);
        server.Requests.Take();

        // NTLM sign-in on a kept-alive connection: negotiate, challenge, NTLMv2 answer.
        var ntlm = new HttpRequestSender(null, null);
        // Keep-alive is needed because an NTLM challenge applies only to the connection it was
        // sent on.
        ntlm.SetKeepAlive(true);
        ntlm.SetAuthScheme(4);
        ntlm.SetAuthUser("DOM\\user");
        ntlm.SetAuthPassword("password");
        await ntlm.GetAsync(server.Url("/ntlm"));
        Assert.Equal("in", Encoding.UTF8.GetString(ntlm.GetRawBody()));
        // The three recorded requests are, in order, the one without credentials, the negotiate
        // message and the authenticate message.
        Assert.DoesNotContain("Authorization", server.Requests.Take());
        Assert.Contains("Authorization: NTLM TlRMTVNTUAAB", server.Requests.Take());
        Assert.Contains("Authorization: NTLM TlRMTVNTUAAD", server.Requests.Take());

        // HTTP/2 is had through TLS (ALPN "h2"); a plain URL is refused.
        http.SetHttpVersion("2.0");
        error = await Assert.ThrowsAsync<ApiException>(() => http.GetAsync(server.Url("/plain")));
        Assert.Equal(161, error.GetCode());
      }
    }

    // An upload written piece by piece (AppendBodyAsync) on a connection kept alive from a GET: its first
    // piece sends the PUT on that connection, and the empty call ends it with the server's answer.
    [Fact]
    public async Task UploadStartsOnAKeptAliveConnection() {
      using (var server = new Server()) {
        var http = new HttpRequestSender(null, null);
        http.SetKeepAlive(true);
        await http.GetAsync(server.Url("/plain"));
        Assert.StartsWith("GET /plain HTTP/1.1", server.Requests.Take());
        http.SetUrl(server.Url("/echo"));
        http.SetEncoding("PUT");
        byte[] data = Encoding.UTF8.GetBytes("hello");
        await http.AppendBodyAsync(data, 0, data.Length);
        await http.AppendBodyAsync(null, 0, 0);
        // The server records a request only after its Content-Length body has arrived, so this
        // Take follows the closing call.
        Assert.StartsWith("PUT /echo HTTP/1.1", server.Requests.Take());
        Assert.Contains("200 OK", http.GetStatusLine());
      }
    }
  }
}
