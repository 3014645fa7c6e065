/*
 * Sends an HTTP request on behalf of HttpRequestSender. SendRequestState, ConnectState and
 * VersionDispatchState each implement MoveNext by starting an async RunAsync, which sets the state
 * to -2 and then completes its AsyncTaskMethodBuilder with SetResult or SetException.
 * SendRequestState reuses or opens the owner's connection, builds and sends the headers, and then
 * sends the body. The body comes from an encoded payload, or from post data plus either an upload
 * stream or an attached file, and can be chunked. ConnectState uses the ALPN list to choose
 * HTTP/2, falls back to HTTP/1.1 through W when allowed, and otherwise sends the request on
 * Http2Session and handles events until the response phase completes. VersionDispatchState chooses
 * between Http3Session and iz by HttpVersion.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.IO;
using System.Runtime.CompilerServices;

namespace CloudStorage
{
internal partial class HttpRequestSender : FormUploader
{
    private sealed partial class SendRequestState : IAsyncStateMachine
    {
        /// <summary>
        /// Each call starts a fresh RunAsync and discards its task, so the outcome reaches callers
        /// only through Builder.
        /// </summary>
        void IAsyncStateMachine.MoveNext()
        {
            _ = RunAsync();
        }

        /// <summary>
        /// Both exit paths set State to -2 and clear ResponseText and PendingException before
        /// completing Builder, so the shared fields are reset whether SendAsync finished or threw.
        /// </summary>
        private async Task RunAsync()
        {
            try
            {
                await SendAsync();
            }
            catch (Exception e)
            {
                State = -2;
                ResponseText = null;
                PendingException = null;
                Builder.SetException(e);
                return;
            }
            State = -2;
            ResponseText = null;
            PendingException = null;
            Builder.SetResult();
        }

        /// <summary>
        /// The steps run in a fixed order: reset counters and status, connect or reuse the
        /// connection, build, encode and send the headers, send the body, then pass any captured
        /// error to La before rethrowing it.
        /// </summary>
        private async Task SendAsync()
        {
            // Counter 1 is cleared here, while counter 0 is set to the upload size only after a
            // body step is known to run.
            Owner.transferCounters[1].total = 0L;
            Owner.ResponseStatus = "";
            Owner.fpu =  "";
            Owner.fpv = "";
            Owner.fqz .Clear();
            Owner.fqs.Reset();
            if (!Owner.HasConnection())
            {
                Owner.Lq(Method);
            }
            else
            {
                Owner.WriteInfo("Already Connected. Sending Request: "  + Method + " (HTTP " + Owner.HttpVersion + ") to " + Owner.ew());
            }

            // A non-empty fqn replaces Method for every later step, including the fpq branch and
            // LE.
            if (Owner.fqn.Length > 0) { Method = Owner.fqn; }

            // When fpq is set, the request goes entirely to q after the resets above, and nothing
            // below runs.
            if (Owner.fpq)
            {
                Owner.m = false;
                await Owner.q(Method, HasBody);
                return;
            }

            if (!Owner.HasConnection())
            {
                await Owner.p();
                Owner.WriteDebug("Remote Host IP: " + Owner.tu(), "Info");
            }

            CachedText = await Owner.LE(Method);
            ResponseText = CachedText;
            CachedText = null;
            // The bytes to send are encoded before the LogLevel 3 rewrite, so whatever dL returns
            // reaches only the log, never the connection.
            Owner.c = Owner.awn.Encode(ResponseText);
            Owner.WriteDebug("Sending Headers", "Info");
            if (Owner.LogLevel >= 3)
            {
                ResponseText = Owner.dL(ResponseText);
                Owner.WriteDebug(ResponseText, "RequestHeaders");
            }

            // Send failures are captured instead of thrown at once, so La and @or(false) in the
            // finally block always run first.
            PendingException = null;
            try
            {
                await Owner.SendWholeAsync(Owner.c, 1);
                // @or(true) is paired with @or(false) in the finally block, which turns it off
                // again even when sending fails.
                if (Owner.ChunkedTransfer) Owner.@or(true);
                BytesSent = 0;
                if (HasBody && Owner.HasRequestBody())
                {
                    // With ContentCodec.J() true, the size is the value returned by eQ. Otherwise
                    // it is the upload length plus the post data; for example, 1000 upload bytes
                    // and 24 post bytes give 1024.
                    if (Owner.ContentCodec.J())
                    {
                        ChunkCount = await Owner.eQ();
                        BytesSent = ChunkCount;
                    }
                    else
                    {
                        BytesSent = Owner.GetUploadLength() + Owner.postData.Length;
                    }
                }

                // The body step runs when there are bytes to send. It also runs with a size of 0
                // when chunked transfer is on and the header text contains "Transfer-Encoding:
                // chunked".
                if (BytesSent > 0 || (Owner.ChunkedTransfer && ResponseText.Contains("Transfer-Encoding: chunked")))
                {
                    Owner.WriteVerbose("Upload Size: "  + BytesSent, "Info");
                    Owner.transferCounters [0].total = BytesSent;
                    Owner.ggu = 0;
                    // Transfer events fire only when RedirectLocation is empty, unless AlwaysFireTransferEvents forces them.
                    if (Owner.RedirectLocation.Length == 0 || Owner.AlwaysFireTransferEvents)
                    {
                        Owner.FireStartTransfer(0);
                    }

                    // The J() branch sends only the payload from et, under the "DeflateStream"
                    // label; the post data, stream and file writes below are skipped.
                    if (Owner.ContentCodec.J())
                    {
                        Payload = await Owner.et();
                        await Owner.D(Payload, "DeflateStream", true);
                        Payload = null;
                    }
                    else
                    {
                        // Post data is written first, followed by either the upload stream or,
                        // only when there is no stream, the file named by k.
                        if (Owner.postData.Length > 0)
                        {
                            Owner.WriteVerbose("Preparing PostData", "Info");
                            await Owner.D(new BufferInputStream(Owner.postData), "PostData", true);
                        }

                        if (Owner.uploadStream != null)
                        {
                            await Owner.D(Owner.uploadStream, "UploadStream", Owner.AutoCloseStreams);
                            // With AutoCloseStreams the stream is passed as closable, and the
                            // reference is dropped so a later request does not find it.
                            if (Owner.AutoCloseStreams)
                            {
                                Owner.uploadStream = null;
                            }
                        }
                        else if (Owner.k != null && Owner.k.Length > 0)
                        {
                            try
                            {
                                // An IOException here becomes ApiException code 151; the outer
                                // catch then captures it, and it is rethrown wrapped in another
                                // ApiException after La runs.
                                await Owner.D(new StreamAdapter(new FileUploadStream(Owner.k)), "AttachedFile", true);
                            }
                            catch (IOException caught_e) {IoFailure = caught_e;throw new ApiException(IoFailure, 151, "Cannot open AttachedFile: " + ApiException.ErrorMessage(IoFailure)); }
                        }
                    }

                    if (Owner.ChunkedTransfer)
                    {
                        // The zero-length chunk "0\r\n\r\n" terminates a chunked body, so it is
                        // written only when ChunkedTransfer is on.
                        await Owner.p("0\r\n\r\n", 1);
                        Owner.WriteVerbose("Sending Chunk: 0\r\n\r\n", "Info");
                    }

                    if (Owner.RedirectLocation.Length == 0 || Owner.AlwaysFireTransferEvents)
                    {
                        Owner.FireEndTransfer(0);
                    }
                }
                else
                {
                    // With no body, AlwaysFireTransferEvents still produces a start event and an
                    // end event back to back, so listeners receive a matching pair.
                    if (Owner.AlwaysFireTransferEvents)
                    {
                        Owner.FireStartTransfer(0);
                        Owner.FireEndTransfer(0);
                    }
                }

                Owner.WriteVerbose("Request Sent", "Info");
            }
            catch (Exception caught_e) {Failure = caught_e;PendingException = Failure;}
            finally
            {
                // La receives null on success or the captured exception on failure, and @or(false)
                // runs in either case.
                await Owner.La(PendingException);
                Owner.@or(false);
            }

            if (PendingException != null)
            {
                // Every failure, including an ApiException already built above, is wrapped once
                // more here.
                throw new ApiException(PendingException);
            }
        }

        /// <summary>
        /// Left empty; no state machine reference is stored.
        /// </summary>
        void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
        {
        }
    }

    /// <summary>
    /// Runs a request over HTTP/2: connects if needed, checks that h2 was negotiated, sends the
    /// headers and body on Http2Session, and handles events until the response completes. When h2
    /// is absent and fallback is allowed, it hands the request to W instead.
    /// </summary>
    private sealed class ConnectState : IAsyncStateMachine
    {
        public int state;
        public AsyncTaskMethodBuilder builder;
        bool negotiatedHttp2;
        public string requestUrl;
        bool uploadPending;
        string[] protocols;
        int index;
        long uploadSize;
        public bool hasBody;
        ObjectList2 requestBody;
        ObjectList2 responseStream;
        IOException ioError;
        Exception failure;
        public HttpRequestSender owner;
        TaskAwaiter nonGenericAwaiter;
        TaskAwaiter<ObjectList2> responseAwaiter;

        void IAsyncStateMachine.MoveNext()
        {
            _ = RunAsync();
        }

        private async Task RunAsync()
        {
            try
            {
                await ConnectAsync();
            }
            catch (Exception e)
            {
                state = -2;
                builder.SetException(e);
                return;
            }
            state = -2;
            builder.SetResult();
        }

        private async Task ConnectAsync()
        {
            owner.fqz.Clear();
            owner.fqs.Reset();
            if (!owner.HasConnection())
            {
                owner.Lq(requestUrl);
            }
            else
            {
                owner.WriteInfo("Already Connected. Sending Request: "  + requestUrl + " (HTTP " + owner.HttpVersion + ") to " + owner.ew());
            }

            if (owner.fqn.Length > 0) { requestUrl = owner.fqn; }

            if (!owner.HasConnection())
            {
                // Without ALPN support, bit 4 is added to SslOptions only for the connection
                // attempt in p(), and the finally block removes it again.
                if (!SecureChannel.AlpnSupported) owner.SslOptions = owner.SslOptions | 4;
                try
                {
                    await owner.p();
                    owner.WriteDebug("Remote Host IP: " + owner.tu(), "Info");
                    if (owner.foo) owner.Http2Session.mk();
                }
                finally
                {
                    // Masking with ~4 clears only that one flag and leaves the other bits of SslOptions
                    // unchanged.
                    owner.SslOptions = owner.SslOptions & ~4;
                }
            }

            negotiatedHttp2 = false;
            // b() is read as a comma-separated protocol list that must contain an exact,
            // case-sensitive "h2"; for example, "http/1.1,h2" splits into two entries, and the
            // second sets negotiatedHttp2.
            if (((ChatSession)owner).b().Length > 0)
            {
                owner.WriteVerbose("Received ALPN: " + ((ChatSession)owner).b(), "Info");
                protocols = StringUtil2.Split(((ChatSession)owner).b(), ",");
                index = 0;
                for (; index < protocols.Length ; index++)
                {
                    if (protocols[index].Equals("h2"))
                    {
                        negotiatedHttp2 = true;
                        break;
                    }
                }

                protocols = null;
            }
            else
            {
                // With no ALPN list, HTTP/2 is assumed only when frj is set and the connection
                // does not use TLS.
                if (owner.frj && !owner.UsesTls())
                {
                    negotiatedHttp2 = true;
                }
            }

            if (!negotiatedHttp2)
            {
                // Fallback requires fri. Over TLS it reports an SSL status, sets X to "1.1" and
                // calls W; a plaintext connection without h2 always fails with code 161.
                if (!owner.fri) throw new ApiException(161, "Server does not support HTTP/2 and AllowHTTPFallback is False.");
                if (owner.UsesTls()) owner.FireSSLStatus("Server does not support ALPN protocol h2. Falling back to HTTP/1.1"); else throw new ApiException(161, "Plaintext URLs are not supported over HTTP/2.");
                owner.X = "1.1";
                await owner.W(requestUrl, hasBody);
                return;
            }

            owner.JB(false);
            owner.oE(NameComparer.awa);
            uploadPending = false;
            // Any failure inside this try calls mg() on Http2Session and is rethrown as
            // ApiException. The block after it is then skipped, so FireEndTransfer does not run.
            try
            {
                if (!owner.Http2Session.I())
                {
                    await owner.Http2Session.mm();
                }

                if (owner.ChunkedTransfer) owner.@or(true);
                uploadSize = 0;
                // Unlike SendRequestState, this has no ContentCodec branch: the size is always the
                // upload length plus the post data.
                if (hasBody && owner.HasRequestBody())
                {
                    uploadSize = owner.GetUploadLength() + owner.postData.Length;
                }

                responseStream = await owner.Lr(requestUrl);
                requestBody = responseStream;
                responseStream = null;
                // The flag passed to U is true only when the size is 0 and no chunked upload
                // stream is set. uploadPending below is its exact negation, so the body branch
                // runs exactly when U received false.
                await owner.Http2Session.U(requestBody, uploadSize == 0 && !(owner.ChunkedTransfer && owner.uploadStream != null));
                uploadPending = uploadSize > 0 || (owner.ChunkedTransfer && owner.uploadStream != null);
                if (uploadPending)
                {
                    owner.WriteVerbose("Upload Size: "  + uploadSize, "Info");
                    owner.transferCounters [0].total = uploadSize;
                    owner.ggu = 0;
                    if (owner.RedirectLocation.Length == 0 || owner.AlwaysFireTransferEvents)
                    {
                        owner.FireStartTransfer(0);
                    }

                    if (owner.postData.Length > 0)
                    {
                        owner.WriteVerbose("Preparing PostData", "Info");
                        await owner.W(new BufferInputStream(owner.postData), "PostData", true);
                    }

                    if (owner.uploadStream != null)
                    {
                        await owner.W(owner.uploadStream, "UploadStream", owner.AutoCloseStreams);
                        if (owner.AutoCloseStreams)
                        {
                            owner.uploadStream = null;
                        }
                    }
                    else if (owner.k != null && owner.k.Length > 0)
                    {
                        try
                        {
                            await owner.W(new StreamAdapter(new FileUploadStream(owner.k)), "AttachedFile", true);
                        }
                        catch (IOException caught_e) {ioError = caught_e;throw new ApiException(ioError, 151, "Cannot open AttachedFile: " + ApiException.ErrorMessage(ioError)); }
                    }

                    // After the last body write, H is called with no data and true as its last
                    // argument.
                    await owner.Http2Session.H(null, 0, 0, true);
                }
                else
                {
                    // Only the start event is fired here; the matching end event comes from the
                    // finally block at the end, through its AlwaysFireTransferEvents condition.
                    if (owner.AlwaysFireTransferEvents) owner.FireStartTransfer(0);
                }

                owner.WriteVerbose("Request Sent", "Info");
                await owner.AcceptDataAsync(true);
                // Events are handled one at a time until the connection closes or foj reaches
                // ResponsePhases.Complete.
                while (owner.HasConnection() && owner.foj != ResponsePhases.Complete)
                {
                    await owner.HandleNextEventAsync();
                }

                requestBody = null;
            }
            catch (Exception caught_e) {failure = caught_e;owner.Http2Session.mg();throw new ApiException(failure);}

            // After the exchange, mO runs. When foo is false, mk runs here rather than right after
            // connecting.
            try
            {
                await owner.Http2Session.mO();
                if (!owner.foo) owner.Http2Session.mk();
                owner.a();
            }
            finally
            {
                // The end event runs in a finally block so it still fires when dataInBuffer or the cleanup
                // after it throws.
                if ((uploadPending && owner.RedirectLocation.Length == 0) || owner.AlwaysFireTransferEvents) owner.FireEndTransfer(0);
            }
        }

        void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
        {
        }
    }

    /// <summary>
    /// Chooses the transport by HttpVersion and forwards useAlternate; an exception from either
    /// path goes to builder.SetException.
    /// </summary>
    private sealed class VersionDispatchState : IAsyncStateMachine
    {
        public int state;
        public AsyncTaskMethodBuilder builder;
        public bool useAlternate;
        public HttpRequestSender owner;
        TaskAwaiter awaiter;

        void IAsyncStateMachine.MoveNext()
        {
            _ = RunAsync();
        }

        private async Task RunAsync()
        {
            try
            {
                // Only the exact version string "3.0" takes the Http3Session path; every other version goes
                // through iz.
                if (owner.HttpVersion.Equals("3.0"))
                {
                    await owner.Http3Session.r(useAlternate);
                }
                else
                {
                    await owner.iz(useAlternate);
                }
            }
            catch (Exception e)
            {
                state = -2;
                builder.SetException(e);
                return;
            }
            state = -2;
            builder.SetResult();
        }

        void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
        {
        }
    }

    private sealed partial class ReadBodyState : IAsyncStateMachine
    {
        /// <summary>
        /// State, Builder, Url, HasBody and Owner are public, mirroring the public state, builder,
        /// requestUrl, hasBody and owner fields of ConnectState; all other fields are private.
        /// </summary>
        public int State;
        public AsyncTaskMethodBuilder Builder;
        bool UploadsBody;
        long StreamHandle;
        long UploadSize;
        public string Url;
        ObjectList2 Headers;
        string HeaderText;
        public bool HasBody;
        ObjectList2 PendingHeaders;
        byte[] ExtraBytes;
        int HeaderIndex;
        IOException IoError;
        Exception Fault;
        public HttpRequestSender Owner;
        TaskAwaiter VoidAwaiter;
        TaskAwaiter<ObjectList2> HeadersAwaiter;
        TaskAwaiter<byte[]> BytesAwaiter;
    }
}
}
