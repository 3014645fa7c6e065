/*
 * Holds the settings and working state for one encode or decode run, and drives that run.
 * RunMode(1) decodes and RunMode(2) encodes: each picks its input and output from preset streams,
 * file names or in-memory byte arrays, then dispatches on FormatCode to a format routine. The
 * arrays and file names swap roles by direction: decoding reads buffer or inputFileName and writes
 * outputBytes or outputFileName, while encoding reads outputBytes or outputFileName and writes
 * buffer or inputFileName. For FormatCode 0, a decode first scans the input for a uuencode "begin
 * mode name" header through a 63-byte sliding window in LineBuffer. A busy flag refuses
 * overlapping runs, and a finally block closes only the streams the run opened and returns the
 * object to idle.
 */
using System;
using System.IO;
using System.Text;
using System.IO.Compression;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal sealed partial class CodecOptions : IConnectionSettings
    {
        /// <summary>
        /// Key bytes set through SetKeyHex; the default and the reset value are both the shared
        /// empty array, never null.
        /// </summary>
        private byte[] hmacKey = CharsetHolder.EmptyBytes;
        /// <summary>
        /// Stored and returned here only; the hash cases in RunModeCore pass their own algorithm
        /// names to WriteHash.
        /// </summary>
        private string hashName = "SHA1";
        /// <summary>
        /// Zero when idle; otherwise holds the mode number of the run in progress, which
        /// RunModeCore checks so that a second run is refused.
        /// </summary>
        private int busyState = 0;
        internal IAuthMethod Source = null;
        internal IAuthMethod OutputStream = null;
        /// <summary>
        /// Step size for progress: ReportProgress fires at position, twice position and so on. A
        /// value of 0 turns off both reporting and the Available() lookup at the start of a run.
        /// </summary>
        private int position = 1;
        /// <summary>
        /// Next multiple of position still to be reported; every run restarts it at 1.
        /// </summary>
        private int progressStep = 1;
        /// <summary>
        /// Input size from Available() taken once per run, used as the progress denominator; 0
        /// disables reporting.
        /// </summary>
        private int inputLength = 0;
        private bool reportProgress = true;
        /// <summary>
        /// Acts as the overwrite permission. OpenOutputFile refuses an existing file when it is
        /// false, and PartFileStream receives it as well.
        /// </summary>
        private bool isDone = false;
        protected internal int FormatCode = 0;
        /// <summary>
        /// Name from or for the begin header. If it already ends in the directory separator when a
        /// decode parses a header, the parsed name is appended instead of replacing it.
        /// </summary>
        private string fileName = "";
        private string fileMode = "755";
        /// <summary>
        /// Encoded-side array: the input of a decode, and the result of an in-memory encode.
        /// </summary>
        private byte[] buffer = CharsetHolder.EmptyBytes;
        /// <summary>
        /// Decoded-side array: the result of an in-memory decode, and the input of an encode.
        /// </summary>
        private byte[] outputBytes = CharsetHolder.EmptyBytes;
        /// <summary>
        /// Encoded-side file: read by a decode, and written through PartFileStream by an encode.
        /// </summary>
        private string inputFileName = "";
        /// <summary>
        /// Decoded-side file: written by a decode, and read by an encode when the file exists.
        /// </summary>
        private string outputFileName = "";
        /// <summary>
        /// Caller-supplied streams that take precedence over files and arrays. A run never closes
        /// them, because the ownership flags stay false when they are used.
        /// </summary>
        private IAuthMethod defaultInput = null;
        private IAuthMethod defaultOutput = null;
        /// <summary>
        /// True only when the run created Source itself, which tells CloseStreams to close it.
        /// </summary>
        private bool ownsInput = false;
        /// <summary>
        /// Set only when the run created OutputStream itself; CloseStreams closes the output only
        /// while this is true.
        /// </summary>
        private bool crlfPending = false;
        /// <summary>
        /// True when the current run opened its output file itself. The uuencode encoder uses it to
        /// fall back to inputFileName for the header name; the finally block clears it.
        /// </summary>
        private bool fileOpened = false;
        /// <summary>
        /// Defaults to 76 and is restored by Reset; SetLineLength stores any value without a range
        /// check.
        /// </summary>
        private int LineLength = 76;
        private bool wrapLines = false;
        /// <summary>
        /// Size handed to PartFileStream when an encode writes to inputFileName; read and written
        /// through GetSize and SetSize.
        /// </summary>
        private long byteCount = 0;
        internal int BufferIndex = 0;
        internal int BeginLine = -1;
        internal int EndLine = -1;
        internal byte[][] Buffers = null;
        /// <summary>
        /// Header scan window. ReadChunk needs at least 63 bytes here, and Reset allocates exactly
        /// 63.
        /// </summary>
        internal byte[] LineBuffer = null;
        internal byte[] CurrentBuffer = null;
        private long partSize = 0;
        private int ChunkSize = 128;
        private int bufferCount = 2;
        /// <summary>
        /// Part count taken from DecoderStream after a decode, or from PartFileStream after a file
        /// encode. It is cleared before a file encode opens its output.
        /// </summary>
        private int resultCount = 0;
        private bool isModifiedUtf7 = false;
        private bool trimming = false;
        private bool padded = true;
        private bool hashAsHex = true;
        private string lastError = "";
        /// <summary>
        /// Assigned only by the constructor, and only when the first argument implements
        /// IDecoderOwner; Reset leaves it alone.
        /// </summary>
        private IDecoderOwner owner = null;
        private bool autoClose = true;
        internal bool[] SafeTable = {
    false, false, false, false, false, false, false, false,
    false, false, false, false, false, true, true, false,
    true, true, true, true, true, true, true, true,
    true, true, false, false, false, false, false, false,

    false, true, true, true, true, true, true, true,
    true, true, true, true, true, true, true, true,
    true, true, true, true, true, true, true, true,
    true, true, true, false, false, false, false, true,

    false, true, true, true, true, true, true, true,
    true, true, true, true, true, true, true, true,
    true, true, true, true, true, true, true, true,
    true, true, true, false, false, false, true, false
    };
        private bool isDisposed = false;

        /// <summary>
        /// Keeps the first argument as owner only when it implements IDecoderOwner, otherwise owner
        /// stays null, and passes the second argument to the base constructor. Reset then sets
        /// every default and allocates the working buffers, so the object is ready for RunMode
        /// straight away.
        /// </summary>
        public CodecOptions(object aa, object ab) :
            base(ab)
        {
            if (aa is IDecoderOwner)
            {
                this.owner = (IDecoderOwner)aa;
            }
            this.Reset();
        }

        /// <summary>
        /// Restores every per-run setting to its initial value and allocates fresh working buffers:
        /// two 100-byte Buffers with CurrentBuffer on the first, and a 63-byte LineBuffer.
        /// hashAsHex, owner, autoClose and isDisposed keep their current values across a reset.
        /// </summary>
        public void Reset()
        {
            hmacKey = CharsetHolder.EmptyBytes;
            hashName = "SHA1";
            busyState = 0;
            this.Source = null;
            this.OutputStream = null;
            position = 1;
            progressStep = 1;
            inputLength = 0;
            reportProgress = true;
            this.isDone = false;
            FormatCode = 0;
            fileName = "";
            fileMode = "755";
            this.buffer = CharsetHolder.EmptyBytes;
            outputBytes = CharsetHolder.EmptyBytes;
            this.inputFileName = "";
            this.outputFileName = "";
            this.defaultInput = null;
            this.defaultOutput = null;
            this.ownsInput = false;
            this.crlfPending = false;
            this.fileOpened = false;
            this.LineLength = 76;
            this.wrapLines = false;
            this.byteCount = 0;
            BufferIndex = 0;
            BeginLine = -1;
            EndLine = -1;
            Buffers = null;
            this.LineBuffer = null;
            CurrentBuffer = null;
            partSize = 0;
            ChunkSize = 128;
            bufferCount = 2;
            resultCount = 0;
            isModifiedUtf7 = false;
            trimming = false;
            padded = true;
            lastError = "";
            // Buffers was nulled a few lines up and is rebuilt here. CurrentBuffer must be
            // assigned after this allocation and after BufferIndex is zeroed, or it would point at
            // a stale or missing array.
            Buffers = new byte[2][];
            Buffers[0] = new byte[100];
            Buffers[1] = new byte[100];
            this.LineBuffer = new byte[63];
            CurrentBuffer = Buffers[BufferIndex];
            this.SetPassthroughChars("*");
        }

        /// <summary>
        /// Shorthand for a decode run, mode 1, with all the same busy and stream rules.
        /// </summary>
        public void DecodeNow()
        {
            this.RunMode(1);
        }

        public void SetReportProgress(bool aa)
        {
            this.reportProgress = aa;
        }

        /// <summary>
        /// Sets the decoded-side array, which is the input of an encode. A null argument is
        /// replaced by the empty array before CopyRange takes all of it.
        /// </summary>
        public void SetDecodedOutput(byte[] aa)
        {
            aa = StringUtil2.EmptyIfNull(aa);
            outputBytes = StringUtil2.CopyRange(aa, 0, aa.Length);
        }
        /// <summary>
        /// Unlike SetDecodedOutput, this passes the array straight to CopyRange with no null
        /// substitution.
        /// </summary>
        public void SetOutputRange(byte[] aa, int ab, int ad)
        {
            outputBytes = StringUtil2.CopyRange(aa, ab, ad);
        }

        /// <summary>
        /// Returns the stored array reference; after an in-memory decode it holds the decoded
        /// result.
        /// </summary>
        public byte[] GetOutputBytes()
        {
            return outputBytes;
        }

        /// <summary>
        /// Sets the encoded-side array: the input of a decode, and the place where an in-memory
        /// encode leaves its result.
        /// </summary>
        public void SetInputBytes(byte[] aa)
        {
            aa = StringUtil2.EmptyIfNull(aa);
            this.buffer = StringUtil2.CopyRange(aa, 0, aa.Length);
        }
        public void SetInputRange(byte[] aa, int ab, int ad)
        {
            this.buffer = StringUtil2.CopyRange(aa, ab, ad);
        }

        /// <summary>
        /// Returns the stored array reference; after an in-memory encode it holds the encoded
        /// result.
        /// </summary>
        public byte[] GetInputBytes()
        {
            return this.buffer;
        }

        /// <summary>
        /// Selects the routine RunModeCore dispatches to. Decoding accepts 0 to 5, 8, 9, 11 to 14
        /// and 16 and throws error 19 for anything else. Encoding also accepts 6, 7, 10 and 15, and
        /// silently does nothing for an unknown code.
        /// </summary>
        public void SetFormatCode(int aa)
        {
            this.FormatCode = aa;
        }

        public int GetLineLength()
        {
            return this.LineLength;
        }
        public void SetLineLength(int aa)
        {
            this.LineLength = aa;
        }

        public long GetSize()
        {
            return this.byteCount;
        }

        public void SetSize(long aa)
        {
            this.byteCount = aa;
        }

        /// <summary>
        /// Renders the stored key bytes with ToHex, whatever form the text given to SetKeyHex had.
        /// </summary>
        public string GetKeyHex()
        {
            return StringUtil2.ToHex(hmacKey);
        }

        /// <summary>
        /// Null or empty text clears the key. Text longer than two characters that starts with 0x
        /// or 0X has the rest passed to HexDecodeRange. Any other text, including a bare 0x,
        /// becomes the key bytes directly. So 0x1F2E decodes the four characters after the prefix,
        /// while 1F2E keeps those four characters themselves as the key.
        /// </summary>
        public void SetKeyHex(string aa)
        {
            if (aa is null || aa.Length == 0)
            {
                hmacKey = CharsetHolder.EmptyBytes;
            }
            else
            {
                hmacKey = StringUtil2.GetBytes(aa);
                if (hmacKey.Length > 2 && hmacKey[0] == '0' && (hmacKey[1] == 'x' || hmacKey[1] == 'X'))
                {
                    hmacKey = HexDecodeRange(hmacKey, 2, hmacKey.Length - 2);
                }
            }
        }

        public string GetHashName()
        {
            return hashName;
        }

        public void SetHashName(string aa)
        {
            this.hashName = aa;
        }

        /// <summary>
        /// IsStrict and SetStrict read and write the isModifiedUtf7 flag, which Reset clears.
        /// </summary>
        public bool IsStrict()
        {
            return this.isModifiedUtf7;
        }
        public void SetStrict(bool aa)
        {
            this.isModifiedUtf7 = aa;
        }

        public bool IsTrimming()
        {
            return this.trimming;
        }
        public void SetTrimming(bool aa)
        {
            this.trimming = aa;
        }

        public bool IsPadded()
        {
            return this.padded;
        }
        public void SetPadded(bool aa)
        {
            this.padded = aa;
        }

        /// <summary>
        /// Writes hashAsHex. Reset does not touch that field, so the setting survives resets.
        /// </summary>
        public void SetVerifying(bool aa)
        {
            this.hashAsHex = aa;
        }

        /// <summary>
        /// Slides the header window: moves the ab bytes starting at offset aa to the front of
        /// LineBuffer, then reads from Source until 63 bytes are held or a read returns 0. ab must
        /// not exceed 63, and aa plus ab must stay inside the buffer. A result no longer than ab
        /// means no new input arrived, and the callers treat that as end of input.
        /// </summary>
        private string ReadChunk(int aa, int ab)
        {
            Array.Copy(this.LineBuffer, aa, this.LineBuffer, 0, ab);
            // A short read is followed by more reads until the window is full or the input ends.
            int ad = 0, read;
            while (ab + ad < 63 && (read = Source.Read(this.LineBuffer, ab + ad, 63 - ab - ad)) > 0) ad += read;
            // Callers use positions in this string as offsets into LineBuffer, so the conversion
            // must give one character per byte.
            return StringUtil2.GetString(this.LineBuffer, 0, ad + ab);
        }

        /// <summary>
        /// Same window shift as ReadChunk, except that each read from Source is awaited.
        /// </summary>
        private async Task<string> ReadChunkAsync(int aa, int ab)
        {
            Array.Copy(this.LineBuffer, aa, this.LineBuffer, 0, ab);
            int ad = 0, read;
            while (ab + ad < 63 && (read = await Source.ReadAsync(this.LineBuffer, ab + ad, 63 - ab - ad)) > 0) ad += read;
            return StringUtil2.GetString(this.LineBuffer, 0, ad + ab);
        }

        /// <summary>
        /// Scans Source for a header of begin, mode, space, name and newline, using a three-state
        /// machine over the sliding window. It stores the mode in fileMode and returns the name.
        /// Each state either finds its delimiter and slides past it, or keeps the tail it still
        /// needs and reads more; a read that adds nothing throws a protocol error. For begin 644
        /// report.txt then CR LF, the mode is 644 and the LF sits at 11.
        /// </summary>
        internal string ParseBegin()
        {
            TextBuilder aa = null;
            int ab, ad;
            // af is the state: 1 looks for begin followed by a space, 2 reads the mode up to a
            // space, and 3 reads the name up to a newline.
            int af = 1;
            string ah = this.ReadChunk(0, 0);
            while (true)
            {
                switch (af)
                {
                    case 1:
                        {
                            if ((ab = ah.IndexOf("begin ", StringComparison.Ordinal)) is not -1)
                            {
                                af = 2;
                                // ad counts the characters after the six-character begin marker;
                                // ReadChunk moves them to the front so the mode starts at offset
                                // 0.
                                ad = ah.Length - (ab + 6);
                                ah = this.ReadChunk(ab + 6, ad);
                            }
                            else
                            {
                                // Keeping the last five characters lets a begin marker split
                                // across two reads still match, since the marker is six characters
                                // long. In a full 63-character window with no match, 58 characters
                                // are dropped and up to 58 new bytes are read.
                                int keep = Math.Min(ah.Length, 5);
                                ah = this.ReadChunk(ah.Length - keep, keep);
                                // Nothing was added to the window, so the input ended before any
                                // header was found.
                                if (ah.Length == keep)
                                {
                                    throw new ApiException(1, "Protocol error.");
                                }
                            }
                            break;
                        }
                    case 2:
                        {
                            if ((ab = ah.IndexOf(" ", StringComparison.Ordinal)) is not -1)
                            {
                                // The mode is taken as the text before the first space, with no
                                // check of its content.
                                fileMode = StringUtil2.Substring(ah, 0, ab);
                                af = 3;
                                ad = ah.Length - (ab + 1);
                                // The builder collects any part of the name that does not fit in
                                // one window.
                                aa = new();
                                ah = this.ReadChunk(ab + 1, ad);
                            }
                            else
                            {
                                // Without a space the whole window is kept. Once it holds 63
                                // characters no read is possible, so a mode of 63 or more
                                // characters without a space also ends in the protocol error.
                                ad = ah.Length;
                                ah = this.ReadChunk(0, ad);
                                if (ah.Length == ad)
                                {
                                    throw new ApiException(1, "Protocol error.");
                                }
                            }
                            break;
                        }
                    case 3:
                        {
                            if ((ab = ah.IndexOf("\n", StringComparison.Ordinal)) is not -1)
                            {
                                ad = ah.Length - (ab + 1);
                                // The return value is discarded. The call leaves the bytes after
                                // the newline at the front of LineBuffer, topped up from Source.
                                this.ReadChunk(ab + 1, ad);
                                // IndexOf finds the first CR LF, which ends at ab exactly when the
                                // first LF is preceded by CR. In that case ab steps back so the CR
                                // stays out of the name; in the example the LF at 11 moves ab to
                                // 10.
                                if (ah.IndexOf("\r\n", StringComparison.Ordinal) + 1 == ab)
                                {
                                    ab--;
                                }
                                // Path.GetFileName drops any directory part of the header name, so
                                // only the last segment is kept.
                                ah = Path.GetFileName(aa.GetText() + StringUtil2.Substring(ah, 0, ab));
                                // A fileName ending in the directory separator is treated as a
                                // target folder, and the parsed name is added to it.
                                if (fileName.EndsWith(CharsetHolder.DirectorySeparator, StringComparison.Ordinal))
                                {
                                    fileName += ah;
                                }
                                else
                                {
                                    fileName = ah;
                                }
                                return fileName;
                            }
                            else
                            {
                                // No newline yet: all but the last character go into the builder.
                                // That character stays in the window so that a CR at the end can
                                // still pair with an LF arriving in the next read; a window of
                                // length 1 means no more input.
                                int ax = ah.Length;
                                aa.Append(StringUtil2.Substring(ah, 0, ax - 1));
                                ah = this.ReadChunk(ax - 1, 1);
                                if (ah.Length == 1)
                                {
                                    throw new ApiException(1, "Protocol error.");
                                }
                            }
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Awaiting counterpart of ParseBegin with the same states, window handling and errors,
        /// used by RunModeCoreAsync.
        /// </summary>
        internal async Task<string> ParseAsync()
        {
            TextBuilder aa = null;
            int ab, ad;
            int af = 1;
            string ah = await this.ReadChunkAsync(0, 0);
            while (true)
            {
                switch (af)
                {
                    case 1:
                        {
                            if ((ab = ah.IndexOf("begin ", StringComparison.Ordinal)) is not -1)
                            {
                                af = 2;
                                ad = ah.Length - (ab + 6);
                                ah = await this.ReadChunkAsync(ab + 6, ad);
                            }
                            else
                            {
                                int keep = Math.Min(ah.Length, 5);
                                ah = await this.ReadChunkAsync(ah.Length - keep, keep);
                                if (ah.Length == keep)
                                {
                                    throw new ApiException(1, "Protocol error.");
                                }
                            }
                            break;
                        }
                    case 2:
                        {
                            if ((ab = ah.IndexOf(" ", StringComparison.Ordinal)) is not -1)
                            {
                                fileMode = StringUtil2.Substring(ah, 0, ab);
                                af = 3;
                                ad = ah.Length - (ab + 1);
                                aa = new();
                                ah = await this.ReadChunkAsync(ab + 1, ad);
                            }
                            else
                            {
                                ad = ah.Length;
                                ah = await this.ReadChunkAsync(0, ad);
                                if (ah.Length == ad)
                                {
                                    throw new ApiException(1, "Protocol error.");
                                }
                            }
                            break;
                        }
                    case 3:
                        {
                            if ((ab = ah.IndexOf("\n", StringComparison.Ordinal)) is not -1)
                            {
                                ad = ah.Length - (ab + 1);
                                await this.ReadChunkAsync(ab + 1, ad);
                                if (ah.IndexOf("\r\n", StringComparison.Ordinal) + 1 == ab)
                                {
                                    ab--;
                                }
                                ah = Path.GetFileName(aa.GetText() + StringUtil2.Substring(ah, 0, ab));
                                if (fileName.EndsWith(CharsetHolder.DirectorySeparator, StringComparison.Ordinal))
                                {
                                    fileName += ah;
                                }
                                else
                                {
                                    fileName = ah;
                                }
                                return fileName;
                            }
                            else
                            {
                                int ax = ah.Length;
                                aa.Append(StringUtil2.Substring(ah, 0, ax - 1));
                                ah = await this.ReadChunkAsync(ax - 1, 1);
                                if (ah.Length == 1)
                                {
                                    throw new ApiException(1, "Protocol error.");
                                }
                            }
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Opens the decode target file, with isDone serving as the overwrite permission: when it
        /// is false, an existing file raises error 8. A missing file is created first, then opened
        /// through FileReadStream wrapped in FilterStream. An IOException there becomes error 4 if
        /// the file exists, or error 3 if it does not.
        /// </summary>
        private void OpenOutputFile(string aa)
        {
            FileInfo ab = new(aa);
            if (!this.isDone && ab.Exists)
            {
                throw new ApiException(8, "File \"" + aa + "\" exists and Overwrite is set to false.");
            }
            if (!ab.Exists)
            {
                ab.Create();
            }
            try
            {
                this.OutputStream = new FilterStream(new FileReadStream(aa));
            }
            catch (IOException)
            {
                if (ab.Exists)
                {
                    throw new ApiException(4, "Cannot open file \"" + aa + "\".");
                }
                else
                {
                    throw new ApiException(3, "Cannot create file \"" + aa + "\".");
                }
            }
        }

        /// <summary>
        /// Encode target on disk: PartFileStream receives byteCount and the isDone flag, and
        /// resultCount is later read from its part count.
        /// </summary>
        private void OpenOutputPath(string aa)
        {
            this.OutputStream = new PartFileStream(aa, this.byteCount, this.isDone);
        }

        /// <summary>
        /// Closes only the streams the run created, according to ownsInput and crlfPending, so
        /// preset default streams stay open. IOExceptions on close are swallowed, which keeps a
        /// close error from escaping the finally block in RunModeCore. Both references are nulled
        /// in every case.
        /// </summary>
        private void CloseStreams()
        {
            try
            {
                if (this.ownsInput && this.Source is not null) this.Source.Close();
            }
            catch (IOException) { }
            try
            {
                if (this.crlfPending && this.OutputStream is not null) this.OutputStream.Close();
            }
            catch (IOException) { }
            this.Source = null;
            this.OutputStream = null;
        }

        /// <summary>
        /// Public entry point: 1 decodes and 2 encodes. Any other value passes the busy check,
        /// picks up the preset streams, runs no format routine and closes nothing.
        /// </summary>
        public void RunMode(int aa)
        {
            this.RunModeCore(aa);
        }

        private void RunModeCore(int aa)
        {
            // The busy check throws before the try block, so the finally block does not clear the
            // flag that belongs to the run already in progress.
            if (this.busyState is not 0)
            {
                throw new ApiException(9, "Control is busy.");
            }
            this.busyState = aa;
            // Reports 0 percent before any work starts, then restarts threshold counting at the
            // first step.
            if (this.position is not 0) this.ReportProgress(0);
            this.progressStep = 1;
            try
            {
                // Preset streams take precedence over file names and arrays. Loading them at the
                // start of every run also replaces any stream references left from earlier.
                this.Source = this.defaultInput;
                this.OutputStream = this.defaultOutput;

                // Both ownership flags start false, so CloseStreams never closes a preset stream.
                this.ownsInput = this.crlfPending = false;
                switch (aa)
                {
                    case 1:
                        {
                            // Decode input is the encoded-side file when it is named, otherwise
                            // the buffer array.
                            if (this.Source is null)
                            {
                                if (this.inputFileName.Length > 0)
                                {
                                    this.Source = new DecoderStream(this.inputFileName);
                                }
                                else
                                {
                                    this.Source = new ByteArraySource(this.buffer);
                                }
                                this.ownsInput = true;
                            }

                            // The header is parsed before the output is chosen, because its file
                            // name may become the output file.
                            if (this.FormatCode is 0)
                            {
                                this.fileName = this.ParseBegin();
                            }

                            if (this.OutputStream is null)
                            {
                                if (this.outputFileName.Length > 0)
                                {
                                    this.OpenOutputFile(this.outputFileName);
                                    this.fileOpened = true;
                                }
                                else
                                {
                                    // The parsed name is used only for FormatCode 0 and only when
                                    // it is not empty; every other case writes to memory.
                                    if (this.FormatCode is 0 && this.fileName.Length > 0)
                                    {
                                        this.OpenOutputFile(this.fileName);
                                        this.fileOpened = true;
                                    }
                                    else
                                    {
                                        this.OutputStream = new ByteArrayTarget();
                                    }
                                }
                                this.crlfPending = true;
                            }

                            // Available() is read once here to size progress reporting. A stream
                            // that throws reports error 20 through FireError, and the run
                            // continues with progress disabled.
                            if (this.position is not 0)
                            {
                                try
                                {
                                    this.inputLength = this.Source.Available();
                                }
                                catch (Exception)
                                {
                                    this.FireError(20, "The specified stream does not support Available().");
                                    this.inputLength = 0;
                                }
                            }

                            // Codes 6, 7, 10 and 15 have no decoder, so they fall to the default
                            // error 19 along with any unknown code.
                            switch (this.FormatCode)
                            {
                                case 0:
                                    {
                                        this.ReadUuencoded();
                                        break;
                                    }
                                case 1:
                                    {
                                        this.DecodeBase64();
                                        break;
                                    }
                                case 2:
                                    {
                                        this.DecodeQuotedPrintable();
                                        break;
                                    }
                                case 3:
                                    {
                                        this.DecodePercent();
                                        break;
                                    }
                                case 4:
                                    {
                                        this.WriteIso2022JpBytes();
                                        break;
                                    }
                                case 5:
                                    {
                                        this.DecodeYEncStream();
                                        break;
                                    }
                                case 8:
                                    {
                                        this.DecodeHexSource();
                                        break;
                                    }
                                case 9:
                                    {
                                        this.DecodeHtmlEntities();
                                        break;
                                    }
                                case 11:
                                    {
                                        this.TranscodeFromUtf8();
                                        break;
                                    }
                                case 12:
                                    {
                                        this.Utf7Decode(null);
                                        break;
                                    }
                                case 13:
                                    {
                                        this.DecodeBase32();
                                        break;
                                    }
                                case 14:
                                    {
                                        this.DecodeUrlSafeBase64();
                                        break;
                                    }
                                case 16:
                                    {
                                        this.PunycodeDecodeStream();
                                        break;
                                    }
                                default:
                                    {
                                        throw new ApiException(19, "The current format does not support decoding.");
                                    }
                            }
                            // The part count is taken from a DecoderStream source only; any other
                            // source leaves resultCount unchanged.
                            if (this.Source is DecoderStream)
                            {
                                this.resultCount = ((DecoderStream)this.Source).GetPartCount();
                            }

                            // The in-memory decode result is copied out here, before the finally
                            // block nulls OutputStream.
                            if (this.OutputStream is ByteArrayTarget)
                            {
                                this.outputBytes = ((ByteArrayTarget)this.OutputStream).ToArray();
                            }
                            break;
                        }

                    case 2:
                        {
                            // Encode input comes from the decoded side: outputFileName when that
                            // file exists, otherwise outputBytes. A file that is named but missing
                            // falls back to the array without any error.
                            if (this.Source is null)
                            {
                                if (this.outputFileName.Length > 0)
                                {
                                    if (new FileInfo(this.outputFileName).Exists)
                                    {
                                        try
                                        {
                                            // A FileNotFoundException while opening becomes error
                                            // 4.
                                            this.Source = new BufferedFileStream(new FileUploadStream(this.outputFileName));
                                        }
                                        catch (FileNotFoundException)
                                        {
                                            throw new ApiException(4, "Cannot open file \"" + this.outputFileName + "\".");
                                        }
                                    }
                                    else
                                    {
                                        this.Source = new ByteArraySource(this.outputBytes);
                                    }
                                }
                                else
                                {
                                    this.Source = new ByteArraySource(this.outputBytes);
                                }
                                this.ownsInput = true;
                            }

                            if (this.OutputStream is null)
                            {
                                // Encode output goes to the encoded-side file through
                                // OpenOutputPath when inputFileName is set, otherwise to memory.
                                if (this.inputFileName.Length > 0)
                                {
                                    this.resultCount = 0;
                                    this.OpenOutputPath(this.inputFileName);
                                    this.fileOpened = true;
                                }
                                else
                                {
                                    this.OutputStream = new ByteArrayTarget();
                                }
                                this.crlfPending = true;
                            }

                            if (this.position is not 0)
                            {
                                try
                                {
                                    this.inputLength = this.Source.Available();
                                }
                                catch (Exception)
                                {
                                    this.FireError(20, "The specified stream does not support Available().");
                                    this.inputLength = 0;
                                }
                            }

                            // This switch has no default case, so an unknown code raises no error
                            // and writes nothing.
                            switch (this.FormatCode)
                            {
                                case 0:
                                    {
                                        // The uuencode header needs a name. With file output, an
                                        // empty fileName takes inputFileName; memory or preset
                                        // output with no name raises error 7. fileOpened stays
                                        // false for a preset output stream even if that stream
                                        // writes to a file.
                                        if (this.fileOpened && this.fileName.Length == 0)
                                        {
                                            this.fileName = this.inputFileName;
                                        }
                                        else if (!this.fileOpened && this.fileName.Length == 0)
                                        {
                                            throw new ApiException(7, "No FileName is provided.");
                                        }
                                        this.WriteUuencoded();
                                        break;
                                    }
                                case 1:
                                    {
                                        this.EncodeBase64();
                                        break;
                                    }
                                case 2:
                                    {
                                        this.EncodeQuotedPrintable();
                                        break;
                                    }
                                case 3:
                                    {
                                        this.EncodePercent();
                                        break;
                                    }
                                case 4:
                                    {
                                        this.WriteIso2022JpText();
                                        break;
                                    }
                                // Codes 6, 7 and 15 all use WriteHash and differ only in the
                                // algorithm name passed to it.
                                case 6:
                                    {
                                        this.WriteHash("MD5");
                                        break;
                                    }
                                case 7:
                                    {
                                        this.WriteHash("SHA1");
                                        break;
                                    }
                                case 15:
                                    {
                                        this.WriteHash("SHA-256");
                                        break;
                                    }
                                case 5:
                                    {
                                        this.WriteYEncStream();
                                        break;
                                    }
                                case 8:
                                    {
                                        this.WriteHexEncoded();
                                        break;
                                    }
                                case 9:
                                    {
                                        this.EncodeHtmlEntities();
                                        break;
                                    }
                                case 10:
                                    {
                                        this.WriteHmac();
                                        break;
                                    }
                                case 11:
                                    {
                                        this.TranscodeToUtf8();
                                        break;
                                    }
                                case 12:
                                    {
                                        this.Utf7Encode(null);
                                        break;
                                    }
                                case 13:
                                    {
                                        this.EncodeBase32();
                                        break;
                                    }
                                case 14:
                                    {
                                        this.EncodeUrlSafeBase64();
                                        break;
                                    }
                                case 16:
                                    {
                                        this.PunycodeEncodeStream();
                                        break;
                                    }
                            }

                            // resultCount comes from the stream's part count when a PartFileStream
                            // was used.
                            if (this.OutputStream is PartFileStream)
                            {
                                this.resultCount = ((PartFileStream)this.OutputStream).GetPartCount();
                            }

                            // An in-memory encode result replaces buffer, the encoded-side array.
                            if (this.OutputStream is ByteArrayTarget)
                            {
                                this.buffer = ((ByteArrayTarget)this.OutputStream).ToArray();
                            }
                            break;
                        }
                }
            }
            catch (IOException cg)
            {
                // IOExceptions from any step are rethrown wrapped in ApiException; other
                // exceptions pass through unchanged.
                throw new ApiException(cg);
            }
            finally
            {
                // Runs on success and on failure: closes the streams the run owns and returns to
                // idle, so the next RunMode call is accepted.
                this.CloseStreams();
                this.busyState = 0;
                this.fileOpened = false;
            }
        }
        /// <summary>
        /// Same flow, errors and cleanup as RunModeCore, except that the FormatCode 0 header scan
        /// is awaited. The format routines and progress reporting are still called synchronously.
        /// </summary>
        private async Task RunModeCoreAsync(int aa)
        {
            if (this.busyState is not 0)
            {
                throw new ApiException(9, "Control is busy.");
            }
            this.busyState = aa;
            if (this.position is not 0) this.ReportProgress(0);
            this.progressStep = 1;
            try
            {
                this.Source = this.defaultInput;
                this.OutputStream = this.defaultOutput;

                this.ownsInput = this.crlfPending = false;
                switch (aa)
                {
                    case 1:
                        {
                            if (this.Source is null)
                            {
                                if (this.inputFileName.Length > 0)
                                {
                                    this.Source = new DecoderStream(this.inputFileName);
                                }
                                else
                                {
                                    this.Source = new ByteArraySource(this.buffer);
                                }
                                this.ownsInput = true;
                            }

                            if (this.FormatCode is 0)
                            {
                                // Only the header scan is awaited; everything after it runs
                                // synchronously on the continuation.
                                this.fileName = await this.ParseAsync();
                            }

                            if (this.OutputStream is null)
                            {
                                if (this.outputFileName.Length > 0)
                                {
                                    this.OpenOutputFile(this.outputFileName);
                                    this.fileOpened = true;
                                }
                                else
                                {
                                    if (this.FormatCode is 0 && this.fileName.Length > 0)
                                    {
                                        this.OpenOutputFile(this.fileName);
                                        this.fileOpened = true;
                                    }
                                    else
                                    {
                                        this.OutputStream = new ByteArrayTarget();
                                    }
                                }
                                this.crlfPending = true;
                            }

                            if (this.position is not 0)
                            {
                                try
                                {
                                    this.inputLength = this.Source.Available();
                                }
                                catch (Exception)
                                {
                                    this.FireError(20, "The specified stream does not support Available().");
                                    this.inputLength = 0;
                                }
                            }

                            switch (this.FormatCode)
                            {
                                case 0:
                                    {
                                        this.ReadUuencoded();
                                        break;
                                    }
                                case 1:
                                    {
                                        this.DecodeBase64();
                                        break;
                                    }
                                case 2:
                                    {
                                        this.DecodeQuotedPrintable();
                                        break;
                                    }
                                case 3:
                                    {
                                        this.DecodePercent();
                                        break;
                                    }
                                case 4:
                                    {
                                        this.WriteIso2022JpBytes();
                                        break;
                                    }
                                case 5:
                                    {
                                        this.DecodeYEncStream();
                                        break;
                                    }
                                case 8:
                                    {
                                        this.DecodeHexSource();
                                        break;
                                    }
                                case 9:
                                    {
                                        this.DecodeHtmlEntities();
                                        break;
                                    }
                                case 11:
                                    {
                                        this.TranscodeFromUtf8();
                                        break;
                                    }
                                case 12:
                                    {
                                        this.Utf7Decode(null);
                                        break;
                                    }
                                case 13:
                                    {
                                        this.DecodeBase32();
                                        break;
                                    }
                                case 14:
                                    {
                                        this.DecodeUrlSafeBase64();
                                        break;
                                    }
                                case 16:
                                    {
                                        this.PunycodeDecodeStream();
                                        break;
                                    }
                                default:
                                    {
                                        throw new ApiException(19, "The current format does not support decoding.");
                                    }
                            }
                            if (this.Source is DecoderStream)
                            {
                                this.resultCount = ((DecoderStream)this.Source).GetPartCount();
                            }

                            if (this.OutputStream is ByteArrayTarget)
                            {
                                this.outputBytes = ((ByteArrayTarget)this.OutputStream).ToArray();
                            }
                            break;
                        }

                    case 2:
                        {
                            if (this.Source is null)
                            {
                                if (this.outputFileName.Length > 0)
                                {
                                    if (new FileInfo(this.outputFileName).Exists)
                                    {
                                        try
                                        {
                                            this.Source = new BufferedFileStream(new FileUploadStream(this.outputFileName));
                                        }
                                        catch (FileNotFoundException)
                                        {
                                            throw new ApiException(4, "Cannot open file \"" + this.outputFileName + "\".");
                                        }
                                    }
                                    else
                                    {
                                        this.Source = new ByteArraySource(this.outputBytes);
                                    }
                                }
                                else
                                {
                                    this.Source = new ByteArraySource(this.outputBytes);
                                }
                                this.ownsInput = true;
                            }

                            if (this.OutputStream is null)
                            {
                                if (this.inputFileName.Length > 0)
                                {
                                    this.resultCount = 0;
                                    this.OpenOutputPath(this.inputFileName);
                                    this.fileOpened = true;
                                }
                                else
                                {
                                    this.OutputStream = new ByteArrayTarget();
                                }
                                this.crlfPending = true;
                            }

                            if (this.position is not 0)
                            {
                                try
                                {
                                    this.inputLength = this.Source.Available();
                                }
                                catch (Exception)
                                {
                                    this.FireError(20, "The specified stream does not support Available().");
                                    this.inputLength = 0;
                                }
                            }

                            switch (this.FormatCode)
                            {
                                case 0:
                                    {
                                        // Applies the same header-name rule as the synchronous
                                        // encode path.
                                        if (this.fileOpened && this.fileName.Length is 0)
                                        {
                                            this.fileName = this.inputFileName;
                                        }
                                        else if (!this.fileOpened && this.fileName.Length is 0)
                                        {
                                            throw new ApiException(7, "No FileName is provided.");
                                        }
                                        this.WriteUuencoded();
                                        break;
                                    }
                                case 1:
                                    {
                                        this.EncodeBase64();
                                        break;
                                    }
                                case 2:
                                    {
                                        this.EncodeQuotedPrintable();
                                        break;
                                    }
                                case 3:
                                    {
                                        this.EncodePercent();
                                        break;
                                    }
                                case 4:
                                    {
                                        this.WriteIso2022JpText();
                                        break;
                                    }
                                case 6:
                                    {
                                        this.WriteHash("MD5");
                                        break;
                                    }
                                case 7:
                                    {
                                        this.WriteHash("SHA1");
                                        break;
                                    }
                                case 15:
                                    {
                                        this.WriteHash("SHA-256");
                                        break;
                                    }
                                case 5:
                                    {
                                        this.WriteYEncStream();
                                        break;
                                    }
                                case 8:
                                    {
                                        this.WriteHexEncoded();
                                        break;
                                    }
                                case 9:
                                    {
                                        this.EncodeHtmlEntities();
                                        break;
                                    }
                                case 10:
                                    {
                                        this.WriteHmac();
                                        break;
                                    }
                                case 11:
                                    {
                                        this.TranscodeToUtf8();
                                        break;
                                    }
                                case 12:
                                    {
                                        this.Utf7Encode(null);
                                        break;
                                    }
                                case 13:
                                    {
                                        this.EncodeBase32();
                                        break;
                                    }
                                case 14:
                                    {
                                        this.EncodeUrlSafeBase64();
                                        break;
                                    }
                                case 16:
                                    {
                                        this.PunycodeEncodeStream();
                                        break;
                                    }
                            }

                            if (this.OutputStream is PartFileStream)
                            {
                                this.resultCount = ((PartFileStream)this.OutputStream).GetPartCount();
                            }

                            if (this.OutputStream is ByteArrayTarget)
                            {
                                this.buffer = ((ByteArrayTarget)this.OutputStream).ToArray();
                            }
                            break;
                        }
                }
            }
            catch (IOException cg)
            {
                throw new ApiException(cg);
            }
            finally
            {
                // The same cleanup as the synchronous path, so an awaited run that fails still
                // frees the busy flag.
                this.CloseStreams();
                this.busyState = 0;
                this.fileOpened = false;
            }
        }

        /// <summary>
        /// Turns the consumed input into a percentage and reports every multiple of position
        /// reached since the last call. For inputLength 200 and an Available() of 150, the
        /// percentage is 50 times 100 divided by 200, which is 25. With position 1 and progressStep
        /// 1, it reports 1 through 25 and leaves progressStep at 26.
        /// </summary>
        private void ReportProgress()
        {
            // Returns early when reporting is off, position is 0 or the length is unknown; this
            // also keeps the division below from dividing by zero.
            if (!(this.reportProgress && this.position != 0) || this.inputLength == 0)
            {
                return;
            }
            try
            {
                // Consumed bytes are inputLength minus what Available() still reports, so this
                // relies on the same stream that supplied inputLength.
                int ab = ((this.inputLength - this.Source.Available()) * 100 / this.inputLength);
                // One call can report several thresholds when a large read moves the percentage
                // past more than one step.
                while (!(ab < this.position * this.progressStep))
                {
                    this.ReportProgress(this.position * this.progressStep);
                    this.progressStep++;
                }
            }
            catch (IOException)
            {
                // An IOException from Available() here becomes error 5.
                throw new ApiException(5, "Cannot read from input stream.");
            }
        }
    }
}
