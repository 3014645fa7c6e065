using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

// The DOM, names, namespaces and helpers of XmlTextParser, written from its calls.
namespace CloudStorage {
	/// <summary>An element name: prefix (Prefix), local name (LocalName), namespace URI (NamespaceUri) and the name as written (FullName).</summary>
	internal sealed class QualifiedName {
		public readonly string Prefix;
		public readonly string LocalName;
		public string NamespaceUri;
		public readonly string FullName;

		public QualifiedName(string name) : this("", name, "", name) { }

		public QualifiedName(string prefix, string localName, string uri, string name) {
			Prefix = prefix ?? "";
			LocalName = localName ?? "";
			NamespaceUri = uri ?? "";
			FullName = name ?? "";
		}
	}

	/// <summary>One xmlns declaration: its namespace URI (Uri()) and prefix.</summary>
	internal sealed class NamespaceDeclaration {
		private readonly string uri;
		private readonly string prefix;

		public NamespaceDeclaration(string uri, string prefix) {
			this.uri = uri ?? "";
			this.prefix = prefix ?? "";
		}

		public string Uri() { return uri; }
		public string Prefix() { return prefix; }
	}

	/// <summary>The namespace declarations in force: one scope per open element.</summary>
	internal sealed class NamespaceScope {
		private readonly List<List<NamespaceDeclaration>> scopes = new List<List<NamespaceDeclaration>>();

		public NamespaceScope() { Reset(); }

		/// <summary>Back to the document scope: no prefix and the "xml" prefix only.</summary>
		public void Reset() {
			scopes.Clear();
			List<NamespaceDeclaration> document = new List<NamespaceDeclaration>();
			document.Add(new NamespaceDeclaration("", ""));
			document.Add(new NamespaceDeclaration("http://www.w3.org/XML/1998/namespace", "xml"));
			scopes.Add(document);
		}

		/// <summary>Opens the scope of an element.</summary>
		public void Push() { scopes.Add(null); }

		/// <summary>Closes the innermost scope; the document scope stays.</summary>
		public void Pop() { if (scopes.Count > 1) scopes.RemoveAt(scopes.Count - 1); }

		/// <summary>Declares a prefix in the innermost scope.</summary>
		public void Declare(NamespaceDeclaration declaration) {
			int last = scopes.Count - 1;
			if (scopes[last] == null) scopes[last] = new List<NamespaceDeclaration>();
			scopes[last].Add(declaration);
		}

		/// <summary>The declarations of the innermost scope, or null.</summary>
		public IList<NamespaceDeclaration> Innermost() { return scopes[scopes.Count - 1]; }

		/// <summary>The innermost declaration of a prefix, or null when it is not declared.</summary>
		public NamespaceDeclaration Lookup(string prefix) {
			prefix = prefix ?? "";
			for (int level = scopes.Count - 1; level >= 0; level--) {
				List<NamespaceDeclaration> scope = scopes[level];
				if (scope == null) continue;
				for (int index = scope.Count - 1; index >= 0; index--) {
					if (scope[index].Prefix().Equals(prefix)) return scope[index];
				}
			}
			return null;
		}
	}

	/// <summary>An attribute of an element: local name (LocalName()), namespace URI, prefix (Prefix()) and value (Value()).</summary>
	internal sealed class XmlAttribute {
		private readonly string localName;
		private string uri;
		private readonly string prefix;
		private readonly string value;

		public XmlAttribute(string localName, string uri, string prefix, string value) {
			this.localName = localName ?? "";
			this.uri = uri ?? "";
			this.prefix = prefix ?? "";
			this.value = value ?? "";
		}

		public string LocalName() { return localName; }
		public string Prefix() { return prefix; }
		public string Value() { return value; }
		public string Uri() { return uri; }
		public void SetUri(string namespaceUri) { uri = namespaceUri ?? ""; }
	}

	/// <summary>Hands out one string instance per distinct name, so names compare and store cheaply.</summary>
	internal sealed class NameAtomizer {
		private readonly Dictionary<string, string> names = new Dictionary<string, string>();

		public string Intern(StringBuilder chars, int start, int end) {
			string name = end > start ? chars.ToString(start, end - start) : "";
			string known;
			if (names.TryGetValue(name, out known)) return known;
			names[name] = name;
			return name;
		}
	}

	/// <summary>The steps of a path, split at a separator; empty steps are dropped.</summary>
	internal sealed class PathSteps {
		private readonly string[] steps;
		private int next;

		public PathSteps(string text, string separator) {
			steps = (text ?? "").Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries);
		}

		/// <summary>True while a step is left.</summary>
		public bool HasNext() { return next < steps.Length; }

		public string Next() { return steps[next++]; }
	}

	/// <summary>A compiled pattern.</summary>
	internal sealed class RegexPattern {
		private readonly Regex regex;

		public RegexPattern(string pattern) { regex = new Regex(pattern, RegexOptions.CultureInvariant); }

		/// <summary>The first match in text.</summary>
		public RegexMatch Match(string text) { return new RegexMatch(regex.Match(text ?? "")); }
	}

	/// <summary>A match of a RegexPattern: Success() found, Group(n) group text, NextMatch() moves to the next match.</summary>
	internal sealed class RegexMatch {
		private Match match;

		public RegexMatch(Match match) { this.match = match; }

		public bool Success() { return match.Success; }
		public string Group(int group) { return match.Groups[group].Value; }
		public bool NextMatch() {
			match = match.NextMatch();
			return match.Success;
		}
	}

	/// <summary>
	/// An element of the DOM that XmlTextParser builds: its name, attributes (Attributes), declared namespaces
	/// (Namespaces), text (Text), children, and offsets into the parser's buffer: start tag (Start), content start
	/// (ContentStart), content end (ContentEnd) and element end (End).
	/// </summary>
	internal sealed class XmlNode {
		private readonly XmlNode parent;
		private readonly QualifiedName name;
		private readonly List<XmlNode> children = new List<XmlNode>();
		public readonly ObjectList2 Attributes;
		public readonly ObjectList2 Namespaces;
		public string Text = "";
		public readonly int Start;
		public int ContentStart;
		public int ContentEnd;
		public int End;

		public XmlNode(XmlNode parent, QualifiedName name, ObjectList2 attributes, ObjectList2 namespaces, int start, int contentStart) {
			this.parent = parent;
			this.name = name;
			Attributes = attributes ?? new ObjectList2();
			Namespaces = namespaces ?? new ObjectList2();
			Start = start;
			ContentStart = contentStart;
		}

		public XmlNode Parent() { return parent; }
		public QualifiedName Name() { return name; }
		/// <summary>The name as written in the document.</summary>
		public string FullName() { return name.FullName; }
		public string GetText() { return Text; }
		public void SetText(string text) { Text = text ?? ""; }
		public int ChildCount() { return children.Count; }
		public XmlNode Child(int index) { return children[index]; }
		public void AddChild(XmlNode child) { children.Add(child); }
		public void RemoveChild(XmlNode child) { children.Remove(child); }
		public void ClearChildren() { children.Clear(); }

		/// <summary>The namespaces in scope: this element's declarations, then its ancestors' not redeclared.</summary>
		public ObjectList2 NamespacesInScope() {
			ObjectList2 result = new ObjectList2();
			HashSet<string> seen = new HashSet<string>();
			for (XmlNode node = this; node != null; node = node.parent) {
				foreach (object item in node.Namespaces) {
					NamespaceDeclaration declaration = item as NamespaceDeclaration;
					if (declaration != null && seen.Add(declaration.Prefix())) result.Add(declaration);
				}
			}
			return result;
		}

		/// <summary>The absolute path of this element; an index is added where siblings share its name.</summary>
		public string GetPath() {
			if (parent == null) return "/" + name.FullName;
			int position = 0, count = 0;
			foreach (XmlNode sibling in parent.children) {
				if (sibling.name.FullName.Equals(name.FullName)) {
					count++;
					if (sibling == this) position = count;
				}
			}
			return parent.GetPath() + "/" + name.FullName + (count > 1 ? "[" + position + "]" : "");
		}

		/// <summary>
		/// Follows the steps of a path from this element: "name", "*", "name[n]" (from 1), "name[last()]",
		/// "." and "..". On an absolute path this element is the document root and the first step names it.
		/// Returns null when a step finds nothing.
		/// </summary>
		public XmlNode Follow(PathSteps steps, bool absolute) {
			XmlNode node = this;
			bool first = absolute;
			while (steps.HasNext() && node != null) {
				string step = steps.Next();
				if (step.Equals(".")) { first = false; continue; }
				if (step.Equals("..")) { node = node.parent; first = false; continue; }
				string stepName = step;
				string predicate = null;
				int open = step.IndexOf('[');
				if (open >= 0 && step.EndsWith("]", StringComparison.Ordinal)) {
					stepName = step.Substring(0, open);
					predicate = step.Substring(open + 1, step.Length - open - 2).Trim();
				}
				List<XmlNode> candidates = new List<XmlNode>();
				if (first) {
					if (node.Matches(stepName)) candidates.Add(node);
				}
				else {
					foreach (XmlNode child in node.children) {
						if (child.Matches(stepName)) candidates.Add(child);
					}
				}
				first = false;
				node = Pick(candidates, predicate);
			}
			return node;
		}

		private bool Matches(string stepName) {
			return stepName.Length == 0 || stepName.Equals("*") || stepName.Equals(name.FullName) || stepName.Equals(name.LocalName);
		}

		private static XmlNode Pick(List<XmlNode> candidates, string predicate) {
			if (candidates.Count == 0) return null;
			if (predicate == null) return candidates[0];
			if (predicate.Equals("last()")) return candidates[candidates.Count - 1];
			int index;
			if (int.TryParse(predicate, out index) && index >= 1 && index <= candidates.Count) return candidates[index - 1];
			return null;
		}
	}

	/// <summary>Feeds a document from a file or a stream into a parser as a whole: reset, parse, end.</summary>
	internal sealed class ResourceLoader {
		/// <summary>Parses the file at path.</summary>
		public async Task LoadFileAsync(XmlTextParser parser, string path) {
			IAuthMethod stream;
			try {
				stream = new FileUploadStream(path);
			}
			catch (IOException ex) {
				throw new ApiException(ex, 303, "Could not parse XML file: " + ApiException.ErrorMessage(ex));
			}
			await LoadStreamAsync(parser, stream, true);
		}

		/// <summary>Parses the stream's document, building the DOM; closes the stream when close is set.</summary>
		public async Task LoadStreamAsync(XmlTextParser parser, IAuthMethod stream, bool close) {
			try {
				parser.Reset();
				parser.SetBuildDom(true);
				await parser.ParseStreamAsync(stream);
				parser.Finish(true);
				parser.SetXPath("/");
			}
			finally {
				if (close) stream.CloseStream();
			}
		}
	}

	/// <summary>
	/// Reads a DTD file into a parsed DOM: the default values of its ATTLIST declarations are added to
	/// every element of that name that lacks the attribute.
	/// </summary>
	internal sealed class DtdLoader {
		private static readonly Regex AttList = new Regex("<!ATTLIST\\s+([^\\s>]+)([^>]*)>", RegexOptions.CultureInvariant);
		private static readonly Regex AttDef = new Regex("([^\\s]+)\\s+(\\([^)]*\\)|[A-Z]+)\\s+(?:#FIXED\\s+)?(\"[^\"]*\"|'[^']*'|#REQUIRED|#IMPLIED)", RegexOptions.CultureInvariant);

		public async Task ApplyDtdAsync(XmlTextParser parser, string path) {
			string text;
			try {
				text = File.ReadAllText(path);
			}
			catch (IOException ex) {
				throw new ApiException(ex, 303, "Could not read DTD file: " + ApiException.ErrorMessage(ex));
			}
			Dictionary<string, List<string[]>> defaults = new Dictionary<string, List<string[]>>();
			foreach (Match list in AttList.Matches(text)) {
				foreach (Match definition in AttDef.Matches(list.Groups[2].Value)) {
					string value = definition.Groups[3].Value;
					if (value.StartsWith("#", StringComparison.Ordinal)) continue;
					List<string[]> entries;
					if (!defaults.TryGetValue(list.Groups[1].Value, out entries)) defaults[list.Groups[1].Value] = entries = new List<string[]>();
					entries.Add(new[] { definition.Groups[1].Value, value.Substring(1, value.Length - 2) });
				}
			}
			Apply(parser.FindNode("/"), defaults);
		}

		private static void Apply(XmlNode node, Dictionary<string, List<string[]>> defaults) {
			if (node == null) return;
			List<string[]> entries;
			if (defaults.TryGetValue(node.FullName(), out entries)) {
				foreach (string[] entry in entries) {
					bool present = false;
					foreach (object item in node.Attributes) {
						if (((XmlAttribute)item).LocalName().Equals(entry[0])) present = true;
					}
					if (!present) node.Attributes.Add(new XmlAttribute(entry[0], "", "", entry[1]));
				}
			}
			for (int index = 0; index < node.ChildCount(); index++) Apply(node.Child(index), defaults);
		}
	}
}
