using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // The managed TLS client (ClientHandshake) against a local openssl s_server (TLS 1.2, self-signed certificate), and
  // the engine fed bytes directly.
  public class TlsHandshakeTests {
    // The record layer the client writes to and delivers to: a socket and the data read back.
    sealed class SocketSink : IDataSink {
      readonly NetworkStream stream;
      public readonly MemoryStream Received = new MemoryStream();
      public readonly TaskCompletionSource<bool> Handshake = new TaskCompletionSource<bool>();
      public SocketSink(NetworkStream stream) { this.stream = stream; }
      public Task<int> DeliverDataAsync(byte[] buffer, int offset, int count) { lock (Received) Received.Write(buffer, offset, count); return Task.FromResult(count); }
      public Task WriteSSLRecord(byte[] data, int offset, int length, int recordType, int plainLength) { return stream.WriteAsync(data, offset, length); }
      public Task d(byte[] data, int offset, int length, int recordType, int plainLength) { return stream.WriteAsync(data, offset, length); }
      public void FireDataSent(byte[] data) { }
      public Task GP() { return Task.FromResult(true); }
      public void OnHandshakeCompleted() { Handshake.TrySetResult(true); }
      public readonly System.Collections.Generic.List<string> Errors = new System.Collections.Generic.List<string>();
      public void ReportError(ApiException error) { Errors.Add(error.Message); }
      public void yf(ApiException error) { Errors.Add(error.Message); }
      public void SetEndOfStream(bool value) { }
      public void ym(bool value) { }
      public string Text() { lock (Received) return Encoding.ASCII.GetString(Received.ToArray()); }
      public TcpClient Connection;
    }

    // A record layer with no socket: keeps what the engine writes and the status lines it reports.
    sealed class CaptureSink : IDataSink, ICloudClient {
      public readonly MemoryStream Written = new MemoryStream();
      public readonly System.Collections.Generic.List<string> Status = new System.Collections.Generic.List<string>();
      public Task<int> DeliverDataAsync(byte[] buffer, int offset, int count) { return Task.FromResult(count); }
      public Task WriteSSLRecord(byte[] data, int offset, int length, int recordType, int plainLength) { Written.Write(data, offset, length); return Task.FromResult(true); }
      public Task d(byte[] data, int offset, int length, int recordType, int plainLength) { return WriteSSLRecord(data, offset, length, recordType, plainLength); }
      public void FireDataSent(byte[] data) { }
      public Task GP() { return Task.FromResult(true); }
      public void OnHandshakeCompleted() { }
      public void ReportError(ApiException error) { }
      public void yf(ApiException error) { }
      public void SetEndOfStream(bool value) { }
      public void ym(bool value) { }
      public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { }
      public void FireSSLStatus(string message) { Status.Add(message); }
    }

    static async Task<SocketSink> Connect(int port, string trusted) {
      var tcp = new TcpClient();
      await tcp.ConnectAsync(IPAddress.Loopback, port);
      var sink = new SocketSink(tcp.GetStream()) { Connection = tcp };
      var client = new ClientHandshake(true, 30);
      client.SetServerName("127.0.0.1");
      client.bvm = trusted;
      await client.AttachListenerAsync(sink);
      _ = Task.Run(async () => {
        byte[] buffer = new byte[16384];
        try {
          int n;
          while ((n = await tcp.GetStream().ReadAsync(buffer, 0, buffer.Length)) > 0) await client.SendDataAsync(buffer, 0, n);
        } catch (Exception error) { sink.Handshake.TrySetException(error); }
      });
      await Task.WhenAny(sink.Handshake.Task, Task.Delay(20000));
      if (sink.Handshake.Task.IsCompleted && !sink.Handshake.Task.IsFaulted) {
        await client.WriteRecordAsync(Encoding.ASCII.GetBytes("hello tls\n"), 0, 10, 2);
        for (int i = 0; i < 100 && !sink.Text().Contains("\n"); i++) await Task.Delay(100);
      }
      return sink;
    }

    // An openssl TLS 1.2 server with a fresh certificate for localhost, echoing lines reversed; returns once it accepts.
    static Process StartServer(string dir, string cipher, out int port) {
      CertificateTests.MakeCertificate(dir, "localhost", "DNS:localhost,IP:127.0.0.1");
      var listener = new TcpListener(IPAddress.Loopback, 0);
      listener.Start();
      port = ((IPEndPoint)listener.LocalEndpoint).Port;
      listener.Stop();
      var server = Process.Start(new ProcessStartInfo("openssl", "s_server -accept 127.0.0.1:" + port + " -cert cert.pem -key key.pem -tls1_2 -cipher " + cipher + " -rev -quiet") {
        WorkingDirectory = dir, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true });
      server.OutputDataReceived += (s, e) => { };
      server.ErrorDataReceived += (s, e) => { };
      server.BeginOutputReadLine();
      server.BeginErrorReadLine();
      for (int i = 0; i < 50; i++) { try { using (var probe = new TcpClient()) { probe.Connect(IPAddress.Loopback, port); break; } } catch (SocketException) { Thread.Sleep(100); } }
      return server;
    }

    [Fact]
    public async Task HandshakeWithOpensslServer() {
      string dir = Path.Combine(Path.GetTempPath(), "c18tls-" + Guid.NewGuid().ToString("N"));
      int port;
      Process server = StartServer(dir, "ECDHE-RSA-AES128-GCM-SHA256", out port);
      try {
        // Trusted certificate: the handshake completes, a line goes out and the server's reply comes back.
        SocketSink trusted = await Connect(port, File.ReadAllText(Path.Combine(dir, "cert.pem")));
        Assert.True(trusted.Handshake.Task.Status == TaskStatus.RanToCompletion, trusted.Handshake.Task.Exception?.ToString());
        Assert.Equal("slt olleh\n", trusted.Text());
        trusted.Connection.Close();

        // Certificate not trusted: the client ends the handshake with its own error.
        SocketSink untrusted = await Connect(port, "");
        Assert.True(untrusted.Handshake.Task.IsFaulted);
        var error = Assert.IsType<ApiException>(untrusted.Handshake.Task.Exception.InnerException);
        Assert.Equal(280, error.GetCode());
        Assert.Equal("Server certificate validation failed. Connection aborted.", error.Message);
        Assert.Contains(untrusted.Errors, m => m.Contains("800B0109") && m.Contains("not trusted"));
        untrusted.Connection.Close();
      } finally {
        if (!server.HasExited) server.Kill();
        server.WaitForExit(5000);
        Directory.Delete(dir, true);
      }
    }

    // A DHE key exchange whose parameters the server signs with RSA and SHA-384: the client verifies it with
    // the hash the scheme names and the handshake completes.
    [Fact]
    public async Task HandshakeWithDheParametersSignedWithSha384() {
      string dir = Path.Combine(Path.GetTempPath(), "c18tls-" + Guid.NewGuid().ToString("N"));
      int port;
      Process server = StartServer(dir, "DHE-RSA-AES128-GCM-SHA256 -sigalgs RSA+SHA384", out port);
      try {
        SocketSink sink = await Connect(port, File.ReadAllText(Path.Combine(dir, "cert.pem")));
        Assert.True(sink.Handshake.Task.Status == TaskStatus.RanToCompletion, sink.Handshake.Task.Exception?.ToString());
        Assert.Equal("slt olleh\n", sink.Text());
        sink.Connection.Close();
      } finally {
        if (!server.HasExited) server.Kill();
        server.WaitForExit(5000);
        Directory.Delete(dir, true);
      }
    }

    static async Task<string> ClientHelloHex(string host) {
      var sink = new CaptureSink();
      var client = new ClientHandshake(true, 30);
      client.SetServerName(host);
      await client.AttachListenerAsync(sink);
      return BitConverter.ToString(sink.Written.ToArray());
    }

    // IsIpAddress tells IP literals from host names, and the hello names the server only when it is a host name.
    [Fact]
    public async Task ServerNameExtensionOnlyForHostNames() {
      Assert.True(ClientHandshake.IsIpAddress("127.0.0.1"));
      Assert.True(ClientHandshake.IsIpAddress("::1"));
      Assert.False(ClientHandshake.IsIpAddress("localhost"));
      // Extension 0, length 14, list length 12, a host-name entry of 9 bytes, then the name.
      string serverName = BitConverter.ToString(new byte[] { 0, 0, 0, 14, 0, 12, 0, 0, 9 }) + "-" + BitConverter.ToString(Encoding.ASCII.GetBytes("localhost"));
      Assert.Contains(serverName, await ClientHelloHex("localhost"));
      Assert.DoesNotContain(BitConverter.ToString(Encoding.ASCII.GetBytes("127.0.0.1")), await ClientHelloHex("127.0.0.1"));
    }

    // Handshake data that ends in a message with an empty body (a hello request, four bytes) handles that message too.
    [Fact]
    public async Task HandshakeDataEndingInEmptyMessage() {
      var sink = new CaptureSink();
      var client = new ClientHandshake(true, 30);
      client.SetCallbacks(sink);
      await client.ProcessHandshakeData(new byte[] { 0, 0, 0, 0, 0, 0, 0, 0 });
      Assert.Equal(2, sink.Status.FindAll(m => m.StartsWith("HelloRequest message received")).Count);
    }

    // A server reads an SSL 2.0-framed hello that follows another record in the same read by the hello's own header.
    [Fact]
    public async Task Ssl2HelloAfterAnotherRecord() {
      var sink = new CaptureSink();
      var server = new ClientHandshake(false, 30);
      server.SetCallbacks(sink);
      await server.AttachListenerAsync(sink);
      var data = new MemoryStream();
      // A warning alert record, then a 28-byte hello: version 3.1, one 3-byte cipher, no session id, a 16-byte challenge.
      data.Write(new byte[] { 21, 3, 1, 0, 2, 1, 90 }, 0, 7);
      data.Write(new byte[] { 0x80, 28, 1, 3, 1, 0, 3, 0, 0, 0, 16, 0, 0, 0x2f }, 0, 14);
      data.Write(new byte[16], 0, 16);
      byte[] bytes = data.ToArray();
      var error = await Assert.ThrowsAsync<ApiException>(() => server.SendDataAsync(bytes, 0, bytes.Length));
      Assert.Contains("ClientHello (SSL2) message received", sink.Status);
      Assert.Equal("Could not agree on a cipher suite", error.Message);
    }
  }
}
