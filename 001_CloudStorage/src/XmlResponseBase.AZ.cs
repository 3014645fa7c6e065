using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>XmlResponseBase's names that the Azure clients call and its other half does not hold:
	/// reading the answer's XML by path, and the request helpers both clients share.</summary>
	internal abstract partial class XmlResponseBase {
		/// <summary>The reader of an error answer: p takes its text, b loads it as the answer's XML.</summary>
		protected internal ErrorBody iev { get { return errorBody ?? (errorBody = new ErrorBody(this)); } }
		private ErrorBody errorBody;

		protected internal sealed class ErrorBody {
			private readonly XmlResponseBase owner;
			private string text = "";
			internal ErrorBody(XmlResponseBase owner) { this.owner = owner; }
			public void p(string value) { text = value ?? ""; }
			public Task b() {
				owner.r();
				try {
					owner.Load(text);
				} catch (System.Xml.XmlException ex) {
					throw new ApiException(101, "The response is not well-formed XML: " + ex.Message);
				}
				return Task.FromResult(0);
			}
		}

		/// <summary>Drops the parsed answer.</summary>
		protected internal void r() {
			responseXml = null;
			selected = null;
		}

		private bool TrySelect(string path) {
			System.Xml.XmlNode node = Find(path);
			if (node == null) return false;
			selected = node;
			return true;
		}

		public void SelectNode(string path, int index, string subPath) { U(path, index, subPath); }
		public Task<bool> SelectNodeAsync(string path) { return Task.FromResult(TrySelect(path)); }
		public Task<bool> SelectNodeAsync(string path, int index, string subPath) { return Task.FromResult(TrySelect(path + "/[" + index + "]" + subPath)); }
		/// <summary>Selects path, false when absent.</summary>
		public new Task<bool> T(string path) { return Task.FromResult(TrySelect(path)); }
		/// <summary>Selects basePath followed by subPath, false when absent.</summary>
		public Task<bool> n(string basePath, string subPath) { return Task.FromResult(TrySelect(basePath + subPath)); }

		/// <summary>The path of the selected element, from the document element down, each step its index among
		/// its parent's elements ("/EnumerationResults/[2]/[3]").</summary>
		public new string W() {
			if (selected == null) return "";
			string path = "";
			System.Xml.XmlNode node = selected;
			while (node.ParentNode != null && node.ParentNode.NodeType == System.Xml.XmlNodeType.Element) {
				int index = 1;
				for (System.Xml.XmlNode sibling = node.PreviousSibling; sibling != null; sibling = sibling.PreviousSibling) {
					if (sibling.NodeType == System.Xml.XmlNodeType.Element) index++;
				}
				path = "/[" + index + "]" + path;
				node = node.ParentNode;
			}
			return "/" + node.LocalName + path;
		}
		/// <summary>The selected element's text as a number (0 when empty).</summary>
		public long g() { return GetNodeNumber(); }
		/// <summary>The selected element's text as a flag ("true").</summary>
		public new bool v() { return string.Equals(GetNodeText().Trim(), "true", StringComparison.OrdinalIgnoreCase); }

		/// <summary>Compares the first count characters of two texts (0 when they match).</summary>
		protected internal int l(string a, string b, int count) { return string.Compare(a ?? "", 0, b ?? "", 0, count, StringComparison.Ordinal); }
		/// <summary>The request body: count bytes of buffer from offset.</summary>
		protected internal void x(byte[] buffer, int offset, int count) {
			byte[] body = new byte[Math.Max(0, count)];
			if (count > 0) Array.Copy(buffer, offset, body, 0, count);
			SetPostData(body);
		}
	}
}
