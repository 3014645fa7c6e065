using System.Security;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>Writes the XML body of an Azure request (block lists, access policies). The short names are the
	/// ones BlobContainerClient's block list upload uses: p start element, Z end element, I end document, g text.</summary>
	internal sealed class RequestXmlWriter {
		private readonly StringBuilder xml = new StringBuilder();
		private readonly System.Collections.Generic.Stack<string> open = new System.Collections.Generic.Stack<string>();

		/// <summary>Starts a new document.</summary>
		public void Reset() {
			xml.Length = 0;
			open.Clear();
			xml.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
		}

		public Task WriteStartElementAsync(string name, string namespaceUri) {
			xml.Append('<').Append(name);
			if (!string.IsNullOrEmpty(namespaceUri)) xml.Append(" xmlns=\"").Append(SecurityElement.Escape(namespaceUri)).Append('"');
			xml.Append('>');
			open.Push(name);
			return Task.FromResult(0);
		}

		public Task WriteStringAsync(string text) {
			xml.Append(SecurityElement.Escape(text ?? ""));
			return Task.FromResult(0);
		}

		public Task WriteEndElementAsync() {
			xml.Append("</").Append(open.Pop()).Append('>');
			return Task.FromResult(0);
		}

		public async Task WriteEndDocumentAsync() {
			while (open.Count > 0) await WriteEndElementAsync();
		}

		public string GetXml() { return xml.ToString(); }

		public Task p(string name, string namespaceUri) { return WriteStartElementAsync(name, namespaceUri); }
		public Task Z() { return WriteEndElementAsync(); }
		public Task I() { return WriteEndDocumentAsync(); }
		public string g() { return GetXml(); }
	}
}
