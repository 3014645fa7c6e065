using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>One part of a multipart/form-data body (Box's simple upload): its header lines and its data, from
	/// bytes, a local file or the upload stream.</summary>
	internal sealed class MultipartContent {
		public byte[] Data;
		private string headers = "";
		private string sourceFile = "";
		private IAuthMethod sourceStream;
		private int encoding;

		/// <summary>The transfer encoding of the part (4: binary, as is).</summary>
		public void SetEncoding(int value) { encoding = value; }
		public void SetHeaders(string value) { headers = value ?? ""; }
		public void SetData(byte[] value) { Data = value; }
		public void SetSourceFile(string path) { sourceFile = path ?? ""; }
		public void SetSourceStream(IAuthMethod stream) { sourceStream = stream; }

		/// <summary>Writes the part's header lines, a blank line and its data.</summary>
		internal async Task WriteAsync(Stream output) {
			byte[] head = Encoding.UTF8.GetBytes(headers.EndsWith("\r\n", StringComparison.Ordinal) ? headers + "\r\n" : headers + "\r\n\r\n");
			output.Write(head, 0, head.Length);
			if (sourceFile.Length > 0) {
				using (FileStream file = File.OpenRead(sourceFile)) file.CopyTo(output);
			} else if (sourceStream != null) {
				byte[] buffer = new byte[65536];
				int read;
				while ((read = await sourceStream.ReadBytesAsync(buffer, 0, buffer.Length)) > 0) output.Write(buffer, 0, read);
			} else if (Data != null) {
				output.Write(Data, 0, Data.Length);
			}
		}
	}

	/// <summary>A multipart/form-data body: its parts, separated by a random boundary, built in memory or written to
	/// a file.</summary>
	internal sealed class MultipartForm {
		private readonly ObjectList2 parts = new ObjectList2();
		private string boundary = "";
		private string outputFile = "";
		private byte[] body = new byte[0];

		public ObjectList2 GetParts() { return parts; }
		public string GetBoundary() { return boundary; }
		public void SetOutputFile(string path) { outputFile = path ?? ""; }
		public byte[] ToBytes() { return body; }

		/// <summary>Starts a new form: no parts, a new boundary.</summary>
		public Task ResetAsync() {
			parts.Clear();
			outputFile = "";
			body = new byte[0];
			boundary = "----------" + Guid.NewGuid().ToString("N");
			return Task.FromResult(0);
		}

		private async Task WriteAsync(Stream output) {
			byte[] separator = Encoding.ASCII.GetBytes("--" + boundary + "\r\n");
			byte[] lineEnd = Encoding.ASCII.GetBytes("\r\n");
			for (int index = 0; index < parts.Count; index++) {
				output.Write(separator, 0, separator.Length);
				await ((MultipartContent)parts[index]).WriteAsync(output);
				output.Write(lineEnd, 0, lineEnd.Length);
			}
			byte[] end = Encoding.ASCII.GetBytes("--" + boundary + "--\r\n");
			output.Write(end, 0, end.Length);
		}

		/// <summary>Builds the body in memory (ToBytes).</summary>
		public async Task BuildAsync() {
			using (MemoryStream output = new MemoryStream()) {
				await WriteAsync(output);
				body = output.ToArray();
			}
		}

		/// <summary>Writes the body to the output file.</summary>
		public async Task WriteToFileAsync() {
			using (FileStream output = File.Create(outputFile)) await WriteAsync(output);
		}
	}
}
