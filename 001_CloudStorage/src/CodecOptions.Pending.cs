using System.Runtime.CompilerServices;

namespace CloudStorage {
	// The fields of the uudecode machine (its MoveNext is in CodecOptions.EncoderMachines.cs).
	internal sealed partial class CodecOptions {
		private sealed partial class PendingStateMachine {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			/// <summary>The codec whose line window is decoded.</summary>
			public CodecOptions Encoder;
			private int Byte0;
			private int Byte1;
			private int Byte2;
			private int Byte3;
			/// <summary>The decoded length of the current line.</summary>
			private int Length;
			/// <summary>The length of the first line (32767 before one is seen).</summary>
			private int Marker;
			private bool Flag;
			private int Limit;
			private int Count;
			private TaskAwaiter LineAwaiter;
			private TaskAwaiter<int> ReadAwaiter;
			private System.Exception CaughtError;
		}
	}
}
