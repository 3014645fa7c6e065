/*
 * Runs HTTP/3 on top of the QuicConnection kept in gbs, on behalf of an HttpRequestSender.
 * OpenConnectionAsync opens our control, QPACK encoder and QPACK decoder streams. Callers then
 * build a header list, open a request stream and send HEADERS and DATA frames on it. Incoming
 * bytes reach ProcessStreamDataAsync, which names peer unidirectional streams by their first byte,
 * buffers data per stream, and routes QPACK instructions to the shared QpackContext and frames to
 * HandleFrameAsync, which reports results to the sender. ResetStreams clears the stream ids and
 * per-stream tables, and OnStreamClosed removes entries for closed streams.
 */
namespace CloudStorage
{
    using System;
    using System.Collections;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using System.Threading.Tasks;

    internal sealed partial class Http3Connection : IQuicEventSink, ICloudClient
    {
        private HttpRequestSender sender;
        /// <summary>
        /// Replaced by ResetStreams on every reset, so QPACK dynamic-table state never carries over
        /// from an earlier connection.
        /// </summary>
        private QpackContext qpack;
        /// <summary>
        /// Each of the six stream ids stays -1 until its stream is opened or identified;
        /// GetStreamName and ProcessStreamDataAsync compare incoming ids against them.
        /// </summary>
        private long ourControlStreamId;
        private long peerControlStreamId;
        private long ourEncoderStreamId;
        private long peerEncoderStreamId;
        private long ourDecoderStreamId;
        private long peerDecoderStreamId;
        /// <summary>
        /// Maps a peer push stream id to the push id read from that stream's header.
        /// </summary>
        private Hashtable pushStreams;
        /// <summary>
        /// Sent in a MAX_PUSH_ID frame only while it is above zero; the default is int.MaxValue.
        /// </summary>
        private long maxPushId;
        /// <summary>
        /// Our QPACK limits, sent in SETTINGS and passed to qpack.v with the flag true; the default
        /// capacity is 1048576 bytes (1 MiB).
        /// </summary>
        private long qpackMaxTableCapacity;
        private long qpackBlockedStreams;
        /// <summary>
        /// Stores settings.v() from the peer's SETTINGS frame; it is -1 until one arrives.
        /// </summary>
        private long peerSettingValue;
        /// <summary>
        /// Flat name/value list decoded from the latest PUSH_PROMISE; each new promise clears it.
        /// </summary>
        private ObjectList2 pushHeaders;
        /// <summary>
        /// Accumulates raw bytes per stream id so that a frame split across reads can be parsed
        /// once it is complete.
        /// </summary>
        private Hashtable streamBuffers;
        /// <summary>
        /// Request streams opened by OpenRequestStream, stored with the id as both key and value;
        /// used only as a membership set.
        /// </summary>
        private Hashtable requestStreams;
        /// <summary>
        /// Set from the last content-length header of a response; -1 means none was seen.
        /// </summary>
        private long contentLength;
        private bool keepAliveEnabled;

        public Http3Connection(HttpRequestSender requestSender)
        {
            sender = null;
            gbs = null;
            qpack = null;
            ourControlStreamId = -1L;
            this.peerControlStreamId = -1L;
            this.ourEncoderStreamId = -1L;
            this.peerEncoderStreamId = -1L;
            ourDecoderStreamId = -1L;
            peerDecoderStreamId = -1L;
            pushStreams = new Hashtable();
            maxPushId = 2147483647L;
            qpackMaxTableCapacity = 1048576L;
            qpackBlockedStreams = 10L;
            this.peerSettingValue = -1L;
            pushHeaders = new ObjectList2();
            streamBuffers = new Hashtable();
            requestStreams = new Hashtable();
            contentLength = -1L;
            keepAliveEnabled = false;
            sender = requestSender;
            // CreateTransport runs last because it reads sender, which must already be assigned.
            CreateTransport();
        }

        public long MaxPushId()
        {
            return maxPushId;
        }

        public bool IsKeepAliveEnabled()
        {
            return keepAliveEnabled;
        }

        public void SetKeepAliveEnabled(bool enabled)
        {
            keepAliveEnabled = enabled;
        }

        public string GetConnectionInfo()
        {
            return gbs.GetRemoteHost();
        }

        public bool IsConnected()
        {
            return gbs.p();
        }

        public async Task InitializeAsync(bool open)
        {
            if (open)
            {
                await OpenConnectionAsync();
            }
            else
            {
                await HandshakeAsync();
            }
        }

        public async Task OpenConnectionAsync()
        {
            ResetStreams();
            // ResetStreams runs first so that ids, tables and the QPACK context from an earlier
            // connection are not reused.
            await gbs.J("ConnectionTimeout=" + ((ChatSession) sender).n());
            gbs.asv = sender.o();
            await gbs.r(sender.ta(), sender.ti());
            ourControlStreamId = gbs.I();
            var frames = new ObjectList2();
            var settings = new SettingsFrame();
            settings.v(qpackMaxTableCapacity);
            settings.e(qpackBlockedStreams);
            frames.Add(settings);
            if (MaxPushId() > 0L)
            {
                var maxPushIdFrame = new MaxPushIdFrame();
                maxPushIdFrame.H(MaxPushId());
                frames.Add(maxPushIdFrame);
            }
            // The control stream is written with stream type 0 ahead of the frames, so the peer
            // sees SETTINGS, and MAX_PUSH_ID when enabled, first.
            await SendFramesAsync(ourControlStreamId, frames, 0, false);
            ourEncoderStreamId = gbs.I();
            // Each QPACK stream begins with a single type byte: 0x02 marks the encoder stream and
            // 0x03 the decoder stream.
            await gbs.E(ourEncoderStreamId, new byte[] { 0x02 }, 0, 1);
            ourDecoderStreamId = gbs.I();
            await gbs.E(ourDecoderStreamId, new byte[] { 0x03 }, 0, 1);
            WriteLog(3, "Open Our Encoder Stream(id=" + ourEncoderStreamId + ")", "Info");
            WriteLog(3, "Open Our Decoder Stream(id=" + ourDecoderStreamId + ")", "Info");
            // The QPACK context learns our own limits only after all three streams are open.
            qpack.v(true, qpackMaxTableCapacity, qpackBlockedStreams);
        }

        public async Task HandshakeAsync()
        {
            await gbs.ActivateAsync();
        }

        public async Task ShutdownAsync()
        {
            await gbs.FlushAsync();
        }

        public async Task<string> ExecuteRequestAsync(CommandRequest request)
        {
            var result = await gbs.ExecuteCommandAsync(request);
            return result;
        }

        public async Task<ObjectList2> BuildRequestHeadersAsync(string scheme, string method, string path)
        {
            // Headers form a flat list in which even indexes hold names and odd indexes hold
            // values; the pseudo-headers come first.
            var headers = new ObjectList2();
            headers.Add(":method");
            headers.Add(method.ToUpper(CultureInfo.InvariantCulture));
            headers.Add(":scheme");
            headers.Add(scheme);
            headers.Add(":path");
            headers.Add(path);
            headers.Add(":authority");
            // :authority is built from sender.eb() and sender.eL() joined by a colon, and it takes
            // the place of Host.
            headers.Add(sender.eb() + ":" + sender.eL());
            var text = await sender.p(method, false);
            // Each CRLF-separated line is split at its first colon, so "X-A: b:c" gives name X-A
            // and value "b:c"; lines with no colon are skipped.
            var array = StringUtil2.Split(text, "\r\n");
            for (int index = 0; index < array.Length; index++) {
                var text2 = array[index];
                var num2 = text2.IndexOf(":", StringComparison.Ordinal);
                if (num2 >= 0) {
                    var text3 = StringUtil2.Substring(text2, 0, num2).Trim();
                    var text4 = StringUtil2.SubstringFrom(text2, num2 + 1).Trim();
                    // Host and Connection are dropped because HTTP/3 carries the host in
                    // :authority and does not allow connection-specific headers.
                    if (!StringUtil2.EqualsIgnoreCase(text3, "Host") && !StringUtil2.EqualsIgnoreCase(text3, "Connection")) {
                        headers.Add(text3);
                        headers.Add(text4);
                    }
                }
            }
            return headers;
        }

        public long OpenRequestStream()
        {
            long key = gbs.U();
            // Registering the id lets ProcessStreamDataAsync accept frames on this stream and lets
            // GetStreamName label it.
            CollectionUtil.Store(requestStreams, key, key);
            return key;
        }

        public async Task SendHeadersAsync(long streamId, ObjectList2 headers, bool endStream)
        {
            var headerBlock = new ByteReader();
            var encoderInstructions = new ByteReader();
            qpack.g(headers, encoderInstructions, headerBlock);
            // Encoder instructions go out on our encoder stream before the HEADERS frame, so the
            // table entries it refers to are sent first.
            if (encoderInstructions.GetLength() > 0) {
                await gbs.E(ourEncoderStreamId, encoderInstructions.ToArray(), 0, encoderInstructions.GetLength());
            }
            var headersFrame = new HeadersFrame();
            headersFrame.v(headerBlock.ToArray());
            WriteLog(3, "==> stream id: " + streamId + ", frame: " + headersFrame, "Frame");
            var buffer = new PacketBuffer2();
            headersFrame.dm(buffer);
            // endStream lets a request with no body finish on the HEADERS frame alone.
            await gbs.C(streamId, buffer.ToArray(), 0, buffer.GetLength(), endStream);
        }

        public async Task SendBodyAsync(long streamId, IAuthMethod body, bool closeBody)
        {
            try
            {
                try
                {
                    sender.WriteVerbose("Sending Body", "Info");
                    // Body data is sent in chunks of up to 5 MiB. The loop takes a short read as
                    // the end of the body and sends that chunk with FIN. A body whose length is an
                    // exact multiple of the chunk size ends with an empty DATA frame carrying FIN.
                    var chunk = new byte[5242880];
                    int length;
                    bool finished = false;
                    while ((length = await body.ReadBytesAsync(chunk, 0, chunk.Length)) > 0) {
                        // When sender.y() is 3 or more, each chunk is also written to the debug
                        // log, which adds an encoding pass per chunk.
                        if (sender.y() >= 3) {
                            sender.WriteDebug(StringUtil2.RawString(StringUtil2.Encode(8, chunk, 0, length, true)), "RequestBody");
                        }
                        var dataFrame = new DataFrame();
                        // A full chunk passes the shared buffer itself, while a short one is
                        // copied so the frame holds exactly length bytes.
                        dataFrame.S(length == chunk.Length ? chunk : StringUtil2.Copy(chunk, 0, length));
                        finished = length < chunk.Length;
                        // Stream type -1 tells SendFrameAsync to add no type byte, because request
                        // streams carry none.
                        await SendFrameAsync(streamId, dataFrame, -1, finished);
                    }
                    if (!finished) {
                        var lastFrame = new DataFrame();
                        lastFrame.S(new byte[0]);
                        await SendFrameAsync(streamId, lastFrame, -1, true);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure during the send, including one from reading the body, is
                    // rethrown as ApiException code 151 with the original as the inner exception.
                    throw new ApiException(ex, 151, "Failed to send body: " + ApiException.ErrorMessage(ex));
                }
            }
            finally
            {
                // The body is closed even after a failure; an IOException from closing is ignored
                // so it cannot hide the original error.
                if (closeBody)
                {
                    try
                    {
                        body.CloseStream();
                    }
                    catch (IOException)
                    {
                    }
                }
                sender.WriteVerbose("Finished sending body", "Info");
            }
        }

        public async Task AbandonStreamAsync(long streamId)
        {
            // The id is removed from requestStreams after the gbs.D call, so later data on this
            // stream is logged as coming from an unknown stream and ignored.
            await gbs.D(streamId, 0x100L);
            requestStreams.Remove(streamId);
        }

        public void CreateTransport()
        {
            gbs = new QuicConnection(this, sender.E());
            // The transport is configured synchronously through AsyncHelper, using the option
            // strings "KeepAlive=true" and "MaxCloseDelay=0" and the token "h3", before any
            // streams exist.
            AsyncHelper.p<string>(gbs.J("KeepAlive=true"));
            gbs.p("h3");
            AsyncHelper.p<string>(gbs.J("MaxCloseDelay=0"));
            ResetStreams();
        }

        public void Detach()
        {
            // After this, every member that reads sender would meet null, so nothing else should
            // be called.
            sender = null;
        }

        private void ResetStreams()
        {
            qpack = new QpackContext(this);
            // The QUIC log level follows sender.y() only while keepAliveEnabled is true; otherwise
            // it is 0.
            gbs.SetLogLevel(keepAliveEnabled ? sender.y() : 0);
            ourControlStreamId = -1L;
            this.peerControlStreamId = -1L;
            this.ourEncoderStreamId = -1L;
            this.peerEncoderStreamId = -1L;
            ourDecoderStreamId = -1L;
            peerDecoderStreamId = -1L;
            pushStreams.Clear();
            streamBuffers.Clear();
            requestStreams.Clear();
            contentLength = -1L;
        }

        private async Task SendFramesAsync(long streamId, ObjectList2 frames, int streamType, bool endStream)
        {
            var buffer = new PacketBuffer2();
            // A streamType of 0 or more is written as one leading byte, as on our control stream,
            // where it marks the stream as control.
            if (streamType >= 0)
                buffer.WriteUInt8(streamType);
            // The text of every frame is gathered into one log entry, written only after all
            // frames have gone out in a single gbs.C call.
            var stringBuilder = new StringBuilder();
            for (int index = 0; index < frames.Count; index++)
            {
                var frame = (Http3Frame) frames[index];
                frame.dm(buffer);
                if (index > 0)
                {
                    stringBuilder.Append("\r\n");
                }
                stringBuilder.Append("Sending (StreamId:" + streamId + ", StreamName:" + GetStreamName(streamId) + ")\r\n==> " + frame);
            }
            await gbs.C(streamId, buffer.ToArray(), 0, buffer.GetLength(), endStream);
            WriteLog(3, stringBuilder.ToString(), "Info");
        }

        private async Task SendFrameAsync(long streamId, Http3Frame frame, int streamType, bool endStream)
        {
            var encoding = new PacketBuffer2();
            if (streamType >= 0)
            {
                encoding.WriteUInt8(streamType);
            }
            frame.dm(encoding);
            await gbs.C(streamId, encoding.ToArray(), 0, encoding.GetLength(), endStream);
            WriteLog(3, "Sending (StreamId:" + streamId + ", StreamName:" + GetStreamName(streamId) + ")", "Info");
            WriteLog(3, "==> " + frame, "Frame");
        }

        private QuicStream FindStream(long streamId)
        {
            // Linear search through the list returned by gbs.J(); it returns null when no stream
            // has the id.
            var streams = gbs.J();
            for (int i = 0; i < streams.Count; i++)
            {
                var stream = (QuicStream) streams[i];
                if (stream.GetId() == streamId)
                {
                    return stream;
                }
            }
            return null;
        }

        private string GetStreamName(long streamId)
        {
            // The checks run in a fixed order over the six id fields; an unopened one holds -1 and
            // so matches no real stream id.
            if (streamId == ourControlStreamId)
            {
                return "Our Control Stream";
            }
            if (streamId == this.peerControlStreamId)
            {
                return "Peer Control Stream";
            }
            if (streamId == this.ourEncoderStreamId)
            {
                return "Our Encoder Stream";
            }
            if (streamId == this.peerEncoderStreamId)
            {
                return "Peer Encoder Stream";
            }
            if (streamId == ourDecoderStreamId)
            {
                return "Our Decoder Stream";
            }
            if (streamId == peerDecoderStreamId)
            {
                return "Peer Decoder Stream";
            }
            // Request streams are checked before push streams, and any other id is reported as
            // unknown.
            return requestStreams.ContainsKey(streamId) ? "Request/Response Stream" : pushStreams.ContainsKey(streamId) ? "Push Stream" : "Unknown stream";
        }

        public async Task ProcessStreamDataAsync(long streamId, byte[] data, int offset, int length)
        {
            try
            {
                // A missing buffer means this is the first data on the stream, so the stream is
                // classified before anything is buffered.
                var buffer = (PacketBuffer2) CollectionUtil.Lookup(streamBuffers, streamId);
                if (buffer == null)
                {
                    var stream = FindStream(streamId);
                    // When the stream from FindStream reports type 3, the first data byte is read
                    // as an HTTP/3 unidirectional stream type (0 control, 1 push, 2 encoder, 3
                    // decoder).
                    if (stream.GetStreamType() == 3)
                    {
                        byte streamType = data[0];
                        if (streamType == 0)
                        {
                            WriteLog(3, "Peer Control Stream opened(id=" + streamId + ")", "Info");
                            this.peerControlStreamId = streamId;
                        }
                        else if (streamType == 1)
                        {
                            // A push stream carries a varint push id after its type byte. For data
                            // 01 05 ..., the push id is 5, the varint takes 1 byte, and offset
                            // moves from 0 to 1 here and then to 2 below.
                            var pushHeader = new PacketBuffer2(StringUtil2.Copy(data, 1, data.Length - 1));
                            var pushId = pushHeader.ReadVarInt();
                            CollectionUtil.Store(pushStreams, streamId, pushId);
                            WriteLog(3, "Peer Push Stream opened(id=" + streamId + ", push id=" + pushId + ")", "Info");
                            offset += pushHeader.GetPosition();
                            length -= pushHeader.GetPosition();
                        }
                        else if (streamType == 2)
                        {
                            WriteLog(3, "Peer Encoder Stream opened(id=" + streamId + ")", "Info");
                            this.peerEncoderStreamId = streamId;
                        }
                        else if (streamType == 3)
                        {
                            WriteLog(3, "Peer Decoder Stream opened(id=" + streamId + ")", "Info");
                            this.peerDecoderStreamId = streamId;
                        }
                        else
                        {
                            // An unknown type is reported as error 202, and the method returns
                            // before a buffer is stored for that stream.
                            RaiseError(202, "Unknown Server Initiated Unidirectional Stream: " + streamId + ", ignore the data: " + StringUtil2.HexString(data));
                            return;
                        }
                        // Skips the type byte for every known stream type.
                        offset++;
                        length--;
                    }
                    buffer = new PacketBuffer2();
                    CollectionUtil.Store(streamBuffers, streamId, buffer);
                }
                // New data is appended at the end of whatever earlier reads left in the buffer.
                buffer.SetPosition(buffer.GetLength());
                buffer.Write(data, offset, length);
                // An empty buffer, for example after a lone type byte, has nothing to parse.
                if (buffer.GetLength() == 0)
                {
                    return;
                }
                buffer.Rewind();
                if (streamId == this.peerEncoderStreamId)
                {
                    var decoderInstructions = new PacketBuffer2();
                    // Peer encoder instructions update our decoder, and any acknowledgements it
                    // produces are written on our decoder stream.
                    qpack.C(buffer, decoderInstructions);
                    if (decoderInstructions.GetLength() > 0)
                    {
                        await gbs.e(this.ourDecoderStreamId, decoderInstructions.ToArray(), 0, decoderInstructions.GetLength(), false);
                    }
                }
                else if (streamId == peerDecoderStreamId)
                {
                    // Peer decoder instructions only update our encoder state, so nothing is sent
                    // back.
                    qpack.C(buffer);
                }
                else if (streamId == this.peerControlStreamId || pushStreams.ContainsKey(streamId) || requestStreams.ContainsKey(streamId))
                {
                    while (buffer.GetRemaining() > 0)
                    {
                        // A HEADERS frame whose field section needs table entries still to come waits,
                        // with what follows it, until the peer's encoder stream brings them.
                        if (qpack.IsBlocked(buffer, streamId)) break;
                        var frame = Http3Frame.dc(buffer);
                        if (frame == null)
                        {
                            // A null result means no complete frame is left, so the remaining
                            // bytes wait for the next read.
                            break;
                        }
                        await HandleFrameAsync(streamId, frame);
                    }
                }
                else
                {
                    WriteLog(3, "Unknown stream(id=" + streamId + "), ignore the data", "Info");
                }
            }
            catch (Exception ex)
            {
                // Errors are not thrown to the QUIC layer; they are logged and stored with
                // sender.SetPendingError so the sender can raise them later.
                WriteLog(1, "Error: " + ApiException.ErrorMessage(ex), "Info");
                sender.SetPendingError(ex);
            }
        }

        private async Task HandleFrameAsync(long streamId, Http3Frame frame)
        {
            WriteLog(3, "Receiving (StreamId:" + streamId + ", StreamName:" + GetStreamName(streamId) + ")", "Info");
            WriteLog(3, "<== " + frame, "Frame");
            // Results reach the sender through sender.r with fixed codes: 0 for each header pair,
            // 1 when the header block is done, 2 for body data and 3 when the stream is finished.
            if (frame is DataFrame)
            {
                await sender.r(2, ((DataFrame) frame).p());
                if (IsStreamFinished(streamId))
                {
                    await sender.r(3, "");
                }
            }
            else if (frame is HeadersFrame)
            {
                var headers = new ObjectList2();
                var decoderInstructions = new PacketBuffer2();
                // The field section is decoded against the shared QPACK table, and any decoder
                // instructions it produces, such as acknowledgements, are sent on our decoder
                // stream.
                qpack.C(((HeadersFrame) frame).v(), headers, streamId, decoderInstructions);
                if (decoderInstructions.GetLength() > 0)
                {
                    await gbs.e(this.ourDecoderStreamId, decoderInstructions.ToArray(), 0, decoderInstructions.GetLength(), false);
                }
                // :status is moved to the front so that it is the first pair passed with code 0.
                MoveStatusFirst(headers);
                var header = new ObjectList2();
                // Each name/value pair is passed separately, using a two-item list that is reused
                // and cleared for each pair.
                for (int index = 0; index < headers.Count; index += 2)
                {
                    header.Clear();
                    header.Add(headers[index]);
                    header.Add(headers[index + 1]);
                    await sender.r(0, header);
                }
                // contentLength must be set before IsStreamFinished runs, because that check can
                // use it.
                ReadContentLength(headers);
                await sender.r(1, "");
                if (IsStreamFinished(streamId))
                {
                    await sender.r(3, "");
                }
            }
            else if (frame is SettingsFrame)
            {
                var settings = (SettingsFrame) frame;
                this.peerSettingValue = settings.v();
                // The QPACK context gets the peer's limits with the flag false, unlike the call in
                // OpenConnectionAsync, which passes true with our own limits.
                qpack.v(false, settings.r(), settings.p());
            }
            else if (frame is PushPromiseFrame)
            {
                this.pushHeaders.Clear();
                var decoderInstructions = new PacketBuffer2();
                qpack.C(((PushPromiseFrame) frame).b(), this.pushHeaders, streamId, decoderInstructions);
                if (decoderInstructions.GetLength() > 0)
                {
                    await this.gbs.e(this.ourDecoderStreamId, decoderInstructions.ToArray(), 0, decoderInstructions.GetLength(), false);
                }
            }
        }

        private void MoveStatusFirst(ObjectList2 headers)
        {
            // An index of 0 means :status is already first and nothing is moved; when one is
            // moved, its value goes with it to index 1.
            int index = headers.IndexOf(":status");
            if (index > 0)
            {
                var status = (string) headers[index + 1];
                headers.RemoveAt(index + 1);
                headers.RemoveAt(index);
                headers.Insert(":status", 0);
                headers.Insert(status, 1);
            }
        }

        private void ReadContentLength(ObjectList2 headers)
        {
            // The value is reset for each header block. With several content-length headers the
            // last one wins, and it is parsed by StringUtil2.ParseLong.
            contentLength = -1L;
            for (int i = 0; i < headers.Count; i += 2)
            {
                var name = (string) headers[i];
                if (StringUtil2.EqualsIgnoreCase(name, "content-length"))
                {
                    contentLength = StringUtil2.ParseLong((string) headers[i + 1]);
                }
            }
        }

        private bool IsStreamFinished(long streamId)
        {
            var stream = FindStream(streamId);
            if (stream == null)
            {
                // A stream that no longer exists counts as finished.
                return true;
            }
            var buffer = (PacketBuffer2) CollectionUtil.Lookup(streamBuffers, streamId);
            // Buffered bytes that have not been parsed yet mean more frames may still follow, so
            // the stream is not finished.
            if (buffer != null && buffer.GetLength() > 0)
            {
                return false;
            }
            if (stream.IsReceiveClosed())
            {
                return true;
            }
            // A content length of 0 or -1 skips this check, so such responses finish only when the
            // receive side closes; otherwise the check compares sender.th() with the content
            // length.
            if (contentLength > 0 && sender.th() >= contentLength)
            {
                return true;
            }
            return false;
        }

        public void WriteLog(int level, string message, string type)
        {
            sender.FireLog(level, message, type);
        }

        public void OnStreamClosed(long streamId)
        {
            WriteLog(3, GetStreamName(streamId) + " is close(id=" + streamId + ")", "Info");
            // All three tables drop the id so that a closed stream leaves no buffer behind and is
            // no longer routed to frame parsing.
            if (requestStreams.ContainsKey(streamId))
            {
                requestStreams.Remove(streamId);
            }
            if (streamBuffers.ContainsKey(streamId))
            {
                streamBuffers.Remove(streamId);
            }
            if (pushStreams.ContainsKey(streamId))
            {
                pushStreams.Remove(streamId);
            }
        }

        public void FireSSLStatus(string message)
        {
            sender.Lh(message);
        }

        public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept)
        {
            sender.g(certEncoded, certSubject, certIssuer, status, accept);
        }

        public async Task SendGoAwayAsync(int code, string description)
        {
            await sender.u(code, description);
        }

        public void ReportMessage(string text, int code, string description)
        {
            sender.G(text, code, description, "");
        }

        public async Task CloseWithErrorAsync(int code, string description)
        {
            // A code above 0 other than 256 (0x100, the same value AbandonStreamAsync passes) is
            // stored as a pending ApiException before sender.s is called.
            if (code > 0 && code != 256)
            {
                var error = new ApiException(code, description);
                sender.SetPendingError(error);
            }
            await sender.s(code, description);
        }

        public void RaiseError(int code, string description)
        {
            sender.FireError(code, description);
        }

        public void WriteQuicLog(int level, string message, string type)
        {
            // QUIC-layer messages use the same logging path as HTTP/3 messages, with a "[QUIC]"
            // prefix to tell them apart.
            sender.FireLog(level, "[QUIC]" + message, type);
        }

        public void OnStreamReset(long streamId)
        {
        }

        public void OnStreamCreated(long streamId)
        {
        }
    }
}
