/*
 * Converts text between forms: XML-style character entities, the conversions done by ToPunycode
 * and FromPunycode, and UTF-7, which has a variant switched on by gxf. Most stream methods follow
 * one pattern. They read every chunk from j until ReadAsync returns -1, call Lr after each chunk,
 * turn the bytes into a string, convert it and write the result to c. awn or StringUtil2 converts
 * between bytes and text at each end. The UTF-7 pair works on a passed string and returns the
 * result, or uses j and c when the argument is null. EncodeUtf7 relies on EncodeShiftedRun to wrap
 * each buffered run of characters that cannot be written directly.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage{
internal sealed partial class CodecOptions : IConnectionSettings
{
    /// <summary>
    /// Decodes character entities after reading the whole input, so an entity split across two
    /// chunks is still seen whole. Text outside an entity is copied unchanged, and each
    /// '&amp;'...';' span is replaced by the character it names.
    /// </summary>
    private async Task DecodeEntities()
    {
        int count;
        ByteBuffer3 received = new ByteBuffer3();
        byte[] chunk = new byte[1000];
        // The loop ends only when ReadAsync returns -1, not 0. Only count bytes of each chunk are
        // appended, so a short read adds no stale bytes left in chunk.
        while ((count = await this.j.ReadAsync(chunk)) != -1)
        {
            this.Lr();
            received.Append(chunk, 0, count);
        }

        // The input goes through StringUtil2.GetString here rather than awn.Decode, while the
        // output still goes through awn.Encode.
        string text = StringUtil2.GetString(received.ToArray());
        TextBuilder result = new TextBuilder();
        TextBuilder entity = new TextBuilder();
        // '&' sets inEntity and ';' clears it. While it is set, every character goes to entity
        // instead of result, a second '&' included. So "a&b&c;" collects the name "b&c", which is
        // unknown and is written back as "&b&c;".
        bool inEntity = false;
        int index;
        char current;
        for (index = 0; index < text.Length; index++)
        {
            current = text[index];
            if (inEntity)
            {
                if (current == ';')
                {
                    string name = entity.GetText();
                    // Numeric references are parsed as hex after "#x" or "#X", else as decimal
                    // after '#'. A non-numeric body makes the parse throw.
                    if (name.StartsWith("#", StringComparison.Ordinal))
                    {
                        int code = name.StartsWith("#x", StringComparison.OrdinalIgnoreCase) ? StringUtil2.ParseHexInt(StringUtil2.SubstringFrom(name, 2)) : int.Parse(StringUtil2.SubstringFrom(name, 1));
                        result.Append(CodePointText(code));
                    } else if (StringUtil2.EqualsIgnoreCase(name, "lt"))
                    {
                        // Named entities are compared without regard to case, so "&LT;" and "&lt;"
                        // both give '<'.
                        result.Append('<');
                    } else if (StringUtil2.EqualsIgnoreCase(name, "gt"))
                    {
                        result.Append('>');
                    } else if (StringUtil2.EqualsIgnoreCase(name, "apos"))
                    {
                        result.Append('\'');
                    } else if (StringUtil2.EqualsIgnoreCase(name, "quot"))
                    {
                        result.Append('"');
                    } else if (StringUtil2.EqualsIgnoreCase(name, "amp"))
                    {
                        result.Append('&');
                    } else
                    {
                        // An unknown or empty name is written back with its '&' and ';'. For
                        // example, "&nbsp;" passes through as "&nbsp;" and "&;" stays "&;".
                        result.Append("&" + name + ";");
                    }

                    inEntity = false;
                    // Clearing the buffer lets the next '&' start a fresh name.
                    entity.SetLength(0);
                    name = null;
                } else
                {
                    entity.Append(current);
                }
            } else if (current == '&')
            {
                inEntity = true;
            } else
            {
                result.Append(current);
            }
        }

        // An entity left open at end of text is written as it stands, with its leading '&'. For
        // example, "a&b" yields "a&b".
        if (inEntity)
            result.Append("&" + entity.GetText());
        this.c.Write(this.awn.Encode(result.GetText()));
    }

    /// <summary>
    /// Escapes text for markup. The five special characters become named entities and every
    /// character above 127 becomes a decimal reference, so every character passed to ToRawBytes is
    /// in 0..127. If awn.Decode returns null, nothing is written.
    /// </summary>
    private async Task EncodeEntities()
    {
        int count;
        ByteBuffer3 received = new ByteBuffer3();
        byte[] chunk = new byte[1000];
        while ((count = await this.j.ReadAsync(chunk)) != -1)
        {
            this.Lr();
            received.Append(chunk, 0, count);
        }

        string text = this.awn.Decode(received.ToArray());
        if (!(text is null))
        {
            TextBuilder result = new TextBuilder(text.Length);
            char current;
            char next;
            for (int index = 0; index < text.Length; index++)
            {
                current = text[index];
                // A character from 128 to 255, a lone surrogate, or any character of 256 or above
                // in last position is written as its own UTF-16 value, so 'é' becomes "&#233;". A
                // high surrogate followed by its low surrogate is written as one reference built
                // from CodePointOf, and both units are consumed.
                if (current > 127)
                {
                    if (current >= 256 && index < text.Length - 1)
                    {
                        if (index < text.Length - 1)
                        {
                            next = text[index + 1];
                            if (char.IsSurrogatePair(current, next))
                            {
                                result.Append("&#" + CodePointOf(current, next) + ";");
                                index++;
                            }
                            else { result.Append("&#" + (int)current + ";"); }
                        }
                    }
                    else { result.Append("&#" + (int)current + ";"); }
                }
                else if (current < 32 && (current == '\t' || current == '\n' || current == '\r'))
                {
                    // Tab, LF and CR are kept as they are. Other control characters reach the
                    // switch's default and are kept too.
                    result.Append(current);
                }
                else
                {
                    switch (current)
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

                        case '"':
                            result.Append("&quot;");
                            break;

                        // Escaping '&' lets DecodeEntities turn "&amp;" back into a literal '&'
                        // instead of starting an entity.
                        case '&':
                            result.Append("&amp;");
                            break;

                        default:
                            result.Append(current);
                            break;
                    }
                }
            }

            this.c.Write(StringUtil2.ToRawBytes(result.GetText()));
        }
    }

    /// <summary>
    /// Reads all of j, passes the text from awn.Decode through ToPunycode and writes the
    /// awn-encoded result to c. When the decode gives null, nothing is written.
    /// </summary>
    private async Task ReadAndConvert()
    {
        int count;
        ByteBuffer3 received = new ByteBuffer3();
        byte[] chunk = new byte[1000];
        while ((count = await this.j.ReadAsync(chunk)) != -1)
        {
            this.Lr();
            received.Append(chunk, 0, count);
        }

        string text = this.awn.Decode(received.ToArray());
        string converted;
        if (text != null)
        {
            converted = CodecOptions.ToPunycode(text);
            this.c.Write(this.awn.Encode(converted));
        }

        converted = null;
    }

    /// <summary>
    /// Works like ReadAndConvert but passes the text through FromPunycode.
    /// </summary>
    private async Task ReadAndDecode()
    {
        int count;
        ByteBuffer3 received = new ByteBuffer3();
        byte[] chunk = new byte[1000];
        while ((count = await this.j.ReadAsync(chunk)) != -1)
        {
            this.Lr();
            received.Append(chunk, 0, count);
        }

        string text = this.awn.Decode(received.ToArray());
        string converted;
        if (text != null)
        {
            converted = CodecOptions.FromPunycode(text);
            this.c.Write(this.awn.Encode(converted));
        }

        converted = null;
    }

    /// <summary>
    /// Decodes UTF-7. Bytes outside a shifted run are copied. Each run is padded to a multiple of
    /// four, passed to AA, and the bytes AA gives back are read as UTF-16 units. With a non-null
    /// input, the string's raw bytes are read and the decoded text is returned. With null, bytes
    /// come from j, each piece is written straight to c, and nothing is added to decoded.
    /// </summary>
    private async Task<string> DecodeUtf7(string input)
    {
        // markers[0] opens a shifted run and markers[1] closes it. They are '+' and '-' by
        // default, and gxf changes the opener to '&'.
        byte[] markers = new byte[] { 43, 45 };
        if (this.gxf)
            markers[0] = 38;

        TextBuilder decoded = new TextBuilder();
        ByteBuffer3 encoded = new ByteBuffer3();
        bool inBase64 = false;
        ByteBuffer3 units = new ByteBuffer3();
        IAuthMethod reader = this.j;
        bool toOutput = true;
        string result;
        if (input != null)
        {
            toOutput = false;
            // A passed string is read through its raw bytes, so in this mode j is not read and Lr
            // is not called.
            reader = new BufferInputStream(StringUtil2.ToRawBytes(input));
        }

        int value;
        byte current;
        while (true)
        {
            // In stream mode Lr runs before every single byte is read, not once per chunk as in
            // the other methods.
            if (toOutput)
                this.Lr();
            // End of input breaks the loop only outside a run. Inside a run the pass continues, so
            // the closing branch flushes the open run first.
            if ((value = reader.ReadByte()) < 0 && !inBase64)
                break;
            // Only the low seven bits are kept, so Base64DecodeTable is indexed within 0..127. At
            // end of input, value is -1 and current becomes 127, but the value < 0 test catches
            // that case before current matters.
            current = (byte)(value & 0x7F);
            if (!inBase64 && current == markers[0])
            {
                inBase64 = true;
                encoded.Reset();
            } else if (inBase64 && (value < 0 || current == markers[1] || !(Base64DecodeTable[current] >= 0 && Base64DecodeTable[current] < 64 || this.gxf && current == 44)))
            {
                // The closer is dropped; the end of input or any other character outside base64
                // also ends the run, and that character is kept.
                inBase64 = false;
                // An opener with nothing after it stands for itself. "+-" decodes to "+", in gxf
                // mode "&-" gives "&", and "+ " gives "+ ".
                if (encoded.GetCount() == 0)
                {
                    if (toOutput)
                        this.c.WriteLowByte(markers[0]);
                    else
                        decoded.Append((char)(markers[0] & 0xFF));
                } else
                {
                    // The run is padded with '=' to a multiple of four, so "AGQ" becomes "AGQ="
                    // before AA sees it.
                    while (encoded.GetCount() % 4 != 0)
                        encoded.AppendLowByte(61);
                    BufferInputStream source = new BufferInputStream(encoded.ToArray());
                    units.Reset();
                    await this.AA(source, units, false);
                    byte[] bytes = units.ToArray();
                    TextBuilder text = new TextBuilder();
                    int index = 0;
                    // The bytes are taken in pairs with the high byte first. For example, 0x00
                    // 0x64 becomes the single char 'd'.
                    for (; index < bytes.Length; index += 2)
                        text.Append((char)((bytes[index] & 0xFF) << 8 | bytes[index + 1] & 0xFF));
                    if (toOutput)
                        this.c.Write(StringUtil2.ToRawBytes(text.GetText()));
                    else
                        decoded.Append(text.GetText());
                    source = null;
                    bytes = null;
                    text = null;
                }
                if (value < 0)
                    break;
                // The closer is dropped. Any other character that ended the run is copied like a
                // direct byte.
                if (current != markers[1])
                {
                    if (toOutput)
                        this.c.WriteLowByte(current);
                    else
                        decoded.Append((char)(current & 0xFF));
                }
            } else
            {
                if (!inBase64)
                {
                    if (toOutput)
                        this.c.WriteLowByte(current);
                    else
                        decoded.Append((char)(current & 0xFF));
                } else
                {
                    // In gxf mode, ',' inside a run stands for base64 '/' and is mapped back
                    // before buffering. The membership test above lets ',' stay in a run only in
                    // that mode.
                    if (this.gxf && current == 44)
                        current = 47;
                    encoded.AppendByte(current);
                }
            }
        }

        result = decoded.GetText();
        decoded = null;
        encoded = null;
        markers = null;
        units = null;
        reader = null;
        return result;
    }

    /// <summary>
    /// Encodes text as UTF-7. Characters in the direct set are written as single bytes. Other
    /// characters are buffered in pending as high-byte, low-byte pairs and sent out as one shifted
    /// run, just before the next direct character and once at the end. A non-null input returns the
    /// result. Null reads j through awn.Decode, writes to c and returns the raw string of a result
    /// buffer nothing was put into.
    /// </summary>
    private async Task<string> EncodeUtf7(string input)
    {
        string text;
        ByteBuffer3 received = new ByteBuffer3();
        ByteBuffer3 result = new ByteBuffer3();
        bool toOutput;
        byte[] chunk;
        if (input != null)
        {
            text = input;
            toOutput = false;
        } else
        {
            chunk = new byte[1000];
            int count;
            while ((count = await this.j.ReadAsync(chunk)) != -1)
            {
                this.Lr();
                received.Append(chunk, 0, count);
            }

            text = this.awn.Decode(received.ToArray());
            toOutput = true;
            chunk = null;
        }

        // A null decode returns the raw string of the still-empty result buffer and writes
        // nothing.
        if (text is null)
        {
            return result.ToRawString();
        }

        byte[] markers = new byte[] { 43, 45 };
        if (this.gxf)
            markers[0] = 38;
        byte[] pair = new byte[2];
        ByteBuffer3 pending = new ByteBuffer3();
        for (int index = 0; index < text.Length; index++)
        {
            // Each UTF-16 unit is split into its two bytes. A nonzero high byte means the unit is
            // above 255, and such a unit always goes to the shifted run.
            pair[0] = (byte)(text[index] >> 8);
            pair[1] = (byte)text[index];
            if (pair[0] != 0)
            {
                pending.Put(pair);
                continue;
            }

            // The opener character is written as the opener followed by the closer, so "a+b"
            // encodes to "a+-b". Pending is flushed first so earlier shifted characters keep their
            // place.
            if (pair[1] == markers[0])
            {
                if (toOutput)
                {
                    IAuthMethod sink = this.c;
                    byte[] run = await this.EncodeShiftedRun(pending, markers);
                    sink.Write(run);
                    sink = null;
                    run = null;
                    this.c.Write(markers);
                } else
                {
                    ByteBuffer3 target = result;
                    byte[] run = await this.EncodeShiftedRun(pending, markers);
                    target.Put(run);
                    target = null;
                    run = null;
                    result.Put(markers);
                }
            } else if (this.gxf)
            {
                // In gxf mode, every printable character from space to '~' other than the opener
                // is direct. Anything else is shifted, including tab, CR, LF and 128..255.
                if (pair[1] >= 32 && pair[1] <= 126)
                {
                    if (toOutput)
                    {
                        IAuthMethod sink = this.c;
                        byte[] run = await this.EncodeShiftedRun(pending, markers);
                        sink.Write(run);
                        sink = null;
                        run = null;
                        this.c.WriteLowByte(pair[1]);
                    } else
                    {
                        ByteBuffer3 target = result;
                        byte[] run = await this.EncodeShiftedRun(pending, markers);
                        target.Put(run);
                        target = null;
                        run = null;
                        result.AppendByte(pair[1]);
                    }
                } else
                {
                    pending.Put(pair);
                }
            } else if ((pair[1] >= 39 && pair[1] <= 41) || (pair[1] >= 44 && pair[1] <= 58) ||
                       pair[1] == '?' || (pair[1] >= 'A' && pair[1] <= 'Z') || (pair[1] >= 'a' && pair[1] <= 'z'))
            {
                // Without gxf, the direct set is the apostrophe, '(', ')', ',', '-', '.', '/', the
                // digits, ':', '?' and the letters. Other printable characters such as '!' or '"'
                // fall through to the shifted run.
                if (toOutput)
                {
                    IAuthMethod sink = this.c;
                    byte[] run = await this.EncodeShiftedRun(pending, markers);
                    sink.Write(run);
                    sink = null;
                    run = null;
                    this.c.WriteLowByte(pair[1]);
                } else
                {
                    ByteBuffer3 target = result;
                    byte[] run = await this.EncodeShiftedRun(pending, markers);
                    target.Put(run);
                    target = null;
                    run = null;
                    result.AppendByte(pair[1]);
                }
            } else if (pair[1] == ' ' || pair[1] == '\t' || pair[1] == '\r' || pair[1] == '\n')
            {
                if (toOutput)
                {
                    IAuthMethod sink = this.c;
                    byte[] run = await this.EncodeShiftedRun(pending, markers);
                    sink.Write(run);
                    sink = null;
                    run = null;
                    this.c.WriteLowByte(pair[1]);
                } else
                {
                    ByteBuffer3 target = result;
                    byte[] run = await this.EncodeShiftedRun(pending, markers);
                    target.Put(run);
                    target = null;
                    run = null;
                    result.AppendByte(pair[1]);
                }
            } else
            {
                pending.Put(pair);
            }
        }

        // Whatever is still pending after the last character is flushed here, so text that ends in
        // shifted characters still gets its closing marker.
        if (toOutput)
        {
            IAuthMethod sink = this.c;
            byte[] run = await this.EncodeShiftedRun(pending, markers);
            sink.Write(run);
            sink = null;
            run = null;
        } else
        {
            ByteBuffer3 target = result;
            byte[] run = await this.EncodeShiftedRun(pending, markers);
            target.Put(run);
            target = null;
            run = null;
        }

        string encodedText = result.ToRawString();

        received = null;
        result = null;
        text = null;
        chunk = null;
        markers = null;
        pair = null;
        pending = null;
        return encodedText;
    }

    /// <summary>
    /// Wraps the pending bytes, as passed through l, between markers[0] and markers[1], then
    /// empties pending so the next run starts fresh. Every run gets the closer, even where the next
    /// character could follow without it. With nothing pending, it returns CharsetHolder.awa and
    /// leaves pending alone.
    /// </summary>
    private async Task<byte[]> EncodeShiftedRun(ByteBuffer3 pending, byte[] markers)
    {
        if (!(pending is null) && pending.GetCount() > 0)
        {
            BufferInputStream source = new BufferInputStream(pending.ToArray());
            ByteBuffer3 encoded = new ByteBuffer3();
            encoded.AppendByte(markers[0]);
            await this.l(source, encoded, false, false, false);
            encoded.AppendByte(markers[1]);
            byte[] bytes = encoded.ToArray();
            // In gxf mode each '/' is replaced with ',', which DecodeUtf7 maps back. The markers
            // '&' and '-' are untouched by this pass.
            if (this.gxf)
            {
                int index;
                for (index = 0; index < bytes.Length; index++)
                {
                    if (bytes[index] == 47)
                        bytes[index] = 44;
                }
            }

            pending.Reset();
            return bytes;
        }

        return CharsetHolder.awa;
    }
}
}
