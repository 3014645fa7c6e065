/*
 * Computes a cut-down HMAC of the input j, and converts between raw bytes and yEnc text, writing
 * the result to c. U9 parses the algorithm text gwh, gets the digest from fC and writes all of it
 * or its leading bytes. Sq reads the input length, then writes either one yEnc block or a run of
 * parts of at most gxb bytes each. Every block or part is framed around AO, which escapes the
 * bytes and wraps lines at gxc. S9 splits its input into lines and steps through =ybegin, =ypart,
 * data and =yend lines, handing data lines to r and checking CRCs as gxd asks. All of them work on
 * the current positions of j and c.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal sealed partial class CodecOptions
    {
        /// <summary>
        /// Maps gwh to an HMAC name, writes that digest to c, and turns any failure into an
        /// ApiException with code 19.
        /// </summary>
        internal async Task U9()
        {
            string[] parts = null;
            int lengthIndex = 1;
            string algorithm = null;
            byte[] hash = null;
            int length = 0;

            try
            {
                // The first token names the algorithm; a token after the name, if present, is a
                // bit length to cut the digest to.
                parts = StringUtil2.Split(gwh, "-", true);

                if (StringUtil2.EqualsIgnoreCase("SHA1", parts[0]))
                {
                    algorithm = "HMACSHA1";
                }
                else if (StringUtil2.EqualsIgnoreCase("MD5", parts[0]))
                {
                    algorithm = "HMACMD5";
                }
                else if (StringUtil2.EqualsIgnoreCase("RIPEMD160", parts[0]))
                {
                    algorithm = "HMACRIPEMD160";
                }
                else if (StringUtil2.EqualsIgnoreCase("SHA", parts[0]) && parts.Length >= 2)
                {
                    lengthIndex = 2;

                    if (StringUtil2.EqualsIgnoreCase("224", parts[1]))
                    {
                        algorithm = "HMACSHA224";
                    }
                    else if (StringUtil2.EqualsIgnoreCase("256", parts[1]))
                    {
                        algorithm = "HMACSHA256";
                    }
                    else if (StringUtil2.EqualsIgnoreCase("384", parts[1]))
                    {
                        algorithm = "HMACSHA384";
                    }
                    else if (StringUtil2.EqualsIgnoreCase("512", parts[1]))
                    {
                        algorithm = "HMACSHA512";
                    }
                }

                // An unknown first token, or "SHA" with a size other than 224, 256, 384 or 512,
                // leaves algorithm null; the message names only the first token, so "SHA-999"
                // reports "SHA".
                if (algorithm == null)
                {
                    throw new ApiException(19, "HMAC algorithm \"" + parts[0] + "\" is not supported.");
                }

                hash = await fC(algorithm);
                length = hash.Length;

                // The bit count can only shorten the digest: "SHA1-80" cuts 20 bytes to 80 / 8 =
                // 10, while "MD5-256" keeps 16 because 32 is larger. A non-numeric token makes
                // Int32.Parse throw, which also ends as a code-19 error.
                if (parts.Length > lengthIndex)
                {
                    length = Math.Min(length, Int32.Parse(parts[lengthIndex]) / 8);
                }

                await c.WriteAsync(hash, 0, length);
            }
            catch (Exception e)
            {
                // The unsupported-name exception is caught here too and wrapped again with code
                // 19.
                throw new ApiException(19, ApiException.ErrorMessage(e));
            }
        }

        /// <summary>
        /// Passes the name to Base64Decoder.Z, hands the resulting hasher and gwg to
        /// Base64Decoder.K, then returns the digest that DigestHelper.U gives for the hasher and j.
        /// Nothing is caught here; through U9, failures become code-19 errors.
        /// </summary>
        internal async Task<byte[]> fC(string algorithmName)
        {
            KeyedHashAlgorithm hasher = null;
            byte[] digest = null;

            hasher = Base64Decoder.Z(algorithmName);
            Base64Decoder.K(hasher, gwg);
            digest = await DigestHelper.U(hasher, j);

            return digest;
        }

        /// <summary>
        /// Reads exactly count bytes from j and writes them yEnc encoded to c, updating whichever
        /// CRCs are not null. Running out of input early throws a bare Exception.
        /// </summary>
        internal async Task AO(long count, Crc32 partCrc, Crc32 fileCrc)
        {
            // The spare byte is needed because an escape adds two bytes at once: a line at gxc - 1
            // can reach gxc + 1 before the flush check.
            byte[] line = new byte[gxc + 1];
            int length = 0;
            int current = 0;
            byte encoded = 0;
            while (count-- > 0)
            {
                current = j.ReadByte();
                Lr();

                if (current == -1)
                {
                    throw new Exception();
                }

                // The CRCs see the raw input byte, before the +42 shift.
                if (partCrc != null)
                {
                    partCrc.Update(current);
                }
                if (fileCrc != null)
                {
                    fileCrc.Update(current);
                }

                // The byte cast wraps mod 256: 214 + 42 = 256 becomes 0, and 227 + 42 = 269
                // becomes 13.
                encoded = (byte)(current + 42);
                // NUL, LF, CR and '=' are not written raw but as '=' followed by the value + 64:
                // 13 becomes "=M", 0 becomes "=@".
                if (encoded == 0 || encoded == 10 || encoded == 13 || encoded == '=')
                {
                    line[length++] = 0x3D;
                    line[length++] = (byte)(encoded + 64);
                }
                else
                {
                    line[length++] = encoded;
                }

                // A line is flushed, followed by NameComparer.awe, once it reaches gxc bytes. A
                // line that an escape pushed past the limit ends at gxc + 1.
                if (length >= gxc)
                {
                    await c.WriteAsync(line, 0, length);
                    c.Write(NameComparer.awe);
                    length = 0;
                }
            }

            // The last short line is flushed as well; with count 0 nothing is written.
            if (length > 0)
            {
                await c.WriteAsync(line, 0, length);
                c.Write(NameComparer.awe);
            }
        }

        /// <summary>
        /// Takes the length from j.uB() and writes the whole input. It splits into parts only when
        /// gxb is positive and the length exceeds it, and rethrows every failure as ApiException.
        /// </summary>
        internal async Task Sq()
        {
            long totalLength = 0;
            long done = 0;
            int partNumber = 0;
            long partLength = 0;
            Crc32 fileCrc = null;
            Crc32 partCrc = null;
            string partTrailer = "";
            string trailer = "";

            try
            {
                totalLength = j.uB();
                // The file CRC exists only when gxd is nonzero. Every part feeds it, so the final
                // trailer carries the CRC of the whole input.
                fileCrc = gxd == 0 ? null : new Crc32();

                if (totalLength > gxb && gxb > 0)
                {
                    done = 0;
                    partNumber = 1;

                    // 2500 bytes with gxb 1000 give parts 1, 2 and 3 at offsets 0, 1000 and 2000,
                    // of 1000, 1000 and 500 bytes.
                    while (done < totalLength)
                    {
                        // A fresh CRC for each part means each part CRC covers only that part's
                        // bytes.
                        partCrc = new Crc32();
                        c.Write(awn.Encode(YBeginHeader(partNumber, gxc, totalLength, gwn) + "\r\n"));
                        partLength = done + gxb > totalLength ? totalLength - done : gxb;

                        c.Write(awn.Encode(YPartLine(done, partLength) + "\r\n"));

                        await AO(partLength, partCrc, fileCrc);

                        // Only the part ending at totalLength passes fileCrc to its trailer;
                        // earlier parts pass null.
                        partTrailer = YEndPartTrailer(partNumber, partLength, partCrc, done + partLength == totalLength ? fileCrc : null) + "\r\n";

                        c.Write(awn.Encode(partTrailer));
                        done += partLength;
                        partNumber = partNumber + 1;
                    }
                }
                else
                {
                    // A single block uses part number 0 in the header, writes no part line, and
                    // gives AO no part CRC.
                    c.Write(awn.Encode(YBeginHeader(0, gxc, totalLength, gwn) + "\r\n"));
                    await AO(totalLength, null, fileCrc);
                    trailer = YEndTrailer(totalLength, fileCrc);
                    c.Write(awn.Encode(trailer));
                }
            }
            catch (Exception e)
            {
                throw new ApiException(e);
            }
        }

        /// <summary>
        /// Decodes yEnc text from j into c line by line. It checks each part trailer's pcrc32, and,
        /// depending on gxd, the final crc32 against the decoded bytes.
        /// </summary>
        internal async Task S9()
        {
            int phase = 1;
            // Holds the current line's bytes and doubles when full, so lines have no fixed length
            // limit.
            byte[] buffer = new byte[4096];
            int length = 0;
            int value = 0;
            int nameIndex = 0;
            string line = null;
            string trailer = null;
            // The part CRC starts ready for the first part and is replaced at each =yend.
            Crc32 partCrc = new Crc32();
            Crc32 fileCrc = gxd == 0 ? null : new Crc32();

            while (true)
            {
                try
                {
                    value = j.ReadByte();
                    Lr();
                }
                catch (IOException e)
                {
                    throw new ApiException(e);
                }

                // At end of input, a non-empty unterminated last line becomes the trailer as it
                // is, without going through the phase switch. Otherwise the last =yend line stays
                // the trailer.
                if (value == -1)
                {
                    if (length != 0) trailer = StringUtil2.RawText(buffer, 0, length);
                    break;
                }

                // CR and LF both end a line and empty lines are skipped, so CRLF, LF and blank
                // lines all split the same way.
                if (value != 13 && value != 10)
                {
                    if (length == buffer.Length)
                    {
                        Array.Resize(ref buffer, buffer.Length * 2);
                    }
                    buffer[length++] = (byte)value;
                    continue;
                }

                if (length == 0)
                {
                    continue;
                }

                line = StringUtil2.RawText(buffer, 0, length);
                switch (phase)
                {
                    // Phase 1 expects =ybegin, passing the line and prefix to q. The name is
                    // everything after " name=" to the end of the line, or empty when that key is
                    // absent.
                    case 1:
                        q(line, "=ybegin ");
                        nameIndex = line.IndexOf(" name=", StringComparison.Ordinal);
                        gwn = nameIndex == -1 ? "" : StringUtil2.SubstringFrom(line, nameIndex + 6);
                        // A header with " part=" expects a =ypart line next; otherwise data starts
                        // at once.
                        phase = line.IndexOf(" part=", StringComparison.Ordinal) != -1 ? 2 : 3;
                        break;

                    case 2:
                        q(line, "=ypart ");
                        phase = 3;
                        break;

                    // Any line that is not =yend is data for r. A =yend line returns to phase 1,
                    // so several concatenated blocks decode in one pass.
                    case 3:
                        if (line.StartsWith("=yend ", StringComparison.Ordinal))
                        {
                            // Only a part trailer is checked against pcrc32, but the part CRC is
                            // reset either way.
                            if (line.IndexOf(" part=", StringComparison.Ordinal) != -1)
                            {
                                CheckTrailerCrc(line, " pcrc32=", partCrc);
                            }
                            partCrc = new Crc32();
                            trailer = line;
                            phase = 1;
                        }
                        else
                        {
                            await r(buffer, length, partCrc, fileCrc);
                        }
                        break;
                }

                length = 0;
            }

            // With gxd 0 there is no file check (fileCrc is null). With 1 the check runs only if
            // TrailerNumber can read a crc32 value from the trailer. Any other value always
            // checks.
            switch (gxd)
            {
                case 0:
                    return;

                case 1:
                    try
                    {
                        TrailerNumber(trailer, " crc32=");
                    }
                    catch (Exception)
                    {
                        return;
                    }
                    break;
            }

            CheckTrailerCrc(trailer, " crc32=", fileCrc);
        }

        /// <summary>
        /// Decodes count bytes of one data line: an '=' with a byte after it yields that byte minus
        /// 64, then 42 is taken off. "=M" gives 77 - 64 - 42 = -29, and 'k' gives 107 - 42 = 65.
        /// </summary>
        internal async Task r(byte[] data, int count, Crc32 partCrc, Crc32 fileCrc)
        {
            int value = 0;

            for (var index = 0; index < count; index++)
            {
                // An '=' that ends the line has no byte after it and is decoded as a plain byte:
                // 61 - 42 = 19.
                value = data[index] == 61 && index + 1 < count ? data[++index] - 64 : data[index];

                try
                {
                    // The value is not wrapped here and can be negative, as above; it goes as it
                    // is to WriteLowByte and the CRCs.
                    value -= 42;

                    c.WriteLowByte(value);
                    partCrc.Update(value);
                    if (fileCrc != null)
                    {
                        fileCrc.Update(value);
                    }
                }
                catch (Exception e)
                {
                    throw new ApiException(e);
                }
            }
        }
    }
}
