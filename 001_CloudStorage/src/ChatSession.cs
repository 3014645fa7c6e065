/*
 * Drives the session's connection lifecycle and its outbound data, using state such as
 * connectionState, timeout and timerStart that the rest of the partial class holds.
 * ChangeStateAsync either sets up a new connection (picking the firewall or remote host, clearing
 * per-connection state) or moves an existing one on, then hands off to the connection object and,
 * when forced, pumps events until the state changes. The write paths share one timer pattern:
 * start the timer only if a timeout is set and none is running, then clear timerStart and call
 * Interrupt if it expired. File and caller-supplied streams both go through TransferStreamAsync,
 * and countBytesSent decides whether bytesSent is tallied.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace CloudStorage {
    internal partial class ChatSession : IConnectionSettings, ICloudClient {
        /// <summary>
        /// With isClosing true it sets up and starts a connection. Otherwise a session at
        /// connectionState 0 is only passed to the connection with both flags false, and any other
        /// state becomes 3 first. The timeout and timerStart values are saved so that a temporary
        /// connect timeout can be undone in the finally block.
        /// </summary>
        private async Task ChangeStateAsync(bool isClosing, bool isForced) {
            int savedPosition = timeout;
            long savedLength = timerStart;
            bool restoreNeeded = false;

            // A forced call with isClosing true uses connectTimeout when one is set. For example,
            // timeout 30 and connectTimeout 10 give a limit of 10 for this call only.
            if (isClosing && isForced) {
                if (connectTimeout > 0) {
                    timeout = connectTimeout;
                    restoreNeeded = true;
                }
                
                if (timeout > 0) {
                    StartTimer();
                }
            } else if (!isClosing && isForced && timeout > 0) {
                StopTimer();
            }
            
            try {       
                if (isClosing) {
                    PrepareConnection();
                    
                    // Auto-detection runs only for a non-direct session whose firewall has no
                    // host. A bypassed remote address sets the firewall type to 0 instead of
                    // probing.
                    if (!UsesDirectConnection() && firewall != null && firewall.IsAutoDetect() && !firewall.HasHost()) {
                        if (!ProxyData.IsBypassed(remoteHost, remotePort, null)) {
                            DetectFirewall();
                        } else {
                            firewall.SetType(0);
                        }
                    }
                    
                    // The firewall is enabled exactly when ProxyData reports the remote address as
                    // unavailable. That choice decides whether the connection targets the
                    // firewall's host and port or the remote ones.
                    bool isAvailable = ProxyData.IsAvailable(GetProxySettings(), remoteHost, remotePort, null);
                    if (firewall != null) {
                        firewall.SetEnabled(! isAvailable);
                    }
            
                    if (UseFirewall()) {
                        await connection.SetHostAsync(firewall.GetHost());
                        connection.SetPort(firewall.GetPort());
                    } else {
                        await connection.SetHostAsync(remoteHost);
                        connection.SetPort(remotePort);
                    }
                    
                    // Reply text, pending count and received bytes are cleared before the flag is
                    // pushed, so nothing from an earlier connection carries over.
                    lastReply = "";
                    connectionState = 1;
                    pendingCount = 0;
                    receiveBuffer.Reset();
                    
                    SetLastError(null);
                    await connection.SetFlagAsync(true);
                } else if (connectionState == 0) {
                    await connection.ChangeStateAsync(false, false);
                    return;
                } else {
                    connectionState = 3;
                }
    
                // previousState is taken after the state changes above, so the loop below waits
                // for event processing to move connectionState away from it.
                connectMode = (isForced ? 1 : 2);
                int previousState = connectionState;
                
                try {
                    await connection.ChangeStateAsync(isClosing, isForced);
                } catch (ApiException) {
                    connectionState = 0;
                    throw;
                }

                // Only forced calls (mode 1) wait here. The loop also keeps running while
                // keepProcessing is set, even after the state has changed.
                if (connectMode == 1) {
                    while (previousState == connectionState || keepProcessing) {
                        int exceptionStage = 0;
                        Exception pendingException = null;
                        
                        try
                        {
                            await ProcessEventsAsync();
                        }
                        catch (ApiException caughtException)
                        {
                            pendingException = caughtException;
                            exceptionStage = 1;
                        }
                        
                        if (exceptionStage == 1)
                        {
                            // The session drops to state 0 and the connection is reset.
                            // HandleErrorAsync runs only if the session had reached state 2, and
                            // the exception is rethrown either way.
                            ApiException caughtLocal = (ApiException)pendingException;
                            bool wasConnected = connectionState == 2;
                            connectionState = 0;

                            await connection.ChangeStateAsync(false, false);
                            
                            if (wasConnected) {
                                await HandleErrorAsync(caughtLocal);
                            }
                            
                            throw caughtLocal;
                        }
                    }
                }
    
                // With isClosing true, ending in any state other than 2 counts as a disconnect.
                if (isClosing && connectionState != 2) {
                    OnDisconnected();
                }
            } finally {
                // timeout is always restored when it was overridden, but timerStart only when
                // timerEnabled is set.
                if (restoreNeeded) {
                    timeout = savedPosition;
                    if (timerEnabled)
                        timerStart = savedLength;
                }
            }
        }

        private async Task WaitReadyAsync() {
            await RefreshAsync(false);
        }

        private async Task WaitReadyFlaggedAsync() {
            await RefreshAsync(true);
        }

        /// <summary>
        /// The value is always stored, but it is forwarded to the connection only in state 2.
        /// </summary>
        private async Task SetFlagAsync(bool connected) {
            flagValue = connected;

            if (connectionState == 2) {
                await connection.SetFlagAsync(connected);
            }
        }    

        /// <summary>
        /// RefreshAsync runs first with false and then with the readiness seen beforehand. A
        /// session that was ready therefore ends ready again once the new data, sequence and flag
        /// are set.
        /// </summary>
        private async Task ApplyConfigAsync(byte[] data, int sequence, bool flagValue) {
            bool hasValue = IsReady();
            await RefreshAsync(false);

            SetData(data);
            SetSequence(sequence);
            SetFlagValue(flagValue);

            await RefreshAsync(hasValue);
        }

        private async Task WriteBytesAsync(byte[] data) {
            if (data != null && data.Length != 0) {
                await WriteRangeAsync(data, 0, data.Length);
            }
        }

        /// <summary>
        /// Any ApiException is swallowed, so the reset is best effort.
        /// </summary>
        private async Task ResetAsync() {
            try {
                await ChangeStateAsync(false, false);
            } catch (ApiException) {
            }
        }

        /// <summary>
        /// Counting starts from zero and the file stream is always closed. IOExceptions during the
        /// transfer already become code 305 inside TransferStreamAsync, so code 303 covers failures
        /// while the stream objects are created.
        /// </summary>
        private async Task SendFileAsync(string filePath) {
            try {
                countBytesSent = true;
                bytesSent = 0;

                await TransferStreamAsync(new StreamAdapter(new FileUploadStream(filePath)), true);
            } catch (IOException ioError) {
                string message = "Could not open file: " + ApiException.ErrorMessage(ioError);
                throw new ApiException(303, message);
            }
        }

        /// <summary>
        /// Caller-supplied streams are not counted, and they are closed only when autoCloseStreams
        /// is set.
        /// </summary>
        private async Task SendStreamAsync(IAuthMethod stream) {
            countBytesSent = false;

            await TransferStreamAsync(stream, autoCloseStreams);
        }

        public async Task TransferStreamAsync(IAuthMethod stream, bool closeStream) {
            try {
                try {
                    if (!connection.IsBlocking() && this.GetTimeout() == 0) {
                        throw new ApiException(702, "This operation cannot be performed in a non-blocking manner.");
                    }

                    // timerStart 0 means no timer is running, so a timer the caller already
                    // started is left alone. The finally block undoes only a timer started here.
                    bool wasBlocking = timeout > 0 && timerStart == 0L;
                    if (wasBlocking) {
                        StartTimer();
                    }

                    try {
                        // A buffer size of 0 falls back to 65536 bytes. The loop ends when a read
                        // returns 0 or less.
                        byte[] buffer = new byte[(GetBufferSize() == 0) ? 65536 : GetBufferSize()];
                        int chunkLength;
                        
                        while ((chunkLength = await stream.ReadBytesAsync(buffer, 0, buffer.Length)) > 0) {
                            await SendDataAsync(buffer, 0, chunkLength, 1);
                            if (countBytesSent) {
                                bytesSent = bytesSent + chunkLength;
                            }
                        }
                    } finally {
                        if (wasBlocking) {
                            timerStart = 0L;
                            if (timeoutExpired) {
                                this.Interrupt();
                            }
                        }
                    }
                } catch (IOException readError) {
                    throw new ApiException(305, "Cannot read from stream: " + ApiException.ErrorMessage(readError));
                }
            } finally {
                // Errors while closing are ignored so that they do not replace the transfer's own
                // result.
                try {
                    if (closeStream && stream != null)
                        stream.CloseStream();
                } catch (IOException) { }
            }
        }

        private async Task AssignStreamAsync(IAuthMethod stream) {
            currentStream = stream;
        }

        private async Task WriteRangeAsync(byte[] data, int offset, int count) {
            // This is reset before the early return, so even an empty write leaves byte counting
            // off.
            countBytesSent = false;

            if (data == null || count == 0) {
                return;
            }

            if (connectionState != 2) {
                throw new ApiException(1117, "Action impossible while not connected.");
            }

            // Uses the same timer pattern as TransferStreamAsync.
            bool wasConnected = timeout > 0 && timerStart == 0L;
            if (wasConnected) {
                StartTimer();
            }

            try {
                await connection.WriteAsync(data, offset, count);
            } finally {
                if (wasConnected) {
                    timerStart = 0L;
                    if (timeoutExpired) {
                        this.Interrupt();
                    }
                }
            }
        }

        /// <summary>
        /// Always writes the whole array from index 0. The second argument is passed on as the
        /// per-chunk option and the third as the maximum chunk size.
        /// </summary>
        private async Task SendChunkAsync(byte[] data, int offset, int count) {
            await WriteChunksAsync(data, 0, data.Length, offset, count);
        }

        private async Task WriteChunksAsync(byte[] data, int offset, int remaining, int option, int maxChunk) {
            // For example, 10 bytes with maxChunk 4 are written as 4, 4 and 2. State 2 is checked
            // again before each piece is written.
            while (remaining > 0) {
                if (connectionState != 2) {
                    throw new ApiException(1117, "Action impossible while not connected.");
                }

                int chunkLength = remaining > maxChunk ? maxChunk : remaining;
                await connection.WriteChunkAsync(data, offset, chunkLength, option);

                offset += chunkLength;
                remaining -= chunkLength;
            }
        }
    }
}
