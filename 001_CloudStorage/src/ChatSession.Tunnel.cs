/*
 * Opens a connection through an HTTP proxy by sending a CONNECT request for remoteHost:remotePort
 * and reading the proxy's reply before handing the connection over to CompleteTunnelAsync. Three
 * request forms are built: one with optional Basic credentials, one with a precomputed
 * authorization header, and one with only a Host header. The last two set firewallState to 1.
 * ReadResponseAsync then works as a state machine over firewallState: 1 reads the status line, 2
 * reads headers, 7 reads a chunk size, 3 counts body bytes, 4 sends the digest CONNECT, 5 checks
 * the final status, and 6 is done. ReadFirewallResponseAsync is the simpler line-based reader,
 * which acts on the status line once the headers end.
 */
using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class ChatSession : IConnectionSettings, ICloudClient
	{
		private async Task FlushAsync(byte[] buffer, int timeout)
		{
			// Sends the whole buffer, like SendRangeAsync with offset 0 and the buffer's full
			// length.
			await SendCoreAsync(buffer, 0, buffer.Length, timeout, 65536);
		}

		private async Task SendRangeAsync(byte[] buffer, int offset, int count, int timeout)
		{
			await SendCoreAsync(buffer, offset, count, timeout, 65536);
		}

		private async Task InitializeTunnelAsync(int index)
		{
			await OpenConnectionAsync(index);
			// The proxy handshake starts only when bypassFirewall is false; otherwise the opened
			// connection is used as it is.
			if (!bypassFirewall)
			{
				await BeginFirewallAsync(CharsetHolder.Empty, 0, 0, false);
			}
		}

		private async Task ApplyLimitAsync(int limit)
		{
			// The new limit is stored before the handshake restarts.
			this.limit = limit;
			if (!bypassFirewall)
			{
				await BeginFirewallAsync(CharsetHolder.Empty, 0, 0, false);
			}
		}

		private async Task SendConnectRequestAsync()
		{
			string request = "CONNECT " + remoteHost + ":" + remotePort.ToString() + " HTTP/1.0\r\n";
			string proxyAuth = firewall.GetBasicCredentials();
			// An empty credential string leaves out the Proxy-Authorization header.
			if (proxyAuth.Length > 0)
			{
				request = request + "Proxy-Authorization: Basic " + proxyAuth + "\r\n";
			}

			request += GetCustomHeaders();
			await WriteAsync(StringUtil2.GetBytes(request));
			if (customHeaderBytes.Length != 0)
			{
				await WriteAsync(customHeaderBytes);
			}

			// HeaderEnd is written last, after any raw customHeaderBytes, to end the request
			// header block.
			await WriteAsync(CharsetHolder.HeaderEnd);
		}

		private async Task ReadFirewallResponseAsync(byte[] buffer, bool lineMode)
		{
			int length = buffer.Length;
			if (statusLine == null)
			{
				if (lineMode)
				{
					lineBuffer.Append(buffer, 0, buffer.Length);
					int lineEnd = lineBuffer.GetLength();
					// A trailing carriage return (13) is dropped from the stored status line, and
					// length is reduced too. For example, a 16-byte "HTTP/1.0 200 OK\r" is stored
					// and delivered as 15 bytes.
					if (lineBuffer.ByteAt(lineEnd - 1) == 13)
					{
						lineEnd--;
						length--;
					}

					statusLine = lineBuffer.ToArray(0, lineEnd);
				}
				else
				{
					lineBuffer.Add(buffer);
				}
			}
			else if (lineMode && (buffer.Length == 0 || buffer[0] == 13))
			{
				try
				{
					// Index 9 is the first status digit in "HTTP/1.x NNN". ASCII '2' (50)
					// completes the tunnel and '4' (52) fails; any other digit falls through
					// without action.
					if (statusLine[9] == 50)
					{
						await CompleteTunnelAsync();
					}
					else if (statusLine[9] == 52)
					{
						throw new ApiException(118, "Firewall error. " + StringUtil2.GetString(statusLine, charset) + ".");
					}
				}
				catch (Exception)
				{
					// Any failure, such as a status line shorter than ten bytes or an error from
					// CompleteTunnelAsync, is rethrown as error 118 with the status line text.
					throw new ApiException(118, "Firewall error. " + StringUtil2.GetString(statusLine, charset) + ".");
				}
			}

			// Every buffer is still passed to DeliverData, shortened only when a trailing carriage
			// return was removed.
			if (length == buffer.Length)
			{
				DeliverData(buffer);
			}
			else
			{
				DeliverData(StringUtil2.CopyOf(buffer, 0, length));
			}
		}

		private async Task SendRawAsync(byte[] buffer)
		{
			await connection.SendAsync(buffer);
		}

		private async Task SendDigestConnectAsync()
		{
			string digestResponse = BuildAuthorization(GetAuthScheme(), firewall.GetUser(), firewall.GetPassword(), GetTargetHost(), "");
			FireLog(2, GetAuthInfo(), "Info");
			string request = "CONNECT " + remoteHost + ":" + remotePort.ToString() + " HTTP/1.0\r\nProxy-Authorization: " + GetAuthScheme() + " " + digestResponse + "\r\nProxy-Connection: Keep-Alive\r\n" + GetCustomHeaders() + "\r\n";
			await WriteAsync(StringUtil2.GetBytes(request));
			if (customHeaderBytes.Length != 0)
			{
				await WriteAsync(customHeaderBytes);
			}

			// State 1 makes ReadResponseAsync treat the next reply as a status line.
			firewallState = 1;
		}

		private async Task SendHostConnectAsync()
		{
			string request = "CONNECT " + remoteHost + ":" + remotePort.ToString() + " HTTP/1.0\r\n" + "Host: " + remoteHost + ":" + remotePort.ToString() + "\r\nContent-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\n" + GetCustomHeaders() + "\r\n";
			await WriteAsync(StringUtil2.GetBytes(request));
			if (customHeaderBytes.Length != 0)
			{
				await WriteAsync(customHeaderBytes);
			}

			firewallState = 1;
		}

		private async Task ReadResponseAsync(byte[] buffer, bool isRetry)
		{
			responseBuffer.Add(buffer);
			// While the connection reports busy, data only builds up in responseBuffer; a retry
			// call parses it anyway.
			if (!isRetry && connection.IsBusy())
			{
				return;
			}

			string responseLine = "";
			int firstSpace = 0;
			int secondSpace = 0;
			string statusCode = "";
			string reason = "";
			int phase = firewallState;
			switch (phase)
			{
				case 1:
					responseLine = responseBuffer.ReadText();
					firstSpace = responseLine.IndexOf(" ", StringComparison.Ordinal);
					secondSpace = responseLine.IndexOf(" ", firstSpace + 1, StringComparison.Ordinal);
					statusCode = StringUtil2.Substring(responseLine, firstSpace + 1, secondSpace);
					reason = StringUtil2.SubstringFrom(responseLine, secondSpace + 1);
					// int.Parse throws on a non-numeric code, and that exception passes straight
					// to the caller.
					int statusNumber = int.Parse(statusCode.Trim());
					// A 401 or 407 means a challenge follows in the headers, while a 2xx means the
					// proxy accepted the request without further authentication.
					if (statusNumber != 401 && statusNumber != 407 && statusCode[0] != '2')
					{
						await CloseAsync(false, false);
						FireError(118, responseLine);
						string errorMessage = "Firewall error while attempting digest authentication. Expected 401 or 407 but got: " + statusNumber.ToString() + " " + reason;
						throw new ApiException(118, errorMessage);
					}

					responseBuffer.Clear();
					if (statusCode[0] == '2')
					{
						firewallState = 6;
						connection.SetLineMode(savedLineMode);
						connection.SetLineTerminator(savedLineTerminator);
						await CompleteTunnelAsync();
					}
					else
					{
						firewallState = 2;
					}
					break;
				case 2:
					responseLine = responseBuffer.ReadText();
					// A blank line ends the headers. A chunked body moves to state 7; otherwise
					// raw mode is set so state 3 can count body bytes. The empty line still goes
					// through the header checks below.
					if (responseLine.Length == 0)
					{
						if (chunked)
						{
							firewallState = 7;
							break;
						}

						firewallState = 3;
						connection.SetLineMode(false);
						connection.SetLineTerminator(CharsetHolder.Empty);
					}

					string headerName = HeaderParser.GetName(responseLine);
					string headerValue = HeaderParser.GetValue(responseLine);
					if (StringUtil2.EqualsIgnoreCase(headerName, "Content-Length"))
					{
						// Content-Length resets the byte count and turns off chunked mode, even if
						// Transfer-Encoding came earlier.
						contentLength = int.Parse(headerValue.Trim());
						bytesReceived = 0;
						chunked = false;
					}
					else if (StringUtil2.EqualsIgnoreCase(headerName, "Proxy-Authenticate"))
					{
						if (headerValue.ToLower(CultureInfo.InvariantCulture).Trim().StartsWith("digest", StringComparison.Ordinal))
						{
							digestAuth.ParseChallenge(headerValue);
						}
					}
					else if (StringUtil2.EqualsIgnoreCase(headerName, "Transfer-Encoding"))
					{
						if (headerValue.Length > 0 && StringUtil2.EqualsIgnoreCase(headerValue, "Chunked"))
						{
							chunked = true;
						}
					}
					break;
				case 7:
					try
					{
						// Chunk sizes are hexadecimal, so "1a" gives 26. A size of 0 marks the
						// last chunk and goes to state 4, which sends the authenticated request.
						contentLength = int.Parse(responseBuffer.ReadText().Trim(), NumberStyles.HexNumber);
						bytesReceived = 0;
						if (contentLength == 0)
						{
							connection.SetLineMode(false);
							connection.SetLineTerminator(CharsetHolder.Empty);
							firewallState = 4;
						}
						else
						{
							firewallState = 3;
						}
					}
					catch (Exception error)
					{
						throw new ApiException(118, "Failed to parse trunked length: " + ApiException.ErrorMessage(error));
					}
					break;
				case 3:
				case 4:
					// The body is counted only to skip past it. With contentLength 120 and reads
					// of 100 then 20, the second read reaches 120, sets state 4, and falls through
					// to send the request.
					if (phase == 3)
					{
						bytesReceived = bytesReceived + buffer.Length;
						if (!chunked && bytesReceived < contentLength)
						{
							break;
						}

						if (chunked)
						{
							if (bytesReceived < contentLength)
							{
								bytesReceived = bytesReceived + 2;
							}
							else
							{
								firewallState = 7;
							}
							break;
						}

						firewallState = 4;
					}

					// The response is computed from the challenge parsed in state 2 and the
					// firewall credentials, and state 5 then waits for the final status.
					digestAuth.SetCredentials(firewall.GetUser(), firewall.GetPassword());
					digestAuth.Compute("CONNECT", firewall.GetRequestUri(), CharsetHolder.Empty);
					string digestHeader = digestAuth.GetAuthorization();
					string request = "CONNECT " + GetTargetHost() + ":" + GetTargetPort().ToString() + " HTTP/1.0\r\nContent-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\nProxy-Authorization: " + digestHeader + "\r\n" + GetCustomHeaders() + "\r\n";
					await WriteAsync(StringUtil2.GetBytes(request));
					firewallState = 5;
					break;
				case 5:
					responseLine = responseBuffer.ReadText();
					firstSpace = responseLine.IndexOf(" ", StringComparison.Ordinal);
					secondSpace = responseLine.IndexOf(" ", firstSpace + 1, StringComparison.Ordinal);
					statusCode = StringUtil2.Substring(responseLine, firstSpace + 1, secondSpace);
					reason = StringUtil2.SubstringFrom(responseLine, secondSpace + 1);
					// Only a 2xx code lets the tunnel complete; anything else closes the
					// connection and throws error 118.
					if (statusCode[0] != '2')
					{
						await CloseAsync(false, false);
						FireError(118, lineBuffer.ReadText());
						string firewallMessage = "Firewall error after digest authentication. Expected a status code beginning with 2 but got: " + statusCode + " " + reason;
						throw new ApiException(118, firewallMessage);
					}

					responseBuffer.Clear();
					firewallState = 6;
					connection.SetLineMode(savedLineMode);
					connection.SetLineTerminator(savedLineTerminator);
					await CompleteTunnelAsync();
					break;
				case 6:
					break;
				default:
					break;
			}

			// The buffer is cleared after every pass, so each call parses only the data received
			// since the last one.
			responseBuffer.Clear();
		}
	}
}
