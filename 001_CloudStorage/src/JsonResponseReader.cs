/*
 * Parses a JSON text by recursive descent into a tree of Node values, then lets callers select one
 * node by a slash path and read it back. Parse must run before the path and value methods. Until
 * then, after Reset, or when tree building is off, root is null, so every lookup fails and
 * GetValue returns "". Parse selects the document; SelectPath moves the selection, and GetValue
 * and GetChildCount read whatever is selected. Malformed JSON raises ServiceException 303 and a
 * path with no node raises 207.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace CloudStorage {
	/// <summary>Reads a JSON response into a tree and selects values by path: "/json" is the document,
	/// then one step a name ("Marker"), an array item ("[1]", 1-based) or both ("Events[2]").
	/// GetValue gives the selected value as JSON text (a string in quotes, unescaped).</summary>
	internal sealed class JsonResponseReader {
		/// <summary>
		/// Object members stay in document order as key/node pairs, so duplicate keys are all kept
		/// and a name lookup finds the first.
		/// </summary>
		private sealed class Node {
			public char Kind; // o object, a array, s string, n number/true/false/null
			public string Text = "";
			/// <summary>
			/// Raw is the exact source slice of the value, brackets and inner whitespace included,
			/// so GetValue can return objects and arrays as written.
			/// </summary>
			public string Raw = "";
			public readonly List<KeyValuePair<string, Node>> Members = new List<KeyValuePair<string, Node>>();
			public readonly List<Node> Items = new List<Node>();
		}

		private readonly object sink;
		private readonly object owner;
		private Node root, selected;
		private bool buildTree = true;
		private string text = "";
		private int pos;

		public JsonResponseReader(object sink, object owner) { this.sink = sink; this.owner = owner; }

		public void Reset() { root = selected = null; text = ""; }
		public void SetBuildTree(bool value) { buildTree = value; }

		public void Parse(string json) {
			text = json ?? "";
			pos = 0;
			// One value must be followed only by whitespace: for "{} x" the object ends at offset
			// 2, Skip stops at 3, and 303 is thrown with offset 3.
			Node doc = ReadValue();
			Skip();
			if (pos < text.Length) throw new ServiceException(303, "Invalid JSON: unexpected text at offset " + pos + ".");
			// With tree building off the text is still fully checked, but nothing stays
			// selectable.
			root = buildTree ? doc : null;
			selected = root;
		}

		public bool HasPath(string path) { return Find(path) != null; }
		public void SelectPath(string path) {
			Node node = Find(path);
			if (node == null) throw new ServiceException(207, "Invalid JSON path: " + path);
			selected = node;
		}
		public string GetValue() {
			if (selected == null) return "";
			// A string comes back as its unescaped text between quotes, a scalar token as written,
			// and an object or array as its raw slice.
			return selected.Kind == 's' ? "\"" + selected.Text + "\"" : selected.Kind == 'n' ? selected.Text : selected.Raw;
		}
		public int GetChildCount() {
			if (selected == null) return 0;
			return selected.Kind == 'a' ? selected.Items.Count : selected.Members.Count;
		}

		/// <summary>
		/// The first non-empty segment must be "json" and empty segments are dropped, so
		/// "//json//Marker" equals "/json/Marker"; name matching is case-sensitive.
		/// </summary>
		private Node Find(string path) {
			if (root == null || path == null) return null;
			string[] steps = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
			if (steps.Length == 0 || steps[0] != "json") return null;
			Node node = root;
			for (int i = 1; i < steps.Length && node != null; i++) {
				string step = steps[i];
				int bracket = step.IndexOf('[');
				string name = bracket >= 0 ? step.Substring(0, bracket) : step;
				if (name.Length > 0) {
					Node found = null;
					foreach (KeyValuePair<string, Node> m in node.Members) if (m.Key == name) { found = m.Value; break; }
					node = found;
				}
				// Brackets chain within one step: "Events[2][1]" takes the second item of Events,
				// then that item's first child. On an object, an index counts members in order.
				while (node != null && bracket >= 0) {
					int close = step.IndexOf(']', bracket);
					int index;
					// A malformed index makes the whole path fail (HasPath false, SelectPath 207)
					// rather than throwing here.
					if (close < 0 || !int.TryParse(step.Substring(bracket + 1, close - bracket - 1), out index)) return null;
					// Indexes are 1-based; 0 or past the end gives null and ends the walk.
					if (node.Kind == 'a') node = index >= 1 && index <= node.Items.Count ? node.Items[index - 1] : null;
					else node = index >= 1 && index <= node.Members.Count ? node.Members[index - 1].Value : null;
					bracket = step.IndexOf('[', close);
				}
			}
			return node;
		}

		private void Skip() { while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++; }

		private Node ReadValue() {
			Skip();
			if (pos >= text.Length) throw new ServiceException(303, "Invalid JSON: unexpected end of text.");
			int start = pos;
			Node node = new Node();
			char c = text[pos];
			if (c == '{') {
				node.Kind = 'o'; pos++; Skip();
				// Empty object shortcut; otherwise each pass reads key, colon and value, then a
				// comma continues and anything else must be '}'.
				if (pos < text.Length && text[pos] == '}') pos++;
				else for (;;) {
					Skip();
					string key = ReadString();
					Skip();
					Expect(':');
					node.Members.Add(new KeyValuePair<string, Node>(key, ReadValue()));
					Skip();
					if (pos < text.Length && text[pos] == ',') { pos++; continue; }
					Expect('}');
					break;
				}
			} else if (c == '[') {
				node.Kind = 'a'; pos++; Skip();
				if (pos < text.Length && text[pos] == ']') pos++;
				else for (;;) {
					node.Items.Add(ReadValue());
					Skip();
					if (pos < text.Length && text[pos] == ',') { pos++; continue; }
					Expect(']');
					break;
				}
			} else if (c == '"') {
				node.Kind = 's'; node.Text = ReadString();
			} else {
				node.Kind = 'n';
				while (pos < text.Length && "{}[],:".IndexOf(text[pos]) < 0 && !char.IsWhiteSpace(text[pos])) pos++;
				node.Text = text.Substring(start, pos - start);
				if (node.Text.Length == 0) throw new ServiceException(303, "Invalid JSON: unexpected '" + c + "' at offset " + start + ".");
			}
			node.Raw = text.Substring(start, pos - start);
			return node;
		}

		private void Expect(char c) {
			Skip();
			if (pos >= text.Length || text[pos] != c) throw new ServiceException(303, "Invalid JSON: '" + c + "' expected at offset " + pos + ".");
			pos++;
		}

		private string ReadString() {
			Expect('"');
			StringBuilder sb = new StringBuilder();
			while (pos < text.Length && text[pos] != '"') {
				char c = text[pos++];
				if (c != '\\') { sb.Append(c); continue; }
				char e = text[pos++];
				switch (e) {
					case 'n': sb.Append('\n'); break;
					case 't': sb.Append('\t'); break;
					case 'r': sb.Append('\r'); break;
					case 'b': sb.Append('\b'); break;
					case 'f': sb.Append('\f'); break;
					case 'u': sb.Append((char)int.Parse(text.Substring(pos, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture)); pos += 4; break;
					default: sb.Append(e); break;
				}
			}
			// A string with no closing quote runs to the end, where this Expect raises 303.
			Expect('"');
			return sb.ToString();
		}
	}
}
