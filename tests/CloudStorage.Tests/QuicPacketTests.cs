using System;
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // QUIC packet protection (RFC 9001, appendix A): the Initial keys come from the client's first destination
  // connection id 0x8394c8f03e515708.
  public class QuicPacketTests {
    static readonly byte[] Dcid = StringUtil2.FromHex("8394c8f03e515708");

    static TlsSession NewSession() {
      QuicConnection connection = new QuicConnection(null, null, null);
      TlsSession tls = connection.GetTls();
      tls.SetInitialKeys(Dcid);
      return tls;
    }

    // RFC 9001 A.3: the server's Initial (ACK + CRYPTO with the ServerHello, 2-byte packet number 1) is
    // read through the packet parser with the Initial keys derived from the client's destination id.
    [Fact]
    public void ServerInitialOfRfc9001Decrypts() {
      byte[] datagram = StringUtil2.FromHex(
        "cf000000010008f067a5502a4262b5004075c0d95a482cd0991cd25b0aac406a" +
        "5816b6394100f37a1c69797554780bb38cc5a99f5ede4cf73c3ec2493a1839b3" +
        "dbcba3f6ea46c5b7684df3548e7ddeb9c3bf9c73cc3f3bded74b562bfb19fb84" +
        "022f8ef4cdd93795d77d06edbb7aaf2f58891850abbdca3d20398c276456cbc4" +
        "2158407dd074ee");
      TlsSession tls = NewSession();
      PacketBuffer2 reader = new PacketBuffer2(datagram);
      Assert.Equal(0xC0, QuicPacket.PeekType(reader));
      QuicPacket packet = QuicPacket.ReadProtected(reader, tls);
      Assert.IsType<InitialPacket>(packet);
      Assert.Equal(1L, packet.GetPacketNumber());
      Assert.Equal("f067a5502a4262b5", PacketHeaderFactory.ToHex(((InitialPacket)packet).GetSourceConnectionId()));
      Assert.Equal(0, reader.GetRemaining());
      ObjectList2 frames = packet.GetFrames();
      Assert.Equal(2, frames.Count);
      Assert.Equal(0L, ((AckFrame2)frames[0]).GetLargestAcked());
      CryptoFrame2 crypto = (CryptoFrame2)frames[1];
      Assert.Equal(90, crypto.Data.Length);
      Assert.Equal(2, crypto.Data[0]);

      // A changed byte of the payload fails the AEAD check.
      datagram[datagram.Length - 1] ^= 1;
      Assert.Throws<ApiException>(() => QuicPacket.ReadProtected(new PacketBuffer2(datagram), NewSession()));
    }

    // The client's Initial as the connection builds it (RFC 9001 A.2 header: version 1, 4-byte packet number 2,
    // no token): written protected, its unprotected header and payload read back with the client keys.
    [Fact]
    public void ClientInitialRoundTrips() {
      TlsSession tls = NewSession();
      InitialPacket initial = new InitialPacket();
      initial.SetVersion(1);
      initial.SetSourceConnectionId(new byte[0]);
      initial.SetDestinationConnectionId(Dcid);
      initial.SetPacketNumber(2L);
      byte[] hello = new byte[241];
      new Random(1).NextBytes(hello);
      initial.AddFrame(new CryptoFrame2(0L, hello));
      initial.AddFrame(new PaddingFrame2(1162 - 4 - hello.Length));
      PacketBuffer2 output = new PacketBuffer2(new byte[1500]);
      output.ResetBuffer();
      initial.WriteProtected(output, tls);
      byte[] sent = output.ToArray();
      Assert.Equal(1200, sent.Length);

      byte[] clientSecret = CipherSuiteNames.HkdfExpandLabel("SHA256", CipherSuiteNames.HkdfExtract("SHA256", StringUtil2.FromHex("38762cf7f55934b34d179ae6a4c80cadccbb7f0a"), Dcid),
        System.Text.Encoding.ASCII.GetBytes("client in"), new byte[0], 32, 0);
      Assert.Equal("c00cf151ca5be075ed0ebfb5c80323c42d6b7db67881289af4008f1f6c357aea", PacketHeaderFactory.ToHex(clientSecret));
      PacketKeys keys = new PacketKeys("SHA256", clientSecret, 16);
      byte[] copy = (byte[])sent.Clone();
      int pnLength = keys.UnprotectHeader(copy, 0, 18);
      Assert.Equal(4, pnLength);
      Assert.Equal("c300000001088394c8f03e5157080000449e00000002", PacketHeaderFactory.ToHex(StringUtil2.Copy(copy, 0, 22)));
      byte[] plain = keys.Open(2L, StringUtil2.Copy(copy, 0, 22), StringUtil2.Copy(copy, 22, copy.Length - 22));
      ObjectList2 frames = Frame2.ParseFrames(plain);
      Assert.Equal(hello, ((CryptoFrame2)frames[0]).Data);
      Assert.Equal(2, frames.Count);
    }

    // A STREAM frame sent again (server stream 3, finished by the first packet, then closed) is skipped, and the rest
    // of its packet is still read: the packet is recorded for acknowledgement. Frames: STREAM id 3 offset 0 "x" FIN, PING.
    [Fact]
    public async System.Threading.Tasks.Task FrameForClosedStreamKeepsItsPacket() {
      QuicConnection connection = new QuicConnection(null, null, null);
      connection.GetTls().SetInitialKeys(Dcid);
      PacketKeys keys = new PacketKeys("SHA256", CipherSuiteNames.HkdfExpandLabel("SHA256", CipherSuiteNames.HkdfExtract("SHA256",
        StringUtil2.FromHex("38762cf7f55934b34d179ae6a4c80cadccbb7f0a"), Dcid), System.Text.Encoding.ASCII.GetBytes("server in"), new byte[0], 32, 0), 16);
      for (int pn = 0; pn < 2; pn++) {
        byte[] header = StringUtil2.FromHex("c300000001000000401a" + pn.ToString("x8"));
        byte[] datagram = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Concat(header, keys.Seal(pn, header, StringUtil2.FromHex("0f0300017801"))));
        keys.ProtectHeader(datagram, 0, header.Length - 4, 4);
        await connection.ProcessPacketAsync(datagram, "127.0.0.1", 443);
        Assert.Equal((long)pn, connection.GetTls().GetLargestReceived(0));
      }
    }

    // An ACK frame with ECN counts (type 3: largest 5, delay 0, no extra ranges, first range 2, counts 1 2 3)
    // followed by a PING: the counts belong to the ACK, and the PING is the next frame.
    [Fact]
    public void AckWithEcnCountsIsReadWhole() {
      ObjectList2 frames = Frame2.ParseFrames(StringUtil2.FromHex("030500000201020301"));
      Assert.Equal(2, frames.Count);
      Assert.Equal(5L, ((AckFrame2)frames[0]).GetLargestAcked());
      Assert.IsType<PingFrame3>(frames[1]);
    }

    // A delayed ACK (ACK needed, not queued, timer set) waits while its timer runs and goes out once the timer has expired.
    [Fact]
    public void DelayedAckWaitsForItsTimer() {
      AckState state = new AckState(new ReceiveManager(new QuicConnection(null, null, null)));
      state.ackNeeded = true;
      state.ackTimerDeadline = MonotonicClock.NowMilliseconds() + 600000;
      Assert.Null(state.BuildAckFrame(true));
      state.ackTimerDeadline = 1;
      Assert.NotNull(state.BuildAckFrame(true));
    }
  }
}
