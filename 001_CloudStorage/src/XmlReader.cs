using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>
	/// One value of a parsed JSON document: its name (the field name, or "json" for the root), its kind
	/// (0 object, 1 array, 2 string, 3 number, 4 true/false, 5 null), its text and its children.
	/// </summary>
	internal sealed class JsonNode {
		internal readonly string name;
		internal readonly int kind;
		internal string text = "";
		internal readonly List<JsonNode> children = new List<JsonNode>();
		internal JsonNode parent;
		internal JsonNode next;

		internal JsonNode(string name, int kind) {
			this.name = name;
			this.kind = kind;
		}

		/// <summary>The kind: 0 object, 1 array, 2 string, 3 number, 4 boolean, 5 null.</summary>
		public int GetKind() { return kind; }
		/// <summary>The field name.</summary>
		public string GetName() { return name; }
		/// <summary>The value as text: a string unquoted, a number or literal as written, an object or array as JSON.</summary>
		public string GetValue() { return kind == 0 || kind == 1 ? ToJson() : text; }
		/// <summary>The next sibling, or null.</summary>
		public JsonNode GetNext() { return next; }
		/// <summary>The first child, or null.</summary>
		public JsonNode GetFirstChild() { return children.Count == 0 ? null : children[0]; }

		internal void Add(JsonNode child) {
			child.parent = this;
			if (children.Count > 0) children[children.Count - 1].next = child;
			children.Add(child);
		}

		/// <summary>The node written back as JSON (a string quoted).</summary>
		internal string ToJson() {
			StringBuilder result = new StringBuilder();
			Write(result);
			return result.ToString();
		}

		private void Write(StringBuilder result) {
			switch (kind) {
				case 0:
				case 1:
					result.Append(kind == 0 ? '{' : '[');
					for (int i = 0; i < children.Count; i++) {
						if (i > 0) result.Append(',');
						if (kind == 0) {
							Quote(children[i].name, result);
							result.Append(':');
						}
						children[i].Write(result);
					}
					result.Append(kind == 0 ? '}' : ']');
					break;
				case 2:
					Quote(text, result);
					break;
				default:
					result.Append(text);
					break;
			}
		}

		private static void Quote(string value, StringBuilder result) {
			result.Append('"');
			foreach (char c in value) {
				switch (c) {
					case '"': result.Append("\\\""); break;
					case '\\': result.Append("\\\\"); break;
					case '\n': result.Append("\\n"); break;
					case '\r': result.Append("\\r"); break;
					case '\t': result.Append("\\t"); break;
					default:
						if (c < 32) result.Append("\\u").Append(((int)c).ToString("x4"));
						else result.Append(c);
						break;
				}
			}
			result.Append('"');
		}
	}

	/// <summary>
	/// The JSON reader of the async family: parses a response body and selects values by path ("/json" or
	/// "/" is the root, "/json/value/[2]/name" a field of the second element of the root's "value" array).
	/// </summary>
	internal sealed class XmlReader {
		private JsonNode root;
		private JsonNode current;
		private string currentPath = "";
		private bool jsonMode = true;
		private bool buildTree = true;

		public XmlReader() {
		}

		public XmlReader(object owner, object client) {
		}

		/// <summary>The selected node.</summary>
		public JsonNode Current { get { return current; } }

		/// <summary>Drops the parsed document.</summary>
		public void Clear() { Reset(); }
		public void Reset() {
			root = null;
			current = null;
			currentPath = "";
		}
		/// <summary>Read JSON (true).</summary>
		public void SetJsonMode(bool json) { jsonMode = json; }
		/// <summary>Keep the parsed tree for path selection (true).</summary>
		public void SetBuildTree(bool value) { buildTree = value; }

		/// <summary>Parses a JSON text and selects its root.</summary>
		public Task ParseAsync(string text) {
			if (!jsonMode) throw new ApiException(101, "Only JSON input is read.");
			int position = 0;
			JsonNode parsed = ParseValue(text ?? "", ref position, "json");
			SkipSpace(text, ref position);
			if (position < text.Length) throw new ApiException(101, "Unexpected text after the JSON value at position " + position + ".");
			root = parsed;
			current = root;
			currentPath = "/json";
			return Task.FromResult(0);
		}

		/// <summary>True when the path names a node of the document.</summary>
		public bool HasXPath(string path) { return Find(path) != null; }

		/// <summary>Selects the node at the path; error 102 when there is none.</summary>
		public void SelectXPath(string path) {
			JsonNode node = Find(path);
			if (node == null) throw new ApiException(102, "XPath not found: " + path + ".");
			current = node;
			currentPath = path;
		}

		/// <summary>The selected node as JSON text (a string keeps its quotes).</summary>
		public string GetXJson() { return current == null ? "" : current.ToJson(); }
		/// <summary>The number of children of the selected node.</summary>
		public int GetChildCount() { return current == null ? 0 : current.children.Count; }
		public string GetXPath() { return currentPath; }
		public void SetXPath(string path) { SelectXPath(path); }
		/// <summary>The selected node's value (a string unquoted).</summary>
		public string GetXText() { return current == null ? "" : current.GetValue(); }
		/// <summary>The value of a field of the selected node, "" when absent.</summary>
		public string GetChildText(string name) {
			if (current == null) return "";
			foreach (JsonNode child in current.children) if (child.name == name) return child.GetValue();
			return "";
		}

		private JsonNode Find(string path) {
			if (root == null || path == null) return null;
			JsonNode node;
			string rest = path.Trim();
			if (rest.StartsWith("/", StringComparison.Ordinal)) {
				node = root;
				rest = rest.TrimStart('/');
				if (rest == "json" || rest.StartsWith("json/", StringComparison.Ordinal)) rest = rest.Length == 4 ? "" : rest.Substring(5);
			} else {
				node = current;
			}
			foreach (string step in rest.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)) {
				if (node == null) return null;
				if (step == "..") {
					node = node.parent;
				} else if (step.StartsWith("[", StringComparison.Ordinal) && step.EndsWith("]", StringComparison.Ordinal)) {
					string index = step.Substring(1, step.Length - 2);
					int position;
					if (index == "last()" || index == "last") position = node.children.Count;
					else if (!int.TryParse(index, NumberStyles.Integer, CultureInfo.InvariantCulture, out position)) return null;
					node = position >= 1 && position <= node.children.Count ? node.children[position - 1] : null;
				} else {
					JsonNode found = null;
					foreach (JsonNode child in node.children) {
						if (child.name == step) {
							found = child;
							break;
						}
					}
					node = found;
				}
			}
			return node;
		}

		private static void SkipSpace(string text, ref int position) {
			while (position < text.Length && char.IsWhiteSpace(text[position])) position++;
		}

		private static JsonNode ParseValue(string text, ref int position, string name) {
			SkipSpace(text, ref position);
			if (position >= text.Length) throw new ApiException(101, "Unexpected end of JSON text.");
			char c = text[position];
			if (c == '{') {
				JsonNode node = new JsonNode(name, 0);
				position++;
				SkipSpace(text, ref position);
				if (position < text.Length && text[position] == '}') {
					position++;
					return node;
				}
				while (true) {
					SkipSpace(text, ref position);
					if (position >= text.Length || text[position] != '"') throw Unexpected(text, position);
					string field = ParseString(text, ref position);
					SkipSpace(text, ref position);
					if (position >= text.Length || text[position] != ':') throw Unexpected(text, position);
					position++;
					node.Add(ParseValue(text, ref position, field));
					SkipSpace(text, ref position);
					if (position < text.Length && text[position] == ',') {
						position++;
						continue;
					}
					if (position < text.Length && text[position] == '}') {
						position++;
						return node;
					}
					throw Unexpected(text, position);
				}
			}
			if (c == '[') {
				JsonNode node = new JsonNode(name, 1);
				position++;
				SkipSpace(text, ref position);
				if (position < text.Length && text[position] == ']') {
					position++;
					return node;
				}
				while (true) {
					node.Add(ParseValue(text, ref position, name));
					SkipSpace(text, ref position);
					if (position < text.Length && text[position] == ',') {
						position++;
						continue;
					}
					if (position < text.Length && text[position] == ']') {
						position++;
						return node;
					}
					throw Unexpected(text, position);
				}
			}
			if (c == '"') {
				JsonNode node = new JsonNode(name, 2);
				node.text = ParseString(text, ref position);
				return node;
			}
			int start = position;
			while (position < text.Length && ",}] \t\r\n".IndexOf(text[position]) < 0) position++;
			string literal = text.Substring(start, position - start);
			int kind;
			double number;
			if (literal == "true" || literal == "false") kind = 4;
			else if (literal == "null") kind = 5;
			else if (literal.Length > 0 && double.TryParse(literal, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) kind = 3;
			else throw Unexpected(text, start);
			JsonNode value = new JsonNode(name, kind);
			value.text = literal;
			return value;
		}

		private static string ParseString(string text, ref int position) {
			StringBuilder result = new StringBuilder();
			position++;
			while (position < text.Length) {
				char c = text[position++];
				if (c == '"') return result.ToString();
				if (c != '\\') {
					result.Append(c);
					continue;
				}
				if (position >= text.Length) break;
				char escape = text[position++];
				switch (escape) {
					case 'n': result.Append('\n'); break;
					case 'r': result.Append('\r'); break;
					case 't': result.Append('\t'); break;
					case 'b': result.Append('\b'); break;
					case 'f': result.Append('\f'); break;
					case 'u':
						if (position + 4 > text.Length) throw Unexpected(text, position);
						result.Append((char)int.Parse(text.Substring(position, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture));
						position += 4;
						break;
					default: result.Append(escape); break;
				}
			}
			throw new ApiException(101, "Unterminated string in JSON text.");
		}

		private static ApiException Unexpected(string text, int position) {
			return new ApiException(101, "Unexpected character in JSON text at position " + position + ".");
		}
	}
}
