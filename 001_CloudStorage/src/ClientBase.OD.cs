using System;
using System.Threading.Tasks;

// Shared service-client names of ClientBase that OneDrive's DriveBrowser calls and that ClientBase
// does not declare yet; delete each one that ClientBase/TransferBase comes to declare.
namespace CloudStorage {
	internal abstract partial class ClientBase {
		private JsonBodyWriter bodyWriter;
		private JsonBodyReader bodyReader;

		/// <summary>The JSON request body, written by steps (over RequestJson).</summary>
		protected internal JsonBodyWriter JsonBody { get { return bodyWriter ?? (bodyWriter = new JsonBodyWriter(RequestJson)); } }
		/// <summary>The JSON response reader (over ResponseJson).</summary>
		protected internal JsonBodyReader JsonDocument { get { return bodyReader ?? (bodyReader = new JsonBodyReader(ResponseJson)); } }

		/// <summary>True when the response JSON has a value at path; it is then selected.</summary>
		public Task<bool> TrySelectAsync(string path) {
			bool found = ResponseJson.HasXPath(path);
			if (found) ResponseJson.SelectXPath(path);
			return Task.FromResult(found);
		}
		/// <summary>TrySelectAsync() of a path under a prefix (an element such as "/json/value/[2]").</summary>
		public Task<bool> TrySelectAsync(string prefix, string path) { return TrySelectAsync(prefix + path); }
		/// <summary>Reads the value at path into target; false (target untouched) when absent.</summary>
		public async Task<bool> TryReadValueAsync(string path, TextBuffer2 target) {
			if (!await TrySelectAsync(path)) return false;
			target.Set(GetResponseText());
			return true;
		}
		/// <summary>Compares the first count characters of a and b; 0 when equal.</summary>
		public int CompareStart(string a, string b, int count) { return this.W(a, b, count); }
		/// <summary>The selected JSON value as a number.</summary>
		public int GetResponseInt() { return (int)GetResponseLong(); }
		/// <summary>Drops the parsed response.</summary>
		public void ClearResponse() { ResponseJson.Reset(); }
		/// <summary>The selected JSON value is null.</summary>
		public bool IsSelectedNull() { return ResponseJson.Current != null && ResponseJson.Current.GetKind() == 5; }
		/// <summary>The selected JSON value is true.</summary>
		public bool IsSelectedTrue() { return IsResponseTrue(); }

		/// <summary>The Authorization value of the request, set and read without the client's own token handling.</summary>
		public void SetRawAuthorization(string value) { ((HttpRequestSender)this).SetAuthorizationValue(value); }
		/// <summary>The request body: count bytes of data from offset.</summary>
		public void SetBodyBytes(byte[] data, int offset, int count) {
			byte[] body = new byte[count];
			Buffer.BlockCopy(data, offset, body, 0, count);
			SetPostData(body);
		}
	}

	internal partial class HttpRequestSender {
		/// <summary>The Content-Type of the request body (as SetRequestContentType sets it).</summary>
		protected internal string GetRequestContentType() { return contentType2; }
	}

	/// <summary>Writes a JSON request body step by step: WriteNameAsync names the next object or array, BeginObjectAsync/EndObjectAsync open and
	/// close an object, BeginArrayAsync/EndArrayAsync an array; WritePropertyAsync writes a property, WriteItemAsync and WriteRawItemAsync an array item (text, raw JSON).</summary>
	internal sealed class JsonBodyWriter {
		private readonly JsonTextWriter writer;
		private string pendingName;

		public JsonBodyWriter(JsonTextWriter writer) { this.writer = writer; }

		private string TakeName() {
			string name = pendingName;
			pendingName = null;
			return name;
		}
		public Task WriteNameAsync(string name) { pendingName = name; return Task.FromResult(0); }
		public Task BeginObjectAsync() { writer.StartObject(TakeName()); return Task.FromResult(0); }
		public Task EndObjectAsync() { writer.EndObject(); return Task.FromResult(0); }
		public Task BeginArrayAsync() { writer.StartArray(TakeName()); return Task.FromResult(0); }
		public Task EndArrayAsync() { writer.EndArray(); return Task.FromResult(0); }
		/// <summary>A property: type 0 a string, 1 raw JSON, 2 a string only when it is not empty.</summary>
		public Task WritePropertyAsync(string name, string value, int type) {
			if (type == 1) writer.Raw(name, value);
			else if (type != 2 || !string.IsNullOrEmpty(value)) writer.String(name, value);
			return Task.FromResult(0);
		}
		/// <summary>An array item (type as in WritePropertyAsync).</summary>
		public Task WriteItemAsync(string value, int type) { return WritePropertyAsync(null, value, type); }
		/// <summary>An array item written as it is (JSON text).</summary>
		public Task WriteRawItemAsync(string json) { writer.Raw(null, json); return Task.FromResult(0); }
		/// <summary>The body written so far.</summary>
		public string ToJson() { return writer.GetOutput(); }
		public Task WriteStartObjectAsync() { return BeginObjectAsync(); }
		public Task WriteEndObjectAsync() { return EndObjectAsync(); }
		public Task WritePropertyNameAsync(string name) { return WriteNameAsync(name); }
		/// <summary>A value under the pending name (or an array item): kind 3 written as it is (a number), else a string.</summary>
		public Task WriteValueAsync(string value, int kind) {
			string name = TakeName();
			if (kind == 3) writer.Raw(name, string.IsNullOrEmpty(value) ? "null" : value);
			else writer.String(name, value);
			return Task.FromResult(0);
		}
		/// <summary>A string array under name (the pending name when name is empty); type 2: left out when empty.</summary>
		public async Task WriteArrayAsync(string name, StringList2 values, int type) {
			if (!string.IsNullOrEmpty(name)) pendingName = name;
			if (type == 2 && values.Count() == 0 && !string.IsNullOrEmpty(name)) { pendingName = null; return; }
			await BeginArrayAsync();
			for (int index = 0; index < values.Count(); index++) await WriteItemAsync(values.Get(index), 0);
			await EndArrayAsync();
		}
		public string GetText() { return ToJson(); }
	}

	/// <summary>Reads a JSON text given by Load() (ParseAsync parses it) and its values by path: SelectPath selects, GetText gives the value,
	/// GetNode the selected node.</summary>
	internal sealed class JsonBodyReader {
		private readonly XmlReader reader;
		private string text = "";

		public JsonBodyReader(XmlReader reader) { this.reader = reader; }

		public void Load(string value) { text = value ?? ""; }
		public Task ParseAsync() { return reader.ParseAsync(text); }
		public void SelectPath(string path) { reader.SelectXPath(path); }
		public string GetText() { return reader.GetXText(); }
		public JsonNode GetNode() { return reader.Current; }
		/// <summary>Reads JSON (true).</summary>
		public void e(bool json) { reader.SetJsonMode(json); }
	}
}
