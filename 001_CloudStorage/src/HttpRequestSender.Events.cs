/*
 * Forwards progress and error reports to eventListener when one is set, and keeps track of
 * transfer positions and byte totals. FireTransfer copies the first count bytes of the buffer into
 * RequestStream when it exists and adds count to byteCounter. It then awaits WriteChunkAsync with
 * the same arguments.
 */
namespace CloudStorage {
    using System;
    using System.Runtime.CompilerServices;
    using System.Threading.Tasks;
    using CloudStorage;

    internal partial class HttpRequestSender : FormUploader {

		public override async Task FireDoProgress(int streamId, string text) {
			if (eventListener != null) {
				eventListener.S(streamId, text);
			}
        }

        public async Task FireErrorAsync(int errorCode, string errorMessage){
            if (eventListener != null) {
                eventListener.o(errorCode, errorMessage);
            }
        }

        public async Task NotifyTransferAsync(int index, long offset, byte[] data) {
            // The offset is stored before the transferCounters entry for index is consulted.
            lastTransferred = offset;
            FireTransfer(index, offset, transferCounters[index].C(offset), data);
        }

        public async Task FireTransfer(int count, byte[] buffer) {
			// Only the first count bytes are copied, so count must not exceed buffer.Length.
			if (RequestStream != null) {
              	RequestStream.Put(buffer, 0, count);
            }
			byteCounter = byteCounter + count;
            await WriteChunkAsync(count, buffer);
        }
    }
}
