using System;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// One HTTP/2 request stream of an Http2ClientSession (RFC 7540): sends the request's HEADERS and DATA frames,
	/// reads the frames that arrive, answers SETTINGS and PING, keeps the receive windows open with WINDOW_UPDATE,
	/// and hands the response to HttpRequestSender as its response events (0 a header, 1 the status, 2 body bytes,
	/// 3 the end).
	/// </summary>
	internal sealed class ConnectionContext {
		private readonly Http2ClientSession session;
		private int streamId = 1;
		private readonly ByteBuffer3 inbound = new ByteBuffer3();
		private readonly ObjectList2 headerBlock = new ObjectList2();
		private bool responseEnded;
		private bool requestEnded;
		private int sendWindow = 65535;
		/// <summary>The header list of the HEADERS frame being written (HeaderField items).</summary>
		internal ObjectList2 gai = new ObjectList2();

		public ConnectionContext(Http2ClientSession session) {
			this.session = session;
		}

		/// <summary>The session of the stream.</summary>
		public Http2ClientSession Y() { return session; }
		/// <summary>The stream id.</summary>
		public void H(int id) { streamId = id; }

		/// <summary>The reason phrase of a status code ("Not Found" for 404).</summary>
		public static string q(int code) {
			string name = ((System.Net.HttpStatusCode)code).ToString();
			if (name == code.ToString()) return "";
			System.Text.StringBuilder phrase = new System.Text.StringBuilder();
			for (int i = 0; i < name.Length; i++) {
				if (i > 0 && char.IsUpper(name[i]) && !char.IsUpper(name[i - 1])) phrase.Append(' ');
				phrase.Append(name[i]);
			}
			return phrase.ToString();
		}

		/// <summary>Sends the request headers (a list of name, value, name, value ...); endStream when no body follows.</summary>
		public async Task g(ObjectList2 headers, bool endStream) {
			gai = new ObjectList2();
			for (int i = 0; i + 1 < headers.Count; i += 2) gai.Add(new HeaderField((string)headers[i], (string)headers[i + 1]));
			HeadersFrame frame = new HeadersFrame(this);
			frame.SetStreamId(streamId);
			frame.SetEndHeaders();
			if (endStream) frame.SetEndStream();
			requestEnded = endStream;
			responseEnded = false;
			await session.SendAll(frame.Serialize());
			session.TraceFrame("Send HTTP/2 Frame type is HeadersFrame(1).", "HTTP2");
		}

		/// <summary>Sends body bytes in DATA frames of at most the frame size; last ends the stream.</summary>
		public async Task U(byte[] data, int offset, int count, bool last) {
			int frameSize = Math.Max(1, session.DefaultFrameSize());
			do {
				int length = Math.Min(count, frameSize);
				DataFrame frame = new DataFrame();
				frame.SetStreamId(streamId);
				frame.SetData(data ?? CharsetHolder.awa, offset, length);
				if (last && length == count) {
					frame.SetEndStream();
					requestEnded = true;
				}
				await session.SendAll(frame.Serialize());
				sendWindow -= length;
				offset += length;
				count -= length;
			} while (count > 0);
		}

		/// <summary>Ends the connection: GOAWAY with no error.</summary>
		public async Task I() {
			await session.SendAll(new GoAwayFrame().Serialize());
			session.TraceFrame("Send HTTP/2 Frame type is GoAwayFrame(7).", "HTTP2");
		}

		/// <summary>The request is over: a request body left open is ended, and the stream's state is dropped.</summary>
		public async Task M() {
			if (!requestEnded) await U(CharsetHolder.awa, 0, 0, true);
			headerBlock.Clear();
			inbound.Reset();
		}

		/// <summary>Bytes received on the connection: every complete frame in them is handled.</summary>
		public async Task H(byte[] data, int count, bool isLine) {
			inbound.Append(data, 0, count);
			while (inbound.GetCount() >= 9) {
				byte[] all = inbound.ToArray();
				int length = (all[0] << 16) | (all[1] << 8) | all[2];
				if (all.Length < 9 + length) return;
				byte[] frameBytes = new byte[9 + length];
				Buffer.BlockCopy(all, 0, frameBytes, 0, frameBytes.Length);
				byte[] rest = new byte[all.Length - frameBytes.Length];
				Buffer.BlockCopy(all, frameBytes.Length, rest, 0, rest.Length);
				inbound.Reset();
				inbound.Append(rest);
				await HandleFrameAsync(frameBytes);
			}
		}

		private async Task HandleFrameAsync(byte[] frameBytes) {
			int type = frameBytes[3];
			int flags = frameBytes[4];
			int id = ((frameBytes[5] & 0x7F) << 24) | (frameBytes[6] << 16) | (frameBytes[7] << 8) | frameBytes[8];
			session.TraceFrame("Received HTTP/2 Frame type " + type + " on stream " + id + ".", "HTTP2");
			switch (type) {
				case 0: {
					DataFrame frame = new DataFrame();
					frame.Deserialize(frameBytes);
					byte[] body = frame.GetPayload() ?? CharsetHolder.awa;
					if (body.Length > 0) {
						await session.ForwardRequest(2, body);
						await SendWindowUpdateAsync(0, frameBytes.Length - 9);
						await SendWindowUpdateAsync(id, frameBytes.Length - 9);
					}
					if ((flags & 1) == 1) await EndResponseAsync();
					break;
				}
				case 1: {
					HeadersFrame frame = new HeadersFrame(this);
					frame.Deserialize(frameBytes);
					foreach (object header in frame.GetHeaders()) headerBlock.Add(header);
					if ((flags & 4) == 4) await DeliverHeadersAsync();
					if ((flags & 1) == 1) await EndResponseAsync();
					break;
				}
				case 9: {
					ContinuationFrame frame = new ContinuationFrame(this);
					frame.Deserialize(frameBytes);
					foreach (object header in frame.GetHeaders()) headerBlock.Add(header);
					if (frame.HasEndHeaders()) await DeliverHeadersAsync();
					break;
				}
				case 3: {
					RstStreamFrame frame = new RstStreamFrame();
					frame.Deserialize(frameBytes);
					responseEnded = true;
					throw new ApiException(151, "HTTP/2 stream " + id + " was reset by the server (error " + frame.GetErrorCode() + ").");
				}
				case 4: {
					if ((flags & 1) == 1) break;
					SettingsFrame frame = new SettingsFrame();
					frame.Deserialize(frameBytes);
					if (frame.GetHeaderTableSize() >= 0) session.MaxFrameSize(frame.GetHeaderTableSize());
					if (frame.GetInitialWindowSize() >= 0) {
						sendWindow = frame.GetInitialWindowSize();
						session.InitialSendWindow(frame.GetInitialWindowSize());
					}
					Http2Frame ack = new Http2Frame();
					ack.SetType(4);
					ack.SetFlags(1);
					ack.SetPayload(CharsetHolder.awa);
					await session.SendAll(ack.Serialize());
					break;
				}
				case 6: {
					PingFrame frame = new PingFrame();
					frame.Deserialize(frameBytes);
					if (frame.IsAck()) break;
					PingFrame pong = new PingFrame();
					pong.SetOpaqueData(frame.GetOpaqueData());
					pong.SetAck();
					await session.SendAll(pong.Serialize());
					break;
				}
				case 7: {
					GoAwayFrame frame = new GoAwayFrame();
					frame.Deserialize(frameBytes);
					if (!responseEnded && frame.GetLastStreamId() < streamId) {
						responseEnded = true;
						throw new ApiException(151, "The server ended the HTTP/2 connection (GOAWAY, error " + frame.GetErrorCode() + ").");
					}
					break;
				}
				case 8: {
					WindowUpdateFrame frame = new WindowUpdateFrame();
					frame.Deserialize(frameBytes);
					sendWindow += frame.GetWindowSizeIncrement();
					break;
				}
				default:
					break;
			}
		}

		/// <summary>The response headers, one event each, then the status event.</summary>
		private async Task DeliverHeadersAsync() {
			foreach (object item in headerBlock) {
				HeaderField header = (HeaderField)item;
				ObjectList2 pair = new ObjectList2();
				pair.Add(header.GetName());
				pair.Add(header.GetValue());
				await session.ForwardRequest(0, pair);
			}
			headerBlock.Clear();
			await session.ForwardRequest(1, null);
		}

		private async Task EndResponseAsync() {
			if (responseEnded) return;
			responseEnded = true;
			await session.ForwardRequest(3, null);
		}

		private async Task SendWindowUpdateAsync(int id, int increment) {
			if (increment <= 0) return;
			WindowUpdateFrame update = new WindowUpdateFrame();
			update.SetStreamId(id);
			update.SetWindowSizeIncrement(increment);
			await session.SendAll(update.Serialize());
		}
	}
}
