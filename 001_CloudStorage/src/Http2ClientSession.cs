/*
 * Keeps the client-side settings, flow-control counters and stream numbering for one HTTP/2
 * connection, and sends its bytes through an HttpRequestSender. The constructor stores the
 * transport and calls ResetState to load defaults. StartHandshake then writes the connection
 * preface, a SETTINGS frame and a WINDOW_UPDATE frame, and marks the handshake complete.
 * StartSession creates the ConnectionContext that SendData, FlushSession, WriteFrame and
 * CheckTimeout hand work to. When a timeout is set, every write pushes timeoutDeadline forward,
 * and CheckTimeout compares the clock with that deadline.
 */
namespace CloudStorage {
	using System;
	using System.Diagnostics;
    using System.Runtime.CompilerServices;
    using System.Threading.Tasks;
    using CloudStorage;

    internal sealed partial class Http2ClientSession {

		private HttpRequestSender piIsoTransport = null;
        private HeaderTable iqLocalSettings = new HeaderTable();
        private HeaderTable ipRemoteSettings = new HeaderTable();

		private ConnectionContext piH2Conn = null;
        private bool ipConnectionCreated = false;
        /// <summary>
        /// StartSession adds 2 after each use, so ids run 1, 3, 5 and so on. These are the odd
        /// numbers HTTP/2 requires for streams a client opens.
        /// </summary>
        private int stream_ID = 1;

		private int maxFrameSize = 4096;
        private int connectionWindow = 0;
        private int maxConcurrentStreams = 100;

		private int maxHeaderSize = 2097152;
        private int configInitialWindowSize = 65535;
        private int defaultFrameSize = 16384;
        private int initialSendWindow = 32768;

        public int connectionWindowSize = 65535;
        public int bytesSent = 65535;

        private string piVersion = "";
        private int timeoutSeconds = 0;
        /// <summary>
        /// Milliseconds from MonotonicClock. It is refreshed only while timeoutSeconds is above
        /// zero.
        /// </summary>
        private long timeoutDeadline = 0;

        public HeaderTable ReceiveBuffer() {
            return iqLocalSettings;
        }
        public HeaderTable SendBuffer() {
            return ipRemoteSettings;
        }
        public int TransportLimit() {
            return piIsoTransport.GetLogLevel();
        }
        public int MaxFrameSize() {
            return maxFrameSize;
        }
        public int ConnectionWindow() {
            return connectionWindow;
        }
        public int StreamWindowLimit() {
            return maxHeaderSize;
        }
        public int InitialStreamWindow() {
            return configInitialWindowSize;
        }
        public int DefaultFrameSize() {
            return defaultFrameSize;
        }
        public string RemoteHost() {
            return piVersion;
        }
        public int TimeoutSeconds() {
            return timeoutSeconds;
        }
        public void MaxFrameSize(int c) {
            maxFrameSize = c;
        }
        public void ConnectionWindow(int c) {
            connectionWindow = c;
        }
        public void MaxConcurrentStreams(int c) {
            maxConcurrentStreams = c;
        }
        public void StreamWindowLimit(int c) {
            maxHeaderSize = c;
        }
        public void InitialStreamWindow(int c) {
            configInitialWindowSize = c;
        }
        public void DefaultFrameSize(int c) {
            defaultFrameSize = c;
        }
        public void InitialSendWindow(int c) {
            initialSendWindow = c;
        }
        public void RemoteHost(string c) {
            piVersion = c;
        }
        public void TimeoutSeconds(int c) {
            timeoutSeconds = c;
        }
        public bool HandshakeComplete() {
            return ipConnectionCreated;
        }

		internal Http2ClientSession(HttpRequestSender transport) {
		    piIsoTransport = transport;
		    ResetState();
	    }

		/// <summary>
		/// No member here assigns the transport again, so SendAll, Trace, Shutdown and the other
		/// transport-backed calls cannot be used after this.
		/// </summary>
		public void DetachTransport() {
			piIsoTransport = null;
		}

        /// <summary>
        /// Leaves maxHeaderSize, defaultFrameSize, the remote host, timeoutSeconds, timeoutDeadline
        /// and bytesSent as they are, so those values carry over a reset. The ConnectionContext is
        /// dropped, and StartSession must run again before SendData, FlushSession or CheckTimeout
        /// is used.
        /// </summary>
        public void ResetState() {
			piH2Conn = null;
			iqLocalSettings.Clear();
            ipRemoteSettings.Clear();
			maxFrameSize = 4096;
            connectionWindow = 0;
            maxConcurrentStreams = 100;
			configInitialWindowSize = 65535;
			initialSendWindow = 32768;
            ipConnectionCreated = false;
            stream_ID = 1;
            connectionWindowSize = 65535;
        }

        public async Task StartHandshake() {
            // HTTP/2 requires these preface bytes to come before any frame on the connection. That
            // is why they are sent ahead of the SETTINGS frame.
            await piIsoTransport.e("PRI * HTTP/2.0\r\n\r\nSM\r\n\r\n");
            SettingsFrame piParserInput = new SettingsFrame();
            piParserInput.SetStreamId(maxConcurrentStreams);
            piParserInput.SetInitialWindowSize(maxHeaderSize);
            await SendAll(piParserInput.Serialize());
            TraceFrame("Send HTTP/2 Frame type is SettingsFrame(" + ((Http2Frame)piParserInput).GetType() + ").", "HTTP2");

            WindowUpdateFrame piParserInput2 = new WindowUpdateFrame();
            piParserInput2.SetWindowSizeIncrement(maxHeaderSize);
            await SendAll(piParserInput2.Serialize());
            TraceFrame("Send HTTP/2 Frame type is WindowUpdateFrame(" + piParserInput2.GetType() + ").", "HTTP2");
            // Adds the increment just advertised to the local window. With the defaults this is
            // 65535 + 2097152 = 2162687.
            this.connectionWindowSize = this.connectionWindowSize + this.maxHeaderSize;
            ipConnectionCreated = true;
        }

        public async Task StartSession(ObjectList2 c, bool d) {
            // A fresh context is built for each session, tied to the current odd stream id. The id
            // advances only after the awaited call returns.
            piH2Conn = new ConnectionContext(this);
            piH2Conn.H(stream_ID);
            await piH2Conn.g(c, d);
            stream_ID = stream_ID + 2;
        }

        public async Task SendData(byte[] c, int d, int i, bool k) {
            if (piH2Conn.Y() != null) {
                await piH2Conn.U(c, d, i, k);
            }
        }

        public async Task CheckTimeout() {
            if (timeoutSeconds > 0) {
	            // Example: with timeoutSeconds 30 and the last write at time t ms, the deadline is
	            // t + 30000. Once the clock passes that value, the context's I() is awaited.
	            if (MonotonicClock.NowMilliseconds() > timeoutDeadline) {
                    await piH2Conn.I();
	            }
            }
        }

        public async Task FlushSession() {
            if (piH2Conn.Y() != null) {
                await piH2Conn.M();
            }
        }

        public void Reset() {
            this.ResetState();
        }

        public async Task Shutdown() {
            await piIsoTransport.DisconnectAsync();
		}

        public async Task WriteFrame(byte[] c, int d, bool i) {
            if (timeoutSeconds > 0) timeoutDeadline = MonotonicClock.NowMilliseconds() + timeoutSeconds * 1000;
            // Unlike SendData and FlushSession, this checks the context for null first, so it does
            // nothing before StartSession.
            if (piH2Conn != null && piH2Conn.Y() != null) {
                await piH2Conn.H(c, d, i);
            }
        }

        public async Task SendAll(byte[] c) {
            if (timeoutSeconds > 0) timeoutDeadline = MonotonicClock.NowMilliseconds() + timeoutSeconds * 1000;
            // Writes the whole array from offset 0 with a final argument of 1. WriteBytes
            // refreshes the deadline again just before the transport call.
            await WriteBytes(c, 0, c.Length, 1);
        }

        public async Task WriteBytes(byte[] c, int d, int i, int k) {
            if (timeoutSeconds > 0) timeoutDeadline = MonotonicClock.NowMilliseconds() + timeoutSeconds * 1000;
			await piIsoTransport.J(c, d, i, k);
        }

        public async Task ForwardRequest(int c, object d) {
            await piIsoTransport.SendCommandAsync(c, d);
		}

        public void Trace(string c, string d) {
            piIsoTransport.Log(c, d);
        }

		public void TraceFrame(string c, string d) {
			piIsoTransport.LogVerbose(c, d);
		}
    }
}
