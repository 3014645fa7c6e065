namespace CloudStorage
{
	using System;
	using System.IO;

	/// <summary>
	/// Stream that reads from an underlying stream up to a delimiter.
	/// </summary>
	internal sealed class BoundaryReadStream : ByteStream
	{
		/// <summary>
		/// The underlying stream.
		/// </summary>
		private ByteStream inner;

		/// <summary>
		/// The received end delimiter.
		/// </summary>
		private byte[] delimiter;

		/// <summary>
		/// Whether the underlying stream still delivers data.
		/// </summary>
		private bool streamOpen = true;

		/// <summary>
		/// Length of internal buffer.
		/// </summary>
		private int bufferLength = 0x4e20;

		/// <summary>
		/// Number of bytes read from stream.
		/// </summary>
		private int bytesRead = 0;

		/// <summary>
		/// The read pointer.
		/// </summary>
		private int readPos = 0;

		/// <summary>
		/// Position of next end delimiter match.
		/// </summary>
		private int delimiterPos = 0x4e21;

		/// <summary>
		/// Offset at which buffer must be refreshed.
		/// </summary>
		private int refreshPos = 0;

		/// <summary>
		/// The internal buffer fill pointer.
		/// </summary>
		private int fillPos = 0;

		/// <summary>
		/// The internal buffer.
		/// </summary>
		private byte[] data = new byte[0x4e20];

		/// <summary>
		/// Last exception generated while reading from stream.
		/// </summary>
		internal IOException pendingError = null;

		/// <summary>
		/// Whether the delimiter has been reached.
		/// </summary>
		private bool reachedBoundary = false;

		/// <summary>
		/// Whether to require a valid character after the delimiter.
		/// </summary>
		private bool checkFollow = false;

		/// <summary>
		/// Initializes a new instance of the <see cref="BoundaryReadStream"/> class.
		/// </summary>
		/// <param name="stream">The underlying stream responsible for data retrieval.</param>
		/// <param name="delimiter">The delimiter used to determine when data retrieval should end.</param>
		internal BoundaryReadStream(ByteStream stream, byte[] delimiter)
		{
			inner = stream;
			this.delimiter = delimiter;
		}

		/// <summary>
		/// Calculate buffer refresh points.
		/// </summary>
		private void FindDelimiter()
		{
			// A delimiter can start no later than fillPos - length, so reading past refreshPos
			// means a match could straddle the buffer end and the buffer must be refilled first.
			refreshPos = fillPos - delimiter.Length + 1;
			int pos = readPos;
			while (true)
			{
				// When the delimiter fails the follow check, the search resumes past the rejected
				// match.
				pos = ByteArrayComparer.IndexOf(data, delimiter, pos, fillPos);
				// The follow check applies only when the byte after the match lies inside the
				// filled data; a match touching the end of the filled data is accepted unchecked.
				if (checkFollow && (pos != -1) && (fillPos > (pos + delimiter.Length)))
				{
					byte next = data[pos + delimiter.Length];
					// Accepted followers are '-', CR, LF, space and tab, as after a multipart
					// boundary or its closing "--".
					if (!((next == 0x2d) || (next == 0x0d) || (next == 0x0a) || (next == 0x20) || (next == 0x09)))
					{
						pos += delimiter.Length;
						continue;
					}
				}

				break;
			}

			// No match places delimiterPos past every filled byte so the read paths never stop at
			// it.
			delimiterPos = pos != -1 ? pos : fillPos + 1;
		}

		/// <summary>
		/// Whether to require a valid character after the delimiter.
		/// </summary>
		public void SetCheckFollow(bool value)
		{
			checkFollow = value;
		}

		/// <summary>
		/// Sets a new delimiter and locates it in the buffered data.
		/// </summary>
		/// <param name="boundary">The new delimiter.</param>
		internal async System.Threading.Tasks.Task SetBoundaryAsync(byte[] boundary)
		{
			reachedBoundary = false;
			delimiter = boundary;
			// Refills only when the unread bytes are too few to contain the new delimiter.
			if ((readPos + (boundary.Length)) > fillPos)
			{
				await FillBufferAsync();
			}

			FindDelimiter();
		}

		/// <summary>
		/// Reads more data from the stream to fill the buffer.
		/// </summary>
		private void FillBuffer()
		{
			int remaining = fillPos - readPos;
			// Moves unread bytes to the front so the refill appends after them; refreshPos shifts
			// by the same amount.
			Array.Copy(data, readPos, data, 0, remaining);
			refreshPos -= readPos;
			readPos = 0;
			try
			{
				int read = inner.ReadUpTo(data, remaining, bufferLength - remaining);
				// Assigns streamOpen as a side effect; -1 from the inner stream closes it and adds
				// no bytes.
				if ((streamOpen = read != -1) == false)
				{
					read = 0;
				}

				fillPos = remaining + read;
				bytesRead += read;
			}
			catch (IOException ex)
			{
				// The error is stored, not thrown, and the next read rethrows it, so a failed
				// refill surfaces on the following call.
				pendingError = ex;
			}
		}

		/// <summary>
		/// Reads more data from the stream to fill the buffer asynchronously.
		/// </summary>
		private async System.Threading.Tasks.Task FillBufferAsync()
		{
			int remaining = fillPos - readPos;
			Array.Copy(data, readPos, data, 0, remaining);
			refreshPos -= readPos;
			readPos = 0;
			try
			{
				int read = await inner.ReadBytesAsync(data, remaining, bufferLength - remaining);
				if ((streamOpen = read != -1) == false)
				{
					read = 0;
				}

				fillPos = remaining + read;
				bytesRead += read;
			}
			catch (IOException ex)
			{
				pendingError = ex;
			}
		}

		/// <summary>
		/// Resizes the buffer to the specified size.
		/// </summary>
		/// <param name="size">The new buffer size.</param>
		private void GrowBuffer(int size)
		{
			int remaining = fillPos - readPos;
			byte[] old = data;
			// Also updates bufferLength so later FillBuffer calls use the larger size.
			data = new byte[bufferLength = size];
			Array.Copy(old, readPos, data, 0, remaining);
			readPos = 0;
			try
			{
				int read = inner.ReadUpTo(data, remaining, size - remaining);
				if ((streamOpen = read != -1) == false)
				{
					read = 0;
				}

				fillPos = remaining + read;
				bytesRead += read;
			}
			catch (IOException ex)
			{
				pendingError = ex;
			}
		}

		/// <summary>
		/// Resizes the buffer to the specified size asynchronously.
		/// </summary>
		/// <param name="size">The new buffer size.</param>
		private async System.Threading.Tasks.Task GrowBufferAsync(int size)
		{
			int remaining = fillPos - readPos;
			byte[] old = data;
			data = new byte[bufferLength = size];
			Array.Copy(old, readPos, data, 0, remaining);
			readPos = 0;
			try
			{
				int read = await inner.ReadBytesAsync(data, remaining, size - remaining);
				if ((streamOpen = read != -1) == false)
				{
					read = 0;
				}

				fillPos = remaining + read;
				bytesRead += read;
			}
			catch (IOException ex)
			{
				pendingError = ex;
			}
		}

		public override int ReadByte()
		{
			if (!(pendingError is null))
			{
				throw pendingError;
			}

			if (!streamOpen)
			{
				// Once the inner stream ends, the rest of the buffer is returned with no delimiter
				// checks.
				return readPos < fillPos ? data[readPos++] : -1;
			}
			else
			{
				if (readPos == delimiterPos)
				{
					// -2 marks the delimiter; its bytes are skipped and the next delimiter is
					// searched before returning.
					readPos += (delimiter.Length);
					FindDelimiter();
					reachedBoundary = true;
					return -2;
				}
				else
				{
					// Refills before crossing refreshPos so a delimiter split over the refill
					// point is still found.
					if (readPos >= refreshPos)
					{
						FillBuffer();
						FindDelimiter();
						// Recurses so the refilled data goes through the delimiter checks again.
						return ReadByte();
					}
					else
					{
						return data[readPos++];
					}
				}
			}
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			if (!(pendingError is null))
			{
				throw pendingError;
			}

			if (!streamOpen)
			{
				// Once the inner stream ends, at most count buffered bytes are copied with no
				// delimiter checks; an empty buffer gives -1.
				int j = count < fillPos - readPos ? count : fillPos - readPos;
				if (j == 0)
				{
					return -1;
				}

				Array.Copy(data, readPos, buffer, offset, j);
				readPos += j;
				return j;
			}
			else
			{
				if (readPos == delimiterPos)
				{
					readPos += (delimiter.Length);
					FindDelimiter();
					reachedBoundary = true;
					return -2;
				}
				else
				{
					// Returns only the bytes before the delimiter, leaving readPos on it so the
					// next call returns -2. A zero-length result is possible only when readPos
					// already equals delimiterPos, which is handled above.
					if (readPos + count >= delimiterPos && delimiterPos < fillPos)
					{
						int w = delimiterPos - readPos;
						Array.Copy(data, readPos, buffer, offset, w);
						readPos = delimiterPos;
						return w;
					}
					else
					{
						// Grows the buffer so count bytes plus a whole delimiter fit, letting a
						// match be seen before bytes are handed out.
						if (readPos + count + (delimiter.Length) > fillPos)
						{
							GrowBuffer(count + (delimiter.Length));
							FindDelimiter();
							return Read(buffer, offset, count);
						}
						else
						{
							// Refills when the read would cross refreshPos, where a delimiter
							// could be cut off.
							if (readPos + count > refreshPos)
							{
								FillBuffer();
								FindDelimiter();
								return Read(buffer, offset, count);
							}
							else
							{
								Array.Copy(data, readPos, buffer, offset, count);
								readPos += count;
								return count;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Reads into a buffer asynchronously.
		/// </summary>
		/// <param name="buffer">The buffer where data will be written.</param>
		/// <param name="offset">Where in buffer to store the received data.</param>
		/// <param name="size">Requested number of bytes to read.</param>
		/// <param name="cancellationToken">The cancellation token.</param>
		/// <returns>The number of bytes read.</returns>
		public override async System.Threading.Tasks.Task<int> ReadAsync(byte[] buffer, int offset, int size, System.Threading.CancellationToken cancellationToken)
		{
			if (!(pendingError is null))
			{
				throw pendingError;
			}

			if (!streamOpen)
			{
				int j = size < fillPos - readPos ? size : fillPos - readPos;
				if (j == 0)
				{
					return -1;
				}

				Array.Copy(data, readPos, buffer, offset, j);
				readPos += j;
				return j;
			}
			else
			{
				if (readPos == delimiterPos)
				{
					readPos += (delimiter.Length);
					FindDelimiter();
					reachedBoundary = true;
					return -2;
				}
				else
				{
					// Mirrors Read; see the comments there for each branch.
					if (readPos + size >= delimiterPos && delimiterPos < fillPos)
					{
						int w = delimiterPos - readPos;
						Array.Copy(data, readPos, buffer, offset, w);
						readPos = delimiterPos;
						return w;
					}
					else
					{
						if (readPos + size + (delimiter.Length) > fillPos)
						{
							await GrowBufferAsync(size + (delimiter.Length));
							FindDelimiter();
							return await ReadAsync(buffer, offset, size, cancellationToken);
						}
						else
						{
							if (readPos + size > refreshPos)
							{
								await FillBufferAsync();
								FindDelimiter();
								return await ReadAsync(buffer, offset, size, cancellationToken);
							}
							else
							{
								Array.Copy(data, readPos, buffer, offset, size);
								readPos += size;
								return size;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Reads all the remaining data into a string using the specified decoder.
		/// </summary>
		/// <returns>The remaining data buffered into a string.</returns>
		internal async System.Threading.Tasks.Task<string> ReadTextAsync(TextDecoder decoder)
		{
			const int BUFSIZE = 20000;
			byte[] chunk = new byte[BUFSIZE];
			ByteBuffer3 ms = new ByteBuffer3();
			try
			{
				int size;
				// Loops until a negative result, either -1 at end or -2 at the delimiter.
				while ((size = await ReadBlockAsync(chunk)) >= 0)
				{
					ms.Append(chunk, 0, size);
				}
			}
			catch (IOException ioe)
			{
				throw new ApiException(ioe);
			}

			return decoder.Decode(ms.ToArray());
		}

		/// <summary>
		/// Reads all the remaining data into a byte[] object.
		/// </summary>
		/// <returns>The remaining data buffered into a byte[] object.</returns>
		internal async System.Threading.Tasks.Task<byte[]> ReadBytesAsync()
		{
			const int BUFSIZE = 20000;
			byte[] chunk = new byte[BUFSIZE];
			ByteBuffer3 ms = new ByteBuffer3();
			try
			{
				int size;
				while ((size = await ReadBlockAsync(chunk)) >= 0)
				{
					ms.Append(chunk, 0, size);
				}
			}
			catch (IOException ioe)
			{
				throw new ApiException(ioe);
			}

			return ms.ToArray();
		}

		/// <summary>
		/// Amount of data consumed from the buffer.
		/// </summary>
		internal long Position()
		{
			// Raw bytes read minus those still buffered and unread; delimiter bytes skipped count
			// as consumed.
			return bytesRead - (fillPos - readPos);
		}

		/// <summary>
		/// Amount of raw data read from underlying stream.
		/// </summary>
		internal long TotalBytesRead()
		{
			return bytesRead;
		}

		/// <summary>
		/// Reads and discards the remaining data and determines whether the delimiter was reached.
		/// </summary>
		/// <returns>Whether reading stopped at the delimiter.</returns>
		internal async System.Threading.Tasks.Task<bool> ReachedBoundaryAsync()
		{
			const int BUFSIZE = 20000;
			byte[] b = new byte[BUFSIZE];
			int result;

			try
			{
				while ((result = await ReadBlockAsync(b)) >= 0)
				{
				}
			}
			catch (IOException)
			{
				throw new ApiException(305, "Could not read file.");
			}

			// True only when the loop ended on the delimiter marker rather than end of stream.
			return result == -2;
		}

		/// <summary>
		/// Flushes a stream sending any queued bytes.
		/// </summary>
		public override void Flush()
		{
			inner.Flush();
		}
	}
}
