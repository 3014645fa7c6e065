/*
 * Twelve wrapper machines, each of which runs one CodecOptions method and passes that method's
 * outcome to its builder. MoveNext calls the method, and if the task is still running it saves the
 * awaiter and suspends. When resumed, it takes the saved awaiter back. GetResult then either
 * yields the value or rethrows the method's exception, which goes to SetException. Eight machines
 * complete a plain Task, two a string and two a byte array.
 */
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
	// The async state machines that CodecOptions.TextEncodings.cs starts. Each one runs the
	// readable async body of its step (CodecOptions.EntitiesUtf7.cs and .HmacYEnc.cs), in the shape of the machines of
	// CodecOptions.EncoderMachines.cs: State -1 starts, 0 resumes after the awaited body, -2 is done.
	internal sealed partial class CodecOptions {

		/// <summary>Encodes the input as HTML entities (EncodeHtmlEntitiesAsync): the body is EncodeEntities.</summary>
		private sealed class HtmlEntityWriter : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			/// <summary>
			/// Keeps the pending awaiter between the MoveNext that suspends and the one that
			/// resumes.
			/// </summary>
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					// Any state other than 0 counts as a first entry and calls the body.
					if (state != 0) {
						awaiter = this.Owner.EncodeEntities().GetAwaiter();
						// A task that has already finished skips suspension, and GetResult runs in
						// this same call.
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							// AwaitUnsafeOnCompleted needs a ref to a variable. The local holds
							// this same object, so the continuation resumes this instance.
							HtmlEntityWriter machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						// Clearing the field drops the reference to the finished task.
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					// Rethrows any failure of EncodeEntities, which the catch turns into a faulted
					// Task.
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				// SetResult sits outside the try, so only failures of the body reach SetException.
				this.State = -2;
				this.Builder.SetResult();
			}

			/// <summary>
			/// Left empty; the machine is a class, so no boxed copy has to be linked back to it.
			/// </summary>
			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Encodes the input as Punycode (PunycodeEncodeStreamAsync): the body is ReadAndConvert.</summary>
		private sealed class Utf7ReadMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						// Follows the same steps as HtmlEntityWriter, with ReadAndConvert as the
						// body.
						awaiter = this.Owner.ReadAndConvert().GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							Utf7ReadMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Decodes Punycode input (PunycodeDecodeStreamAsync): the body is ReadAndDecode.</summary>
		private sealed class ReadAndDecodeMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						// Follows the same steps, with ReadAndDecode as the body; its failures
						// fault the Task unchanged.
						awaiter = this.Owner.ReadAndDecode().GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							ReadAndDecodeMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Decodes UTF-7 (Utf7DecodeAsync): the body is DecodeUtf7.</summary>
		private sealed class Utf7Decoder : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public CodecOptions Owner;
			/// <summary>
			/// Set before the machine starts and passed unchanged to DecodeUtf7.
			/// </summary>
			public string Input;
			private TaskAwaiter<string> Awaiter;
			/// <summary>
			/// Holds the decoded string from GetResult until SetResult hands it to the caller's
			/// Task.
			/// </summary>
			private string Result;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter<string> awaiter;
					if (state != 0) {
						// The body's string result is awaited through a TaskAwaiter<string> rather
						// than a plain awaiter.
						awaiter = this.Owner.DecodeUtf7(this.Input).GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							Utf7Decoder machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter<string>);
						this.State = -1;
					}
					Result = awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult(this.Result);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Encodes UTF-7 (Utf7EncodeAsync): the body is EncodeUtf7.</summary>
		private sealed class Utf7Encoder : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<string> Builder;
			public CodecOptions Owner;
			/// <summary>
			/// Set before the machine starts and passed unchanged to EncodeUtf7.
			/// </summary>
			public string Input;
			private TaskAwaiter<string> Awaiter;
			/// <summary>
			/// Holds the encoded string between GetResult and SetResult.
			/// </summary>
			private string Result;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter<string> awaiter;
					if (state != 0) {
						awaiter = this.Owner.EncodeUtf7(this.Input).GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							Utf7Encoder machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter<string>);
						this.State = -1;
					}
					Result = awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult(this.Result);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Encodes the buffered UTF-16 bytes as a shifted base64 run (Utf7FlushBitsAsync): the body is EncodeShiftedRun.</summary>
		private sealed class Base64Utf16Encoder : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<byte[]> Builder;
			public CodecOptions Owner;
			/// <summary>
			/// Both source fields are given to EncodeShiftedRun in this order.
			/// </summary>
			public ByteBuffer3 sourceStream;
			public byte[] sourceBytes;
			private TaskAwaiter<byte[]> Awaiter;
			private byte[] Result;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter<byte[]> awaiter;
					if (state != 0) {
						awaiter = this.Owner.EncodeShiftedRun(this.sourceStream, this.sourceBytes).GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							Base64Utf16Encoder machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter<byte[]>);
						this.State = -1;
					}
					// The byte array returned by EncodeShiftedRun becomes the Task's result as it
					// is.
					Result = awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult(this.Result);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Writes the HMAC of the input (WriteHmacAsync): the body is U9.</summary>
		private sealed class HmacSetupMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						// U9 already turns its failures into ApiException with code 19, so those
						// are what SetException receives.
						awaiter = this.Owner.U9().GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							HmacSetupMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Computes the keyed hash of the input (ComputeKeyedHashAsync): the body is fC.</summary>
		private sealed class HashOfStreamMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder<byte[]> Builder;
			public CodecOptions Owner;
			/// <summary>
			/// Passed to fC as its algorithm name, e.g. "HMACSHA256". Unlike the U9 path, there is
			/// no truncation here and no wrapping of failures.
			/// </summary>
			public string KeyText;
			private TaskAwaiter<byte[]> Awaiter;
			private byte[] Result;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter<byte[]> awaiter;
					if (state != 0) {
						awaiter = this.Owner.fC(this.KeyText).GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							HashOfStreamMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter<byte[]>);
						this.State = -1;
					}
					// The full digest is kept and returned as the Task's result.
					Result = awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult(this.Result);
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Writes a yEnc encoded body (WriteEncodedBodyAsync): the body is AO.</summary>
		private sealed class YEncEncodeMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			/// <summary>
			/// The three fields become AO's count, part CRC and file CRC, in that order; either CRC
			/// may be null, since AO skips null ones.
			/// </summary>
			public long RemainingCount;
			public Crc32 FirstSink;
			public Crc32 SecondSink;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						awaiter = this.Owner.AO(this.RemainingCount, this.FirstSink, this.SecondSink).GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							YEncEncodeMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					// Rethrows the bare Exception that AO raises when the input ends before the
					// count is reached.
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Writes the input yEnc encoded, in parts when it is larger than the part size (WriteYEncStreamAsync): the body is Sq.</summary>
		private sealed class PartWriteMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						// Sq rethrows every failure as ApiException, so the Task faults with that
						// type.
						awaiter = this.Owner.Sq().GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							PartWriteMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Decodes a yEnc body line (DecodeYEncBodyAsync): the body is r.</summary>
		private sealed class YEncDecodeMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			/// <summary>
			/// Data and Count give r the line bytes and how many of them to decode.
			/// </summary>
			public byte[] Data;
			public int Count;
			public Crc32 FileCrc;
			public Crc32 PartCrc;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						awaiter = this.Owner.r(this.Data, this.Count, this.FileCrc, this.PartCrc).GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							YEncDecodeMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					// Failures inside r's loop arrive already wrapped as ApiException.
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}

		/// <summary>Decodes yEnc input line by line (DecodeYEncStreamAsync): the body is S9.</summary>
		private sealed class LineReadMachine : IAsyncStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public CodecOptions Owner;
			private TaskAwaiter Awaiter;

			void IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					TaskAwaiter awaiter;
					if (state != 0) {
						// S9 wraps only IOException from reading as ApiException. Other failures,
						// such as those from q or CheckTrailerCrc, reach SetException as thrown.
						awaiter = this.Owner.S9().GetAwaiter();
						if (!awaiter.IsCompleted) {
							this.State = 0;
							this.Awaiter = awaiter;
							LineReadMachine machine = this;
							this.Builder.AwaitUnsafeOnCompleted(ref awaiter, ref machine);
							return;
						}
					}
					else {
						awaiter = this.Awaiter;
						this.Awaiter = default(TaskAwaiter);
						this.State = -1;
					}
					awaiter.GetResult();
				}
				catch (System.Exception error) {
					this.State = -2;
					this.Builder.SetException(error);
					return;
				}
				this.State = -2;
				this.Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine machine) {
			}
		}
	}
}
