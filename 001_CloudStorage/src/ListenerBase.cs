/*
 * Starts a TCP server socket and accepts clients on it. ListenAsync resolves the local address,
 * then creates and configures the socket. It binds the socket, walking a port list when one is
 * set, then starts AcceptLoopAsync on the thread pool and waits until the loop sets Listening. The
 * loop accepts one socket at a time through the shared AcceptArgs/Acceptor pair and drops a client
 * when no slot is free or validation fails. StopAsync clears Listening, closes the socket and
 * signals ListenSignal; when asked to wait, it polls until the loop has cleared serverSocket and
 * ListenerThread.
 */
using CloudStorage;
using System;
using System.Threading;
using System.Net.Sockets;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace CloudStorage
{
    abstract class ListenerBase : ChatSession
    {
        /// <summary>
        /// Checked for every accepted socket before validation; returning false makes the loop
        /// close that socket and report "Out of connection slots."
        /// </summary>
        protected internal abstract bool HasConnectionSlot();
        /// <summary>
        /// Returning false makes the loop shut down and close the socket; on true the socket is
        /// left open and is not touched again by the loop.
        /// </summary>
        protected internal abstract Task<bool> ValidateClientAsync(Socket cs);
        /// <summary>
        /// StopAsync treats a non-null value as a running listener and, when waiting, polls until
        /// it is null; here only the accept loop sets it to null.
        /// </summary>
        public Thread ListenerThread = null;

        /// <summary>
        /// Set to null by the accept loop when it exits, which is one of the two conditions a
        /// waiting StopAsync polls for.
        /// </summary>
        private Socket serverSocket = null;

        protected internal bool BindExclusively = true;
        /// <summary>
        /// Zero means a backlog of 50 is passed to Listen.
        /// </summary>
        protected internal int Backlog = 0;
        protected internal bool Listening = false;
        protected internal bool UseDefaultAddress = false;
        protected internal bool UseAutoAddress = false;

        /// <summary>
        /// Comma-separated ports and ranges read by NextPort; when empty, the bind uses LocalPort
        /// once and any failure is final.
        /// </summary>
        private string portRange = "";
        /// <summary>
        /// Last port picked from portRange, or -1 before any pick; a later ListenAsync continues
        /// from the port bound last time.
        /// </summary>
        private int currentPort = -1;
        private bool useBackgroundThread = false;

        /// <summary>
        /// One args object is reused for every accept, so only one accept can be pending at a time.
        /// </summary>
        protected SocketAsyncEventArgs AcceptArgs = new SocketAsyncEventArgs();
        protected AsyncSendOperation Acceptor = null;

        internal ListenerBase(object aa, object ab)
            : base(aa, ab)
        {
            Acceptor = new AsyncSendOperation(AcceptArgs);
        }

        protected internal override async Task<string> GetOptionAsync(CommandRequest aa)
        {
            string ab = "";
            if (aa.IsOption("BindExclusively"))
            {
                if (aa.IsQuery())
                {
                    ab = GetBindExclusively().ToString();
                }
                else
                {
                    SetBindExclusively(aa.GetBool());
                }
            }
            else if (aa.IsOption("ShareLocalPort"))
            {
                if (aa.IsQuery())
                {
                    // ShareLocalPort is the inverse view of BindExclusively: both read and write
                    // the same flag.
                    ab = GetBindExclusively() ? "false" : "true";
                }
                else
                {
                    SetBindExclusively(!aa.GetBool());
                }
            }
            else if (aa.IsOption("ServerSocketHandle") && aa.IsQuery())
            {
                // Returns the raw OS handle as a number, or an empty string when no socket exists.
                ab = serverSocket != null && serverSocket.Handle != IntPtr.Zero ? serverSocket.Handle.ToString() : "";
            }
            else if (aa.IsOption("UseBackgroundThread"))
            {
                if (aa.IsQuery())
                {
                    ab = useBackgroundThread.ToString();
                }
                else
                {
                    useBackgroundThread = aa.GetBool();
                }
            }
            else
            {
                // Options not handled here are passed to the base session.
                ab = await base.GetOptionAsync(aa);
            }
            return ab;
        }

        public override void SetLocalPort(int aa)
        {
            // Port and host are locked while listening because the bound socket, not the stored
            // value, is then the source of truth.
            if (Listening)
            {
                throw new ApiException(106, "Cannot change LocalPort when Listening is true.");
            }
            base.SetLocalPort(aa);
        }
        public override void SetLocalHost(string aa)
        {
            if (Listening)
            {
                throw new ApiException(107, "Cannot change LocalHost when Listening is true.");
            }
            // Stored directly rather than through the base setter, so the base's own handling of
            // LocalHost does not run.
            this.LocalHostValue = aa;
            DebugLog.Log(StringUtil2.Normalize(aa));
        }
        public override int GetLocalPort()
        {
            // While listening, the port is read from the bound socket, so it reflects the port
            // actually chosen from a range.
            return Listening ? CollectionUtil.GetPort(serverSocket) : base.GetLocalPort();
        }
        public override string GetLocalHost()
        {
            // Precedence: the bound address while listening, then an explicit host, then the
            // default host if enabled, else an empty string, which means the wildcard address.
            if (Listening) return CollectionUtil.GetAddress(serverSocket);
            if (LocalHostValue != null && LocalHostValue.Length > 0) return LocalHostValue;
            if (UseDefaultAddress) return GetDefaultHost();
            return "";
        }
        protected internal virtual string GetDefaultHost()
        {
            return CollectionUtil.GetHostName();
        }
        public void SetBindExclusively(bool aa)
        {
            BindExclusively = aa;
        }
        public bool GetBindExclusively()
        {
            return BindExclusively;
        }
        public bool IsListening()
        {
            return Listening;
        }
        /// <summary>
        /// ListenAsync(false) only stops a running listener and waits for it; ListenAsync(true)
        /// also restarts one that is already running.
        /// </summary>
        public async virtual Task ListenAsync(bool aa)
        {
            if (!aa)
            {
                if (this.Listening)
                {
                    await RestartAsync();
                }
                return;
            }
            if (this.Listening)
            {
                await RestartAsync();
            }
            InitializeSettings();
            // With SSL start mode 0 or 1, a certificate must be present before anything is bound;
            // otherwise no socket is created.
            if (GetSslStartMode() == 1 || GetSslStartMode() == 0)
            {
                if (GetSslCertificate() == null)
                {
                    throw new ApiException(282, "A valid certificate is required before the server can be activated.");
                }
                ApplySslSettings(this.GetCharset(), GetSslOptions());
            }
            IPAddress V = null;
            string I2 = GetLocalHost();
            int K2 = GetLocalPort();
            Exception EJ = null;
            try
            {
                // Starts from the wildcard address of the chosen family. A literal IP overrides
                // it; a host name is resolved by DNS, taking the first address of the wanted
                // family, or else the first address returned.
                V = UseIPv6() ? IPAddress.IPv6Any : IPAddress.Any;
                if (I2.Length > 0)
                {
                    bool If = !IPAddress.TryParse(I2.Trim(), out V);
                    IPHostEntry GG = If ? Dns.GetHostEntry(I2) : null;
                    if (GG != null && GG.AddressList.Length > 0)
                    {
                        V = GG.AddressList[0];
                        for (int mJ = 0; mJ < GG.AddressList.Length; mJ++)
                        {
                            if (GG.AddressList[mJ].AddressFamily == (UseIPv6() ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
                            {
                                V = GG.AddressList[mJ];
                                break;
                            }
                        }
                    }
                    GG = null;
                }
                serverSocket = new Socket(V.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            }
            catch (Exception ex)
            {
                serverSocket = null;
                EJ = ex;
            }
            try
            {
                // The fallback address is tried only when the first attempt produced no socket, no
                // host was given and UseAutoAddress is set.
                if (serverSocket == null && (I2 == null || I2.Length == 0) && UseAutoAddress)
                {
                    V = AddressHelper.GetFallbackAddress();
                    serverSocket = new Socket(V.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                }
            }
            catch (Exception ex)
            {
                serverSocket = null;
                EJ = ex;
            }
            if (serverSocket == null)
            {
                string Ft = "Could not create server socket";
                if (EJ != null)
                {
                    Ft += ": " + ApiException.ErrorMessage(EJ);
                }
                else
                {
                    Ft += ".";
                }
                // The OS error code is kept only for a SocketException; other failures are
                // reported with code 0.
                throw new ApiException(EJ is SocketException ? ApiException.ErrorCode(EJ) : 0, Ft);
            }
            try
            {
                try
                {
                    // Clearing IPv6Only lets an IPv6 socket also accept IPv4 clients; this is done
                    // only when the IP version setting is 2, and any failure is ignored.
                    if (V.AddressFamily == AddressFamily.InterNetworkV6 && GetIPVersion() == 2)
                    {
                        serverSocket.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, false);
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    // ExclusiveAddressUse is set only when not on the Mono runtime.
                    if (Type.GetType("Mono.Runtime", false) == null)
                    {
                        serverSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ExclusiveAddressUse, BindExclusively ? 1 : 0);
                    }
                }
                catch (TypeLoadException)
                {
                }
                // IG is true when ReuseAddress is off. When it disagrees with BindExclusively,
                // ReuseAddress is set to the opposite of that flag: exclusive gives 0 and shared
                // gives 1.
                bool IG = !(((int)serverSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress)) == 1);
                if (IG != BindExclusively)
                {
                    serverSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, BindExclusively ? 0 : 1);
                }
            }
            catch (Exception ex)
            {
                serverSocket = null;
                string Ft = "Could not configure server socket: " + ApiException.ErrorMessage(ex);
                throw new ApiException(ex is SocketException ? ApiException.ErrorCode(ex) : 0, Ft);
            }
            if (portRange != null && portRange.Length > 0)
            {
                // With currentPort at -1, NextPort returns the first listed port. Example: range
                // "8000-8002" with a previous port of 8000 picks 8001.
                currentPort = NextPort(portRange, currentPort);
                K2 = currentPort;
            }
            // Remembers the first port tried, so the retry loop can stop once the range wraps back
            // to it.
            int startPort = currentPort;
            while (true)
            {
                try
                {
                    serverSocket.Bind(new IPEndPoint(V, K2));
                    // A successful bind and listen records the port, which GetLocalPort and the
                    // next range pick rely on.
                    serverSocket.Listen(Backlog == 0 ? 50 : Backlog);
                    currentPort = K2;
                    break;
                }
                catch (Exception ex)
                {
                    int MB = ApiException.ErrorCode(ex);
                    string Ft = "Could not bind server socket: " + ApiException.ErrorMessage(ex);
                    // With no range, any bind failure is final. NextPort returns -1 only when no
                    // entry in the range parses.
                    if (portRange == null || portRange.Length == 0 || ((currentPort = NextPort(portRange, currentPort)) == -1))
                    {
                        serverSocket = null;
                        throw new ApiException(MB, Ft);
                    }
                    if (currentPort == startPort)
                    {
                        serverSocket = null;
                        throw new ApiException(MB, Ft);
                    }
                    K2 = currentPort;
                    // Each skipped port is reported through FireError before the next port is
                    // tried.
                    FireError(MB, Ft);
                    Ft = null;
                }
            }
            try
            {
                // The loop sets Listening to true as its first step, so polling here makes
                // ListenAsync return only once accepting has begun.
                Task runner = Task.Run(new Func<Task>(RunAcceptLoopAsync));
                while (!Listening)
                {
                    await DelayAsync(1);
                }
                runner = null;
            }
            catch (ApiException VU)
            {
                // On an ApiException the listener is stopped, waiting for it to finish, before the
                // error is rethrown.
                await RestartAsync();
                throw VU;
            }
        }
        /// <summary>
        /// Returns the port after ab in a list such as "8000-8002,9000". A bare "7000-" is read as
        /// 7000-65535. Example: ab=8001 gives 8002, ab=8002 gives 9000, and ab=9000 wraps to the
        /// first start, 8000. Entries that fail to parse are skipped.
        /// </summary>
        private static int NextPort(string aa, int ab)
        {
            string[] ad = StringUtil2.Split(aa, ",", true);
            int af = -1;
            for (int ah = 0; ah < ad.Length; ah++)
            {
                if (ad[ah].Length == 0)
                {
                    continue;
                }
                if (ad[ah].Trim().EndsWith("-", System.StringComparison.Ordinal))
                {
                    ad[ah] += "65535";
                }
                string[] aj = StringUtil2.Split(ad[ah], "-", true);
                int al = 0;
                int an = 0;
                try
                {
                    if (aj.Length != 0)
                    {
                        al = int.Parse(aj[0]);
                        if (af < 0) af = al;
                        // A range start above ab is the next candidate. Because entries are
                        // scanned in order, this assumes the list is ascending.
                        if (al > ab)
                        {
                            return al;
                        }
                    }
                    if (aj.Length > 1)
                    {
                        an = int.Parse(aj[1]);
                        // Inside a range, the next port is simply ab + 1.
                        if (ab < an)
                        {
                            return ab + 1;
                        }
                    }
                }
                catch (System.Exception)
                {
                }
            }
            // When no port lies beyond ab, the result wraps to the first parsed start, or -1 if
            // none parsed.
            return af;
        }

        protected internal async Task RestartAsync()
        {
            await StopAsync(true);
        }
        /// <summary>
        /// With aa true, the call waits until the accept loop has cleared both ListenerThread and
        /// serverSocket. Closing the socket makes the pending accept fail, and the loop then sees
        /// Listening false.
        /// </summary>
        protected internal virtual async Task StopAsync(bool aa)
        {
            if (Listening || ListenerThread != null)
            {
                Listening = false;
                if (serverSocket != null)
                {
                    try
                    {
                        serverSocket.Close();
                    }
                    catch (System.IO.IOException)
                    {
                    }
                }
                CollectionUtil.Signal(ListenSignal);
                if (aa)
                {
                    while (ListenerThread != null)
                    {
                        await DelayAsync();
                    }
                    while (serverSocket != null)
                    {
                        await DelayAsync();
                    }
                }
            }
        }
        protected internal virtual async Task AcceptLoopAsync()
        {
            // Setting Listening here is what releases the wait in ListenAsync.
            Listening = true;
            while (Listening)
            {
                try
                {
                    // AcceptSocket must be cleared because AcceptArgs is reused. A non-null
                    // AcceptSocket would be taken as the socket to accept into.
                    AcceptArgs.AcceptSocket = null;
                    await AsyncOperationFactory.AcceptAsync(serverSocket, Acceptor);
                    Socket cs = AcceptArgs.AcceptSocket;
                    if (!HasConnectionSlot())
                    {
                        FireError(0, "Out of connection slots.");
                        try
                        {
                            cs.Shutdown(SocketShutdown.Both);
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            cs.Close();
                        }
                        catch (Exception)
                        {
                        }
                        continue;
                    }
                    try
                    {
                        // Client sockets that pass validation are handed over to the derived
                        // class.
                        bool EN = await ValidateClientAsync(cs);
                        if (!EN)
                        {
                            try
                            {
                                cs.Shutdown(SocketShutdown.Both);
                            }
                            catch (Exception)
                            {
                            }
                            try
                            {
                                cs.Close();
                            }
                            catch (Exception)
                            {
                            }
                        }
                        // Checked after each validation so that a stop requested during validation
                        // ends the loop at once, with the same cleanup and signal as a normal
                        // exit.
                        if (!Listening)
                        {
                            serverSocket = null;
                            ListenerThread = null;
                            CollectionUtil.Signal(ListenSignal);
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure during validation closes the client and reports the error
                        // through both FireError and ReportException; the listener keeps running.
                        Exception eJ = ex;
                        try
                        {
                            cs.Shutdown(SocketShutdown.Both);
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            cs.Close();
                        }
                        catch (Exception)
                        {
                        }
                        string msg = "Listening error: " + ApiException.ErrorMessage(eJ);
                        FireError(0, msg);
                        ReportException(eJ);
                        msg = null;
                    }
                    cs = null;
                }
                catch (SocketException)
                {
                }
                catch (System.IO.IOException)
                {
                }
                catch (Exception ex)
                {
                    // Socket and IO errors above are swallowed silently, which covers accepts
                    // interrupted by closing the socket; any other error is reported with code 0
                    // and the loop continues.
                    FireError(0, ApiException.ErrorMessage(ex));
                }
            }
            // Clearing serverSocket and ListenerThread and signalling ListenSignal is what a
            // waiting StopAsync polls for.
            serverSocket = null;
            CollectionUtil.Signal(ListenSignal);
            ListenerThread = null;
        }
        /// <summary>
        /// Wraps the virtual loop so that Task.Run can start it, including any override in a
        /// derived class.
        /// </summary>
        private async Task RunAcceptLoopAsync()
        {
            await AcceptLoopAsync();
        }
    }
}
