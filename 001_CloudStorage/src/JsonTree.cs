/*
 * Holds a JSON writer and a tree-building JSON reader in one component, sharing only Reset. The
 * writer keeps a stack with one flag per open object or array, so a comma goes before every
 * element except the first at each level, and a pending name is written before the next element.
 * The reader collects input through Load or AppendInput. Parse then builds JsonTreeNode children
 * linked to their parents, and sets the current node to the document. Path methods resolve from
 * the root or from the current node, and the getters read the current node.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace CloudStorage {
	/// <summary>A node of JsonComponent's JSON tree: its name (XChildName) and text (XChildXText).</summary>
	internal sealed class JsonTreeNode {
		/// <summary>
		/// Set by Read: "json" for the document, the key for a member, "[i]" counting from 1 for an
		/// array item.
		/// </summary>
		internal readonly string Name;
		internal readonly char Kind; // o object, a array, s string, n number/true/false/null
		internal string Text = "";
		internal string Raw = "";
		/// <summary>
		/// Null only on the root; ".." and GetPath walk upward through it.
		/// </summary>
		internal JsonTreeNode Parent;
		internal readonly List<JsonTreeNode> Children = new List<JsonTreeNode>();
		internal JsonTreeNode(string name, char kind) { Name = name; Kind = kind; }
		/// <summary>The name ("json" for the document, the member name, or "[i]" for an array item).</summary>
		public string GetName() { return Name; }
		/// <summary>The text: a string unquoted, a number, true, false or null as written, an object or array as JSON.</summary>
		public string GetText() { return Kind == 's' || Kind == 'n' ? Text : Raw; }
	}

	/// <summary>The sync family's JSON component: a writer that builds a request body (objects, arrays, typed
	/// values: 0/1 raw JSON, 2 string, 3 number, 4 true/false, 5 null) and a reader that parses a response
	/// into a tree and moves over it by path ("/json", "/json/name", "/json/items/[2]/id", ".." for the parent).</summary>
	internal sealed class JsonComponent {
		private readonly object owner, context;
		private readonly StringBuilder output = new StringBuilder();
		/// <summary>
		/// One entry per open object or array, true until that level's first element is written.
		/// </summary>
		private readonly Stack<bool> first = new Stack<bool>();
		/// <summary>
		/// Written and cleared by the next Separator, so it applies to exactly one element.
		/// </summary>
		private string pendingName;
		private readonly StringBuilder input = new StringBuilder();
		private JsonTreeNode root, current;
		private bool buildTree = true;
		private int valueMode = 3;
		private string text;
		private int pos;

		public JsonComponent(object owner, object context) { this.owner = owner; this.context = context; }

		/// <summary>Back to an empty writer and reader.</summary>
		public void Reset() { output.Clear(); first.Clear(); pendingName = null; input.Clear(); root = current = null; }
		public void SetBuildTree(bool value) { buildTree = value; }
		public void SetValueMode(int mode) { valueMode = mode; }
		public bool GetBuildTree() { return buildTree; }

		// ---- writer ----
		private void Separator() {
			// Example: BeginObject, then WriteProperty("a","1",3) and WriteProperty("b","x",2),
			// then EndObject gives {"a":1,"b":"x"}; only the second property finds the flag false
			// and gets a comma.
			if (first.Count > 0) { if (!first.Peek()) output.Append(','); first.Pop(); first.Push(false); }
			if (pendingName != null) { output.Append(Quote(pendingName)).Append(':'); pendingName = null; }
		}
		/// <summary>The name of the next object or array.</summary>
		public void SetNextName(string name) { pendingName = name; }
		public void BeginObject() { Separator(); output.Append('{'); first.Push(true); }
		/// <summary>
		/// Ending needs no separator; it pops the level so the parent's flag governs the next
		/// comma.
		/// </summary>
		public void EndObject() { output.Append('}'); if (first.Count > 0) first.Pop(); }
		public void BeginArray() { Separator(); output.Append('['); first.Push(true); }
		public void EndArray() { output.Append(']'); if (first.Count > 0) first.Pop(); }
		/// <summary>
		/// Setting the name here replaces any name left by SetNextName.
		/// </summary>
		public void WriteProperty(string name, string value, int type) { pendingName = name; Separator(); output.Append(Value(value, type)); }
		public void WriteValue(string value, int type) { Separator(); output.Append(Value(value, type)); }
		/// <summary>The JSON written so far.</summary>
		public string GetOutput() { return output.ToString(); }
		/// <summary>
		/// Type 3 turns null or "" into 0. Type 4 yields true only for exactly "true", so "True"
		/// writes false. Type 5 ignores the value, and 0, 1 or any other code writes the value
		/// verbatim.
		/// </summary>
		private static string Value(string value, int type) {
			switch (type) {
				case 2: return Quote(value ?? "");
				case 3: return string.IsNullOrEmpty(value) ? "0" : value;
				case 4: return value == "true" ? "true" : "false";
				case 5: return "null";
				default: return value ?? "";
			}
		}
		private static string Quote(string s) {
			StringBuilder sb = new StringBuilder("\"");
			foreach (char c in s) {
				switch (c) {
					case '"': sb.Append("\\\""); break;
					case '\\': sb.Append("\\\\"); break;
					case '\n': sb.Append("\\n"); break;
					case '\r': sb.Append("\\r"); break;
					case '\t': sb.Append("\\t"); break;
					default: if (c < 0x20) sb.Append("\\u").Append(((int)c).ToString("x4")); else sb.Append(c); break;
				}
			}
			return sb.Append('"').ToString();
		}

		// ---- reader ----
		public void AppendInput(string json) { input.Append(json); }
		/// <summary>
		/// Load replaces the buffer; AppendInput lets a body arrive in pieces before one Parse.
		/// </summary>
		public void Load(string json) { input.Clear(); input.Append(json); }
		/// <summary>Parses the input into the tree; the current node is the document.</summary>
		public void Parse() {
			text = input.ToString();
			pos = 0;
			JsonTreeNode doc = Read("json");
			Skip();
			if (pos < text.Length) throw new ServiceException(303, "Invalid JSON: unexpected text at offset " + pos + ".");
			// Assigned only after a successful read, so a Parse that throws leaves the earlier
			// tree and current node in place.
			root = current = doc;
		}

		private JsonTreeNode Find(string path) {
			if (root == null || string.IsNullOrEmpty(path)) return null;
			// A leading '/' starts with no node, so the first step must be "json"; otherwise steps
			// begin at the current node, e.g. "../[2]" from /json/items/[1] reaches
			// /json/items/[2].
			JsonTreeNode node = path.StartsWith("/") ? null : current;
			foreach (string step in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)) {
				if (node == null) { if (step != "json") return null; node = root; continue; }
				if (step == ".") continue;
				// Going above the root fails the whole path.
				if (step == "..") { node = node.Parent; if (node == null) return null; continue; }
				int bracket = step.IndexOf('[');
				string name = bracket >= 0 ? step.Substring(0, bracket) : step;
				if (name.Length > 0) {
					JsonTreeNode found = null;
					foreach (JsonTreeNode c in node.Children) if (c.Name == name) { found = c; break; }
					node = found;
					if (node == null) return null;
				}
				// Only the first bracket in a step is used: "a[1][2]" stops at a's first child.
				if (bracket >= 0) {
					int close = step.IndexOf(']', bracket);
					int index;
					if (close < 0 || !int.TryParse(step.Substring(bracket + 1, close - bracket - 1), out index)) return null;
					// Children of objects count too, so "[1]" on an object picks its first member.
					node = index >= 1 && index <= node.Children.Count ? node.Children[index - 1] : null;
					if (node == null) return null;
				}
			}
			return node;
		}
		/// <summary>Moves to the node at path; throws when there is none.</summary>
		public void SelectPath(string path) {
			// Unlike TrySelectPath and HasPath, which just return false, this separates "nothing
			// parsed" (210) from "no such node" (207).
			if (root == null) throw new ServiceException(210, "No JSON document has been parsed.");
			JsonTreeNode node = Find(path);
			if (node == null) throw new ServiceException(207, "Invalid JSON path: " + path);
			current = node;
		}
		/// <summary>Moves to path when it exists.</summary>
		public bool TrySelectPath(string path) { JsonTreeNode node = Find(path); if (node == null) return false; current = node; return true; }
		/// <summary>True when path names a node (the current node stays).</summary>
		public bool HasPath(string path) { return Find(path) != null; }
		/// <summary>The current node's path.</summary>
		public string GetPath() {
			if (current == null) return "";
			string path = "";
			for (JsonTreeNode n = current; n != null; n = n.Parent)
				path = "/" + (n.Parent != null && n.Parent.Kind == 'a' ? "[" + (n.Parent.Children.IndexOf(n) + 1) + "]" : n.Name) + path;
			return path;
		}
		/// <summary>
		/// Returns an empty list when no document has been parsed.
		/// </summary>
		public ObjectList GetChildren() { ObjectList list = new ObjectList(); if (current != null) foreach (JsonTreeNode c in current.Children) list.Add(c); return list; }
		public int GetChildCount() { return current == null ? 0 : current.Children.Count; }
		public string GetName() { return current == null ? "" : current.Name; }
		/// <summary>The parent's name.</summary>
		public string GetParentName() { return current == null || current.Parent == null ? "" : current.Parent.Name; }
		public string GetRaw() { return current == null ? "" : current.Raw; }
		public string GetText() { return current == null ? "" : current.GetText(); }

		private void Skip() { while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++; }
		private void Expect(char c) {
			Skip();
			if (pos >= text.Length || text[pos] != c) throw new ServiceException(303, "Invalid JSON: '" + c + "' expected at offset " + pos + ".");
			pos++;
		}
		/// <summary>
		/// The name passed in becomes the node's Name, so children get it at creation and Parent is
		/// linked after the child is fully read.
		/// </summary>
		private JsonTreeNode Read(string name) {
			Skip();
			if (pos >= text.Length) throw new ServiceException(303, "Invalid JSON: unexpected end of text.");
			int start = pos;
			char c = text[pos];
			JsonTreeNode node;
			if (c == '{') {
				node = new JsonTreeNode(name, 'o'); pos++; Skip();
				if (pos < text.Length && text[pos] == '}') pos++;
				else for (;;) {
					Skip();
					string key = ReadString();
					Expect(':');
					JsonTreeNode child = Read(key); child.Parent = node; node.Children.Add(child);
					Skip();
					if (pos < text.Length && text[pos] == ',') { pos++; continue; }
					Expect('}'); break;
				}
			} else if (c == '[') {
				node = new JsonTreeNode(name, 'a'); pos++; Skip();
				if (pos < text.Length && text[pos] == ']') pos++;
				else for (int i = 1; ; i++) {
					// Item names are built from the loop counter, matching the 1-based indexes
					// that Find and GetPath use.
					JsonTreeNode child = Read("[" + i + "]"); child.Parent = node; node.Children.Add(child);
					Skip();
					if (pos < text.Length && text[pos] == ',') { pos++; continue; }
					Expect(']'); break;
				}
			} else if (c == '"') {
				node = new JsonTreeNode(name, 's'); node.Text = ReadString();
			} else {
				node = new JsonTreeNode(name, 'n');
				while (pos < text.Length && "{}[],:".IndexOf(text[pos]) < 0 && !char.IsWhiteSpace(text[pos])) pos++;
				node.Text = text.Substring(start, pos - start);
				if (node.Text.Length == 0) throw new ServiceException(303, "Invalid JSON: unexpected '" + c + "' at offset " + start + ".");
			}
			node.Raw = text.Substring(start, pos - start);
			return node;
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
			Expect('"');
			return sb.ToString();
		}
	}
}
