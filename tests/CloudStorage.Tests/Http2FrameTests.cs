using System.IO;
using System.Text;
using System.Threading;
using Xunit;

namespace CloudStorage.Tests {
  // HTTP/2 frames (RFC 7540) read from the bytes a server sends.
  public class Http2FrameTests {
    // A literal header field without indexing, new name, no Huffman coding (RFC 7541 6.2.2).
    static void Literal(MemoryStream block, string name, string value) {
      block.WriteByte(0);
      foreach (string text in new[] { name, value }) {
        byte[] bytes = Encoding.ASCII.GetBytes(text);
        block.WriteByte((byte)bytes.Length);
        block.Write(bytes, 0, bytes.Length);
      }
    }

    [Fact]
    public void PaddedPushPromiseKeepsItsLastHeader() {
      var block = new MemoryStream();
      Literal(block, ":path", "/style.css");
      Literal(block, "x-batch", "7");
      var payload = new MemoryStream();
      payload.WriteByte(16);
      payload.Write(new byte[] { 0, 0, 0, 2 }, 0, 4);
      payload.Write(block.ToArray(), 0, (int)block.Length);
      payload.Write(new byte[16], 0, 16);
      var raw = new Http2Frame();
      raw.SetType(5);
      raw.SetFlags(4 | 8);
      raw.SetStreamId(1);
      raw.SetPayload(payload.ToArray());

      var frame = new PushPromiseFrame(new ConnectionContext(new Http2ClientSession(null)));
      frame.Deserialize(raw.Serialize());
      ObjectList2 headers = frame.GetFlags();
      Assert.Equal(2, headers.Count);
      Assert.Equal("x-batch", ((HeaderField)headers[1]).GetName());
      Assert.Equal("7", ((HeaderField)headers[1]).GetValue());
    }

    // Takes what the upload queue sends; the first send waits until the test lets it go.
    class HeldConnection : IConnection {
      public readonly MemoryStream Sent = new MemoryStream();
      public readonly ManualResetEventSlim Sending = new ManualResetEventSlim(), Go = new ManualResetEventSlim();
      public void d(byte[] data, int offset, int count, int option) {
        Sending.Set();
        Go.Wait();
        lock (Sent) Sent.Write(data, offset, count);
      }
      public void GG() { }
    }

    // The chunked upload's queue (in gzip.cs beside the frames) counts a chunk as queued until all of it
    // is sent, so the upload's end waits for it before the closing chunk goes out.
    [Fact]
    public void UploadQueueCountsAChunkUntilItIsSent() {
      var connection = new HeldConnection();
      var queue = new WriteQueueStream(new object(), connection);
      queue.Write(new byte[] { 65, 66, 67 }, 0, 3);
      Assert.True(connection.Sending.Wait(20000));
      Assert.Equal(3L, queue.GetQueuedBytes());
      connection.Go.Set();
      for (int i = 0; i < 400 && queue.GetQueuedBytes() > 0; i++) Thread.Sleep(50);
      queue.Close();
      Assert.Equal(0L, queue.GetQueuedBytes());
      lock (connection.Sent) Assert.Equal("3\r\nABC\r\n", Encoding.ASCII.GetString(connection.Sent.ToArray()));
    }
  }
}
