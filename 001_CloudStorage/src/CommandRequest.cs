using System;

namespace CloudStorage {
	/// <summary>
	/// One configuration request as the components' Config takes it: "Name" asks for a value, "Name=Value" sets
	/// it, and "Name[i]" names an indexed setting. Names compare case-insensitively.
	/// </summary>
	internal sealed class CommandRequest {
		private readonly string name;
		private readonly string value;
		private readonly bool isQuery;
		private readonly int index = -1;

		public CommandRequest(string request) {
			request = request ?? "";
			int eq = request.IndexOf('=');
			isQuery = eq < 0;
			name = (isQuery ? request : request.Substring(0, eq)).Trim();
			value = isQuery ? "" : request.Substring(eq + 1);
			int open = name.IndexOf('[');
			if (open > 0 && name.EndsWith("]")) {
				int.TryParse(name.Substring(open + 1, name.Length - open - 2), out index);
				name = name.Substring(0, open);
			}
		}

		public string GetName() { return name; }
		public bool Matches(string other) { return string.Equals(name, other, StringComparison.OrdinalIgnoreCase); }
		public bool IsOption(string other) { return Matches(other); }
		/// <summary>True when the request asks for the value instead of setting it.</summary>
		public bool IsQuery() { return isQuery; }
		public string GetString() { return value; }
		public string GetText() { return value; }
		public string GetValue() { return value; }
		public int GetIndex() { return index; }
		public bool GetBool() { return ToBool(value); }
		public int GetInt() { return (int)TextFormat.ParseLong(value); }
		public long GetLong() { return TextFormat.ParseLong(value); }

		internal static bool ToBool(string text) {
			text = (text ?? "").Trim();
			return text == "1" || text.Equals("true", StringComparison.OrdinalIgnoreCase) || text.Equals("on", StringComparison.OrdinalIgnoreCase) || text.Equals("yes", StringComparison.OrdinalIgnoreCase);
		}
	}

	/// <summary>The sync family's configuration request, the same rules as CommandRequest under its own names.</summary>
	internal sealed class ConfigLine {
		private readonly CommandRequest request;

		public ConfigLine(string line) { request = new CommandRequest(line); }

		public string GetName() { return request.GetName(); }
		public bool Is(string name) { return request.Matches(name); }
		public bool IsName(string name) { return request.Matches(name); }
		public bool matches(string name) { return request.Matches(name); }
		public bool IsGet() { return request.IsQuery(); }
		public bool isQuery() { return request.IsQuery(); }
		public string GetValue() { return request.GetValue(); }
		public string Value() { return request.GetValue(); }
		public string stringValue() { return request.GetValue(); }
		public bool boolValue() { return request.GetBool(); }
		public bool BoolValue() { return request.GetBool(); }
		public int GetIntValue() { return request.GetInt(); }
		public int IntValue() { return request.GetInt(); }
		public long LongValue() { return request.GetLong(); }
		public int getIndex() { return request.GetIndex(); }
	}
}
