using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The XML answer of an Azure request (Blob and File services), read by path: "/EnumerationResults/Blobs"
	/// names elements from the document element down, "[n]" the n-th child element (one-based).</summary>
	internal sealed class ResponseXmlDocument {
		private string text = "";
		private System.Xml.XmlDocument document;
		private System.Xml.XmlElement current;
		private string currentPath = "";

		/// <summary>The text to parse.</summary>
		public void p(string value) { text = value ?? ""; }

		/// <summary>Parses the text (an answer that is not XML, such as a blob's bytes, leaves no document).</summary>
		public Task b() {
			r();
			string trimmed = text.TrimStart('\uFEFF', ' ', '\t', '\r', '\n');
			if (trimmed.StartsWith("<", StringComparison.Ordinal)) {
				System.Xml.XmlDocument parsed = new System.Xml.XmlDocument();
				try {
					parsed.LoadXml(trimmed);
				} catch (System.Xml.XmlException ex) {
					throw new ApiException(101, "The response is not well-formed XML: " + ex.Message);
				}
				document = parsed;
				current = parsed.DocumentElement;
				currentPath = "/" + current.LocalName;
			}
			return Task.FromResult(0);
		}

		/// <summary>Drops the document.</summary>
		public void r() {
			document = null;
			current = null;
			currentPath = "";
		}

		/// <summary>Selects the element at path; false (selection unchanged) when there is none.</summary>
		public bool Select(string path) {
			System.Xml.XmlElement found = Find(path);
			if (found == null) return false;
			current = found;
			currentPath = path;
			return true;
		}

		public string Path() { return currentPath; }
		public string Name() { return current == null ? "" : current.LocalName; }
		public string Text() { return current == null ? "" : current.InnerText; }

		public int Count() {
			int count = 0;
			if (current != null) foreach (System.Xml.XmlNode child in current.ChildNodes) if (child is System.Xml.XmlElement) count++;
			return count;
		}

		private System.Xml.XmlElement Find(string path) {
			if (document == null || path == null) return null;
			string[] steps = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
			if (steps.Length == 0 || steps[0] != document.DocumentElement.LocalName) return null;
			System.Xml.XmlElement node = document.DocumentElement;
			for (int i = 1; i < steps.Length && node != null; i++) {
				string step = steps[i];
				System.Xml.XmlElement next = null;
				int index = 0, wanted = -1;
				if (step.StartsWith("[", StringComparison.Ordinal) && step.EndsWith("]", StringComparison.Ordinal)) {
					if (!int.TryParse(step.Substring(1, step.Length - 2), NumberStyles.Integer, CultureInfo.InvariantCulture, out wanted)) return null;
				}
				foreach (System.Xml.XmlNode child in node.ChildNodes) {
					System.Xml.XmlElement element = child as System.Xml.XmlElement;
					if (element == null) continue;
					index++;
					if (wanted >= 0 ? index == wanted : element.LocalName == step) {
						next = element;
						break;
					}
				}
				node = next;
			}
			return node;
		}
	}
}
