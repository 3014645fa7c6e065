/*
 * Adapts streams for the async upload path: StreamAdapter forwards every Stream member, sync and
 * async, to the one stream it wraps, and FileUploadStream is that adapter over a local file opened
 * read-only. Whoever disposes the adapter also disposes the wrapped stream.
 */
using System.IO;
using System.Threading;
using System.Threading.Tasks;

// The async family's stream over a local file and its adapter over any Stream.
namespace CloudStorage {
	/// <summary>Wraps a Stream as an IAuthMethod.</summary>
	internal class StreamAdapter : IAuthMethod {
		/// <summary>
		/// The adapter owns this stream: Dispose(true) disposes it too, so the caller must not use
		/// it after disposing the adapter.
		/// </summary>
		protected readonly Stream inner;

		public StreamAdapter(Stream inner) { this.inner = inner; }

		public override Stream g { get { return inner; } }
		public override bool CanRead { get { return inner.CanRead; } }
		public override bool CanSeek { get { return inner.CanSeek; } }
		public override bool CanWrite { get { return inner.CanWrite; } }
		public override long Length { get { return inner.Length; } }
		public override long Position { get { return inner.Position; } set { inner.Position = value; } }
		public override long Seek(long offset, SeekOrigin origin) { return inner.Seek(offset, origin); }
		public override void SetLength(long value) { inner.SetLength(value); }
		public override void Flush() { inner.Flush(); }
		public override int Read(byte[] buffer, int offset, int count) { return inner.Read(buffer, offset, count); }
		public override void Write(byte[] buffer, int offset, int count) { inner.Write(buffer, offset, count); }
		public override Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken token) { return inner.ReadAsync(buffer, offset, count, token); }
		public override Task WriteAsync(byte[] buffer, int offset, int count, CancellationToken token) { return inner.WriteAsync(buffer, offset, count, token); }
		public override Task FlushAsync(CancellationToken token) { return inner.FlushAsync(token); }

		/// <summary>
		/// The inner stream is closed only on an explicit Dispose or Close (disposing true);
		/// base.Dispose runs in both cases.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing) inner.Dispose();
			base.Dispose(disposing);
		}
	}

	/// <summary>A local file opened for reading (the data of an upload or a parse).</summary>
	internal sealed class FileUploadStream : StreamAdapter {
		/// <summary>
		/// FileMode.Open throws when the file is missing. FileShare.Read lets other readers open it
		/// during the upload but refuses writers. The 8192-byte buffer and useAsync true set how
		/// the FileStream reads, and the adapter's ReadAsync goes to it.
		/// </summary>
		public FileUploadStream(string path) : base(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 8192, true)) { }

		/// <summary>
		/// Takes the path from file.g() and opens it through the path constructor.
		/// </summary>
		public FileUploadStream(FileInfo file) : this(file.g()) { }
	}
}
