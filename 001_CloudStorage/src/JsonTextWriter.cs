using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace CloudStorage {
	/// <summary>Writes a JSON request body: objects, arrays and properties, with the commas between them.</summary>
	internal sealed class JsonTextWriter {
		private readonly StringBuilder output = new StringBuilder();
		private readonly Stack<bool> first = new Stack<bool>();

		/// <summary>Starts over with an empty body.</summary>
		public void Reset() {
			output.Length = 0;
			first.Clear();
		}
		public string GetOutput() { return output.ToString(); }

		public void StartObject(string name) { Open(name, '{'); }
		public void EndObject() { Close('}'); }
		public void StartArray(string name) { Open(name, '['); }
		public void EndArray() { Close(']'); }
		/// <summary>A string property (or an array item when name is null).</summary>
		public void String(string name, string value) {
			Name(name);
			Quote(value ?? "");
		}
		/// <summary>A property whose value is written as it is (a number, true/false, null, or JSON text).</summary>
		public void Raw(string name, string json) {
			Name(name);
			output.Append(json);
		}
		public void Number(string name, long value) { Raw(name, value.ToString(CultureInfo.InvariantCulture)); }
		public void Boolean(string name, bool value) { Raw(name, value ? "true" : "false"); }

		private void Open(string name, char bracket) {
			Name(name);
			output.Append(bracket);
			first.Push(true);
		}
		private void Close(char bracket) {
			if (first.Count > 0) first.Pop();
			output.Append(bracket);
		}
		private void Name(string name) {
			if (first.Count > 0) {
				if (!first.Pop()) output.Append(',');
				first.Push(false);
			}
			if (name != null) {
				Quote(name);
				output.Append(':');
			}
		}
		private void Quote(string value) {
			output.Append('"');
			foreach (char c in value) {
				switch (c) {
					case '"': output.Append("\\\""); break;
					case '\\': output.Append("\\\\"); break;
					case '\n': output.Append("\\n"); break;
					case '\r': output.Append("\\r"); break;
					case '\t': output.Append("\\t"); break;
					default:
						if (c < 32) output.Append("\\u").Append(((int)c).ToString("x4"));
						else output.Append(c);
						break;
				}
			}
			output.Append('"');
		}
	}
}
