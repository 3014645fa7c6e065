using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;

// The parser's and the XML component's event interfaces, and the XML writer behind MarkupProcessor,
// written from their calls.
namespace CloudStorage {
	/// <summary>Receives XmlTextParser's events.</summary>
	internal interface IMarkupProcessor {
		/// <summary>Characters.</summary>
		void uR(string text);
		/// <summary>Start of a prefix mapping.</summary>
		void AO(string prefix, string uri);
		/// <summary>End of a prefix mapping.</summary>
		void uf(string prefix);
		void um(string text);
		/// <summary>An entity to evaluate: the handler may replace value[0].</summary>
		void As(string entity, string[] value);
		void c(string namespaceUri, string localName, string qualifiedName, bool selfClosing);
		void t(string namespaceUri, string localName, string qualifiedName, bool selfClosing);
		void uQ(string text);
		void uX(string text);
		void Aw(string name, string content);
		void uc(string text);
		void FireError(int code, string description);
	}

	/// <summary>Receives the XML component's events (MarkupProcessor's Notify methods).</summary>
	internal interface IProcessingListener {
		void S(string text);
		void c(string name, string value);
		void b(string text);
		void q(string text);
		void p(string name, string[] values);
		void i(string namespaceUri, string localName, string qualifiedName, bool selfClosing);
		void v(string namespaceUri, string localName, string qualifiedName, bool selfClosing);
		void K(string text);
		void o(string text);
		void v(string prefix, string uri);
		void m(string name);
		void m(int code, string description);
		void j(string text);
	}

	/// <summary>The XML component's settings interface (config names that MarkupProcessor answers).</summary>
	internal interface IProcessingOptions {
	}

	/// <summary>The XML declaration that MarkupProcessor writes: version, standalone and encoding.</summary>
	internal sealed class FormatSettings {
		private string version;
		private string standalone;
		private string encoding;
		private bool omit;

		public FormatSettings() { Reset(); }

		/// <summary>Back to version 1.0, no standalone, no encoding, declaration written.</summary>
		public void Reset() {
			version = "1.0";
			standalone = "";
			encoding = "";
			omit = false;
		}

		public string GetVersion() { return version; }
		public string GetStandalone() { return standalone; }
		public string GetEncoding() { return encoding; }
		/// <summary>True when no declaration is to be written.</summary>
		public bool IsOmitted() { return omit; }
	}

	/// <summary>
	/// Writes an XML document element by element. The text is kept until EndDocument() closes the document, and
	/// then goes to the output file, the output stream, or stays in memory (GetOutput()).
	/// </summary>
	internal sealed class OutputWriter : CharsetHolder {
		private readonly MarkupProcessor processor;
		private readonly StringBuilder text = new StringBuilder();
		private readonly Stack<string> open = new Stack<string>();
		private byte[] output = CharsetHolder.awa;
		private string outputFile = "";
		private IAuthMethod outputStream;
		private bool closeStream = true;
		private bool startTagOpen;
		private bool childElements;
		private char quote = '"';
		private string eol = "\r\n";
		private string indent = "";

		public OutputWriter(MarkupProcessor processor, object owner) : base(owner) {
			this.processor = processor;
		}

		public char GetQuote() { return quote; }
		public void SetQuote(char value) { quote = value; }
		public string GetEol() { return eol; }
		public void SetEol(string value) { eol = value ?? ""; }
		public string GetIndent() { return indent; }
		public void SetIndent(string value) { indent = value ?? ""; }
		public void SetOutputFile(string file) { outputFile = file ?? ""; }
		public void SetOutputStream(IAuthMethod stream) { outputStream = stream; }
		public void SetCloseStream(bool close) { closeStream = close; }

		/// <summary>The document written so far (the last closed one), in the charset.</summary>
		public byte[] GetOutput() { return output.Length > 0 || text.Length == 0 ? output : awn.Encode(text.ToString()); }

		/// <summary>Starts a new document.</summary>
		public void StartDocument() {
			text.Length = 0;
			open.Clear();
			output = CharsetHolder.awa;
			startTagOpen = false;
			childElements = false;
		}

		/// <summary>The XML declaration.</summary>
		public async Task WriteDeclaration(string version, bool standalone, string encoding) {
			text.Append("<?xml version=").Append(quote).Append(version).Append(quote);
			if (!string.IsNullOrEmpty(encoding)) text.Append(" encoding=").Append(quote).Append(encoding).Append(quote);
			if (standalone) text.Append(" standalone=").Append(quote).Append("yes").Append(quote);
			text.Append("?>").Append(eol);
		}

		/// <summary>Opens an element; a namespace URI is declared for the name's prefix.</summary>
		public async Task StartElement(string name, string namespaceUri) {
			CloseStartTag();
			NewLine(open.Count);
			text.Append('<').Append(name);
			if (!string.IsNullOrEmpty(namespaceUri)) {
				int colon = name.IndexOf(':');
				text.Append(colon > 0 ? " xmlns:" + name.Substring(0, colon) : " xmlns").Append('=').Append(quote).Append(Escape(namespaceUri, true)).Append(quote);
			}
			open.Push(name);
			startTagOpen = true;
			childElements = false;
		}

		/// <summary>An attribute of the element just opened.</summary>
		public async Task WriteAttribute(string name, string namespaceUri, string value) {
			if (!startTagOpen) throw new ApiException(401, "No element is open to take attribute " + name + ".");
			if (!string.IsNullOrEmpty(namespaceUri)) {
				int colon = name.IndexOf(':');
				if (colon > 0) text.Append(" xmlns:").Append(name.Substring(0, colon)).Append('=').Append(quote).Append(Escape(namespaceUri, true)).Append(quote);
			}
			text.Append(' ').Append(name).Append('=').Append(quote).Append(Escape(value, true)).Append(quote);
		}

		/// <summary>Closes the innermost open element.</summary>
		public async Task EndElement() {
			if (open.Count == 0) throw new ApiException(402, "No element is open.");
			string name = open.Pop();
			if (startTagOpen) {
				text.Append("/>");
				startTagOpen = false;
			}
			else {
				if (childElements) NewLine(open.Count);
				text.Append("</").Append(name).Append('>');
			}
			childElements = true;
		}

		/// <summary>An element with its text.</summary>
		public async Task WriteElement(string name, string namespaceUri, string value) {
			await StartElement(name, namespaceUri);
			await WriteText(value);
			childElements = false;
			await EndElement();
		}

		/// <summary>Text, escaped.</summary>
		public async Task WriteText(string value) {
			CloseStartTag();
			text.Append(Escape(value, false));
		}

		/// <summary>A CDATA section.</summary>
		public async Task WriteCData(string value) {
			CloseStartTag();
			text.Append("<![CDATA[").Append(value).Append("]]>");
		}

		/// <summary>A comment.</summary>
		public async Task WriteComment(string value) {
			CloseStartTag();
			NewLine(open.Count);
			text.Append("<!--").Append(value).Append("-->");
		}

		/// <summary>Raw markup, as given.</summary>
		public async Task WriteRaw(string value) {
			CloseStartTag();
			text.Append(value);
		}

		/// <summary>Closes the open elements and delivers the document.</summary>
		public async Task EndDocument() {
			while (open.Count > 0) await EndElement();
			output = awn.Encode(text.ToString());
			text.Length = 0;
			try {
				if (outputFile.Length > 0) {
					File.WriteAllBytes(outputFile, output);
				}
				else if (outputStream != null) {
					await outputStream.WriteAsync(output, 0, output.Length);
					await outputStream.FlushAsync();
					if (closeStream) outputStream.CloseStream();
				}
			}
			catch (IOException ex) {
				throw new ApiException(ex, 305, "Can't write output: " + ApiException.ErrorMessage(ex));
			}
		}

		private void CloseStartTag() {
			if (startTagOpen) {
				text.Append('>');
				startTagOpen = false;
			}
		}

		private void NewLine(int depth) {
			if (indent.Length == 0 || text.Length == 0) return;
			text.Append(eol);
			for (int level = 0; level < depth; level++) text.Append(indent);
		}

		private string Escape(string value, bool attribute) {
			StringBuilder result = new StringBuilder();
			foreach (char ch in value ?? "") {
				switch (ch) {
					case '&': result.Append("&amp;"); break;
					case '<': result.Append("&lt;"); break;
					case '>': result.Append("&gt;"); break;
					case '"': result.Append(attribute && quote == '"' ? "&quot;" : "\""); break;
					case '\'': result.Append(attribute && quote == '\'' ? "&apos;" : "'"); break;
					default: result.Append(ch); break;
				}
			}
			return result.ToString();
		}
	}
}
