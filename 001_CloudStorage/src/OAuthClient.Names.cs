using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The events of the OAuth component (implemented by the component that owns the client).</summary>
	internal interface IOAuthEvents {
		void FireConnected(int connectionId, string endpoint);
		void FireConnectionStatus(string connectionEvent, int statusCode, string description);
		void FireDisconnected(int connectionId, string endpoint);
		void FireEndTransfer(int direction);
		void FireError(int errorCode, string description);
		void FireHeader(string field, string value);
		void FireLaunchBrowser(string[] url, string[] command);
		void FireLog(int logLevel, string message, string logType);
		void FireRedirect(string location, bool[] accept);
		void FireReturnURL(string url, string state, string[] responseHeaders, string[] responseBody);
		void FireSetCookie(string name, string value, string expires, string domain, string path, bool secure);
		void FireStartTransfer(int direction);
		void FireStatus(string httpVersion, int statusCode, string description);
		void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
	}

	/// <summary>
	/// The half of OAuthClient that its files call but do not hold: the OAuth settings (client, server URLs,
	/// scope, grant type, client profile, tokens), the grant steps under their short names, the token cache
	/// and the PKCE and JWT helpers.
	/// </summary>
	internal partial class OAuthClient {
		private readonly IOAuthEvents eventSink;

		// Settings.
		private string clientId = "";            // ClientId
		private string clientSecret = "";          // ClientSecret
		private string serverAuthUrl = "";            // ServerAuthURL
		private string serverTokenUrl = "";          // ServerTokenURL
		private string authorizationScope = "";        // AuthorizationScope
		private string authState = "";        // State
		private string redirectUri = "";  // ReturnURL
		private string authorizationCode = "";          // AuthorizationCode (or the device code)
		private string currentAccessToken = "";          // AccessToken
		private string currentRefreshToken = "";        // RefreshToken
		private int tokenType;                  // token type: 0 Bearer
		private long tokenLifetime;       // expires_in, seconds
		private string responseType = "";          // response_type override
		private string jwtSignatureAlgorithm = "RS256";     // JWT signature algorithm
		private string jwtJsonKey = "";
		private string jwtAssertion = "";            // JWT assertion
		private int deviceSecondsLeft;                    // device code: seconds left
		private int clientProfile;                // client profile: 0 application, 1 web server, 2 device, 3 browserless, 4 JWT
		private int grantMode;            // 0 authorization code, 1 implicit, 2 password, 3 client credentials, 4 admin consent
		private bool waitOver;                 // the wait for the browser or the device is over
		private long browserDeadline;                 // deadline of the browser wait (ms)
		private readonly int timeoutUnitMs = 1000;  // BrowserResponseTimeout unit (ms)
		private bool adminConsentGiven;                 // admin consent given
		private string codeVerifier = "";           // PKCE code verifier
		private string cacheFile = "";           // token cache file
		private int webServerPort;
		private bool webServerSsl;
		private bool allowLaunchBrowser = true;
		private string office365Resource = "";
		private string pendingUserCode = "";
		private string pendingDeviceCode = "";
		private readonly ObjectList2 responseFields = new ObjectList2();
		private readonly XmlReader jsonReader = new XmlReader();
		private readonly XmlReader JwtXPathSettings = new XmlReader();
		private readonly ClientSession webServer;
		private readonly List<string> cachedTokenKeys = new List<string>();
		private readonly List<string> cachedTokenValues = new List<string>();
		private readonly MessageBuffer CleanupHandler;
		private MessageBuffer pollState { get { return CleanupHandler; } }
		private object CachedTokenSource;
		private readonly StringList2 FormVarNames = new StringList2();
		private readonly StringList2 FormVarValues = new StringList2();
		private readonly List<string> TokenInfoFields = new List<string>();
		private readonly List<string> TokenInfoValues = new List<string>();
		/// <summary>The tokens of every client in this process, by client key (grant type, client, URLs, scope).</summary>
		private static readonly Dictionary<string, string[]> SharedTokens = new Dictionary<string, string[]>();

		private string AuthorizationUrl = "";
		private bool AuthorizationRequest = true;
		private string Username = "";
		private string WebServerHost = "localhost";
		private bool ReuseWebServer;
		private int BrowserResponseTimeout;
		private bool CreateNoWindow = true;
		private int PollingInterval = 5;
		private string DeviceGrantType = "urn:ietf:params:oauth:grant-type:device_code";
		private int CodeChallengeMethod = 2;
		private int AuthMethod;
		private bool EncodeBearerToken;
		private bool IncludeEmptyRedirectUri;
		private int JwtServiceProvider;
		private string JwtIssuer = "";
		private string JwtSubject = "";
		private string JwtAudience = "";
		private int JwtValidityTime = 3600;
		private string JwtPayload = "";
		private int JwtCertStoreType = 2;
		private string JwtCertStore = "";
		private string JwtCertStorePassword = "";
		private string JwtCertSubject = "";
		private string TokenInfoUrl = "";
		private string Office365ServiceCapability = "";
		private string Office365ServiceApiVersion = "";
		private string Office365ServiceEndpoint = "";
		private string ResponseSuccessHeading = "Authorization Successful";
		private string ResponseSuccessMessage = "The application has been authorized. You may close this window.";
		private string ResponseSuccessMarkup = "";
		private string ResponseFailureHeading = "Authorization Failed";
		private string ResponseFailureMessage = "The application could not be authorized.";
		private string ResponseFailureMarkup = "";
		private string ResponseHelpUrl = "";
		private string ResponseLicenseUrl = "";
		private string ResponseProductUrl = "";
		private string ResponseProductImage = "";
		private string ResponseCompanyUrl = "";
		private string ResponseCompanyImage = "";
		private string Microsoft365AdminConsentTenant = "";
		private string Microsoft365AdminConsentError = "";
		private string Microsoft365AdminConsentErrorDesc = "";

		public OAuthClient(object owner, object parent) : base(owner, parent) {
			eventSink = owner as IOAuthEvents;
			webServer = new ClientSession(this, awr);
			CleanupHandler = new MessageBuffer(this, awr);
		}

		// Settings under the names the component and the config level use.
		public string GetClientId() { return clientId; }
		public void SetClientId(string value) { clientId = value ?? ""; }
		public string GetClientSecret() { return clientSecret; }
		public void SetClientSecret(string value) { clientSecret = value ?? ""; }
		public string GetServerAuthUrl() { return serverAuthUrl; }
		public void SetServerAuthUrl(string value) { serverAuthUrl = value ?? ""; }
		public string GetServerTokenUrl() { return serverTokenUrl; }
		public void SetServerTokenUrl(string value) { serverTokenUrl = value ?? ""; }
		public string GetAuthorizationScope() { return authorizationScope; }
		public void SetAuthorizationScope(string value) { authorizationScope = value ?? ""; }
		public string GetReturnUrl() { return redirectUri; }
		public void SetReturnUrl(string value) { redirectUri = value ?? ""; }
		public string GetAuthorizationCode() { return authorizationCode; }
		public void SetAuthorizationCode(string value) { authorizationCode = value ?? ""; }
		public string GetRefreshToken() { return currentRefreshToken; }
		public void SetRefreshToken(string value) { currentRefreshToken = value ?? ""; }
		public int GetClientProfile() { return clientProfile; }
		public void SetClientProfile(int value) { clientProfile = value; }
		public int GetGrantType() { return grantMode; }
		public void SetGrantType(int value) { grantMode = value; }
		public string GetState() { return authState; }
		public void SetState(string value) { authState = value ?? ""; }
		public string GetAccessToken() { return currentAccessToken; }
		public void SetAccessToken(string value) { currentAccessToken = value ?? ""; }
		public string GetCacheFile() { return cacheFile; }
		public void SetCacheFile(string value) { cacheFile = value ?? ""; }
		public void AddParam(string name, string value) { SetParameter(name, value); }
		public string GetAuthorizationUrl() { return AuthorizationUrl; }

		/// <summary>GetAuthorizationURL: the authorization URL built from the settings.</summary>
		public async Task<string> GetAuthorizationUrlAsync() {
			await GetOAuthAuthorizationURL();
			return AuthorizationUrl;
		}

		/// <summary>GetAuthorization: an access token from the cache, a refresh, or the grant of the client profile; the Authorization header value.</summary>
		public async Task<string> GetAuthorizationAsync() {
			await RunActionAsync(0);
			return GetAuthorization();
		}

		/// <summary>Action 4 of the request loop: builds the authorization URL.</summary>
		protected internal override void Z() {
			if (AuthorizationRequest) AuthorizationUrl = fV().GetAwaiter().GetResult();
			AuthorizationRequest = true;
		}

		/// <summary>Action 0 of the request loop: gets the token (kept bare) and makes "Bearer token" the request's Authorization.</summary>
		protected internal override async Task u() {
			string token = await AcquireTokenAsync(clientProfile == 0 || clientProfile == 3);
			SetAuthorizationValue(token.Length == 0 ? "" : "Bearer " + token);
		}

		/// <summary>The OAuth config level; other names go to the HTTP level.</summary>
		protected internal override Task<string> G(CommandRequest request) { return SendRequestAsync(request); }

		// The events.
		public override void FireSSLStatus(string message) { base.FireSSLStatus(message); }

		// The grant steps under their short names.
		private Task<string> fV() { return BuildAuthorizationUrlAsync(); }
		private Task fm(bool isRefresh) { return GetToken(isRefresh); }
		private Task ff() { return ValidateAuthCodeAsync(); }
		private Task fQ() { return CheckDeviceCodeAsync(); }
		private void fQ(string returnUrl) { redirectUri = returnUrl ?? ""; }
		private Task pR() { return ObtainUserCode(); }
		private Task pz() { return PollDeviceToken(); }
		private Task fN() { return JwtAssertionAsync(); }
		private Task fA() { return BrowserLoginAsync(); }
		private Task fU() { return PasswordGrantAsync(); }
		private Task fb() { return ClientCredentialsGrantAsync(); }
		private Task fj() { return LookupTenantAsync(); }
		private Task fp() { return EnsureTokenAsync(); }
		private Task<string> fp(string path) { return GetHTMLImg(path); }
		private Task b(bool allowMissingCode, bool force) { return AuthorizeAsync(allowMissingCode, force); }
		private Task e(string url, string body, bool reportErrors) { return PostFormAsync(url, body, reportErrors); }
		private Task e(string[] tokens, string[] refreshTokens, long[] timestamps, long[] lifetimes) { return LoadTokenFieldsAsync(tokens, refreshTokens, timestamps, lifetimes); }
		private Task<string> fl() { return GetAuthorizationHeaderAsync(); }
		private Task fC() { return DiscoverServiceEndpointURI(); }
		private Task fS() { return ReadTokenFileAsync(); }
		private Task aa(string key) { return WriteTokenFileAsync(key); }
		private Task ar(string path) { return LockFileAsync(path); }
		private Task ab(string path) { return UnlockFileAsync(path); }
		private Task K(string key, string accessToken, string refreshToken, long issuedAt, long expiresIn, bool save) { return SaveTokenRecordAsync(key, accessToken, refreshToken, issuedAt, expiresIn, save); }
		private Task ValidateTokenAsync() { return RequestTokenInfoAsync(); }
		private Task<string> BuildProductImageAsync() { return GetProductImageHtmlAsync(); }
		private Task<string> BuildCompanyImageAsync() { return GetCompanyImageHtmlAsync(); }
		private Task fi() {
			CachedTokenSource = CollectionUtil.CurrentContext();
			return StartWebServerAsync();
		}
		private Task fo() { return webServer.GetConnectionTimeout(); }
		private Task uk() { return ResetAsync(); }
		private Task fn(int seconds) { return DelayAsync(seconds * 1000); }
		private void pE() { ResetPendingCodes(); }

		// Token values.
		private void StoreAccessToken(string accessToken) { currentAccessToken = accessToken ?? ""; }
		private void StoreRefreshToken(string refreshToken) { currentRefreshToken = refreshToken ?? ""; }
		private string ReadRefreshToken() { return currentRefreshToken; }
		private void ParseTokenType(string value) { tokenType = StringUtil2.EqualsIgnoreCase((value ?? "").Trim(), "Bearer") ? 0 : 1; }
		private void StoreAuthorizationCode(string code) { authorizationCode = code ?? ""; }
		private void SetExpiresIn(string expiresIn) {
			long seconds;
			tokenLifetime = long.TryParse((expiresIn ?? "").Trim(), out seconds) ? seconds : 0;
			deviceSecondsLeft = (int)Math.Min(int.MaxValue, tokenLifetime);
		}
		private long GetExpiresIn() { return tokenLifetime; }
		public long GetAccessTokenExpiration() { return tokenLifetime; }
		private string ReadAccessToken() { return currentAccessToken; }
		private string GetAuthorizationTokenType() { return tokenType == 0 ? "Bearer" : "Unknown"; }
		private void SetAuthorizationTokenType(string value) { ParseTokenType(value); }
		private string GetWebServerResponse() { return ResponseSuccessMarkup; }
		private void SetWebServerResponse(string value) { ResponseSuccessMarkup = value ?? ""; }
		private string GetWebServerFailedResponse() { return ResponseFailureMarkup; }
		private void SetWebServerFailedResponse(string value) { ResponseFailureMarkup = value ?? ""; }
		private string GetJwtSignatureAlgorithm() { return jwtSignatureAlgorithm; }
		private void SetJwtSignatureAlgorithm(string value) { jwtSignatureAlgorithm = value ?? ""; }
		private string GetJwtJsonKey() { return jwtJsonKey; }
		private void SetJwtJsonKey(string value) { jwtJsonKey = value ?? ""; }
		private string GetOffice365Resource() { return office365Resource; }
		private void SetOffice365Resource(string value) { office365Resource = value ?? ""; }
		private string ReadOffice365Resource() { return office365Resource; }
		private void StoreOffice365Resource(string resource) { office365Resource = resource ?? ""; }
		private int WebServerPort() { return webServerPort; }
		private bool WebServerSsl() { return webServerSsl; }
		private bool CanLaunchBrowser() { return allowLaunchBrowser; }
		private bool IsGrantType(int grant) { return grantMode == grant; }
		/// <summary>An access token is expected from the flow (admin consent gives none).</summary>
		private bool ExpectsAccessToken() { return grantMode != 4; }
		/// <summary>Neither a client nor an authorization server is set.</summary>
		private bool HasNoClientOrServer() { return string.IsNullOrEmpty(clientId) && string.IsNullOrEmpty(serverAuthUrl); }
		private string ReadServerAuthUrl() { return serverAuthUrl; }
		private void StoreServerAuthUrl(string value) { serverAuthUrl = value ?? ""; }
		private string fT(string input) { return StringUtil2.UrlDecode(input); }

		// The client key of the token cache: grant type, client id, secret, URLs and scope.
		private string KeyGrantType() { return grantMode.ToString(); }
		private string KeyClientId() { return clientId; }
		private string KeyClientSecret() { return clientSecret; }
		private string KeyServerAuthUrl() { return serverAuthUrl; }
		private string KeyServerTokenUrl() { return serverTokenUrl; }
		private string KeyScope() { return authorizationScope; }
		private string ClientKey() { return CacheRecordHeader(grantMode, clientId, clientSecret, serverAuthUrl, serverTokenUrl, authorizationScope); }
		/// <summary>The cache file's record header of a client.</summary>
		private static string CacheRecordHeader(int grantType, string clientId, string clientSecret, string authUrl, string tokenUrl, string scope) {
			return "OauthGrantType=" + grantType + "\r\nOauthClientID=" + clientId + "\r\nOauthClientSecret=" + clientSecret + "\r\nOauthServerAuthURL=" + authUrl + "\r\nOauthServerTokenURL=" + tokenUrl + "\r\nOauthAuthorizationScope=" + scope + "\r\n";
		}
		private static string SharedKey(string grantType, string clientId, string clientSecret, string authUrl, string tokenUrl, string scope) {
			return CacheRecordHeader(int.Parse(grantType), clientId, clientSecret, authUrl, tokenUrl, scope);
		}
		/// <summary>Reads the process-wide token of a client into the slots (left as they are when there is none).</summary>
		private static void ReadSharedToken(string grantType, string clientId, string clientSecret, string authUrl, string tokenUrl, string scope, string[] tokens, string[] refreshTokens, long[] timestamps, long[] lifetimes) {
			string[] record;
			lock (SharedTokens) {
				if (!SharedTokens.TryGetValue(SharedKey(grantType, clientId, clientSecret, authUrl, tokenUrl, scope), out record)) return;
			}
			if (tokens[0].Length > 0 && long.Parse(record[2]) <= timestamps[0]) return;
			tokens[0] = record[0];
			refreshTokens[0] = record[1];
			timestamps[0] = long.Parse(record[2]);
			lifetimes[0] = long.Parse(record[3]);
		}
		/// <summary>Keeps a client's token for the other clients of this process.</summary>
		private static void StoreSharedToken(string grantType, string clientId, string clientSecret, string authUrl, string tokenUrl, string scope, string token, string refreshToken, long timestamp, long lifetime) {
			lock (SharedTokens) {
				SharedTokens[SharedKey(grantType, clientId, clientSecret, authUrl, tokenUrl, scope)] = new[] { token, refreshToken, timestamp.ToString(), lifetime.ToString() };
			}
		}

		// Form fields and parameters.
		/// <summary>The value of a field of the last token response (or of the return URL's query), "" when absent.</summary>
		private string FindResponseField(string name) {
			for (int i = 0; i < responseFields.Count; i++) {
				HttpHeader field = (HttpHeader)responseFields[i];
				if (!field.GetFlag() && StringUtil2.EqualsIgnoreCase(field.GetName(), name)) return field.GetValue();
			}
			return "";
		}
		private string GetResponseField(string name) { return FindResponseField(name); }
		/// <summary>The value of a field of the selected JSON node.</summary>
		private string GetJsonField(string name) { return jsonReader.GetChildText(name); }
		/// <summary>The index of a parameter (flagged entry) by name, -1 when there is none.</summary>
		private int IndexOfField(string name, bool parameter) {
			for (int i = 0; i < responseFields.Count; i++) {
				HttpHeader field = (HttpHeader)responseFields[i];
				if (field.GetFlag() == parameter && StringUtil2.EqualsIgnoreCase(field.GetName(), name)) return i;
			}
			return -1;
		}
		/// <summary>Sets a parameter of the authorization URL.</summary>
		private void SetParameter(string name, object value) {
			string text = value == null ? "" : value.ToString();
			int index = IndexOfField(name, true);
			if (index >= 0) ((HttpHeader)responseFields[index]).SetValue(text);
			else responseFields.Add(new HttpHeader(name, text));
		}

		/// <summary>Splits text at a separator into items.</summary>
		private void SplitList(string text, string separator, StringList2 items) {
			items.Clear();
			if (string.IsNullOrEmpty(text)) return;
			foreach (string item in text.Split(new[] { separator }, StringSplitOptions.None)) items.Add(item);
		}

		// Static helpers.
		private static int ParseSeconds(string value) { return int.Parse(value.Trim()); }
		/// <summary>An AuthorizationURL that the caller sets is used as it is (not built again).</summary>
		private static bool ParseAuthorizationUrl(string url) { return string.IsNullOrEmpty(url); }
		/// <summary>The program that opens a URL on this system.</summary>
		private static string BrowserCommand() {
			switch (Environment.OSVersion.Platform) {
				case PlatformID.Win32NT: return "explorer.exe";
				case PlatformID.MacOSX: return "open";
				default: return "xdg-open";
			}
		}
		/// <summary>Opens the URL with the browser command; waits for the command when asked.</summary>
		private static void LaunchBrowser(string command, string url, bool wait, bool createNoWindow) {
			ProcessStartInfo start = new ProcessStartInfo(command, "\"" + url.Replace("\"", "%22") + "\"");
			start.UseShellExecute = false;
			start.CreateNoWindow = createNoWindow;
			try {
				Process process = Process.Start(start);
				if (wait && process != null) process.WaitForExit(5000);
			} catch (Exception error) {
				throw new ApiException(815, "Failed to launch the browser: " + error.Message);
			}
		}

		/// <summary>The PKCE code challenge of the verifier (made on first use): S256 or plain.</summary>
		private string CodeChallenge() {
			if (codeVerifier.Length == 0) {
				byte[] random = new byte[32];
				using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(random);
				codeVerifier = Base64Url(random);
			}
			if (CodeChallengeMethod != 2) return codeVerifier;
			using (SHA256 sha = SHA256.Create()) return Base64Url(sha.ComputeHash(Encoding.ASCII.GetBytes(codeVerifier)));
		}
		private static string Base64Url(byte[] data) {
			return Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');
		}

		// The JWT writer.
		private static void BeginJson(TextBuilder json) { json.Append("{"); }
		private static void EndJson(TextBuilder json) { json.Append("}"); }
		private static void AddJsonString(string name, string value, TextBuilder json) {
			AddComma(json);
			json.Append("\"").Append(name).Append("\":\"").Append((value ?? "").Replace("\\", "\\\\").Replace("\"", "\\\"")).Append("\"");
		}
		private static void AddJsonNumber(string name, long value, TextBuilder json) {
			AddComma(json);
			json.Append("\"").Append(name).Append("\":").Append(value.ToString());
		}
		private static void AddComma(TextBuilder json) {
			string text = json.GetText();
			if (text.Length > 0 && text[text.Length - 1] != '{') json.Append(",");
		}
		/// <summary>The RS256 signature of the JWT's header and claims, with the certificate's private key.</summary>
		private static byte[] SignJwt(string signingInput, int storeType, string store, string password, string subject) {
			X509Certificate2 certificate;
			try {
				certificate = new X509Certificate2(store, password, X509KeyStorageFlags.Exportable);
			} catch (CryptographicException error) {
				throw new ApiException(814, "Cannot load the JWT certificate: " + error.Message);
			}
			using (RSA key = certificate.GetRSAPrivateKey()) {
				if (key == null) throw new ApiException(814, "The JWT certificate has no RSA private key.");
				return key.SignData(Encoding.ASCII.GetBytes(signingInput), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
			}
		}
	}
}
