/*
 * Decodes gzip- or zlib-wrapped deflate data and gzip-compresses outgoing bytes in memory, offers
 * two chunk-queue streams that each run a background thread against an IConnection, and serializes
 * and parses HTTP/2 frames along with the header compression used in HEADERS, PUSH_PROMISE and
 * CONTINUATION frames. ContentDecoder needs SetEncoding before TryDecode. TryDecode strips the
 * gzip or zlib header over as many calls as it takes, then inflates each call's bytes into an
 * output buffer that it empties on every call. WriteQueueStream and ReadBlockingStream share a
 * caller-supplied lock object between caller threads and the loop thread started by the first
 * Write or Read. Each frame subclass builds its payload in Serialize and leaves the frame header
 * to Http2Frame, and Deserialize works in the reverse order.
 */
using System;
using System.Threading.Tasks;
using System.IO;
using System.IO.Compression;

namespace CloudStorage
{
    internal sealed partial class ContentDecoder
    {
        /// <summary>
        /// Drops the decoder, both header buffers, the encoding and the last compressed stream, and
        /// empties output while keeping it; chunk, rawDeflate and done stay as they are. Because
        /// inflater, deflateBuffer and the header buffers become null, SetEncoding has to run again
        /// before the next TryDecode.
        /// </summary>
        public void Reset()
        {
            inflater = null;
            deflateBuffer = null;
            gzipHeader = null;
            if (output != null) { output.Reset(); }
            encoding = null;
            compressedStream = null;
            zlibHeader = null;
        }

        public bool IsRawDeflate()
        {
            return rawDeflate;
        }

        /// <summary>
        /// Takes effect at the next SetEncoding, which uses rawDeflate to choose between
        /// DeflateBuffer and ZlibInflater. TryDecode reads it again on every call, so it should not
        /// change between SetEncoding and TryDecode.
        /// </summary>
        public void SetRawDeflate(bool value)
        {
            rawDeflate = value;
        }

        public String GetEncoding()
        {
            return encoding;
        }

        public void SetEncoding(String value)
        {
            // Any value other than exactly "gzip" or "deflate" (case-sensitive) returns with all
            // state unchanged, so GetEncoding keeps its earlier value; a null value throws here.
            if (!(value.Equals("gzip") || value.Equals("deflate"))) { return; }
            // Exactly one header buffer is created: gzip collects a full gzip header, deflate
            // collects the two zlib header bytes, and TryDecode parses whichever one is non-null.
            gzipHeader = (value.Equals("gzip") ? new ByteBuffer3() : null);
            zlibHeader = (value.Equals("deflate") ? new ByteBuffer3() : null);
            // The 64 KiB chunk is allocated once and reused, and output is reset rather than
            // reallocated when SetEncoding runs again.
            if (chunk == null) { chunk = new byte[65536]; }
            if (output == null) { output = new ByteBuffer3(65536); } else { output.Reset(); }
            // Both encodings use the same decoder choice: with rawDeflate (true by default) the
            // bytes after the stripped header are inflated as raw deflate by DeflateBuffer,
            // otherwise by ZlibInflater.
            if (rawDeflate)
            {
                deflateBuffer = new DeflateBuffer();
            }
            else
            {
                inflater = new ZlibInflater();
            }
            encoding = value;
        }

        /// <summary>
        /// Returns false while the gzip header or the two zlib header bytes are incomplete; the
        /// bytes stay in the header buffer, and the next call parses the whole buffer again from
        /// the start, so callers just pass the next bytes. Returns true after inflating this call's
        /// bytes into output, which it empties first, so read GetDecodedBytes after each true
        /// result and before the next call.
        /// </summary>
        public bool TryDecode(byte[] data, int offset, int count)
        {
            int read;
            if (gzipHeader != null)
            {
                gzipHeader.Append(data, offset, count);
                /*
                GZIP header:
                */
                int pos = 0;
                // pos indexes this copy of every byte buffered so far, not the incoming data.
                byte[] header = gzipHeader.ToArray();
                if (pos + 3 > header.Length) { return false; }
                /*
                check magic header:
                */
                bool invalid;
                // The first three bytes must be 31, 139 and compression method 8, or ApiException
                // 102 is thrown. The comparisons short-circuit, so pos advances only past bytes
                // that were actually compared.
                if (header[pos++] == 31 && header[pos++] == 139)
                    invalid = !(header[pos++] == 8);
                else
                    invalid = true;
                if (invalid)
                {
                    throw new ApiException(102, "The GZIP header is invalid.");
                }

                /*
                check flags:
                */
                if (pos + 7 > header.Length) { return false; }
                // Bytes 3 to 9 (flags, four time bytes, extra flags, OS) must all be buffered, so
                // at least ten bytes are needed before parsing continues.
                int flags = header[pos++];
                // Any of the top three flag bits (mask 224) being set throws.
                if ((flags & 224) != 0)
                {
                    throw new ApiException(102, "The GZIP header is invalid.");
                }

                // just skip mod time:
                pos += 4;

                // skip xtra flags:

                pos++;
                //skip OS type flags
                pos++;

                // do we have an extra ?
                if ((flags & 4) != 0)
                {
                    // Waits until both length bytes are buffered.
                    if (pos + 2 > header.Length) { return false; }
                    // The extra-field length is two little-endian bytes: 6 then 1 gives 6 + (1 <<
                    // 8) = 262 bytes to skip.
                    int value = header[pos++];
                    if (value == -1)
                    {
                        throw new ApiException(102, "The GZIP header is invalid.");
                    }
                    int lowByte = (byte)(value & 255);

                    // read second size byte:
                    value = header[pos++];
                    if (value == -1)
                    {
                        throw new ApiException(102, "The GZIP header is invalid.");
                    }
                    int highByte = (byte)(value & 255);
                    int extraLength = lowByte + (highByte << 8);
                    
                    // The whole extra field must be buffered before parsing moves on.
                    if (pos + extraLength > header.Length) { return false; }

                    // skip extra block of specified size:
                    for (int index = 0; index < extraLength; index++) { pos++; }
                }

                // strip the file name:
                if ((flags & 8) != 0)
                {
                    // Moves past the zero terminator. If no zero is buffered the loop stops at the
                    // end, and the check below returns false. That check also returns false when
                    // the terminator is the last buffered byte, so at least one byte must follow
                    // it.
                    while (pos < header.Length && header[pos++] != 0)
                    {
                    }
                    if (!(pos < header.Length)) { return false; }
                }

                // strip the file comment:
                if ((flags & 16) != 0)
                {
                    // Same scan for the zero-terminated comment, with the same need for a byte
                    // after its terminator.
                    while (pos < header.Length && header[pos++] != 0)
                    {
                    }
                    if (!(pos < header.Length)) { return false; }
                }

                // skip the CRC, we don't use it:
                if ((flags & 2) != 0)
                {
                    // The two header CRC bytes are skipped and not checked.
                    if (pos + 2 > header.Length) { return false; }
                    pos++;
                    pos++;
                }
                
                /*
                GZIP header stripped, setup properly:
                */
                data = StringUtil2.Copy(header, pos, header.Length - pos);
                // The bytes after the header replace this call's input. Clearing both header
                // buffers makes later calls go straight to inflating.
                count = data.Length;
                offset = 0;
                gzipHeader = null;
                zlibHeader = null;
            }

            if (zlibHeader != null)
            {
                zlibHeader.Append(data, offset, count);

                /*
                zlib header:
                */
                if (zlibHeader.GetCount() < 2) return false;
                // Needs two buffered bytes; with only one, the byte is held and false is returned.
                int cmf = zlibHeader.GetByteAt(0) & 255;
                int flg = zlibHeader.GetByteAt(1) & 255;
                // CMF 120 with one of the four listed FLG values is taken as a zlib header and
                // both bytes are dropped; any other pair is kept as the start of the data. For
                // example, 120 then 156 strips two bytes, and 120 then 7 strips none.
                if (cmf == 120 && (flg == 1 || flg == 94 || flg == 156 || flg == 218))
                {
                    data = zlibHeader.ToArrayFrom(2);
                }
                else
                {
                    data = zlibHeader.ToArray();
                }
                count = data.Length;
                offset = 0;
                // Only the first two bytes are checked; after this, data passes straight to the
                // decoder.
                zlibHeader = null;
            }

            read = 0;

            // After this, output holds only the bytes inflated in this call.
            output.Reset();

            if (rawDeflate)
            {
                deflateBuffer.Feed(data, offset, count);
                // Reads 64 KiB chunks until a read produces nothing. GetAvailable returns 0 right
                // after a ReadInflated that returned 0, so the last pass appends an empty chunk.
                do
                {
                    read = deflateBuffer.ReadInflated(chunk, 0, chunk.Length);
                    output.Append(chunk, 0, read);
                } while (deflateBuffer.GetAvailable() > 0);
            }
            else
            {
                inflater.Feed(data, offset, count);
                // Same drain pattern, ending when the inflater's last read count is zero.
                do
                {
                    read = inflater.Read(chunk, 0, chunk.Length);
                    output.Append(chunk, 0, read);
                } while (inflater.GetLastRead() > 0);
            }

            return true;
        }

        /// <summary>
        /// This and GetDecodedBuffer both return output.ToArray(), the bytes from the most recent
        /// TryDecode.
        /// </summary>
        public byte[] GetDecodedBytes()
        {
            return output.ToArray();
        }

        public int GetDecodedLength()
        {
            return output.GetCount();
        }

        public byte[] GetDecodedBuffer()
        {
            return output.ToArray();
        }

        /// <summary>
        /// done changes only through SetDone; neither TryDecode nor Reset touches it.
        /// </summary>
        public bool IsDone()
        {
            return done;
        }

        public void SetDone(bool value)
        {
            done = value;
        }

        public IAuthMethod GetCompressedStream()
        {
            return compressedStream;
        }

        /// <summary>
        /// Gzip-compresses data (when non-empty), then everything read from source in 4096-byte
        /// pieces until a read returns 0, all in memory. The result is returned as a
        /// BufferInputStream that GetCompressedStream also returns. Either argument may be null.
        /// </summary>
        async public Task<IAuthMethod> CompressAsync(byte[] data, IAuthMethod source)
        {
            // Cleared first, so GetCompressedStream returns null while compression runs or if it
            // throws.
            compressedStream = null;

            // per receives the compressed bytes; since it is passed to GZipStream, ByteBuffer3 has
            // to be a Stream.
            ByteBuffer3 per = new ByteBuffer3();

            GZipStream os=new GZipStream(per, CompressionMode.Compress);

            if (data != null && data.Length > 0)
                await os.WriteAsync(data, 0, data.Length);

            if (source != null)
            {
                int i;
                byte[] buf=new byte[4096];
                while((i = await source.ReadBytesAsync(buf, 0, buf.Length))>0)
                    await os.WriteAsync(buf, 0, i);
            }

            // proper close of the stream
            os.Close();

            // per is read only after os.Close() above, because closing writes the remaining
            // compressed data and the gzip trailer into per.
            compressedStream = new BufferInputStream(per.ToArray());
            return compressedStream;
        }

        /// <summary>
        /// Defaults to raw deflate; SetEncoding reads it when it picks a decoder.
        /// </summary>
        private bool rawDeflate = true;
        private ZlibInflater inflater = null;
        private DeflateBuffer deflateBuffer = null;
        /// <summary>
        /// Non-null only while a gzip header is still being collected; TryDecode sets it to null
        /// once the header is parsed.
        /// </summary>
        private ByteBuffer3 gzipHeader = null;
        private ByteBuffer3 output = null;
        /// <summary>
        /// 64 KiB scratch buffer shared by both drain loops in TryDecode; SetEncoding creates it
        /// once and Reset keeps it.
        /// </summary>
        private byte[] chunk = null;
        private String encoding = null;
        private IAuthMethod compressedStream = null;
        private bool done = false;
        /// <summary>
        /// Non-null only until the first two bytes of a deflate stream have been checked.
        /// </summary>
        private ByteBuffer3 zlibHeader = null;
    }

    /// <summary>
    /// Holds compressed bytes in a MemoryStream that a DeflateStream decompresses from, so input
    /// can arrive in pieces across TryDecode calls.
    /// </summary>
    internal sealed class DeflateBuffer
    {
        /// <summary>
        /// Feed writes to it and deflate reads from it, and both use its single Position.
        /// </summary>
        private MemoryStream input = new MemoryStream();

        private System.IO.Compression.DeflateStream deflate = null;

        private int lastRead = 0;

        public DeflateBuffer()
        {
            deflate = new DeflateStream(input, CompressionMode.Decompress);
        }

        public void Feed(byte[] data, int offset, int count)
        {
            input.Write(data, offset, count);
            // Write leaves Position after the new bytes; stepping back by count puts it at their
            // start, so the next DeflateStream read consumes them. After writing 100 bytes at
            // position 0, Position goes from 100 back to 0.
            input.Seek(-count, SeekOrigin.Current);

            // After a Feed, GetAvailable is non-zero until a read returns 0.
            lastRead = count;
        }

        public int ReadInflated(byte[] buffer, int offset, int count)
        {
            lastRead = deflate.Read(buffer, offset, count);
            return lastRead;
        }

        /// <summary>
        /// Returns 0 only right after ReadInflated produced 0 bytes; otherwise it returns the total
        /// length written to input, not the unread part, so callers can only rely on zero versus
        /// non-zero.
        /// </summary>
        public int GetAvailable()
        {
            if (lastRead == 0)
                return 0;
            else
                return (int)input.Length;
        }
    }

    /// <summary>
    /// Wraps one bool in a reference type, so every holder of the same instance sees changes to
    /// Signaled.
    /// </summary>
    internal sealed class StateFlag
    {
        public bool Signaled = false;

        public StateFlag()
        {
        }
    }

    /// <summary>
    /// Queues written byte ranges and sends them from a background thread. Each chunk goes out with
    /// a hex size line before it and two bytes of CharsetHolder.awe after it.
    /// </summary>
    internal sealed class WriteQueueStream : IAuthMethod
    {
        /// <summary>
        /// Supplied by the caller, so any other code that locks it is serialized with Write, Close
        /// and SendLoop.
        /// </summary>
        private Object syncRoot;

        private ObjectList2 chunks = new ObjectList2();

        /// <summary>
        /// Bytes written but not yet passed to connection.d; Write adds to it and SendLoop
        /// subtracts from it, both under syncRoot.
        /// </summary>
        private long queued = 0;

        private bool closed = false;

        private IConnection connection = null;

        private bool started = false;

        public WriteQueueStream(Object syncRoot, IConnection connection)
        {
            this.syncRoot = syncRoot;
            this.connection = connection;
        }

        /// <summary>
        /// Peeks at the first byte of the oldest queued chunk without removing it, or returns -1
        /// when nothing is queued.
        /// </summary>
        public override int ReadByte()
        {
            int result;
            if (chunks.GetCount() <= 0)
                result = -1;
            else
                result = ((byte[])chunks.ItemAt(0))[0];
            return result;
        }

        public long GetQueuedBytes()
        {
            return queued;
        }

        /// <summary>
        /// Appends StringUtil2.Copy of the range under syncRoot. The first Write starts SendLoop on
        /// a new thread; later writes only enqueue.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            lock (syncRoot)
            {
                chunks.Add(StringUtil2.Copy(buffer, offset, count));
                queued = queued + count;
            }
            if (!started)
            {
                started = true;
                new System.Threading.Thread(SendLoop).Start();
            }
        }

        /// <summary>
        /// Only sets closed. SendLoop sees it at its next check and exits, so chunks still queued
        /// at that point are not sent.
        /// </summary>
        public override void Close()
        {
            lock (syncRoot)
            {
                closed = true;
            }
        }

        /// <summary>
        /// Sends at most one chunk per pass under syncRoot, oldest first, so chunks go out in Write
        /// order. With nothing queued it calls CollectionUtil.WaitAsync(syncRoot, 20) and then
        /// checks again.
        /// </summary>
        private void SendLoop()
        {
            while (!closed)
            {
                lock (syncRoot)
                {
                    if (chunks.GetCount() > 0)
                    {
                        byte[] chunk = (byte[])chunks.ItemAt(0);
                        chunks.RemoveAt(0);
                        // The size line is StringUtil2.HexOf of the chunk length followed by CR
                        // LF. It goes to connection.d first, then the chunk, then two bytes of
                        // CharsetHolder.awe.
                        byte[] sizeLine = StringUtil2.RawBytes(StringUtil2.HexOf(chunk.Length) + "\r\n");
                        connection.d(sizeLine, 0, sizeLine.Length, 1);
                        connection.d(chunk, 0, chunk.Length, 2);
                        connection.d(CharsetHolder.awe, 0, 2, 1);
                        // queued drops only after the chunk has been passed to the connection.
                        queued = queued - chunk.Length;
                    }
                    else
                    {
                        CollectionUtil.WaitAsync(syncRoot, 20);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Holds bytes from Write until Read takes them, limits buffered data to 8388608 bytes (8 MiB),
    /// and runs a background loop that calls connection.GG() while buffered is below that limit.
    /// </summary>
    internal sealed class ReadBlockingStream : IAuthMethod
    {
        private ObjectList2 chunks = new ObjectList2();

        /// <summary>
        /// Bytes written but not yet read; Write adds to it, Read subtracts from it, and Write and
        /// PumpLoop compare it with 8388608.
        /// </summary>
        private long buffered = 0;

        private Object syncRoot = null;

        private bool closed = false;

        private IConnection connection = null;

        private bool started = false;

        public ReadBlockingStream(Object syncRoot, IConnection connection)
        {
            this.syncRoot = syncRoot;
            this.connection = connection;
        }

        /// <summary>
        /// Keeps only the low eight bits of value.
        /// </summary>
        public override void WriteByte(int value)
        {
            Write(new byte[] { (byte)(value & 255) }, 0, 1);
        }

        /// <summary>
        /// Appends StringUtil2.Copy of the range, then loops until buffered is at most 8388608.
        /// Only Read lowers buffered, so a writer past the limit waits here until a reader catches
        /// up.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            lock (syncRoot)
            {
                chunks.Add(StringUtil2.Copy(buffer, offset, count));
                buffered = buffered + count;
                while (buffered > 8388608) { CollectionUtil.WaitAsync(syncRoot, 20); }
            }
        }

        /// <summary>
        /// Fills buffer until count bytes are copied or closed is set, so it returns fewer than
        /// count only after Close, and 0 when closed with nothing copied. A chunk larger than the
        /// space left is split: count 100 with queued chunks of 60 and 70 copies the 60, then 40 of
        /// the 70, leaving a 30-byte chunk at the head.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            int total = 0;

            // The first Read starts PumpLoop on a new thread.
            if (!started)
            {
                started = true;
                new System.Threading.Thread(PumpLoop).Start();
            }

            lock (syncRoot)
            {
                while (!closed && total < count)
                {
                    if (chunks.GetCount() > 0)
                    {
                        byte[] chunk = (byte[])chunks.ItemAt(0);
                        int remaining = count - total;
                        // The chunk fits in the space left, so all of it is taken and it is
                        // removed from the list.
                        if (!(chunk.Length > remaining))
                        {
                            chunks.RemoveAt(0);
                            MonotonicClock.BlockCopy(chunk, 0, buffer, offset, chunk.Length);
                            total += chunk.Length;
                            offset += chunk.Length;
                        }
                        else
                        {
                            MonotonicClock.BlockCopy(chunk, 0, buffer, offset, remaining);
                            total += remaining;
                            offset += remaining;
                            // Replaces the head with its uncopied tail, so the next Read continues
                            // from there.
                            chunks.SetAt(StringUtil2.Copy(chunk, remaining, chunk.Length - remaining), 0);
                        }
                    }
                    else
                    {
                        // With nothing queued it waits on syncRoot and then calls connection.GG()
                        // before looking again.
                        CollectionUtil.WaitAsync(syncRoot, 20);
                        connection.GG();
                    }
                }
                // buffered drops once per Read by the total copied, which is what lets a blocked
                // Write continue.
                buffered = buffered - total;
            }

            return total;
        }

        /// <summary>
        /// Ends the loop in Read and PumpLoop at their next check; chunks still queued stay in the
        /// list.
        /// </summary>
        public override void Close()
        {
            lock (syncRoot)
            {
                closed = true;
            }
        }

        /// <summary>
        /// Repeats until closed. Under syncRoot it calls connection.GG() when buffered is below
        /// 8388608, then calls CollectionUtil.WaitAsync(syncRoot, 20).
        /// </summary>
        private void PumpLoop()
        {
            while (!closed)
            {
                lock (syncRoot)
                {
                    if (buffered < 8388608)
                        connection.GG();
                    CollectionUtil.WaitAsync(syncRoot, 20);
                }
            }
        }
    }

    /// <summary>
    /// One HTTP/2 frame: a 24-bit payload length, a type byte, a flags byte and a stream id,
    /// followed by the payload. Subclasses build their payload, set their type and call this
    /// Serialize; their Deserialize calls this one first and then parses GetPayload().
    /// </summary>
    internal class Http2Frame
    {
        /// <summary>
        /// Set only by Deserialize; Serialize takes the length from the payload and does not update
        /// this field.
        /// </summary>
        public int GetLength()
        {
            return length;
        }

        /// <summary>
        /// Hides object.GetType and returns the frame type number.
        /// </summary>
        public new int GetType()
        {
            return type;
        }

        public int GetFlags()
        {
            return flags;
        }

        public int GetStreamId()
        {
            return streamId;
        }

        public byte[] GetPayload()
        {
            return payload;
        }

        public void SetType(int value)
        {
            type = value;
        }

        public void SetFlags(int value)
        {
            flags = value;
        }

        public void SetStreamId(int value)
        {
            streamId = value;
        }

        public void SetPayload(byte[] value)
        {
            payload = value;
        }

        public virtual byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            // Writes zero as a placeholder for the three length bytes, which SetUInt24At fills in
            // once the payload is written. A null payload gives length 0 and only the header
            // bytes.
            writer.WriteUInt24(0);
            writer.WriteByte((byte)type);
            writer.WriteByte((byte)flags);
            // The whole 32-bit streamId is written, top bit included.
            writer.WriteInt32(streamId);
            if (payload != null) writer.Write(payload);
            writer.SetUInt24At(0, payload == null ? 0 : payload.Length);
            return writer.ToArray();
        }

        public virtual void Deserialize(byte[] data)
        {
            ByteReader reader = new ByteReader(data);
            // Reads the header in the same order, then exactly length payload bytes, so data must
            // hold the whole frame.
            length = reader.ReadUInt24();
            type = reader.ReadUInt8() & 255;
            flags = reader.ReadUInt8() & 255;
            streamId = reader.ReadInt32();
            payload = reader.ReadBytes(length);
        }

        private int length = 0;
        private int type = 0;
        private int flags = 0;
        private int streamId = 0;
        private byte[] payload = null;
    }

    /// <summary>
    /// DATA frame (type 0). The application bytes are kept in data, apart from the base payload,
    /// which Serialize rebuilds from data plus optional padding.
    /// </summary>
    internal sealed class DataFrame : Http2Frame
    {
        /// <summary>
        /// With count 0, data becomes an empty array and buffer is not read.
        /// </summary>
        public void SetData(byte[] buffer, int offset, int count)
        {
            data = new byte[count];
            if (count > 0)
            {
                System.Array.Copy(buffer, offset, data, 0, count);
            }
        }

        public int GetPadLength()
        {
            return padLength;
        }

        /// <summary>
        /// Hides the base GetPayload and returns data without padding; through an Http2Frame
        /// reference the raw payload is still returned.
        /// </summary>
        public new byte[] GetPayload()
        {
            return data;
        }

        public bool HasPadding()
        {
            return (GetFlags() & 8) == 8;
        }

        public void SetEndStream()
        {
            SetFlags(GetFlags() | 1);
        }

        /// <summary>
        /// When padLength is above zero, the payload is the pad-length byte, then data, then that
        /// many zero bytes, and the PADDED flag (8) is set and stays set. The type is set here, so
        /// callers do not need SetType.
        /// </summary>
        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            if (padLength > 0)
            {
                writer.WriteByte((byte)padLength);
                SetFlags(GetFlags() | 8);
            }
            writer.Write(data);
            if (padLength > 0)
                writer.Write(new byte[padLength]);
            SetType(0);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(base.GetPayload());
            int dataLength = GetLength();
            if ((GetFlags() & 8) == 8)
            {
                padLength = reader.ReadUInt8() & 255;
                // dataLength starts as the frame length minus the pad-length byte and the padding:
                // length 20 with pad length 5 leaves 14 data bytes.
                dataLength = dataLength - 1 - padLength;
                // Throws PROTOCOL_ERROR code 1 when the pad length is not less than the frame
                // length, for example length 20 with pad length 20.
                if (!(GetPadLength() < GetLength()))
                {
                    throw new ApiException(1, "PROTOCOL_ERROR: Receive Data Frame with PadLength " + GetPadLength().ToString() + " more than dataLen " + dataLength.ToString() + ".");
                }
            }
            data = reader.ReadBytes(dataLength);
        }

        private int padLength = 0;
        private byte[] data = null;
    }

    /// <summary>
    /// HEADERS frame (type 1). Serialize encodes headers with the static helpers below, and
    /// Deserialize decodes them into headers; both use tables reached through context.
    /// </summary>
    internal sealed class HeadersFrame : Http2Frame
    {
        public void SetUseHuffman(bool value)
        {
            useHuffman = value;
        }

        public ObjectList2 GetHeaders()
        {
            return headers;
        }

        public bool IsEndStream()
        {
            return (GetFlags() & 1) == 1;
        }

        public bool IsEndHeaders()
        {
            return (GetFlags() & 4) == 4;
        }

        public bool HasPriority()
        {
            return (GetFlags() & 32) == 32;
        }

        public void SetEndStream()
        {
            SetFlags(GetFlags() | 1);
        }

        public void SetEndHeaders()
        {
            SetFlags(GetFlags() | 4);
        }

        /// <summary>
        /// Literal strings are Huffman-coded unless SetUseHuffman(false) is called.
        /// </summary>
        private bool useHuffman = true;
        private int padLength = 0;
        private int weight = 0;
        private int streamDependency = 0;
        private ObjectList2 headers = new ObjectList2();
        private ConnectionContext context = null;

        public HeadersFrame(ConnectionContext context)
        {
            this.context = context;
        }

        /// <summary>
        /// True when name matches an entry of forbiddenHeaders ignoring case, or when name is "te"
        /// with any value other than "trailers". For example, ("TE", "trailers") is allowed and
        /// ("te", "gzip") is forbidden.
        /// </summary>
        public static bool IsForbiddenHeader(string name, string value)
        {
            for (int index = 0; index < forbiddenHeaders.Length; index++)
            {
                if (StringUtil2.EqualsIgnoreCase(name, forbiddenHeaders[index]))
                {
                    return true;
                }
                if (StringUtil2.EqualsIgnoreCase(name, "te") && !StringUtil2.EqualsIgnoreCase(value, "trailers"))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The payload is an optional pad-length byte, then the stream dependency and weight (only
        /// if the PRIORITY flag 32 is already set), then the header block, then padding.
        /// </summary>
        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            if (padLength > 0)
            {
                writer.WriteUInt8(padLength);
                SetFlags(GetFlags() | 8);
            }
            if (HasPriority())
            {
                writer.WriteInt32(streamDependency);
                writer.WriteUInt8(weight);
            }
            // The list encoded is context.gai, not this frame's headers field. EncodeHeaders also
            // adds entries to the table passed here.
            writer.Write(EncodeHeaders(useHuffman, context.gai, context.Y().g(), context.Y().T()));
            if (padLength > 0)
            {
                writer.Write(new byte[padLength]);
            }
            SetType(1);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            if ((GetFlags() & 8) == 8)
            {
                padLength = reader.ReadUInt8() & 255;
                // The pad length must be less than the frame length, or PROTOCOL_ERROR code 1 is
                // thrown.
                if (!(padLength < GetLength()))
                {
                    throw new ApiException(1, "PROTOCOL_ERROR: Received HeadersFrame has padLength greater than dataLength");
                }
            }
            if (HasPriority())
            {
                streamDependency = reader.ReadInt32();
                weight = reader.ReadUInt8() & 255;
            }
            byte[] block = reader.ReadRest();
            // end leaves out the trailing padding, so its zero bytes are not parsed as header
            // fields.
            headers = DecodeHeaders(block, 0, block.Length - padLength, context);
        }

        /// <summary>
        /// Encodes value with an N-bit prefix. Values below 2^N - 1 fit in one byte; larger ones
        /// put 2^N - 1 in the first byte and the rest in 7-bit groups, low group first, with the
        /// high bit marking that more follow. With prefixBits 5, 10 gives [10], and 1337 gives [31,
        /// 154, 10] (1337 - 31 = 1306 = 26 + 10 * 128). The pattern bits are returned clear for
        /// callers to OR into byte 0.
        /// </summary>
        public static byte[] EncodeInteger(int value, int prefixBits)
        {
            ByteBuffer2 buffer = new ByteBuffer2();
            int max = (1 << prefixBits) - 1;
            if (value < max)
            {
                buffer.AppendByte((byte)(value & 255));
            }
            else
            {
                buffer.AppendByte((byte)(max & 255));
                value -= max;
                while (value >= 128)
                {
                    buffer.AppendByte((byte)(value % 128 + 128 & 255));
                    value = value / 128;
                }
                buffer.AppendByte((byte)(value & 255));
            }
            return buffer.GetBytes();
        }

        /// <summary>
        /// Reverses EncodeInteger. It masks the pattern bits off the first byte; when the rest are
        /// all ones, it adds each following byte's low seven bits, shifted 7 more per byte, until a
        /// byte without the high bit. [31, 154, 10] with prefixBits 5 gives 31 + 26 + 10 * 128 =
        /// 1337.
        /// </summary>
        public static int DecodeInteger(ByteReader reader, int prefixBits)
        {
            int max = (1 << prefixBits) - 1;
            int value = reader.ReadUInt8() & 255 & max;
            if (value < max)
                return value;
            else
            {
                int shift = 0;
                int next;
                do
                {
                    next = reader.ReadUInt8() & 255;
                    value += (next & 127) * (1 << shift);
                    shift += 7;
                } while ((next & 128) == 128);
                return value;
            }
        }

        /// <summary>
        /// Lowercases each name. A match of both name and value in table is written as an index
        /// with the top bit set; otherwise a literal is written, naming the header by table index
        /// when found, followed by the value string. Names in the comma-separated neverIndexedNames
        /// use a four-bit prefix with the top four bits clear and are not added to table; every
        /// other literal is added, and the table maximum is then set to 4096.
        /// </summary>
        public static byte[] EncodeHeaders(bool huffman, ObjectList2 headers, HeaderTable table, string neverIndexedNames)
        {
            // An empty list gives no names, so every literal is added to the table.
            string[] names = neverIndexedNames.Length > 0 ? StringUtil2.Split(neverIndexedNames, ",", true) : new string[0];
            ByteReader output = new ByteReader();
            for (int index = 0; index < headers.Count; index++)
            {
                bool neverIndex = false;
                string name = ((HeaderField)headers[index]).b().ToLower(System.Globalization.CultureInfo.InvariantCulture);
                string value = ((HeaderField)headers[index]).n();
                int tableIndex;
                for (int j = 0; j < names.Length; j++)
                {
                    if (StringUtil2.EqualsIgnoreCase(name, names[j]))
                    {
                        neverIndex = true;
                        break;
                    }
                }
                tableIndex = table.IndexOf(new HeaderField(name, value));
                if (tableIndex != -1)
                {
                    // Table index 2, for example, becomes the single byte 130.
                    byte[] prefix = EncodeInteger(tableIndex, 7);
                    prefix[0] |= 128;
                    output.Write(prefix);
                }
                else
                {
                    tableIndex = table.IndexOfName(name);
                    if (tableIndex != -1)
                    {
                        byte[] prefix = null;
                        if (neverIndex)
                        {
                            prefix = EncodeInteger(tableIndex, 4);
                            // Clears the four pattern bits, leaving 0000 in front of the index.
                            prefix[0] &= 15;
                        }
                        else
                        {
                            prefix = EncodeInteger(tableIndex, 6);
                            // Pattern 01 marks a literal that is added to the table; index 1 gives
                            // 65.
                            prefix[0] |= 64;
                        }
                        output.Write(prefix);
                    }
                    else
                    {
                        // A zero index in the first byte means the name follows as a string: 0 for
                        // never-indexed names, 64 for all others.
                        if (neverIndex)
                            output.WriteByte(0);
                        else
                            output.WriteByte(64);

                        if (huffman)
                        {
                            byte[] encoded = HuffmanCoder.Encode(name);
                            int length = encoded.Length;
                            // Each string is written as a 7-bit-prefixed length, with the top bit
                            // set for Huffman, then its bytes. Plain strings use the character
                            // count as the length and leave the top bit clear.
                            byte[] prefix = EncodeInteger(length, 7);
                            prefix[0] |= 128;
                            output.Write(prefix);
                            output.Write(encoded, 0, length);
                        }
                        else
                        {
                            byte[] prefix = EncodeInteger(name.Length, 7);
                            output.Write(prefix);
                            output.Write(StringUtil2.GetBytes(name));
                        }
                    }

                    if (huffman)
                    {
                        byte[] encoded = HuffmanCoder.Encode(value);
                        int length = encoded.Length;
                        byte[] prefix = EncodeInteger(length, 7);
                        prefix[0] |= 128;
                        output.Write(prefix);
                        output.Write(encoded, 0, length);
                    }
                    else
                    {
                        byte[] prefix = EncodeInteger(value.Length, 7);
                        output.Write(prefix);
                        output.Write(StringUtil2.GetBytes(value));
                    }

                    if (!neverIndex)
                    {
                        table.Add(name, value);
                        // The maximum size is set to 4096 after every addition.
                        table.SetMaxSize(4096);
                    }
                }
            }
            return output.ToArray();
        }

        /// <summary>
        /// Looks at the first byte for the Huffman bit (128) without moving. DecodeInteger then
        /// consumes that byte with a 7-bit prefix, so the flag is not counted in the length.
        /// </summary>
        private static string ReadString(ByteReader reader)
        {
            int first = reader.GetByteAt(reader.GetPosition());
            bool huffman = (first & 128) == 128;
            int length = DecodeInteger(reader, 7);
            if (huffman)
                return HuffmanCoder.Decode(reader.ReadBytes(length));
            else
                return StringUtil2.RawString(reader.ReadBytes(length));
        }

        /// <summary>
        /// Parses fields until the reader position plus offset reaches end, choosing the form from
        /// the first byte: 1xxxxxxx indexed, 01xxxxxx literal added to the table, 0001xxxx and
        /// 0000xxxx literals not added, 001xxxxx a table size change that gives no field. Indexed
        /// fields come from table.GetEntry; a literal's name comes from its index or, when the
        /// index bits are zero, from a string.
        /// </summary>
        public static ObjectList2 DecodeHeaders(byte[] block, int offset, int end, ConnectionContext context)
        {
            HeaderTable table = context.Y().v();
            ObjectList2 result = new ObjectList2();
            ByteReader reader = new ByteReader(block);
            // The calls shown all pass offset 0, so end is a position within block.
            while (reader.GetPosition() + offset < end)
            {
                int index = 0;
                string name = "", value = "";
                int first = reader.GetByteAt(reader.GetPosition());
                if ((first & 128) == 128)
                {
                    index = DecodeInteger(reader, 7);
                    name = table.GetEntry(index).b();
                    value = table.GetEntry(index).n();
                }
                else if ((first & 64) == 64)
                {
                    // A first byte of exactly 64 means index 0: a name string follows the pattern
                    // byte, which ReadUInt8 skips.
                    if (first != 64)
                    {
                        index = DecodeInteger(reader, 6);
                        name = table.GetEntry(index).b();
                    }
                    else
                    {
                        reader.ReadUInt8();
                        name = ReadString(reader);
                    }
                    value = ReadString(reader);
                    table.Add(name, value);
                    table.SetMaxSize(context.Y().S());
                }
                else if ((first & 48) == 16)
                {
                    if (first != 16)
                    {
                        index = DecodeInteger(reader, 4);
                        name = table.GetEntry(index).b();
                    }
                    else
                    {
                        reader.ReadUInt8();
                        name = ReadString(reader);
                    }
                    value = ReadString(reader);
                }
                else if ((first & 15) == first)
                {
                    // Reached when the top four bits are zero.
                    if (first != 0)
                    {
                        index = DecodeInteger(reader, 4);
                        name = table.GetEntry(index).b();
                    }
                    else
                    {
                        reader.ReadUInt8();
                        name = ReadString(reader);
                    }
                    value = ReadString(reader);
                }
                else if ((first & 32) == 32)
                {
                    // Size change: the five low bits plus any following bytes give the new size.
                    // It is passed to context.Y().U and table.SetMaxSize and logged, and continue
                    // skips adding a field.
                    int size = DecodeInteger(reader, 5);
                    context.Y().U(size);
                    table.SetMaxSize(size);
                    context.Y().T("HTTP/2 Headers frame received. SETTINGS_HEADER_TABLE_SIZE : " + size.ToString() + ".", "Info");
                    continue;
                }
                // Every branch except the size change adds one field, so duplicate names are kept,
                // in order.
                result.Add(new HeaderField(name, value));
            }
            return result;
        }

        /// <summary>
        /// Compared ignoring case in IsForbiddenHeader.
        /// </summary>
        private static string[] forbiddenHeaders = new string[] { "connection", "keep-alive", "proxy-connection", "transfer-encoding", "upgrade" };
    }

    /// <summary>
    /// PRIORITY frame (type 2). The payload is a four-byte stream dependency then one weight byte,
    /// five bytes in all.
    /// </summary>
    internal sealed class PriorityFrame : Http2Frame
    {
        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            writer.WriteInt32(streamDependency);
            writer.WriteByte((byte)weight);
            SetType(2);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            streamDependency = reader.ReadInt32();
            weight = reader.ReadUInt8() & 255;
        }

        private int streamDependency = 0;
        private int weight = 0;
    }

    /// <summary>
    /// RST_STREAM frame (type 3). The payload is only the four-byte error code.
    /// </summary>
    internal sealed class RstStreamFrame : Http2Frame
    {
        public void SetErrorCode(int value)
        {
            errorCode = value;
        }

        public int GetErrorCode()
        {
            return errorCode;
        }

        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            writer.WriteInt32(errorCode);
            SetType(3);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            errorCode = reader.ReadInt32();
        }

        private int errorCode = 0;
    }

    /// <summary>
    /// SETTINGS frame (type 4). A field left at -1 is omitted from the payload; each other field is
    /// written as a 16-bit identifier from 1 to 6 and a 32-bit value, six bytes per setting.
    /// </summary>
    internal sealed class SettingsFrame : Http2Frame
    {
        public int GetHeaderTableSize()
        {
            return headerTableSize;
        }

        public int GetEnablePush()
        {
            return enablePush;
        }

        public int GetMaxConcurrentStreams()
        {
            return maxConcurrentStreams;
        }

        public int GetInitialWindowSize()
        {
            return initialWindowSize;
        }

        /// <summary>
        /// Hides Http2Frame.GetFlags and returns maxFrameSize; the frame flags are still read
        /// through base.GetFlags, as HasAck does.
        /// </summary>
        public new int GetFlags()
        {
            return maxFrameSize;
        }

        public int GetMaxHeaderListSize()
        {
            return maxHeaderListSize;
        }

        /// <summary>
        /// Hides Http2Frame.SetStreamId and stores value in maxConcurrentStreams; the frame stream
        /// id does not change.
        /// </summary>
        public new void SetStreamId(int value)
        {
            maxConcurrentStreams = value;
        }

        public void SetInitialWindowSize(int value)
        {
            initialWindowSize = value;
        }

        /// <summary>
        /// Flag bit 1 on a SETTINGS frame marks an acknowledgement.
        /// </summary>
        public bool HasAck()
        {
            return (base.GetFlags() & 1) == 1;
        }

        /// <summary>
        /// Hides GetType: it sets flag bit 1, the bit HasAck tests, and returns nothing.
        /// </summary>
        public new void GetType()
        {
            SetFlags(base.GetFlags() | 1);
        }

        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            // With only initialWindowSize set to 65535, for example, the payload is six bytes:
            // identifier 4, then the value.
            if (headerTableSize != -1)
            {
                writer.WriteUInt16(1);
                writer.WriteInt32(headerTableSize);
            }
            if (enablePush != -1)
            {
                writer.WriteUInt16(2);
                writer.WriteInt32(enablePush);
            }
            if (maxConcurrentStreams != -1)
            {
                writer.WriteUInt16(3);
                writer.WriteInt32(maxConcurrentStreams);
            }
            if (initialWindowSize != -1)
            {
                writer.WriteUInt16(4);
                writer.WriteInt32(initialWindowSize);
            }
            if (maxFrameSize != -1)
            {
                writer.WriteUInt16(5);
                writer.WriteInt32(maxFrameSize);
            }
            if (maxHeaderListSize != -1)
            {
                writer.WriteUInt16(6);
                writer.WriteInt32(maxHeaderListSize);
            }
            SetType(4);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            // Reads six-byte pairs until no payload is left. An unknown identifier still consumes
            // its four value bytes, so later pairs stay aligned; a 12-byte payload gives two
            // settings.
            while (reader.GetRemaining() > 0)
            {
                int id = reader.ReadInt16();
                switch (id)
                {
                    case 1:
                        headerTableSize = reader.ReadInt32();
                        break;
                    case 2:
                        enablePush = reader.ReadInt32();
                        break;
                    case 3:
                        maxConcurrentStreams = reader.ReadInt32();
                        break;
                    case 4:
                        initialWindowSize = reader.ReadInt32();
                        break;
                    case 5:
                        maxFrameSize = reader.ReadInt32();
                        break;
                    case 6:
                        maxHeaderListSize = reader.ReadInt32();
                        break;
                    default:
                        reader.ReadInt32();
                        break;
                }
            }
        }

        private int headerTableSize = -1;
        private int enablePush = -1;
        private int maxConcurrentStreams = -1;
        private int initialWindowSize = -1;
        private int maxFrameSize = -1;
        private int maxHeaderListSize = -1;
    }

    internal sealed class PushPromiseFrame : Http2Frame
    {
        /// <summary>
        /// Hides GetFlags and returns the decoded header list; frame flags are read through
        /// base.GetFlags.
        /// </summary>
        public new ObjectList2 GetFlags()
        {
            return headers;
        }

        /// <summary>
        /// Hides GetType and returns whether flag bit 4 is set, the bit HeadersFrame reads as end
        /// of headers.
        /// </summary>
        public new bool GetType()
        {
            return (base.GetFlags() & 4) == 4;
        }

        private int padLength = 0;
        private int promisedStreamId = 0;
        private byte[] headerBlock = null;
        private ObjectList2 headers = new ObjectList2();
        private ConnectionContext context = null;

        public PushPromiseFrame(ConnectionContext context)
        {
            this.context = context;
        }

        /// <summary>
        /// PUSH_PROMISE (type 5) payload: optional pad-length byte, the four-byte promised stream
        /// id, headerBlock, then zero padding.
        /// </summary>
        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            if (padLength > 0)
            {
                writer.WriteUInt8(padLength);
                SetFlags(base.GetFlags() | 8);
            }
            writer.WriteInt32(promisedStreamId);
            writer.Write(headerBlock);
            if (padLength > 0)
            {
                writer.Write(new byte[padLength]);
            }
            SetType(5);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            int length = GetLength();
            if ((base.GetFlags() & 8) == 8)
            {
                padLength = reader.ReadUInt8() & 255;
                // Length 30 with pad length 5 leaves 24 bytes; the 20 after the promised stream id
                // are the header block.
                length = length - 1 - padLength;
            }
            promisedStreamId = reader.ReadInt32();
            headerBlock = reader.ReadBytes(length - 4);
            headers = HeadersFrame.DecodeHeaders(headerBlock, 0, headerBlock.Length, context);
        }
    }

    /// <summary>
    /// PING frame (type 6). The payload is opaqueData as given, and the whole payload is read back
    /// into it.
    /// </summary>
    internal sealed class PingFrame : Http2Frame
    {
        public void SetOpaqueData(byte[] value)
        {
            opaqueData = value;
        }

        public byte[] GetOpaqueData()
        {
            return opaqueData;
        }

        public bool IsAck()
        {
            return (GetFlags() & 1) == 1;
        }

        /// <summary>
        /// Sets flag bit 1, the bit IsAck tests.
        /// </summary>
        public void SetAck()
        {
            SetFlags(GetFlags() | 1);
        }

        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            writer.Write(opaqueData);
            SetType(6);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            opaqueData = reader.ReadRest();
        }

        private byte[] opaqueData = null;
    }

    /// <summary>
    /// GOAWAY frame (type 7). The payload is the last stream id and the error code, four bytes
    /// each, then optional debug data; debugData stays null when only those eight bytes are
    /// present.
    /// </summary>
    internal sealed class GoAwayFrame : Http2Frame
    {
        public int GetLastStreamId()
        {
            return lastStreamId;
        }

        public int GetErrorCode()
        {
            return errorCode;
        }

        public byte[] GetDebugData()
        {
            return debugData;
        }

        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            writer.WriteInt32(lastStreamId);
            writer.WriteInt32(errorCode);
            if (debugData != null)
                writer.Write(debugData);
            SetType(7);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            lastStreamId = reader.ReadInt32();
            errorCode = reader.ReadInt32();
            if (reader.GetRemaining() > 0)
                debugData = reader.ReadRest();
        }

        private int lastStreamId = 0;
        private int errorCode = 0;
        private byte[] debugData = null;
    }

    /// <summary>
    /// WINDOW_UPDATE frame (type 8). The payload is only the four-byte increment.
    /// </summary>
    internal sealed class WindowUpdateFrame : Http2Frame
    {
        public void SetWindowSizeIncrement(int value)
        {
            windowSizeIncrement = value;
        }

        public int GetWindowSizeIncrement()
        {
            return windowSizeIncrement;
        }

        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            writer.WriteInt32(windowSizeIncrement);
            SetType(8);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            windowSizeIncrement = reader.ReadInt32();
        }

        private int windowSizeIncrement = 0;
    }

    /// <summary>
    /// CONTINUATION frame (type 9). The whole payload is header block, decoded in Deserialize
    /// through HeadersFrame.DecodeHeaders.
    /// </summary>
    internal sealed class ContinuationFrame : Http2Frame
    {
        public ObjectList2 GetHeaders()
        {
            return headers;
        }

        public bool HasEndHeaders()
        {
            return (GetFlags() & 4) == 4;
        }

        private byte[] headerBlock = null;
        private ObjectList2 headers = new ObjectList2();
        private ConnectionContext context = null;

        public ContinuationFrame(ConnectionContext context)
        {
            this.context = context;
        }

        public override byte[] Serialize()
        {
            ByteReader writer = new ByteReader();
            writer.Write(headerBlock);
            SetType(9);
            SetPayload(writer.ToArray());
            return base.Serialize();
        }

        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            ByteReader reader = new ByteReader(GetPayload());
            headerBlock = reader.ReadRest();
            // end is the frame length from the header, which matches the block length here because
            // the block is the whole payload.
            headers = HeadersFrame.DecodeHeaders(headerBlock, 0, GetLength(), context);
        }
    }
}
