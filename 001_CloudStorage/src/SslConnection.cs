/*
 * Runs a TLS client or server session over a byte transport through the Windows security-context
 * and certificate-chain APIs. StartHandshake acquires or reuses credentials and, for a client,
 * sends the first handshake token. After that, each chunk given to AppendReceived is appended to
 * recv_buf, and ProcessReceived loops over ProcessHandshake until the handshake ends and then over
 * DecryptReceived, offering readable bytes to the transport sink. SendData encrypts outgoing
 * writes one record at a time once the handshake is done, and throws while a handshake runs. The
 * receive side shares recv_buf, total_received and uExtraOfs, while the handshaking, decrypting,
 * encrypting and shutting_down flags decide which path data takes; certificate results and
 * negotiated parameters go to the event sink and to the table returned by GetSslInfo.
 */
using System;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Collections;
using nsoftware.Sys.Internal.Public;

namespace CloudStorage {
    internal sealed partial class SslConnection : ITimeoutSettings, ISslConnection {
        /// <summary>
        /// These two flags are static and are set by the static constructor, so every instance in
        /// the process reads the same values.
        /// </summary>
        public static bool use_win7 = false;
        public static bool is_win8_or_later = false;

        static SslConnection() {
            use_win7 = false;
            is_win8_or_later = false;
            Version os_ver = Environment.OSVersion.Version;
            // use_win7 is true only when the reported version is 5.1. DecryptReceived then detects
            // the peer's end of session from the record itself.
            use_win7 = (os_ver.Major == 5 && os_ver.Minor == 1);
            // If the version query fails, the catch below leaves is_win8_or_later false, and
            // InitiateHandshake then drops the ALPN list.
            try {
                //determining whether the system is windows 8.1 or later
                int ver = RtlLib.GetWin32NTVersion();
                // The packed value holds the major version in the upper 16 bits and the part
                // compared as _build in the lower 16. For 0x00060003 the major is 6 and _build is
                // 3, so the flag is true. 0x00060002 gives false, and 0x000A0000 gives major 10
                // and true.
                int _build = ver & 0xFFFF;
                int major_ver = ver >> 16;
                is_win8_or_later = (major_ver > 6 || (major_ver == 6 && _build >= 3));
            } catch (Exception) {
            }
        }

        /// <summary>
        /// REQ_FLAGS is the request-attribute mask passed to every context call in this class.
        /// ProcessHandshake ORs ASC_REQ_MUTUAL_AUTH into it for servers that verify clients.
        /// </summary>
        const uint REQ_FLAGS = 0xC11C;
        const uint ASC_REQ_MUTUAL_AUTH = 0x2;
        const uint ISC_RET_EXTENDED_ERROR = 0x4000;
        const uint SECBUFFER_DATA = 1;
        const uint SECBUFFER_APPLICATION_PROTOCOLS = 18;
        const int SEC_E_OK = 0;
        const int SEC_I_CONTINUE_NEEDED = 0x90312;
        const int SEC_I_CONTEXT_EXPIRED = 0x90317;
        const int SEC_I_INCOMPLETE_CREDENTIALS = 0x90320;
        const int SEC_I_RENEGOTIATE = 0x90321;
        const int SEC_E_INCOMPLETE_MESSAGE = unchecked((int) 0x80090318);
        const int CERT_E_CN_NO_MATCH = unchecked((int) 0x800B010F);
        /// <summary>
        /// This is a bit of schannel_checkmode passed to the chain policy check. When it is set,
        /// the CN mismatch recheck and the name test in the CA-file path are skipped. It is bit 31,
        /// so it is a long and the OR result is cast back to int.
        /// </summary>
        const long NO_SERVERNAME_FLAG = 0x80000000L;
        const int SSL3_AD_NO_RENEGOTIATION = 100;
        /// <summary>
        /// A record length of 16384 or more makes the hello parsers fire a warning, but the record
        /// is not rejected.
        /// </summary>
        const int MAXTLSRECSIZE = 16384;
        /// <summary>
        /// These are the two-byte version values that DescribeTlsVersion turns into text.
        /// </summary>
        const int TLS1_2_VERSION = 0x0303;
        const int TLS1_1_VERSION = 0x0302;
        const int TLS1_0_VERSION = 0x0301;
        const int SSL3_0_VERSION = 0x0300;
        /// <summary>
        /// Each mask covers two adjacent bits, the same pairs that GetConnectionInfo treats as one
        /// protocol; 0xC00 covers both 0x800 and 0x400. DescribeProtocols tests the protocols field
        /// against these masks.
        /// </summary>
        const long SP_PROT_TLS1_3 = 0x3000;
        const long SP_PROT_TLS1_2 = 0xC00;
        const long SP_PROT_TLS1_1 = 0x300;
        const long SP_PROT_TLS1_0 = 0xC0;
        const long SP_PROT_SSL3 = 0x30;
        const long SP_PROT_SSL2 = 0xC;
        const long SP_PROT_UNI = 0xC0000000L;
        const long SP_PROT_PCT1 = 0x3;

        /// <summary>
        /// decrypting means the handshake is done and received data goes through DecryptReceived.
        /// encrypting means outgoing data and the close notify go through the security context.
        /// Both are set together when the handshake finishes, and are cleared separately on
        /// shutdown.
        /// </summary>
        bool decrypting = false, encrypting = false;
        /// <summary>
        /// DecryptReceived sets this when the peer ends the session. Once the buffer is empty,
        /// ReadDecrypted or ProcessReceived calls st(true) on the sink.
        /// </summary>
        bool shutting_down = false;
        /// <summary>
        /// This is true from StartHandshake until ProcessHandshake finishes. While it is set,
        /// SendData throws and HasBufferedData reports nothing.
        /// </summary>
        bool handshaking = false;
        /// <summary>
        /// The role flag decides who sends the first token, which chain policy is used and how
        /// renegotiation restarts.
        /// </summary>
        bool client_mode1 = true;
        /// <summary>
        /// DecryptReceived sets this on SEC_I_RENEGOTIATE, and ProcessReceived consumes it to
        /// return to handshake mode.
        /// </summary>
        bool renegotiate_requested = false;
        bool resume_session = false;
        bool verify_cert = true;
        /// <summary>
        /// scheckrev1, store_type, target_host and host_for_SSL are only passed through to
        /// credential acquisition and to cred.R and cred.j.
        /// </summary>
        bool scheckrev1 = false;
        bool return_full_chain = false;
        bool renegotiate_allowed = true;
        CertificateOptions cert_options = new CertificateOptions();
        /// <summary>
        /// protocols holds the SP_PROT bits given to credential acquisition. schannel_checkmode
        /// holds the chain-policy options, including NO_SERVERNAME_FLAG while a name recheck runs.
        /// </summary>
        int store_type = 0, protocols = 0, schannel_checkmode = 0;
        /// <summary>
        /// uExtraOfs counts the decrypted bytes at the start of recv_buf. total_received counts all
        /// buffered bytes, decrypted and still encrypted. While decrypting, uExtraOfs &lt;=
        /// total_received.
        /// </summary>
        int uExtraOfs = 0, total_received = 0;
        /// <summary>
        /// QueryStreamSizes fills these after a successful handshake and uses them to size
        /// send_buf; they stay zero until then.
        /// </summary>
        int headers = 0, max_message = 0, trailers = 0;
        int chain_mode = 0;
        /// <summary>
        /// local_host_name is the name passed to the handshake call and checked against the peer
        /// certificate. target_host and host_for_SSL only feed credential acquisition.
        /// </summary>
        string target_host = "", local_host_name = "", host_for_SSL = "";
        /// <summary>
        /// alpn is a comma-separated list to offer. alpn_selected is cleared by StartHandshake and
        /// filled by ParseServerHello.
        /// </summary>
        string alpn = "", alpn_selected = "";
        /// <summary>
        /// ht is returned by GetSslInfo. GetConnectionInfo and DescribeSelectedCipher write into
        /// it, and entries from an earlier handshake remain until they are overwritten.
        /// </summary>
        Hashtable ht = new Hashtable(6);
        string ca_file = "";
        /// <summary>
        /// StartHandshake allocates recv_buf at 65536 bytes and AppendReceived grows it. send_buf
        /// stays null until QueryStreamSizes runs.
        /// </summary>
        byte[] recv_buf = null;
        byte[] send_buf = null;
        /// <summary>
        /// outlock serializes SendData. inlock serializes AppendReceived and all the receive
        /// processing it drives. The locks are separate, so a send and a receive can run at the
        /// same time.
        /// </summary>
        object outlock = new object();
        object inlock = new object();
        /// <summary>
        /// This class owns both handles. StartHandshake disposes cred when it replaces it, and
        /// DeleteContext releases hSA, also from the finalizer.
        /// </summary>
        CredentialHandle cred = null;
        SecHandle hSA = null;
        /// <summary>
        /// master_cert is the optional local certificate. Its native handle goes to credential
        /// acquisition, and a null value makes ProcessHandshake report that no certificate was
        /// given when the peer asks for one.
        /// </summary>
        Certificate2 master_cert = null;
        TransportSink my_storage = null;
        IBlobEvents event_target = null;

        /// <summary>
        /// The arguments are stored in fields as they stand: check_server_cert into scheckrev1,
        /// prot into store_type, smtpserver into host_for_SSL, options into schannel_checkmode,
        /// alpn_type into chain_mode and set_alpn into return_full_chain. The setters below can
        /// overwrite several of these before StartHandshake.
        /// </summary>
        public SslConnection(bool client_mode, bool check_server_cert, int prot, string smtpserver,
            int options, bool resumesession, int alpn_type,
            bool set_alpn) : base(new object()) {
            client_mode1 = client_mode;
            scheckrev1 = check_server_cert;
            store_type = prot;
            host_for_SSL = smtpserver;
            schannel_checkmode = options;
            resume_session = resumesession;
            chain_mode = alpn_type;
            return_full_chain = set_alpn;
        }

        /// <summary>
        /// The finalizer releases the security context and swallows any exception, because an
        /// exception escaping a finalizer ends the process.
        /// </summary>
        ~SslConnection() {
            try {
                DeleteContext();
            } catch {
            }
        }

        public void SetTargetHost(string c) {
            target_host = c;
        }

        public void SetServerName(string b) {
            local_host_name = b;
        }

        public void SetVerifyCertificate(bool a) {
            verify_cert = a;
        }

        public void SetClientCertificate(Certificate2 c) {
            master_cert = c;
        }

        /// <summary>
        /// These let a caller hand cred to another connection, so StartHandshake can reuse it when
        /// resume_session is set. SetCredentials needs a CredentialHandle or null; any other object
        /// makes the cast throw InvalidCastException.
        /// </summary>
        public object GetCredentials() {
            return cred;
        }

        public void SetCredentials(object a) {
            cred = (CredentialHandle)a;
        }

        public void SetProtocolFlags(int a) {
            protocols = a;
        }

        public void SetCallback(ISslCallback a) {
        }

        /// <summary>
        /// An argument that is not an IBlobEvents is ignored, and the previous event target stays
        /// in place.
        /// </summary>
        public void SetEventSink(object a) {
            if (a is IBlobEvents) {
                event_target = (IBlobEvents)a;
            }
        }

        public void SetResumeSession(bool a) {
            resume_session = a;
        }

        public void SetReturnFullChain(bool a) {
            return_full_chain = a;
        }

        public void SetAllowRenegotiation(bool a) {
            renegotiate_allowed = a;
        }

        /// <summary>
        /// This returns the live context handle, which is null before the first handshake call and
        /// after DeleteContext.
        /// </summary>
        public object GetContextHandle() {
            return hSA;
        }

        public void SetAlpnProtocols(string psz) {
            alpn = psz;
        }

        public string GetServerAlpnProtocols() {
            return alpn_selected;
        }

        public void SetCertificateOptions(CertificateOptions s1) {
            cert_options = s1;
        }

        public void SetCaFile(string psz) {
            ca_file = psz;
        }

        public Hashtable GetSslInfo() {
            return ht;
        }

        /// <summary>
        /// Starts or restarts a session on the given sink. It resets the session flags, picks
        /// credentials, and for a client sends the first token; a server waits for the peer's data
        /// through AppendReceived. event_target must already be set, because status events are
        /// fired on it with no null check. Every failure leaves as a ServiceException.
        /// </summary>
        public void StartHandshake(TransportSink obj) {
            my_storage = obj;
            // A new 65536-byte receive buffer is allocated on every call. AppendReceived grows it
            // when a chunk does not fit.
            recv_buf = new byte[65536];
            shutting_down = false;
            decrypting = encrypting = false;
            alpn_selected = "";
            handshaking = true;
            try {
                IntPtr p;
                // IntPtr.Zero is passed when no local certificate is set.
                p = master_cert == null ? IntPtr.Zero : master_cert.GetNativeHandle();
                // With resume_session set, the existing credentials are kept only when cred.j
                // returns true for the current settings. Otherwise they are disposed, and the next
                // branch acquires new ones.
                if (resume_session && cred != null) {
                    if (!cred.j(protocols, client_mode1, verify_cert, scheckrev1, store_type,
                    target_host, host_for_SSL, p)) {
                        cred.Dispose();
                        cred = null;
                    }
                }
                // A new acquisition first disposes any old handle, then wraps the new one and
                // passes it the settings through cred.R. Only NSSystemException is mapped to code
                // 273; other exceptions reach the outer catch.
                if (!resume_session || cred == null) {
                    try {
                        SecHandle dh1 = null;
                        if (cred != null) {
                            cred.Dispose();
                            cred = null;
                        }
                        dh1 = CertLib.AcquireCredentials(protocols,
                        client_mode1, verify_cert, scheckrev1, store_type,
                        target_host, host_for_SSL, p, null);
                        cred = new CredentialHandle(dh1);
                        cred.R(protocols, client_mode1, verify_cert, scheckrev1, store_type,
                            target_host, host_for_SSL, p);
                        event_target.FireSSLStatus(DescribeProtocols(protocols));
                    } catch (NSSystemException e1) {
                        throw new ServiceException(e1, 273, e1.Message);
                    }
                } else {
                    event_target.FireSSLStatus("Resuming previous SSL session.");
                }
                if (client_mode1)  //Initiate SSL handshake
                {
                    event_target.FireSSLStatus("Starting secure channel handshake.");
                    InitiateHandshake();
                }
                // ProcessHandshake passes uExtraOfs as the start of handshake input, and resets
                // total_received to it before SaveExtra. Bytes counted before this point therefore
                // lie below the handshake region.
                uExtraOfs = total_received;
            } catch (Exception ex) {
                // The outer catch wraps everything, so a ServiceException thrown by the inner
                // block is wrapped a second time.
                throw new ServiceException(ex);
            }
        }

        /// <summary>
        /// While decrypting, only decrypted bytes count as readable. Before the first handshake, or
        /// after a shutdown, all buffered bytes count. During a handshake nothing counts.
        /// </summary>
        public bool HasBufferedData()
        {
            if (decrypting) {
                return uExtraOfs > 0;
            } else if (!handshaking) {
                return total_received > 0;
            } else {
                return false;
            }
        }

        /// <summary>
        /// Moves up to l buffered bytes into sz at _StartI and slides the rest of recv_buf down.
        /// The count is capped by the room in sz, then by uExtraOfs while decrypting or by
        /// total_received otherwise. For example, with total_received 100, uExtraOfs 40 and a
        /// 64-byte request, 40 bytes are copied, 60 remain and uExtraOfs becomes 0. _StartI must
        /// not exceed sz.Length, or l turns negative and Array.Copy throws.
        /// </summary>
        public int ReadDecrypted(byte[] sz, int _StartI, int l) {
            l = Math.Min(sz.Length - _StartI, l);
            if (decrypting) {
                l = Math.Min(uExtraOfs, l);
            } else {
                l = Math.Min(total_received, l);
            }
            Array.Copy(recv_buf, 0, sz, _StartI, l);
            // Array.Copy handles the overlapping ranges within one array, so the unread tail moves
            // down to index 0 intact.
            Array.Copy(recv_buf, l, recv_buf, 0, total_received - l);
            total_received -= l;
            if (decrypting) {
                uExtraOfs -= l;
            }
            // Once a session that is shutting down has handed out its last byte, the closing token
            // is sent and the sink is notified through st(true).
            if (shutting_down && total_received == 0) {
                SendCloseNotify();
                my_storage.st(true);
            }
            return l;
        }

        /// <summary>
        /// Appends one transport chunk under inlock and processes it at once. A zero length is
        /// passed on to ProcessReceived as the end of the stream.
        /// </summary>
        public void AppendReceived(byte[] sz, int _StartI, int l) {
            lock (inlock) {
                // The buffer grows only when the chunk does not fit in the free tail. With a
                // 65536-byte buffer holding 65000 bytes, a 1000-byte chunk needs more than the 536
                // free bytes, so a 66001-byte buffer replaces it and all old bytes are copied
                // over.
                if (l > (recv_buf.Length - total_received)) {
                    byte[] dest = new byte[total_received + l + 1];
                    Array.Copy(recv_buf, 0, dest, 0, recv_buf.Length);
                    recv_buf = dest;
                }
                Array.Copy(sz, _StartI, recv_buf, total_received, l);
                // The chunk is written just past total_received but is not counted yet.
                // ProcessReceived adds l to total_received before it does anything else.
                ProcessReceived(l);
            }
        }

        /// <summary>
        /// Drives the receive side for one appended chunk. A zero count ends a pending handshake.
        /// Otherwise the count is added, and handshake steps or decryption run until one of them
        /// reports that no complete record is left. After that it handles a pending renegotiation,
        /// offers readable bytes to the sink, and finishes a shutdown once the buffer is empty.
        /// </summary>
        private void ProcessReceived(int receivedbytes) {
            int _Retcode;
            if (receivedbytes == 0) {
                if (handshaking) {
                    string s = "Remote end disconnected during SSL handshake.";
                    event_target.FireSSLStatus(s);
                    handshaking = false;
                }
            } else {
                total_received = total_received + receivedbytes;
                if (handshaking) {
                    event_target.FireSSLStatus("Receiving " +
                        Convert.ToString(receivedbytes) + " bytes of handshake data.");
                }
                bool _boolRWTemp;
                // The loop runs only during a handshake or after one has finished. Before the
                // first handshake or after a shutdown, the bytes go straight to the sink below.
                _boolRWTemp = decrypting || handshaking;
                // Keeps processing while records can still be completed from the buffer. A
                // handshake step that finishes can turn handshaking off and decrypting on, so
                // leftover application data is then decrypted in the same pass.
                while (_boolRWTemp) {
                    // A server returns to handshake mode inside the loop, so bytes that are still
                    // buffered go to ProcessHandshake in this same pass.
                    if (renegotiate_requested && !client_mode1) {
                        handshaking = true;
                        renegotiate_requested = false;
                    }
                    if (handshaking) {
                        _boolRWTemp = ProcessHandshake();
                    } else if (decrypting) {
                        _boolRWTemp = DecryptReceived();
                    }
                }
            }
            // This handles a request that the loop did not consume. A client first sends a new
            // hello through InitiateHandshake. Either role then switches to handshake mode and
            // waits for more data.
            if (renegotiate_requested) {
                if (client_mode1) {
                    InitiateHandshake();
                }
                handshaking = true;
                renegotiate_requested = false;
            }
            // Outside a handshake, buffered bytes are offered to the transport. While decrypting
            // only decrypted bytes are offered; otherwise all bytes are offered. AL returns how
            // many it took, and that many are removed from the front of the buffer.
            if (!handshaking) {
                _Retcode = decrypting ? uExtraOfs : total_received;
                _Retcode = my_storage.AL(recv_buf, 0, _Retcode);
                if (decrypting) {
                    uExtraOfs = uExtraOfs - _Retcode;
                }
                total_received = total_received - _Retcode;
                Array.Copy(recv_buf, _Retcode, recv_buf, 0, total_received);
            }
            // After the sink has taken everything, a session that is shutting down reports its end
            // through st(true).
            if (shutting_down && total_received == 0) {
                my_storage.st(true);
            }
        }

        /// <summary>
        /// Sends bytes under outlock. While a handshake runs, it throws SocketException 10035, the
        /// Winsock would-block code, so the caller can retry later. When encrypting is off, the
        /// bytes go to Au unchanged, and params1 is passed through.
        /// </summary>
        public void SendData(byte[] sz, int _StartI, int l, int params1) {
            lock (outlock) {
                this.S();
                if (handshaking) {
                    throw new SocketException(10035);
                }
                //Encrypt the data if needed, otherwise just send
                if (encrypting) {
                    int _nextchunk, _encrlen;
                    // Data is split into chunks of max_message bytes. Each chunk is encrypted in
                    // place in send_buf between the header and trailer space that QueryStreamSizes
                    // reserved. For example, with max_message 16384, a 40000-byte write becomes
                    // three records: 16384, 16384 and 7232 bytes.
                    while (l > 0) {
                        _nextchunk = Math.Min(l, max_message);
                        Array.Copy(sz, _StartI, send_buf, headers, _nextchunk);
                        _encrlen = 0;
                        try {
                            _encrlen = SSLSockFilter.Encrypt(send_buf, headers,
                            trailers, _nextchunk, hSA);
                        } catch (NSSystemException e2) {
                            throw new ServiceException(e2, 283, e2.Message);
                        }
                        my_storage.Au(send_buf, 0, _encrlen, 1, _nextchunk);
                        // With params1 set to 2, a copy of each plaintext chunk is also passed to
                        // sX. With 3, sX gets null for each chunk. Any other value adds nothing.
                        if (params1 == 2) {
                            byte[] _tester = new byte[_nextchunk];
                            Array.Copy(sz, _StartI, _tester, 0, _nextchunk);
                            my_storage.sX(_tester);
                        } else if (params1 == 3) {
                            my_storage.sX(null);
                        }
                        l = l - _nextchunk;
                        _StartI = _StartI + _nextchunk;
                    }
                } else {
                    my_storage.Au(sz, _StartI, l, params1, l);
                }
            }
        }

        /// <summary>
        /// Creates the client's first handshake token and sends it. The ALPN list from
        /// BuildAlpnExtension is used only when is_win8_or_later is set; otherwise it is dropped
        /// with a warning. Nothing is sent unless the call returns SEC_I_CONTINUE_NEEDED with a
        /// non-empty output buffer, and other return codes are not reported here.
        /// </summary>
        private void InitiateHandshake() {
            SecBuffer outb = new SecBuffer();
            uint retattr = 0;
            ulong exptime = 0;
            uint req_flags = REQ_FLAGS;
            int _Retcode = 0;
            byte[] ALPNB = BuildAlpnExtension();
            if (ALPNB != null && !is_win8_or_later) {
                ALPNB = null;
                if (event_target != null) {
                    event_target.FireSSLStatus(
                        "WARNING: The ALPN extension is not supported on this system. " +
                        "The ALPN extension is only supported on " +
                        "Windows 8.1/Windows Server 2012 or later.");
                }
            }
            // The two calls differ only in whether the ALPN bytes are passed, with buffer type
            // SECBUFFER_APPLICATION_PROTOCOLS.
            if (ALPNB == null) {
                _Retcode = SSLSockFilter.InitalizeSecurityContext(cred.Nd(),
                local_host_name, req_flags, ref retattr, ref exptime, ref hSA,
                    null, 0, ref outb);
            } else {
                _Retcode = SSLSockFilter.InitalizeSecurityContext(cred.Nd(),
                    local_host_name, req_flags, ref retattr, ref exptime, ref hSA,
                    ALPNB, SECBUFFER_APPLICATION_PROTOCOLS,
                    ref outb);
            }
            // The token is described before it is sent, because DescribeCipherSuites reads the
            // offered suites from it. The output buffer belongs to the security package and is
            // freed in the finally block even when sending throws.
            if (_Retcode == SEC_I_CONTINUE_NEEDED &&
                outb.cbBuffer != 0 && SSLSockFilter.GetPVBuffer(outb) != IntPtr.Zero) {
                try {
                    if (event_target != null) {
                        event_target.FireSSLStatus(DescribeCipherSuites(SSLSockFilter.GetBuffer(outb)));
                        event_target.FireSSLStatus("Sending " +
                            Convert.ToString(outb.cbBuffer) +
                            " bytes of handshake data.");
                    }
                    SendBuffer(outb);
                    handshaking = true;
                } finally {
                    SSLSockFilter.FreeContextBuffer(outb);
                }
            }
        }

        /// <summary>
        /// Feeds the buffered handshake bytes to the security package and acts on the result.
        /// Intermediate results send any output token, and SEC_E_INCOMPLETE_MESSAGE waits for more
        /// bytes. A negative code fails and closes the connection. SEC_E_OK checks the peer
        /// certificate when required and switches to encrypted mode. The return value tells
        /// ProcessReceived whether to call again.
        /// </summary>
        private bool ProcessHandshake() {
            SecBuffer[] BuffInfoList = new SecBuffer[2];
            SecBuffer OBuff;
            OBuff = new SecBuffer();
            uint reqattr, retattr = 0;
            ulong exptime = 0;
            int _Retcode = 0;
            reqattr = REQ_FLAGS;
            bool server_side = !client_mode1;
            string calling = client_mode1 ? "server" : "client";
            // A server asks for a client certificate only when verify_cert is set.
            bool mutual_auth = server_side && verify_cert;
            if (mutual_auth) {
                reqattr = reqattr | ASC_REQ_MUTUAL_AUTH;
            }
            _Retcode = SSLSockFilter.GetSecurityContext(recv_buf, BuffInfoList, reqattr,
                cred.Nd(),
                server_side, total_received,
                uExtraOfs,
                ref OBuff,
                ref hSA,
                ref retattr,
                ref exptime);
            // Output is also handled for a failing code that carries ISC_RET_EXTENDED_ERROR. Any
            // token produced with that error is therefore sent to the peer before the failure
            // handling below.
            if (_Retcode == SEC_E_OK || _Retcode == SEC_I_CONTINUE_NEEDED ||
                _Retcode < 0 && (retattr & ISC_RET_EXTENDED_ERROR) != 0) {
                // The hello parsing here only feeds status events and alpn_selected. A server
                // looks for handshake type 1 in the received bytes, and reads version and suite
                // from its own output token. A client looks for type 2 and reads them from
                // recv_buf. GetHandshakeType returns -1 on unreadable data, which matches neither
                // type.
                if (server_side) {
                    if (1 == GetHandshakeType(recv_buf)) {
                        int record_len = 0;
                        bool parsed = false;
                        // A ClientHello is parsed only when the package produced an output token
                        // in this step.
                        if (OBuff.cbBuffer != 0) {
                            parsed = ParseClientHello(recv_buf, ref record_len);
                        }
                        if (parsed) {
                            event_target.FireSSLStatus(DescribeCipherSuites(recv_buf));
                            event_target.FireSSLStatus(DescribeTlsVersion(SSLSockFilter.GetBuffer(OBuff)));
                            event_target.FireSSLStatus(DescribeSelectedCipher(SSLSockFilter.GetBuffer(OBuff)));
                        }
                    }
                } else {
                    if (2 == GetHandshakeType(recv_buf)) {
                        int record_len = 0;
                        if (ParseServerHello(recv_buf, ref record_len)) {
                            event_target.FireSSLStatus(DescribeTlsVersion(recv_buf));
                            event_target.FireSSLStatus(DescribeSelectedCipher(recv_buf));
                            if (record_len >= MAXTLSRECSIZE) {
                                event_target.FireSSLStatus("Error in response record: The server returned a record larger than the maximum supported size (16K).");
                            }
                        }
                    }
                }
                // Any output token is sent and then freed, even when sending throws.
                if (OBuff.cbBuffer != 0 && SSLSockFilter.GetPVBuffer(OBuff) != IntPtr.Zero) {
                    try {
                        event_target.FireSSLStatus("Sending " +
                            Convert.ToString(OBuff.cbBuffer) + " bytes of handshake data.");
                        SendBuffer(OBuff);
                    } finally {
                        SSLSockFilter.FreeContextBuffer(OBuff);
                    }
                }
            }
            // The message is not complete yet. The buffer is left as it is, and the loop stops
            // until AppendReceived adds more bytes.
            if (_Retcode == SEC_E_INCOMPLETE_MESSAGE) {
                return false;
            }
            // A hard failure ends the handshake and closes the connection. The buffered handshake
            // bytes are dropped and the receive loop stops.
            if (_Retcode < 0) {
                string s = String.Format("Error during handshake: {0}",
                    NSSystem.FormatMessage(_Retcode));
                handshaking = false;
                CompleteHandshake(new ServiceException(276, s));
                CloseConnection();
                total_received = uExtraOfs;
                return false;
            }
            // Consumed handshake bytes are dropped by resetting total_received to uExtraOfs.
            // SaveExtra then adjusts total_received from BuffInfoList for bytes the package left
            // unprocessed.
            total_received = uExtraOfs;
            SSLSockFilter.SaveExtra(recv_buf, BuffInfoList, ref total_received);
            if (_Retcode == SEC_E_OK) {
                // A client always checks the server certificate. A server checks a client
                // certificate only when verify_cert is set.
                bool check_cert = server_side ? verify_cert : true;
                if (check_cert) {
                    IntPtr server_cert_ctx = IntPtr.Zero;
                    string status_text = null;
                    string subject = null;
                    string issuer = null;
                    string server_cert_str = null;
                    string chain_str = "";
                    try {
                        _Retcode = SSLSockFilter.QueryContextAttributes(
                            hSA, ref server_cert_ctx);
                        // If no peer certificate is found, the error is reported but not thrown.
                        // The nonzero code still reaches the authentication event, and the event
                        // handler decides whether to abort.
                        if (_Retcode != 0) {
                            string s_err = "Can't find " + calling +
                                " certificate. Error " +
                                _Retcode.ToString("X8");
                            event_target.FireSSLStatus(s_err);
                            ReportError(new ServiceException(280, s_err));
                        } else {
                            bool recheck_name = false;
                            // A client checks the chain with policy 2 against local_host_name. A
                            // server uses policy 1 and an empty name.
                            _Retcode = VerifyCertificateChain(server_cert_ctx,
                                    client_mode1 ? local_host_name : "",
                                    client_mode1 ? 2u : 1u,
                                    ref status_text,
                                    ref subject,
                                    ref issuer,
                                    ref server_cert_str,
                                    ref chain_str);
                            // This runs when the policy reports CERT_E_CN_NO_MATCH,
                            // NO_SERVERNAME_FLAG is clear and a host name is known. The name is
                            // then tested again with NameMatcher.M on the subject and
                            // NameMatcher.a on the decoded alternative names. If either returns
                            // true, the chain is verified a second time with NO_SERVERNAME_FLAG
                            // set for that call only, and the 0x7FFFFFFF mask clears the bit
                            // afterwards. Any exception leaves the first result in place.
                            if (_Retcode == CERT_E_CN_NO_MATCH &&
                                    (schannel_checkmode & NO_SERVERNAME_FLAG) == 0) {
                                recheck_name = !ByteArrayHelper.IsNullOrEmpty(local_host_name);
                            }
                            if (recheck_name) {
                                try {
                                    Certificate2 peer_cert = new Certificate2(
                                        ByteArrayHelper.EncodeText(server_cert_str));
                                    if (NameMatcher.M(peer_cert.GetSubjectName(), local_host_name)
                                        || NameMatcher.a(peer_cert.GetSubjectAltNamesDecoded(), local_host_name)) {
                                        schannel_checkmode = (int) (schannel_checkmode | NO_SERVERNAME_FLAG);
                                        _Retcode = VerifyCertificateChain(server_cert_ctx,
                                                client_mode1 ? local_host_name : "",
                                                client_mode1 ? 2u : 1u,
                                                ref status_text,
                                                ref subject,
                                                ref issuer,
                                                ref server_cert_str,
                                                ref chain_str);
                                        schannel_checkmode = schannel_checkmode & 0x7FFFFFFF;
                                    }
                                } catch (Exception) {
                                }
                            }
                            // This runs when the chain passed and cert_options.W or cert_options.l
                            // is positive. CertHelper.Verify then checks the leaf, the first PEM
                            // block of chain_str, with the flags from cert_options.v(). A zero
                            // result keeps the status OK. Otherwise the code becomes nonzero, the
                            // text in dummyS2[0] becomes the status, and an error is reported.
                            if (_Retcode == 0 &&
                                    (cert_options.W > 0 || cert_options.l > 0)) {
                                int check_flags = cert_options.v();
                                string[] pa1 = CertHelper.SplitPem(chain_str);
                                Certificate2 leaf_cert = new Certificate2(7, pa1[0], "", subject);
                                string[] dummyS1 = new string[1];
                                string[] dummyS2 = new string[1];
                                uint err_chain1 = CertHelper.Verify(leaf_cert, new ObjectList(),
                                        chain_str, "", 0, "", "", dummyS1,
                                        dummyS2, check_flags);
                                if (err_chain1 == 0) {
                                    event_target.FireSSLStatus("OCSP/CRL check OK.");
                                    _Retcode = 0;
                                    status_text = "OK";
                                } else {
                                    _Retcode = 1359;
                                    status_text = dummyS2[0];
                                    event_target.FireSSLStatus(status_text);
                                    ReportError(new ServiceException(280, "OCSP/CRL check failed"));
                                }
                            }
                            bool check_ca_file = false;
                            // When the system chain check fails for an untrusted root, the chain is
                            // tried again against the configured CA file, with the host name and
                            // revocation still checked. The leaf is the first PEM block, and the
                            // remaining blocks are the intermediates.
                            if (_Retcode == unchecked((int) 0x800B0109) || _Retcode == unchecked((int) 0x800B010A)) {
                                // Only these two policy codes start the CA-file check. The switch
                                // in VerifyCertificateChain describes them as an untrusted root
                                // and a chain not correctly created. The check also needs a
                                // non-empty ca_file.
                                check_ca_file = !ByteArrayHelper.IsNullOrEmpty(ca_file);
                            }
                            if (check_ca_file) {
                                int i;
                                string[] vd2 = CertHelper.SplitPem(chain_str);
                                Certificate2 leaf_cert = new Certificate2(7, vd2[0], "", "*");
                                ObjectList ca_list = new ObjectList();
                                for (i = 1; i < vd2.Length; i++) {
                                    ca_list.Add(vd2[i]);
                                }
                                string[] dummyS1 = new string[1];
                                string[] dummyS2 = new string[1];
                                uint err_chain1 = CertHelper.Verify(leaf_cert, ca_list,
                                        ca_file, "", 0, "", "", dummyS1,
                                        dummyS2,
                                        cert_options.v());
                                // The name must match in this path too. It passes for a server,
                                // when NO_SERVERNAME_FLAG is set, when no host name is known, or
                                // when either name matcher accepts the leaf. The error is cleared
                                // only when both this test and the Verify call succeed.
                                bool name_ok = !client_mode1 ||
                                    (schannel_checkmode & NO_SERVERNAME_FLAG) != 0 ||
                                    ByteArrayHelper.IsNullOrEmpty(local_host_name) ||
                                    NameMatcher.M(leaf_cert.GetSubjectName(), local_host_name) ||
                                    NameMatcher.a(leaf_cert.GetSubjectAltNamesDecoded(), local_host_name);
                                if (err_chain1 == 0 && name_ok) {
                                    event_target.FireSSLStatus(
                                        "Verified certificate chain with trusted CA certificates successfully");
                                    _Retcode = 0;
                                    status_text = "OK";
                                } else {
                                    event_target.FireSSLStatus("Verification of certificate chain with trusted CA certificates failed");
                                }
                            }
                            // Any code that is still nonzero is reported through ReportError,
                            // which does not throw. The decision to abort is left to the
                            // authentication event below.
                            if (_Retcode != 0) {
                                string s_verif = "Error verifying " + calling +
                                    " certificate: " +
                                    _Retcode.ToString("X8");
                                event_target.FireSSLStatus(s_verif);
                                ReportError(new ServiceException(280, s_verif));
                            }
                        }
                        // secbax is passed as a one-element array so the SSLServerAuthentication
                        // handler can change the outcome. Its value after the event, not _Retcode,
                        // decides whether the connection is aborted.
                        bool[] secbax = new bool[1] { _Retcode == 0 };
                        event_target.FireSSLServerAuthentication(
                            ByteArrayHelper.EncodeText(server_cert_str), subject,
                            issuer, status_text, secbax);
                        // A rejected certificate completes the handshake with an error and stops
                        // the receive loop. The encrypted mode is never entered.
                        if (!secbax[0]) {
                            event_target.FireSSLStatus(calling +
                                " certificate verification failed. Aborting connection...");
                            SystemException abort_ex = new SystemException(
                                calling +
                                " certificate verification failed. Connection aborted.");
                            CompleteHandshake(abort_ex);
                            return false;
                        }
                    } finally {
                        // The certificate context from QueryContextAttributes is freed on every
                        // exit from the check, including the early return and any exception.
                        if (server_cert_ctx != IntPtr.Zero) {
                            WinSSL.CertFreeCertificateContext(server_cert_ctx);
                        }
                    }
                }
                // On success, both directions switch to the security context. The negotiated
                // parameters are reported and stored in ht, send_buf is sized, and
                // CompleteHandshake is called with no error.
                handshaking = false;
                decrypting = encrypting = true;
                event_target.FireSSLStatus(GetConnectionInfo());
                QueryStreamSizes();
                CompleteHandshake(null);
            }
            // SEC_I_INCOMPLETE_CREDENTIALS returns true, so the loop calls the package again. A
            // status line notes when no local certificate was set.
            if (_Retcode == SEC_I_INCOMPLETE_CREDENTIALS) {
                event_target.FireSSLStatus(
                    "Client certificate requested from server.");
                if (client_mode1 && master_cert == null) {
                    event_target.FireSSLStatus(
                        "Client certificate is not specified.");
                }
                return true;
            } else {
                // Otherwise another round is tried only when bytes beyond uExtraOfs remain, such
                // as data that arrived together with the final handshake message.
                return total_received > uExtraOfs;
            }
        }

        /// <summary>
        /// Returns the PEM text of a certificate context. An empty DER encoding throws a plain
        /// Exception, which propagates out of VerifyCertificateChain to its caller.
        /// </summary>
        private string GetCertificatePem(IntPtr cert_ctx) {
            byte[] encbytes = CertLib.GetDEREncoded(cert_ctx);
            if (encbytes == null || encbytes.Length == 0) {
                throw new Exception();
            }
            byte[] rev = ByteArrayHelper.PemEncode(ByteArrayHelper.CopyOf(encbytes), "CERTIFICATE");
            return ByteArrayHelper.GetUtf8String(rev);
        }

        /// <summary>
        /// Decrypts the records between uExtraOfs and total_received inside recv_buf, and updates
        /// both offsets through LocateData. SEC_E_INCOMPLETE_MESSAGE stops the loop until more
        /// bytes arrive. The result is true only while decryption is still on and undecrypted bytes
        /// remain, so ProcessReceived decrypts the next record.
        /// </summary>
        private bool DecryptReceived() {
            SecBuffer[] BuffInfoList = new SecBuffer[4];
            int _Retcode = SSLSockFilter.DecryptData(BuffInfoList, hSA,
                recv_buf, uExtraOfs, total_received);
            if (_Retcode == SEC_E_INCOMPLETE_MESSAGE) {
                return false;
            }
            // When use_win7 is set, a successful call that yields an empty data buffer counts as
            // end of session if the byte at uExtraOfs is 21. Only the first data buffer after
            // index 0 is checked.
            if (SslConnection.use_win7) {
                if (_Retcode == 0) {
                    for (int i = 1; i < BuffInfoList.Length; ++i) {
                        if (BuffInfoList[i].BufferType == SECBUFFER_DATA
                            && BuffInfoList[i].cbBuffer == 0) {
                            if (recv_buf[uExtraOfs] == 21) {
                                _Retcode = SEC_I_CONTEXT_EXPIRED;
                            }
                            break;
                        }
                    }
                }
            }
            // The peer ended the session, so decryption stops. A closing token is sent back if
            // encrypting is still set. Plaintext that is already decrypted can still be read, and
            // the sink is told once it drains.
            if (_Retcode == SEC_I_CONTEXT_EXPIRED) {
                shutting_down = true;
                decrypting = false;
                event_target.FireSSLStatus("Remote end signaled end of session.");
                if (encrypting) {
                    SendCloseNotify();
                }
            } else if (_Retcode == SEC_I_RENEGOTIATE) {
                if (renegotiate_allowed) {
                    renegotiate_requested = true;
                } else {
                    event_target.FireSSLStatus(
                        "Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
                    SendAlert(false, SSL3_AD_NO_RENEGOTIATION);
                }
            } else if (_Retcode != 0) {
                if (!renegotiate_allowed) {
                    CloseConnection();
                }
                string s = "Error decrypting data: " +
                    NSSystem.FormatMessage(_Retcode);
                throw new ServiceException(284, s);
            }
            // LocateData also runs after the end-of-session and renegotiation cases, so the
            // offsets match what the package consumed.
            SSLSockFilter.LocateData(recv_buf, BuffInfoList, ref uExtraOfs, ref total_received);
            return decrypting && total_received > uExtraOfs;
        }

        /// <summary>
        /// Builds and checks the certificate chain for a peer certificate context. It fills in
        /// subject, issuer and a status text. It sets cert_str to the peer certificate as PEM, or
        /// to the whole chain when return_full_chain is set. It adds the PEM block of every chain
        /// element to chain_str. The result is the policy status code, 0 when the chain passes.
        /// Errors while building the chain or running the policy go through Fail, which throws.
        /// </summary>
        private int VerifyCertificateChain(IntPtr sslbh1, string hostname,
        uint uChainPolicy, ref string hostrunning,
        ref string subject, ref string issuer,
        ref string cert_str, ref string chain_str) {
            IntPtr Chain_Context = IntPtr.Zero;
            cert_str = "";
            int _Retcode = 0;
            subject = CertLib.GetSubject(sslbh1);
            issuer = CertLib.GetIssuer(sslbh1);
            try {
                try {
                    Chain_Context = CertMgrLib.GetChainContext(sslbh1, chain_mode);
                } catch (NSSystemException e3) {
                    _Retcode = 274;
                    Fail(new ServiceException(e3));
                    return _Retcode;
                }
                CERT_CHAIN_POLICY_STATUS Policy_Status = new CERT_CHAIN_POLICY_STATUS();
                if (!SSLSockFilter.VerifyCertificateChainPolicy(hostname,
                        Chain_Context, uChainPolicy, schannel_checkmode, ref Policy_Status)) {
                    _Retcode = 275;
                    string s = "Cannot verify certificate chain: " +
                        NSSystem.FormatLastError();
                    Fail(new ServiceException(275, s));
                    return _Retcode;
                }
                _Retcode = (int) Policy_Status.dwError;
                // hostrunning becomes the host name, the status as eight hex digits, and a
                // message, or just "OK" for status 0. For host "srv" and 0x800B010F it reads "srv
                // [800B010F] The certificate's CN name does not match the passed value."
                hostrunning = hostname + " [" + Policy_Status.dwError.ToString("X8") +
                    "] ";
                switch (Policy_Status.dwError) {
                    case 0:
                        hostrunning = "OK";
                        break;
                    case 0x80092010:
                        hostrunning = hostrunning +
                        "The certificate or signature has been revoked.";
                        break;
                    case 0x80092013:
                        hostrunning = hostrunning +
                        "Since the revocation server was offline, the called function was not able to complete the revocation check.";
                        break;
                    case 0x80096004:
                        hostrunning = hostrunning +
                        "The signature of the certificate cannot be verified.";
                        break;
                    case 0x80096019:
                        hostrunning = hostrunning +
                        "The certificate's basic constraints are invalid or missing.";
                        break;
                    case 0x800B0101:
                        hostrunning = hostrunning +
                        "A required certificate is not within its validity period.";
                        break;
                    case 0x800B0102:
                        hostrunning = hostrunning +
                        "The validity periods of the certification chain do not nest correctly.";
                        break;
                    case 0x800B0103:
                        hostrunning = hostrunning +
                        "A certificate that can only be used as an end-entity is being used as a CA or visa versa.";
                        break;
                    case 0x800B0106:
                        hostrunning = hostrunning +
                        "A certificate is being used for a non permitted purpose.";
                        break;
                    case 0x800B0109:
                        hostrunning = hostrunning +
                        "A certification chain processed correctly but terminated in a root certificate not trusted by the trust provider.";
                        break;
                    case 0x800B010A:
                        hostrunning = hostrunning +
                        "A chain of certificates was not correctly created.";
                        break;
                    case 0x800B010C:
                        hostrunning = hostrunning +
                        "A certificate in the chain has been explicitly revoked by its issuer.";
                        break;
                    case 0x800B010D:
                        hostrunning = hostrunning +
                        "The root certificate is a testing certificate and policy settings disallow test certificates.";
                        break;
                    case 0x800B010E:
                        hostrunning = hostrunning +
                        "The revocation process could not continue. The certificates could not be checked.";
                        break;
                    case 0x800B010F:
                        hostrunning = hostrunning +
                        "The certificate's CN name does not match the passed value.";
                        break;
                    case 0x800B0110:
                        hostrunning = hostrunning +
                        "The certificate is not valid for the requested usage.";
                        break;
                    default:
                        hostrunning = hostrunning + "(unknown status code)";
                        break;
                }
                // Walks each simple chain and each of its elements, converting every certificate
                // context to PEM. The inner loop also stops at the first element that has no
                // certificate context.
                if (Chain_Context != IntPtr.Zero) {
                    IntPtr chain = CertMgrLib.GetChain(Chain_Context);
                    int n = CertMgrLib.GetChainCount(Chain_Context);
                    for (int i = 0; i < n; i++) {
                        IntPtr elem = CertMgrLib.GetChainElem(chain);
                        int m = CertMgrLib.GetChainElemCount(chain);
                        for (int j = 0; j < m && CertMgrLib.GetCertContext(elem) != IntPtr.Zero; j++) {
                            IntPtr cert_ctx = CertMgrLib.GetCertContext(elem);
                            // New blocks are added to whatever chain_str already holds, with CRLF
                            // between blocks.
                            if (chain_str.Length > 0) {
                                chain_str = chain_str + "\r\n";
                            }
                            chain_str = chain_str + GetCertificatePem(cert_ctx);
                            elem = CertMgrLib.GetNextChainElem(elem);
                        }
                        chain = CertMgrLib.GetNextChain(chain);
                    }
                }
                // ProcessHandshake passes cert_str to the authentication event and parses it for
                // the name recheck.
                if (return_full_chain) {
                    cert_str = chain_str;
                } else {
                    cert_str = GetCertificatePem(sslbh1);
                }
            } finally {
                // The chain context is freed on every exit, including exceptions thrown through
                // Fail.
                if (Chain_Context != IntPtr.Zero)
                    WinSSL.CertFreeCertificateChain(Chain_Context);
            }
            return _Retcode;
        }

        /// <summary>
        /// Reads the header, maximum message and trailer sizes of the context, and allocates
        /// send_buf to hold one full record. For sizes 5, 16384 and 36, send_buf is 16425 bytes and
        /// SendData splits writes into chunks of up to 16384 bytes. A failed query throws through
        /// Fail.
        /// </summary>
        private void QueryStreamSizes() {
            SecPkgContext_StreamSizes Sizes = new SecPkgContext_StreamSizes();
            int _Retcode;
            _Retcode = SSLSockFilter.QueryContextAttributes(hSA, ref Sizes);
            if (_Retcode != 0) {
                Fail(
                    new SystemException("Could not retrieve needed SSL parameters from the system: 0x" +
                        _Retcode.ToString("x")));
                return;
            }
            headers = Sizes.cbHeader;
            max_message = Sizes.cbMaximumMessage;
            trailers = Sizes.cbTrailer;
            try {
                // An allocation failure is rethrown through Fail.
                send_buf = new byte[headers + max_message + trailers];
            } catch (SystemException e4) {
                Fail(e4);
            }
        }

        /// <summary>
        /// Reports an error without throwing. The exception is wrapped when needed and passed to
        /// the sink through sc. It is also fired as an Error event when the event target is a
        /// StringUtil.
        /// </summary>
        private void ReportError(System.Exception exception) {
            ServiceException se;
            if (exception is ServiceException) {
                se = (ServiceException) exception;
            } else {
                se = new ServiceException(exception);
            }
            if (my_storage != null)
                my_storage.sc(se);
            if (event_target != null) {
                StringUtil cptarg = event_target as StringUtil;
                if (cptarg != null) {
                    cptarg.FireError(se.g(), exception.Message);
                }
            }
        }

        /// <summary>
        /// Copies the bytes of a security buffer and passes them to Au with the same mode value
        /// SendData uses for encrypted records. Nothing is sent when no sink is set. The caller
        /// still owns the buffer and frees it.
        /// </summary>
        private void SendBuffer(SecBuffer outb) {
            byte[] handshake = SSLSockFilter.GetBuffer(outb);
            if (my_storage != null) {
                my_storage.Au(handshake, 0,
                    handshake.Length, 1,
                    handshake.Length);
            }
        }

        /// <summary>
        /// Releases the context and nulls hSA, so a second call does nothing.
        /// </summary>
        private void DeleteContext() {
            if (hSA != null) {
                WinSSL.DeleteSecurityContext.Invoke(hSA);
                hSA = null;
            }
        }

        /// <summary>
        /// Produces and sends the closing token. ApplyControlToken prepares the context, and the
        /// following context call creates the token. Once the code gets past ApplyControlToken,
        /// encrypting is cleared whether or not a token came out, so later calls do nothing. The
        /// early return leaves encrypting set.
        /// </summary>
        private void SendCloseNotify() {
            if (encrypting) {
                SecBuffer outb = new SecBuffer();
                uint retattr = 0;
                ulong exptime = 0;
                if (hSA == null || SSLSockFilter.ApplyControlToken(ref outb, ref hSA) < 0) {
                    return;
                }
                uint req_flags = REQ_FLAGS;
                int _Retcode = SSLSockFilter.InitalizeSecurityContext(
                    cred.Nd(), local_host_name, req_flags, ref retattr, ref exptime, ref hSA,
                        null, 0, ref outb);
                if (_Retcode >= 0) {
                    if (SSLSockFilter.GetPVBuffer(outb) != IntPtr.Zero && outb.cbBuffer != 0) {
                        try {
                            SendBuffer(outb);
                        } finally {
                            SSLSockFilter.FreeContextBuffer(outb);
                        }
                    }
                }
                encrypting = false;
            }
        }

        /// <summary>
        /// Public entry for sending the closing token. Exceptions are handed to J instead of
        /// propagating.
        /// </summary>
        public void TryApplyControlToken() {
            try {
                SendCloseNotify();
            } catch (Exception e5) {
                J(e5);
            }
        }

        /// <summary>
        /// Sends the closing token, then calls Bx on the event target when it implements
        /// ISslCloseEvents.
        /// </summary>
        private void CloseConnection() {
            TryApplyControlToken();
            if (event_target != null) {
                ISslCloseEvents ef = event_target as ISslCloseEvents;
                if (ef != null) {
                    ef.Bx();
                }
            }
        }

        /// <summary>
        /// Builds an alert with error_code through the security package and sends any token it
        /// produces. should_close is passed through unchanged. A build failure throws
        /// ServiceException.
        /// </summary>
        private void SendAlert(bool should_close, int error_code) {
            SecBuffer outb = new SecBuffer();
            uint req_flags = REQ_FLAGS;
            int _Retcode = SSLSockFilter.BuildAlertMessage(ref outb,
                cred
                .Nd(), hSA, req_flags, !client_mode1,
                should_close, (uint) error_code);
            if (_Retcode < 0) {
                string s = String.Format("Error during build alert message: {0}",
                    NSSystem.FormatMessage(_Retcode));
                throw new ServiceException(s);
            }
            if (SSLSockFilter.GetPVBuffer(outb) != IntPtr.Zero && outb.cbBuffer != 0) {
                try {
                    SendBuffer(outb);
                } finally {
                    SSLSockFilter.FreeContextBuffer(outb);
                }
            }
        }

        /// <summary>
        /// Describes the negotiated protocol, cipher, hash and key exchange as one status line, and
        /// stores five of these values in ht under SSLNegotiated keys. Unknown codes are shown in
        /// hex. When the query fails, only a fixed text is returned and ht is not touched.
        /// </summary>
        private string GetConnectionInfo() {
            SecPkgContext_ConnectionInfo ci = new SecPkgContext_ConnectionInfo();
            if (SSLSockFilter.QueryContextAttributes(hSA,
            ref ci) != 0) {
                return "Connection info not available.";
            }
            string str = "Negotiated SSL parameters:";
            uint hash_size = 0;
            str += " Protocol: ";
            string protocol = "";
            // Each protocol has two codes, the same bit pairs as the SP_PROT masks. Both 0x800 and
            // 0x400 read "TLS1.2".
            switch (ci.dwProtocol) {
                case 0x2000: case 0x1000: protocol = "TLS1.3"; break;
                case 0x800: case 0x400: protocol = "TLS1.2"; break;
                case 0x200: case 0x100: protocol = "TLS1.1"; break;
                case 0x80: case 0x40: protocol = "TLS1"; break;
                case 0x20: case 0x10: protocol = "SSL3"; break;
                case 0x8: case 0x4: protocol = "SSL2"; break;
                case 0x2: case 0x1: protocol = "PCT1"; break;
                default: protocol = ci.dwProtocol.ToString("X8"); break;
            }
            str = str + protocol;
            str += " Cipher: ";
            string cipher = "";
            switch (ci.aiCipher) {
                case 0x6801: cipher = "RC4"; break;
                case 0x6603: cipher = "Triple DES"; break;
                case 0x6602: cipher = "RC2"; break;
                case 0x6601: case 0x660c: cipher = "DES"; break;
                case 0x660a: cipher = "Skipjack"; break;
                case 0x6611: case 0x660e: case 0x660f: case 0x6610: cipher = "AES"; break;
                default: cipher = ci.aiCipher.ToString("X4"); break;
            }
            str = str + cipher + " Cipher strength: " +
                ((int) ci.dwCipherStrength).ToString();
            str += " Hash: ";
            switch (ci.aiHash) {
                case 0x8003: str += "MD5"; hash_size = 128; break;
                case 0x8004: str += "SHA"; hash_size = 160; break;
                case 0x800c: str += "SHA256"; hash_size = 256; break;
                case 0x800d: str += "SHA384"; hash_size = 384; break;
                case 0x800e: str += "SHA512"; hash_size = 512; break;
                default: str += ci.aiHash.ToString("X4"); break;
            }
            // A reported hash strength of 0 is replaced by the size from the table above, so
            // SHA256 with strength 0 shows 256. An unknown hash with strength 0 shows 0.
            str = str + " Hash strength: " +
                (ci.dwHashStrength == 0 ? hash_size : ci.dwHashStrength).ToString();
            str += " Key exchange: ";
            string kx = "";
            switch (ci.aiExch) {
                case 0x2400: case 0xa400: kx = "RSA"; break;
                case 0xaa04: kx = "KEA"; break;
                case 0xaa02: kx = "DH Ephemeral"; break;
                case 0xae06: kx = "ECDH Ephemeral RSA"; break;
                default: kx = ci.aiExch.ToString("X4"); break;
            }

            str = str + kx + " Key exchange strength: " +
            ((int) ci.dwExchStrength).ToString();
            // The stored values use the same text as the status line, so an unknown cipher is
            // stored as its hex code.
            ObjectHelper.Store(ht,
                "SSLNegotiatedVersion", protocol);
            ObjectHelper.Store(ht,
                "SSLNegotiatedCipher", cipher);
            ObjectHelper.Store(ht,
                "SSLNegotiatedKeySize", ((int) ci.dwCipherStrength).ToString());
            ObjectHelper.Store(ht,
                "SSLNegotiatedKeyExchange", kx);
            ObjectHelper.Store(ht,
                        "SSLNegotiatedKeyExchangeSize",
                            ((int) ci.dwExchStrength).ToString());
            return str;
        }

        /// <summary>
        /// Always throws the given exception.
        /// </summary>
        private void Fail(System.Exception e) {
            throw e;
        }

        /// <summary>
        /// Finishes a handshake attempt. A non-null exception is wrapped as a ServiceException and
        /// passed to J. The event target's uM gets it, or null on success, when the target
        /// implements ISslCloseEvents. The sink's wu is called in both cases.
        /// </summary>
        private void CompleteHandshake(System.Exception exception) {
            ServiceException se = null;
            if (exception != null) {
                if (exception is ServiceException) {
                    se = (ServiceException) exception;
                } else {
                    se = new ServiceException(exception);
                }
                J(se);
            }
            if (event_target != null)
            {
                ISslCloseEvents st = event_target as ISslCloseEvents;
                if (st != null) {
                    st.uM(se);
                }
            }
            if (my_storage != null) {
                my_storage.wu();
            }
        }

        /// <summary>
        /// Encodes alpn, a comma-separated list, for the handshake call. Names longer than 255
        /// characters are skipped, and each kept name adds its length, masked to one byte, followed
        /// by its text. For "h2,http/1.1" the list is 1+2+1+8 = 12 bytes, so the values written
        /// before it are 18, 2 and 12. An empty alpn gives null; if every name is skipped, an empty
        /// list is still built.
        /// </summary>
        private byte[] BuildAlpnExtension() {
            if (!ByteArrayHelper.IsNullOrEmpty(alpn)) {
                ByteBuilder ext_builder = new ByteBuilder();
                string[] prts = ByteArrayHelper.SplitOn(alpn, ",");
                // When splitting yields no parts, null is returned and no ALPN buffer is passed.
                if (prts.Length == 0) {
                    return null;
                }
                ByteBuilder list_builder = new ByteBuilder();
                for (int i = 0; i < prts.Length; ++i) {
                    if (prts[i].Length > 255) {
                        continue;
                    }
                    list_builder.H((byte) (prts[i].Length & 0xFF));
                    list_builder.M(ByteArrayHelper.EncodeText(prts[i]));
                }
                byte[] ce = list_builder.K();
                ext_builder.fE(ce.Length + 4 + 2);
                ext_builder.fE(2);
                ext_builder.D(ce.Length);
                ext_builder.M(ce);
                return ext_builder.K();
            }
            return null;
        }

        /// <summary>
        /// Reads a ServerHello from the start of rv, for status events and to collect ALPN. It
        /// returns false when the record claims more bytes than rv holds, when the extension length
        /// does not match the handshake length, or on any read exception. Extension type 16
        /// supplies the selected protocol names, which are added to alpn_selected with commas
        /// between them; other extensions are skipped by their length.
        /// </summary>
        private bool ParseServerHello(byte[] rv, ref int record_data_length) {
            try {
                SshWriter reader = new SshWriter();
                reader.C(rv);
                reader.n();
                reader.D();
                record_data_length = reader.D();
                // A TLS record has a 5-byte header, so a record body of N bytes needs N + 5 bytes
                // in rv.
                if (record_data_length + 5 > rv.Length) {
                    return false;
                }
                if (!(record_data_length < MAXTLSRECSIZE)) {
                    event_target.FireSSLStatus("Error in response record: The server returned a record larger than the maximum supported size (16K).");
                }
                reader.n();
                record_data_length = reader.I();
                reader.D();
                reader.fj(32);
                reader.fj(reader.n());
                reader.D();
                reader.n();
                int ext_len = reader.D();
                // The reader position plus the extension length must equal the handshake length
                // plus 9, the record and handshake headers together. Otherwise the message is
                // treated as unparsable.
                if (reader.o() + ext_len != record_data_length + 9) {
                    return false;
                }
                while (ext_len > 0) {
                    int cur_type = reader.D();
                    int length = reader.D();
                    if (cur_type == 16) {
                        int ucProtocol;
                        // ucProtocol is the list length in bytes, and each name uses its length
                        // plus one byte.
                        for (ucProtocol = reader.D(); ucProtocol > 0;) {
                            int pL = reader.n();
                            if (alpn_selected.Length > 0) {
                                alpn_selected = alpn_selected + ",";
                            }
                            alpn_selected = alpn_selected + ByteArrayHelper.GetUtf8String(reader.fj(pL));
                            ucProtocol -= pL + 1;
                        }
                    } else {
                        reader.fj(length);
                    }
                    // Each extension uses 4 bytes for its type and length, plus its body.
                    ext_len -= 4 + length;
                }
            } catch {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Applies the same layout checks to a ClientHello, skipping the variable-length fields and
        /// every extension. It returns true only when the extensions end exactly at the stated
        /// length. The result only decides whether the server reports the hello.
        /// </summary>
        private bool ParseClientHello(byte[] rv, ref int record_data_length) {
            try {
                SshWriter reader = new SshWriter();
                reader.C(rv);
                reader.n();
                reader.D();
                record_data_length = reader.D();
                if (record_data_length + 5 > rv.Length) {
                    return false;
                }
                if (!(record_data_length < MAXTLSRECSIZE)) {
                    event_target.FireSSLStatus("Error in response record: The client returned a record larger than the maximum supported size (16K).");
                }
                reader.n();
                record_data_length = reader.I();
                reader.D();
                reader.fj(32);
                reader.fj(reader.n());
                reader.fj(reader.D());
                reader.fj(reader.n());
                int ext_len = reader.D();
                if (reader.o() + ext_len != record_data_length + 9) {
                    return false;
                }
                while (ext_len > 0) {
                    reader.D();
                    int length = reader.D();
                    reader.fj(length);
                    ext_len -= 4 + length;
                }
                if (ext_len != 0) {
                    return false;
                }
            } catch {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the handshake message type of the first record in rv, or -1 when rv is too short
        /// or a read fails.
        /// </summary>
        private int GetHandshakeType(byte[] rv) {
            try {
                SshWriter reader = new SshWriter();
                reader.C(rv);
                reader.n();
                reader.D();
                reader.D();
                return reader.n();
            } catch {
                return -1;
            }
        }

        /// <summary>
        /// Lists the cipher suites offered in a hello message. The list length is in bytes, two per
        /// suite, so a length of 8 gives four names, one per line. Any read failure empties the
        /// text, and the caller then fires an empty status line.
        /// </summary>
        private string DescribeCipherSuites(byte[] rv) {
            CharBuffer text = new CharBuffer();
            try {
                SshWriter reader = new SshWriter();
                reader.C(rv);
                reader.n();
                reader.D();
                reader.D();
                reader.n();
                reader.I();
                reader.D();
                reader.fj(32);
                reader.fj(reader.n());
                int count = reader.D() / 2;
                text.Append("Cipher Suites:\r\n    ");
                for (int i = 0; i < count; ++i) {
                    int cipher = reader.D() & 0xFFFF;
                    if (i > 0) {
                        text.Append(";\r\n    ");
                    }
                    text.Append(CipherSuiteNames2.H(cipher));
                }
            } catch {
                text.SetLength(0);
            }
            return text.GetText();
        }

        /// <summary>
        /// Reports the suite chosen in a ServerHello. As a side effect, it stores the suite name in
        /// ht as SSLNegotiatedCipherSuite.
        /// </summary>
        private string DescribeSelectedCipher(byte[] rv) {
            CharBuffer text = new CharBuffer();
            try {
                SshWriter reader
                    = new SshWriter();
                reader.C(rv);
                reader.n();
                reader.D();
                reader.D();
                reader.n();
                reader.I();
                reader.D();
                reader.fj(32);
                reader.fj(reader.n());
                int suite = reader.D() & 0xFFFF;
                text.Append("Selected Cipher Suite: ");
                text.Append(CipherSuiteNames2.H(suite));
                string suite_name = CipherSuiteNames2.H(suite);
                try {
                    // The stored name ends before the character that precedes the first "(". A
                    // name with no "(", or with "(" first, makes Substring throw, and the catch
                    // skips the store.
                    suite_name = suite_name.Substring(0, suite_name.IndexOf("(") - 1);
                    ObjectHelper.Store(ht,
                        "SSLNegotiatedCipherSuite", suite_name);
                } catch (Exception) {
                }
            } catch {
                text.SetLength(0);
            }
            return text.GetText();
        }

        /// <summary>
        /// Maps the version value read from rv to text. 0x0303 gives "TLS1.2", and a value such as
        /// 0x0304 gives "Unknown (772)". A read failure returns an empty string.
        /// </summary>
        private string DescribeTlsVersion(byte[] rv) {
            CharBuffer text = new CharBuffer();
            try {
                SshWriter reader = new SshWriter();
                reader.C(rv);
                reader.n();
                int version = reader.D();
                text.Append("Selected TLS Version: ");
                switch (version) {
                    case TLS1_2_VERSION:
                        text.Append("TLS1.2");
                        break;
                    case TLS1_1_VERSION:
                        text.Append("TLS1.1");
                        break;
                    case TLS1_0_VERSION:
                        text.Append("TLS1.0");
                        break;
                    case SSL3_0_VERSION:
                        text.Append("SSL3.0");
                        break;
                    default:
                        text.Append("Unknown (" + version.ToString() + ")");
                        break;
                }
            } catch {
                text.SetLength(0);
            }
            return text.GetText();
        }

        /// <summary>
        /// Lists the protocols whose mask bits are set in p. For p = 0xF00 it returns "Enabling TLS
        /// versions: TLS1.2 TLS1.1 ". Every name except PCT1 is followed by a space, and p = 0
        /// gives just the prefix.
        /// </summary>
        private string DescribeProtocols(int p) {
            string result = "Enabling TLS versions: ";
            if ((p & SP_PROT_TLS1_3) != 0)
                result += "TLS1.3 ";
            if ((p & SP_PROT_TLS1_2) != 0)
                result += "TLS1.2 ";
            if ((p & SP_PROT_TLS1_1) != 0)
                result += "TLS1.1 ";
            if ((p & SP_PROT_TLS1_0) != 0)
                result += "TLS1.0 ";
            if ((p & SP_PROT_SSL3) != 0)
                result += "SSL3.0 ";
            if ((p & SP_PROT_SSL2) != 0)
                result += "SSL2.0 ";
            if ((p & SP_PROT_UNI) != 0)
                result += "UNI ";
            if ((p & SP_PROT_PCT1) != 0)
                result += "PCT1";
            return result;
        }
    }
}
