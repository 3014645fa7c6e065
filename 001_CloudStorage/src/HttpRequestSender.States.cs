using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
	internal partial class HttpRequestSender {
		/// <summary>The fields of the HTTP/1.x request machine (its steps are in HttpRequestSender.SendRequestState.cs).</summary>
		private sealed partial class SendRequestState {
			public int State;
			public AsyncTaskMethodBuilder Builder;
			public HttpRequestSender Owner;
			public string Method;
			public bool HasBody;
			string ResponseText;
			string CachedText;
			Exception PendingException;
			Exception Failure;
			IOException IoFailure;
			long BytesSent;
			int ChunkCount;
			IAuthMethod Payload;
		}

		/// <summary>The HTTP/3 request machine: the same steps as SendRequestAsync, run under its builder.</summary>
		private sealed partial class ReadBodyState {
			void IAsyncStateMachine.MoveNext() {
				_ = RunAsync();
			}

			private async Task RunAsync() {
				try {
					await Owner.SendRequestAsync(Url, HasBody);
				} catch (Exception e) {
					State = -2;
					Builder.SetException(e);
					return;
				}
				State = -2;
				Builder.SetResult();
			}

			void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) {
			}
		}
	}
}
