using System;
using System.Threading.Tasks;

// Shared contracts of the service clients built on TransferBase.
namespace CloudStorage {
	/// <summary>Base of the JSON service clients (B2, Google Drive, OneDrive, Dropbox, ShareFile, Box, HDFS).</summary>
	internal abstract partial class ClientBase : TransferBase {
		protected ClientBase(object owner, object config) : base(owner, config) {
		}

		/// <summary>The JSON reader of the last response body.</summary>
		protected internal readonly XmlReader ResponseJson = new XmlReader();
		/// <summary>The JSON writer of the next request body.</summary>
		protected internal readonly JsonTextWriter RequestJson = new JsonTextWriter();
		private string accessToken = "";
		private int authMechanism;

		// TransferBase's abstract steps, shared by the JSON clients: a request goes out through WriteBytesAsync,
		// an error body through HandleRemoteErrorAsync, and a response body through ParseResponseAsync.
		protected internal override Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) { return WriteBytesAsync(command, expectedCode, data, length, flag); }
		protected internal override Task ReportErrorAsync(TextBuffer2 body) { return HandleRemoteErrorAsync(body); }
		protected internal override Task SendBodyAsync(TextBuffer2 body) { return ParseResponseAsync(body); }

		// Steps that the clients override.
		/// <summary>Appends the query parameters (AdditionalHeaders) to a URL.</summary>
		protected internal virtual Task ApplyQueryAsync(TextBuffer2 query) {
			for (int index = 0; index < AdditionalHeaders.Count; index++) {
				QueryParam param = (QueryParam)AdditionalHeaders[index];
				query.Append(query.GetText().IndexOf('?') < 0 ? '?' : '&');
				query.AppendUrlEncoded(param.GetName());
				query.Append('=');
				query.AppendUrlEncoded(param.GetValue());
			}
			return Task.FromResult(0);
		}
		/// <summary>Makes the access token the request's Bearer authorization.</summary>
		public virtual Task AuthorizeAsync() {
			if (accessToken.Length > 0) SetAuthorizationValue("Bearer " + accessToken);
			return Task.FromResult(0);
		}
		public virtual Task ConnectAsync() { return AuthorizeAsync(); }
		/// <summary>Keeps the last response body in a chunk of a ranged download.</summary>
		protected internal virtual Task DownloadAsync(ByteBuffer2 chunk, long rangeEnd) {
			chunk.Load(GetResponseBytes());
			return Task.FromResult(0);
		}
		public virtual new string GetAuthorizationValue() { return base.GetAuthorizationValue(); }
		/// <summary>A GET of the URL in request, the body read into the JSON reader.</summary>
		protected internal virtual Task ExecuteRequestAsync(TextBuffer2 request) { return SendCommandAsync(request.GetText(), 1, ""); }
		/// <summary>The client's config level; the rest goes to the transfer settings.</summary>
		protected internal virtual Task<string> ExecuteRequestAsync(CommandRequest request) { return ExecuteBaseRequestAsync(request); }
		public virtual new void SetAuthorizationValue(string value) { base.SetAuthorizationValue(value); }
		public virtual string GetAccessToken() { return accessToken; }
		public virtual void SetAccessToken(string value) { accessToken = value ?? ""; }
		public virtual int GetAuthMechanism() { return authMechanism; }
		protected internal virtual Task<string> GetConfigValueAsync(CommandRequest request) { return ExecuteRequestAsync(request); }
		/// <summary>An error response: its JSON message (error.message, message, error_description or error) as error 600.</summary>
		protected internal virtual async Task HandleRemoteErrorAsync(TextBuffer2 response) {
			string text = response.GetText();
			string message = text;
			try {
				await ResponseJson.ParseAsync(text);
				foreach (string path in new[] { "/json/error/message", "/json/message", "/json/error_description", "/json/error_summary", "/json/error" }) {
					if (ResponseJson.HasXPath(path)) {
						ResponseJson.SelectXPath(path);
						message = ResponseJson.GetXText();
						break;
					}
				}
			} catch (ApiException) {
			}
			throw new ApiException(600, "Server Error: " + message);
		}
		/// <summary>A JSON response body goes into the reader; any other body leaves it empty.</summary>
		protected internal virtual async Task ParseResponseAsync(TextBuffer2 response) {
			string text = response.GetText().Trim();
			ResponseJson.Reset();
			if (text.StartsWith("{", StringComparison.Ordinal) || text.StartsWith("[", StringComparison.Ordinal)) await ResponseJson.ParseAsync(text);
		}
		protected internal virtual Task<string> ProcessRequestAsync(CommandRequest request) { return GetConfigValueAsync(request); }
		public virtual Task ReinitializeAsync() {
			ResetState();
			return Task.FromResult(0);
		}
		/// <summary>The parsed response stays: the clients reset at the end of a request and read the answer after it; each new answer replaces it.</summary>
		protected internal virtual void Reset() {
			ResetRequestState();
			ResetJsonWriter();
		}
		/// <summary>The clients override a protected ResetState; HttpRequestSender's public one stays as it is.</summary>
		protected internal new virtual void ResetState() {
			Reset();
			accessToken = "";
		}
		protected internal virtual void ResetTransfer() { EndProgress(); }
		protected internal virtual void ResetTransferState() {
			ResetTransfer();
			StartByte = 0;
		}
		/// <summary>Sends a chunk of an upload to the current URL (PUT).</summary>
		protected internal virtual Task UploadChunkAsync(ByteBuffer2 chunk, long offset) { return WriteChunkAsync(chunk, offset); }
		protected internal virtual Task UploadFragmentAsync(string path, int offset, byte[] buffer, int count, bool isLast) {
			byte[] data = new byte[count];
			Buffer.BlockCopy(buffer, offset, data, 0, count);
			return WriteBytesAsync(path, 5, data, count, isLast);
		}
		/// <summary>One request: URL, body bytes (length -1: all), then the send with the error and body steps.</summary>
		protected internal virtual async Task WriteBytesAsync(string url, int method, byte[] data, int length, bool retry) {
			if (data == null) data = CharsetHolder.awa;
			if (length < 0 || length > data.Length) length = data.Length;
			byte[] body = new byte[length];
			Buffer.BlockCopy(data, 0, body, 0, length);
			SetTargetUrl(url);
			SetPostData(body);
			await SendWithRetryAsync(method, retry);
		}
		protected internal virtual Task WriteChunkAsync(ByteBuffer2 chunk, long offset) { return WriteBytesAsync(GetRequestUrl(), 5, chunk.GetBytes(), chunk.GetLength(), true); }

		// Shared helpers that the clients call.
		public new void @in(string value) { base.@in(value); }
		/// <summary>Authorizes the account (AuthorizeAsync).</summary>
		public Task AuthorizeAccountAsync() { return AuthorizeAsync(); }
		/// <summary>The number of children of the selected JSON node.</summary>
		public int GetChildCount() { return ResponseJson.GetChildCount(); }
		public void ClearError() { SetPendingError(null); }
		/// <summary>Writes a JSON property of a type: 0 a string, 1 raw JSON, 2 a string only when it is not empty.</summary>
		public Task WriteJsonPropertyAsync(string name, string value, int type) {
			if (type == 1) RequestJson.Raw(name, value);
			else if (type != 2 || !string.IsNullOrEmpty(value)) RequestJson.String(name, value);
			return Task.FromResult(0);
		}
		/// <summary>Writes a JSON number property.</summary>
		public Task WriteJsonPropertyAsync(string name, long value) {
			RequestJson.Number(name, value);
			return Task.FromResult(0);
		}
		public new Task<string> G(CommandRequest request) { return ProcessRequestAsync(request); }
		/// <summary>The Content-Type of the request body.</summary>
		public void SetBodyContentType(string value) { SetRequestContentType(value); }
		/// <summary>Writes a JSON string property.</summary>
		public Task WriteJsonStringAsync(string name, string value) {
			RequestJson.String(name, value);
			return Task.FromResult(0);
		}
		/// <summary>The value at the selected JSON path.</summary>
		public string GetResponseText() { return ResponseJson.GetXText(); }
		public new void SetOtherHeaders(string value) { base.SetOtherHeaders(value); }
		public new void SetUser(string value) { base.SetUser(value); }
		/// <summary>Starts a request: its headers, parameters and JSON body are cleared.</summary>
		public void StartNewRequest() {
			ResetRequestState();
			ResetJsonWriter();
		}
		public new void SetTargetUrl(string value) { base.SetTargetUrl(value); }
		public new void SetRequestContentType(string value) { base.SetRequestContentType(value); }
		/// <summary>Writes a JSON property whose value is a number or a boolean.</summary>
		public Task WriteJsonValueAsync(string name, object value) {
			if (value is bool) RequestJson.Boolean(name, (bool)value);
			else RequestJson.Raw(name, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			return Task.FromResult(0);
		}
		/// <summary>Writes a JSON bool property.</summary>
		public Task WriteJsonBooleanAsync(string name, bool value) {
			RequestJson.Boolean(name, value);
			return Task.FromResult(0);
		}
		public string ReadStringValue() { return GetResponseText(); }
		public void ResetJsonWriter() { RequestJson.Reset(); }
		public void ResetRequest() { ResetRequestState(); }
		/// <summary>The selected JSON value is true.</summary>
		public bool IsResponseTrue() { return StringUtil2.EqualsIgnoreCase(GetResponseText(), "true"); }
		public void SelectPath(string path) { ResponseJson.SelectXPath(path); }
		public Task<string> SendRequestBodyAsync(CommandRequest request) { return ProcessRequestAsync(request); }
		public void SetJsonPath(string path) { SelectPath(path); }
		/// <summary>A body is read for every request but HEAD.</summary>
		public bool ShouldReadBody() { return GetState() != 3; }
		public Task StartAsync() { return ConnectAsync(); }
		public Task WriteStringPropertyAsync(string name, object value) { return WriteJsonStringAsync(name, value == null ? "" : value.ToString()); }
		/// <summary>The number value at the selected JSON path.</summary>
		public long GetResponseLong() {
			long value;
			return long.TryParse(GetResponseText(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out value) ? value : 0;
		}
	}

	/// <summary>Base of the XML service clients (Azure Blob, Azure File): requests with a body, and the response XML
	/// selected by path ("/EnumerationResults/Blobs", the i-th child as "/PageList" with index i).</summary>
	internal abstract partial class XmlResponseBase : TransferBase {
		private System.Xml.XmlDocument responseXml;
		private System.Xml.XmlNode selected;
		private string lastRequestText = "";

		protected XmlResponseBase(object owner, object config) : base(owner, config) {
		}

		/// <summary>One request: URL, body bytes (length -1: all), then the send with the error and body steps.</summary>
		protected internal override async Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) {
			if (data == null) data = CharsetHolder.awa;
			if (length < 0 || length > data.Length) length = data.Length;
			byte[] body = new byte[length];
			Buffer.BlockCopy(data, 0, body, 0, length);
			SetTargetUrl(command);
			SetPostData(body);
			await SendWithRetryAsync(expectedCode, flag);
		}
		/// <summary>An error response: the service's error header first (CheckServerError), then the XML Code and Message.</summary>
		protected internal override Task ReportErrorAsync(TextBuffer2 body) {
			CheckServerError();
			string message = body.GetText();
			try {
				Load(message);
				System.Xml.XmlNode code = responseXml.SelectSingleNode("/Error/Code");
				System.Xml.XmlNode text = responseXml.SelectSingleNode("/Error/Message");
				if (code != null) message = "[" + code.InnerText + "]" + (text == null ? "" : ": " + text.InnerText);
			} catch (System.Xml.XmlException) {
			}
			throw new ApiException(600, "Server Error " + message);
		}
		/// <summary>An XML response body goes into the reader; any other body leaves it empty.</summary>
		protected internal override Task SendBodyAsync(TextBuffer2 body) {
			string text = body.GetText().Trim();
			responseXml = null;
			selected = null;
			if (text.StartsWith("<", StringComparison.Ordinal)) Load(text);
			return Task.FromResult(0);
		}

		private void Load(string text) {
			System.Xml.XmlDocument document = new System.Xml.XmlDocument();
			document.LoadXml(text);
			responseXml = document;
			selected = document.DocumentElement;
		}

		/// <summary>A response that is not 2xx is an error of the server (the XML clients check their error header first).</summary>
		protected internal virtual void CheckServerError() {
			string code = ParseStatusCode(GetStatusLine());
			if (!code.StartsWith("2", StringComparison.Ordinal)) throw new ApiException(600, "Server Error: " + GetStatusLine());
		}
		/// <summary>Creates the resource at the current URL (PUT with no body).</summary>
		protected internal virtual Task CreateBlobAsync() { return SendCommandAsync(GetRequestUrl(), 5, ""); }
		protected internal virtual Task<string> ExecuteRequestAsync(CommandRequest request) { return ExecuteBaseRequestAsync(request); }
		public virtual string GetLastRequestText() { return lastRequestText; }
		public virtual void SetLastRequestText(string value) { lastRequestText = value ?? ""; }
		protected internal virtual void ResetRequest() {
			ResetRequestState();
			responseXml = null;
			selected = null;
		}

		/// <summary>The number of child elements of the selected node.</summary>
		public int C() {
			int count = 0;
			if (selected != null) foreach (System.Xml.XmlNode child in selected.ChildNodes) if (child.NodeType == System.Xml.XmlNodeType.Element) count++;
			return count;
		}
		/// <summary>Reads the value at an XML path of the response; false when absent.</summary>
		public Task<bool> TryReadPathAsync(string path, TextBuffer2 value) {
			System.Xml.XmlNode node = Find(path);
			if (node == null) return Task.FromResult(false);
			selected = node;
			value.Set(node.InnerText);
			return Task.FromResult(true);
		}
		public new void SetAuthorizationValue(string value) { base.SetAuthorizationValue(value); }
		public int GetNodeCount() { return C(); }
		public string GetNodeText() { return selected == null ? "" : selected.InnerText; }
		/// <summary>The Content-Type of the request body.</summary>
		public void GN(string value) { SetRequestContentType(value); }
		public bool HasResponseText() { return responseXml != null; }
		public new void SetOtherHeaders(string value) { base.SetOtherHeaders(value); }
		public new void SetTargetUrl(string value) { base.SetTargetUrl(value); }
		public new void SetRequestContentType(string value) { base.SetRequestContentType(value); }
		/// <summary>The selected element's name.</summary>
		public string q() { return selected == null ? "" : selected.LocalName; }
		/// <summary>Selects the node at a path; error 102 when there is none.</summary>
		public void SelectPath(string value) { Select(value); }
		/// <summary>Selects sub under the index-th (1-based) child of path.</summary>
		public void U(string name, int value, string defaultValue) { Select(name + "/*[" + value + "]" + defaultValue); }
		/// <summary>Reads the text at path + sub into target ("" when absent).</summary>
		public void ReadPathText(string name, string value, TextBuffer2 target) {
			System.Xml.XmlNode node = Find(name + value);
			target.Set(node == null ? "" : node.InnerText);
		}
		/// <summary>Selects the index-th (1-based) child of path.</summary>
		public void SelectChild(string path, int index) { Select(path + "/*[" + index + "]"); }
		/// <summary>The selected node's text as a number (the clients read lengths and range ends with it).</summary>
		public long GetNodeNumber() {
			long value;
			return long.TryParse(GetNodeText().Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out value) ? value : 0;
		}

		private void Select(string path) {
			System.Xml.XmlNode node = Find(path);
			if (node == null) throw new ApiException(102, "XPath not found: " + path + ".");
			selected = node;
		}
		private System.Xml.XmlNode Find(string path) {
			if (responseXml == null || string.IsNullOrEmpty(path)) return null;
			try {
				return responseXml.SelectSingleNode(path.Replace("/[", "/*["));
			} catch (System.Xml.XPath.XPathException) {
				return null;
			}
		}
	}

	/// <summary>OAuth state of a service client: token, expiry, refresh and the OAuth config requests. The token
	/// exchange runs through an OAuthClient (authorization code, refresh token, client credentials ...).</summary>
	internal sealed class OAuthAuthorizer {
		private readonly OAuthClient client;
		private readonly TransferBase owner;
		private readonly OAuthConfig config = new OAuthConfig();
		private bool automaticRefresh = true;
		private long obtainedAt;

		public OAuthAuthorizer(object owner, object config, TransferBase client) {
			this.owner = client;
			this.client = new OAuthClient(owner, config);
		}

		/// <summary>Sets the service's authorization URL, token URL and scope.</summary>
		public void g(string authUrl, string tokenUrl, string scope) {
			client.SetServerAuthUrl(authUrl);
			client.SetServerTokenUrl(tokenUrl);
			client.SetAuthorizationScope(scope);
		}
		/// <summary>The Authorization header value ("" without a token).</summary>
		public string GetAuthorizationValue() {
			string token = client.GetAccessToken();
			return token.Length == 0 ? "" : "Bearer " + token;
		}
		/// <summary>The user (client id) the token was issued to.</summary>
		public string GetUserId() { return client.GetClientId(); }
		/// <summary>The OAuth settings and tokens, for the public component.</summary>
		public OAuthConfig H() {
			config.ClientId = client.GetClientId();
			config.ClientSecret = client.GetClientSecret();
			config.ServerAuthUrl = client.GetServerAuthUrl();
			config.ServerTokenUrl = client.GetServerTokenUrl();
			config.AuthorizationScope = client.GetAuthorizationScope();
			config.ReturnUrl = client.GetReturnUrl();
			config.GrantType = client.GetGrantType();
			config.ClientProfile = client.GetClientProfile();
			config.AccessToken = client.GetAccessToken();
			config.RefreshToken = client.GetRefreshToken();
			config.ExpiresIn = client.GetAccessTokenExpiration();
			config.AutomaticRefresh = automaticRefresh;
			return config;
		}
		/// <summary>True when the token's lifetime is known and has passed (refresh at 90% of it).</summary>
		public bool IsExpired() {
			long lifetime = client.GetAccessTokenExpiration();
			if (client.GetAccessToken().Length == 0) return true;
			if (lifetime <= 0 || obtainedAt == 0) return false;
			return MonotonicClock.NowMilliseconds() >= obtainedAt + lifetime * 900;
		}
		/// <summary>The token is still valid (ItemSyncClient refreshes when it is not).</summary>
		public bool I() { return !IsExpired(); }
		/// <summary>OAuth is in use: a token, or a client that can get one, and automatic refresh on.</summary>
		public bool IsEnabled() {
			return automaticRefresh && (client.GetAccessToken().Length > 0 || client.GetRefreshToken().Length > 0 || client.GetClientId().Length > 0);
		}
		public bool x() { return IsEnabled(); }
		/// <summary>The authorization value (the callers use it where the others call GetAuthorizationValue).</summary>
		public string M() { return GetAuthorizationValue(); }
		/// <summary>True when the config request is one of the OAuth settings.</summary>
		public bool r(CommandRequest request) { return request.GetName().StartsWith("OAuth", StringComparison.OrdinalIgnoreCase); }
		/// <summary>An OAuth setting: the client's own names, the rest handed to the OAuth client without the prefix.</summary>
		public async Task<string> p(CommandRequest request) {
			string name = request.GetName();
			bool query = request.IsQuery();
			string value = request.GetValue();
			switch (name.ToLowerInvariant()) {
				case "oauthclientid": if (query) return client.GetClientId(); client.SetClientId(value); return "";
				case "oauthclientsecret": if (query) return client.GetClientSecret(); client.SetClientSecret(value); return "";
				case "oauthserverauthurl": if (query) return client.GetServerAuthUrl(); client.SetServerAuthUrl(value); return "";
				case "oauthservertokenurl": if (query) return client.GetServerTokenUrl(); client.SetServerTokenUrl(value); return "";
				case "oauthauthorizationscope": if (query) return client.GetAuthorizationScope(); client.SetAuthorizationScope(value); return "";
				case "oauthreturnurl": if (query) return client.GetReturnUrl(); client.SetReturnUrl(value); return "";
				case "oauthauthorizationcode": if (query) return client.GetAuthorizationCode(); client.SetAuthorizationCode(value); return "";
				case "oauthaccesstoken": if (query) return client.GetAccessToken(); client.SetAccessToken(value); obtainedAt = MonotonicClock.NowMilliseconds(); return "";
				case "oauthrefreshtoken": if (query) return client.GetRefreshToken(); client.SetRefreshToken(value); return "";
				case "oauthgranttype": if (query) return client.GetGrantType().ToString(); client.SetGrantType(request.GetInt()); return "";
				case "oauthclientprofile": if (query) return client.GetClientProfile().ToString(); client.SetClientProfile(request.GetInt()); return "";
				case "oauthautomaticrefresh": if (query) return automaticRefresh.ToString(); automaticRefresh = request.GetBool(); return "";
				case "loglevel": return await client.J(name + (query ? "" : "=" + value));
			}
			string inner = name.Substring(5);
			return await client.J(query ? inner : inner + "=" + value);
		}
		/// <summary>Gets a token (refresh token, authorization code or the grant of the client's profile) when
		/// there is none, it has expired, or force is set.</summary>
		public async Task RefreshAsync(bool force) {
			if (!force && !IsExpired()) return;
			if (force && client.GetRefreshToken().Length > 0) client.SetAccessToken("");
			await client.GetAuthorizationAsync();
			obtainedAt = MonotonicClock.NowMilliseconds();
		}
		public Task v(bool force) { return RefreshAsync(force); }
	}
}
