using System;
using System.Text;

namespace CloudStorage {
	/// <summary>Makes ResetRequest reachable under both access levels its clients override it with: the public
	/// virtual of GlacierRequestBase hands over to StorageOperation's own.</summary>
	internal abstract class StorageOperationBase : GlacierRequestBase {
		protected StorageOperationBase(object owner, object settings) : base(owner, settings) { }
		public sealed override void ResetRequest() { ResetStorage(); }
		protected internal abstract void ResetStorage();
	}

	/// <summary>The XML request base of the Azure Blob client: an XML body writer (xmlBody), the response read into
	/// a MarkupReader tree (f) and walked by path (MoveTo, TryMoveTo, MoveToChild, MoveToChildPath: "/a/b", "[i]" the i-th child), and the
	/// Azure error header.</summary>
	internal abstract class StorageOperation : StorageOperationBase {
		protected internal new readonly XmlInput f;
		protected internal readonly XmlBodyWriter xmlBody = new XmlBodyWriter();

		protected StorageOperation(object owner, object settings) : base(owner, settings) { f = new XmlInput(new MarkupReader(null, this)); }

		protected internal sealed override void ResetStorage() { ResetRequest(); }
		protected internal new virtual void ResetRequest() { ResetRequestLists(); }

		// ---- the response tree ----
		/// <summary>Starts a new document.</summary>
		public void ResetResponseTree() { f.Reset(); }
		protected internal override void OnResponseText(TextBuffer content) { ResetResponseTree(); if (content.GetLength() > 0) { f.AppendText(content.GetText()); f.Finish(); } }
		/// <summary>Moves to path; throws when it is not there.</summary>
		public void MoveTo(string path) { f.Reader.ValidateXPath(path); }
		/// <summary>Moves to path when it is there.</summary>
		public bool TryMoveTo(string path) { if (!f.Reader.HasXPathMatch(path)) return false; MoveTo(path); return true; }
		public bool TryMoveTo(string path, string suffix) { return TryMoveTo(path + suffix); }
		public bool TryReadChild(string path, string name, TextBuffer result) { if (!TryMoveTo(path + "/" + name)) return false; result.SetText(S()); return true; }
		public bool TryRead(string path, TextBuffer result) { if (!TryMoveTo(path)) return false; result.SetText(S()); return true; }
		/// <summary>Moves to the index-th child of path (1-based).</summary>
		public void MoveToChild(string path, int index) { MoveTo(path + "/[" + index + "]"); }
		public void MoveToChildPath(string path, int index, string suffix) { MoveTo(path + "/[" + index + "]" + suffix); }
		public bool TryMoveToChildPath(string path, int index, string suffix) { return TryMoveTo(path + "/[" + index + "]" + suffix); }
		/// <summary>The current element's text.</summary>
		public new string S() { return f.Reader.GetAccumulatedText(); }
		public bool ReadBool() { return string.Equals(S().Trim(), "true", StringComparison.OrdinalIgnoreCase); }
		public new int C() { return (int)ByteArrayHelper.ParseLong(S().Trim()); }
		public long ReadLong() { return ByteArrayHelper.ParseLong(S().Trim()); }
		/// <summary>The number of child elements of the current element.</summary>
		public int CountChildren() { return f.Reader.GetNodeIndex(); }
		/// <summary>The current element's path (with positions).</summary>
		public new string I() { return f.Reader.GetCurrentAttributeValue(); }
		/// <summary>The current element's name.</summary>
		public string GetElementName() { return f.Reader.GetNodeValue(); }
		/// <summary>The response is XML.</summary>
		public bool IsXmlResponse() { return ResponseContentType().Contains("xml"); }

		// ---- the request ----
		/// <summary>Starts an XML request body.</summary>
		public void StartXmlBody() { xmlBody.Start(); }
		public void WriteElement(string name, string value) { xmlBody.Element(name, value); }
		public void AddHeaderLong(string header, long value) { AddHeader(header, value.ToString()); }
		public long ParseLong(string text) { return ByteArrayHelper.ParseLong((text ?? "").Trim()); }
		/// <summary>A new block id (unique within the upload).</summary>
		public void NewBlockId(TextBuffer blockId) { blockId.SetText(Guid.NewGuid().ToString("N")); }
		/// <summary>The name of a method code.</summary>
		public void GetMethodName(int method, TextBuffer name) { string[] m = { "", "GET", "POST", "HEAD", "OPTIONS", "PUT", "DELETE", "PATCH" }; name.SetText(method > 0 && method < m.Length ? m[method] : "GET"); }
		/// <summary>The reason phrase of the last status line.</summary>
		public string GetReasonPhrase(string statusCode) { string line = GetStatusLine(); int i = line.IndexOf(" " + statusCode + " "); return i < 0 ? line : line.Substring(i + statusCode.Length + 2); }
		public int IndexOfParam(ObjectList list, string name) {
			for (int i = 0; i < list.Count; i++) if (((NameValuePair)list[i]).GetName() == name) return i;
			return -1;
		}
		/// <summary>The headers of the last response.</summary>
		public ObjectList GetResponseHeaderList() {
			ObjectList list = new ObjectList();
			foreach (string line in GetResponseHeaders().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries)) {
				int colon = line.IndexOf(':');
				if (colon > 0) list.Add(new ResponseHeader(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()));
			}
			return list;
		}

		/// <summary>An error answer without a body: the service's error header, when it sent one.</summary>
		protected internal virtual void CheckServerError() {
			string code = GetResponseHeader("x-ms-error-code");
			if (code.Length > 0) throw new ServiceException(600, "Server Error [" + code + "]");
		}
		protected internal override void OnEmptyError() { CheckServerError(); }
	}

	/// <summary>The response text of StorageOperation, read into a MarkupReader tree.</summary>
	internal sealed class XmlInput {
		public readonly MarkupReader Reader;
		public XmlInput(MarkupReader reader) { Reader = reader; Reset(); }
		public void Reset() { Reader.ResetParser(); Reader.SetBuildTree(true); }
		/// <summary>Adds text to the document.</summary>
		public void AppendText(string text) { Reader.AppendText(text); }
		/// <summary>Ends the document (the tree is complete).</summary>
		public void Finish() { Reader.FinishParse(false); }
	}

	/// <summary>Writes an XML request body: Open opens an element, Close closes it, CloseAll ends the document, GetText gives the text.</summary>
	internal sealed class XmlBodyWriter {
		private readonly StringBuilder text = new StringBuilder();
		private readonly System.Collections.Generic.Stack<string> open = new System.Collections.Generic.Stack<string>();
		public void Start() { text.Clear(); open.Clear(); text.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>"); }
		public void Open(string name, string ns) { text.Append('<').Append(name); if (!string.IsNullOrEmpty(ns)) text.Append(" xmlns=\"").Append(Escape(ns)).Append('"'); text.Append('>'); open.Push(name); }
		public void Close() { if (open.Count > 0) text.Append("</").Append(open.Pop()).Append('>'); }
		public void CloseAll() { while (open.Count > 0) Close(); }
		public void Element(string name, string value) { text.Append('<').Append(name).Append('>').Append(Escape(value)).Append("</").Append(name).Append('>'); }
		public string GetText() { return text.ToString(); }
		private static string Escape(string s) { return (s ?? "").Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;"); }
	}

	/// <summary>A response header (name b(), value n()).</summary>
	internal sealed class ResponseHeader : NameValuePair {
		public ResponseHeader(string name, string value) : base(name, value) { }
	}
}
