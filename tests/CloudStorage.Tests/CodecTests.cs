using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Text;
using Xunit;

namespace CloudStorage.Tests {
  // The codec as its callers drive it: the data and the format are set, then encode (mode 2) and
  // decode (mode 1) run, synchronously and through the async machines.
  public class CodecTests {
    static string Text(bool ascii) {
      var sb = new StringBuilder();
      for (int i = 0; sb.Length < 4000; i++) sb.Append("Line " + i + (ascii ? ": " : ": caf\u00e9 \u65e5\u672c ") + "<a href=\"x?y=1&z=2\">50% + more</a>\r\n");
      return sb.ToString();
    }

    // ISO-2022-JP (4) and UTF-7 (12) decode to one byte a char, so they take ASCII text (which 4 and the
    // code-page transcoding 11 leave as it is here); uuencode (0)
    // decodes into the file its header names.
    [Theory]
    [InlineData(0, false)] [InlineData(1, false)] [InlineData(2, false)] [InlineData(3, false)] [InlineData(4, true)]
    [InlineData(5, false)] [InlineData(8, false)] [InlineData(9, false)] [InlineData(11, false)] [InlineData(12, true)]
    [InlineData(13, false)] [InlineData(14, false)] [InlineData(16, false)]
    public async Task EncodeThenDecodeGivesTheInputBack(int format, bool ascii) {
      string text = Text(ascii);
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(format);
        string file = Path.GetFullPath("codec" + format + async + ".txt");
        if (format == 0) { File.Delete(file); codec.gwn = file; }
        codec.SetDecodedOutput(Encoding.UTF8.GetBytes(text));
        if (async) await codec.RunModeAsync(2); else codec.RunMode(2);
        byte[] encoded = codec.GetInputBytes();
        if (format != 4 && format != 11) Assert.NotEqual(text, Encoding.UTF8.GetString(encoded));
        codec.SetInputBytes(encoded);
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal(text, Encoding.UTF8.GetString(format == 0 ? File.ReadAllBytes(file) : codec.GetOutputBytes()));
        if (format == 0) File.Delete(file);
      }
    }

    // Base32 (13) without its '=' padding: the short last group still gives its bytes.
    [Fact]
    public async Task UnpaddedBase32DecodesItsLastGroup() {
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(13);
        codec.SetInputBytes(Encoding.ASCII.GetBytes("MZXW6YTBOI"));
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal("foobar", Encoding.ASCII.GetString(codec.GetOutputBytes()));
      }
    }

    // Code-page transcoding (11) of text whose two-byte character falls across the 2048-byte chunk
    // boundary: the character comes through whole, both ways.
    [Fact]
    public async Task TranscodingKeepsACharacterSplitBetweenChunks() {
      string text = new string('x', 2047) + "\u00e9t\u00e9";
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(11);
        codec.SetInputBytes(Encoding.UTF8.GetBytes(text));
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal(Encoding.Default.GetBytes(text), codec.GetOutputBytes());
        codec.SetDecodedOutput(Encoding.Default.GetBytes(text));
        if (async) await codec.RunModeAsync(2); else codec.RunMode(2);
        Assert.Equal(text, Encoding.UTF8.GetString(codec.GetInputBytes()));
      }
    }

    // The stream codec's UTF-8 (11) in both directions keeps a character split between its 2048-byte chunks.
    [Fact]
    public void StreamCodecKeepsACharacterSplitBetweenChunks() {
      string text = new string('x', 2047) + "\u00e9t\u00e9";
      var codec = new TextCodec(null, null);
      codec.SetCodecMode(11);
      codec.SetOutputBytes(Encoding.UTF8.GetBytes(text));
      codec.Start2(1);
      Assert.Equal(Encoding.Default.GetBytes(text), codec.GetEncodedBytes());
      codec.SetEncodedBytes(Encoding.Default.GetBytes(text));
      codec.Start2(2);
      Assert.Equal(text, Encoding.UTF8.GetString(codec.GetOutputBytes()));
    }

    // yEnc (5) input whose trailer line ends with a line break, as it normally does, still has its CRC checked and decodes,
    // in both codecs.
    [Fact]
    public async Task YEncTrailerEndingInALineBreakDecodes() {
      string text = Text(false);
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(5);
        codec.SetDecodedOutput(Encoding.UTF8.GetBytes(text));
        codec.RunMode(2);
        codec.SetInputBytes(codec.GetInputBytes().Concat(new byte[] { 13, 10 }).ToArray());
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal(text, Encoding.UTF8.GetString(codec.GetOutputBytes()));
      }
      var stream = new TextCodec(null, null);
      stream.SetCodecMode(5);
      stream.SetEncodedBytes(Encoding.UTF8.GetBytes(text));
      stream.Start2(2);
      stream.SetOutputBytes(stream.GetOutputBytes().Concat(new byte[] { 13, 10 }).ToArray());
      stream.Start2(1);
      Assert.Equal(text, Encoding.UTF8.GetString(stream.GetEncodedBytes()));
    }

    // UTF-7 (12) as RFC 2152 has it: a shifted run ends at any character outside base64, which is kept,
    // or at the end of the input; a '-' that ends it is dropped. Decoded chars come out one byte each,
    // from the stream codec as UTF-8.
    [Fact]
    public async Task Utf7RunEndsAtANonBase64CharOrTheEnd() {
      var latin1 = Encoding.GetEncoding(28591);
      var cases = new[] { new[] { "caf+AOk. ok", "caf\u00e9. ok" }, new[] { "caf+AOk", "caf\u00e9" }, new[] { "a+AOk-b+-", "a\u00e9b+" } };
      foreach (var c in cases) {
        foreach (bool async in new[] { false, true }) {
          var codec = new CodecOptions(null, null);
          codec.SetFormatCode(12);
          codec.SetInputBytes(Encoding.ASCII.GetBytes(c[0]));
          if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
          Assert.Equal(c[1], latin1.GetString(codec.GetOutputBytes()));
        }
        var stream = new TextCodec(null, null);
        stream.SetCodecMode(12);
        stream.SetOutputBytes(Encoding.ASCII.GetBytes(c[0]));
        stream.Start2(1);
        Assert.Equal(c[1], Encoding.UTF8.GetString(stream.GetEncodedBytes()));
      }
    }

    // Punycode (RFC 3492 sample L) with several non-ASCII chars decodes in both codecs.
    [Fact]
    public void PunycodeWithSeveralNonAsciiCharsDecodes() {
      Assert.Equal("3\u5e74B\u7d44\u91d1\u516b\u5148\u751f", CodecOptions.PunycodeDecode("3B-ww4c5e180e575a65lsy2b"));
      Assert.Equal("3\u5e74B\u7d44\u91d1\u516b\u5148\u751f", TextCodec.DecodePunycode("3B-ww4c5e180e575a65lsy2b"));
    }

    // HTML entities (9): hexadecimal numeric references decode as the decimal ones do, and a named entity
    // that the codec does not know stays as written, in both codecs.
    [Fact]
    public async Task HexNumericReferencesDecode() {
      string text = "caf&#xe9; &#X41;&#66;C &copy; R&amp;D", decoded = "caf\u00e9 ABC &copy; R&D";
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(9);
        codec.SetInputBytes(Encoding.ASCII.GetBytes(text));
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal(decoded, Encoding.UTF8.GetString(codec.GetOutputBytes()));
      }
      var stream = new TextCodec(null, null);
      stream.SetCodecMode(9);
      stream.SetOutputBytes(Encoding.ASCII.GetBytes(text));
      stream.Start2(1);
      Assert.Equal(decoded, Encoding.UTF8.GetString(stream.GetEncodedBytes()));
    }

    // HTML entities (9): an '&' that opens no entity before the text ends stays in the output, in both codecs.
    [Fact]
    public async Task AnAmpersandLeftOpenAtTheEndIsKept() {
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(9);
        codec.SetInputBytes(Encoding.ASCII.GetBytes("Tom & Jerry"));
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal("Tom & Jerry", Encoding.UTF8.GetString(codec.GetOutputBytes()));
      }
      var stream = new TextCodec(null, null);
      stream.SetCodecMode(9);
      stream.SetOutputBytes(Encoding.ASCII.GetBytes("Tom & Jerry"));
      stream.Start2(1);
      Assert.Equal("Tom & Jerry", Encoding.UTF8.GetString(stream.GetEncodedBytes()));
    }

    // HMAC (10) of a SHA-2 hash with a truncation length, "SHA-256-128": the first 128 bits of HMAC-SHA256.
    [Fact]
    public async Task TruncatedSha2HmacGivesItsLeadingBytes() {
      byte[] data = Encoding.ASCII.GetBytes("page 1 of batch 7");
      byte[] full = new System.Security.Cryptography.HMACSHA256(Encoding.ASCII.GetBytes("key")).ComputeHash(data);
      foreach (bool async in new[] { false, true }) {
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(10);
        codec.SetHashName("SHA-256-128");
        codec.SetKeyHex("key");
        codec.SetDecodedOutput(data);
        if (async) await codec.RunModeAsync(2); else codec.RunMode(2);
        Assert.Equal(full.Take(16), codec.GetInputBytes());
      }
    }

    // A source that gives at most two bytes a read, as a network stream may.
    sealed class ShortReads : ByteArraySource {
      public ShortReads(byte[] data) : base(data) { }
      public override int Read(byte[] buffer, int offset, int count) { return base.Read(buffer, offset, System.Math.Min(count, 2)); }
    }

    // Uuencode (0) read in short pieces: the header is found and every line decodes.
    [Fact]
    public async Task UuencodeDecodesInputThatComesInShortReads() {
      string text = Text(true);
      foreach (bool async in new[] { false, true }) {
        string file = Path.GetFullPath("codecshort" + async + ".txt");
        File.Delete(file);
        var codec = new CodecOptions(null, null);
        codec.SetFormatCode(0);
        codec.gwn = file;
        codec.SetDecodedOutput(Encoding.UTF8.GetBytes(text));
        codec.RunMode(2);
        byte[] encoded = codec.GetInputBytes();
        codec = new CodecOptions(null, null);
        codec.SetFormatCode(0);
        codec.gws = new ShortReads(encoded);
        if (async) await codec.RunModeAsync(1); else codec.RunMode(1);
        Assert.Equal(text, File.ReadAllText(file));
        File.Delete(file);
      }
    }

    // Base64 (1) decodes while other threads make codecs, as each HTTP request does.
    [Fact]
    public void DecodingIsUndisturbedByCodecsMadeOnOtherThreads() {
      string text = Text(true);
      bool stop = false;
      var maker = new System.Threading.Thread(() => { while (!System.Threading.Volatile.Read(ref stop)) new CodecOptions(null, null); });
      maker.Start();
      try {
        for (int i = 0; i < 500; i++) {
          var codec = new CodecOptions(null, null);
          codec.SetFormatCode(1);
          codec.SetDecodedOutput(Encoding.UTF8.GetBytes(text));
          codec.RunMode(2);
          codec.SetInputBytes(codec.GetInputBytes());
          codec.RunMode(1);
          Assert.Equal(text, Encoding.UTF8.GetString(codec.GetOutputBytes()));
        }
      } finally { System.Threading.Volatile.Write(ref stop, true); maker.Join(); }
    }
  }
}
