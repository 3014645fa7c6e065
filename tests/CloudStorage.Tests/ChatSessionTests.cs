/*
 * Starts a TcpListener on loopback port 0, so the OS picks a free port. A background task reads
 * one line, writes it back with an "echo: " prefix and CRLF, then waits for another line before
 * closing. The ChatSession runs in line mode and hands received data to the Listener's q callback,
 * which queues it for the test. After the session disconnects and the server stops, a new session
 * connecting to the same port has to fail.
 */
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The TCP client on a loopback server of the test's own: connect, send a line, read the reply
  // line, and the error of a refused connect.
  public class ChatSessionTests {
    /// <summary>
    /// Only q records anything; the other callbacks do nothing. The BlockingCollection lets the
    /// test wait, with a timeout, for a line the session delivers.
    /// </summary>
    sealed class Listener : ChatSession.IListener {
      public readonly BlockingCollection<string> Lines = new BlockingCollection<string>();
      public void n(int code, string description) { }
      public void C(int code, string description) { }
      public void u() { }
      public void q(byte[] data, bool endOfLine) { Lines.Add(Encoding.UTF8.GetString(data)); }
      public void Log(int level, string message, string logType) { }
    }

    [Fact]
    public async Task SendsALineAndReadsTheReply() {
      var server = new TcpListener(IPAddress.Loopback, 0);
      server.Start();
      int port = ((IPEndPoint)server.LocalEndpoint).Port;
      Task echo = Task.Run(() => {
        using (var client = server.AcceptTcpClient()) {
          var reader = new StreamReader(client.GetStream());
          var writer = new StreamWriter(client.GetStream()) { NewLine = "\r\n", AutoFlush = true };
          writer.WriteLine("echo: " + reader.ReadLine());
          // This read returns only when the client sends more or closes, so the socket stays open
          // until DisconnectAsync.
          reader.ReadLine();
        }
      });
      var listener = new Listener();
      var session = new ChatSession(listener, null);
      // The expected reply has no CRLF, so in line mode the line break is not part of the bytes q
      // receives.
      session.SetLineMode(true);
      await session.ConnectAsync("127.0.0.1", port);
      Assert.True(session.IsConnected());
      await session.SendTextAsync("hello there\r\n");
      // Waits at most 10000 ms, so a missing reply fails the test instead of hanging it.
      Assert.True(listener.Lines.TryTake(out string reply, 10000));
      Assert.Equal("echo: hello there", reply);
      await session.DisconnectAsync();
      Assert.False(session.IsConnected());
      await echo;
      server.Stop();
      // Nothing listens on the port after Stop, so the connect is refused and surfaces as
      // ApiException.
      var error = await Assert.ThrowsAsync<ApiException>(() => new ChatSession(listener, null).ConnectAsync("127.0.0.1", port));
      Assert.Contains("Cannot connect", error.Message);
    }
  }
}
