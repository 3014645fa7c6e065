using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

// The tree and name records of MarkupReader (the sync family's XML reader).
namespace CloudStorage {
	/// <summary>An element or attribute name: prefix (Prefix), namespace URI (NamespaceUri), local name (LocalName), as written (FullName).</summary>
	internal sealed class QualifiedName2 {
		public string Prefix = "";
		public string NamespaceUri = "";
		public string LocalName = "";
		public string FullName = "";

		public QualifiedName2(string name) {
			FullName = name ?? "";
			int colon = FullName.IndexOf(':');
			Prefix = colon > 0 ? FullName.Substring(0, colon) : "";
			LocalName = colon > 0 ? FullName.Substring(colon + 1) : FullName;
		}

		public QualifiedName2(string prefix, string localName, string namespaceUri, string name) {
			Prefix = prefix ?? ""; LocalName = localName ?? ""; NamespaceUri = namespaceUri ?? ""; FullName = name ?? "";
		}
	}

	/// <summary>A prefix bound to a namespace URI.</summary>
	internal sealed class NamespaceBinding {
		private readonly string uri, prefix;
		public NamespaceBinding(string uri, string prefix) { this.uri = uri ?? ""; this.prefix = prefix ?? ""; }
		/// <summary>The namespace URI.</summary>
		public string Uri() { return uri; }
		public string Prefix() { return prefix; }
	}

	/// <summary>An attribute as read: name as written, namespace URI, prefix and value.</summary>
	internal sealed class AttributeEntry {
		private readonly string name, prefix, value;
		private string namespaceUri;
		public AttributeEntry(string name, string namespaceUri, string prefix, string value) {
			this.name = name; this.namespaceUri = namespaceUri; this.prefix = prefix; this.value = value;
		}
		public string Name() { return name; }
		public string Value() { return value; }
		public string Prefix() { return prefix; }
		public string NamespaceUri() { return namespaceUri; }
		public void SetNamespaceUri(string uri) { namespaceUri = uri; }
	}

	/// <summary>The namespace bindings of the open elements, one scope per element.</summary>
	internal sealed class NamespaceScope2 {
		private readonly List<List<NamespaceBinding>> scopes = new List<List<NamespaceBinding>>();

		public NamespaceScope2() { Reset(); }
		/// <summary>Back to one empty outer scope.</summary>
		public void Reset() { scopes.Clear(); scopes.Add(new List<NamespaceBinding>()); }
		/// <summary>Opens the scope of a new element.</summary>
		public void Push() { scopes.Add(new List<NamespaceBinding>()); }
		/// <summary>Closes the innermost scope (the outer one stays).</summary>
		public void Pop() { if (scopes.Count > 1) scopes.RemoveAt(scopes.Count - 1); }
		public void Declare(NamespaceBinding binding) { scopes[scopes.Count - 1].Add(binding); }
		/// <summary>The bindings of the innermost scope.</summary>
		public IList<NamespaceBinding> Innermost() { return scopes[scopes.Count - 1]; }
		/// <summary>The innermost binding of a prefix, or null.</summary>
		public NamespaceBinding Lookup(string prefix) {
			prefix = prefix ?? "";
			for (int i = scopes.Count - 1; i >= 0; i--)
				for (int j = scopes[i].Count - 1; j >= 0; j--)
					if (scopes[i][j].Prefix() == prefix) return scopes[i][j];
			return prefix.Length == 0 ? new NamespaceBinding("", "") : null;
		}
	}

	/// <summary>Keeps one string instance per distinct name.</summary>
	internal sealed class NameAtomizer2 {
		private readonly Dictionary<string, string> names = new Dictionary<string, string>();
		public string Intern(StringBuilder buffer, int start, int end) {
			string name = buffer.ToString(start, end - start);
			string atom;
			if (names.TryGetValue(name, out atom)) return atom;
			names[name] = name;
			return name;
		}
	}

	/// <summary>The steps of an XPath, one at a time.</summary>
	internal sealed class StringSplitter {
		private readonly string[] parts;
		private int index;
		public StringSplitter(string text, string separator) {
			parts = (text ?? "").Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries);
		}
		/// <summary>True while steps remain.</summary>
		public bool HasNext() { return index < parts.Length; }
		public string Next() { return parts[index++]; }
	}

	/// <summary>A regular expression (the XML declaration's attributes).</summary>
	internal sealed partial class PatternMatcher {
		private readonly Regex regex;
		public PatternMatcher(string pattern) { regex = new Regex(pattern); }
		public PatternMatch Match(string input) { return new PatternMatch(regex.Match(input ?? "")); }
	}

	internal sealed class PatternMatch {
		private Match match;
		public PatternMatch(Match match) { this.match = match; }
		/// <summary>True when the pattern matched.</summary>
		public bool Success() { return match.Success; }
		/// <summary>The text of a group.</summary>
		public string Group(int group) { return match.Groups[group].Value; }
		/// <summary>Moves to the next match; true when there is one.</summary>
		public bool NextMatch() { match = match.NextMatch(); return match.Success; }
	}

	/// <summary>Receives MarkupReader's parse events.</summary>
	internal interface ParseEventSink {
		void OnText(string text);
		void OnNamespaceDecl(string prefix, string uri);
		void OnNamespaceEnd(string prefix);
		void OnRawText(string text);
		void ResolveEntity(string entity, string[] value);
		void OnStartElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty);
		void OnEndElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty);
		void OnXmlDeclaration(string text);
		void OnComment(string text);
		void OnProcessingInstruction(string target, string data);
		void OnDoctype(string text);
		void FireError(int code, string description);
	}

	/// <summary>An element of the tree MarkupReader builds: its name, lists, text and spans in the buffer
	/// (Start..End the whole element, ContentStart..ContentEnd its content).</summary>
	internal sealed class ParseNode {
		private readonly ParseNode parent;
		private readonly QualifiedName2 name;
		private readonly List<ParseNode> children = new List<ParseNode>();
		public ObjectList Attributes;
		public ObjectList Namespaces;
		public string Text = "";
		public int Start, End, ContentStart, ContentEnd;

		public ParseNode(ParseNode parent, QualifiedName2 name, ObjectList attributes, ObjectList namespaces, int start, int contentStart) {
			this.parent = parent; this.name = name; Attributes = attributes; Namespaces = namespaces; Start = start; ContentStart = contentStart;
		}

		public ParseNode Parent() { return parent; }
		public void AddChild(ParseNode child) { children.Add(child); }
		public ObjectList GetAttributes() { return Attributes; }
		/// <summary>The element's name as written.</summary>
		public string FullName() { return name.FullName; }
		/// <summary>The element's text.</summary>
		public string GetText() { return Text; }
		public void SetText(string text) { Text = text; }
		/// <summary>The number of child elements.</summary>
		public int ChildCount() { return children.Count; }

		/// <summary>The 1-based position among the parent's children of the same name.</summary>
		private int Position() {
			if (parent == null) return 1;
			int n = 0;
			foreach (ParseNode c in parent.children) { if (c.name.FullName == name.FullName) n++; if (c == this) break; }
			return n;
		}

		/// <summary>The node's absolute path, each step with its position: /a[1]/b[2].</summary>
		public string GetPath() { return (parent == null ? "" : parent.GetPath()) + "/" + name.FullName + "[" + Position() + "]"; }

		/// <summary>Follows the steps from this node. A step is a name (local or as written), "*", "name[i]",
		/// "[i]" (the i-th child), "." or "..". An absolute path's first step names this (root) node.</summary>
		public ParseNode Follow(StringSplitter steps, bool absolute) {
			ParseNode node = this;
			bool first = absolute;
			while (steps.HasNext() && node != null) {
				string step = steps.Next();
				if (step == ".") { first = false; continue; }
				if (step == "..") { node = node.parent; first = false; continue; }
				string stepName = step;
				int index = 1;
				int bracket = step.IndexOf('[');
				if (bracket >= 0 && step.EndsWith("]")) {
					stepName = step.Substring(0, bracket);
					if (!int.TryParse(step.Substring(bracket + 1, step.Length - bracket - 2), out index)) return null;
				}
				if (first) {
					first = false;
					if (!node.Matches(stepName) || index != 1) return null;
					continue;
				}
				ParseNode found = null;
				int n = 0;
				foreach (ParseNode c in node.children) {
					if (stepName.Length == 0 || c.Matches(stepName)) { n++; if (n == index) { found = c; break; } }
				}
				node = found;
			}
			return node;
		}

		private bool Matches(string stepName) {
			return stepName == "*" || stepName == name.FullName || stepName == name.LocalName;
		}
	}
}
