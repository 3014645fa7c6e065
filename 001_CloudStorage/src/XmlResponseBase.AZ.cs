using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>XmlResponseBase's reading of the XML answer, as the Azure clients name it (part AZ).</summary>
	internal abstract partial class XmlResponseBase {
		protected internal ResponseXmlDocument iev = new ResponseXmlDocument();

		/// <summary>The request's headers (the list that AddRequestHeader fills and the signer reads).</summary>
		protected internal ObjectList2 ico { get { return RequestHeaders; } }

		/// <summary>Drops the parsed answer.</summary>
		protected internal void r() { iev.r(); }

		private void SelectOrFail(string path) {
			if (!iev.Select(path)) throw new ApiException(102, "XPath not found: " + path + ".");
		}

		/// <summary>Selects the index-th child element (one-based) of the element at path.</summary>
		public void H(string path, int index) { SelectOrFail(path + "/[" + index + "]"); }
		public void SelectNode(string path, int index, string subPath) { U(path, index, subPath); }
		public Task<bool> SelectNodeAsync(string path) { return Task.FromResult(iev.Select(path)); }
		public Task<bool> SelectNodeAsync(string path, int index, string subPath) { return Task.FromResult(iev.Select(path + "/[" + index + "]" + subPath)); }
		/// <summary>Selects path, false when absent.</summary>
		public new Task<bool> T(string path) { return Task.FromResult(iev.Select(path)); }
		/// <summary>Selects basePath followed by subPath, false when absent.</summary>
		public Task<bool> n(string basePath, string subPath) { return Task.FromResult(iev.Select(basePath + subPath)); }
		/// <summary>The path of the selected element.</summary>
		public new string W() { return iev.Path(); }
		/// <summary>The selected element's text.</summary>
		public string I() { return iev.Text(); }
		/// <summary>The selected element's text as a number (0 when empty).</summary>
		public long g() {
			long value;
			return long.TryParse(iev.Text().Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : 0L;
		}
		/// <summary>The selected element's text as a flag ("true").</summary>
		public new bool v() { return string.Equals(iev.Text().Trim(), "true", StringComparison.OrdinalIgnoreCase); }
		/// <summary>Compares the first count characters of two texts (0 when they match).</summary>
		protected internal int l(string a, string b, int count) { return string.Compare(a ?? "", 0, b ?? "", 0, count, StringComparison.Ordinal); }
		/// <summary>The request body: count bytes of buffer from offset.</summary>
		protected internal void x(byte[] buffer, int offset, int count) {
			byte[] body = new byte[Math.Max(0, count)];
			if (count > 0) Array.Copy(buffer, offset, body, 0, count);
			LF(body);
		}
	}
}
