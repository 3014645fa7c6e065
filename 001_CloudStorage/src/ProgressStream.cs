namespace CloudStorage
{
	using System;

	/// <summary>
	/// Input stream wrapper that relays progress events.
	/// </summary>
	internal sealed class ProgressStream : ByteStream
	{
		/// <summary>
		/// The underlying stream.
		/// </summary>
		private ByteStream inner;

		/// <summary>
		/// Size of the data.
		/// </summary>
		private long size;

		/// <summary>
		/// Progress offset.
		/// </summary>
		private int progressStart;

		/// <summary>
		/// Progress end.
		/// </summary>
		private int progressEnd;

		/// <summary>
		/// Bytes to wait before firing event.
		/// </summary>
		private long eventInterval;

		/// <summary>
		/// The event sender.
		/// </summary>
		private object sender;

		/// <summary>
		/// The progress function.
		/// </summary>
		private ProgressReporter progress;

		/// <summary>
		/// Total number of bytes transferred.
		/// </summary>
		private long transferred = 0;

		/// <summary>
		/// Position when last event was fired.
		/// </summary>
		private long lastEventPosition = 0;

		/// <summary>
		/// Initializes a new instance of the <see cref="ProgressStream"/> class.
		/// </summary>
		/// <param name="stream">The underlying stream.</param>
		/// <param name="dataSize">The size of the data.</param>
		/// <param name="start">The progress event offset.</param>
		/// <param name="end">The progress event end.</param>
		/// <param name="reporter">The OnProgress function.</param>
		/// <param name="eventSender">The event sender.</param>
		internal ProgressStream(ByteStream stream, long dataSize, int start, int end, ProgressReporter reporter, object eventSender)
		{
			this.inner = stream;
			size = dataSize;
			this.progressStart = start;
			progressEnd = end;
			progress = reporter;
			sender = eventSender;
			// One event per eventInterval bytes spreads reports across the range; e.g. 1,000,000
			// bytes over 0..50 gives an event every 20,000 bytes. When end is not above start the
			// interval falls back to 1,000,000 bytes.
			eventInterval = (end > start) ? size / (end - start) : 1000000;
		}

		/// <summary>
		/// Checks if an event should be fired.
		/// </summary>
		/// <param name="count">The number of bytes read.</param>
		private void CheckProgress(int count)
		{
			transferred += count;
			// Strictly greater, so with a zero interval every positive count fires but a zero-byte
			// read does not.
			if (transferred - lastEventPosition > eventInterval)
			{
				// A zero size reports nothing but still moves lastEventPosition, so the interval
				// check keeps advancing.
				if (size != 0)
				{
					// Multiplies before dividing to keep precision; e.g. 250 of 1000 bytes over
					// 10..30 reports 15. The product is computed in long before the cast.
					progress.mA(progressStart + (int)((transferred * (progressEnd - progressStart)) / size));
				}

				lastEventPosition = transferred;
			}
		}

		/// <summary>
		/// Reads a byte in blocking mode.
		/// </summary>
		/// <returns>The byte read or -1 if finished.</returns>
		public override int ReadByte()
		{
			int b = this.inner.ReadByte();
			// Counts one byte even when the inner stream returns -1 at the end.
			CheckProgress(1);
			return b;
		}

		/// <summary>
		/// Reads into a buffer in blocking mode.
		/// </summary>
		/// <param name="buffer">The buffer where data will be written.</param>
		/// <returns>The number of bytes read or -1 if finished.</returns>
		public override int ReadBlock(byte[] buffer)
		{
			int read = this.inner.ReadBlock(buffer);
			// A -1 return is added as is and lowers the transferred total by one.
			CheckProgress(read);
			return read;
		}

		/// <summary>
		/// Reads into a buffer asynchronously.
		/// </summary>
		/// <param name="buffer">The buffer where data will be written.</param>
		/// <returns>The number of bytes read or -1 if finished.</returns>
		public override async System.Threading.Tasks.Task<int> ReadBlockAsync(byte[] buffer)
		{
			int read = await this.inner.ReadBlockAsync(buffer);
			CheckProgress(read);
			return read;
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			int read = this.inner.Read(buffer, offset, count);
			CheckProgress(read);
			return read;
		}

		/// <summary>
		/// Reads into a buffer asynchronously.
		/// </summary>
		/// <param name="buffer">The buffer where data will be written.</param>
		/// <param name="offset">Where in buffer to store the received data.</param>
		/// <param name="size">Requested number of bytes to read.</param>
		/// <param name="cancellationToken">The cancellation token.</param>
		/// <returns>The number of bytes read or -1 if finished.</returns>
		public override async System.Threading.Tasks.Task<int> ReadAsync(byte[] buffer, int offset, int size, System.Threading.CancellationToken cancellationToken)
		{
			int read = await this.inner.ReadAsync(buffer, offset, size, cancellationToken);
			CheckProgress(read);
			return read;
		}

		/// <summary>
		/// Skips data in the stream.
		/// </summary>
		/// <param name="count">The number of bytes to skip.</param>
		/// <returns>The result of the underlying stream's skip.</returns>
		public override long Skip(long count)
		{
			long b = this.inner.Skip(count);
			// Adds the requested count rather than the skipped result, and fires no event.
			transferred += count;
			return b;
		}

		/// <summary>
		/// Flushes a stream sending any queued bytes.
		/// </summary>
		public override void Flush()
		{
			this.inner.Flush();
		}
	}
}
