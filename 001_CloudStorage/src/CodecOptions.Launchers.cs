/*
 * Each method creates a new state machine and gives it a fresh AsyncTaskMethodBuilder, its
 * CodecOptions and any input. It then sets State to -1, starts the machine and returns the
 * builder's Task.
 */
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
	// Launchers of the async machines of CodecOptions.EncoderMachines.cs: the async steps of
	// CodecOptions.ByteEncodings.cs start them.
	internal sealed partial class CodecOptions {
		[AsyncStateMachine(typeof(SoftBreakWriter))]
		private Task FlushLineMachineAsync() {
			SoftBreakWriter machine = new SoftBreakWriter();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			machine.State = -1;
			// All fields must be set before Start, since Start runs the first MoveNext at once on
			// the calling thread, up to the first await that has not finished.
			machine.Builder.Start(ref machine);
			// The Task is read after Start; it completes or faults only when the machine calls
			// SetResult or SetException.
			return machine.Builder.Task;
		}

		[AsyncStateMachine(typeof(QuotedPrintableEncoder))]
		private Task EncodeQuotedPrintableMachineAsync() {
			QuotedPrintableEncoder machine = new QuotedPrintableEncoder();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		[AsyncStateMachine(typeof(QuotedPrintableDecoder))]
		private Task DecodeQuotedPrintableMachineAsync(bool lenient) {
			QuotedPrintableDecoder machine = new QuotedPrintableDecoder();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			// The lenient flag is fixed for the whole run once the machine has started.
			machine.Lenient = lenient;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		[AsyncStateMachine(typeof(StringEncoder))]
		private Task WriteHashMachineAsync(string algorithm) {
			StringEncoder machine = new StringEncoder();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			// The algorithm text is handed to the machine through its Text field.
			machine.Text = algorithm;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		[AsyncStateMachine(typeof(StreamCopier))]
		private Task WriteHexMachineAsync() {
			StreamCopier machine = new StreamCopier();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Owner = this;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		[AsyncStateMachine(typeof(HexDecoder))]
		private static Task DecodeHexMachineAsync(IAuthMethod input, IAuthMethod output, CodecOptions owner) {
			HexDecoder machine = new HexDecoder();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			machine.Source = input;
			machine.Target = output;
			machine.Owner = owner;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}

		[AsyncStateMachine(typeof(PendingStateMachine))]
		private Task ReadUuencodedMachineAsync() {
			PendingStateMachine machine = new PendingStateMachine();
			machine.Builder = AsyncTaskMethodBuilder.Create();
			// This machine receives its CodecOptions through Encoder rather than Owner.
			machine.Encoder = this;
			machine.State = -1;
			machine.Builder.Start(ref machine);
			return machine.Builder.Task;
		}
	}
}
