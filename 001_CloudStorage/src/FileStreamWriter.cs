using System.IO;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>A local file opened for writing by mode ("w" replaces it, "a" appends), as the OAuth
	/// client stores a token or a downloaded file.</summary>
	internal sealed class FileStreamWriter {
		private readonly FileStream stream;

		public FileStreamWriter(string path, string mode) {
			stream = new FileStream(path, mode == "a" ? FileMode.Append : FileMode.Create, FileAccess.Write, FileShare.Read);
		}

		/// <summary>Writes count bytes of data from offset.</summary>
		public Task WriteAsync(byte[] data, int offset, int count) {
			return stream.WriteAsync(data, offset, count);
		}

		/// <summary>Closes the file.</summary>
		public void Close() {
			stream.Dispose();
		}
	}
}
