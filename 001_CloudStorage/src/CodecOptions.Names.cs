/*
 * Gives the codec's settings, streams, buffers, tables and steps a second set of names. Most
 * members read or write the same field or call the same member as another name, so code written
 * against any of the names works on one shared state. A write through one name, such as m, is seen
 * at once through buffer and by RunModeAsync. A few members do more than forward: Input and Output
 * can wrap a stream, pU sets a field, AA and l run a Base64 step into a temporary array before
 * copying it out, and TransferAsync copies one stream to another in chunks.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
	// The codec's files name its fields and steps in three ways (CodecOptions.cs/.3/.4/.6 readable,
	// .5/.8/.9 and the machines of .7 short, -Async long). Each name here is the member of the same
	// setting, stream, buffer or step.
	internal sealed partial class CodecOptions {
		// Streams: the job's input and output.
		internal IAuthMethod j { get { return Source; } set { Source = value; } }
		/// <summary>
		/// input and j both set Source, but RunModeAsync resets Source from defaultInput at the
		/// start of each run.
		/// </summary>
		internal IAuthMethod input { get { return Source; } set { Source = value; } }
		internal IAuthMethod c { get { return OutputStream; } set { OutputStream = value; } }
		internal IAuthMethod output { get { return OutputStream; } set { OutputStream = value; } }
		/// <summary>
		/// When the stream is not already a ByteStream, each get builds a new FilterStream, so two
		/// reads of Input give two different wrapper objects.
		/// </summary>
		private ByteStream Input { get { return AsByteStream(Source); } }
		private ByteStream Output { get { return AsByteStream(OutputStream); } }

		/// <summary>
		/// A ByteStream is returned as is, null stays null, and any other IAuthMethod is wrapped in
		/// a new FilterStream.
		/// </summary>
		private static ByteStream AsByteStream(IAuthMethod stream) {
			return stream as ByteStream ?? (stream == null ? null : new FilterStream(stream));
		}

		// The default streams, data and files of a job (what Reset clears).
		internal IAuthMethod gws { get { return defaultInput; } set { defaultInput = value; } }
		internal IAuthMethod L { get { return defaultOutput; } set { defaultOutput = value; } }
		/// <summary>
		/// m is buffer: the input of a byte array decode and where a byte array encode leaves its
		/// result. An encode followed by a decode with no files therefore reads back the encoded
		/// text.
		/// </summary>
		internal byte[] m { get { return buffer; } set { buffer = value; } }
		/// <summary>
		/// gwp is outputBytes. A byte array decode fills it, and an encode reads it when no
		/// existing outputFileName is set.
		/// </summary>
		internal byte[] gwp { get { return outputBytes; } set { outputBytes = value; } }
		internal string gwq { get { return inputFileName; } set { inputFileName = value; } }
		internal string gwr { get { return outputFileName; } set { outputFileName = value; } }

		// Settings.
		internal bool gwl { get { return reportProgress; } set { reportProgress = value; } }
		internal bool gxi { get { return hashAsHex; } set { hashAsHex = value; } }
		internal bool hexOutput { get { return hashAsHex; } }
		internal bool gxf { get { return isModifiedUtf7; } }
		internal bool upperCase { get { return isDisposed; } }
		private bool UpperCaseHex { get { return isDisposed; } }
		internal string gwh { get { return hashName; } }
		internal byte[] gwg { get { return hmacKey; } }
		/// <summary>
		/// A decode overwrites fileName with the parsed uuencode header. An encode to a file with
		/// an empty name takes inputFileName instead.
		/// </summary>
		internal string gwo { get { return fileMode; } set { fileMode = value; } }
		internal string gwn { get { return fileName; } set { fileName = value; } }
		private string UuMode { get { return fileMode; } }
		private string UuFileName { get { return fileName; } }
		internal int gxc { get { return ChunkSize; } }
		internal long gxb { get { return partSize; } }
		internal int gxd { get { return bufferCount; } }
		private string ExtraSafeChars { get { return lastError; } }
		private bool[] UrlSafeChars { get { return SafeTable; } }
		private bool UseBase32Hex() { return trimming; }

		// The line buffers of uuencode, quoted-printable and yEnc.
		internal byte[] O { get { return LineBuffer; } }
		internal byte[] inputLine { get { return LineBuffer; } }
		private byte[] UuInput { get { return LineBuffer; } }
		internal byte[] outputBuffer { get { return CurrentBuffer; } set { CurrentBuffer = value; } }
		private byte[] UuLine { get { return CurrentBuffer; } }
		internal byte[][] outputBuffers { get { return Buffers; } }
		internal int bufferIndex { get { return BufferIndex; } set { BufferIndex = value; } }
		internal int inputIndex { get { return BeginLine; } set { BeginLine = value; } }
		private int UuIndex { get { return BeginLine; } set { BeginLine = value; } }
		internal int outputIndex { get { return EndLine; } set { EndLine = value; } }
		private int UuLineLength { get { return EndLine; } set { EndLine = value; } }

		// The alphabets and tables.
		internal static char[] HexDigits { get { return hexUpperChars; } }
		private static char[] UpperHexDigits { get { return hexUpperChars; } }
		private static char[] LowerHexDigits { get { return hexLowerChars; } }
		private static char[] EncodeAlphabet { get { return base32Alphabet; } }
		private static sbyte[] Base64DecodeTable { get { return base64Decode; } }
		private static int Base64DecodeLimit { get { return base64DecodeLength; } }
		private static sbyte[] Base32DecodeTable { get { return base32Decode; } }
		private static int Base32TableSize { get { return base32DecodeLength; } }

		// Settings by their config names (ff in CodecOptions.Settings.cs).
		internal long b() { return GetSize(); }
		internal void M(long value) { SetSize(value); }
		/// <summary>
		/// o() and o(bool) are overloads with different meanings: the first reads the key as hex,
		/// the second sets strict mode.
		/// </summary>
		internal new string o() { return GetKeyHex(); }
		internal void Y(string value) { SetKeyHex(value); }
		internal string Z() { return GetHashName(); }
		internal void S(string value) { SetHashName(value); }
		internal int I() { return GetLineLength(); }
		/// <summary>
		/// l(int) sets the line length, while the five-argument l further down Base64-encodes into
		/// a buffer. The argument list decides which one runs.
		/// </summary>
		internal void l(int value) { SetLineLength(value); }
		internal bool LA() { return GetBreakLines(); }
		internal void pb(bool value) { SetBreakLines(value); }
		internal bool Ln() { return IsStrict(); }
		internal void o(bool value) { SetStrict(value); }
		internal bool LL() { return IsTrimming(); }
		internal void K(bool value) { SetTrimming(value); }
		internal bool Ly() { return IsPadded(); }
		internal void T(bool value) { SetPadded(value); }
		internal string LX() { return GetPassthroughChars(); }
		internal void pj(string value) { SetPassthroughChars(value); }

		// Jobs, as TransferBase and the async entry points start them.
		internal void C(bool value) { SetReportProgress(value); }
		internal void U(byte[] data) { SetDecodedOutput(data); }
		internal void W(int format) { SetFormatCode(format); }
		internal byte[] InputBytes() { return GetInputBytes(); }
		/// <summary>Encodes the decoded data (mode 2).</summary>
		internal void e() { RunMode(2); }
		/// <summary>
		/// RunModeAsync sets busyState before its first await, so a second pN call made before the
		/// first task ends returns a task faulted with error 9.
		/// </summary>
		internal Task pN(int mode) { return RunModeAsync(mode); }
		/// <summary>Sets the progress step in percent.</summary>
		internal Task pU(int step) {
			// RunModeAsync tests position. A nonzero value makes a run report 0 percent first and
			// read the source length into inputLength, while 0 skips both.
			position = step;
			return Task.FromResult(0);
		}

		// Steps.
		internal void Lr() { ReportProgress(); }
		internal void OnBytesRead() { ReportProgress(); }
		private void UpdateProgress() { ReportProgress(); }
		internal Task FlushLineAsync() { return FlushQuotedPrintableLineAsync(); }
		/// <summary>
		/// Input and Output are read afresh here, so a non-byte stream gets a new wrapper on each
		/// call.
		/// </summary>
		internal Task FlushAsync(bool final) { return ProcessAsync(Input, Output, final); }
		private Task ProcessAsync(ByteStream source, ByteStream sink, bool final) { return Base64DecodeAsync(source, sink, final); }
		internal static string CodePointText(int codePoint) { return CodePointToString(codePoint); }
		internal static int CodePointOf(char high, char low) { return ToCodePoint(high, low); }
		internal static string ToPunycode(string text) { return PunycodeEncode(text); }
		internal static string FromPunycode(string text) { return PunycodeDecode(text); }
		internal static bool IsSafeChar(int ch) { return IsQuotedPrintableSafe(ch); }
		internal static byte[] ToHex(byte[] data, bool uppercase) { return HexEncode(data, uppercase); }
		internal static int HexDecode(byte[] source, int sourceOffset, byte[] target, int targetOffset, int count) { return HexDecodeInto(source, sourceOffset, target, targetOffset, count); }
		internal static int HexEncode(byte[] data, int offset, byte[] output, int outputOffset, int count, bool uppercase) { return HexEncodeInto(data, offset, output, outputOffset, count, uppercase); }

		/// <summary>Base64-decodes source into a byte buffer.</summary>
		internal async Task AA(IAuthMethod source, ByteBuffer3 target, bool urlSafe) {
			// The decoded bytes gather in a private array and reach target in one Put after
			// decoding ends, so a decode that throws puts nothing into target.
			ByteArrayTarget sink = new ByteArrayTarget();
			await DecodeBase64CoreAsync(source, sink, urlSafe);
			target.Put(sink.r());
		}

		/// <summary>Base64-encodes source into a byte buffer.</summary>
		internal async Task l(IAuthMethod source, ByteBuffer3 target, bool lineBreaks, bool padding, bool urlSafe) {
			// sink is a new object and never OutputStream, so WriteBase64Async reports no progress
			// for this call. For the two bytes 0x4D 0x61 with padding on and urlSafe off, sink
			// gets three alphabet characters and one '='.
			ByteArrayTarget sink = new ByteArrayTarget();
			await WriteBase64Async(source, sink, lineBreaks, padding, urlSafe);
			target.Put(sink.r());
		}

		/// <summary>Copies input to output, reporting progress to the codec when one is given.</summary>
		internal static async Task TransferAsync(IAuthMethod source, IAuthMethod target, CodecOptions owner) {
			// Reads go into a chunk of at most 65536 bytes, and a read of 0 or less ends the loop.
			// Only the count just read is written, so a short last read writes no stale bytes.
			byte[] chunk = new byte[65536];
			int read;
			while ((read = await source.ReadBytesAsync(chunk, 0, chunk.Length)) > 0) {
				await target.WriteAsync(chunk, 0, read);
				// With owner null the copy runs without progress. Otherwise progress is reported
				// once per written chunk.
				if (owner != null) owner.ReportProgress();
			}
		}

		// The yEnc lines and checks of CodecOptions.HmacYEnc.cs.
		internal string YBeginHeader(int part, int lineSize, long fileSize, string name) { return BuildYBeginHeader(part, lineSize, fileSize, name); }
		internal string YPartLine(long begin, long length) { return BuildYPartLine(begin, length); }
		internal string YEndPartTrailer(long part, long size, Crc32 partCrc, Crc32 fullCrc) { return BuildYEndPartTrailer(part, size, partCrc, fullCrc); }
		internal string YEndTrailer(long size, Crc32 fullCrc) { return BuildYEndTrailer(size, fullCrc); }
		internal void q(string line, string head) { RequirePrefix(line, head); }
		internal void CheckTrailerCrc(string line, string head, Crc32 crc) { VerifyTrailerCrc(line, head, crc); }
		internal int TrailerNumber(string line, string head) { return ParseTrailerNumber(line, head); }
	}
}
