/*
 * Gives request classes two JSON helpers. HeaderWriter builds an outgoing JSON body through the
 * Write methods, while ContentWriter parses a response body and is navigated as a tree by path.
 * OnResponseText reparses ContentWriter for each response and selects /json, and the path, child
 * and read methods then work from the selected node. Both writers are reset with the request, and
 * the X settings expose ContentWriter's state by name.
 */
namespace CloudStorage {
	internal abstract class TreeNodeBase : GlacierRequestBase {
		protected internal JsonComponent HeaderWriter;
		protected internal JsonComponent ContentWriter;
		/// <summary>
		/// Scratch text shared by IsJsonContent, ReadInt and ReadLong; each call overwrites it.
		/// </summary>
		private TextBuffer buffer = new TextBuffer();

		public TreeNodeBase(object owner, object context) : base(owner, context) {
			HeaderWriter = new JsonComponent(owner, context);
			ContentWriter = new JsonComponent(owner, context);
			this.InitializeWriters();
		}

		private void InitializeWriters() {
			ResetHeaderWriter();
			ResetContentWriter();
			buffer.Clear();
		}

		public ObjectList ChildNodes() {
			return ContentWriter.GetChildren();
		}

		public int ChildCount() {
			return ContentWriter.GetChildCount();
		}

		public string ElementName() {
			return ContentWriter.GetName();
		}

		public string ParentNode() {
			return ContentWriter.GetParentName();
		}

		public string NodePath() {
			return ContentWriter.GetPath();
		}

		public void SetPath(string path) {
			ContentWriter.SelectPath(path);
		}

		public string SubTree() {
			return ContentWriter.GetRaw();
		}

		public string NodeText() {
			return ContentWriter.GetText();
		}

		public override void ResetRequest() {
			// The base reset runs first, then both writers and the buffer are put back into
			// tree-building mode with no content.
			base.ResetRequest();
			this.InitializeWriters();
		}

		protected internal override string GetOrSetProperty(ConfigLine setting) {
			// Only XPath accepts a set; other names return an empty string on set, as does an
			// out-of-range child index, e.g. XChildName with index 3 when there are 3 children.
			if (setting.Is("XChildCount")) {
				if (setting.IsGet()) return this.ChildCount().ToString() ?? "";
			} else if (setting.Is("XChildName")) {
				if (setting.IsGet()) {
					int index = setting.getIndex();
					if (index >= 0 && index < this.ChildCount()) return ((JsonTreeNode) ChildNodes()[index]).GetName();
				}
			} else if (setting.Is("XChildXText")) {
				if (setting.IsGet()) {
					int index = setting.getIndex();
					if (index >= 0 && index < this.ChildCount()) return ((JsonTreeNode) ChildNodes()[index]).GetText();
				}
			} else if (setting.Is("XElement")) {
				if (setting.IsGet()) return ElementName();
			} else if (setting.Is("XParent")) {
				if (setting.IsGet()) return this.ParentNode();
			} else if (setting.Is("XPath")) {
				if (setting.IsGet()) return NodePath();
				this.SetPath(setting.GetValue());
			} else if (setting.Is("XSubTree")) {
				if (setting.IsGet()) return SubTree();
			} else if (setting.Is("XText")) {
				if (setting.IsGet()) return NodeText();
			} else {
				return base.GetOrSetProperty(setting);
			}
			return "";
		}

		protected internal bool IsJsonContent() {
			// Substring test, so a content type of application/json; charset=utf-8 also counts as
			// JSON.
			buffer.Set(ResponseContentType());
			return buffer.Contains("application/json");
		}

		protected internal override void OnResponseText(TextBuffer content)
		{
			this.ResetContentWriter();
			// An empty body leaves ContentWriter reset and unparsed.
			if (content.Length() == 0) return;
			ContentWriter.AppendInput(content.GetText());
			ContentWriter.Parse();
			ContentWriter.SelectPath("/json");
		}


		internal void ResetHeaderWriter() {
			HeaderWriter.Reset();
			HeaderWriter.SetBuildTree(true);
			HeaderWriter.SetValueMode(3);
		}

		internal void WriteArray(string name, StringList values, int valueType) 
		{
			// A null or empty name writes an unnamed array.
			if ((name != null) && GetLength(name) > 0) {
				HeaderWriter.SetNextName(name);
			}
			HeaderWriter.BeginArray();
			for (int i = 0; i < values.GetCount(); i++) {
				HeaderWriter.WriteValue(values.Get(i), valueType);
			}
			HeaderWriter.EndArray();
		}

		internal void WriteArrayIfAny(string name, StringList values, int valueType) 
		{
			// Writes nothing when the name is null or empty, values is null, or the list is empty;
			// a null name returns before values is touched.
			if (!((name != null) && GetLength(name) > 0 && values != null) || values.GetCount() == 0) return;
			this.WriteArray(name, values, valueType);
		}


		internal void WriteRaw(string name, string value) 
		{
			HeaderWriter.WriteProperty(name, value, 2);
		}

		internal void WriteStringField(string name, string value, int valueType) 
		{
			// Null or empty values are skipped, so the property is left out of the body rather
			// than written as an empty string.
			if (!((name != null) && GetLength(name) > 0 && (value != null)) || !(GetLength(value) > 0)) return;
			HeaderWriter.WriteProperty(name, value, valueType);
		}

		internal void WriteBool(string name, bool value) 
		{
			HeaderWriter.WriteProperty(name, value ? "true" : "false", 4);
		}

		internal void WriteInt(string name, int value) 
		{
			HeaderWriter.WriteProperty(name, (value.ToString() ?? ""), 3);
		}

		internal void WriteLong(string name, long value) 
		{
			HeaderWriter.WriteProperty(name, (value.ToString() ?? ""), 3);
		}

		internal void WriteNull(string name) 
		{
			HeaderWriter.WriteProperty(name, "", 5);
		}

		internal void ResetContentWriter() {
			ContentWriter.Reset();
			ContentWriter.SetBuildTree(true);
			ContentWriter.SetValueMode(3);
		}

		internal void WriteChildValues(StringList values) {
			// Earlier list contents are discarded, and the build-tree flag is restored in finally
			// even if a cast or read throws.
			values.Clear();
			bool savedState = ContentWriter.GetBuildTree();
			try {
				ObjectList nodes = ChildNodes();
				for (int count = this.ChildCount(), i = 0; i < count; i++) {
					values.Add(((JsonTreeNode) nodes[i]).GetText());
				}
			} finally {
				ContentWriter.SetBuildTree(savedState);
			}
		}

		internal bool IsTrue() {
			return Compare("true", NodeText()) == 0;
		}

		internal int ReadInt() {
			buffer.Set(NodeText());
			return buffer.ToInt();
		}

		internal long ReadLong() {
			buffer.Set(NodeText());
			return buffer.ToLong();
		}

		internal bool IsNull() {
			return Compare("null", NodeText()) == 0;
		}



		internal void AppendPath(string path, string suffix) {
			this.SetPath(path + suffix);
		}

		/// <summary>
		/// For path /json/items and index 2, AppendIndex selects /json/items/[2], and AppendIndexed
		/// with suffix /id selects /json/items/[2]/id.
		/// </summary>
		internal void AppendIndex(string path, int index) {
			AppendIndexed(path, index, "");
		}

		internal void AppendIndexed(string path, int index, string suffix) {
			this.SetPath(path + "/[" + index.ToString() + "]" + suffix);
		}

		internal bool HasPath(string path) {
			return ContentWriter.HasPath(path);
		}
		internal bool TryGetValue(string path, TextBuffer value) {
			// Nulls are not skipped, so a JSON null gives true and the text null.
			return TryReadValue(path, false, value);
		}

		internal bool TryReadValue(string path, bool skipNull, TextBuffer value) {
			string savedPath = ContentWriter.GetPath();
			// On success the text is copied and the earlier path is selected again, so a caller
			// can probe another path without losing its place.
			if (!PathExists(path) || skipNull && IsNull()) return false;
			else {
				value.Set(ContentWriter.GetText());
				ContentWriter.SelectPath(savedPath);
				return true;
			}
		}

		internal bool PathExists(string path) {
			// A true result leaves the given path selected, which TryReadValue relies on before
			// reading the text.
			return ContentWriter.TrySelectPath(path);
		}

		internal bool PathExistsWithSuffix(string path, string suffix) {
			return PathExists(path + suffix);
		}
	}
}
