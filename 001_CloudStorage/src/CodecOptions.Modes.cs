/*
 * Runs one decode or encode pass from a source stream to a target stream, selected by the mode
 * argument and by FormatCode. RunModeAsync guards against re-entry with busyState, fills in any
 * source or target not already supplied from the stored file names or byte arrays, then dispatches
 * to the format routine for that direction. Results are copied back from the streams afterwards: a
 * count into resultCount and in-memory output into outputBytes (decode) or buffer (encode). The
 * finally block closes the streams and clears the busy and file-opened flags whether or not the
 * pass succeeded. WriteBase64Async turns input into 3-byte groups of 6-bit indices, with optional
 * padding and line breaks.
 */
using System;

namespace CloudStorage {
    internal sealed partial class CodecOptions : IConnectionSettings {
        public async System.Threading.Tasks.Task RunModeAsync(int mode) {
            // A nonzero busyState means a pass is already running on this instance; it is set to
            // the mode here and reset to 0 only in the finally block, so a second call during a
            // pass fails with code 9 before touching any state.
            if (this.busyState != 0) {
                throw new ApiException(9, "Control is busy.");
            }
            this.busyState = mode;
            if (this.position != 0) this.ReportProgress(0);
            this.progressStep = 1;
            try {
                this.Source = this.defaultInput;
                this.OutputStream = this.defaultOutput;
                // Both flags are cleared on every run and set true only where this method creates
                // a stream itself, so a source or target supplied through defaultInput or
                // defaultOutput is not marked as created here.
                this.ownsInput = this.crlfPending = false;

                // Mode 1 decodes: input comes from inputFileName, or from buffer when no name is
                // set, and output goes to outputFileName or to a new in-memory target whose bytes
                // land in outputBytes.
                if (mode == 1) {
                    if (this.Source == null) {
                        if (this.inputFileName.Length > 0) {
                            this.Source = new DecoderStream(this.inputFileName);
                        } else {
                            this.Source = new ByteArraySource(this.buffer);
                        }
                        this.ownsInput = true;
                    }

                    // For FormatCode 0, ParseAsync runs before the output is chosen, because the
                    // fileName it returns can become the output file name below.
                    if (this.FormatCode == 0) {
                        this.fileName = await this.ParseAsync();
                    }

                    if (this.OutputStream == null) {
                        if (this.outputFileName.Length > 0) {
                            this.OpenOutputFile(this.outputFileName);
                            this.fileOpened = true;
                        } else if (this.FormatCode == 0 && CodecOptions.GetHeaderFileName(this.fileName).Length > 0) {
                            this.OpenOutputFile(CodecOptions.GetHeaderFileName(this.fileName));
                            this.fileOpened = true;
                        } else {
                            this.OutputStream = new ByteArrayTarget();
                        }
                        this.crlfPending = true;
                    }
                    if (this.position != 0) {
                        try {
                            // If reading the length throws, error 20 is fired and inputLength is
                            // set to 0, and the pass then goes on instead of failing.
                            this.inputLength = this.Source.uB();
                        } catch (Exception) {
                            this.FireError(20, "The specified stream does not support Available().");
                            this.inputLength = 0;
                        }
                    }
                    int num = this.FormatCode;
                    switch(num) {
                        case 0: 
                            await this.ReadUuencodedAsync();
                        break;
                        case 1: 
                            await this.DecodeBase64Async();
                        break;
                        case 2: 
                            await this.DecodeQuotedPrintableAsync();
                        break;
                        case 3: 
                            await this.DecodePercentAsync();
                        break;
                        case 4: 
                            await this.WriteIso2022JpBytesAsync();
                        break;
                        case 5: 
                            await this.DecodeYEncStreamAsync();
                        break;
                        case 8:
                            await this.DecodeHexSourceAsync();
                        break;
                        case 9: 
                            await this.DecodeHtmlEntitiesAsync();
                        break;
                        case 11: 
                            this.TranscodeFromUtf8();
                        break;
                        case 12: 
                            await this.Utf7DecodeAsync(null);
                        break;
                        case 13: 
                            await this.DecodeBase32Async();
                        break;
                        case 14: 
                            await this.DecodeUrlSafeBase64Async();
                        break;
                        case 16: 
                            await this.PunycodeDecodeStreamAsync();
                        break;
                        // Formats 6, 7, 10 and 15 reach this branch, since they have an encode
                        // routine below but no decode routine here.
                        default: 
                            throw new ApiException(19, "The current format does not support decoding.");
                    }
                    // After decoding, a DecoderStream source supplies resultCount through n(), and
                    // an in-memory target's bytes are kept in outputBytes.
                    if (this.Source is DecoderStream) {
                        this.resultCount = ((DecoderStream)this.Source).n();
                    }

                    if (this.OutputStream is ByteArrayTarget) {
                        this.outputBytes = ((ByteArrayTarget)this.OutputStream).r();
                    }
                } else if (mode == 2) {
                    if (this.Source == null) {
                        if (this.outputFileName.Length>0 && new FileInfo(this.outputFileName).Y()) {
                            try {
                                this.Source = new BufferedFileStream(new FileUploadStream(this.outputFileName));
                            } catch (System.IO.FileNotFoundException) {
                                throw new ApiException(4, "Cannot open file \"" + this.outputFileName + "\".");
                            }
                        } else {
                            this.Source = new ByteArraySource(this.outputBytes);
                        }
                        this.ownsInput = true;
                    }

                    if (this.OutputStream == null) {
                        if (this.inputFileName.Length>0) {
                            // resultCount is reset before OpenOutputPath so that a count from an
                            // earlier pass does not carry over when writing to a path.
                            this.resultCount = 0;
                            this.OpenOutputPath(this.inputFileName);
                            this.fileOpened = true;
                        } else {
                            this.OutputStream = new ByteArrayTarget();
                        }
                        this.crlfPending = true;
                    }
                    if (this.position != 0) {
                        try {
                            this.inputLength = this.Source.uB();
                        } catch (Exception) {
                            this.FireError(20, "The specified stream does not support Available().");
                            this.inputLength = 0;
                        }
                    }
                    int num = this.FormatCode;
                    switch(num) {
                        case 0: 
                            // Format 0 needs a name for its header: with a file target it falls
                            // back to inputFileName, and with an in-memory target and no fileName
                            // it fails with code 7.
                            if (this.fileOpened && this.fileName.Length == 0) {
                                this.fileName = this.inputFileName;
                            } else if (!this.fileOpened && this.fileName.Length == 0) {
                                throw new ApiException(7, "No FileName is provided.");
                            }
                            await this.WriteUuencodedAsync();
                            break;
                        case 1: 
                            await this.EncodeBase64Async();
                        break;
                        case 2: 
                            await this.EncodeQuotedPrintableAsync();
                        break;
                        case 3: 
                            await this.EncodePercentAsync();
                        break;
                        case 4: 
                            await this.WriteIso2022JpTextAsync();
                        break;
                        case 6: 
                            // Formats 6, 7 and 15 share WriteHashAsync and differ only in the
                            // algorithm name passed to it.
                            await this.WriteHashAsync("MD5");
                        break;
                        case 7: 
                            await this.WriteHashAsync("SHA1");
                        break;
                        case 15: 
                            await this.WriteHashAsync("SHA-256");
                        break;
                        case 5: 
                            await this.WriteYEncStreamAsync();
                        break;
                        case 8:
                            await this.WriteHexEncodedAsync();
                        break;
                        case 9: 
                            await this.EncodeHtmlEntitiesAsync();
                        break;
                        case 10: 
                            await this.WriteHmacAsync();
                        break;
                        case 11: 
                            this.TranscodeToUtf8();
                        break;
                        case 12: 
                            await this.Utf7EncodeAsync(null);
                        break;
                        case 13: 
                            await this.EncodeBase32Async();
                        break;
                        case 14: 
                            await this.EncodeUrlSafeBase64Async();
                        break;
                        case 16: 
                            await this.PunycodeEncodeStreamAsync();
                        break;
                    }
                    // When the target is a PartFileStream, resultCount is the number of parts it
                    // wrote.
                    if (this.OutputStream is PartFileStream) {
                        this.resultCount = ((PartFileStream)this.OutputStream).GetPartCount();
                    }

                    if (this.OutputStream is ByteArrayTarget) {
                        this.buffer = ((ByteArrayTarget)this.OutputStream).r();
                    }
                }
            } catch (System.IO.IOException ex) {
                // IOExceptions are wrapped in ApiException; other exceptions, including the
                // ApiExceptions thrown above, pass through unchanged, and the finally block runs
                // in both cases.
                var iox = ex;
                throw new ApiException(iox);
            } finally {
                this.CloseStreams();
                this.busyState = 0;
                this.fileOpened = false;
            }
        }

        /// <summary>
        /// Keeps only the text after the last '/', '\\' or ':', so "dir/sub\\a.txt" gives "a.txt"
        /// and "C:x" gives "x"; null, empty, "." and ".." all give "".
        /// </summary>
        private static string GetHeaderFileName(string name) {
            if (string.IsNullOrEmpty(name)) return "";
            int i = name.LastIndexOfAny(new char[] { '/', '\\', ':' });
            string s = i >= 0 ? name.Substring(i + 1) : name;
            if (s == "." || s == "..") return "";
            return s;
        }

        /// <summary>
        /// URL-safe encoding passes padding false and urlSafe true; WriteBase64Async also skips
        /// line breaks when urlSafe is true, so the autoClose value has no effect here.
        /// </summary>
        internal async System.Threading.Tasks.Task EncodeUrlSafeBase64Async () {
            await this.WriteBase64Async (this.Source, this.OutputStream, this.autoClose, false, true) ;
        }

        /// <summary>
        /// Standard encoding passes padding true, and autoClose decides whether line breaks are
        /// written.
        /// </summary>
        internal async System.Threading.Tasks.Task EncodeBase64Async () {
            await this.WriteBase64Async (this.Source, this.OutputStream, this.autoClose, true, false) ;
        }

        internal async System.Threading.Tasks.Task DecodeUrlSafeBase64Async () {
            await this.DecodeBase64CoreAsync (this.Source, this.OutputStream, true) ;
        }

        /// <summary>
        /// Reads up to three bytes at a time and writes four 6-bit indices for a full group, three
        /// for two bytes and two for one byte, mapped to characters by GetBase64Char.
        /// </summary>
        private async System.Threading.Tasks.Task WriteBase64Async(IAuthMethod source, IAuthMethod target, bool lineBreaks, bool padding, bool urlSafe) {
            byte[] block = new byte[3];
            int lineCount = 0;
            while (true) {
                int read = await source.ReadAsync(block);
                // Progress is reported only when working on the instance's own Source and
                // OutputStream, so a call with any other pair of streams leaves the progress state
                // alone.
                if (source == this.Source && target == this.OutputStream) {
                    this.ReportProgress();
                }
                // A read of -1 ends the pass; a final partial group has already been written by
                // the previous iteration.
                if (read == -1) {
                    return;
                }
                switch (read) {
                    case 1:
                        // For one byte 0x4D the indices are 0x4D >> 2 = 19 and (0x4D << 4) & 0x30
                        // = 16, followed by "==" only when padding is on and the encoding is not
                        // URL-safe.
                        target.WriteChar(CodecOptions.GetBase64Char(block[0] >> 2 & 0x3F, urlSafe));
                        target.WriteChar(CodecOptions.GetBase64Char(block[0] << 4 & 0x30, urlSafe));
                        if (padding && !urlSafe) {
                            target.WriteChar('=');
                            target.WriteChar('=');
                        }
                        break;
                    case 2:
                        target.WriteChar(CodecOptions.GetBase64Char(block[0] >> 2 & 0x3F, urlSafe));
                        // The second index joins the low two bits of the first byte with the high
                        // four bits of the second; for bytes 0x4D 0x61 this is 16 + 6 = 22, and
                        // the third index is (0x61 << 2) & 0x3C = 4.
                        target.WriteChar(CodecOptions.GetBase64Char((block[0] << 4 & 0x30) + (block[1] >> 4 & 0xF), urlSafe));
                        target.WriteChar(CodecOptions.GetBase64Char(block[1] << 2 & 0x3C, urlSafe));
                        if (padding && !urlSafe) {
                            target.WriteChar('=');
                        }
                        break;
                    case 3:
                        target.WriteChar(CodecOptions.GetBase64Char(block[0] >> 2 & 0x3F, urlSafe));
                        target.WriteChar(CodecOptions.GetBase64Char((block[0] << 4 & 0x30) + (block[1] >> 4 & 0xF), urlSafe));
                        target.WriteChar(CodecOptions.GetBase64Char((block[1] << 2 & 0x3C) + (block[2] >> 6 & 0x3), urlSafe));
                        target.WriteChar(CodecOptions.GetBase64Char(block[2] & 0x3F, urlSafe));
                        break;
                }
                // lineCount rises by 4 after each written group, and a break is written only when
                // it equals LineLength exactly; with LineLength 76 that happens after 19 groups,
                // or 57 input bytes, and then the count starts again from 0.
                if (lineBreaks && !urlSafe) {
                    lineCount += 4;
                    if (lineCount == this.LineLength) {
                        target.WriteLowByte(CharsetHolder.awc);
                        target.WriteLowByte(CharsetHolder.awd);
                        lineCount = 0;
                    }
                }
            }
        }
   }
}
