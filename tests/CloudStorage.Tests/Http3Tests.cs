using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // HTTP/3 through the library's HTTP client (HttpRequestSender with HTTPVersion 3.0: Http3Connection, QPACK and the
  // QUIC connection with its TLS 1.3 handshake) against Debian's ngtcp2 HTTP/3 server (gtlsserver, package ngtcp2-server).
  public class Http3Tests {
    // The component that owns the sender: takes its SSLServerAuthentication event.
    sealed class Owner : ICloudClient {
      public bool Accept;
      public string Status = "";
      public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { Status = status; accept[0] = Accept; }
      public void FireSSLStatus(string message) { }
    }

    static async Task<HttpRequestSender> Get(string url, Owner owner) {
      var http = new HttpRequestSender(null, owner);
      http.SetHttpVersion("3.0");
      Task get = http.GetAsync(url);
      if (await Task.WhenAny(get, Task.Delay(300000)) != get) throw new TimeoutException("HTTP/3 GET " + url);
      await get;
      return http;
    }

    [Fact]
    public async Task GetOverHttp3() {
      string dir = Path.Combine(Path.GetTempPath(), "q19h3-" + Guid.NewGuid().ToString("N"));
      CertificateTests.MakeCertificate(dir, "localhost", "DNS:localhost");
      Directory.CreateDirectory(Path.Combine(dir, "htdocs"));
      File.WriteAllText(Path.Combine(dir, "htdocs", "hello.txt"), "hello over h3");
      byte[] big = new byte[1500000];
      new Random(19).NextBytes(big);
      File.WriteAllBytes(Path.Combine(dir, "htdocs", "big.bin"), big);
      int port, retryPort, lossyPort;
      Process server = StartServer(dir, "", out port), retryServer = StartServer(dir, "-V ", out retryPort);
      Process lossyServer = StartServer(dir, "-t 0.1 -r 0.1 ", out lossyPort);
      try {
        foreach (var started in new[] { (server, port), (retryServer, retryPort), (lossyServer, lossyPort) }) await WaitForServer(started.Item1, started.Item2);
        string url = "https://localhost:" + port + "/hello.txt";

        // The self-signed certificate is reported (its chain fails, its name fits) and accepted by the owner.
        var owner = new Owner { Accept = true };
        HttpRequestSender http = await Get(url, owner);
        Assert.Contains("200", http.GetStatusLine());
        Assert.Equal("hello over h3", Encoding.UTF8.GetString(http.GetRawBody()));
        Assert.Contains("RemoteCertificateChainErrors", owner.Status);
        Assert.DoesNotContain("NameMismatch", owner.Status);

        // A body larger than the receive windows (stream and connection) comes whole: the windows are moved on.
        http = await Get("https://localhost:" + port + "/big.bin", owner);
        Assert.Equal(big, http.GetRawBody());

        // A request body larger than the server's windows goes out within them (the server answers once it has all).
        var put = new HttpRequestSender(null, owner);
        put.SetHttpVersion("3.0");
        put.SetPostData(big);
        Task upload = put.PutAsync(url);
        Assert.Same(upload, await Task.WhenAny(upload, Task.Delay(300000)));
        await upload;
        Assert.Contains("200", put.GetStatusLine());

        // Refused by the owner: the connection is not made.
        var refusing = new Owner { Accept = false };
        var error = await Assert.ThrowsAnyAsync<Exception>(() => Get(url, refusing));
        Assert.Contains("not accepted", error.ToString());

        // A server that validates addresses first answers with a Retry: the client starts again with its token.
        http = await Get("https://localhost:" + retryPort + "/hello.txt", owner);
        Assert.Equal("hello over h3", Encoding.UTF8.GetString(http.GetRawBody()));

        // A server that loses a tenth of the packets each way: lost handshake, request and body packets are
        // detected and sent again, field sections wait for the table entries they need.
        http = await Get("https://localhost:" + lossyPort + "/big.bin", owner);
        Assert.Equal(big, http.GetRawBody());
      } finally {
        foreach (Process p in new[] { server, retryServer, lossyServer }) {
          if (!p.HasExited) p.Kill();
          p.WaitForExit(5000);
        }
        Directory.Delete(dir, true);
      }
    }

    // Waits until the server has bound its UDP port, so the client's first packet finds it.
    static async Task WaitForServer(Process server, int port) {
      string bound = "0100007F:" + port.ToString("X4") + " 00000000:0000";
      for (int i = 0; i < 600 && !server.HasExited && !File.ReadAllText("/proc/net/udp").Contains(bound); i++) await Task.Delay(100);
    }

    static Process StartServer(string dir, string options, out int port) {
      using (var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0))) port = ((IPEndPoint)probe.Client.LocalEndPoint).Port;
      // The handshake may take the server's default 10 s on a loaded machine: it is given the same fair limit as a GET.
      var server = Process.Start(new ProcessStartInfo("/usr/sbin/gtlsserver", options + "--handshake-timeout=300s -q -d htdocs 127.0.0.1 " + port + " key.pem cert.pem") {
        WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
      server.OutputDataReceived += (s, e) => { };
      server.ErrorDataReceived += (s, e) => { };
      server.BeginOutputReadLine();
      server.BeginErrorReadLine();
      return server;
    }
  }
}
