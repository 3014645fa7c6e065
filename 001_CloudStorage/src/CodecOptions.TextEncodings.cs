/*
 * Converts a stream or string between text encodings: HTML entities, UTF-8 and the default code
 * page, Punycode, standard and modified UTF-7, keyed hashes, and yEnc with CRC32 checks. Most
 * stream methods first drain Source into a memory buffer, convert the whole text at once and write
 * the result to OutputStream, calling ReportProgress for each chunk read; the transcoders and the
 * yEnc coders instead work a chunk or a byte at a time. They share instance state such as Source,
 * OutputStream, isModifiedUtf7, hashName, hmacKey, bufferCount, partSize, ChunkSize and fileName.
 * Punycode encode and decode share the digit mapping and bias adaptation helpers, and yEnc writing
 * wraps WriteEncodedBody in header, part and trailer lines built by small string helpers. Each
 * asynchronous variant builds a state machine, marks it unstarted with state -1 and starts it
 * through an AsyncTaskMethodBuilder.
 */
namespace CloudStorage {
    /// <summary>
    /// Encoders and decoders for HTML entities, code pages, Punycode, UTF-7, HMAC and yEnc.
    /// </summary>
    /// <seealso cref="IConnectionSettings" />
    internal sealed partial class CodecOptions : IConnectionSettings {

        /// <summary>
        /// Converts pairs of hexadecimal digits to bytes.
        /// </summary><param name="source">The source.</param><param name="sourceOffset">The source offset.</param><param name="target">The target.</param><param name="targetOffset">The target offset.</param><param name="count">The number of hex digits.</param>
        /// <returns>The number of bytes written.</returns>
        private static int HexDecodeInto(byte[] source, int sourceOffset, byte[] target, int targetOffset, int count) {
            // Each pair of ASCII hex digits becomes one byte: the first digit gives the high
            // nibble and the second the low nibble. A digit's value comes from subtracting 87 for
            // codes above 96 (lowercase letters), 55 for codes above 64 (uppercase letters) and 48
            // otherwise. For example "3F" gives 51-48 = 3, shifted to 0x30, then 70-55 = 15, so
            // the byte is 0x3F. No digit is checked; each result is only masked to four bits.
            int written = 0;
            int digit = 0;
            for (int i = 0; i < count; i += 2) {
                digit = source[sourceOffset + i];
                // Masking with 240 keeps only the high nibble and replaces whatever the target
                // byte held, so the OR that follows starts from a clean low nibble.
                target[targetOffset + written] = (byte)(digit - (digit > 96 ? 87 : digit > 64 ? 55 : 48) << 4 & 240);
                digit = source[sourceOffset + i + 1];
                // The post-increment makes the OR land in the same byte the high nibble went into,
                // and only then moves on to the next target byte.
                target[targetOffset + written++] |= (byte)(digit - (digit > 96 ? 87 : digit > 64 ? 55 : 48) & 15);
            }
            // For an even count this is count / 2.
            return written;
        }

        /// <summary>
        /// Converts two hexadecimal digits to a byte.
        /// </summary><param name="source">The source.</param><param name="offset">The offset.</param>
        /// <returns>System.Byte.</returns>
        public static byte HexDecodeByte(byte[] source, int offset) {
            // A one-byte array lets the shared routine be reused; exactly two digits are read,
            // starting at offset.
            byte[] result = new byte[1];
            HexDecodeInto(source, offset, result, 0, 2);
            return result[0];
        }

        /// <summary>
        /// Decodes HTML entities in the input.
        /// </summary>
        private void DecodeHtmlEntities() {
            // The whole input is gathered before any decoding, so an entity split across two
            // 1000-byte reads is still seen as one piece.
            ByteBuffer3 input = new ByteBuffer3();
            byte[] chunk = new byte[1000];
            int read;
            // ReadBuffer returning -1 marks the end of input; each chunk read reports progress
            // once.
            while (!((read = Source.ReadBuffer(chunk)) == -1)) {
                ReportProgress();
                input.Append(chunk, 0, read);
            }
            // The raw bytes become one string, and the scan below walks it character by character.
            string text = StringUtil2.GetString(input.ToArray());
            // holds the decoded text
            TextBuilder decoded = new TextBuilder();
            TextBuilder entity = new TextBuilder();
            // is true while an encoded section is being read
            bool inEntity = false;
            // A small state machine: '&' starts collecting an entity name, ';' ends it, and every
            // other character is copied while outside an entity. For example "a&lt;b" becomes
            // "a<b", while "&#65;" and "&#x41;" both become "A".
            for (int i = 0; i < text.Length; i++) {
                char ch = text[i];
                if (inEntity) // in encoded section
                {
                    if (ch == ';') // decode encoded section
                    {
                        // The collected name excludes both the '&' and the ';'.
                        string name = entity.GetText();
                        // decode
                        if (name.StartsWith("#", System.StringComparison.Ordinal)) {
                            // decode number
                            int codePoint = name.StartsWith("#x", System.StringComparison.OrdinalIgnoreCase) ? StringUtil2.ParseHexInt(StringUtil2.SubstringFrom(name, 2)) : int.Parse(StringUtil2.SubstringFrom(name, 1));
                            // A name beginning "#x" or "#X" is read as hex and any other "#" name
                            // as decimal. ConvertFromUtf32 returns a surrogate pair for values
                            // above U+FFFF, so "&#128512;" yields two UTF-16 chars. int.Parse
                            // throws on non-digits and ConvertFromUtf32 throws for surrogate or
                            // out-of-range values, so a bad number fails the whole call.
                            decoded.Append(CodePointToString(codePoint));
                        } else if (StringUtil2.EqualsIgnoreCase(name, "lt")) {
                            decoded.Append('<');
                        } else if (StringUtil2.EqualsIgnoreCase(name, "gt")) {
                            decoded.Append('>');
                        } else if (StringUtil2.EqualsIgnoreCase(name, "apos")) {
                            decoded.Append('\'');
                        } else if (StringUtil2.EqualsIgnoreCase(name, "quot")) {
                            decoded.Append('"');
                        } else if (StringUtil2.EqualsIgnoreCase(name, "amp")) {
                            decoded.Append('&');
                        } else if (StringUtil2.EqualsIgnoreCase(name, "gt")) {
                            decoded.Append('>');
                        } else { // an entity not known here is written as it stands
                            // For example "&nbsp;" is copied unchanged because it is not in the
                            // list above.
                            decoded.Append("&" + name + ";");
                        }
                        // end decode
                        inEntity = false;
                        // The name buffer is cleared so that the next entity starts empty.
                        entity.SetLength(0);
                    } else { // continue building encoded string
                        entity.Append(ch);
                    }
                } else if (ch == '&') { // start of encoded section
                    // The '&' itself is not copied here; it is put back only when the entity turns
                    // out unknown or unterminated.
                    inEntity = true;
                } else { // not start of encoded section
                    decoded.Append(ch);
                }
            } // an unterminated section is written as it stands
            // For example "a&b", with no closing ';', is written back as "a&b".
            if (inEntity) decoded.Append("&" + entity.GetText());
            // The decoded text is written out in a single call once the whole input has been
            // scanned.
            OutputStream.Write(EncodingHelpers.o(decoded.GetText()));
        }

        /// <summary>
        /// Asynchronously decodes HTML entities in the input.
        /// </summary>
        /// <returns>Task.</returns>
        private async System.Threading.Tasks.Task DecodeHtmlEntitiesAsync() {
            // The work is delegated to DecodeEntities and awaited.
            await this.DecodeEntities();
        }

        /// <summary>
        /// Encodes the input as HTML entities.
        /// </summary>
        private void EncodeHtmlEntities() {
            // As in decoding, all input is buffered first, because a surrogate pair must be seen
            // whole to become one reference.
            ByteBuffer3 input = new ByteBuffer3();
            byte[] chunk = new byte[1000];
            int read;
            while (!((read = Source.ReadBuffer(chunk)) == -1)) {
                ReportProgress();
                input.Append(chunk, 0, read);
            }
            string text = EncodingHelpers.Y(input.ToArray());
            // A null text means nothing is written at all, not even an empty result.
            if ((object)text == null) return;
            // The input length is only a capacity hint; escapes make the output longer.
            TextBuilder encoded = new TextBuilder(text.Length);
            for (int i = 0; i < text.Length; i++) {
                char ch = text[i];
                // non-ascii chars will always get encoded
                if (ch > 127) {
                    // Characters from 128 to 255, and a non-ASCII character that is the last in
                    // the text, become decimal references, so 'é' (233) becomes "&#233;". The
                    // last-character case also means a trailing lone high surrogate is written as
                    // its own number.
                    if (ch < 256 || !(i < text.Length - 1)) {
                        encoded.Append("&#" + (int)ch + ";");
                    } else if (i < text.Length - 1) {
                        // test for surrogate pair
                        char next = text[i + 1];
                        // A valid pair is combined into one code point, so U+D83D U+DE00 becomes
                        // "&#128512;", and i is advanced once more so the low surrogate is not
                        // encoded again.
                        if (char.IsSurrogatePair(ch, next)) {
                            encoded.Append("&#" + ToCodePoint(ch, next) + ";");
                            i++;
                        } else {
                            // A character of 256 or above that is not the start of a valid pair,
                            // including an unpaired surrogate, is written as its own UTF-16 value.
                            encoded.Append("&#" + (int)ch + ";");
                        }
                    }
                } else {
                    // tab, newline and carriage return are written unchanged
                    if (ch == '\t' || ch == '\n' || ch == '\r') {
                        encoded.Append(ch);
                    } else {
                        // Only these five markup characters are escaped below 128; every other
                        // ASCII character, including control characters other than tab, CR and LF,
                        // is copied as is.
                        switch (ch) {
                            case '<': encoded.Append("&lt;"); break;
                            case '>': encoded.Append("&gt;"); break;
                            case '\'': encoded.Append("&apos;"); break;
                            case '"': encoded.Append("&quot;"); break;
                            case '&': encoded.Append("&amp;"); break;
                            default: encoded.Append(ch); break;
                        }
                    }
                }
            }
            // The encoded text holds only ASCII at this point, since everything above 127 has been
            // turned into a numeric reference.
            OutputStream.Write(StringUtil2.ToRawBytes(encoded.GetText()));
        }

        /// <summary>
        /// Asynchronously encodes the input as HTML entities.
        /// </summary>
        /// <returns>Task.</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.HtmlEntityWriter))]

        private System.Threading.Tasks.Task EncodeHtmlEntitiesAsync() {
            // The machine's builder and owner are set before Start, and state -1 marks it as not
            // yet run. Start runs MoveNext synchronously up to the first await, and the returned
            // task completes when the machine sets its result or exception. The other asynchronous
            // wrappers below follow the same pattern.
            CodecOptions.HtmlEntityWriter machine = new CodecOptions.HtmlEntityWriter();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.HtmlEntityWriter>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Converts a surrogate pair to a code point.
        /// </summary>
        /// <param name="high">The high surrogate.</param>
        /// <param name="low">The low surrogate.</param>
        /// <returns>System.Int32.</returns>
        private static int ToCodePoint(char high, char low) {
            // ConvertToUtf32 throws unless high and low form a valid pair; the only caller checks
            // IsSurrogatePair first.
            return char.ConvertToUtf32(high, low);
        }

        /// <summary>
        /// Converts a code point to a string.
        /// </summary>
        /// <param name="codePoint">The code point.</param>
        /// <returns>System.String.</returns>
        private static string CodePointToString(int codePoint) {
            // Values above 0x10FFFF or in the surrogate range D800 to DFFF make ConvertFromUtf32
            // throw ArgumentOutOfRangeException.
            return char.ConvertFromUtf32(codePoint);
        }

        /// <summary>
        /// Converts UTF-8 input to the legacy code page.
        /// </summary>
        private void TranscodeFromUtf8() {
            // The input is streamed in 2048-byte chunks until ReadUpTo returns zero or less,
            // decoded as UTF-8 and re-encoded with StringUtil2.DefaultEncoding, so memory use does
            // not grow with input size.
            byte[] chunk = new byte[2048];
            int read;
            // a character split between two chunks is kept by the decoder until its last bytes come
            System.Text.Decoder decoder = System.Text.Encoding.UTF8.GetDecoder();
            while ((read = Source.ReadUpTo(chunk, 0, chunk.Length)) > 0) {
                ReportProgress();
                // Passing flush=false lets the decoder hold back an incomplete multi-byte sequence
                // at the end of the chunk. For example, a three-byte character split two bytes and
                // one byte across chunks yields no char from the first chunk and the whole char
                // from the second.
                char[] chars = new char[decoder.GetCharCount(chunk, 0, read, false)];
                decoder.GetChars(chunk, 0, read, chars, 0, false);
                byte[] converted = StringUtil2.DefaultEncoding().GetBytes(chars);
                OutputStream.Write(converted, 0, converted.Length);
            }
            // A final call with zero bytes and flush=true releases whatever the decoder still
            // holds; with the default UTF-8 decoder, a truncated sequence left at the end becomes
            // a replacement character.
            char[] rest = new char[decoder.GetCharCount(chunk, 0, 0, true)];
            decoder.GetChars(chunk, 0, 0, rest, 0, true);
            OutputStream.Write(StringUtil2.DefaultEncoding().GetBytes(rest));
        }

        /// <summary>
        /// Converts legacy code page input to UTF-8.
        /// </summary>
        private void TranscodeToUtf8() {
            byte[] chunk = new byte[2048];
            int read;
            // a character split between two chunks is kept by the decoder until its last bytes come
            System.Text.Decoder decoder = StringUtil2.DefaultEncoding().GetDecoder();
            while ((read = Source.ReadUpTo(chunk, 0, chunk.Length)) > 0) {
                ReportProgress();
                char[] chars = new char[decoder.GetCharCount(chunk, 0, read, false)];
                decoder.GetChars(chunk, 0, read, chars, 0, false);
                byte[] converted = System.Text.Encoding.UTF8.GetBytes(chars);
                OutputStream.Write(converted, 0, converted.Length);
            }
            // The last flush releases bytes the default code page decoder was still holding when
            // the input ended.
            char[] rest = new char[decoder.GetCharCount(chunk, 0, 0, true)];
            decoder.GetChars(chunk, 0, 0, rest, 0, true);
            OutputStream.Write(System.Text.Encoding.UTF8.GetBytes(rest));
        }

        /// <summary>
        /// Encodes the input as Punycode.
        /// </summary>
        private void PunycodeEncodeStream() {
            // All input is buffered and converted to text before encoding, because Punycode needs
            // every code point of the string before it can emit any delta.
            ByteBuffer3 input = new ByteBuffer3();
            byte[] chunk = new byte[1000];
            int read;
            while (!((read = Source.ReadBuffer(chunk)) == -1)) {
                ReportProgress();
                input.Append(chunk, 0, read);
            }
            string text = EncodingHelpers.Y(input.ToArray());
            if ((object)text == null) return;
            // The whole text is encoded as one unit: it is not split at dots into labels, and no
            // "xn--" prefix is added.
            string encoded = PunycodeEncode(text);
            OutputStream.Write(EncodingHelpers.o(encoded));
        }

        /// <summary>
        /// Asynchronously encodes the input as Punycode.
        /// </summary>
        /// <returns>Task.</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.Utf7ReadMachine))]

        private System.Threading.Tasks.Task PunycodeEncodeStreamAsync() {
            // The same start pattern as the other wrappers, using the machine type named in the
            // attribute.
            CodecOptions.Utf7ReadMachine machine = new CodecOptions.Utf7ReadMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.Utf7ReadMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Decodes Punycode input.
        /// </summary>
        private void PunycodeDecodeStream() {
            // The whole input is buffered first, since decoding inserts characters at positions
            // anywhere in the text built so far.
            ByteBuffer3 input = new ByteBuffer3();
            byte[] chunk = new byte[1000];
            int read;
            while (!((read = Source.ReadBuffer(chunk)) == -1)) {
                ReportProgress();
                input.Append(chunk, 0, read);
            }
            string text = EncodingHelpers.Y(input.ToArray());
            if ((object)text == null) return;
            // The text is decoded as one unit, so it should not carry a label prefix such as
            // "xn--".
            string decoded = PunycodeDecode(text);
            OutputStream.Write(EncodingHelpers.o(decoded));
        }

        /// <summary>
        /// Asynchronously decodes Punycode input.
        /// </summary>
        /// <returns>Task.</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.ReadAndDecodeMachine))]

        private System.Threading.Tasks.Task PunycodeDecodeStreamAsync() {
            // The same start pattern as the other wrappers: an unstarted machine is run through
            // its builder, whose task is returned.
            CodecOptions.ReadAndDecodeMachine machine = new CodecOptions.ReadAndDecodeMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.ReadAndDecodeMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Converts a string to punycode.
        /// </summary><param name="input">The input.</param>
        /// <returns>System.String.</returns>
        /// <exception cref="ApiException">Punycode overflow</exception>
        public static string PunycodeEncode(string input) {
            // This follows the Bootstring algorithm of RFC 3492 with base 36, tmin 1, tmax 26,
            // skew 38, damp 700, initial bias 72 and initial code point 128. It works on UTF-16
            // chars, so a character above U+FFFF is encoded as two separate surrogate values. Null
            // or empty input returns "".
            if (StringUtil2.IsNullOrEmpty(input)) return ""; else {
                TextBuffer2 output = new TextBuffer2();
                // initial code point
                int codePoint = 128;
                // initial bias
                int bias = 72;
                // copy basic ASCII to output
                int handled, basicCount, delta;
                // Basic (ASCII) characters are copied first, keeping their order, because the
                // decoder rebuilds the text around them.
                for (int i = 0; i < input.Length; i++) {
                    if (input[i] < 128) { // basic
                        output.Append(input[i]);
                    }
                }
                // if there were ascii chars append a '-'
                handled = basicCount = output.Length();
                // The '-' separator is added only when there were basic characters. For example,
                // "bücher" gives "bcher-" here and "bcher-kva" in the end.
                if (basicCount > 0) output.Append('-');
                delta = 0;
                // main encoding loop : encode calculated delta
                while (handled < input.Length) {
                    // find smallest value available for encoding
                    // deltas are encoded as small as possible
                    int next = int.MaxValue;
                    // This finds the smallest character not yet handled. One always exists while
                    // handled < input.Length, because every unhandled character is at least
                    // codePoint.
                    for (int i = 0; i < input.Length; i++) {
                        if (input[i] >= codePoint && input[i] < next) next = input[i];
                    }
                    // This checks that (next - codePoint) * (handled + 1) still fits above delta
                    // before the multiply is done.
                    if (next - codePoint > (int.MaxValue - delta) / (handled + 1)) throw new ApiException(202, "Punycode overflow");
                    // delta grows by the skipped code points for each handled char
                    delta += (next - codePoint) * (handled + 1);
                    codePoint = next;
                    for (int i = 0; i < input.Length; i++) {
                        if (input[i] < codePoint) {
                            // Each smaller character met before the target position adds one to
                            // delta; a delta that wraps around to zero is treated as overflow. In
                            // "bücher" only 'b' comes before 'ü', so delta reaches 745.
                            if ((delta = delta + 1) == 0) throw new ApiException(202, "Punycode overflow");
                        }
                        if (input[i] == codePoint) {
                            // encode delta as a variable-length integer
                            int remaining = delta;
                            int step = 36;
                            for (; ; ) {
                                // The threshold is the bias-relative position of this digit,
                                // clamped to the range 1 to 26.
                                int threshold = step <= bias ? 1 : step >= bias + 26 ? 26 : step - bias;
                                if (remaining < threshold) {
                                    break;
                                }
                                // Digits at or above the threshold say that more digits follow.
                                // For 745 with bias 72: the threshold is 1, the digit is 1 + 744 %
                                // 35 = 10 ('k') and the rest is 744 / 35 = 21. Next, the threshold
                                // is 1 again, the digit is 21 ('v') and the rest is 0.
                                output.Append(PunycodeDigitChar(threshold + (remaining - threshold) % (36 - threshold)));
                                remaining = (remaining - threshold) / (36 - threshold);
                                step += 36;
                            }
                            // A digit below the threshold ends the number, which is how the
                            // decoder knows where it stops; in the example, 0 against threshold 26
                            // gives 'a', hence "kva".
                            output.Append(PunycodeDigitChar(remaining));
                            // calculate new bias for new unicode value
                            bias = PunycodeAdapt(delta, handled + 1, handled == basicCount);
                            // Delta restarts at zero, so every later delta is counted from this
                            // insertion.
                            delta = 0;
                            handled++;
                        }
                    }
                    // Stepping past the current code point: delta counts the extra position and
                    // codePoint moves on to the next candidate value.
                    delta++;
                    codePoint++;
                }
                return output.GetText();
            }
        }

        /// <summary>
        /// Converts punycode to a string.
        /// </summary><param name="input">The input.</param>
        /// <returns>System.String.</returns>
        /// <exception cref="ApiException">Invalid input.</exception>
        /// <exception cref="ApiException">Punycode overflow</exception>
        public static string PunycodeDecode(string input) {
            // The inverse of PunycodeEncode, with the same constants. It throws ApiException code
            // 202 on malformed digits or on arithmetic overflow.
            if (StringUtil2.IsNullOrEmpty(input)) return ""; else {
                TextBuilder output = new TextBuilder();
                // initial code point and bias
                int codePoint = 128;
                int bias = 72;
                // copy up to last '-' to output as ascii
                int delimiter, index;
                delimiter = index = 0;
                // The scan keeps the last '-', because the basic part may itself contain hyphens.
                for (; index < input.Length; index++) {
                    if (input[index] == '-') delimiter = index;
                }
                index = 0;
                // Everything before the delimiter must be ASCII, or the input is rejected.
                for (; index < delimiter; index++) {
                    if (!(input[index] < 128)) throw new ApiException(202, "Invalid input.");
                    output.Append(input[index]);
                }
                // Digits start just after the delimiter. When there is no '-', or the only one is
                // at index 0, reading starts at index 0, so such a '-' is read as a digit.
                int inputPos = delimiter > 0 ? delimiter + 1 : 0;
                index = 0;
                // Each pass reads one variable-length integer and inserts exactly one character;
                // index keeps counting across insertions.
                while (inputPos < input.Length) {
                    int oldIndex = index;
                    int weight = 1;
                    int step = 36;
                    for (; ; ) {
                        // Running out of input in the middle of a number is an error.
                        if (!(inputPos < input.Length)) throw new ApiException(202, "Invalid input.");
                        int digit = PunycodeDigitValue(input[inputPos++]);
                        // PunycodeDigitValue returns 36 for any character that is not a letter or
                        // digit, and that value is rejected here.
                        if (!(digit < 36)) throw new ApiException(202, "Invalid input.");
                        // This makes sure that index + digit * weight fits in int before it is
                        // computed.
                        if (digit > (int.MaxValue - index) / weight) throw new ApiException(202, "Punycode overflow");
                        index += digit * weight;
                        int threshold = step <= bias ? 1 : step >= bias + 26 ? 26 : step - bias;
                        if (digit < threshold) {
                            break;
                        }
                        // The weight grows by (36 - threshold) for each digit that continues the
                        // number; it is checked so that the multiply cannot overflow.
                        if (weight > int.MaxValue / (36 - threshold)) throw new ApiException(202, "Punycode overflow");
                        weight *= 36 - threshold;
                        step += 36;
                    }
                    // The arguments mirror the encoder: the increase in index since this number
                    // began, and the length after this insertion.
                    bias = PunycodeAdapt(index - oldIndex, output.GetLength() + 1, oldIndex == 0);
                    if (index / (output.GetLength() + 1) > int.MaxValue - codePoint) throw new ApiException(202, "Punycode overflow");
                    // The quotient moves the code point forward and the remainder is the insert
                    // position. For "bcher-kva": k=10, v=21 and a=0 give 10 + 21*35 = 745, so
                    // codePoint is 128 + 745/6 = 252 ('ü') and the position is 745 % 6 = 1, which
                    // yields "bücher".
                    codePoint += index / (output.GetLength() + 1);
                    index %= output.GetLength() + 1;
                    output.Insert(index, new char[] { (char)codePoint });
                    // Moving index past the new character makes the next delta count from after
                    // it, matching the encoder's ordering.
                    index++;
                }
                return output.GetText();
            }
        }

        /// <summary>
        /// Calculates the basic punycode digit.
        /// </summary>
        /// <param name="codePoint">The code point.</param>
        /// <returns>System.Int32.</returns>
        private static int PunycodeDigitValue(int codePoint) {
            // '0' to '9' map to 26 to 35 and letters of either case to 0 to 25; anything else
            // gives 36, which callers treat as invalid.
            if (codePoint >= 48 && !(codePoint > 57)) return codePoint - 48 + 26;
            else if (codePoint >= 97 && !(codePoint > 122)) return codePoint - 97;
            else if (codePoint >= 65 && !(codePoint > 90)) return codePoint - 65; else return 36;
        }

        /// <summary>
        /// Returns the character for a punycode digit.
        /// </summary>
        /// <param name="digit">The digit.</param>
        /// <returns>System.Char.</returns>
        private static char PunycodeDigitChar(int digit) {
            // This is the inverse of PunycodeDigitValue: 0 to 25 give lowercase 'a' to 'z' and 26
            // to 35 give '0' to '9', so the output is always lowercase.
            if (digit > 25) return (char)(digit - 26 + 48); else return (char)(digit + 97);
        }

        /// <summary>
        /// Adapts the bias.
        /// </summary>
        /// <param name="delta">The delta.</param>
        /// <param name="numPoints">The numpoints.</param>
        /// <param name="firstTime">if set to <c>true</c> [firsttime].</param>
        /// <returns>System.Int32.</returns>
        private static int PunycodeAdapt(int delta, int numPoints, bool firstTime) {
            // The first adaptation divides delta by 700 and later ones halve it.
            delta = firstTime ? delta / 700 : delta >> 1;
            // Adding delta / numPoints scales the estimate up for longer strings.
            delta += delta / numPoints;
            int k = 0;
            // calculate number of expected digits from prognosis
            for (k = 0; delta > ((36 - 1) * 26) / 2; k += 36) {
                // loop until scale back is done
                delta /= (36 - 1);
            }
            // The final step gives k + 36 * delta / (delta + 38). In the "bücher" example, delta
            // 745 becomes 745 / 700 = 1, then 1 + 1/6 = 1, the loop does not run, and the new bias
            // is 36 * 1 / 39 = 0.
            return k + (36 - 1 + 1) * delta / (delta + 38);
        }

        /// <summary>
        /// Decodes UTF-7.
        /// </summary><param name="data">The data.</param>
        /// <returns>System.String.</returns>
        internal string Utf7Decode(string data) {
            // The shift characters are '+' (43) to start and '-' (45) to end a section; modified
            // UTF-7 starts with '&' (38) instead. When data is null the bytes come from Source and
            // all output goes to OutputStream, so the returned string stays empty. Otherwise the
            // raw bytes of data are decoded into the returned string.
            byte[] shift = new byte[] { 43, 45 };
            if (isModifiedUtf7) shift[0] = 38;
            TextBuilder result = new TextBuilder();
            ByteBuffer3 encoded = new ByteBuffer3();
            int read;
            bool inBase64 = false;
            ByteArrayTarget decodedTarget = new ByteArrayTarget();
            IAuthMethod input = Source;
            bool fromStream = true;
            // Progress is reported only when reading the shared stream, not when decoding a string
            // passed in.
            if ((object)data != null) {
                fromStream = false;
                input = new ByteArraySource(StringUtil2.ToRawBytes(data));
            }
            // read base64 data from the input and convert it to UTF-16,
            // also for modified UTF-7.
            while (true) {
                if (fromStream) ReportProgress();
                read = input.ReadByte();
                if (read < 0 && !inBase64) return result.GetText();
                // The high bit is dropped, so the value always indexes within the 128-entry
                // base64Decode table.
                byte value = (byte)(read & 0x007f);
                // A shift character outside a section opens one and clears the base64 buffer.
                if (!inBase64 && value == shift[0]) {
                    // start decode session
                    inBase64 = true;
                    encoded.Reset();
                } else if (inBase64 && (read < 0 || value == shift[1] || !(base64Decode[value] >= 0 && base64Decode[value] < 64 || isModifiedUtf7 && value == 44))) {
                    // end decode session: '-' is dropped, the end of input or any other non-base64 char also ends it
                    inBase64 = false;
                    // Reaching here means the section was ended by the terminator, by the end of
                    // input, or by a character outside the base64 alphabet (',' is allowed in
                    // modified mode). An empty section such as "+-" stands for the shift character
                    // itself, so "+-" decodes to "+".
                    if (encoded.GetCount() == 0) {
                        // was + - char 
                        if (fromStream) OutputStream.WriteLowByte(shift[0]); else result.Append((char)(shift[0] & 0xff));
                    } else {
                        // try add missing =:s
                        while (encoded.GetCount() % 4 != 0) {
                            // The data is padded with '=' (61) to a multiple of four, so a section
                            // written without padding can still be decoded. For example "AGE"
                            // becomes "AGE=", which decodes to the bytes 00 61.
                            encoded.AppendLowByte(61);
                        }
                        ByteArraySource base64Source = new ByteArraySource(encoded.ToArray());
                        // The reusable target is prepared before each section is decoded into it.
                        decodedTarget.p();
                        this.DecodeBase64Core(base64Source, decodedTarget, false);
                        byte[] bytes = decodedTarget.r();
                        TextBuilder chars = new TextBuilder();
                        // The decoded bytes are read as big-endian UTF-16, so 00 61 becomes 'a'.
                        for (int i = 0; i < bytes.Length; i += 2) {
                            chars.Append((char)(((bytes[i] & 0xff) << 8) | (bytes[i + 1] & 0xff)));
                        }
                        if (fromStream) OutputStream.Write(StringUtil2.ToRawBytes(chars.GetText())); else result.Append(chars.GetText());
                    }
                    // At the end of input, the last open section has been flushed by now, so
                    // decoding stops here.
                    if (read < 0) return result.GetText();
                    // The '-' terminator is consumed, but any other character that closed the
                    // section is kept and copied as a normal character.
                    if (value != shift[1]) { if (fromStream) OutputStream.WriteLowByte(value); else result.Append((char)(value & 0xff)); }
                } else if (!inBase64) {
                    // normal char                     
                    if (fromStream) OutputStream.WriteLowByte(value); else result.Append((char)(value & 0xff));
                } else {
                    // decoding session, convert , to /
                    if (isModifiedUtf7 && value == 44) value = 47;
                    // In modified mode, ',' (44) has just been turned back into '/' (47), so the
                    // standard base64 decoder can read it.
                    encoded.AppendByte(value);
                }
            }
        }

        /// <summary>
        /// Asynchronously decodes UTF-7.
        /// </summary><param name="data">The data.</param>
        /// <returns>Task&lt;System.String&gt;.</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.Utf7Decoder))]

        internal System.Threading.Tasks.Task<string> Utf7DecodeAsync(string data) {
            // The optional string is passed to the machine as Input, so the same two modes apply
            // as in Utf7Decode.
            CodecOptions.Utf7Decoder machine = new CodecOptions.Utf7Decoder();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
            machine.Owner = this;
            machine.Input = data;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.Utf7Decoder>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Encodes UTF-7.
        /// </summary><param name="data">The data.</param>
        /// <returns>System.String.</returns>
        internal string Utf7Encode(string data) {
            // if data is specified the input stream is not read
            // collects the bytes read from the input stream
            ByteBuffer3 input = new ByteBuffer3();
            // collects the utf7 encoded bytes
            ByteBuffer3 output = new ByteBuffer3();
            string text;
            // true when the text is read from the input stream
            bool fromStream;
            // With a string argument, the encoded text is collected and returned. Without one, all
            // of Source is read and the encoding is written to OutputStream, so the returned
            // string is empty.
            if ((object)data != null) {
                text = data;
                fromStream = false;
            } else { // read all bytes from input stream
                byte[] chunk = new byte[1000];
                int read;
                while (!((read = Source.ReadBuffer(chunk)) == -1)) {
                    ReportProgress();
                    input.Append(chunk, 0, read);
                }
                text = EncodingHelpers.Y(input.ToArray());
                fromStream = true;
            }
            // When the text is null, the still empty output buffer is returned as a string.
            if ((object)text == null) return output.ToRawString(); else {
                // shift-in and shift-out characters
                byte[] shift = new byte[] { 43, 45 };
                if (isModifiedUtf7) shift[0] = 38;
                // used to convert char to bytes
                byte[] pair = new byte[2];
                ByteBuffer3 pending = new ByteBuffer3();
                for (int i = 0; i < text.Length; i++) {
                    // Each UTF-16 char is split into a high byte and a low byte in big-endian
                    // order, which is also the byte order the decoder expects.
                    pair[0] = (byte)(text[i] >> 8);
                    pair[1] = (byte)text[i];
                    // Any character above 255 is buffered for the next base64 section rather than
                    // written directly.
                    if (pair[0] != 0) {
                        pending.Put(pair);
                    } else if (pair[1] == shift[0]) {
                        if (fromStream) {
                            OutputStream.Write(this.Utf7FlushBits(pending, shift));
                            OutputStream.Write(shift);
                        } else {
                            output.Put(this.Utf7FlushBits(pending, shift));
                            output.Put(shift);
                        }
                    } else if ((isModifiedUtf7 &&
                        pair[1] >= 32 && !(pair[1] > 126)) ||
                        !isModifiedUtf7 && (
                        pair[1] >= 39 && pair[1] <= 41 ||
                        pair[1] >= 44 && pair[1] <= 58 ||
                        pair[1] == 63 ||
                        pair[1] >= 65 && pair[1] <= 90 ||
                        pair[1] >= 97 && pair[1] <= 122 ||
                        pair[1] == 32 || pair[1] == 9 || pair[1] == 13 || pair[1] == 10)) {
                        // Characters in the direct set are written as they are, after any pending
                        // section is closed. In modified mode the set is printable ASCII from 32
                        // to 126. In standard mode it is ' ( ) , - . / 0 to 9 : ? A to Z a to z,
                        // plus space, tab, CR and LF.
                        if (fromStream) {
                            OutputStream.Write(this.Utf7FlushBits(pending, shift));
                            OutputStream.WriteLowByte(pair[1]);
                        } else {
                            output.Put(this.Utf7FlushBits(pending, shift));
                            output.AppendLowByte((ushort)(pair[1] & 0xff));
                        }
                    } else {
                        // Every other character, such as '!' or '~' in standard mode, DEL and 128
                        // to 255, joins the base64 section. So "£1" is written as '+', the base64
                        // of the bytes 00 A3, '-', and then '1'.
                        pending.Put(pair);
                    }
                }
                if (fromStream) {
                    // A section still open at the end of the text is closed here, so the output
                    // never ends inside base64.
                    OutputStream.Write(this.Utf7FlushBits(pending, shift));
                } else {
                    output.Put(this.Utf7FlushBits(pending, shift));
                }
                return output.ToRawString();
            }
        }

        /// <summary>
        /// Asynchronously encodes UTF-7.
        /// </summary><param name="data">The data.</param>
        /// <returns>Task&lt;System.String&gt;.</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.Utf7Encoder))]

        internal System.Threading.Tasks.Task<string> Utf7EncodeAsync(string data) {
            CodecOptions.Utf7Encoder machine = new CodecOptions.Utf7Encoder();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<string>.Create();
            machine.Owner = this;
            machine.Input = data;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.Utf7Encoder>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Encodes the buffered UTF-16 bytes as a shifted base64 section.
        /// </summary><param name="pending">The buffered bytes.</param><param name="shift">The shift characters.</param>
        /// <returns>System.Byte[].</returns>
        private byte[] Utf7FlushBits(ByteBuffer3 pending, byte[] shift) {
            // Null or empty input returns CharsetHolder.awa at once, with no shift characters.
            if (pending == null || !(pending.GetCount() > 0)) return CharsetHolder.awa; else {
                ByteArraySource source = new ByteArraySource(pending.ToArray());
                ByteArrayTarget target = new ByteArrayTarget();
                // The base64 text is wrapped between the start shift character and '-'.
                target.WriteLowByte(shift[0]);
                this.WriteBase64(source, target, false, false, false);
                target.WriteLowByte(shift[1]);
                byte[] encoded = target.r();
                // modified UTF-7 uses ',' in place of '/'
                if (isModifiedUtf7) {
                    for (int i = 0; i < encoded.Length; i++) {
                        // Only the encoded bytes of this section are changed; the direct
                        // characters around it were written elsewhere.
                        if (encoded[i] == 47) encoded[i] = 44;
                    }
                }
                // The caller's buffer is cleared here, because Utf7Encode keeps reusing the same
                // pending buffer for the next section.
                pending.Reset();
                return encoded;
            }
        }

        /// <summary>
        /// Asynchronously encodes the buffered UTF-16 bytes as a shifted base64 section.
        /// </summary><param name="pending">The buffered bytes.</param><param name="shift">The shift characters.</param>
        /// <returns>System.Byte[].</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.Base64Utf16Encoder))]

        private System.Threading.Tasks.Task<byte[]> Utf7FlushBitsAsync(ByteBuffer3 pending, byte[] shift) {
            // The buffered bytes and shift characters are copied into the machine's fields before
            // it starts.
            CodecOptions.Base64Utf16Encoder machine = new CodecOptions.Base64Utf16Encoder();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<byte[]>.Create();
            machine.Owner = this;
            machine.sourceStream = pending;
            machine.sourceBytes = shift;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.Base64Utf16Encoder>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Writes the HMAC of the input.
        /// </summary>
        /// <exception cref="ApiException">The HMAC algorithm is not supported.</exception>
        private void WriteHmac() {
            try {
                // hashName is split on '-'. "SHA1", "MD5" and "RIPEMD160" name an algorithm in one
                // part, while "SHA" needs a second part of 224, 256, 384 or 512. A further numeric
                // part gives a bit length to truncate to: "SHA-256-128" gives HMACSHA256 cut to 16
                // bytes, and "SHA1-80" gives 10 bytes. "SHA-1" matches no branch and is rejected.
                string[] parts = StringUtil2.Split(hashName, "-", true);
                int lengthIndex = 1;
                string algorithm = null;
                if (StringUtil2.EqualsIgnoreCase("SHA1", parts[0])) {
                    algorithm = "HMACSHA1";
                } else if (StringUtil2.EqualsIgnoreCase("MD5", parts[0])) {
                    algorithm = "HMACMD5";
                } else if (StringUtil2.EqualsIgnoreCase("RIPEMD160", parts[0])) {
                    algorithm = "HMACRIPEMD160";
                } else if (StringUtil2.EqualsIgnoreCase("SHA", parts[0]) && parts.Length >= 2) {
                    lengthIndex = 2;
                    if (StringUtil2.EqualsIgnoreCase("224", parts[1])) {
                        algorithm = "HMACSHA224";
                    } else if (StringUtil2.EqualsIgnoreCase("256", parts[1])) {
                        algorithm = "HMACSHA256";
                    } else if (StringUtil2.EqualsIgnoreCase("384", parts[1])) {
                        algorithm = "HMACSHA384";
                    } else if (StringUtil2.EqualsIgnoreCase("512", parts[1])) {
                        algorithm = "HMACSHA512";
                    }
                }
                // The exception thrown here is caught by the handler below and rethrown as a new
                // ApiException with code 19, built from its message.
                if ((object)algorithm == null) {
                    throw new ApiException(19, "HMAC algorithm \"" + parts[0] + "\" is not supported.");
                }
                byte[] hash = ComputeKeyedHash(algorithm);
                // truncate to the requested number of bits
                int length = hash.Length;
                if (parts.Length > lengthIndex) {
                    // The bit count is divided by 8 with truncation, so 100 gives 12 bytes, and a
                    // count larger than the hash leaves the full hash.
                    length = System.Math.Min(length, int.Parse(parts[lengthIndex]) / 8);
                }
                OutputStream.Write(hash, 0, length);
            } catch (System.Exception ex) {
                // Every failure, including a bad number in hashName or an error from the hash
                // itself, surfaces as ApiException code 19.
                throw new ApiException(19, ApiException.ErrorMessage(ex));
            }
        }

        /// <summary>
        /// Asynchronously writes the HMAC of the input.
        /// </summary>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.HmacSetupMachine))]
        private System.Threading.Tasks.Task WriteHmacAsync() {
            CodecOptions.HmacSetupMachine machine = new CodecOptions.HmacSetupMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.HmacSetupMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Computes the keyed hash of the input.
        /// </summary><param name="algorithm">The algorithm.</param>
        /// <returns>System.Byte[].</returns>
        private byte[] ComputeKeyedHash(string algorithm) {
            // The algorithm object is created by name, keyed with hmacKey, and then reads Source
            // to the end to compute the hash.
            System.Security.Cryptography.KeyedHashAlgorithm hmac = HashFactory.CreateHmac(algorithm);
            HashFactory.SetHmacKey(hmac, hmacKey);
            byte[] hash = hmac.ComputeHash(Source);
            return hash;
        }

        /// <summary>
        /// Asynchronously computes the keyed hash of the input.
        /// </summary><param name="algorithm">The algorithm.</param>
        /// <returns>Task&lt;System.Byte[]&gt;.</returns>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.HashOfStreamMachine))]

        private System.Threading.Tasks.Task<byte[]> ComputeKeyedHashAsync(string algorithm) {
            // The algorithm name is passed to the machine through its KeyText field.
            CodecOptions.HashOfStreamMachine machine = new CodecOptions.HashOfStreamMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder<byte[]>.Create();
            machine.Owner = this;
            machine.KeyText = algorithm;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.HashOfStreamMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Creates the yEnc header line.
        /// </summary><param name="part">The part.</param><param name="lineSize">Size of the line.</param><param name="fileSize">Size of the file.</param><param name="name">Name of the file.</param>
        /// <returns>System.String.</returns>
        private string BuildYBeginHeader(int part, int lineSize, long fileSize, string name) {
            // This builds lines such as "=ybegin part=2 line=128 size=5000 name=a.bin". A part of
            // 0 or less leaves out "part=", which is how single-part output is written, and an
            // empty name leaves out "name=".
            TextBuilder header = new TextBuilder("=ybegin");
            if (part > 0) {
                header.Append(" part=" + part);
            }
            header.Append(" line=" + lineSize);
            header.Append(" size=" + fileSize);
            if (name.Length > 0) {
                header.Append(" name=" + name);
            }
            return header.GetText();
        }

        /// <summary>
        /// Creates the yEnc trailer line.
        /// </summary><param name="size">The size.</param><param name="fullCrc">The full CRC.</param>
        /// <returns>System.String.</returns>
        private string BuildYEndTrailer(long size, Crc32 fullCrc) {
            // The crc32 field is added only when a whole-file CRC is being kept.
            string trailer = "=yend size=" + size;
            if (fullCrc != null) {
                trailer = trailer + " crc32=" + StringUtil2.FormatHex(fullCrc.GetValue(), 4, isDisposed);
            }
            return trailer;
        }

        /// <summary>
        /// Creates the yEnc part line.
        /// </summary><param name="begin">The begin.</param><param name="length">The length.</param>
        /// <returns>System.String.</returns>
        private string BuildYPartLine(long begin, long length) {
            // begin is a zero-based offset, while yEnc part bounds are one-based and inclusive, so
            // begin 0 with length 1000 gives "begin=1 end=1000".
            return "=ypart begin=" + (begin + 1) + " end=" + (begin + length);
        }

        /// <summary>
        /// Creates the yEnc trailer line of a part.
        /// </summary><param name="part">The part.</param><param name="partSize">The part size.</param><param name="partCrc">The part CRC.</param><param name="fullCrc">The full CRC.</param>
        /// <returns>System.String.</returns>
        private string BuildYEndPartTrailer(long part, long partSize, Crc32 partCrc, Crc32 fullCrc) {
            // The part CRC is always written; the whole-file crc32 is added only when the caller
            // passes it, which happens on the last part.
            string trailer = "=yend size=" + partSize +
                " part=" + part +
                " pcrc32=" + StringUtil2.FormatHex(partCrc.GetValue(), 4, isDisposed);
            if (fullCrc != null) {
                trailer = trailer + " crc32=" + StringUtil2.FormatHex(fullCrc.GetValue(), 4, isDisposed);
            }
            return trailer;
        }

        /// <summary>
        /// Writes the yEnc encoded body.
        /// </summary><param name="count">The count.</param><param name="partCrc">The part CRC.</param><param name="fullCrc">The full CRC.</param>
        private void WriteEncodedBody(long count, Crc32 partCrc, Crc32 fullCrc) {
            // The buffer holds ChunkSize + 1 bytes because the flush check runs after each input
            // byte. A line can hold at most ChunkSize - 1 bytes before an escaped byte adds two
            // more.
            byte[] line = new byte[ChunkSize + 1];
            int length = 0;
            while (count > 0) {
                int value = Source.ReadByte();
                ReportProgress();
                // end of input
                if (value == -1) {
                    // Input that ends before count bytes have been read throws a plain Exception,
                    // which WriteYEncStream wraps in an ApiException.
                    throw new System.Exception();
                }
                // update crc
                if (partCrc != null) {
                    // Both CRCs are computed over the raw input bytes before encoding, which is
                    // what the decoder checks against.
                    partCrc.Update(value);
                }
                if (fullCrc != null) {
                    fullCrc.Update(value);
                }
                // The byte cast wraps the sum modulo 256, so 214 + 42 becomes 0.
                byte encoded = (byte)(value + 42);
                //escape null, newline, carriage return, equal sign
                if (encoded == 0 || encoded == 10 || encoded == 13 || encoded == 61) {
                    // The escaped form is '=' followed by the value plus 64. For example, 0
                    // becomes "=@" and '=' itself (61) becomes "=}".
                    line[length++] = 61;           // escape
                    line[length++] = (byte)(encoded + 64);
                } else {
                    line[length++] = encoded;
                }
                if (length >= ChunkSize) {
                    // A full line is written, followed by CharsetHolder.awe, and the buffer starts
                    // over.
                    OutputStream.Write(line, 0, length);
                    OutputStream.Write(CharsetHolder.awe);
                    length = 0;
                }
                count--;
            }
            // write the last, shorter line
            if (length > 0) {
                // Only a non-empty remainder is written, so an input that fills lines exactly ends
                // without an empty line.
                OutputStream.Write(line, 0, length);
                OutputStream.Write(CharsetHolder.awe);
            }
        }

        /// <summary>
        /// Asynchronously writes the yEnc encoded body.
        /// </summary><param name="count">The count.</param><param name="partCrc">The part CRC.</param><param name="fullCrc">The full CRC.</param>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.YEncEncodeMachine))]

        private System.Threading.Tasks.Task WriteEncodedBodyAsync(long count, Crc32 partCrc, Crc32 fullCrc) {
            // The byte count and both CRC objects are passed to the machine before it starts.
            CodecOptions.YEncEncodeMachine machine = new CodecOptions.YEncEncodeMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.RemainingCount = count;
            machine.FirstSink = partCrc;
            machine.SecondSink = fullCrc;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.YEncEncodeMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Writes the input yEnc encoded.
        /// </summary>
        /// <exception cref="ApiException">ApiException</exception>
        internal void WriteYEncStream() {
            try {
                // The total size is taken from Source.uB() and written in every header.
                long size = Source.uB();
                // A bufferCount of 0 turns off the whole-file CRC, so no crc32 field is written.
                Crc32 fullCrc = bufferCount == 0 ? null : new Crc32();
                // do multipart
                if (size > partSize && partSize > 0) {
                    long done = 0;         // bytes handled
                    int part = 1;          // part
                    while (done < size) {
                        // Each part gets a fresh CRC, while fullCrc keeps running over all the
                        // parts.
                        Crc32 partCrc = new Crc32();
                        OutputStream.Write(EncodingHelpers.o(this.BuildYBeginHeader(part, ChunkSize, size, fileName) + "\r\n"));
                        // Only the last part can be shorter than partSize.
                        long length = done + partSize > size ? size - done : partSize;
                        OutputStream.Write(EncodingHelpers.o(this.BuildYPartLine(done, length) + "\r\n"));
                        WriteEncodedBody(length, partCrc, fullCrc);
                        // count, part crc, full crc
                        string trailer = this.BuildYEndPartTrailer(part, length, partCrc, done + length == size ? fullCrc : null) + "\r\n";
                        OutputStream.Write(EncodingHelpers.o(trailer));
                        done += length;
                        part++;
                    }
                } else {
                    // do non-multipart
                    // write first line
                    OutputStream.Write(EncodingHelpers.o(this.BuildYBeginHeader(0, ChunkSize, size, fileName) + "\r\n"));
                    // make yenc
                    WriteEncodedBody(size, null, fullCrc);
                    // In single-part mode the trailer is written without the "\r\n" that ends the
                    // multipart trailers.
                    string trailer = this.BuildYEndTrailer(size, fullCrc); // write last line
                    OutputStream.Write(EncodingHelpers.o(trailer));
                }
            } catch (System.Exception ex) {
                // Any failure, including a short input or a write error, is rethrown wrapped in an
                // ApiException.
                throw new ApiException(ex);
            }
        }

        /// <summary>
        /// Asynchronously writes the input yEnc encoded.
        /// </summary>
        /// <exception cref="ApiException">ApiException</exception>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.PartWriteMachine))]

        internal System.Threading.Tasks.Task WriteYEncStreamAsync() {
            CodecOptions.PartWriteMachine machine = new CodecOptions.PartWriteMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.PartWriteMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Checks that the line starts with the expected keyword.
        /// </summary><param name="line">The line.</param><param name="head">The head.</param>
        /// <exception cref="ApiException">ApiException</exception>
        private void RequirePrefix(string line, string head) {
            // The match is ordinal and case-sensitive and must start at the beginning of the line.
            if (!line.StartsWith(head, System.StringComparison.Ordinal)) {
                throw new ApiException(1, "Protocol error. " + head + " not found.");
            }
        }

        /// <summary>
        /// Reads the number that follows the keyword in a line.
        /// </summary><param name="line">The line.</param><param name="head">The head.</param>
        /// <returns>System.Int32.</returns>
        /// <exception cref="ApiException">ApiException</exception>
        private int ParseTrailerNumber(string line, string head) {
            // The value runs from just after head to the next space, or else the next tab, or else
            // the end of the line, and is parsed as hex. For example " pcrc32=1a2b3c4d size=9"
            // gives 0x1A2B3C4D. A missing head and an unparsable value throw different protocol
            // errors.
            int start = line.IndexOf(head, System.StringComparison.Ordinal);
            if (start != -1) {
                try {
                    int end = line.IndexOf(" ", start + head.Length, System.StringComparison.Ordinal);
                    if (end == -1) {
                        end = line.IndexOf("\t", start + head.Length, System.StringComparison.Ordinal);
                    }
                    if (end == -1) {
                        end = line.Length;
                    }
                    // The parsed long is narrowed to int, the same narrowing VerifyTrailerCrc
                    // applies to the computed CRC.
                    return (int)StringUtil2.ParseHexLong(StringUtil2.Substring(line, start + head.Length, end));
                } catch (System.Exception) {
                    throw new ApiException(1, "Protocol error. Trailer line contains an invalid " + head + " value.");
                }
            } else {
                throw new ApiException(1, "Protocol error. Trailer line does not contain a " + head + " value.");
            }
        }

        /// <summary>
        /// Checks the CRC in the specified line.
        /// </summary><param name="line">The line.</param><param name="head">The head.</param><param name="crc">The crc32.</param>
        /// <exception cref="ApiException">ApiException</exception>
        private void VerifyTrailerCrc(string line, string head, Crc32 crc) {
            // Both sides are narrowed to int, so a trailer value of ffffffff matches a computed
            // CRC of 0xFFFFFFFF.
            if (this.ParseTrailerNumber(line, head) != (int)crc.GetValue()) {
                throw new ApiException(1, "Protocol error. Failed CRC32 verification.");
            }
        }

        /// <summary>
        /// Decodes a yEnc body line.
        /// </summary><param name="line">The line.</param><param name="length">The length.</param><param name="partCrc">The part CRC.</param><param name="fullCrc">The full CRC.</param>
        /// <exception cref="ApiException">ApiException</exception>
        private void DecodeYEncBody(byte[] line, int length, Crc32 partCrc, Crc32 fullCrc) {
            for (int i = 0; i < length; i++) {
                // An escape must be followed by another byte on the same line; a '=' as the last
                // byte is a protocol error.
                if (line[i] == 61 && i + 1 >= length) {
                    throw new ApiException(1, "Protocol error. Incomplete escape sequence.");
                }
                // An escaped byte has 64 subtracted first, then 42 for every byte. For example
                // "=@" gives 64-64-42 = -42, whose low byte is 214, reversing the encoder. A plain
                // 'k' (107) gives 65.
                int value = (int)(line[i] == 61 ? line[i = i + 1] - 64u : line[i]);
                try {
                    value -= 42;
                    // Each decoded byte is written at once, so output is streamed line by line;
                    // partCrc must be non-null here, and DecodeYEncStream always passes one.
                    OutputStream.WriteLowByte(value);
                    partCrc.Update(value);
                    if (fullCrc != null) {
                        fullCrc.Update(value);
                    }
                } catch (System.Exception ex) {
                    throw new ApiException(ex);
                }
            }
        }

        /// <summary>
        /// Asynchronously decodes a yEnc body line.
        /// </summary><param name="line">The line.</param><param name="length">The length.</param><param name="partCrc">The part CRC.</param><param name="fullCrc">The full CRC.</param>
        /// <exception cref="ApiException">ApiException</exception>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.YEncDecodeMachine))]

        private System.Threading.Tasks.Task DecodeYEncBodyAsync(byte[] line, int length, Crc32 partCrc, Crc32 fullCrc) {
            // The line, its length and both CRC objects are copied into the machine before it
            // starts.
            CodecOptions.YEncDecodeMachine machine = new CodecOptions.YEncDecodeMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.Data = line;
            machine.Count = length;
            machine.FileCrc = partCrc;
            machine.PartCrc = fullCrc;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.YEncDecodeMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Asynchronously decodes yEnc input.
        /// </summary>
        /// <exception cref="ApiException">ApiException</exception>
        [System.Runtime.CompilerServices.AsyncStateMachine(typeof(CodecOptions.LineReadMachine))]

        internal System.Threading.Tasks.Task DecodeYEncStreamAsync() {
            // The same start pattern as the other wrappers, here for the line-reading yEnc
            // decoder.
            CodecOptions.LineReadMachine machine = new CodecOptions.LineReadMachine();
            machine.Builder = System.Runtime.CompilerServices.AsyncTaskMethodBuilder.Create();
            machine.Owner = this;
            machine.State = -1;
            machine.Builder.Start<CodecOptions.LineReadMachine>(ref machine);
            return machine.Builder.Task;
        }

        /// <summary>
        /// Decodes yEnc input.
        /// </summary>
        /// <exception cref="ApiException">ApiException</exception>
        internal void DecodeYEncStream() {
            // Phase 1 expects a =ybegin line, phase 2 a =ypart line, and phase 3 body lines until
            // =yend, after which phase 1 starts again. This is how parts written one after another
            // are read in sequence.
            int value;
            int phase = 1;
            byte[] line = new byte[4096]; // internal buffer
            int length = 0;         // pointer
            string text;
            string trailer = null;
            Crc32 partCrc = new Crc32();
            // As in encoding, a bufferCount of 0 turns off the whole-file CRC.
            Crc32 fullCrc = (bufferCount == 0 ? null : new Crc32());
            while (true) {
                try {
                    // Bytes are read one at a time, and each read reports progress.
                    value = Source.ReadByte();
                    ReportProgress();
                } catch (System.IO.IOException ex) {
                    throw new ApiException(ex);
                }
                if (value == -1) {
                    // A last line with no line ending is kept only as the trailer; it is not
                    // decoded as body data.
                    if (length != 0) trailer = StringUtil2.RawText(line, 0, length);
                    break;
                }
                // CR and LF both end a line, so a CRLF pair yields one line followed by an empty
                // one, which is skipped.
                if (value != 13 && value != 10) {
                    if (length >= line.Length) {
                        // The line buffer doubles when full, so long lines are not cut off.
                        System.Array.Resize(ref line, line.Length * 2);
                    }
                    line[length++] = (byte)value;
                } else {
                    if (length == 0) continue;
                    text = StringUtil2.RawText(line, 0, length);
                    switch (phase) {
                        case 1:
                            this.RequirePrefix(text, "=ybegin ");
                            int nameIndex = text.IndexOf(" name=", System.StringComparison.Ordinal);
                            // The name is everything after " name=" up to the end of the line, so
                            // it may contain spaces; it replaces fileName for each header read.
                            fileName = (nameIndex == -1 ? "" : StringUtil2.SubstringFrom(text, nameIndex + 6));
                            // A header with " part=" must be followed by a =ypart line; otherwise
                            // body lines come next.
                            phase = text.IndexOf(" part=", System.StringComparison.Ordinal) != -1 ? 2 : 3;
                            break;
                        case 2:
                            this.RequirePrefix(text, "=ypart ");
                            phase = 3;
                            break;
                        case 3:
                            if (text.StartsWith("=yend ", System.StringComparison.Ordinal)) {
                                if (text.IndexOf(" part=", System.StringComparison.Ordinal) != -1) {
                                    // The part CRC is checked only when the =yend line has a part
                                    // field, and it is reset after every =yend, so each part is
                                    // checked on its own.
                                    VerifyTrailerCrc(text, " pcrc32=", partCrc);
                                }
                                partCrc = new Crc32();
                                // The most recent =yend line is kept for the whole-file check
                                // after the loop.
                                trailer = text;
                                phase = 1;
                            } else {
                                // Each body line is decoded as soon as it ends, so output is
                                // written while the input is still being read.
                                DecodeYEncBody(line, length, partCrc, fullCrc);
                            }
                            break;
                        default:
                            break;
                    }
                    length = 0;
                }
            }
            // bufferCount 0 skips the whole-file check. With 1, the check runs only when the
            // trailer holds a readable crc32 value, and a missing one is accepted. Any other value
            // requires the check.
            switch (bufferCount) {
                case 0:
                    return;
                case 1:
                    try {
                        this.ParseTrailerNumber(trailer, " crc32=");
                    } catch (System.Exception) {
                        return;
                    }
                    break;
            }
            // The last trailer's crc32 is compared with the CRC computed over every decoded byte
            // of every part.
            VerifyTrailerCrc(trailer, " crc32=", fullCrc);
        }

        /// <summary>
        /// Reports progress to the owner.
        /// </summary><param name="value">The value.</param>
        public void ReportProgress(int value) {
            // With no owner, the progress value is dropped.
            if (owner != null) {
                owner.k(value);
            }
        }

        private static char[] base64Alphabet = new char[64];

        private static char[] base32Alphabet = new char[64];

        /// <summary>
        /// Indexed by a 7-bit byte value; an entry from 0 to 63 marks a base64 symbol, which is how
        /// Utf7Decode tells where a section ends.
        /// </summary>
        private static sbyte[] base64Decode = new sbyte[128];

        private static sbyte[] base32Decode = new sbyte[256];

        /// <summary>
        /// Static fields are set in text order, so this is 128, the length of base64Decode.
        /// </summary>
        private static int base64DecodeLength = base64Decode.Length;

        /// <summary>
        /// Likewise this is 256, the length of base32Decode.
        /// </summary>
        private static int base32DecodeLength = base32Decode.Length;

        /// <summary>
        /// Indexed by nibble value 0 to 15, giving a lowercase hex digit.
        /// </summary>
        private static char[] hexLowerChars = new char[]{
            '0', '1', '2', '3', '4', '5', '6', '7', '8', '9',
            'a', 'b', 'c', 'd', 'e', 'f'};

        /// <summary>
        /// The same nibble table with uppercase letters.
        /// </summary>
        private static char[] hexUpperChars = new char[]{
            '0', '1', '2', '3', '4', '5', '6', '7', '8', '9',
            'A', 'B', 'C', 'D', 'E', 'F'};

        /// <summary>
        /// The request is forwarded to the base class's ReadHeaderAsync and its task is returned as
        /// is.
        /// </summary>
        private System.Threading.Tasks.Task<string> ConvertToStringAsync(CommandRequest request) => base.ReadHeaderAsync(request);

        /// <summary>
        /// Resets the owner and completes.
        /// </summary>
        private sealed class FinishStateMachine : System.Runtime.CompilerServices.IAsyncStateMachine {
            /// <summary>
            /// This machine has no await, so one MoveNext call runs Reset and finishes. State -2
            /// marks it done, and the builder's task carries either the completion or the exception
            /// from Reset.
            /// </summary>
            public int State;
            public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
            public CodecOptions Owner;

            public FinishStateMachine() { }

            void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
                try {
                    this.Owner.Reset();
                } catch (System.Exception ex) {
                    State = -2;
                    Builder.SetException(ex);
                    return;
                }
                State = -2;
                Builder.SetResult();
            }

            /// <summary>
            /// Nothing needs to be stored here, because the machine is a class and the builder
            /// already holds a reference to this same instance.
            /// </summary>
            void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
            }
        }

    }
}
