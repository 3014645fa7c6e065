/*
 * Holds the resumable bodies of the CodecOptions asynchronous codec operations. Each nested class
 * implements IAsyncStateMachine: MoveNext runs until an await is still pending, saves that awaiter
 * and a resume number in State, and when the Builder calls back it re-enters at the same point.
 * The operations are: decoding length-prefixed lines of four-character groups into bytes,
 * quoted-printable encoding with line breaks, quoted-printable decoding, hashing the input to a
 * raw or hex digest, and hex encoding and decoding of streams. Most read and write through the
 * owning instance's input, output and line-buffer fields. Failures reach the caller through
 * Builder.SetException, and several bodies first wrap them in ApiException.
 */
using System;
using System.Data;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace CloudStorage {
	internal sealed partial class CodecOptions : IConnectionSettings {
		private sealed partial class PendingStateMachine : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			/// <summary>
			/// State is -1 while running, 0 while waiting on a line write and 1 while waiting on a
			/// read, and -2 once finished. On a fresh start it resets Marker and Flag, then decodes
			/// one line per loop pass from the 63-byte window in Encoder.inputLine.
			/// </summary>
			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				global::System.Runtime.CompilerServices.TaskAwaiter aj;
				CodecOptions.PendingStateMachine al;
				global::System.Runtime.CompilerServices.TaskAwaiter<int> @as;
				global::System.Exception ay;
				try {
					// Runs only on the first entry, so a resumed call keeps the Marker and Flag
					// values gathered from earlier lines.
					if (aa != 0 && aa != 1) {
						Marker = 32767;
						this.Flag = false;
					}
					try {
						// A resumed call must enter the loop whatever the window holds. Otherwise
						// a line whose first byte is 96 (a zero-length line) ends decoding.
						while (aa == 0 || aa == 1 || this.Encoder.inputLine[0] != 96) {
							if (aa != 1) {
								if (aa != 0) {
									// The first byte of a line, minus 32, is the number of output
									// bytes. For example, 'M' (77) gives 45 bytes, which come from
									// 60 encoded characters.
									Length = this.Encoder.inputLine[0] - 32;
									// Marker holds the first line's length. Any later line shorter
									// than it sets Flag, which lets the loop stop at the next end
									// of input.
									if (Length < Marker) {
										if (Marker == 32767) {
											Marker = Length;
										}
										else {
											this.Flag = true;
										}
									}
									// Position 0 is the length byte, so the encoded characters
									// start at index 1.
									this.Encoder.inputIndex = 1;
									this.Encoder.outputIndex = 0;
									// Each pass turns four characters of 6 bits into three bytes.
									// With Length 45 that is 15 passes, which leave inputIndex at
									// 61. When Length is not a multiple of 3, up to two extra
									// bytes land in outputBuffer, but only Length bytes are
									// written.
									while (this.Encoder.outputIndex < Length) {
										Byte0 = this.Encoder.inputLine[this.Encoder.inputIndex++];
										// Byte 96 counts as the value 0. Any other character gives
										// its code minus 32.
										Byte0 = Byte0 == 96 ? 0 : Byte0 - 32;
										Byte1 = this.Encoder.inputLine[this.Encoder.inputIndex++];
										Byte1 = Byte1 == 96 ? 0 : Byte1 - 32;
										// First byte: all six bits of Byte0 followed by the top
										// two bits of Byte1. The next two lines put the remaining
										// bits together in the same way.
										this.Encoder.outputBuffer[this.Encoder.outputIndex++] = (byte)((Byte0 << 2) + (Byte1 >> 4));
										Byte2 = this.Encoder.inputLine[this.Encoder.inputIndex++];
										Byte2 = Byte2 == 96 ? 0 : Byte2 - 32;
										this.Encoder.outputBuffer[this.Encoder.outputIndex++] = (byte)((Byte1 << 4) + (Byte2 >> 2));
										Byte3 = this.Encoder.inputLine[this.Encoder.inputIndex++];
										Byte3 = Byte3 == 96 ? 0 : Byte3 - 32;
										this.Encoder.outputBuffer[this.Encoder.outputIndex++] = (byte)((Byte2 << 6) + Byte3);
									}
									// Exactly Length bytes of the decoded line are written,
									// whatever the group loop produced beyond that.
									aj = this.Encoder.output.WriteAsync(this.Encoder.outputBuffer, 0, Length).GetAwaiter();
									if (!aj.IsCompleted) {
										this.State = (aa = 0);
										this.LineAwaiter = aj;
										al = this;
										this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.PendingStateMachine>(ref aj, ref al);
										return;
									}
								}
								else {
									aj = this.LineAwaiter;
									this.LineAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
									this.State = (aa = -1);
								}
								aj.GetResult();
								// The line terminator after the last group is skipped, whether it
								// is LF or CRLF, so inputIndex points at the next line's length
								// byte.
								if (this.Encoder.inputLine[this.Encoder.inputIndex] == 10) {
									this.Encoder.inputIndex = this.Encoder.inputIndex + 1;
								}
								else if (this.Encoder.inputLine[this.Encoder.inputIndex] == 13 && this.Encoder.inputLine[this.Encoder.inputIndex + 1] == 10) {
									this.Encoder.inputIndex = this.Encoder.inputIndex + 2;
								}
								// The unconsumed tail of the window is moved to the front. The
								// read below then refills only the inputIndex bytes that were
								// freed at the end.
								if (this.Encoder.inputIndex < 63) {
									Array.Copy(this.Encoder.inputLine, this.Encoder.inputIndex, this.Encoder.inputLine, 0, 63 - this.Encoder.inputIndex);
								}
								// Reads inputIndex bytes into offset 63 - inputIndex. After a
								// 60-character line plus CRLF, inputIndex is 63, so a whole new
								// window is requested at offset 0.
								@as = this.Encoder.input.ReadAsync(this.Encoder.inputLine, 63 - this.Encoder.inputIndex, this.Encoder.inputIndex).GetAwaiter();
								if (!@as.IsCompleted) {
									this.State = (aa = 1);
									this.ReadAwaiter = @as;
									al = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<int>, CodecOptions.PendingStateMachine>(ref @as, ref al);
									return;
								}
							}
							else {
								@as = this.ReadAwaiter;
								this.ReadAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter<int>);
								this.State = (aa = -1);
							}
							// The read can return fewer bytes than asked for. The rest of the
							// window is then requested again until it is full or the input ends.
							this.Limit = @as.GetResult();
							this.Count = this.Limit;
							this.Encoder.OnBytesRead();
							// Short reads shrink the gap: if inputIndex is 62 and 40 bytes arrive,
							// inputIndex becomes 22 and the next read targets offset 41.
							while (this.Count > 0 && this.Count < this.Encoder.inputIndex) {
								this.Encoder.inputIndex = this.Encoder.inputIndex - this.Count;
								@as = this.Encoder.input.ReadAsync(this.Encoder.inputLine, 63 - this.Encoder.inputIndex, this.Encoder.inputIndex).GetAwaiter();
								if (!@as.IsCompleted) {
									this.State = (aa = 1);
									this.ReadAwaiter = @as;
									al = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<int>, CodecOptions.PendingStateMachine>(ref @as, ref al);
									return;
								}
								this.Limit = @as.GetResult();
								this.Count = this.Limit;
								this.Encoder.OnBytesRead();
							}
							// The first time input runs out, Flag is set and one more line is
							// decoded from what is left in the window. A second end of input, or
							// the first one after a shorter line was seen, stops the loop.
							if (this.Count <= 0) {
								if (this.Flag) {
									break;
								}
								this.Flag = true;
							}
						}
					}
					catch (global::System.Exception dx) {
						ay = dx;
						this.CaughtError = ay;
						// Any failure inside the decoding loop, including an index past the
						// window, is recorded in CaughtError and reported as ApiException code 1.
						throw new ApiException(1, "Protocol error.");
					}
				}
				catch (global::System.Exception dz) {
					ay = dz;
					this.State = -2;
					this.Builder.SetException(ay);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			/// <summary>
			/// The Builder is used directly from the fields, so there is nothing to store here.
			/// </summary>
			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Ends the current line in the owner's outputBuffer with CRLF and writes it, switching to
		/// the other of the two outputBuffers for the next line. If the line runs past 76 bytes, a
		/// soft break ('=' then CRLF) is inserted, and the overflow is carried over to start the
		/// next line.
		/// </summary>
		private sealed class SoftBreakWriter : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			public CodecOptions Owner;

			/// <summary>
			/// Number of bytes that are written: it is the break position first, then grows by the
			/// bytes appended after it.
			/// </summary>
			private int Index;

			/// <summary>
			/// The spare buffer, which becomes outputBuffer once the write completes.
			/// </summary>
			private byte[] SavedBuffer;

			private int Scan;

			private byte LastByte;

			private global::System.Runtime.CompilerServices.TaskAwaiter WriteAwaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				try {
					global::System.Runtime.CompilerServices.TaskAwaiter an;
					if (aa != 0) {
						// Default break position when the scan finds no '=' near the end of the
						// line.
						this.Index = 75;
						// bufferIndex alternates between 0 and 1. The buffer being written and the
						// buffer receiving the carried-over tail are therefore never the same
						// array.
						this.Owner.bufferIndex = 1 - this.Owner.bufferIndex;
						this.SavedBuffer = this.Owner.outputBuffers[this.Owner.bufferIndex];
						if (this.Owner.outputIndex > 76) {
							// The line breaks before an '=' found between position 73 and three
							// bytes from the end, so an escape sequence is not split. For example,
							// with outputIndex 78 and '=' at 74, Index is 74 and the four bytes
							// from 74 onward move to the next line.
							for (this.Scan = 73; this.Scan < this.Owner.outputIndex - 2; this.Scan++) {
								if (this.Owner.outputBuffer[this.Scan] == 61) {
									this.Index = this.Scan;
									break;
								}
							}
							// outputIndex now holds the length of the carried-over tail, which is
							// where the next line continues.
							this.Owner.outputIndex = this.Owner.outputIndex - this.Index;
							Array.Copy(this.Owner.outputBuffer, this.Index, this.SavedBuffer, 0, this.Owner.outputIndex);
							// The soft-break marker overwrites the first moved byte in this
							// buffer; the tail's copy in SavedBuffer keeps that byte. The line
							// written is then 74 + '=' + CRLF = 77 bytes in the example above.
							this.Owner.outputBuffer[this.Index++] = 61;
						}
						else if (this.Owner.outputIndex > 0) {
							// A line of 76 bytes or fewer is a hard break: it ends in full, and
							// the next line starts empty.
							this.Index = this.Owner.outputIndex;
							this.Owner.outputIndex = 0;
							this.LastByte = this.Owner.outputBuffer[this.Index - 1];
							// A trailing space (32) or tab (9) is rewritten as '=' plus two hex
							// digits, so it survives the line end. This makes the line two bytes
							// longer.
							if (this.LastByte == 32 || this.LastByte == 9) {
								this.Owner.outputBuffer[this.Index - 1] = 61;
								this.Owner.outputBuffer[this.Index++] = (byte)CodecOptions.HexDigits[this.LastByte >> 4 & 15];
								this.Owner.outputBuffer[this.Index++] = (byte)CodecOptions.HexDigits[this.LastByte & 15];
							}
						}
						else {
							// With nothing buffered, only the CRLF is written.
							this.Index = 0;
						}
						this.Owner.outputBuffer[this.Index++] = 13;
						this.Owner.outputBuffer[this.Index++] = 10;
						an = this.Owner.output.WriteAsync(this.Owner.outputBuffer, 0, this.Index).GetAwaiter();
						if (!an.IsCompleted) {
							this.State = (aa = 0);
							this.WriteAwaiter = an;
							CodecOptions.SoftBreakWriter ap = this;
							this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.SoftBreakWriter>(ref an, ref ap);
							return;
						}
					}
					else {
						an = this.WriteAwaiter;
						this.WriteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (aa = -1);
					}
					an.GetResult();
					// The swap happens only after a successful write. If the write fails,
					// outputBuffer still refers to the buffer just written.
					this.Owner.outputBuffer = this.SavedBuffer;
				}
				catch (global::System.Exception ar) {
					this.State = -2;
					this.SavedBuffer = null;
					this.Builder.SetException(ar);
					return;
				}
				this.State = -2;
				this.SavedBuffer = null;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Reads the owner's input one byte at a time and writes quoted-printable text. Bytes that
		/// IsSafeChar accepts are copied as they are; every other byte becomes '=' plus two hex
		/// digits. CRLF pairs in the input end the line through FlushLineAsync, and lines are also
		/// flushed once they exceed 76 bytes.
		/// </summary>
		private sealed class QuotedPrintableEncoder : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			public CodecOptions Owner;

			private int Current;

			/// <summary>
			/// One byte of lookahead, read after a CR. The value 10 is the marker for "nothing
			/// held", so a fresh byte is read next.
			/// </summary>
			private int Pending;

			private global::System.Runtime.CompilerServices.TaskAwaiter Awaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				CodecOptions.QuotedPrintableEncoder aj;
				try {
					global::System.Runtime.CompilerServices.TaskAwaiter ah = default(global::System.Runtime.CompilerServices.TaskAwaiter);
					// State 2 means the final write of the leftover line is pending. That path
					// skips the loop and only collects the write's result.
					bool flushing = aa == 2;
					if (flushing) {
						ah = this.Awaiter;
						this.Awaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (aa = -1);
					}
					else {
						if (aa != 0 && aa != 1) {
							// Runs only on the first entry: it primes Current and starts with an
							// empty line buffer.
							this.Current = this.Owner.input.ReadByte();
							this.Pending = 10;
							this.Owner.outputIndex = 0;
						}
						while (aa == 0 || aa == 1 || this.Current != -1) {
							// Resumed after a hard-break flush for CRLF: the next byte is read and
							// the loop starts over, without encoding anything.
							if (aa == 0) {
								ah = this.Awaiter;
								this.Awaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
								this.State = (aa = -1);
								ah.GetResult();
								this.Current = this.Owner.input.ReadByte();
								this.Owner.OnBytesRead();
								continue;
							}
							// Resumed after a length flush: the byte was already encoded, so
							// execution goes straight on to fetching the next byte.
							if (aa == 1) {
								ah = this.Awaiter;
								this.Awaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
								this.State = (aa = -1);
								ah.GetResult();
							}
							else {
								// A CR is only a line break when LF follows it. Otherwise the CR
								// is encoded like any other byte, and the byte read after it is
								// kept in Pending.
								if (this.Current == 13) {
									this.Pending = this.Owner.input.ReadByte();
									if (this.Pending == 10) {
										this.Owner.OnBytesRead();
										ah = this.Owner.FlushLineAsync().GetAwaiter();
										if (!ah.IsCompleted) {
											this.State = (aa = 0);
											this.Awaiter = ah;
											aj = this;
											this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.QuotedPrintableEncoder>(ref ah, ref aj);
											return;
										}
										ah.GetResult();
										this.Current = this.Owner.input.ReadByte();
										this.Owner.OnBytesRead();
										continue;
									}
								}
								// An escaped byte adds three bytes. Because the length check
								// follows every byte, a line can reach 79 bytes before it is
								// flushed.
								if (CodecOptions.IsSafeChar(this.Current)) {
									this.Owner.outputBuffer[this.Owner.outputIndex++] = (byte)this.Current;
								}
								else {
									// For example, the byte 61 ('=') itself is written as '='
									// followed by the two digits for 3 and 13 from HexDigits.
									this.Owner.outputBuffer[this.Owner.outputIndex++] = 61;
									this.Owner.outputBuffer[this.Owner.outputIndex++] = (byte)CodecOptions.HexDigits[this.Current >> 4 & 15];
									this.Owner.outputBuffer[this.Owner.outputIndex++] = (byte)CodecOptions.HexDigits[this.Current & 15];
								}
								// Past 76 bytes, FlushLineAsync ends the line and leaves any
								// carried-over bytes in outputIndex.
								if (this.Owner.outputIndex > 76) {
									ah = this.Owner.FlushLineAsync().GetAwaiter();
									if (!ah.IsCompleted) {
										this.State = (aa = 1);
										this.Awaiter = ah;
										aj = this;
										this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.QuotedPrintableEncoder>(ref ah, ref aj);
										return;
									}
									ah.GetResult();
								}
							}
							// A held lookahead byte is used before the input is read again. If it
							// is -1 (input ended right after a CR), the loop ends.
							if (this.Pending == 10) {
								this.Current = this.Owner.input.ReadByte();
							}
							else {
								this.Current = this.Pending;
							}
							this.Owner.OnBytesRead();
							this.Pending = 10;
						}
						// What remains after the input ends is written without a line terminator.
						if (this.Owner.outputIndex > 0) {
							ah = this.Owner.output.WriteAsync(this.Owner.outputBuffer, 0, this.Owner.outputIndex).GetAwaiter();
							if (!ah.IsCompleted) {
								this.State = (aa = 2);
								this.Awaiter = ah;
								aj = this;
								this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.QuotedPrintableEncoder>(ref ah, ref aj);
								return;
							}
							flushing = true;
						}
					}
					if (flushing) {
						ah.GetResult();
					}
				}
				catch (global::System.Exception ax) {
					this.State = -2;
					this.Builder.SetException(ax);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Waits for the owner's FlushAsync, called with false, and passes on its result or
		/// failure.
		/// </summary>
		private sealed class FlushOperation : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			public CodecOptions Owner;

			private global::System.Runtime.CompilerServices.TaskAwaiter Awaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				try {
					global::System.Runtime.CompilerServices.TaskAwaiter ab;
					if (aa != 0) {
						ab = this.Owner.FlushAsync(false).GetAwaiter();
						if (!ab.IsCompleted) {
							this.State = (aa = 0);
							this.Awaiter = ab;
							CodecOptions.FlushOperation ad = this;
							this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.FlushOperation>(ref ab, ref ad);
							return;
						}
					}
					else {
						ab = this.Awaiter;
						this.Awaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (aa = -1);
					}
					ab.GetResult();
				}
				catch (global::System.Exception af) {
					this.State = -2;
					this.Builder.SetException(af);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Decodes quoted-printable bytes from the owner's input to its output. Bytes other than
		/// '=' pass through unchanged. "=XY" with two hex digits gives one byte, and "=" followed
		/// by CRLF is a soft break that produces nothing. Malformed escapes either raise
		/// ApiException code 1 or, when Lenient is set, are copied out literally.
		/// </summary>
		private sealed class QuotedPrintableDecoder : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			/// <summary>
			/// When true, malformed escapes are written out as they appear in the input instead of
			/// failing the operation.
			/// </summary>
			public bool Lenient;

			public CodecOptions Owner;

			private int Current;

			/// <summary>
			/// Two-byte holding area. It receives either the CRLF after "==" or the two digits of
			/// an escape.
			/// </summary>
			private byte[] Pair;

			private int Next;

			private int Received;

			private int ReadResult;

			private object Caught;

			private int ErrorFlag;

			private ApiException ProtocolError;

			private int Decoded;

			private global::System.Runtime.CompilerServices.TaskAwaiter<int> ReadAwaiter;

			private global::System.Runtime.CompilerServices.TaskAwaiter WriteAwaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				CodecOptions.QuotedPrintableDecoder al;
				try {
					// State 0 waits on the read after "==", 1 on a lenient write of a bad "=="
					// sequence, and 2 on the final lenient write at end of input.
					if (aa != 0 && aa != 1 && aa != 2) {
						this.Pair = new byte[2];
					}
					while (true) {
						if (aa == 2) {
							global::System.Runtime.CompilerServices.TaskAwaiter tail = this.WriteAwaiter;
							this.WriteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (aa = -1);
							tail.GetResult();
							break;
						}
						if (aa == 1) {
							global::System.Runtime.CompilerServices.TaskAwaiter pairWrite = this.WriteAwaiter;
							this.WriteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (aa = -1);
							pairWrite.GetResult();
							continue;
						}
						global::System.Runtime.CompilerServices.TaskAwaiter<int> aj = default(global::System.Runtime.CompilerServices.TaskAwaiter<int>);
						bool readPair;
						if (aa == 0) {
							aj = this.ReadAwaiter;
							this.ReadAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter<int>);
							this.State = (aa = -1);
							readPair = true;
						}
						else {
							// End of input between escapes ends decoding normally.
							this.Current = this.Owner.input.ReadByte();
							if (this.Current == -1) {
								break;
							}
							this.Owner.OnBytesRead();
							if (this.Current != 61) {
								this.Owner.output.Write(this.Current);
								continue;
							}
							this.Next = 0;
							// An '=' that is the last byte of the input ends decoding, and nothing
							// is written for it.
							this.Next = this.Owner.input.ReadByte();
							if (this.Next == -1) {
								break;
							}
							this.Owner.OnBytesRead();
							// "==" is taken as an escape start followed by a soft break: exactly
							// CRLF must follow, and the two hex digits come after it. For example,
							// "==\r\n41" decodes to the byte 0x41.
							readPair = this.Next == 61;
							if (readPair) {
								aj = this.Owner.input.ReadBlockAsync(this.Pair).GetAwaiter();
								if (!aj.IsCompleted) {
									this.State = (aa = 0);
									this.ReadAwaiter = aj;
									al = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<int>, CodecOptions.QuotedPrintableDecoder>(ref aj, ref al);
									return;
								}
							}
						}
						if (readPair) {
							this.ReadResult = aj.GetResult();
							this.Received = this.ReadResult;
							this.Owner.OnBytesRead();
							this.ErrorFlag = 0;
							try {
								// Fewer than two bytes after "==", anything other than CRLF, or
								// end of input after the CRLF, all count as protocol errors.
								if (this.Received != 2) {
									throw new ApiException(1, "Protocol error.");
								}
								if (this.Pair[0] == 13 && this.Pair[1] == 10) {
									this.Next = this.Owner.input.ReadByte();
									if (this.Next == -1) {
										throw new ApiException(1, "Protocol error.");
									}
									this.Owner.OnBytesRead();
								}
								else {
									throw new ApiException(1, "Protocol error.");
								}
							}
							catch (ApiException @as) {
								this.Caught = @as;
								this.ErrorFlag = 1;
							}
							if (this.ErrorFlag == 1) {
								this.ProtocolError = (ApiException)this.Caught;
								// Only code-1 errors are forgiven in lenient mode. Otherwise the
								// caught error is rethrown and ends the operation.
								if (!(this.Lenient && this.ProtocolError.GetCode() == 1)) {
									throw this.ProtocolError;
								}
								// In lenient mode the '=', the second '=' and the bytes received
								// for Pair are copied out literally, and decoding continues with
								// the next byte.
								this.Owner.output.Write(this.Current);
								this.Owner.output.Write(this.Next);
								global::System.Runtime.CompilerServices.TaskAwaiter aw = this.Owner.output.WriteAsync(this.Pair, 0, this.Received).GetAwaiter();
								if (!aw.IsCompleted) {
									this.State = (aa = 1);
									this.WriteAwaiter = aw;
									al = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.QuotedPrintableDecoder>(ref aw, ref al);
									return;
								}
								aw.GetResult();
								continue;
							}
							this.Caught = null;
						}
						// On the normal path Next holds the first digit. After "==\r\n" it holds
						// the byte that followed the CRLF.
						this.Pair[0] = (byte)this.Next;
						this.Next = this.Owner.input.ReadByte();
						// Input that ends after "=X" fails in strict mode. In lenient mode "=" and
						// X are written and decoding stops.
						if (this.Next == -1) {
							if (!this.Lenient) {
								throw new ApiException(1, "Protocol error.");
							}
							this.Owner.output.Write(StringUtil2.GetBytes("="));
							global::System.Runtime.CompilerServices.TaskAwaiter az = this.Owner.output.WriteAsync(this.Pair, 0, 1).GetAwaiter();
							if (!az.IsCompleted) {
								this.State = (aa = 2);
								this.WriteAwaiter = az;
								al = this;
								this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.QuotedPrintableDecoder>(ref az, ref al);
								return;
							}
							az.GetResult();
							break;
						}
						this.Pair[1] = (byte)this.Next;
						this.Owner.OnBytesRead();
						// "=" followed by CRLF is a soft line break and is dropped from the
						// output.
						if (this.Pair[0] == 13 && this.Pair[1] == 10) {
							continue;
						}
						// Both bytes must be 0-9, A-F or a-f; any other pair is not a valid
						// escape.
						if (((this.Pair[0] >= 48 && this.Pair[0] <= 57) || (this.Pair[0] >= 65 && this.Pair[0] <= 70) || (this.Pair[0] >= 97 && this.Pair[0] <= 102)) && ((this.Pair[1] >= 48 && this.Pair[1] <= 57) || (this.Pair[1] >= 65 && this.Pair[1] <= 70) || (this.Pair[1] >= 97 && this.Pair[1] <= 102))) {
							// Subtracting 87, 55 or 48 maps 'a', 'A' and '0' to 10, 10 and 0. For
							// example, "3D" gives (3 << 4) | 13 = 61.
							this.Decoded = (byte)((this.Pair[0] - ((this.Pair[0] > 96) ? 87 : ((this.Pair[0] > 64) ? 55 : 48))) << 4 & 240);
							this.Decoded |= (byte)((this.Pair[1] - ((this.Pair[1] > 96) ? 87 : ((this.Pair[1] > 64) ? 55 : 48))) & 15);
							this.Owner.output.Write(this.Decoded);
						}
						else if (this.Lenient) {
							// A bad pair in lenient mode is copied out as '=' plus both bytes,
							// unchanged.
							this.Owner.output.Write(StringUtil2.GetBytes("="));
							this.Owner.output.Write(this.Pair);
						}
						else {
							throw new ApiException(1, "Protocol error.");
						}
					}
				}
				catch (global::System.Exception bo) {
					this.State = -2;
					this.Pair = null;
					this.Builder.SetException(bo);
					return;
				}
				this.State = -2;
				this.Pair = null;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Builds a hash algorithm from Text, hashes the whole underlying input stream, and writes
		/// the digest to the output. The digest is written as text from ToHex when hexOutput is set
		/// and as raw bytes otherwise.
		/// </summary>
		private sealed class StringEncoder : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			public string Text;

			public CodecOptions Owner;

			private HashAlgorithm Hasher;

			private byte[] Data;

			private byte[] Bytes;

			private byte[] Transformed;

			private global::System.Exception Error;

			private global::System.Runtime.CompilerServices.TaskAwaiter<byte[]> ByteAwaiter;

			private global::System.Runtime.CompilerServices.TaskAwaiter WriteAwaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				global::System.Runtime.CompilerServices.TaskAwaiter<byte[]> ab;
				CodecOptions.StringEncoder ad;
				global::System.Runtime.CompilerServices.TaskAwaiter ah;
				global::System.Exception al;
				try {
					try {
						if (aa != 1 && aa != 2) {
							if (aa == 0) {
								ab = this.ByteAwaiter;
								this.ByteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter<byte[]>);
								this.State = (aa = -1);
							}
							else {
								// Text selects the algorithm via
								// Base64Decoder.CreateHashAlgorithm; any failure there is wrapped
								// by the catch below.
								this.Hasher = Base64Decoder.CreateHashAlgorithm(this.Text);
								// The digest is computed over input.BaseStream, not through the
								// owner's input reader.
								ab = DigestHelper.ComputeHashAsync(this.Hasher, this.Owner.input.BaseStream).GetAwaiter();
								if (!ab.IsCompleted) {
									this.State = (aa = 0);
									this.ByteAwaiter = ab;
									ad = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<byte[]>, CodecOptions.StringEncoder>(ref ab, ref ad);
									return;
								}
							}
							this.Bytes = ab.GetResult();
							this.Data = this.Bytes;
							this.Bytes = null;
							// upperCase chooses the letter case of the hex digits.
							if (this.Owner.hexOutput) {
								this.Transformed = CodecOptions.ToHex(this.Data, this.Owner.upperCase);
								ah = this.Owner.output.WriteAsync(this.Transformed, 0, this.Transformed.Length).GetAwaiter();
								if (!ah.IsCompleted) {
									this.State = (aa = 1);
									this.WriteAwaiter = ah;
									ad = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.StringEncoder>(ref ah, ref ad);
									return;
								}
							}
							else {
								ah = this.Owner.output.WriteAsync(this.Data, 0, this.Data.Length).GetAwaiter();
								if (!ah.IsCompleted) {
									this.State = (aa = 2);
									this.WriteAwaiter = ah;
									ad = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.StringEncoder>(ref ah, ref ad);
									return;
								}
							}
						}
						else {
							ah = this.WriteAwaiter;
							this.WriteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
							this.State = (aa = -1);
						}
						// Both write branches resume here. States 1 and 2 differ only in which
						// write was pending.
						ah.GetResult();
						this.Transformed = null;
						this.Hasher = null;
						this.Data = null;
					}
					catch (global::System.Exception bn) {
						al = bn;
						this.Error = al;
						// Every failure, whether in hashing or in writing, reaches the caller as
						// an ApiException wrapping the original exception.
						throw new ApiException(this.Error);
					}
				}
				catch (global::System.Exception bo) {
					al = bo;
					this.State = -2;
					this.Builder.SetException(al);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Copies the owner's input to its output as hex text, 4096 bytes at a time, until a read
		/// returns zero or less.
		/// </summary>
		private sealed class StreamCopier : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			public CodecOptions Owner;

			private byte[] Buffer;

			private byte[] Output;

			private int Length;

			private int ReadCount;

			private global::System.Exception Error;

			private global::System.Runtime.CompilerServices.TaskAwaiter WriteAwaiter;

			private global::System.Runtime.CompilerServices.TaskAwaiter<int> ReadAwaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				global::System.Runtime.CompilerServices.TaskAwaiter ab;
				CodecOptions.StreamCopier ad;
				global::System.Runtime.CompilerServices.TaskAwaiter<int> ah;
				global::System.Exception al;
				try {
					try {
						if (aa != 0 && aa != 1) {
							this.Buffer = new byte[4096];
							// Each input byte becomes two characters, so the output buffer is
							// twice the size of the read buffer.
							this.Output = new byte[this.Buffer.Length * 2];
							this.Length = 0;
						}
						while (true) {
							if (aa == 1) {
								ah = this.ReadAwaiter;
								this.ReadAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter<int>);
								this.State = (aa = -1);
							}
							else {
								if (aa == 0) {
									ab = this.WriteAwaiter;
									this.WriteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
									this.State = (aa = -1);
									ab.GetResult();
								}
								ah = this.Owner.input.ReadAsync(this.Buffer, 0, this.Buffer.Length).GetAwaiter();
								if (!ah.IsCompleted) {
									this.State = (aa = 1);
									this.ReadAwaiter = ah;
									ad = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<int>, CodecOptions.StreamCopier>(ref ah, ref ad);
									return;
								}
							}
							this.ReadCount = ah.GetResult();
							this.Length = this.ReadCount;
							// A read of zero bytes, or a negative count, ends the copy.
							if (this.Length <= 0) {
								break;
							}
							this.Owner.OnBytesRead();
							// HexEncode returns the number of characters produced, which is the
							// count written. For a full 4096-byte read it should be 8192.
							this.Length = CodecOptions.HexEncode(this.Buffer, 0, this.Output, 0, this.Length, this.Owner.upperCase);
							ab = this.Owner.output.WriteAsync(this.Output, 0, this.Length).GetAwaiter();
							if (!ab.IsCompleted) {
								this.State = (aa = 0);
								this.WriteAwaiter = ab;
								ad = this;
								this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.StreamCopier>(ref ab, ref ad);
								return;
							}
							ab.GetResult();
						}
						this.Buffer = null;
						this.Output = null;
					}
					catch (global::System.Exception bc) {
						al = bc;
						this.Error = al;
						throw new ApiException(this.Error);
					}
				}
				catch (global::System.Exception bl) {
					al = bl;
					this.State = -2;
					this.Builder.SetException(al);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Waits for TransferAsync to move the owner's input to its output, with the owner passed
		/// in, and passes on its result or failure.
		/// </summary>
		private sealed class CompleteOperation : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			public CodecOptions Owner;

			private global::System.Runtime.CompilerServices.TaskAwaiter Awaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				try {
					global::System.Runtime.CompilerServices.TaskAwaiter ab;
					if (aa != 0) {
						ab = CodecOptions.TransferAsync(this.Owner.input, this.Owner.output, this.Owner).GetAwaiter();
						if (!ab.IsCompleted) {
							this.State = (aa = 0);
							this.Awaiter = ab;
							CodecOptions.CompleteOperation ad = this;
							this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.CompleteOperation>(ref ab, ref ad);
							return;
						}
					}
					else {
						ab = this.Awaiter;
						this.Awaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
						this.State = (aa = -1);
					}
					ab.GetResult();
				}
				catch (global::System.Exception af) {
					this.State = -2;
					this.Builder.SetException(af);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

		/// <summary>
		/// Reads hex text from Source in blocks of up to 4096 bytes, turns each block into bytes
		/// and writes them to Target, until a read returns zero or less.
		/// </summary>
		private sealed class HexDecoder : global::System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;

			public global::System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;

			/// <summary>
			/// Source and Target are used instead of the owner's streams. Owner serves only for the
			/// OnBytesRead notification.
			/// </summary>
			public IAuthMethod Source;

			public IAuthMethod Target;

			public CodecOptions Owner;

			private int Length;

			private byte[] HexBuffer;

			private byte[] Bytes;

			private int Count;

			private int ReadCount;

			private global::System.Exception Error;

			private global::System.Runtime.CompilerServices.TaskAwaiter WriteAwaiter;

			private global::System.Runtime.CompilerServices.TaskAwaiter<int> ReadAwaiter;

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext()
			{
				int aa = this.State;
				global::System.Runtime.CompilerServices.TaskAwaiter af;
				CodecOptions.HexDecoder ah;
				global::System.Runtime.CompilerServices.TaskAwaiter<int> al;
				global::System.Exception ap;
				try {
					try {
						if (aa != 0 && aa != 1) {
							this.Length = 0;
							this.HexBuffer = new byte[4096];
							// Two hex characters make one byte, so 2048 bytes is enough for a full
							// block.
							this.Bytes = new byte[this.HexBuffer.Length / 2];
						}
						while (true) {
							if (aa == 1) {
								al = this.ReadAwaiter;
								this.ReadAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter<int>);
								this.State = (aa = -1);
							}
							else {
								if (aa == 0) {
									af = this.WriteAwaiter;
									this.WriteAwaiter = default(global::System.Runtime.CompilerServices.TaskAwaiter);
									this.State = (aa = -1);
									af.GetResult();
								}
								// A full buffer holds an even number of characters, so digit pairs
								// stay together across blocks.
								al = this.Source.ReadBlockAsync(this.HexBuffer).GetAwaiter();
								if (!al.IsCompleted) {
									this.State = (aa = 1);
									this.ReadAwaiter = al;
									ah = this;
									this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter<int>, CodecOptions.HexDecoder>(ref al, ref ah);
									return;
								}
							}
							this.ReadCount = al.GetResult();
							this.Length = this.ReadCount;
							if (this.Length <= 0) {
								break;
							}
							// Every block is checked on its own: a 4095-character block is
							// rejected even if the next block would supply the missing digit.
							if (this.Length % 2 != 0) {
								throw new ApiException(1, "Invalid HEX-encoded data.");
							}
							// Owner may be null here; progress is then simply not reported.
							if (this.Owner != null) {
								this.Owner.OnBytesRead();
							}
							// Count is the number of bytes HexDecode produced, for example 2048
							// from a full 4096-character block.
							this.Count = CodecOptions.HexDecode(this.HexBuffer, 0, this.Bytes, 0, this.Length);
							af = this.Target.WriteAsync(this.Bytes, 0, this.Count).GetAwaiter();
							if (!af.IsCompleted) {
								this.State = (aa = 0);
								this.WriteAwaiter = af;
								ah = this;
								this.Builder.AwaitUnsafeOnCompleted<global::System.Runtime.CompilerServices.TaskAwaiter, CodecOptions.HexDecoder>(ref af, ref ah);
								return;
							}
							af.GetResult();
						}
						this.HexBuffer = null;
						this.Bytes = null;
					}
					catch (global::System.Exception bn) {
						ap = bn;
						this.Error = ap;
						// Failures, including the odd-length check above, reach the caller wrapped
						// in a new ApiException.
						throw new ApiException(this.Error);
					}
				}
				catch (global::System.Exception bo) {
					ap = bo;
					this.State = -2;
					this.Builder.SetException(ap);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void global::System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(global::System.Runtime.CompilerServices.IAsyncStateMachine aa)
			{
			}
		}

	}
}
