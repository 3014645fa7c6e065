/*
 * Converts data between raw bytes and a range of text encodings (uuencode, base64 and its URL-safe
 * form, base32, quoted-printable, URL escaping, ISO-2022-JP, yEnc, hex, XML entities, UTF-8, UTF-7
 * and Punycode) and computes MD5, SHA and HMAC digests. A caller sets codecMode and a source and
 * target, then calls Start2 or Run. Execute claims the instance, opens input and output from saved
 * streams, file names or in-memory arrays, dispatches on codecMode to one encoder or decoder, then
 * closes the streams it opened. The codec methods it dispatches to read the shared input field,
 * write the shared output field and call UpdateProgress, which raises percentage events through an
 * optional ProgressSink. The uuencode decoder depends on ReadUuHeader running first and leaving
 * the first body bytes in readBuffer. The uuencode and quoted-printable writers share writeBuffer,
 * writeIndex and the two lineBuffers.
 */
namespace CloudStorage
{
    using System;

    /// <summary>
    /// One instance holds the options and per-run state and runs one operation at a time. The
    /// instance codec methods work on the input, output and buffer fields that Execute sets up,
    /// while the static hex and Punycode helpers work only on their arguments.
    /// </summary>
    sealed class TextCodec : ITimeoutSettings
    {
        /// <summary>
        /// Key bytes for ComputeHmac. SetHmacKey fills it either from the text bytes or, for a
        /// value starting with 0x, from the hex digits after that prefix.
        /// </summary>
        byte[] hmacKey = StringUtil.EmptyBytes;
        /// <summary>
        /// ComputeHmac splits this at dashes. The first part names the hash, and an optional later
        /// part gives a truncation length in bits.
        /// </summary>
        string hmacAlgorithm = "SHA1";
        /// <summary>
        /// Nonzero while Execute runs an operation (1 decode, 2 encode). Execute checks and sets it
        /// under StartLock and clears it in its finally block, so a second start during a run fails
        /// with error 9.
        /// </summary>
        int activeOperation = 0;
        /// <summary>
        /// Stream the running codec reads from. Execute sets it before dispatch and CloseStreams
        /// sets it back to null, so codec methods read it only after Execute has set it.
        /// </summary>
        internal Stream2 input = null;
        /// <summary>
        /// Stream the running codec writes to. It is set and cleared together with input.
        /// </summary>
        internal Stream2 output = null;
        /// <summary>
        /// Percentage step between progress events. Zero suppresses the start event and the
        /// Available() sampling in Execute, and makes UpdateProgress return at once.
        /// </summary>
        int progressStep = 1;
        /// <summary>
        /// Multiplier of progressStep for the next event due. Execute sets it to 1 and
        /// UpdateProgress raises it after each event it fires.
        /// </summary>
        int progressCount = 1;
        /// <summary>
        /// Input size sampled from input.Available() when the operation starts. UpdateProgress
        /// measures the bytes consumed against it and does nothing while it is zero.
        /// </summary>
        int inputAvailable = 0;
        /// <summary>
        /// Set through SetReportProgress or the HandleProgress setting. False makes UpdateProgress
        /// return at once, but the zero-percent event at the start of Execute still fires when
        /// progressStep is nonzero.
        /// </summary>
        bool reportProgress = true;
        /// <summary>
        /// Checked by OpenOutputFile and passed to FileSink. When false, OpenOutputFile stops with
        /// error 8 if FileMaskMatcher.q() is true for the target path.
        /// </summary>
        bool allowOverwrite = false;
        /// <summary>
        /// Format selector for Execute: 0 uuencode, 1 base64, 2 quoted-printable, 3 URL, 4
        /// ISO-2022-JP, 5 yEnc, 6 MD5, 7 SHA1, 8 hex, 9 XML, 10 HMAC, 11 UTF-8, 12 UTF-7, 13
        /// base32, 14 URL-safe base64, 15 SHA-256, 16 Punycode. Modes 6, 7, 10 and 15 exist only
        /// for encoding.
        /// </summary>
        protected internal int codecMode = 0;
        /// <summary>
        /// Name written into the uuencode and yEnc headers. ReadUuHeader and DecodeYenc overwrite
        /// it from the data they read. A value ending in the directory separator makes ReadUuHeader
        /// append the decoded name to it instead of replacing it.
        /// </summary>
        string fileName = "";
        /// <summary>
        /// Mode text placed after begin in the uuencode header. ReadUuHeader replaces it with the
        /// mode read from the data.
        /// </summary>
        string fileMode = "755";
        /// <summary>
        /// Decode input when no saved stream or sourceFileName is set, and encode result when the
        /// output is a ByteCollector.
        /// </summary>
        byte[] outputBytes = StringUtil.EmptyBytes;
        /// <summary>
        /// Encode input when no saved stream or existing targetFileName is set, and decode result
        /// when the output is a ByteCollector.
        /// </summary>
        byte[] encodedBytes = StringUtil.EmptyBytes;
        /// <summary>
        /// File read through HeaderReader when decoding, and file written through FileSink when
        /// encoding.
        /// </summary>
        string sourceFileName = "";
        /// <summary>
        /// File written through OpenOutputFile when decoding. When encoding, it is read if
        /// FileMaskMatcher.q() is true for it.
        /// </summary>
        string targetFileName = "";
        /// <summary>
        /// Copied into input and output at the start of each Execute. When non-null they take
        /// priority over file names and byte arrays, and CloseStreams leaves them open because the
        /// owns flags stay false.
        /// </summary>
        Stream2 savedInput = null;
        Stream2 savedOutput = null;
        /// <summary>
        /// True only when Execute created the stream itself, so CloseStreams closes what the run
        /// opened and leaves caller streams open.
        /// </summary>
        bool ownsInput = false;
        bool ownsOutput = false;
        /// <summary>
        /// Set when an output file is opened by name. The uuencode encoder uses it to take the
        /// header name from sourceFileName, and Execute clears it when the run ends.
        /// </summary>
        bool usesNamedFile = false;
        /// <summary>
        /// Base64 characters per line before EncodeBase64Stream adds CRLF. The column grows in
        /// steps of 4, so only a multiple of 4 is ever reached; the default 76 gives a break after
        /// 19 groups.
        /// </summary>
        int lineLength = 76;
        bool unusedFlag = false;
        /// <summary>
        /// Size limit handed to FileSink when encoding to sourceFileName, set through
        /// SetMaxFileSize or the MaxFileSize setting.
        /// </summary>
        long fileSizeLimit = 0;
        /// <summary>
        /// Which of the two lineBuffers is current; FlushQuotedPrintableLine flips it between 0 and
        /// 1.
        /// </summary>
        internal int lineBufferIndex = 0;
        /// <summary>
        /// Read position inside readBuffer, shared by the uuencode encoder and decoder. In DecodeUu
        /// it also counts the bytes at the end of the 63-byte window that must be refilled.
        /// </summary>
        internal int blockPosition = -1;
        /// <summary>
        /// Fill level of writeBuffer for the uuencode and quoted-printable writers.
        /// </summary>
        internal int writeIndex = -1;
        /// <summary>
        /// Two 100-byte line buffers. Quoted-printable output alternates between them, so the tail
        /// of an overlong line can move into the other one while the first is written.
        /// </summary>
        internal byte[][] lineBuffers = null;
        /// <summary>
        /// 63-byte window, enough for one full uuencoded line: a length byte, 60 data characters
        /// and CRLF. ReadUuHeader leaves the first body bytes here, and DecodeUu starts from them.
        /// </summary>
        internal byte[] readBuffer = null;
        /// <summary>
        /// Current line buffer, always one of lineBuffers after Reset. Uuencode lines use at most
        /// 63 of its 100 bytes.
        /// </summary>
        internal byte[] writeBuffer = null;
        /// <summary>
        /// Bytes per yEnc part. Zero, or any size not smaller than the input, gives a single-part
        /// encoding.
        /// </summary>
        long partSize = 0;
        /// <summary>
        /// Encoded characters per yEnc data line, also written as line= in the begin line.
        /// </summary>
        int yencLineLength = 128;
        /// <summary>
        /// yEnc CRC handling. 0 means no total CRC; 1 checks the total crc32 only if the trailer
        /// has one; any other value requires a matching crc32 in the trailer. EncodeYenc writes a
        /// total CRC for any value above 0.
        /// </summary>
        int crcMode = 2;
        /// <summary>
        /// Byte count from HeaderReader.BytesRead() after decoding from a file, or from
        /// FileSink.BytesWritten() after encoding to one.
        /// </summary>
        int decodedSize = 0;
        /// <summary>
        /// Switches both UTF-7 directions to the variant with &amp; as the run start and comma in
        /// place of slash in the base64 alphabet. In this variant all printable ASCII is written
        /// directly.
        /// </summary>
        bool useModifiedUtf7 = false;
        /// <summary>
        /// Selects the base32 alphabet 0-9 A-V instead of A-Z 2-7, for both encoding and decoding.
        /// </summary>
        bool extendedHexBase32 = false;
        /// <summary>
        /// When true, base64 decoding fails with error 26 on any character outside the alphabet
        /// other than CR, LF, space and tab. When false, such characters are skipped.
        /// </summary>
        bool requireBase64Chars = true;
        /// <summary>
        /// When true, MD5 and SHA digests are written as hex text. HMAC output is raw bytes either
        /// way.
        /// </summary>
        bool encodeHash = true;
        /// <summary>
        /// Extra characters EncodeUrl leaves unescaped in addition to allowedUrlChars. Reset sets
        /// it to *.
        /// </summary>
        string unreservedChars = "";
        /// <summary>
        /// Receiver for progress percentages. It is null when the constructor's progressTarget is
        /// not a ProgressSink, and then no events are delivered.
        /// </summary>
        ProgressSink progressSink = null;
        bool base64LineBreak = true;
        /// <summary>
        /// Per-character flags for EncodeUrl, indexed by character code minus 32, so the 96 entries
        /// cover codes 32 to 127. A true entry lets that byte through unescaped.
        /// </summary>
        internal bool[] allowedUrlChars = new bool[]
        {
            false, false, false, false, false, false, false, false, false, false,
            false, false, false, true, true, false, true, true, true, true,
            true, true, true, true, true, true, false, false, false, false,
            false, false, false, true, true, true, true, true, true, true,
            true, true, true, true, true, true, true, true, true, true,
            true, true, true, true, true, true, true, true, true, false,
            false, false, false, true, false, true, true, true, true, true,
            true, true, true, true, true, true, true, true, true, true,
            true, true, true, true, true, true, true, true, true, true,
            true, false, false, false, true, false
        };
        /// <summary>
        /// Chooses upper-case digits for URL escapes, hex output, digest text and yEnc CRC values.
        /// Quoted-printable escapes use upperHexTable regardless.
        /// </summary>
        bool upperCaseHex = false;

        /// <summary>
        /// Keeps progressTarget only when it is a ProgressSink, then runs Reset to set the
        /// defaults, allocate buffers and fill the static tables.
        /// </summary>
        public TextCodec(object progressTarget, object owner) : base(owner)
        {
            if (progressTarget is ProgressSink)
            {
                progressSink = (ProgressSink)progressTarget;
            }

            Reset();
        }

        /// <summary>
        /// Restores the run state and options, allocates fresh line and read buffers, refills the
        /// shared static tables and sets the unreserved URL characters to *. encodeHash,
        /// base64LineBreak, upperCaseHex, allowedUrlChars and progressSink keep their current
        /// values.
        /// </summary>
        public void Reset()
        {
            hmacKey = StringUtil.EmptyBytes;
            hmacAlgorithm = "SHA1";
            activeOperation = 0;
            input = null;
            output = null;
            progressStep = 1;
            progressCount = 1;
            inputAvailable = 0;
            reportProgress = true;
            allowOverwrite = false;
            codecMode = 0;
            fileName = "";
            fileMode = "755";
            outputBytes = StringUtil.EmptyBytes;
            encodedBytes = StringUtil.EmptyBytes;
            sourceFileName = "";
            targetFileName = "";
            savedInput = null;
            savedOutput = null;
            ownsInput = false;
            ownsOutput = false;
            usesNamedFile = false;
            lineLength = 76;
            unusedFlag = false;
            fileSizeLimit = 0;
            lineBufferIndex = 0;
            blockPosition = -1;            
            writeIndex = -1;
            lineBuffers = null;
            readBuffer = null;
            writeBuffer = null;            
            partSize = 0;
            yencLineLength = 128;
            crcMode = 2;
            decodedSize = 0;
            useModifiedUtf7 = false;
            extendedHexBase32 = false;
            requireBase64Chars = true;
            unreservedChars = "";
            // writeBuffer is taken from lineBuffers only after they exist, because
            // FlushQuotedPrintableLine later swaps it between the two by index.
            lineBuffers = new byte[2][] { new byte[100], new byte[100] };
            readBuffer = new byte[63];
            writeBuffer = lineBuffers[lineBufferIndex];
            // The tables are static, so each instance's Reset rewrites the same shared arrays with
            // the same values.
            InitTables();
            SetUnreservedChars("*");
        }

        public void ResetState()
        {
            Reset();
        }
        

        /// <summary>
        /// Handles named settings. A get returns the value as text, with booleans as True or False;
        /// a set applies the value and returns an empty string. Names not matched here go to
        /// base.VX.
        /// </summary>
        protected internal override string VX(ConfigLine setting)
        {
            if (setting.Is("MaxFileSize"))
            {
                if (setting.IsGet())
                {
                    return GetMaxFileSize().ToString() ?? "";
                }
                else
                {
                    // The limit applies to the FileSink opened by the next encode to
                    // sourceFileName.
                    SetMaxFileSize(setting.LongValue());
                }
            }
            else if (setting.Is("HMACKey"))
            {
                if (setting.IsGet())
                {
                    return GetHmacKey();
                }
                else
                {
                    SetHmacKey(setting.GetValue());
                }
            }
            else if (setting.Is("HMACAlgorithm"))
            {
                if (setting.IsGet())
                {
                    return GetHmacAlgorithm();
                }
                else
                {
                    SetHmacAlgorithm(setting.GetValue());
                }
            }
            else if (setting.Is("Base64LineLength"))
            {
                if (setting.IsGet())
                {
                    return GetLineLength().ToString() ?? "";
                }
                else
                {
                    SetLineLength(setting.IntValue());
                }
            }
            else if (setting.Is("Base64LineBreak"))
            {
                if (setting.IsGet())
                {
                    return GetBase64LineBreak().ToString() ?? "";
                }
                else
                {
                    SetBase64LineBreak(setting.BoolValue());
                }
            }
            else if (setting.Is("UseModifiedUTF7"))
            {
                if (setting.IsGet())
                {
                    return GetUseModifiedUtf7().ToString() ?? "";
                }
                else
                {
                    SetUseModifiedUtf7(setting.BoolValue());
                }
            }
            else if (setting.Is("UseExtendedHexBase32"))
            {
                if (setting.IsGet())
                {
                    return GetExtendedHexBase32().ToString() ?? "";
                }
                else
                {
                    SetExtendedHexBase32(setting.BoolValue());
                }
            }
            else if (setting.Is("RequireBase64Chars"))
            {
                if (setting.IsGet())
                {
                    return GetRequireBase64Chars().ToString() ?? "";
                }
                else
                {
                    SetRequireBase64Chars(setting.BoolValue());
                }
            }
            else if (setting.Is("HandleProgress"))
            {
                if (setting.IsGet())
                {
                    // HandleProgress reads and writes reportProgress directly, the same field
                    // SetReportProgress changes.
                    return reportProgress.ToString() ?? "";
                }
                else
                {
                    reportProgress = setting.BoolValue();
                }
            }
            else if (setting.Is("URLUnreservedChars"))
            {
                if (setting.IsGet())
                {
                    return GetUnreservedChars();
                }
                else
                {
                    SetUnreservedChars(setting.GetValue());
                }
            }
            else if (setting.Is("EncodeHash"))
            {
                if (setting.IsGet())
                {
                    return encodeHash.ToString() ?? "";
                }
                else
                {
                    encodeHash = setting.BoolValue();
                }
            }
            else
            {
                return base.VX(setting);
            }

            return "";
        }

        /// <summary>
        /// Runs a decode, the same as Start2(1).
        /// </summary>
        public void Run()
        {
            Start2(1);
        }

        public void SetReportProgress(bool value)
        {
            reportProgress = value;
        }

        /// <summary>
        /// Sets the bytes an encode reads when no saved stream or existing target file is chosen.
        /// </summary>
        public void SetEncodedBytes(byte[] data)
        {
            data = ByteArrayHelper.CopyAll(data);
            SetEncodedBytes(data, 0, data.Length);
        }

        public void SetEncodedBytes(byte[] data, int offset, int count)
        {
            encodedBytes = ByteArrayHelper.Copy(data, offset, count);
        }

        public byte[] GetEncodedBytes()
        {
            return encodedBytes;
        }

        /// <summary>
        /// Sets the bytes a decode reads when no saved stream or source file name is set.
        /// </summary>
        public void SetOutputBytes(byte[] data)
        {
            data = ByteArrayHelper.CopyAll(data);
            SetOutputBytes(data, 0, data.Length);
        }

        public void SetOutputBytes(byte[] data, int offset, int count)
        {
            outputBytes = ByteArrayHelper.Copy(data, offset, count);
        }

        public byte[] GetOutputBytes()
        {
            return outputBytes;
        }

        public void SetCodecMode(int mode)
        {
            codecMode = mode;
        }

        public int GetLineLength()
        {
            return lineLength;
        }

        public void SetLineLength(int length)
        {
            lineLength = length;
        }
        
        public long GetMaxFileSize()
        {
            return fileSizeLimit;
        }

        public void SetMaxFileSize(long size)
        {
            fileSizeLimit = size;
        }

        /// <summary>
        /// Returns the stored key bytes as text. A key set as 0x-prefixed hex therefore comes back
        /// in its decoded byte form, not as the hex it was given.
        /// </summary>
        public string GetHmacKey()
        {
            return ByteArrayHelper.GetString(hmacKey);
        }

        /// <summary>
        /// A key longer than two characters starting with 0x or 0X is read as hex after the prefix;
        /// for example, 0x0a1b gives the bytes 0x0A and 0x1B. An odd number of digits makes FromHex
        /// throw, and exactly 0x is kept as text bytes.
        /// </summary>
        public void SetHmacKey(string key)
        {
            if (key == null || key.Length == 0)
            {
                hmacKey = StringUtil.EmptyBytes;
            }
            else
            {
                hmacKey = ByteArrayHelper.GetBytes(key);
                if (hmacKey.Length > 2 && hmacKey[0] == '0' && (hmacKey[1] == 'x' || hmacKey[1] == 'X'))
                {
                    hmacKey = FromHex(hmacKey, 2, hmacKey.Length - 2);
                }
            }
        }

        public string GetHmacAlgorithm()
        {
            return hmacAlgorithm;
        }

        public void SetHmacAlgorithm(string algorithm)
        {
            hmacAlgorithm = algorithm;
        }
        
        public bool GetUseModifiedUtf7()
        {
            return useModifiedUtf7;
        }

        public void SetUseModifiedUtf7(bool value)
        {
            useModifiedUtf7 = value;
        }
        
        public bool GetExtendedHexBase32()
        {
            return extendedHexBase32;
        }

        public void SetExtendedHexBase32(bool value)
        {
            extendedHexBase32 = value;
        }

        public bool GetRequireBase64Chars()
        {
            return requireBase64Chars;
        }

        public void SetRequireBase64Chars(bool value)
        {
            requireBase64Chars = value;
        }

        public void SetEncodeHash(bool value)
        {
            encodeHash = value;
        }

        /// <summary>
        /// Moves the header-parsing window. ArrayUtil.C is called with the length bytes from start
        /// and the front of readBuffer, then reads fill the 63-byte buffer from index length. The
        /// returned text covers length plus the bytes read, so a result exactly length long means
        /// the input ended.
        /// </summary>
        string ReadHeaderChunk(int start, int length)
        {
            ArrayUtil.C(readBuffer, start, readBuffer, 0, length);
            // A short read is followed by more reads until the window is full or the input ends.
            int read = 0, count;
            while (length + read < 63 && (count = input.Read(readBuffer, length + read, 63 - length - read)) > 0)
            {
                read += count;
            }
            return ByteArrayHelper.RawText(readBuffer, 0, read + length);
        }

        /// <summary>
        /// Scans the input for a uuencode header in three states: 1 looks for begin and a space, 2
        /// reads the mode up to the next space, and 3 reads the name up to the line end. It returns
        /// the file name and leaves readBuffer holding the bytes after the header line, which
        /// DecodeUu needs. Reaching the end of input in any state gives protocol error 1.
        /// </summary>
        internal string ReadUuHeader()
        {
            CharBuffer name = null;
            int pos, rest;
            int state = 1;

            string text = ReadHeaderChunk(0, 0);            
            while (true)
            {
                switch (state)
                {
                    case 1:
                        if ((pos = text.IndexOf("begin ", StringComparison.Ordinal)) != -1)
                        {
                            state = 2;
                            rest = text.Length - (pos + 6);
                            text = ReadHeaderChunk(pos + 6, rest);
                        }
                        else
                        {
                            // Keeping the last five characters means a begin marker split across
                            // two windows is still found, because at most five of its six
                            // characters can sit at the end of the old window.
                            int keep = Math.Min(text.Length, 5);
                            text = ReadHeaderChunk(text.Length - keep, keep);
                            // No new bytes arrived, so the input ended without a begin line.
                            if (text.Length == keep)
                            {
                                throw new ServiceException(1, "Protocol error.");
                            }
                        }
                        break;

                    case 2:
                        if ((pos = text.IndexOf(" ", StringComparison.Ordinal)) != -1)
                        {
                            // The text before the first space becomes the mode; for example, begin
                            // 644 file.txt gives 644.
                            fileMode = ByteArrayHelper.Substring(text, 0, pos);
                            state = 3;
                            rest = text.Length - (pos + 1);
                            name = new CharBuffer();
                            text = ReadHeaderChunk(pos + 1, rest);
                        }
                        else
                        {
                            // Without a space, all text is kept and more is read. A mode that
                            // fills the whole 63-byte window leaves no room to read, so it ends in
                            // protocol error 1.
                            rest = text.Length;
                            text = ReadHeaderChunk(0, rest);
                            if (text.Length == rest)
                            {
                                throw new ServiceException(1, "Protocol error.");
                            }
                        }
                        break;

                    case 3:
                        if ((pos = text.IndexOf("\n", StringComparison.Ordinal)) != -1)
                        {
                            rest = text.Length - (pos + 1);
                            // The return value is not needed. The call moves the body bytes after
                            // the newline to the front of readBuffer and refills it for DecodeUu.
                            ReadHeaderChunk(pos + 1, rest);
                            // When the first CRLF ends exactly at this newline, the CR is dropped
                            // from the name.
                            if (text.IndexOf("\r\n", StringComparison.Ordinal) + 1 == pos)
                            {
                                pos -= 1;
                            }
                            text = HeaderFileName(name.GetText() + ByteArrayHelper.Substring(text, 0, pos));
                            // A fileName preset to a directory path ending in the separator gets
                            // the decoded name appended; otherwise the decoded name replaces it.
                            if (fileName.EndsWith(StringUtil.DirectorySeparator, StringComparison.Ordinal))
                            {
                                fileName += text;
                            }
                            else
                            {
                                fileName = text;
                            }
                            return fileName;
                        }

                        // No line end yet, so all but the last character join the name. The last
                        // one is kept so that a CR split from its LF is still in the text when the
                        // next window is searched.
                        int length = text.Length;
                        name.Append(ByteArrayHelper.Substring(text, 0, length - 1));
                        text = ReadHeaderChunk(length - 1, 1);
                        if (text.Length == 1)
                        {
                            throw new ServiceException(1, "Protocol error.");
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Reduces a header name to its last path part by cutting at the final slash, backslash or
        /// colon; for example, dir/sub/file.txt gives file.txt. A result of . or .. becomes an
        /// empty name, which makes Execute collect the output in memory when no targetFileName is
        /// set.
        /// </summary>
        private static string HeaderFileName(string name)
        {
            int cut = name.LastIndexOfAny(new char[] { '/', '\\', ':' });
            string baseName = cut == -1 ? name : name.Substring(cut + 1);
            return (baseName == "." || baseName == "..") ? "" : baseName;
        }

        /// <summary>
        /// Opens the decode target through FileMaskMatcher. With allowOverwrite false, q() being
        /// true stops the run with error 8; when q() is false, p() is called before the file is
        /// opened. An IOException while opening becomes error 4 or 3, chosen by q() at that moment.
        /// </summary>
        void OpenOutputFile(string path)
        {
            FileMaskMatcher file = new FileMaskMatcher(path);
            if (!allowOverwrite && file.q())
            {
                throw new ServiceException(8, "File \"" + path + "\" exists and Overwrite is set to false.");
            }
            if (!file.q())
            {
                file.p();
            }
            try
            {
                output = new BufferedOutput(new FileOutput(path));
            }
            catch (System.IO.IOException)
            {
                if (file.q())
                {
                    throw new ServiceException(4, "Cannot open file \"" + path + "\".");
                }
                else
                {
                    throw new ServiceException(3, "Cannot create file \"" + path + "\".");
                }
            }
        }

        /// <summary>
        /// Encode output to a named file goes through FileSink, which receives the size limit and
        /// the overwrite flag.
        /// </summary>
        void OpenFileSink(string path)
        {
            output = new FileSink(path, fileSizeLimit, allowOverwrite);
        }

        /// <summary>
        /// Closes only the streams Execute opened itself and ignores IOException from Close. It
        /// then clears both fields, so the next run starts again from savedInput and savedOutput.
        /// </summary>
        void CloseStreams()
        {
            try
            {
                if (ownsInput && input != null)
                {
                    input.Close();
                }
            }
            catch (System.IO.IOException) { }
            
            try
            {
                if (ownsOutput && output != null)
                {
                    output.Close();
                }
            }
            catch (System.IO.IOException) { }
            input = null;
            output = null;
        }

        /// <summary>
        /// Runs operation 1 (decode) or 2 (encode). Any other value passes the busy check but runs
        /// neither branch.
        /// </summary>
        public void Start2(int operation)
        {
            Execute(operation);
        }

        /// <summary>
        /// Runs one operation. It claims the instance under StartLock, chooses input and output,
        /// samples the input size for progress, dispatches on codecMode and stores results from
        /// HeaderReader, FileSink or ByteCollector. Its finally block closes owned streams and
        /// frees the instance. IOException from any step becomes a ServiceException; other
        /// exceptions pass through unchanged.
        /// </summary>
        void Execute(int operation)
        {
            // Only the check and claim of activeOperation are locked. The work itself runs outside
            // the lock, and the nonzero value keeps other callers out meanwhile.
            lock (StartLock)
            {
                if (activeOperation != 0)
                {
                    throw new ServiceException(9, "Control is busy.");
                }
                activeOperation = operation;
            }

            // The zero-percent event fires before any stream is opened, even when reportProgress
            // is false.
            if (progressStep != 0) FireProgress(0);
            progressCount = 1;
            
            try
            {
                // Saved streams win over file names and byte arrays. Because the owns flags are
                // then false, CloseStreams leaves these streams open.
                input = savedInput;
                output = savedOutput;

                ownsInput = ownsOutput = false;

                switch (operation)
                {
                    case 1:	// Decode
                        // Decode source order is the saved stream, then sourceFileName through
                        // HeaderReader, then the outputBytes array.
                        if (input == null)
                        {
                            if (sourceFileName.Length > 0)
                            {
                                input = new HeaderReader(sourceFileName);
                            }
                            else
                            {
                                input = new ByteSource(outputBytes);
                            }
                            ownsInput = true;
                        }
                        // Uuencoded input has its header read before the output is chosen, so the
                        // decoded name can select the output file.
                        if (codecMode == 0)
                        {
                            fileName = ReadUuHeader();
                        }
                        // Decode target order is the saved stream, then targetFileName, then the
                        // name from the uuencode header, then an in-memory ByteCollector.
                        if (output == null)
                        {
                            if (targetFileName.Length > 0)
                            {
                                OpenOutputFile(targetFileName);
                                usesNamedFile = true;
                            }
                            else if (codecMode == 0 && fileName.Length > 0)
                            {
                                // use the file name from the input stream if
                                // it exists and the output file name is
                                // not set (the name from the UUEncoded
                                // content is used in this case)
                                OpenOutputFile(fileName);
                                usesNamedFile = true;
                            }
                            else
                            {
                                output = new ByteCollector();
                            }
                            ownsOutput = true;
                        }
                        // If Available() throws, FireError reports code 20 and the run continues.
                        // inputAvailable stays zero, so no percentage events follow.
                        if (progressStep != 0)
                        {
                            try
                            {
                                inputAvailable = input.Available();
                            }
                            catch (System.Exception)
                            {
                                FireError(20, "The specified stream does not support Available().");
                                inputAvailable = 0;
                            }
                        }
                        // Modes 6, 7, 10 and 15 have no decoder and reach the default, error 19.
                        switch (codecMode)
                        {
                            case 0:
                                DecodeUu();
                                break;
                            case 1:
                                DecodeBase64();
                                break;
                            case 2:
                                DecodeQuotedPrintable();
                                break;
                            case 3:
                                DecodeUrl();
                                break;
                            case 4:
                                DecodeJis();
                                break;
                            case 5:
                                DecodeYenc();
                                break;
                            case 8:
                                DecodeHex();
                                break;
                            case 9:
                                DecodeXml();
                                break;
                            case 11:
                                DecodeUtf8();
                                break;
                            case 12:
                                DecodeUtf7(null);
                                break;
                            case 13:
                                DecodeBase32();
                                break;
                            case 14:
                                DecodeBase64Url();
                                break;
                            case 16:
                                DecodePunycodeStream();
                                break;
                            default:
                                throw new ServiceException(19, "The current format does not support decoding.");
                        }
                        // decodedSize changes only when the input was a file read through
                        // HeaderReader; otherwise it keeps its previous value.
                        if (input is HeaderReader)
                        {
                            decodedSize = ((HeaderReader)input).BytesRead();
                        }
                        // Decoded bytes collected in memory end up in encodedBytes.
                        if (output is ByteCollector)
                        {
                            encodedBytes = ((ByteCollector)output).Y();
                        }
                        break;
                    case 2:	// Encode
                        // Encode source order is the saved stream, then targetFileName when
                        // FileMaskMatcher.q() is true for it, then encodedBytes. A targetFileName
                        // for which q() is false falls through to encodedBytes.
                        if (input == null)
                        {
                            if (targetFileName.Length > 0 && new FileMaskMatcher(targetFileName).q())
                            {
                                try
                                {
                                    input = new BufferedInput(new FileInput(targetFileName));
                                }
                                catch (System.IO.FileNotFoundException)
                                {
                                    throw new ServiceException(4, "Cannot open file \"" + targetFileName + "\".");
                                }
                            }
                            else
                            {
                                input = new ByteSource(encodedBytes);
                            }
                            ownsInput = true;
                        }
                        // Encode target order is the saved stream, then a FileSink on
                        // sourceFileName, then an in-memory ByteCollector.
                        if (output == null)
                        {
                            if (sourceFileName.Length > 0)
                            {
                                decodedSize = 0;
                                OpenFileSink(sourceFileName);
                                usesNamedFile = true;
                            }
                            else
                            {
                                output = new ByteCollector();
                            }
                            ownsOutput = true;
                        }
                        if (progressStep != 0)
                        {
                            try
                            {
                                inputAvailable = input.Available();
                            }
                            catch (System.Exception)
                            {
                                FireError(20, "The specified stream does not support Available().");
                                inputAvailable = 0;
                            }
                        }
                        // The encode switch covers modes 0 to 16. Another value runs no case, and
                        // the in-memory result is still taken into outputBytes.
                        switch (codecMode)
                        {
                            case 0:
                                // A uuencode header needs a name. With a named output file the
                                // header takes sourceFileName; with no name from either source,
                                // the run stops with error 7.
                                if (usesNamedFile && fileName.Length == 0)
                                {
                                    // use the file name from the
                                    // output stream if one exists
                                    fileName = sourceFileName;
                                }
                                else if (!usesNamedFile && fileName.Length == 0)
                                {
                                    throw new ServiceException(7, "No FileName is provided.");
                                }
                                EncodeUu();
                                break;
                            case 1:
                                EncodeBase64();
                                break;
                            case 2:
                                EncodeQuotedPrintable();
                                break;
                            case 3:
                                EncodeUrl();
                                break;
                            case 4:
                                EncodeJis();
                                break;
                            case 6:
                                ComputeDigest("MD5");
                                break;
                            case 7:
                                ComputeDigest("SHA1");
                                break;
                            case 15:
                                ComputeDigest("SHA-256");
                                break;
                            case 5:
                                EncodeYenc();
                                break;
                            case 8:
                                EncodeHex();
                                break;
                            case 9:
                                EncodeXml();
                                break;
                            case 10:
                                ComputeHmac();
                                break;
                            case 11:
                                EncodeUtf8();
                                break;
                            case 12:
                                EncodeUtf7(null);
                                break;
                            case 13:
                                EncodeBase32();
                                break;
                            case 14:
                                EncodeBase64Url();
                                break;
                            case 16:
                                EncodePunycodeStream();
                                break;
                        }
                        if (output is FileSink)
                        {
                            decodedSize = ((FileSink)output).BytesWritten();
                        }
                        if (output is ByteCollector)
                        {
                            // Encoded bytes collected in memory end up in outputBytes.
                            outputBytes = ((ByteCollector)output).Y();
                        }
                        break;
                }
            }
            catch (System.IO.IOException ex)
            {
                // Only IOException is wrapped here. ServiceException and other exceptions from the
                // codecs propagate as thrown.
                throw new ServiceException(ex);
            }
            finally
            {
                // Cleanup runs on success and failure alike, so a failed run still releases the
                // instance for the next Start2.
                CloseStreams();
                activeOperation = 0;
                usesNamedFile = false;
            }
        }

        /// <summary>
        /// Computes the percentage consumed as (inputAvailable - input.Available()) * 100 /
        /// inputAvailable and fires one event per step passed since the last call. With 200 bytes
        /// at start, 150 left and a step of 1, it fires 1 through 25 and leaves progressCount at
        /// 26.
        /// </summary>
        void UpdateProgress()
        {
            if (!reportProgress || progressStep == 0 || inputAvailable == 0)
            {
                return;
            }
            try
            {
                int percent = ((inputAvailable - input.Available()) * 100 / inputAvailable);
                while (percent >= progressStep * progressCount)
                {
                    FireProgress(progressStep * progressCount);
                    progressCount++;
                }
            }
            catch (System.IO.IOException)
            {
                // An IOException from Available() becomes error 5.
                throw new ServiceException(5, "Cannot read from input stream.");
            }
        }

        /// <summary>
        /// Shared by all instances. InitTables fills it with the standard alphabet, with + and / at
        /// indexes 62 and 63.
        /// </summary>
        static char[] base64EncodeTable = new char[64];
        /// <summary>
        /// Two 32-entry alphabets back to back, so adding 32 to an index switches from A-Z 2-7 to
        /// 0-9 A-V.
        /// </summary>
        static char[] base32EncodeTable = new char[64];
        /// <summary>
        /// Fills the four static lookup tables in place. The decode tables map a character code to
        /// its 6-bit or 5-bit value, with -1 for characters outside the alphabet and 99 for the =
        /// padding sign, which the decoders treat as an end marker.
        /// </summary>
        internal void InitTables()
        {
            // Number of base64 chars is 64
            int pos = 0;
            base64EncodeTable[pos++] = 'A';
            base64EncodeTable[pos++] = 'B';
            base64EncodeTable[pos++] = 'C';
            base64EncodeTable[pos++] = 'D';
            base64EncodeTable[pos++] = 'E';
            base64EncodeTable[pos++] = 'F';
            base64EncodeTable[pos++] = 'G';
            base64EncodeTable[pos++] = 'H';
            base64EncodeTable[pos++] = 'I';
            base64EncodeTable[pos++] = 'J';
            base64EncodeTable[pos++] = 'K';
            base64EncodeTable[pos++] = 'L';
            base64EncodeTable[pos++] = 'M';
            base64EncodeTable[pos++] = 'N';
            base64EncodeTable[pos++] = 'O';
            base64EncodeTable[pos++] = 'P';
            base64EncodeTable[pos++] = 'Q';
            base64EncodeTable[pos++] = 'R';
            base64EncodeTable[pos++] = 'S';
            base64EncodeTable[pos++] = 'T';
            base64EncodeTable[pos++] = 'U';
            base64EncodeTable[pos++] = 'V';
            base64EncodeTable[pos++] = 'W';
            base64EncodeTable[pos++] = 'X';
            base64EncodeTable[pos++] = 'Y';  // 24
            base64EncodeTable[pos++] = 'Z';  // 25
            base64EncodeTable[pos++] = 'a';
            base64EncodeTable[pos++] = 'b';
            base64EncodeTable[pos++] = 'c';
            base64EncodeTable[pos++] = 'd';
            base64EncodeTable[pos++] = 'e';
            base64EncodeTable[pos++] = 'f';
            base64EncodeTable[pos++] = 'g';
            base64EncodeTable[pos++] = 'h';
            base64EncodeTable[pos++] = 'i';
            base64EncodeTable[pos++] = 'j';
            base64EncodeTable[pos++] = 'k';
            base64EncodeTable[pos++] = 'l';
            base64EncodeTable[pos++] = 'm';
            base64EncodeTable[pos++] = 'n';
            base64EncodeTable[pos++] = 'o';
            base64EncodeTable[pos++] = 'p';
            base64EncodeTable[pos++] = 'q';
            base64EncodeTable[pos++] = 'r';
            base64EncodeTable[pos++] = 's';
            base64EncodeTable[pos++] = 't';
            base64EncodeTable[pos++] = 'u';  // 46
            base64EncodeTable[pos++] = 'v';  // 47
            base64EncodeTable[pos++] = 'w';
            base64EncodeTable[pos++] = 'x';
            base64EncodeTable[pos++] = 'y';
            base64EncodeTable[pos++] = 'z';
            base64EncodeTable[pos++] = '0';
            base64EncodeTable[pos++] = '1';
            base64EncodeTable[pos++] = '2';
            base64EncodeTable[pos++] = '3';
            base64EncodeTable[pos++] = '4';
            base64EncodeTable[pos++] = '5';
            base64EncodeTable[pos++] = '6';
            base64EncodeTable[pos++] = '7';
            base64EncodeTable[pos++] = '8';
            base64EncodeTable[pos++] = '9';  // 61
            base64EncodeTable[pos++] = '+';  // 62 
            base64EncodeTable[pos++] = '/';  // 63

            // ASCII bytes 0 through 42 are -1
            pos = 0;
            base64DecodeTable[pos++] = -1; // 0 NULL
            base64DecodeTable[pos++] = -1; // 1
            base64DecodeTable[pos++] = -1; // 2
            base64DecodeTable[pos++] = -1; // 3
            base64DecodeTable[pos++] = -1; // 4
            base64DecodeTable[pos++] = -1; // 5
            base64DecodeTable[pos++] = -1; // 6
            base64DecodeTable[pos++] = -1; // 7
            base64DecodeTable[pos++] = -1; // 8
            base64DecodeTable[pos++] = -1; // 9
            base64DecodeTable[pos++] = -1; // 10 LF
            base64DecodeTable[pos++] = -1; // 11
            base64DecodeTable[pos++] = -1; // 12
            base64DecodeTable[pos++] = -1; // 13 CR
            base64DecodeTable[pos++] = -1; // 14
            base64DecodeTable[pos++] = -1; // 15
            base64DecodeTable[pos++] = -1; // 16
            base64DecodeTable[pos++] = -1; // 17
            base64DecodeTable[pos++] = -1; // 18
            base64DecodeTable[pos++] = -1; // 19
            base64DecodeTable[pos++] = -1; // 20
            base64DecodeTable[pos++] = -1; // 21 
            base64DecodeTable[pos++] = -1; // 22
            base64DecodeTable[pos++] = -1; // 23 
            base64DecodeTable[pos++] = -1; // 24
            base64DecodeTable[pos++] = -1; // 25
            base64DecodeTable[pos++] = -1; // 26
            base64DecodeTable[pos++] = -1; // 27
            base64DecodeTable[pos++] = -1; // 28
            base64DecodeTable[pos++] = -1; // 29
            base64DecodeTable[pos++] = -1; // 30 
            base64DecodeTable[pos++] = -1; // 31 
            base64DecodeTable[pos++] = -1; // 32 Space
            base64DecodeTable[pos++] = -1; // 33 !
            base64DecodeTable[pos++] = -1; // 34 "
            base64DecodeTable[pos++] = -1; // 35 #
            base64DecodeTable[pos++] = -1; // 36 $
            base64DecodeTable[pos++] = -1; // 37 %
            base64DecodeTable[pos++] = -1; // 38 &
            base64DecodeTable[pos++] = -1; // 39 '
            base64DecodeTable[pos++] = -1; // 40 (
            base64DecodeTable[pos++] = -1; // 41 )
            base64DecodeTable[pos++] = -1; // 42 *
            base64DecodeTable[pos++] = 62; // 43 +
            base64DecodeTable[pos++] = -1; // 44 ,
            base64DecodeTable[pos++] = -1; // 45 -
            base64DecodeTable[pos++] = -1; // 46 .
            base64DecodeTable[pos++] = 63; // 47 /
            base64DecodeTable[pos++] = 52; // 48 0
            base64DecodeTable[pos++] = 53; // 49 1
            base64DecodeTable[pos++] = 54; // 50 2
            base64DecodeTable[pos++] = 55; // 51 3
            base64DecodeTable[pos++] = 56; // 52 4
            base64DecodeTable[pos++] = 57; // 53 5
            base64DecodeTable[pos++] = 58; // 54 6
            base64DecodeTable[pos++] = 59; // 55 7
            base64DecodeTable[pos++] = 60; // 56 8
            base64DecodeTable[pos++] = 61; // 57 9
            base64DecodeTable[pos++] = -1; // 58 :
            base64DecodeTable[pos++] = -1; // 59 ;
            base64DecodeTable[pos++] = -1; // 60 <
            base64DecodeTable[pos++] = 99; // 61 =
            base64DecodeTable[pos++] = -1; // 62 >
            base64DecodeTable[pos++] = -1; // 63 ?
            base64DecodeTable[pos++] = -1; // 64 @
            base64DecodeTable[pos++] = 0; // 65 A
            base64DecodeTable[pos++] = 1; // 66 B
            base64DecodeTable[pos++] = 2; // 67 C
            base64DecodeTable[pos++] = 3; // 68 D
            base64DecodeTable[pos++] = 4; // 69 E
            base64DecodeTable[pos++] = 5; // 70 F
            base64DecodeTable[pos++] = 6; // 71 G
            base64DecodeTable[pos++] = 7; // 72 H
            base64DecodeTable[pos++] = 8; // 73 I
            base64DecodeTable[pos++] = 9; // 74 J
            base64DecodeTable[pos++] = 10; // 75 K
            base64DecodeTable[pos++] = 11; // 76 L
            base64DecodeTable[pos++] = 12; // 77 M
            base64DecodeTable[pos++] = 13; // 78 N
            base64DecodeTable[pos++] = 14; // 79 O
            base64DecodeTable[pos++] = 15; // 80 P
            base64DecodeTable[pos++] = 16; // 81 Q
            base64DecodeTable[pos++] = 17; // 82 R
            base64DecodeTable[pos++] = 18; // 83 S
            base64DecodeTable[pos++] = 19; // 84 T
            base64DecodeTable[pos++] = 20; // 85 U
            base64DecodeTable[pos++] = 21; // 86 V
            base64DecodeTable[pos++] = 22; // 87 W
            base64DecodeTable[pos++] = 23; // 88 X
            base64DecodeTable[pos++] = 24; // 89 Y
            base64DecodeTable[pos++] = 25; // 90 Z
            base64DecodeTable[pos++] = -1; // 91 [
            base64DecodeTable[pos++] = -1; // 92 '\\'
            base64DecodeTable[pos++] = -1; // 93 ]
            base64DecodeTable[pos++] = -1; // 94 ^
            base64DecodeTable[pos++] = -1; // 95 _
            base64DecodeTable[pos++] = -1; // 96 `
            base64DecodeTable[pos++] = 26; // 97 a
            base64DecodeTable[pos++] = 27; // 98 b
            base64DecodeTable[pos++] = 28; // 99 c
            base64DecodeTable[pos++] = 29; // 100 d
            base64DecodeTable[pos++] = 30; // 101 e
            base64DecodeTable[pos++] = 31; // 102 f
            base64DecodeTable[pos++] = 32; // 103 g
            base64DecodeTable[pos++] = 33; // 104 h
            base64DecodeTable[pos++] = 34; // 105 i
            base64DecodeTable[pos++] = 35; // 106 j
            base64DecodeTable[pos++] = 36; // 107 k
            base64DecodeTable[pos++] = 37; // 108 l
            base64DecodeTable[pos++] = 38; // 109 m
            base64DecodeTable[pos++] = 39; // 110 n
            base64DecodeTable[pos++] = 40; // 111 o
            base64DecodeTable[pos++] = 41; // 112 p
            base64DecodeTable[pos++] = 42; // 113 q
            base64DecodeTable[pos++] = 43; // 114 r
            base64DecodeTable[pos++] = 44; // 115 s
            base64DecodeTable[pos++] = 45; // 116 t
            base64DecodeTable[pos++] = 46; // 117 u
            base64DecodeTable[pos++] = 47; // 118 v
            base64DecodeTable[pos++] = 48; // 119 w
            base64DecodeTable[pos++] = 49; // 120 x
            base64DecodeTable[pos++] = 50; // 121 y
            base64DecodeTable[pos++] = 51; // 122 z
            base64DecodeTable[pos++] = -1; // 123 {
            base64DecodeTable[pos++] = -1; // 124 |
            base64DecodeTable[pos++] = -1; // 125 }
            base64DecodeTable[pos++] = -1; // 126 ~
            base64DecodeTable[pos++] = -1; // 127 DEL

            // Base32 alphabets: standard [A-Z2-7], then extended hex [0-9A-V]
            pos = 0;
            base32EncodeTable[pos++] = 'A';
            base32EncodeTable[pos++] = 'B';
            base32EncodeTable[pos++] = 'C';
            base32EncodeTable[pos++] = 'D';
            base32EncodeTable[pos++] = 'E';
            base32EncodeTable[pos++] = 'F';
            base32EncodeTable[pos++] = 'G';
            base32EncodeTable[pos++] = 'H';
            base32EncodeTable[pos++] = 'I';
            base32EncodeTable[pos++] = 'J';
            base32EncodeTable[pos++] = 'K';
            base32EncodeTable[pos++] = 'L';
            base32EncodeTable[pos++] = 'M';
            base32EncodeTable[pos++] = 'N';
            base32EncodeTable[pos++] = 'O';
            base32EncodeTable[pos++] = 'P';
            base32EncodeTable[pos++] = 'Q';
            base32EncodeTable[pos++] = 'R';
            base32EncodeTable[pos++] = 'S';
            base32EncodeTable[pos++] = 'T';
            base32EncodeTable[pos++] = 'U';
            base32EncodeTable[pos++] = 'V';
            base32EncodeTable[pos++] = 'W';
            base32EncodeTable[pos++] = 'X';
            base32EncodeTable[pos++] = 'Y';
            base32EncodeTable[pos++] = 'Z';
            base32EncodeTable[pos++] = '2';
            base32EncodeTable[pos++] = '3';
            base32EncodeTable[pos++] = '4';
            base32EncodeTable[pos++] = '5';
            base32EncodeTable[pos++] = '6';
            base32EncodeTable[pos++] = '7';  // 31
            base32EncodeTable[pos++] = '0';  // 32
            base32EncodeTable[pos++] = '1';
            base32EncodeTable[pos++] = '2';
            base32EncodeTable[pos++] = '3';
            base32EncodeTable[pos++] = '4';
            base32EncodeTable[pos++] = '5';
            base32EncodeTable[pos++] = '6';
            base32EncodeTable[pos++] = '7';
            base32EncodeTable[pos++] = '8';
            base32EncodeTable[pos++] = '9';
            base32EncodeTable[pos++] = 'A';
            base32EncodeTable[pos++] = 'B';
            base32EncodeTable[pos++] = 'C';
            base32EncodeTable[pos++] = 'D';
            base32EncodeTable[pos++] = 'E';
            base32EncodeTable[pos++] = 'F';
            base32EncodeTable[pos++] = 'G';
            base32EncodeTable[pos++] = 'H';
            base32EncodeTable[pos++] = 'I';
            base32EncodeTable[pos++] = 'J';
            base32EncodeTable[pos++] = 'K';
            base32EncodeTable[pos++] = 'L';
            base32EncodeTable[pos++] = 'M';
            base32EncodeTable[pos++] = 'N';
            base32EncodeTable[pos++] = 'O';
            base32EncodeTable[pos++] = 'P';
            base32EncodeTable[pos++] = 'Q';
            base32EncodeTable[pos++] = 'R';
            base32EncodeTable[pos++] = 'S';
            base32EncodeTable[pos++] = 'T';
            base32EncodeTable[pos++] = 'U';
            base32EncodeTable[pos++] = 'V';  // 63

            // ASCII bytes 0 through 49 are -1;
            // entries from 128 on hold the extended hex alphabet
            pos = 0;
            base32DecodeTable[pos++] = -1; // 0 NULL
            base32DecodeTable[pos++] = -1; // 1
            base32DecodeTable[pos++] = -1; // 2
            base32DecodeTable[pos++] = -1; // 3
            base32DecodeTable[pos++] = -1; // 4
            base32DecodeTable[pos++] = -1; // 5
            base32DecodeTable[pos++] = -1; // 6
            base32DecodeTable[pos++] = -1; // 7
            base32DecodeTable[pos++] = -1; // 8
            base32DecodeTable[pos++] = -1; // 9
            base32DecodeTable[pos++] = -1; // 10 LF
            base32DecodeTable[pos++] = -1; // 11
            base32DecodeTable[pos++] = -1; // 12
            base32DecodeTable[pos++] = -1; // 13 CR
            base32DecodeTable[pos++] = -1; // 14
            base32DecodeTable[pos++] = -1; // 15
            base32DecodeTable[pos++] = -1; // 16
            base32DecodeTable[pos++] = -1; // 17
            base32DecodeTable[pos++] = -1; // 18
            base32DecodeTable[pos++] = -1; // 19
            base32DecodeTable[pos++] = -1; // 20
            base32DecodeTable[pos++] = -1; // 21 
            base32DecodeTable[pos++] = -1; // 22
            base32DecodeTable[pos++] = -1; // 23 
            base32DecodeTable[pos++] = -1; // 24
            base32DecodeTable[pos++] = -1; // 25
            base32DecodeTable[pos++] = -1; // 26
            base32DecodeTable[pos++] = -1; // 27
            base32DecodeTable[pos++] = -1; // 28
            base32DecodeTable[pos++] = -1; // 29
            base32DecodeTable[pos++] = -1; // 30 
            base32DecodeTable[pos++] = -1; // 31 
            base32DecodeTable[pos++] = -1; // 32 Space
            base32DecodeTable[pos++] = -1; // 33 !
            base32DecodeTable[pos++] = -1; // 34 "
            base32DecodeTable[pos++] = -1; // 35 #
            base32DecodeTable[pos++] = -1; // 36 $
            base32DecodeTable[pos++] = -1; // 37 %
            base32DecodeTable[pos++] = -1; // 38 &
            base32DecodeTable[pos++] = -1; // 39 '
            base32DecodeTable[pos++] = -1; // 40 (
            base32DecodeTable[pos++] = -1; // 41 )
            base32DecodeTable[pos++] = -1; // 42 *
            base32DecodeTable[pos++] = -1; // 43 +
            base32DecodeTable[pos++] = -1; // 44 ,
            base32DecodeTable[pos++] = -1; // 45 -
            base32DecodeTable[pos++] = -1; // 46 .
            base32DecodeTable[pos++] = -1; // 47 /
            base32DecodeTable[pos++] = -1; // 48 0
            base32DecodeTable[pos++] = -1; // 49 1
            base32DecodeTable[pos++] = 26; // 50 2
            base32DecodeTable[pos++] = 27; // 51 3
            base32DecodeTable[pos++] = 28; // 52 4
            base32DecodeTable[pos++] = 29; // 53 5
            base32DecodeTable[pos++] = 30; // 54 6
            base32DecodeTable[pos++] = 31; // 55 7
            base32DecodeTable[pos++] = -1; // 56 8
            base32DecodeTable[pos++] = -1; // 57 9
            base32DecodeTable[pos++] = -1; // 58 :
            base32DecodeTable[pos++] = -1; // 59 ;
            base32DecodeTable[pos++] = -1; // 60 <
            base32DecodeTable[pos++] = 99; // 61 =
            base32DecodeTable[pos++] = -1; // 62 >
            base32DecodeTable[pos++] = -1; // 63 ?
            base32DecodeTable[pos++] = -1; // 64 @
            base32DecodeTable[pos++] = 0; // 65 A
            base32DecodeTable[pos++] = 1; // 66 B
            base32DecodeTable[pos++] = 2; // 67 C
            base32DecodeTable[pos++] = 3; // 68 D
            base32DecodeTable[pos++] = 4; // 69 E
            base32DecodeTable[pos++] = 5; // 70 F
            base32DecodeTable[pos++] = 6; // 71 G
            base32DecodeTable[pos++] = 7; // 72 H
            base32DecodeTable[pos++] = 8; // 73 I
            base32DecodeTable[pos++] = 9; // 74 J
            base32DecodeTable[pos++] = 10; // 75 K
            base32DecodeTable[pos++] = 11; // 76 L
            base32DecodeTable[pos++] = 12; // 77 M
            base32DecodeTable[pos++] = 13; // 78 N
            base32DecodeTable[pos++] = 14; // 79 O
            base32DecodeTable[pos++] = 15; // 80 P
            base32DecodeTable[pos++] = 16; // 81 Q
            base32DecodeTable[pos++] = 17; // 82 R
            base32DecodeTable[pos++] = 18; // 83 S
            base32DecodeTable[pos++] = 19; // 84 T
            base32DecodeTable[pos++] = 20; // 85 U
            base32DecodeTable[pos++] = 21; // 86 V
            base32DecodeTable[pos++] = 22; // 87 W
            base32DecodeTable[pos++] = 23; // 88 X
            base32DecodeTable[pos++] = 24; // 89 Y
            base32DecodeTable[pos++] = 25; // 90 Z
            base32DecodeTable[pos++] = -1; // 91 [
            base32DecodeTable[pos++] = -1; // 92 '\\'
            base32DecodeTable[pos++] = -1; // 93 ]
            base32DecodeTable[pos++] = -1; // 94 ^
            base32DecodeTable[pos++] = -1; // 95 _
            base32DecodeTable[pos++] = -1; // 96 `
            base32DecodeTable[pos++] = -1; // 97 a
            base32DecodeTable[pos++] = -1; // 98 b
            base32DecodeTable[pos++] = -1; // 99 c
            base32DecodeTable[pos++] = -1; // 100 d
            base32DecodeTable[pos++] = -1; // 101 e
            base32DecodeTable[pos++] = -1; // 102 f
            base32DecodeTable[pos++] = -1; // 103 g
            base32DecodeTable[pos++] = -1; // 104 h
            base32DecodeTable[pos++] = -1; // 105 i
            base32DecodeTable[pos++] = -1; // 106 j
            base32DecodeTable[pos++] = -1; // 107 k
            base32DecodeTable[pos++] = -1; // 108 l
            base32DecodeTable[pos++] = -1; // 109 m
            base32DecodeTable[pos++] = -1; // 110 n
            base32DecodeTable[pos++] = -1; // 111 o
            base32DecodeTable[pos++] = -1; // 112 p
            base32DecodeTable[pos++] = -1; // 113 q
            base32DecodeTable[pos++] = -1; // 114 r
            base32DecodeTable[pos++] = -1; // 115 s
            base32DecodeTable[pos++] = -1; // 116 t
            base32DecodeTable[pos++] = -1; // 117 u
            base32DecodeTable[pos++] = -1; // 118 v
            base32DecodeTable[pos++] = -1; // 119 w
            base32DecodeTable[pos++] = -1; // 120 x
            base32DecodeTable[pos++] = -1; // 121 y
            base32DecodeTable[pos++] = -1; // 122 z
            base32DecodeTable[pos++] = -1; // 123 {
            base32DecodeTable[pos++] = -1; // 124 |
            base32DecodeTable[pos++] = -1; // 125 }
            base32DecodeTable[pos++] = -1; // 126 ~
            base32DecodeTable[pos++] = -1; // 127
            base32DecodeTable[pos++] = -1; // 128
            base32DecodeTable[pos++] = -1; // 129
            base32DecodeTable[pos++] = -1; // 130
            base32DecodeTable[pos++] = -1; // 131
            base32DecodeTable[pos++] = -1; // 132
            base32DecodeTable[pos++] = -1; // 133
            base32DecodeTable[pos++] = -1; // 134
            base32DecodeTable[pos++] = -1; // 135
            base32DecodeTable[pos++] = -1; // 136
            base32DecodeTable[pos++] = -1; // 137
            base32DecodeTable[pos++] = -1; // 138
            base32DecodeTable[pos++] = -1; // 139
            base32DecodeTable[pos++] = -1; // 140
            base32DecodeTable[pos++] = -1; // 141
            base32DecodeTable[pos++] = -1; // 142
            base32DecodeTable[pos++] = -1; // 143
            base32DecodeTable[pos++] = -1; // 144
            base32DecodeTable[pos++] = -1; // 145
            base32DecodeTable[pos++] = -1; // 146
            base32DecodeTable[pos++] = -1; // 147
            base32DecodeTable[pos++] = -1; // 148
            base32DecodeTable[pos++] = -1; // 149
            base32DecodeTable[pos++] = -1; // 150
            base32DecodeTable[pos++] = -1; // 151
            base32DecodeTable[pos++] = -1; // 152
            base32DecodeTable[pos++] = -1; // 153
            base32DecodeTable[pos++] = -1; // 154
            base32DecodeTable[pos++] = -1; // 155
            base32DecodeTable[pos++] = -1; // 156
            base32DecodeTable[pos++] = -1; // 157
            base32DecodeTable[pos++] = -1; // 158
            base32DecodeTable[pos++] = -1; // 159
            base32DecodeTable[pos++] = -1; // 160
            base32DecodeTable[pos++] = -1; // 161
            base32DecodeTable[pos++] = -1; // 162
            base32DecodeTable[pos++] = -1; // 163
            base32DecodeTable[pos++] = -1; // 164
            base32DecodeTable[pos++] = -1; // 165
            base32DecodeTable[pos++] = -1; // 166
            base32DecodeTable[pos++] = -1; // 167
            base32DecodeTable[pos++] = -1; // 168
            base32DecodeTable[pos++] = -1; // 169
            base32DecodeTable[pos++] = -1; // 170
            base32DecodeTable[pos++] = -1; // 171
            base32DecodeTable[pos++] = -1; // 172
            base32DecodeTable[pos++] = -1; // 173
            base32DecodeTable[pos++] = -1; // 174
            base32DecodeTable[pos++] = -1; // 175
            base32DecodeTable[pos++] = 0; // 176 0
            base32DecodeTable[pos++] = 1; // 177 1
            base32DecodeTable[pos++] = 2; // 178 2
            base32DecodeTable[pos++] = 3; // 179 3
            base32DecodeTable[pos++] = 4; // 180 4
            base32DecodeTable[pos++] = 5; // 181 5
            base32DecodeTable[pos++] = 6; // 182 6
            base32DecodeTable[pos++] = 7; // 183 7
            base32DecodeTable[pos++] = 8; // 184 8
            base32DecodeTable[pos++] = 9; // 185 9
            base32DecodeTable[pos++] = -1; // 186 :
            base32DecodeTable[pos++] = -1; // 187 ;
            base32DecodeTable[pos++] = -1; // 188 <
            base32DecodeTable[pos++] = 99; // 189 =
            base32DecodeTable[pos++] = -1; // 190 >
            base32DecodeTable[pos++] = -1; // 191 ?
            base32DecodeTable[pos++] = -1; // 192 @
            base32DecodeTable[pos++] = 10; // 193 A
            base32DecodeTable[pos++] = 11; // 194 B
            base32DecodeTable[pos++] = 12; // 195 C
            base32DecodeTable[pos++] = 13; // 196 D
            base32DecodeTable[pos++] = 14; // 197 E
            base32DecodeTable[pos++] = 15; // 198 F
            base32DecodeTable[pos++] = 16; // 199 G
            base32DecodeTable[pos++] = 17; // 200 H
            base32DecodeTable[pos++] = 18; // 201 I
            base32DecodeTable[pos++] = 19; // 202 J
            base32DecodeTable[pos++] = 20; // 203 K
            base32DecodeTable[pos++] = 21; // 204 L
            base32DecodeTable[pos++] = 22; // 205 M
            base32DecodeTable[pos++] = 23; // 206 N
            base32DecodeTable[pos++] = 24; // 207 O
            base32DecodeTable[pos++] = 25; // 208 P
            base32DecodeTable[pos++] = 26; // 209 Q
            base32DecodeTable[pos++] = 27; // 210 R
            base32DecodeTable[pos++] = 28; // 211 S
            base32DecodeTable[pos++] = 29; // 212 T
            base32DecodeTable[pos++] = 30; // 213 U
            base32DecodeTable[pos++] = 31; // 214 V
            base32DecodeTable[pos++] = -1; // 215
            base32DecodeTable[pos++] = -1; // 216
            base32DecodeTable[pos++] = -1; // 217
            base32DecodeTable[pos++] = -1; // 218
            base32DecodeTable[pos++] = -1; // 219
            base32DecodeTable[pos++] = -1; // 220
            base32DecodeTable[pos++] = -1; // 221
            base32DecodeTable[pos++] = -1; // 222
            base32DecodeTable[pos++] = -1; // 223
            base32DecodeTable[pos++] = -1; // 224
            base32DecodeTable[pos++] = -1; // 225
            base32DecodeTable[pos++] = -1; // 226
            base32DecodeTable[pos++] = -1; // 227
            base32DecodeTable[pos++] = -1; // 228
            base32DecodeTable[pos++] = -1; // 229
            base32DecodeTable[pos++] = -1; // 230
            base32DecodeTable[pos++] = -1; // 231
            base32DecodeTable[pos++] = -1; // 232
            base32DecodeTable[pos++] = -1; // 233
            base32DecodeTable[pos++] = -1; // 234
            base32DecodeTable[pos++] = -1; // 235
            base32DecodeTable[pos++] = -1; // 236
            base32DecodeTable[pos++] = -1; // 237
            base32DecodeTable[pos++] = -1; // 238
            base32DecodeTable[pos++] = -1; // 239
            base32DecodeTable[pos++] = -1; // 240
            base32DecodeTable[pos++] = -1; // 241
            base32DecodeTable[pos++] = -1; // 242
            base32DecodeTable[pos++] = -1; // 243
            base32DecodeTable[pos++] = -1; // 244
            base32DecodeTable[pos++] = -1; // 245
            base32DecodeTable[pos++] = -1; // 246
            base32DecodeTable[pos++] = -1; // 247
            base32DecodeTable[pos++] = -1; // 248
            base32DecodeTable[pos++] = -1; // 249
            base32DecodeTable[pos++] = -1; // 250
            base32DecodeTable[pos++] = -1; // 251
            base32DecodeTable[pos++] = -1; // 252
            base32DecodeTable[pos++] = -1; // 253
            base32DecodeTable[pos++] = -1; // 254
            base32DecodeTable[pos++] = -1; // 255
        }

        /// <summary>
        /// Indexed by character code 0 to 127. DecodeBase64Stream checks the length first, so
        /// higher codes never reach the lookup.
        /// </summary>
        static sbyte[] base64DecodeTable = new sbyte[128];
        /// <summary>
        /// 256 entries: codes 0 to 127 hold the standard alphabet, and code plus 128 holds the
        /// extended hex one. For example, A is 0 at 65 and 10 at 193.
        /// </summary>
        static sbyte[] base32DecodeTable = new sbyte[256];

        /// <summary>
        /// These length fields must stay after the arrays they read. Static initializers run in
        /// text order, and placed above the arrays they would read null and throw during type
        /// initialization.
        /// </summary>
        static int base64DecodeTableLength = base64DecodeTable.Length;
        static int base32DecodeTableLength = base32DecodeTable.Length;
        /// <summary>
        /// Hex digit tables indexed by a 4-bit value. upperHexTable is also used directly by the
        /// quoted-printable code.
        /// </summary>
        static char[] lowerHexTable = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'a', 'b', 'c', 'd', 'e', 'f' };
        static char[] upperHexTable = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F' };
        
        public bool GetBase64LineBreak()
        {
            return base64LineBreak;
        }

        public void SetBase64LineBreak(bool value)
        {
            base64LineBreak = value;
        }

        /// <summary>
        /// URL-safe base64 uses - and _ for values 62 and 63, with no padding and no line breaks.
        /// </summary>
        internal void EncodeBase64Url()
        {
            EncodeBase64Stream(input, output, base64LineBreak, false, true);
        }

        /// <summary>
        /// Standard base64 with = padding, plus CRLF line breaks when base64LineBreak is on.
        /// </summary>
        internal void EncodeBase64()
        {
            EncodeBase64Stream(input, output, base64LineBreak, true, false);
        }

        /// <summary>
        /// Maps a 6-bit value to its character, substituting - and _ for 62 and 63 when urlSafe is
        /// set.
        /// </summary>
        static char Base64Char(int value, bool urlSafe)
        {
            if (urlSafe)
            {
                if (value == 62) return '-';
                if (value == 63) return '_';
            }

            return base64EncodeTable[value];
        }

        /// <summary>
        /// Encodes source into target three bytes at a time until ReadFully reports -1. A short
        /// last group writes two or three characters, plus = padding when padding is on and urlSafe
        /// is off; for example, the bytes of Ma give T, W, E and then =. Progress is updated only
        /// when source and target are the instance's own streams, so the UTF-7 helpers that pass
        /// their own streams raise no events.
        /// </summary>
        void EncodeBase64Stream(Stream2 source, Stream2 target, bool lineBreaks, bool padding, bool urlSafe)
        {
            byte[] group = new byte[3];
            int read;
            int column = 0;

            while (true)
            {
                read = source.ReadFully(group);
                if (source == input && target == output)
                {
                    UpdateProgress();
                }

                switch (read)
                {
                    case -1:
                        return;
                    case 1:
                        target.Write(Base64Char((group[0] >> 2) & 0x3f, urlSafe));
                        target.Write(Base64Char((group[0] << 4) & 0x30, urlSafe));
                        if (padding && !urlSafe)
                        {
                            target.Write('=');
                            target.Write('=');
                        }
                        break;
                    case 2:
                        target.Write(Base64Char((group[0] >> 2) & 0x3f, urlSafe));
                        target.Write(Base64Char(((group[0] << 4) & 0x30) + ((group[1] >> 4) & 0x0f), urlSafe));
                        target.Write(Base64Char((group[1] << 2) & 0x3c, urlSafe));
                        if (padding && !urlSafe) target.Write('=');
                        break;
                    case 3:
                        target.Write(Base64Char((group[0] >> 2) & 0x3f, urlSafe));
                        target.Write(Base64Char(((group[0] << 4) & 0x30) + ((group[1] >> 4) & 0x0f), urlSafe));
                        target.Write(Base64Char(((group[1] << 2) & 0x3c) + ((group[2] >> 6) & 0x03), urlSafe));
                        target.Write(Base64Char(group[2] & 0x3f, urlSafe));
                        break;
                }
                // Breaks are counted per group of four characters and inserted only when column
                // equals lineLength. URL-safe output is never broken.
                if (lineBreaks && urlSafe == false)
                {
                    column += 4;
                    if (column == lineLength)
                    {
                        target.Write(StringUtil.CR);
                        target.Write(StringUtil.f);
                        column = 0;
                    }
                }
            }
        }

        internal void DecodeBase64Url()
        {
            DecodeBase64Stream(input, output, true);
        }

        internal void DecodeBase64()
        {
            DecodeBase64Stream(input, output, false);
        }

        /// <summary>
        /// Decodes source into target four characters at a time through a 64 KB read buffer. A
        /// character mapping to -1 is skipped or rejected depending on RequireBase64Chars. A =
        /// enters the group as 99, so the number of real bytes can be read from the last two slots.
        /// </summary>
        void DecodeBase64Stream(Stream2 source, Stream2 target, bool urlSafe)
        {
            sbyte[] quad = new sbyte[4];
            int ch, count;

            byte[] buffer = new byte[65536];

            int bufferPos = 0;     // Index into buffer
            int bufferLength = 0;  // Length of buffered data

            while (true)
            {
                int quadIndex = 0; // Index into quad
                while (quadIndex < 4)
                {
                    if (bufferPos >= bufferLength)
                    {
                        bufferPos = 0;
                        // The buffer is refilled only after every byte already in it has been
                        // used.
                        bufferLength = source.ReadFully(buffer);
                    }

                    if (source == input && target == output)
                    {
                        UpdateProgress();
                    }

                    // At end of input, a partial URL-safe group is filled with 99 so its bytes are
                    // still written, which unpadded URL-safe text needs. A partial standard group
                    // is dropped.
                    if (bufferLength <= 0)
                    {
                        if (urlSafe && quadIndex > 0)
                        {
                            while (quadIndex < 4) quad[quadIndex++] = 99;
                            break;
                        }
                        return;
                    }                    

                    ch = buffer[bufferPos++];

                    // Bytes 128 and above fail the length check and never index the table.
                    if (ch < base64DecodeTableLength && base64DecodeTable[ch] >= 0)
                    {
                        quad[quadIndex++] = base64DecodeTable[ch];
                    }
                    else if (urlSafe && (ch == '-' || ch == '_'))
                    {
                        if (ch == '-')
                        {
                            quad[quadIndex++] = 62;
                        }
                        else
                        {
                            quad[quadIndex++] = 63;
                        }
                    }
                    else if (GetRequireBase64Chars() && ch != '\r' && ch != '\n' && ch != ' ' && ch != '\t')
                    {
                        throw new ServiceException(26, "Invalid character in base64 data.");
                    }
                }

                // Two 99 slots mean one byte, one means two and none means three. For TWE=, the
                // values 19, 22, 4 and 99 give the bytes 0x4D and 0x61.
                count = quad[3] == 99 ? (quad[2] == 99 ? 1 : 2) : 3;

                switch (count)
                {
                    case 1:
                        target.Write(((quad[0] << 2) | (quad[1] >> 4)) & 0xff);
                        break;
                    case 2:
                        target.Write(((quad[0] << 2) | (quad[1] >> 4)) & 0xff);
                        target.Write(((quad[1] << 4) | (quad[2] >> 2)) & 0xff);
                        break;
                    case 3:
                        target.Write(((quad[0] << 2) | (quad[1] >> 4)) & 0xff);
                        target.Write(((quad[1] << 4) | (quad[2] >> 2)) & 0xff);
                        target.Write(((quad[2] << 6) | quad[3]) & 0xff);
                        break;
                }

                // Once the input has reported -1, the group just written was the last one.
                if (bufferLength < 0) return;
            }
        }

        /// <summary>
        /// Encodes five input bytes into eight characters and pads short groups with = to eight: 1
        /// byte gives 2 characters, 2 give 4, 3 give 5 and 4 give 7. For example, the single byte
        /// 0x66 gives MY followed by six =. The offset of 32 moves every lookup into the extended
        /// hex half of base32EncodeTable.
        /// </summary>
        internal void EncodeBase32()
        {
            byte[] group = new byte[5];          // Buffer
            int read = 0;                        // Temporary number of bytes read

            int offset = GetExtendedHexBase32() ? 32 : 0;  // Extended hex alphabet if true,
                                                           // standard alphabet if false

            while (true)
            {
                read = input.ReadFully(group);
                UpdateProgress();

                if (read == -1) break;

                switch (read)
                {
                    case 1:
                        output.Write(base32EncodeTable[((group[0] >> 3) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[0] << 2) & 28) + offset]);
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        break;
                    case 2:
                        output.Write(base32EncodeTable[((group[0] >> 3) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[0] << 2) & 28) + ((group[1] >> 6) & 3) + offset]);
                        output.Write(base32EncodeTable[((group[1] >> 1) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[1] << 4) & 16) + offset]);
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        break;
                    case 3:
                        output.Write(base32EncodeTable[((group[0] >> 3) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[0] << 2) & 28) + ((group[1] >> 6) & 3) + offset]);
                        output.Write(base32EncodeTable[((group[1] >> 1) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[1] << 4) & 16) + ((group[2] >> 4) & 15) + offset]);
                        output.Write(base32EncodeTable[((group[2] << 1) & 30) + offset]);
                        output.Write('=');
                        output.Write('=');
                        output.Write('=');
                        break;
                    case 4:
                        output.Write(base32EncodeTable[((group[0] >> 3) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[0] << 2) & 28) + ((group[1] >> 6) & 3) + offset]);
                        output.Write(base32EncodeTable[((group[1] >> 1) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[1] << 4) & 16) + ((group[2] >> 4) & 15) + offset]);
                        output.Write(base32EncodeTable[((group[2] << 1) & 30) + ((group[3] >> 7) & 1) + offset]);
                        output.Write(base32EncodeTable[((group[3] >> 2) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[3] << 3) & 24) + offset]);
                        output.Write('=');
                        break;
                    case 5:
                        output.Write(base32EncodeTable[((group[0] >> 3) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[0] << 2) & 28) + ((group[1] >> 6) & 3) + offset]);
                        output.Write(base32EncodeTable[((group[1] >> 1) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[1] << 4) & 16) + ((group[2] >> 4) & 15) + offset]);
                        output.Write(base32EncodeTable[((group[2] << 1) & 30) + ((group[3] >> 7) & 1) + offset]);
                        output.Write(base32EncodeTable[((group[3] >> 2) & 31) + offset]);
                        output.Write(base32EncodeTable[((group[3] << 3) & 24) + ((group[4] >> 5) & 7) + offset]);
                        output.Write(base32EncodeTable[((group[4] >> 0) & 31) + offset]);
                        break;
                }
            }
        }

        /// <summary>
        /// Collects eight valid symbols per group and silently skips any byte whose table entry is
        /// -1, lower-case letters included. A group cut off by the end of input is filled with 99.
        /// The symbols before the trailing 99 run decide the output: MY====== has 2 and gives 0x66,
        /// while counts of 1, 3 or 6 write nothing.
        /// </summary>
        internal void DecodeBase32()
        {
            sbyte[] group = new sbyte[8];

            int offset = GetExtendedHexBase32() == true ? 128 : 0;
            int ch, count;

            byte[] buffer = new byte[65536];

            int bufferPos = 0;
            int bufferLength = 0;
            while (true)
            {
                int groupIndex = 0; // Index into group
                while (groupIndex < 8)
                {
                    if (bufferPos >= bufferLength)
                    {
                        bufferPos = 0;
                        bufferLength = input.ReadFully(buffer);
                    }
                    UpdateProgress();

                    if (bufferLength <= 0)
                    {
                        if (groupIndex == 0)
                        {
                            return;
                        }
                        while (groupIndex < 8) group[groupIndex++] = 99;
                        break;
                    }
                    
                    ch = buffer[bufferPos++];

                    // Only codes below 128 are looked up; the offset of 128 selects the extended
                    // hex half of the table.
                    if (ch < base32DecodeTableLength / 2 && base32DecodeTable[ch + offset] >= 0)
                    {
                        group[groupIndex++] = base32DecodeTable[offset + ch];
                    }
                }

                count = 8;
                while (group[count - 1] == 99) count--;

                switch (count)
                {
                    case 2:
                        output.Write(((group[0] << 3) | (group[1] >> 2)) & 0xff);
                        break;
                    case 4:
                        output.Write(((group[0] << 3) | (group[1] >> 2)) & 0xff);
                        output.Write(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
                        break;
                    case 5:
                        output.Write(((group[0] << 3) | (group[1] >> 2)) & 0xff);
                        output.Write(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
                        output.Write(((group[3] << 4) | (group[4] >> 1)) & 0xff);
                        break;
                    case 7:
                        output.Write(((group[0] << 3) | (group[1] >> 2)) & 0xff);
                        output.Write(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
                        output.Write(((group[3] << 4) | (group[4] >> 1)) & 0xff);
                        output.Write(((group[4] << 7) | (group[5] << 2) | (group[6] >> 3)) & 0xff);
                        break;
                    case 8:
                        output.Write(((group[0] << 3) | (group[1] >> 2)) & 0xff);
                        output.Write(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
                        output.Write(((group[3] << 4) | (group[4] >> 1)) & 0xff);
                        output.Write(((group[4] << 7) | (group[5] << 2) | (group[6] >> 3)) & 0xff);
                        output.Write(((group[6] << 5) | group[7]) & 0xff);
                        break;
                }
                if (bufferLength <= 0)
                {
                    return;
                }
            }
        }
        
        public string GetUnreservedChars()
        {
            return unreservedChars;
        }

        public void SetUnreservedChars(string chars)
        {
            unreservedChars = chars;
        }

        /// <summary>
        /// Changes one entry of this instance's allowedUrlChars. Characters below space or above
        /// 127 are ignored.
        /// </summary>
        internal void SetUrlCharAllowed(char c, bool allowed)
        {
            if (c >= ' ' && c < 128)
            {
                allowedUrlChars[c - 32] = allowed;
            }
        }

        /// <summary>
        /// Stores the given array reference itself, so later changes through either side affect
        /// both. EncodeUrl needs it to hold at least 96 entries.
        /// </summary>
        internal void SetAllowedUrlChars(bool[] chars)
        {
            allowedUrlChars = chars;
        }

        /// <summary>
        /// Adds unreservedChars only to the new allowed array, so the instance table stays as it
        /// was. Allowed bytes are written as they are, and every other byte becomes % plus two hex
        /// digits; with the default lower-case table, byte 0xE9 becomes %e9.
        /// </summary>
        internal void EncodeUrl()
        {
            bool[] allowed = new bool[allowedUrlChars.Length];
            ArrayUtil.C(allowedUrlChars, 0, allowed, 0, allowed.Length);
            char[] hex;
            byte[] buffer;
            int read;
            byte[] escape;

            for (int idx = 0; idx < unreservedChars.Length; idx++)
            {
                char c = unreservedChars[idx];
                if (c >= ' ' && c < 128)
                {
                    allowed[c - 32] = true;
                }
            }
            
            hex = upperCaseHex ? upperHexTable : lowerHexTable;

            buffer = new byte[4096];
            escape = new byte[3];
            escape[0] = (byte)'%';

            while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
            {
                for (int j = 0; j < read; j++)
                {
                    byte b = buffer[j];
                    // Bytes outside 32 to 127 never index the table and are always escaped.
                    if (!(b >= ' ' && b < 128) || !allowed[b - 32])
                    {
                        escape[1] = (byte)hex[(b >> 4) & 0x0f];
                        escape[2] = (byte)hex[b & 0x0f];
                        output.Write(escape, 0, 3);
                    }
                    else
                    {
                        output.Write(b);
                    }
                }
                UpdateProgress();
            }
        }

        /// <summary>
        /// Reads the whole input first and decodes it as UTF-8, then turns %XX into its value and +
        /// into a space; for example, a%20b+c gives a, space, b, space, c. A % not followed by two
        /// parseable hex digits, including one at the very end, is written as a literal %.
        /// </summary>
        internal void DecodeUrl()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;
            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }
            string text = ByteArrayHelper.GetUtf8String(collector.ToArray());
            int value;
            for (int idx = 0; idx < text.Length; idx++)
            {
                char c = text[idx];
                value = c;
                if (c == '%')
                {
                    try
                    {
                        value = int.Parse(text.Substring(idx + 1, 2), System.Globalization.NumberStyles.HexNumber);
                        idx += 2;
                    }
                    catch (System.Exception) { }
                }
                else if (c == '+')
                {
                    value = ' ';
                }
                output.Write(value);
            }
        }

        /// <summary>
        /// Gathers the whole input, turns it into text with ByteArrayHelper.GetString and writes
        /// that text encoded as ISO-2022-JP. Nothing is written until the input ends.
        /// </summary>
        internal void EncodeJis()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;
            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }
            output.Write(ByteArrayHelper.GetEncodedBytes(ByteArrayHelper.GetString(collector.ToArray()), "ISO-2022-JP"));
        }

        /// <summary>
        /// Gathers the whole input, decodes it as ISO-2022-JP and writes the result through
        /// ByteArrayHelper.GetBytes.
        /// </summary>
        internal void DecodeJis()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;
            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }
            output.Write(ByteArrayHelper.GetBytes(ByteArrayHelper.DecodeBytes(collector.ToArray(), "ISO-2022-JP")));
        }

        /// <summary>
        /// Writes the begin line with fileMode and fileName, then one line per read of up to 45
        /// bytes. Each line has a length character of count plus 32 and four characters per three
        /// bytes, with value 0 written as a backtick instead of a space; for example, Cat gives the
        /// line #0V%T. A backtick line and end close the data.
        /// </summary>
        internal void EncodeUu()
        {
            output.Write(ByteArrayHelper.GetBytes("begin " + fileMode + " " + fileName + "\r\n"));
            int read;

            while ((read = input.Read(readBuffer, 0, 45)) != -1)
            {
                UpdateProgress();
                // fill out partial groups on the end
                readBuffer[read] = 0;
                // The zero bytes give the last partial group defined low bits. Even a 45-byte read
                // leaves room for them, since readBuffer holds 63.
                readBuffer[read + 1] = 0;

                writeBuffer[0] = (byte)(read + 32);
                blockPosition = 0;
                writeIndex = 1;
                for (; blockPosition < read; blockPosition += 3)
                {
                    int value = (readBuffer[blockPosition] >> 2);
                    writeBuffer[writeIndex++] = (byte)((value == 0) ? (char)0x60 : (value + 0x20));
                    value = ((readBuffer[blockPosition] & 3) << 4) | ((readBuffer[blockPosition + 1] & 0xff) >> 4);
                    writeBuffer[writeIndex++] = (byte)((value == 0) ? (char)0x60 : (value + 0x20));
                    value = ((readBuffer[blockPosition + 1] & 15) << 2) | ((readBuffer[blockPosition + 2] & 0xff) >> 6);
                    writeBuffer[writeIndex++] = (byte)((value == 0) ? (char)0x60 : (value + 0x20));
                    value = readBuffer[blockPosition + 2] & 0x3f;
                    writeBuffer[writeIndex++] = (byte)((value == 0) ? (char)0x60 : (value + 0x20));
                }
                writeBuffer[writeIndex++] = 0x0d;
                writeBuffer[writeIndex++] = 0x0a;
                // A full 45-byte line uses 1 + 60 + 2 = 63 bytes of writeBuffer.
                output.Write(writeBuffer, 0, writeIndex);
            }

            output.Write(ByteArrayHelper.GetBytes("`\r\nend\r\n"));
        }

        /// <summary>
        /// Decodes lines from the readBuffer window that ReadUuHeader left behind, until a line
        /// starts with a backtick, the zero-length marker. Each pass decodes one line, skips LF or
        /// CRLF, shifts the rest of the window forward and refills the bytes used. Any exception
        /// inside, including one from output, becomes protocol error 1.
        /// </summary>
        internal void DecodeUu()
        {
            int length, c1, c2, c3, c4;
            int minLength = 32767;
            bool lastLine = false;
            try
            {
                while (readBuffer[0] != 0x60)
                {
                    length = readBuffer[0] - 0x20;
                    // The first line's length is taken as the normal length. A later, shorter line
                    // counts as the last data line, so the next end of input stops the loop at
                    // once.
                    if (length < minLength)
                    {
                        if (minLength == 32767)
                        {
                            minLength = length;
                        }
                        else
                        {
                            lastLine = true;
                        }
                    }

                    blockPosition = 1;
                    writeIndex = 0;
                    // Each four characters give three bytes, so writeIndex can pass length by up
                    // to two; only length bytes are written. A backtick counts as value 0.
                    while (writeIndex < length)
                    {
                        c1 = (readBuffer[blockPosition++]);
                        c1 = (c1 == 0x60 ? 0 : (c1 - 0x20));
                        c2 = (readBuffer[blockPosition++]);
                        c2 = (c2 == 0x60 ? 0 : (c2 - 0x20));

                        writeBuffer[writeIndex++] = (byte)((c1 << 2) + (c2 >> 4));

                        c3 = (readBuffer[blockPosition++]);
                        c3 = (c3 == 0x60 ? 0 : (c3 - 0x20));
                        writeBuffer[writeIndex++] = (byte)((c2 << 4) + (c3 >> 2));

                        c4 = (readBuffer[blockPosition++]);
                        c4 = (c4 == 0x60 ? 0 : (c4 - 0x20));
                        writeBuffer[writeIndex++] = (byte)((c3 << 6) + c4);
                    }

                    output.Write(writeBuffer, 0, length);
                    // eliminate CR/LF/CRLF
                    if (readBuffer[blockPosition] == 10)
                    {
                        blockPosition++;
                    }
                    else if (readBuffer[blockPosition] == 13 && readBuffer[blockPosition + 1] == 10)
                    {
                        blockPosition += 2;
                    }

                    // blockPosition now counts the bytes consumed. A full 63-byte line leaves
                    // nothing to shift, and the whole window is refilled.
                    if (blockPosition < 63)
                    {
                        // There are some bytes left to copy back into the buffer.
                        ArrayUtil.C(readBuffer, blockPosition, readBuffer, 0, 63 - blockPosition);
                    }

                    int read = input.Read(readBuffer, 63 - blockPosition, blockPosition);
                    UpdateProgress();
                    // Short reads are repeated, each one filling further toward the end of the
                    // window.
                    while (read > 0 && read < blockPosition)
                    {
                        blockPosition -= read;
                        read = input.Read(readBuffer, 63 - blockPosition, blockPosition);
                        UpdateProgress();
                    }
                    // The first end of input still lets the bytes left in the window be decoded as
                    // one more line. A second end of input, or an end after a short line, stops
                    // the loop.
                    if (read <= 0)
                    {
                        if (lastLine) {
                            break;
                        }
                        lastLine = true;
                    }
                }
            }
            catch (System.Exception)
            {
                throw new ServiceException(1, "Protocol error.");
            }
        }

        /// <summary>
        /// Tab and printable ASCII except = pass as they are. Everything else, including CR, LF and
        /// =, is escaped.
        /// </summary>
        private static bool IsQuotedPrintableSafe(int c)
        {
            return (c >= 32 && c <= 60) || (c >= 62 && c <= 126) || c == '\t';
        }

        /// <summary>
        /// Writes the current line with CRLF and switches writeBuffer to the other line buffer. A
        /// line over 76 bytes is cut at the first = found from index 73 on, so an escape is never
        /// split, or at 75 otherwise, and gets a soft-break =; the tail moves to the next buffer. A
        /// shorter line has a trailing space or tab rewritten as =20 or =09.
        /// </summary>
        void FlushQuotedPrintableLine()
        {
            int length = 75;

            lineBufferIndex = 1 - lineBufferIndex;
            byte[] next = lineBuffers[lineBufferIndex];

            if (writeIndex > 76)
            {
                // A = here always starts an escape, because a literal = is itself escaped. With
                // writeIndex 78 and = at 74, the line is 74 bytes plus =, and the 4 bytes from 74
                // on move to the next buffer.
                for (int j = 73; j < writeIndex - 2; j++)
                {
                    if (writeBuffer[j] == '=')
                    {
                        length = j;
                        break;
                    }
                }

                writeIndex -= length;
                ArrayUtil.C(writeBuffer, length, next, 0, writeIndex);
                writeBuffer[length++] = (byte)'=';
            }
            else if (writeIndex > 0)
            {
                length = writeIndex;
                writeIndex = 0;

                byte last = writeBuffer[length - 1];
                if (last == (byte)' ' || last == (byte)'\t')
                {
                    writeBuffer[length - 1] = (byte)'=';
                    writeBuffer[length++] = (byte)upperHexTable[((last >> 4) & 0x0f)];
                    writeBuffer[length++] = (byte)upperHexTable[last & 0x0f];
                }
            }
            else
            {
                // An empty line still gets its CRLF, so blank input lines survive.
                length = 0;
            }

            writeBuffer[length++] = 0x0d;
            writeBuffer[length++] = 0x0a;
            output.Write(writeBuffer, 0, length);

            writeBuffer = next;            // switch buffers
        }

        /// <summary>
        /// Reads one byte at a time. A CR followed by LF ends the line through
        /// FlushQuotedPrintableLine; any other byte is copied or escaped as = plus two upper-case
        /// hex digits, so = becomes =3D. The line is flushed once it passes 76 bytes, and whatever
        /// is left at the end is written without CRLF.
        /// </summary>
        internal void EncodeQuotedPrintable()
        {
            int c = input.ReadByte();
            // next holds 0x0a while no byte is waiting. After a CR not followed by LF, it holds
            // the byte read ahead, which becomes c on the next pass instead of a fresh read.
            int next = 0x0a;

            writeIndex = 0;

            while (c != -1)
            {
                if (c == 0x0d)
                {
                    if ((next = input.ReadByte()) == 0x0a)
                    {
                        UpdateProgress();
                        FlushQuotedPrintableLine();
                        c = input.ReadByte();
                        UpdateProgress();
                        continue;   // without using original c
                    }
                }

                if (IsQuotedPrintableSafe(c))
                {
                    writeBuffer[writeIndex++] = (byte)c;
                }
                else
                {
                    writeBuffer[writeIndex++] = (byte)'=';
                    writeBuffer[writeIndex++] = (byte)upperHexTable[(c >> 4) & 0x0f];
                    writeBuffer[writeIndex++] = (byte)upperHexTable[c & 0x0f];
                }

                if (writeIndex > 76)
                {
                    FlushQuotedPrintableLine();
                }
                if (next == 0x0a)
                {
                    c = input.ReadByte();
                }
                else
                {
                    c = next;
                }
                UpdateProgress();

                next = 0x0a;
            }

            // Leftover text after the last CRLF is written as it stands, without the
            // trailing-space rewrite or a line end.
            if (writeIndex > 0) {
                output.Write(writeBuffer, 0, writeIndex);
            }
        }

        internal void DecodeQuotedPrintable()
        {
            DecodeQuotedPrintable(false);
        }

        /// <summary>
        /// Copies bytes as they are and decodes = escapes: two hex digits give one byte, so =e9
        /// gives 0xE9, and = followed by CRLF writes nothing. Malformed escapes are protocol error
        /// 1; with lenient true they are written out as they came instead. A = as the very last
        /// byte of input is dropped.
        /// </summary>
        internal void DecodeQuotedPrintable(bool lenient)
        {
            int c;
            byte[] hex = new byte[2];

            while ((c = input.ReadByte()) != -1)
            {
                UpdateProgress();
                if (c == (byte)'=')
                {
                    int next = 0;
                    if ((next = input.ReadByte()) == -1) return;
                    UpdateProgress();
                    // After a doubled =, the next two bytes must be CRLF, and the byte after them
                    // is then taken as the first digit of an escape.
                    if (next == (byte)'=')
                    {
                        int read = input.ReadFully(hex);
                        UpdateProgress();
                        try
                        {
                            if (read != 2)
                            {
                                throw new ServiceException(1, "Protocol error.");
                            }
                            if (hex[0] == 0x0d && hex[1] == 0x0a)
                            {
                                if ((next = input.ReadByte()) == -1) {
                                    throw new ServiceException(1, "Protocol error.");
                                }
                                UpdateProgress();
                            }
                            else
                            {
                                throw new ServiceException(1, "Protocol error.");
                            }
                        }
                        catch (ServiceException ex)
                        {
                            // Only errors whose g() equals 1 are written out in lenient mode;
                            // others are rethrown.
                            if (lenient && ex.g() == 1)
                            {
                                output.Write(c);
                                output.Write(next);
                                output.Write(hex, 0, read);
                                continue;
                            }
                            throw ex;
                        }
                    }

                    hex[0] = (byte)next;
                    if ((next = input.ReadByte()) == -1)
                    {
                        if (lenient)
                        {
                            output.Write(ByteArrayHelper.EncodeText("="));
                            output.Write(hex, 0, 1);
                            return;
                        }
                        throw new ServiceException(1, "Protocol error.");
                    }

                    hex[1] = (byte)next;
                    UpdateProgress();

                    if (hex[0] == 0x0d && hex[1] == 0x0a)	// Ignore hard line break
                    {
                    }
                    else if (((hex[0] >= 48 && hex[0] <= 57) ||
                            (hex[0] >= 65 && hex[0] <= 70) || (hex[0] >= 97 && hex[0] <= 102)) &&
                            ((hex[1] >= 48 && hex[1] <= 57) ||
                            (hex[1] >= 65 && hex[1] <= 70) || (hex[1] >= 97 && hex[1] <= 102)))
                    {
                        // Digit values use the same offsets as HexToBytes: above 0x60 subtract
                        // 0x57, above 0x40 subtract 0x37, otherwise subtract 0x30.
                        int value = (byte)((hex[0] - (hex[0] > 0x60 ? 0x57 : (hex[0] > 0x40 ? 0x37 : 0x30))) << 4) & 0xf0;
                        value |= (byte)((hex[1] - (hex[1] > 0x60 ? 0x57 : (hex[1] > 0x40 ? 0x37 : 0x30))) & 0x0f);
                        output.Write(value);
                    }
                    else
                    {
                        if (lenient)
                        {
                            output.Write(ByteArrayHelper.EncodeText("="));
                            output.Write(hex);
                        }
                        else {
                            throw new ServiceException(1, "Protocol error.");
                        }
                    }
                }
                else
                {
                    output.Write(c);
                }
            }
        }

        /// <summary>
        /// Hashes input.BaseStream in one call, so UpdateProgress is not called. The 16, 20 or
        /// 32-byte digest of MD5, SHA1 or SHA-256 is written as 32, 40 or 64 hex characters when
        /// encodeHash is on, or as raw bytes otherwise. Any failure is wrapped in a
        /// ServiceException.
        /// </summary>
        internal void ComputeDigest(string algorithm)
        {
            try
            {
                var hash = HashFactory.GetHashAlgorithm(algorithm);
                byte[] digest = hash.ComputeHash(input.BaseStream);

                if (encodeHash)
                {
                    byte[] hex = ToHex(digest, upperCaseHex);
                    output.Write(hex, 0, hex.Length);
                }
                else
                {
                    output.Write(digest, 0, digest.Length);
                }
            }
            catch (System.Exception ex)
            {
                throw new ServiceException(ex);
            }
        }

        public void SetUpperCaseHex(bool value)
        {
            upperCaseHex = value;
        }

        /// <summary>
        /// hexBuffer is twice the read buffer, so WriteHex never has to shorten a chunk.
        /// </summary>
        void EncodeHex()
        {
            try
            {
                byte[] buffer = new byte[4096];
                byte[] hexBuffer = new byte[buffer.Length * 2];
                int read = 0;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    UpdateProgress();
                    read = WriteHex(buffer, 0, hexBuffer, 0, read, upperCaseHex);
                    output.Write(hexBuffer, 0, read);
                }
            }
            catch (System.Exception ex)
            {
                throw new ServiceException(ex);
            }
        }

        public static byte[] ToHex(byte[] data, bool upper)
        {
            return ToHex(data, 0, data.Length, upper);
        }
        
        /// <summary>
        /// count is cut to what data holds after offset; the result has two characters per byte.
        /// </summary>
        public static byte[] ToHex(byte[] data, int offset, int count, bool upper)
        {
            if (offset + count > data.Length)
            {
                count = data.Length - offset;
            }
            byte[] result = new byte[count * 2];
            WriteHex(data, offset, result, 0, count, upper);
            return result;
        }

        /// <summary>
        /// Clamps count to the bytes left in source and to the room in target, then writes two
        /// digits per byte and returns the number of characters written. With a 5-byte target and
        /// count 3, only 2 bytes fit, so it writes and returns 4.
        /// </summary>
        public static int WriteHex(byte[] source, int offset, byte[] target, int targetOffset, int count, bool upper)
        {
            if (offset + count > source.Length)
            {
                count = source.Length - offset;
            }
            if (targetOffset + count * 2 > target.Length)
            {
                count = (target.Length - targetOffset) / 2;
            }
            char[] table = upper ? upperHexTable : lowerHexTable;
            for (int end = offset + count; offset < end; offset++)
            {
                byte b = source[offset];
                target[targetOffset++] = (byte)(table[(b >> 4) & 0x0f]);
                target[targetOffset++] = (byte)(table[b & 0x0f]);
            }
            return count * 2;
        }

        void DecodeHex()
        {
            DecodeHexStream(input, output, this);
        }

        public static byte[] FromHex(byte[] data)
        {
            return FromHex(data, 0, data.Length);
        }
        
        /// <summary>
        /// Runs DecodeHexStream between an in-memory source and a collector, with no progress
        /// reporting, and returns Y() of the collector. The collector is closed afterwards, and
        /// IOException from Close is ignored.
        /// </summary>
        public static byte[] FromHex(byte[] data, int offset, int count)
        {
            ByteCollector collector = new ByteCollector();
            ByteSource source = new ByteSource(data, offset, count);
            try
            {
                DecodeHexStream(source, collector, null);
                return collector.Y();
            }
            finally
            {
                try
                {
                    collector.Close();
                }
                catch (System.IO.IOException) { }
            }
        }
        
        /// <summary>
        /// Decodes hex text in chunks of up to 4096 characters, and a chunk of odd length fails.
        /// Every exception, that failure included, is passed to a new ServiceException. Progress is
        /// reported only when a codec is given.
        /// </summary>
        public static void DecodeHexStream(Stream2 source, Stream2 target, TextCodec codec)
        {
            try
            {
                int read = 0;
                byte[] buffer = new byte[4096];
                byte[] decoded = new byte[buffer.Length / 2];
                while ((read = source.ReadFully(buffer)) > 0)
                {
                    if ((read % 2) != 0)
                    {
                        throw new ServiceException(1, "Invalid HEX-encoded data.");
                    }
                    if (codec != null)
                    {
                        codec.UpdateProgress();
                    }
                    int length = HexToBytes(buffer, 0, decoded, 0, read);
                    target.Write(decoded, 0, length);
                }
            }
            catch (System.Exception ex)
            {
                throw new ServiceException(ex);
            }
        }

        /// <summary>
        /// Turns each pair of characters into one byte by offset arithmetic; for example, 1F gives
        /// 0x10 from 1 and 15 from F. Characters are not checked against the hex digit set, so
        /// callers must supply digits.
        /// </summary>
        static int HexToBytes(byte[] source, int offset, byte[] target, int targetOffset, int count)
        {
            int j = 0;
            int c = 0;
            for (int i = 0; i < count; i += 2, j++)
            {
                c = source[offset + i];
                target[targetOffset + j] = (byte)(((c - (c > 0x60 ? 0x57 : (c > 0x40 ? 0x37 : 0x30))) << 4) & 0xf0);
                c = source[offset + i + 1];
                target[targetOffset + j] |= (byte)((c - (c > 0x60 ? 0x57 : (c > 0x40 ? 0x37 : 0x30))) & 0x0f);
            }
            return j;
        }
        
        /// <summary>
        /// Decodes the two characters at offset into a single byte.
        /// </summary>
        public static byte HexByte(byte[] data, int offset)
        {
            byte[] result = new byte[1];
            HexToBytes(data, offset, result, 0, 2);
            return result[0];
        }

        /// <summary>
        /// Gathers the whole input, decodes it as UTF-8 and replaces entities between &amp; and ;.
        /// Numeric entities are read in decimal, or in hex after #x or #X; the named ones handled
        /// are lt, gt, apos, quot and amp. Unknown names are kept as &amp;name;, and an &amp; with
        /// no closing ; before the end is written back with its text.
        /// </summary>
        void DecodeXml()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;

            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }

            string text = ByteArrayHelper.GetUtf8String(collector.ToArray());
            CharBuffer result = new CharBuffer();
            CharBuffer entity = new CharBuffer();

            bool inEntity = false;
            for (int idx = 0; idx < text.Length; idx++)
            {
                char c = text[idx];
                if (inEntity)
                {
                    if (c == ';')
                    {
                        string name = entity.GetText();                        
                        if (name.StartsWith("#", StringComparison.Ordinal))
                        {
                            // Both &#x41; and &#65; give A. A decimal number that int.Parse
                            // rejects, or a code point that ConvertFromUtf32 rejects, throws an
                            // exception that Execute passes through unchanged.
                            int code = name.StartsWith("#x", StringComparison.OrdinalIgnoreCase) ? StringUtil2.ParseHexInt(ByteArrayHelper.SubstringFrom(name, 2)) : int.Parse(ByteArrayHelper.SubstringFrom(name, 1));
                            result.Append(FromCodePoint(code));
                        }
                        else if (ByteArrayHelper.AreEqual(name, "lt"))
                        {
                            result.Append('<');
                        }
                        else if (ByteArrayHelper.AreEqual(name, "gt"))
                        {
                            result.Append('>');
                        }
                        else if (ByteArrayHelper.AreEqual(name, "apos"))
                        {
                            result.Append('\'');
                        }
                        else if (ByteArrayHelper.AreEqual(name, "quot"))
                        {
                            result.Append('\"');
                        }
                        else if (ByteArrayHelper.AreEqual(name, "amp"))
                        {
                            result.Append('&');
                        }
                        else if (ByteArrayHelper.AreEqual(name, "gt"))
                        {
                            result.Append('>');
                        }
                        else
                        {
                            result.Append("&" + name + ";");
                        }
                        inEntity = false;
                        entity.SetLength(0);   // reinit
                    }					
                    else
                    {
                        entity.Append(c);
                    }
                }
                else
                {
                    if (c == '&')
                    {
                        inEntity = true;
                    }
                    else
                    {
                        result.Append(c);
                    }
                }
            }

            if (inEntity) result.Append("&" + entity.GetText());

            output.Write(TextConverter.GetBytes(result.GetText()));
        }

        /// <summary>
        /// Gathers the whole input as text and writes nothing if TextConverter.GetString gives
        /// null. It escapes the five markup characters and every character above 127 as a decimal
        /// reference; tab, LF, CR and other ASCII pass as they are.
        /// </summary>
        void EncodeXml()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;
            
            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }

            string text = TextConverter.GetString(collector.ToArray());            
            if (text == null) return;
            CharBuffer result = new CharBuffer(text.Length);
            
            for (int idx = 0; idx < text.Length; idx++)
            {
                char c = text[idx];
                if (c > 127)
                {
                    // Characters up to 255, and a final character, are written by their own code;
                    // for example, é becomes &#233;. A surrogate pair becomes one reference for
                    // the combined code point, so U+1F600 becomes &#128512;, while an unpaired
                    // surrogate keeps its own code.
                    if (c < 256 || idx >= text.Length - 1)
                    {
                        result.Append("&#" + ((int)c).ToString() + ";");
                    }
                    else if (idx < text.Length - 1)
                    {
                        char next = text[idx + 1];
                        if (char.IsSurrogatePair(c, next))
                        {
                            result.Append("&#" + ToCodePoint(c, next) + ";");
                            idx++;
                        }
                        else
                        {
                            result.Append("&#" + ((int)c).ToString() + ";");
                        }
                    }
                }
                else
                {
                    if (c == '\t' || c == '\n' || c == '\r')
                    {
                        result.Append(c);
                    }
                    else
                    {
                        switch (c)
                        {
                            case '<':
                                result.Append("&lt;");
                                break;
                            case '>':
                                result.Append("&gt;");
                                break;
                            case '\'':
                                result.Append("&apos;");
                                break;
                            case '\"':
                                result.Append("&quot;");
                                break;
                            case '&':
                                result.Append("&amp;");
                                break;
                            default:
                                result.Append(c);
                                break;
                        }
                    }
                }
            }
            output.Write(ByteArrayHelper.GetBytes(result.GetText()));
        }

        static int ToCodePoint(char high, char low)
        {
            return char.ConvertToUtf32(high, low);
        }

        static string FromCodePoint(int codePoint)
        {
            return char.ConvertFromUtf32(codePoint);
        }

        /// <summary>
        /// Reads UTF-8 bytes and writes the same text re-encoded with
        /// ByteArrayHelper.DefaultEncoding().
        /// </summary>
        void DecodeUtf8()
        {
            byte[] buffer = new byte[2048];
            int read;
            // a character split between two chunks is kept by the decoder until its last bytes come
            System.Text.Decoder decoder = System.Text.Encoding.UTF8.GetDecoder();

            while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
            {
                UpdateProgress();
                char[] chars = new char[decoder.GetCharCount(buffer, 0, read, false)];
                decoder.GetChars(buffer, 0, read, chars, 0, false);
                byte[] converted = ByteArrayHelper.DefaultEncoding().GetBytes(chars);
                output.Write(converted, 0, converted.Length);
            }
            // The final zero-length call with flush set emits whatever the decoder still holds
            // from an incomplete sequence at the end of input.
            char[] rest = new char[decoder.GetCharCount(buffer, 0, 0, true)];
            decoder.GetChars(buffer, 0, 0, rest, 0, true);
            byte[] last = ByteArrayHelper.DefaultEncoding().GetBytes(rest);
            output.Write(last, 0, last.Length);
        }

        /// <summary>
        /// Reads bytes in ByteArrayHelper.DefaultEncoding() and writes them as UTF-8, the reverse
        /// of DecodeUtf8.
        /// </summary>
        void EncodeUtf8()
        {
            byte[] buffer = new byte[2048];
            int read;
            // a character split between two chunks is kept by the decoder until its last bytes come
            System.Text.Decoder decoder = ByteArrayHelper.DefaultEncoding().GetDecoder();
            while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
            {
                UpdateProgress();
                char[] chars = new char[decoder.GetCharCount(buffer, 0, read, false)];
                decoder.GetChars(buffer, 0, read, chars, 0, false);
                byte[] converted = System.Text.Encoding.UTF8.GetBytes(chars);
                output.Write(converted, 0, converted.Length);
            }
            char[] rest = new char[decoder.GetCharCount(buffer, 0, 0, true)];
            decoder.GetChars(buffer, 0, 0, rest, 0, true);
            byte[] last = System.Text.Encoding.UTF8.GetBytes(rest);
            output.Write(last, 0, last.Length);
        }

        /// <summary>
        /// Gathers the whole input as text and writes its Punycode form; null text writes nothing.
        /// </summary>
        void EncodePunycodeStream()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;

            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }

            string text = TextConverter.GetString(collector.ToArray());
            if (text == null) return;
            // Encoder
            string encoded = EncodePunycode(text);

            output.Write(TextConverter.GetBytes(encoded));
        }

        /// <summary>
        /// Gathers the whole input as text and writes it decoded from Punycode; null text writes
        /// nothing.
        /// </summary>
        void DecodePunycodeStream()
        {
            ByteComparer collector = new ByteComparer();
            byte[] buffer = new byte[1000];
            int read;
            while ((read = input.ReadFully(buffer)) != -1)
            {
                UpdateProgress();
                collector.q(buffer, 0, read);
            }

            string text = TextConverter.GetString(collector.ToArray());
            if (text == null) return;

            string decoded = DecodePunycode(text);            
            output.Write(TextConverter.GetBytes(decoded));
        }

        /// <summary>
        /// Bootstring encoding over UTF-16 chars with base 36, initial n 128 and bias 72.
        /// Characters below 128 are copied first, followed by - when there are any; then each other
        /// code, lowest first, is sent as a variable-length delta in base-36 digits. For example,
        /// bücher gives bcher-kva. Surrogate halves count as separate codes, and delta overflow
        /// throws error 202.
        /// </summary>
        public static string EncodePunycode(string text)
        {
            if (ByteArrayHelper.IsNullOrEmpty(text)) return "";

            TextBuffer result = new TextBuffer();
            int n = 128;
            int bias = 72;
            for (int idx = 0; idx < text.Length; idx++)
            {
                if (text[idx] < 128)
                {
                    result.Append(text[idx]);
                }
            }

            int handled, basicCount;
            handled = basicCount = result.Length();
            if (basicCount > 0) result.Append('-');

            int delta = 0;
            while (handled < text.Length)
            {
                int next = int.MaxValue;
                for (int j = 0; j < text.Length; j++)
                {
                    if (text[j] >= n && text[j] < next) next = text[j];
                }
                // Makes sure (next - n) * (handled + 1) cannot push delta past int.MaxValue before
                // it is added.
                if (next - n > (int.MaxValue - delta) / (handled + 1)) throw new ServiceException(202, "Punycode overflow");
                delta += (next - n) * (handled + 1);
                n = next;
                for (int j = 0; j < text.Length; j++)
                {
                    if (text[j] < n)
                    {
                        if ((++delta) == 0) throw new ServiceException(202, "Punycode overflow");
                    }
                    if (text[j] == n)
                    {
                        int q = delta;
                        // Writes delta as digits whose thresholds t are clamped between 1 and 26
                        // from bias. For ü in bücher, delta 745 gives the digits k, v and a.
                        for (int k = 36; ; k += 36)
                        {
                            int t = k <= bias ? 1 : k >= bias + 26 ? 26 : k - bias;
                            if (q < t)
                            {
                                break;
                            }
                            result.Append(EncodeDigit(t + (q - t) % (36 - t)));
                            q = (q - t) / (36 - t);
                        }
                        result.Append(EncodeDigit(q));
                        // bias is recomputed after each code. The first code after the basic ones
                        // uses the stronger first-time damping in Adapt.
                        bias = Adapt(delta, handled + 1, handled == basicCount);
                        delta = 0;
                        handled++;
                    }
                }
                delta++;
                n++;
            }
            return result.GetText();
        }

        /// <summary>
        /// Reverses EncodePunycode. Characters before the last - are copied and must be below 128;
        /// then each group of digits gives a delta that sets both the next code and its insert
        /// position, so bcher-kva gives bücher. A missing digit, a character that is not a letter
        /// or digit, or arithmetic overflow throws error 202.
        /// </summary>
        public static string DecodePunycode(string text)
        {
            if (ByteArrayHelper.IsNullOrEmpty(text)) return "";

            CharBuffer result = new CharBuffer();
            int n = 128;
            int bias = 72;

            int lastDash, pos;
            lastDash = pos = 0;
            for (; pos < text.Length; pos++)
            {
                if (text[pos] == '-') lastDash = pos;
            }
            for (pos = 0; pos < lastDash; ++pos) {
                if (text[pos] >= 128) throw new ServiceException(202, "Invalid input.");
                result.Append(text[pos]);
            }

            // With no -, the whole text is digits. A - at index 0 also leaves lastDash at 0, so it
            // is read as a digit and rejected.
            int inputPos = lastDash > 0 ? lastDash + 1 : 0;
            for (pos = 0; inputPos < text.Length; )
            {
                int oldPos = pos;
                for (int weight = 1, k = 36;
                     ;
                     k += 36)
                {  /* read one digit */
                    if (inputPos >= text.Length) throw new ServiceException(202, "Invalid input."); /* end reached */
                    int digit = DecodeDigit(text[inputPos++]);
                    if (digit >= 36) throw new ServiceException(202, "Invalid input.");
                    if (digit > (int.MaxValue - pos) / weight) throw new ServiceException(202, "Punycode overflow");
                    pos += digit * weight;
                    int t = k <= bias ? 1 : k >= bias + 26 ? 26 : k - bias;
                    if (digit < t)
                    {
                        break;
                    }
                    if (weight > int.MaxValue / (36 - t)) throw new ServiceException(202, "Punycode overflow");
                    weight *= (36 - t);
                }
                // pos / (length + 1) advances the code, and the remainder is the index where it is
                // inserted, since each insertion lengthens the text by one.
                bias = Adapt(pos - oldPos, result.GetLength() + 1, oldPos == 0);
                if (pos / (result.GetLength() + 1) > int.MaxValue - n) throw new ServiceException(202, "Punycode overflow");
                n += pos / (result.GetLength() + 1);
                pos %= (result.GetLength() + 1);
                result.Insert(pos, new char[] { ((char)n) });
                pos++;
            }
            return result.GetText();
        }

        /// <summary>
        /// Letters of either case give 0 to 25, and 0 to 9 give 26 to 35. Anything else gives 36,
        /// which the caller rejects.
        /// </summary>
        static int DecodeDigit(int c)
        {
            if (c >= 48 && c <= 57) return c - 48 + 26;
            if (c >= 97 && c <= 122) return c - 97;
            if (c >= 65 && c <= 90) return c - 65;
            return 36;
        }

        /// <summary>
        /// Digits 0 to 25 become lower-case letters, and 26 to 35 become 0 to 9.
        /// </summary>
        static char EncodeDigit(int digit)
        {
            if (digit > 25) return (char)(digit - 26 + 48);
            return (char)(digit + 97);
        }

        /// <summary>
        /// Recomputes bias from the last delta. The delta is divided by 700 on the first call and
        /// halved after that, then grown by delta / numPoints and divided by 35 while above 455.
        /// For delta 745, 6 points and the first call, this gives 1, then 1, and a bias of 0.
        /// </summary>
        static int Adapt(int delta, int numPoints, bool firstTime)
        {
            delta = firstTime ? delta / 700 : delta >> 1;
            delta += delta / numPoints;
            int k = 0;
            for (k = 0; delta > 455; k += 36)
            {
                delta /= 35;
            }
            return k + 36 * delta / (delta + 38);
        }

        /// <summary>
        /// Decodes UTF-7 from input to output when text is null, or from text into the returned
        /// string otherwise. Outside a run, bytes are copied with their top bit cleared. The start
        /// marker opens a base64 run that ends at -, at end of input or at any character outside
        /// the alphabet, and the run is decoded as big-endian UTF-16, so Hi+AKM- gives Hi£. An
        /// empty run, as in +-, stands for the marker itself.
        /// </summary>
        internal string DecodeUtf7(string text)
        {
            byte[] markers = { (byte)'+', (byte)'-' };
            if (useModifiedUtf7) markers[0] = (byte)'&';

            CharBuffer result = new CharBuffer();
            ByteComparer base64 = new ByteComparer();
            int c;
            bool inBase64 = false;
            ByteCollector decoded = new ByteCollector();
            Stream2 source = input;
            bool useStreams = true;
            if (text != null)
            {
                useStreams = false;
                source = new ByteSource(ByteArrayHelper.GetBytes(text));
            }
            while (true)
            {
                if (useStreams) UpdateProgress();
                c = source.ReadByte();
                if (c < 0 && !inBase64) return result.GetText();

                byte b = (byte)(c & 0x7f);
                // Inside a run, = is not accepted because its table value 99 is not below 64. It
                // therefore ends the run and is written out like any other non-base64 character.
                if (!inBase64 && b == markers[0])
                {
                    inBase64 = true;
                    base64.Clear();
                }
                else if (inBase64 && (c < 0 || b == markers[1] || !(base64DecodeTable[b] >= 0 && base64DecodeTable[b] < 64 || useModifiedUtf7 && b == (byte)',')))
                {
                    // '-' is dropped; the end of input or any other non-base64 char also ends the run and is kept
                    inBase64 = false;
                    if (base64.GetCount() == 0)
                    {
                        if (useStreams) output.Write(markers[0]); else result.Append((char)(markers[0] & 0xff));
                    }
                    else
                    {
                        // The run is padded with = to a multiple of four, so DecodeBase64Stream
                        // sees whole groups.
                        while ((base64.GetCount() % 4) != 0)
                        {
                            base64.Od(61 /* (byte)'=' */);
                        }
                        ByteSource encoded = new ByteSource(base64.ToArray());
                        decoded.M();
                        DecodeBase64Stream(encoded, decoded, false);
                        byte[] bytes = decoded.Y();
                        CharBuffer chars = new CharBuffer();
                        // Each two decoded bytes form one char, high byte first.
                        for (int j = 0; j < bytes.Length; j += 2)
                        {
                            chars.Append((char)(((bytes[j] & 0xff) << 8) | bytes[j + 1] & 0xff));
                        }
                        if (useStreams) output.Write(ByteArrayHelper.GetBytes(chars.GetText())); else result.Append(chars.GetText());
                    }
                    if (c < 0) return result.GetText();
                    if (b != markers[1]) { if (useStreams) output.Write(b); else result.Append((char)(b & 0xff)); }
                }
                else
                {
                    if (inBase64 == false)
                    {
                        if (useStreams) output.Write(b); else result.Append((char)(b & 0xff));
                    }
                    else
                    {
                        if (useModifiedUtf7 && b == (byte)',')
                        {
                            b = (byte)'/';
                        }
                        base64.Od(b);
                    }
                }
            }
        }

        /// <summary>
        /// Encodes from text, or from the whole input when text is null, one UTF-16 char at a time.
        /// Chars with a nonzero high byte, and ASCII outside the directly written set, are gathered
        /// in pending; each directly written char first flushes pending as a base64 run. The marker
        /// is written as the two bytes +- or &amp;-, which DecodeUtf7 reads back as the marker.
        /// </summary>
        internal string EncodeUtf7(string text)
        {
            ByteComparer collector = new ByteComparer();
            ByteComparer result = new ByteComparer();
            string source;
            bool useStreams;
            if (text != null)
            {
                source = text;
                useStreams = false;
            }
            else
            {
                byte[] buffer = new byte[1000];
                int read;
                while ((read = input.ReadFully(buffer)) != -1)
                {
                    UpdateProgress();
                    collector.q(buffer, 0, read);
                }
                source = TextConverter.GetString(collector.ToArray());
                useStreams = true;
            }
            if (source == null) return result.ToRawString();

            byte[] markers = new byte[] { (byte)'+', (byte)'-' };
            if (useModifiedUtf7) markers[0] = (byte)'&';
            byte[] pair = new byte[2];
            ByteComparer pending = new ByteComparer();
            for (int idx = 0; idx < source.Length; idx++)
            {
                pair[0] = (byte)(source[idx] >> 8);
                pair[1] = (byte)(source[idx]);
                // Modified UTF-7 writes all printable ASCII directly. The standard form writes
                // only the listed ASCII ranges, plus space, tab, CR and LF in the branch after
                // that.
                if (pair[0] != 0)
                {
                    pending.OG(pair);
                }
                else if (pair[1] == markers[0])
                {
                    if (useStreams)
                    {
                        output.Write(FlushUtf7(pending, markers));
                        output.Write(markers);
                    }
                    else
                    {
                        result.OG(FlushUtf7(pending, markers));
                        result.OG(markers);
                    }
                }
                else if (useModifiedUtf7 ? (pair[1] >= 32 && pair[1] <= 126) :
                    (pair[1] >= 39 && pair[1] <= 41 || pair[1] >= 44 && pair[1] <= 58 || pair[1] == 63 ||
                    pair[1] >= 65 && pair[1] <= 90 || pair[1] >= 97 && pair[1] <= 122))
                {
                    if (useStreams)
                    {
                        output.Write(FlushUtf7(pending, markers));
                        output.Write(pair[1]);
                    }
                    else
                    {
                        result.OG(FlushUtf7(pending, markers));
                        result.Od((ushort)(pair[1] & 0xff));
                    }
                }
                else if (!useModifiedUtf7 && (pair[1] == 32 || pair[1] == 9 || pair[1] == 13 || pair[1] == 10))
                {
                    if (useStreams)
                    {
                        output.Write(FlushUtf7(pending, markers));
                        output.Write(pair[1]);
                    }
                    else
                    {
                        result.OG(FlushUtf7(pending, markers));
                        result.Od((ushort)(pair[1] & 0xff));
                    }
                }
                else
                {
                    pending.OG(pair);
                }
            }
            if (useStreams)
            {
                output.Write(FlushUtf7(pending, markers));
            }
            else
            {
                result.OG(FlushUtf7(pending, markers));
            }
            return result.ToRawString();
        }

        /// <summary>
        /// Turns the pending UTF-16 bytes into the marker, unpadded base64 and -, changes / to , in
        /// the modified form, and clears pending. With nothing pending it returns no bytes. For £,
        /// the bytes 0x00 0xA3 give +AKM-.
        /// </summary>
        private byte[] FlushUtf7(ByteComparer pending, byte[] markers)
        {
            if (pending == null || pending.GetCount() <= 0) return StringUtil.EmptyBytes;
            ByteSource source = new ByteSource(pending.ToArray());
            ByteCollector target = new ByteCollector();
            target.Write(markers[0]);
            EncodeBase64Stream(source, target, false, false, false);
            target.Write(markers[1]);
            byte[] encoded = target.Y();
            if (useModifiedUtf7)
            {
                for (int j = 0; j < encoded.Length; j++)
				{
					if (encoded[j] == '/') encoded[j] = (byte)',';
				}
            }
            pending.Clear();
            return encoded;
        }

        /// <summary>
        /// Maps the first dash-separated part of hmacAlgorithm to a keyed hash name: SHA1, MD5 and
        /// RIPEMD160 directly, and SHA only with exactly two parts, the second being 224, 256, 384
        /// or 512. A part after the name shortens the MAC to that many bits, so SHA1-80 keeps 10 of
        /// the 20 bytes. The MAC is written as raw bytes, and every failure, including an unknown
        /// name, becomes error 19.
        /// </summary>
        void ComputeHmac()
        {
            try
            {
                string[] parts = ByteArrayHelper.SplitBy(hmacAlgorithm, "-", true);

                int sizeIndex = 1;
                string name = null;
                if (ByteArrayHelper.AreEqual("SHA1", parts[0]))
                {
                    name = "HMACSHA1";
                }
                else if (ByteArrayHelper.AreEqual("MD5", parts[0]))
                {
                    name = "HMACMD5";
                }
                else if (ByteArrayHelper.AreEqual("RIPEMD160", parts[0]))
                {
                    name = "HMACRIPEMD160";
                }
                else if (ByteArrayHelper.AreEqual("SHA", parts[0]) && parts.Length == 2)
                {
                    sizeIndex = 2;
                    if (ByteArrayHelper.AreEqual("224", parts[1]))
                    {
                        name = "HMACSHA224";
                    }
                    else if (ByteArrayHelper.AreEqual("256", parts[1]))
                    {
                        name = "HMACSHA256";
                    }
                    else if (ByteArrayHelper.AreEqual("384", parts[1]))
                    {
                        name = "HMACSHA384";
                    }
                    else if (ByteArrayHelper.AreEqual("512", parts[1]))
                    {
                        name = "HMACSHA512";
                    }
                }

                if (name == null)
                {
                    throw new ServiceException(19, "HMAC algorithm \"" + parts[0] + "\" is not supported.");
                }

                byte[] mac = ComputeHmacBytes(name);
                int length = mac.Length;
                if (parts.Length > sizeIndex)
                {
                    // Math.Min ignores a length larger than the MAC. A non-numeric part makes
                    // int.Parse throw, which the catch turns into error 19.
                    length = Math.Min(length, int.Parse(parts[sizeIndex]) / 8);
                }

                output.Write(mac, 0, length);
            }
            catch (Exception ex)
            {
                throw new ServiceException(19, ServiceException.ErrorMessage(ex));
            }
        }

        /// <summary>
        /// Keys the hash with hmacKey and hashes all of input in one call, without progress events.
        /// </summary>
        byte[] ComputeHmacBytes(string name)
        {
            var hmac = HashFactory.CreateKeyedHash(name);
            HashFactory.SetKey(hmac, hmacKey);

            byte[] result = hmac.ComputeHash(input);

            return result;
        }

        string YencBeginLine(int part, int line, long size, string name)
        {
            CharBuffer text = new CharBuffer("=ybegin");
            if (part > 0)
            {
                text.Append(" part=" + part.ToString());
            }

            text.Append(" line=" + line.ToString());
            text.Append(" size=" + size.ToString());

            if (name.Length > 0)
            {
                text.Append(" name=" + name);
            }
            return text.GetText();
        }

        /// <summary>
        /// The total CRC is added as crc32= only when one was computed.
        /// </summary>
        string YencEndLine(long size, CrcState crc)
        {
            string text = "=yend size=" + size.ToString();
            if (crc != null)
            {
                text += " crc32=" + ByteArrayHelper.ToHex(crc.Value(), 4, upperCaseHex);
            }
            return text;
        }

        /// <summary>
        /// begin is 1-based and end is inclusive: offset 0 and length 400 give begin=1 end=400, and
        /// offset 400 gives begin=401 end=800.
        /// </summary>
        string YencPartLine(long begin, long length)
        {
            return "=ypart begin=" + (begin + 1).ToString() + " end=" + (begin + length).ToString();
        }

        /// <summary>
        /// Part trailer with the part size and its CRC. The total crc32 is added only when totalCrc
        /// is passed, which EncodeYenc does for the last part.
        /// </summary>
        string YencPartEndLine(long part, long size, CrcState partCrc, CrcState totalCrc)
        {
            string text = "=yend size=" + size.ToString() + " part=" + part.ToString() + " pcrc32=" + ByteArrayHelper.ToHex(partCrc.Value(), 4, upperCaseHex);
            if (totalCrc != null)
            {
                text += " crc32=" + ByteArrayHelper.ToHex(totalCrc.Value(), 4, upperCaseHex);
            }
            return text;
        }

        /// <summary>
        /// Encodes exactly count bytes from input by adding 42 modulo 256. NUL, LF, CR and = are
        /// escaped as = plus the value raised by 64, so byte 19 becomes =} and byte 214 becomes =@.
        /// Every byte feeds the CRCs that are not null, and running out of input early throws.
        /// </summary>
        void WriteYencData(long count, CrcState partCrc, CrcState totalCrc)
        {
            // The spare byte lets an escape pair that starts on the last position fit before the
            // line is written.
            byte[] line = new byte[yencLineLength + 1];
            int length = 0;
            for (; count > 0; --count)
            {
                int c = input.ReadByte();
                UpdateProgress();
                if (c == -1)
                {
                    throw new System.Exception();
                }
                if (partCrc != null)
                {
                    partCrc.Add(c);
                }
                if (totalCrc != null)
                {
                    totalCrc.Add(c);
                }
                byte encoded = (byte)(c + 42);
                if (encoded == 61 || encoded == 0 || encoded == 10 || encoded == 13)
                {
                    line[length++] = (byte)'=';
                    line[length++] = (byte)(encoded + 64);
                }
                else
                {
                    line[length++] = encoded;
                }
                // A line may end one character past yencLineLength when an escape pair crosses it.
                if (length >= yencLineLength)
                {
                    output.Write(line, 0, length);
                    output.Write(StringUtil.N);
                    length = 0;
                }
            }
            if (length > 0)
            {
                output.Write(line, 0, length);
                output.Write(StringUtil.N);
            }
        }

        /// <summary>
        /// Takes the total size from input.Available() before writing. It then writes one part, or
        /// several parts of partSize bytes when partSize is set and smaller than the input; 1000
        /// bytes with partSize 400 give parts of 400, 400 and 200, and only the last part trailer
        /// carries the total crc32. The single-part trailer ends without CRLF, which DecodeYenc
        /// accepts as its last line.
        /// </summary>
        internal void EncodeYenc()
        {
            try
            {
                long size = input.Available();
                CrcState totalCrc = null;
                if (crcMode > 0)
                {
                    totalCrc = new CrcState();
                }
                if (size > partSize && partSize > 0)
                { // multipart
                    long offset = 0;
                    int part = 1;  // part number
                    while (offset < size)
                    {
                        CrcState partCrc = new CrcState();
                        output.Write(TextConverter.GetBytes(YencBeginLine(part, yencLineLength, size, fileName) + "\r\n"));
                        long length = (offset + partSize) > size ? (size - offset) : partSize;
                        output.Write(TextConverter.GetBytes(YencPartLine(offset, length) + "\r\n"));

                        WriteYencData(length, partCrc, totalCrc);

                        string trailer = YencPartEndLine(part, length, partCrc, (offset + length == size) ? totalCrc : null) + "\r\n";
                        output.Write(TextConverter.GetBytes(trailer));
                        offset += length;
                        ++part;
                    }
                }
                else
                { // single part
                    output.Write(TextConverter.GetBytes(YencBeginLine(0, yencLineLength, size, fileName) + "\r\n"));
                    WriteYencData(size, null, totalCrc);
                    string trailer = YencEndLine(size, totalCrc);
                    output.Write(TextConverter.GetBytes(trailer));
                }
            }
            catch (System.Exception ex)
            {
                throw new ServiceException(ex);
            }
        }

        /// <summary>
        /// Fails with protocol error 1, naming the prefix, when the line does not start with it.
        /// </summary>
        void ExpectPrefix(string line, string prefix) {
            if (!line.StartsWith(prefix, StringComparison.Ordinal)) {
                throw new ServiceException(1, "Protocol error. " + prefix + " not found.");
            }
        }

        /// <summary>
        /// Finds key in the trailer and parses the text up to the next space, else tab, else line
        /// end, as unsigned 32-bit hex returned with the same bits as an int. The leading space in
        /// a key such as crc32= keeps it from matching inside pcrc32=. A missing key and an
        /// unparsable value give different protocol errors.
        /// </summary>
        int ReadTrailerValue(string line, string key)
        {
            int pos = line.IndexOf(key, StringComparison.Ordinal);
            if (pos != -1)
            {
                try
                {
                    int end = line.IndexOf(" ", pos + key.Length, StringComparison.Ordinal);
                    if (end == -1)
                    {
                        end = line.IndexOf("\t", pos + key.Length, StringComparison.Ordinal);
                    }
                    if (end == -1)
                    {
                        end = line.Length;
                    }
                    return (int)Convert.ToUInt32(ByteArrayHelper.Substring(line, pos + key.Length, end), 16);
                }
                catch (System.Exception)
                {
                    throw new ServiceException(1, "Protocol error. Trailer line contains an invalid " + key + " value.");
                }
            }
            throw new ServiceException(1, "Protocol error. Trailer line does not contain a " + key + " value.");
        }

        /// <summary>
        /// Compares the trailer value with crc.Value() cast to int and fails with protocol error 1
        /// on any mismatch.
        /// </summary>
        void VerifyCrc(string line, string key, CrcState crc)
        {
            if (ReadTrailerValue(line, key) != (int)crc.Value())
            {
                throw new ServiceException(1, "Protocol error. Failed CRC32 verification.");
            }
        }

        /// <summary>
        /// Reverses WriteYencData for one data line: = marks an escape whose next byte is lowered
        /// by 64, and then 42 is subtracted, so =} gives 19 and k gives 65. Each byte feeds
        /// partCrc, which must not be null, and totalCrc when present.
        /// </summary>
        void WriteYencLine(byte[] line, int length, CrcState partCrc, CrcState totalCrc)
        {
            for (int i = 0; i < length; i++)
            {
                int value = (line[i] == '=') ? line[++i] - 64 : line[i];
                try
                {
                    value -= 42;
                    output.Write(value);
                    partCrc.Add(value);
                    if (totalCrc != null)
                    {
                        totalCrc.Add(value);
                    }
                }
                catch (System.Exception ex)
                {
                    throw new ServiceException(ex);
                }
            }
        }

        /// <summary>
        /// Splits the input into lines at CR or LF, skipping empty ones, and runs a state machine.
        /// State 1 expects =ybegin and reads name=; state 2 expects =ypart when the begin line had
        /// part=; state 3 decodes data lines until =yend, which checks pcrc32 for parts and returns
        /// to state 1 for the next part. The last =yend line, or a final line with no line end,
        /// becomes the trailer for the total CRC check chosen by crcMode.
        /// </summary>
        internal void DecodeYenc()
        {
            int c;
            int state = 0x01;

            byte[] line = new byte[4096];
            int length = 0;
            string text;

            string trailer = null;

            CrcState partCrc = new CrcState();

            CrcState totalCrc = crcMode == 0 ? null : new CrcState();

            while (true)
            {
                try
                {
                    c = input.ReadByte();
                    UpdateProgress();
                }
                catch (System.IO.IOException ex)
                {
                    throw new ServiceException(ex);
                }

                if (c == -1) /* check EOF */
                {
                    if (length != 0) trailer = ByteArrayHelper.RawText(line, 0, length);
                    break;
                }

                // Both CR and LF end a line, so CRLF yields the line and then an empty one that is
                // skipped.
                if (c != 0x0d && c != 0x0a)
                {
                    line[length++] = (byte)c;
                }
                else
                { // check empty lines or EOL
                    if (length == 0)
                    {
                        continue;
                    }
                    text = ByteArrayHelper.RawText(line, 0, length);
                    switch (state)
                    {
                        case 0x01:
                            ExpectPrefix(text, "=ybegin ");

                            int namePos = text.IndexOf(" name=", StringComparison.Ordinal);
                            // The name runs to the end of the line, spaces included. It sets
                            // fileName, but Execute chose the output before decoding began.
                            fileName = (namePos == -1) ? "" : ByteArrayHelper.SubstringFrom(text, namePos + 6);

                            state = (text.IndexOf(" part=", StringComparison.Ordinal) == -1) ? 0x03 : 0x02;
                            break;
                        case 0x02:
                            ExpectPrefix(text, "=ypart ");
                            state = 0x03;
                            break;
                        case 0x03:
                            if (text.StartsWith("=yend ", StringComparison.Ordinal))
                            {
                                if (text.IndexOf(" part=", StringComparison.Ordinal) != -1)
                                {
                                    VerifyCrc(text, " pcrc32=", partCrc);
                                }
                                // Each part gets a fresh part CRC, while totalCrc runs across all
                                // parts.
                                partCrc = new CrcState();
                                trailer = text;
                                state = 0x01;
                            }
                            else
                            {
                                WriteYencLine(line, length, partCrc, totalCrc);
                            }
                            break;
                    }
                    length = 0x00;
                }
            }

            // crcMode 0 skips the total check, 1 checks only when the trailer has a readable
            // crc32, and any other value requires one.
            switch (crcMode)
            {
                case 0x00:
                    return;
                case 0x01:
                    try
                    {
                        ReadTrailerValue(trailer, " crc32=");
                    }
                    catch (System.Exception)
                    {
                        return;
                    }
                    break;
            }
            VerifyCrc(trailer, " crc32=", totalCrc);
        }

        /// <summary>
        /// Passes the percentage to progressSink when the constructor was given one.
        /// </summary>
        public void FireProgress(int percent)
        {
            if (progressSink != null)
            {
                progressSink.OnProgress(percent);
            }
        }

    }
}
