/*
 * Sends one HTTP request and reads its response over a session kept in this object.
 * SendRequestAsync connects if needed, sends the headers from Http3Session, then sends any post
 * data, upload stream or k body. It then handles events until the state field foj reaches 4, and
 * closes the request. WriteChunkedBodyAsync and WriteStreamBodyAsync copy a stream out in
 * buffer-sized pieces; the chunked writer adds chunk framing and the other hands pieces to
 * Http2Session. ReceiveResponseAsync reads status lines and then events while foj holds each
 * expected value, checks for a truncated body and fires the end-transfer events.
 */
using System;
using System.IO;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class HttpRequestSender : FormUploader
	{
		private async Task SendRequestAsync(string url, bool includeBody)
		{
			// fqz and fqs are cleared before each request, so nothing from an earlier exchange is
			// reused.
			fqz.Clear();
			fqs.Reset();
			if (!HasConnection())
			{
				Lq(url);
			}
			else
			{
				WriteInfo("Already Connected. Sending Request: " + url + " (HTTP " + HttpVersion + ") to " + ew());
			}

			// A nonempty fqn replaces url for everything below, including header building and the
			// Ln call.
			if (fqn.Length > 0)
			{
				url = fqn;
			}

			// The TLS check comes before any session call, so a plaintext URL fails with code 166
			// without the session's l() being awaited.
			if (!this.UsesTls()) throw new ApiException(166, "Plaintext URLs are not supported over HTTP/3.");
			if (!HasConnection())
			{
				await Http3Session.l();
				WriteDebug("Remote Host IP: " + Http3Session.M(), "Info");
			}

			bool uploading = false;
			long requestId = -1L;

			try
			{
				long uploadSize = 0L;
				if (includeBody && HasRequestBody())
				{
					// Upload size is GetUploadLength() plus the post data length. Example: GetUploadLength() = 1000 and postData of
					// 24 bytes gives 1024.
					uploadSize = GetUploadLength() + postData.Length;
				}

				ObjectList2 headers = await Http3Session.x(fox, url, frb ? fow : foz);
				requestId = Http3Session.S();
				c = await Ln(url);
				string headerText = "";
				// headers alternates names and values. With 4 entries the loop runs for i = 0 and
				// 2 and builds two "Name: value\r\n" lines.
				for (int i = 0; i < headers.Count; i += 2)
				{
					headerText = headerText + (string)headers[i] + ": " + (string)headers[i + 1] + "\r\n";
				}

				c = awn.Encode(headerText);
				WriteDebug("Sending Headers", "Info");
				if (LogLevel >= 3)
				{
					headerText = dL(headerText);
					WriteDebug(headerText, "RequestHeaders");
				}

				// A chunked upload from uploadStream counts as uploading even when no size is known.
				uploading = uploadSize > 0L || (ChunkedTransfer && uploadStream != null);
				// Passing !uploading tells the header send whether body writes follow on this
				// requestId.
				await Http3Session.I(requestId, headers, !uploading);
				if (uploading)
				{
					WriteVerbose("Upload Size: " + uploadSize, "Info");
					// Slot 0 is the one FireStartTransfer(0) reports on. For a chunked stream of
					// unknown size the total stays 0.
					transferCounters[0].total = uploadSize;
					ggu = 0L;
					if (RedirectLocation.Length == 0 || AlwaysFireTransferEvents) FireStartTransfer(0);
					if (postData.Length > 0)
					{
						WriteVerbose("Preparing PostData", "Info");
						// Post data always goes out before uploadStream or the k branch.
						await Http3Session.M(requestId, new BufferInputStream(postData), true);
					}

					if (uploadStream != null)
					{
						await Http3Session.M(requestId, uploadStream, this.AutoCloseStreams);
						if (this.AutoCloseStreams)
						{
							// uploadStream is dropped only when AutoCloseStreams says the stream was handed over for
							// disposal, so a stream that is kept can be reused.
							uploadStream = null;
						}
					}
					else if (this.k != null && this.k.Length > 0)
					{
						// This branch runs only when uploadStream is null and k is nonempty. An
						// IOException here becomes code 151.
						try
						{
							await Http3Session.M(requestId, new StreamAdapter(new FileUploadStream(this.k)), true);
						}
						catch (IOException ex)
						{
							throw new ApiException(ex, 151, "Cannot open AttachedFile: " + ApiException.ErrorMessage(ex));
						}
					}
				}
				else { if (AlwaysFireTransferEvents) FireStartTransfer(0); }

				WriteVerbose("Request Sent", "Info");
				await AcceptDataAsync(true);
				// Events are handled until foj is 4 or the connection is gone.
				while (HasConnection() && foj != 4)
				{
					await HandleNextEventAsync();
				}
			}
			catch (Exception ex)
			{
				// Every failure, including an ApiException raised above, calls Http3Session.n()
				// and is wrapped in a new ApiException.
				Http3Session.n();
				throw new ApiException(ex);
			}

			try
			{
				if (requestId >= 0)
				{
					await Http3Session.W(requestId);
				}

				if (!foo) await Http3Session.I();
				a();
			}
			finally
			{
				// This finally only guards the closing steps. A failure in the send block throws
				// before reaching it, so no end event fires for that case.
				if ((uploading && RedirectLocation.Length == 0) || AlwaysFireTransferEvents) FireEndTransfer(0);
			}
		}

		private async Task WriteChunkedBodyAsync(IAuthMethod stream, string fileName, bool disposeStream)
		{
			try
			{
				int count = 0;
				// The buffer is frd bytes only when chunking with frd > 0. Chunking with frd = 0
				// still uses 8192.
				byte[] buffer = ((!ChunkedTransfer || frd <= 0) ? new byte[8192] : new byte[frd]);
				WriteVerbose("Sending Body", "Info");
				// Each read becomes one chunk: the length in hex, the bytes, then a trailer. A
				// 300-byte read is sent as hex 12C plus CRLF, then the 300 bytes.
				while ((count = await stream.ReadBytesAsync(buffer, 0, buffer.Length)) > 0)
				{
					if (ChunkedTransfer)
					{
						if (LogLevel >= 3)
						{
							WriteDebug(StringUtil2.HexOf(count) + "\r\n", "RequestBody");
						}

						await this.p(StringUtil2.HexOf(count) + "\r\n", 1);
					}

					if (LogLevel >= 3)
					{
						WriteDebug(StringUtil2.RawSpan(buffer, 0, count), "RequestBody");
					}

					await this.J(buffer, 0, count, 2);
					if (ChunkedTransfer)
					{
						if (LogLevel >= 3)
						{
							WriteDebug("\r\n", "RequestBody");
						}

						await SendWholeAsync(CharsetHolder.awe, 1);
					}
				}
			}
			catch (Exception ex)
			{
				// A failure from any read or write in the loop is reported as code 151 naming
				// fileName.
				string text = "Cannot upload " + fileName + ": " + ApiException.ErrorMessage(ex);
				throw new ApiException(ex, 151, text);
			}
			finally
			{
				// The stream is closed on success and failure alike. An IOException on close is
				// ignored, so it cannot replace the upload result.
				if (disposeStream)
				{
					try
					{
						stream.CloseStream();
					}
					catch (IOException)
					{
					}
				}
			}
		}

		private async Task WriteStreamBodyAsync(IAuthMethod stream, string fileName, bool disposeStream)
		{
			try
			{
				WriteVerbose("Sending Body", "Info");
				int count = 0;
				// The buffer is sized by Http2Session.C(), so no write exceeds what Http2Session accepts at once.
				byte[] buffer = new byte[Http2Session.C()];
				// No framing is added here; each read goes to Http2Session.H as is.
				while ((count = await stream.ReadBytesAsync(buffer, 0, buffer.Length)) > 0)
				{
					if (LogLevel >= 3)
					{
						WriteDebug(StringUtil2.RawString(StringUtil2.Encode(8, buffer, 0, count, true)), "RequestBody");
					}

					await Http2Session.H(buffer, 0, count, false);
				}
			}
			catch (Exception ex)
			{
				string text = "Cannot upload " + fileName + ": " + ApiException.ErrorMessage(ex);
				throw new ApiException(ex, 151, text);
			}
			finally
			{
				if (disposeStream)
				{
					try
					{
						stream.CloseStream();
					}
					catch (IOException)
					{
					}
				}
			}
		}

		private async Task ReceiveResponseAsync(Exception pendingError)
		{
			try
			{
				Connection.SetReceiving(true);
				// foj starts at 0. If event handling sets it back to 0, the outer loop reads
				// another status line.
				foj = 0;
				await v(true, 0L);
				while (HasConnection() && foj == 0)
				{
					WriteVerbose("Response Received", "Info");
					ResponseStatus = await I(0, ew());
					try
					{
						string statusCode = LM(ResponseStatus);
						string reason = LO(ResponseStatus);
						R(tQ(), int.Parse(statusCode.Trim()), reason);
						WriteVerbose("Status Line: " + ResponseStatus, "Info");
					}
					catch (Exception)
					{
						// On a parse failure, the line is passed back with CRLF through V and
						// events are handled while foj stays 2. Then code 163 is thrown.
						foj = 2;
						fol = 1;
						JB(false);
						await V(StringUtil2.ToCharsetBytes(ResponseStatus + "\r\n", ew()), false);
						oE(CharsetHolder.awa);
						await AcceptDataAsync(true);
						while (HasConnection() && foj == 2)
						{
							await HandleNextEventAsync();
						}

						throw new ApiException(163, "Http protocol error. Cannot parse response code in \"" + ((ChatSession)this).h + "\".");
					}

					ResponseStatus = ((ChatSession)this).h;
					fqs.Reset();
					fqz.Clear();
					foj = 1;
					await AcceptDataAsync(true);
					while (HasConnection() && foj == 1)
					{
						await HandleNextEventAsync();
					}
				}

				// LastError is thrown only when no pendingError was passed in.
				if (pendingError == null && LastError != null)
				{
					throw LastError;
				}

				// Waits until foj is 3, or until ActiveAction is 3 and foj is 2.
				while (HasConnection() && !(foj == 3 || (ActiveAction == 3 && foj == 2)))
				{
					await HandleNextEventAsync();
				}

				// Any other BodyFraming value, or mode 1 with no bytes left, counts as a normal
				// end.
				if (foj != 3 && (ActiveAction != 3 || foj != 2))
				{
					// A closed connection with chunk state 2 or 3, or with bytes still expected
					// (BodyBytesLeft > 0) in mode 1, means the body was cut short.
					if (BodyFraming == 3 || BodyFraming == 2)
					{
						throw new ApiException(164, "Connection was closed before all chunked data was received. Chunked data is incomplete.");
					}

					if (BodyFraming == 1 && BodyBytesLeft > 0)
					{
						throw new ApiException(165, "Connection was closed before all data was received. Http response data is incomplete.");
					}
				}

				WriteVerbose("Transfer Complete", "Info");
				WriteInfo("Response: " + ResponseStatus + ", " + fon.ToString() + " Bytes Transferred");
				// pendingError surfaces only when no status line was kept. Otherwise the response
				// takes its place.
				if (pendingError != null && StringUtil2.IsNullOrEmpty(ResponseStatus))
				{
					throw new ApiException(pendingError);
				}

				a();
			}
			finally
			{
				await AcceptDataAsync(false);
				Connection.SetReceiving(false);
				// responseCode stays -1 when the status cannot be parsed, so neither 401 nor 407
				// matches.
				int responseCode = -1;
				try
				{
					responseCode = int.Parse(LM(ResponseStatus).Trim());
				}
				catch (Exception)
				{
				}

				// This runs even when the method exits by an exception, so 401 and 407 responses
				// still get an end event then.
				if ((responseCode == 401 || responseCode == 407) && RedirectLocation.Length == 0) FireEndTransfer(1);
			}

			// This is reached only when no exception escaped, and it is skipped while
			// RedirectLocation is set.
			if (RedirectLocation.Length == 0) FireEndTransfer(1);
		}
	}
}
