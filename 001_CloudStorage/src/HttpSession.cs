/*
 * Runs a server-mode socket that turns each complete GET request line into a call to the owning
 * WebServer's FireRequest. HttpSession collects received bytes in a line buffer and only reacts
 * while SetActive(true) is in effect. MessageQueue stores host/message pairs and later hands them
 * to the same FireRequest when Flush runs under the shared lock. RequestLine holds the method,
 * target, version and body of a request.
 */
namespace CloudStorage
{
    internal sealed class HttpSession : StreamSocket
    {
        private WebServer server = null;
        /// <summary>
        /// Shutdown clears this, and Start calls Shutdown without setting it again, so
        /// SetActive(true) is needed after Start before any data is processed.
        /// </summary>
        private bool active = false; // subscribed to events

        /// <summary>
        /// Incomplete GET lines stay here across calls instead of being cleared.
        /// </summary>
        private TextBuffer lineBuffer = new TextBuffer(); // accumulator for line based protocols

        public HttpSession(WebServer owner, object syncRoot)
            : base(owner, syncRoot)
        {
            server = owner;
            SetServerMode(true);
            SetBufferSize(65536); // larger buffer
        }

        public void SetActive(bool value)
        {
            active = value;
        }

        public bool IsActive()
        {
            return active;
        }

        public void Start(string host, int port)
        {
            // Stopping first lets Start be called on a running session. An empty host leaves the
            // local host as Reset left it.
            Shutdown();
            Reset();
            if (!ByteArrayHelper.IsEmpty(host)) this.SetLocalHost(host);
            SetLocalPort(port);
            SetListening(true);
            SetRunning(true);
            this.SetAcceptData(true);
        }

        public void Shutdown()
        {
            active = false;
            this.SetAcceptData(false);
            this.Close(false, false);

            // This blocks the caller and pumps the server's events every 20 ms until the socket
            // reports closed. Running is turned off only after that.
            while (!IsClosed())
            {
                server.DoEvents();
                Sleep(20);
            }

            SetRunning(false);
        }

        // data channel
        protected internal override void OnDataReceived(string host, byte[] data, bool endOfLine)
        {
            // do not call base method
            if (active && data.Length != 0)
            {
                // Fragments are joined here and are only examined once endOfLine is set.
                lineBuffer.Append(data);

                if (!endOfLine) return; // not a full line yet

                // only handle GET right now
                if (lineBuffer.StartsWith("GET "))
                {
                    // if have "GET " and a space before the HTTP/x.x part we are ok
                    if (lineBuffer.Length() > 5 && lineBuffer.IndexOf(" ", 5) >= 0) // the url must be at least 1 character
                    {
                        // remove "GET " then get up to last space
                        lineBuffer.KeepRange(4, lineBuffer.LastIndexOf(" "));
                        // For "GET /a HTTP/1.1", the range runs from index 4, just after "GET ",
                        // to the last space at index 6, so the method and version are dropped
                        // before the target is passed on with the sender's host.
                        server.FireRequest(host, lineBuffer.ToString());
                    }
                    else
                    {
                        // maybe request not done yet, or an invalid request
                        return;
                    }

                }

                // This is reached after a handled GET and for every complete non-GET line, which
                // is discarded without any call.
                lineBuffer.Clear();
            }
        }

        protected internal override bool AcceptsData()
        {
            return true;
        }

        protected internal override void MarkAllowed(string host, int port, bool[] allowed)
        {
            // Every connecting host and port is admitted. Only the first slot of the array is
            // written.
            allowed[0] = true; // accept the connection
        }
    }

    internal sealed class MessageQueue
    {
        private WebServer server = null;
        private object syncRoot = null;
        private int pendingState = 0;
        /// <summary>
        /// These are parallel lists: index i of hosts belongs to index i of messages.
        /// </summary>
        private ObjectList hosts = new ObjectList();
        private ObjectList messages = new ObjectList();
        internal MessageQueue(WebServer owner, object lockObject)
        {
            this.server = owner;
            syncRoot = lockObject;
        }

        internal void Flush()
        {
            lock (syncRoot)
            {
                // The flag is read and reset inside the lock. When it is 0, nothing is fired and
                // the lists are left as they are.
                int pending = pendingState;
                pendingState = 0;
                if (pending == 1)
                {
                    for (int i = 0; i < this.messages.Count; i++)
                    {
                        this.server.FireRequest(hosts[i].ToString(), this.messages[i].ToString());
                    }

                    this.messages.Clear();
                    hosts.Clear();
                }

                // Waiters on the shared lock are woken on every Flush, even when nothing was
                // pending.
                ObjectHelper.PulseAll(syncRoot);
            }
        }

        internal bool IsIdle()
        {
            return pendingState == 0;
        }

        /// <summary>
        /// Several calls before a Flush queue all their pairs, and Flush then delivers them in
        /// insertion order.
        /// </summary>
        internal void Enqueue(string host, string message)
        {
            pendingState = 1; // one outstanding callback
            hosts.Add(host);
            this.messages.Add(message);
        }
    }

    internal sealed class RequestLine : System.ICloneable
    {
        private TextBuffer method = new TextBuffer();
        private TextBuffer target = new TextBuffer();
        private TextBuffer version = new TextBuffer();
        private TextBuffer body = new TextBuffer();

        public RequestLine()
        {
        }

        public RequestLine(string requestMethod, string requestTarget, string requestVersion, string requestBody)
        {
            method.Set(requestMethod);
            this.target.Set(requestTarget);
            version.Set(requestVersion);
            body.Set(requestBody);
        }

        public string GetMethod()
        {
            return method.ToString();
        }

        public void SetMethod(string value)
        {
            method.Set(value);
        }

        public string GetTarget()
        {
            return this.target.ToString();
        }

        public void SetTarget(string value)
        {
            this.target.Set(value);
        }

        public string GetVersion()
        {
            return version.ToString();
        }

        public void SetVersion(string value)
        {
            version.Set(value);
        }

        public string GetBody()
        {
            return body.ToString();
        }

        public void SetBody(string value)
        {
            body.Set(value);
        }

        public object Clone()
        {
            // This is a shallow copy: the clone refers to the same four TextBuffer objects, so a
            // Set on either copy is seen by the other.
            return base.MemberwiseClone();
        }
    }
}
