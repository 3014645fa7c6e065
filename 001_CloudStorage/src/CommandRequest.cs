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

		public string n() { return name; }
		public bool H(string other) { return string.Equals(name, other, StringComparison.OrdinalIgnoreCase); }
		public bool Matches(string other) { return H(other); }
		public bool IsOption(string other) { return H(other); }
		/// <summary>True when the request asks for the value instead of setting it.</summary>
		public bool a() { return isQuery; }
		public bool IsQuery() { return isQuery; }
		public string U() { return value; }
		public string e() { return value; }
		public string GetString() { return value; }
		public string GetText() { return value; }
		public string GetValue() { return value; }
		public int GetIndex() { return index; }
		public int H() { return index; }
		public bool T() { return ToBool(value); }
		public bool GetBool() { return ToBool(value); }
		public int J() { return (int)TextFormat.ParseLong(value); }
		public int GetInt() { return J(); }
		public long K() { return TextFormat.ParseLong(value); }

		internal static bool ToBool(string text) {
			text = (text ?? "").Trim();
			return text == "1" || text.Equals("true", StringComparison.OrdinalIgnoreCase) || text.Equals("on", StringComparison.OrdinalIgnoreCase) || text.Equals("yes", StringComparison.OrdinalIgnoreCase);
		}
	}

	/// <summary>The sync family's configuration request, the same rules as CommandRequest under its own names.</summary>
	internal sealed class ConfigLine {
		private readonly CommandRequest request;

		public ConfigLine(string line) { request = new CommandRequest(line); }

		public string K() { return request.n(); }
		public bool Is(string name) { return request.H(name); }
		public bool IsName(string name) { return request.H(name); }
		public bool l(string name) { return request.H(name); }
		public bool matches(string name) { return request.H(name); }
		public bool IsGet() { return request.a(); }
		public bool isQuery() { return request.a(); }
		public bool p() { return request.a(); }
		public string GetValue() { return request.U(); }
		public string Value() { return request.U(); }
		public string stringValue() { return request.U(); }
		public string e() { return request.U(); }
		public string H() { return request.U(); }
		public bool g() { return request.T(); }
		public bool boolValue() { return request.T(); }
		public bool BoolValue() { return request.T(); }
		public int GetIntValue() { return request.J(); }
		public int IntValue() { return request.J(); }
		public int W() { return request.J(); }
		public long a() { return request.K(); }
		public int getIndex() { return request.GetIndex(); }
		public int v() { return request.GetIndex(); }
	}
}
