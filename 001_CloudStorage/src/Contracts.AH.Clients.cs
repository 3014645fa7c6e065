using System;
using System.Threading.Tasks;

// Shared contracts of part AH (issue 17) whose base, TransferBase, is still out of the build: this
// file is left out with it (CloudStorage.csproj) and comes in with TransferBase.cs. Bodies that
// still throw are filled by part AH.
namespace CloudStorage {
	/// <summary>Base of the JSON service clients (B2, Google Drive, OneDrive, Dropbox, ShareFile, Box, HDFS).</summary>
	internal abstract class ClientBase : TransferBase {
		protected ClientBase(object owner, object config) : base(owner, config) {
		}

		// TransferBase's abstract steps, shared by the JSON clients.
		protected internal override Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task ReportErrorAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task SendBodyAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)

		// Steps that the clients override.
		protected internal virtual Task ApplyQueryAsync(TextBuffer2 query) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task AuthorizeAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task ConnectAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task DownloadAsync(ByteBuffer2 chunk, long rangeEnd) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual string dy() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task ExecuteRequestAsync(TextBuffer2 request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ExecuteRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void GB(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual string GetAccessToken() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void SetAccessToken(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual int GetAuthMechanism() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> GetConfigValueAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task HandleRemoteErrorAsync(TextBuffer2 response) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task ParseResponseAsync(TextBuffer2 response) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ProcessRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task ReinitializeAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void Reset() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The clients override a protected ResetState; HttpRequestSender's public one stays as it is.</summary>
		protected internal new virtual void ResetState() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void ResetTransfer() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void ResetTransferState() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task UploadChunkAsync(ByteBuffer2 chunk, long offset) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task UploadFragmentAsync(string path, int offset, byte[] buffer, int count, bool isLast) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task WriteBytesAsync(string url, int method, byte[] data, int length, bool retry) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task WriteChunkAsync(ByteBuffer2 chunk, long offset) { throw new NotImplementedException(); } // body: part AH (issue 17)

		// Shared helpers that the clients call.
		public void @in(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task AuthorizeAccountAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public int C() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ClearError() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON property of a type.</summary>
		public Task f(string name, string value, int type) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON number property.</summary>
		public Task f(string name, long value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task<string> G(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void GN(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string GetResponseText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON string property.</summary>
		public Task i(string name, string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The value at the selected JSON path.</summary>
		public string I() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ih(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ir(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void K() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LW(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LX(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void m(string name, object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON bool property.</summary>
		public Task R(string name, bool value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string ReadStringValue() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ResetJsonWriter() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ResetRequest() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool S() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void SelectPath(string path) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task<string> SendRequestBodyAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void SetJsonPath(string path) { SelectPath(path); }
		public bool ShouldReadBody() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task StartAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void v(string path) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task WriteStringPropertyAsync(string name, object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The number value at the selected JSON path.</summary>
		public long Z() { throw new NotImplementedException(); } // body: part AH (issue 17)
	}

	/// <summary>Base of the XML service clients (Azure Blob, Azure File).</summary>
	internal abstract class XmlResponseBase : TransferBase {
		protected XmlResponseBase(object owner, object config) : base(owner, config) {
		}

		protected internal override Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task ReportErrorAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task SendBodyAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)

		protected internal virtual void CheckServerError() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task CreateBlobAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ExecuteRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual string GetLastRequestText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void SetLastRequestText(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void ResetRequest() { throw new NotImplementedException(); } // body: part AH (issue 17)

		public int C() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Reads the value at an XML path of the response; false when absent.</summary>
		public Task<bool> C(string path, TextBuffer2 value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void GB(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public int GetNodeCount() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string GetNodeText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void GN(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool HasResponseText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ih(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LW(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LX(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string q() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void U(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void U(string name, int value, string defaultValue) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void U(string name, string value, TextBuffer2 target) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string Z() { throw new NotImplementedException(); } // body: part AH (issue 17)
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
			return MonotonicClock.v() >= obtainedAt + lifetime * 900;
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
		public bool r(CommandRequest request) { return request.n().StartsWith("OAuth", StringComparison.OrdinalIgnoreCase); }
		/// <summary>An OAuth setting: the client's own names, the rest handed to the OAuth client without the prefix.</summary>
		public async Task<string> p(CommandRequest request) {
			string name = request.n();
			bool query = request.a();
			string value = request.U();
			switch (name.ToLowerInvariant()) {
				case "oauthclientid": if (query) return client.GetClientId(); client.SetClientId(value); return "";
				case "oauthclientsecret": if (query) return client.GetClientSecret(); client.SetClientSecret(value); return "";
				case "oauthserverauthurl": if (query) return client.GetServerAuthUrl(); client.SetServerAuthUrl(value); return "";
				case "oauthservertokenurl": if (query) return client.GetServerTokenUrl(); client.SetServerTokenUrl(value); return "";
				case "oauthauthorizationscope": if (query) return client.GetAuthorizationScope(); client.SetAuthorizationScope(value); return "";
				case "oauthreturnurl": if (query) return client.GetReturnUrl(); client.SetReturnUrl(value); return "";
				case "oauthauthorizationcode": if (query) return client.GetAuthorizationCode(); client.SetAuthorizationCode(value); return "";
				case "oauthaccesstoken": if (query) return client.GetAccessToken(); client.SetAccessToken(value); obtainedAt = MonotonicClock.v(); return "";
				case "oauthrefreshtoken": if (query) return client.GetRefreshToken(); client.SetRefreshToken(value); return "";
				case "oauthgranttype": if (query) return client.GetGrantType().ToString(); client.SetGrantType(request.J()); return "";
				case "oauthclientprofile": if (query) return client.GetClientProfile().ToString(); client.SetClientProfile(request.J()); return "";
				case "oauthautomaticrefresh": if (query) return automaticRefresh.ToString(); automaticRefresh = request.T(); return "";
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
			obtainedAt = MonotonicClock.v();
		}
		public Task v(bool force) { return RefreshAsync(force); }
	}
}
