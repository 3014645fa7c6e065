using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>ClientBase's names that the WebHDFS client calls and the contracts do not hold yet (part HD, pending for
	/// part AH): the response JSON selected by path, its i-th child ("path/[i]"), its values, and the request body.</summary>
	internal abstract partial class ClientBase {
		/// <summary>The response JSON of an error answer, parsed apart from a normal body (p: the text, LP: parse,
		/// C: select); what it selects is read through I() like any response value.</summary>
		protected internal JsonErrorInput due { get { return errorInput ?? (errorInput = new JsonErrorInput(ResponseJson)); } }
		private JsonErrorInput errorInput;

		/// <summary>Compares the first count characters of two strings (ordinal); 0 when they match.</summary>
		protected internal static int l(string a, string b, int count) {
			return string.CompareOrdinal(a ?? "", 0, b ?? "", 0, count);
		}
		/// <summary>Selects a path of the response JSON when it is there.</summary>
		protected internal Task<bool> l(string path) {
			if (!ResponseJson.cU(path)) return Task.FromResult(false);
			ResponseJson.cY(path);
			return Task.FromResult(true);
		}
		/// <summary>Selects path + suffix of the response JSON when it is there.</summary>
		protected internal Task<bool> t(string path, string suffix) { return l(path + suffix); }
		/// <summary>Selects the index-th child (1-based) of a path.</summary>
		protected internal new void X(string path, int index) { ResponseJson.cY(path + "/[" + index.ToString(CultureInfo.InvariantCulture) + "]"); }
		/// <summary>Selects a path under the index-th child (1-based) of a path.</summary>
		protected internal void q(string path, int index, string suffix) {
			ResponseJson.cY(path + "/[" + index.ToString(CultureInfo.InvariantCulture) + "]" + suffix);
		}
		/// <summary>The selected value as a number (0 when it is none).</summary>
		protected internal int g() {
			int value;
			return int.TryParse(I(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : 0;
		}
		/// <summary>Reads the value at a path into a buffer when the path is there.</summary>
		protected internal new async Task<bool> c(string path, TextBuffer2 value) {
			if (!await l(path)) return false;
			value.S(I());
			return true;
		}
		/// <summary>The request body: count bytes of data from offset.</summary>
		protected internal void x(byte[] data, int offset, int count) {
			byte[] body = new byte[count];
			Buffer.BlockCopy(data ?? CharsetHolder.awa, offset, body, 0, count);
			LF(body);
		}
		/// <summary>Drops the response JSON (before an error body is read).</summary>
		protected internal void r() { ResponseJson.r(); }
	}

	/// <summary>An error body handed to the response JSON of a client (ClientBase.due).</summary>
	internal sealed class JsonErrorInput {
		private readonly XmlReader reader;
		private string text = "";

		public JsonErrorInput(XmlReader reader) { this.reader = reader; }
		/// <summary>The text to parse.</summary>
		public void p(string value) { text = value ?? ""; }
		/// <summary>Parses the text into the reader.</summary>
		public Task LP() { return reader.cM(text); }
		/// <summary>Selects a path.</summary>
		public void C(string path) { reader.cY(path); }
	}
}
