using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The UDP base of the QUIC connection, on loopback.
  public class DatagramSocketTests {
    class Recorder : DatagramSocketControl {
      public readonly List<string> Data = new List<string>();
      public readonly SemaphoreSlim Received = new SemaphoreSlim(0), Failed = new SemaphoreSlim(0);
      public Recorder() : base(null) { }
      public override Task HandleDataAsync(byte[] data, string host, int port) {
        lock (Data) Data.Add(Encoding.ASCII.GetString(data));
        Received.Release();
        return Task.FromResult(0);
      }
      public override void FireError(int code, string message) { Failed.Release(); }
    }

    // A receive that ends with a socket error (the closed port's ICMP reply on a connected socket) is reported
    // and hands on no datagram; the next real datagram is the only one delivered.
    [Fact]
    public async Task ReceiveErrorDeliversNoDatagram() {
      var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
      int closedPort = ((IPEndPoint)probe.Client.LocalEndPoint).Port;
      probe.Close();
      var control = new Recorder();
      control.SetRemoteHost("127.0.0.1");
      control.SetRemotePort(closedPort);
      control.SetConnectMode(true);
      await control.ActivateAsync();
      try {
        await control.SendAsync(Encoding.ASCII.GetBytes("ping"));
        Assert.True(await control.Failed.WaitAsync(20000));
        using (var peer = new UdpClient(new IPEndPoint(IPAddress.Loopback, closedPort))) {
          peer.Send(Encoding.ASCII.GetBytes("pong"), 4, new IPEndPoint(IPAddress.Loopback, control.GetLocalPort()));
          Assert.True(await control.Received.WaitAsync(20000));
        }
        lock (control.Data) Assert.Equal(new[] { "pong" }, control.Data);
      } finally {
        await control.DeactivateAsync();
      }
    }
  }
}
