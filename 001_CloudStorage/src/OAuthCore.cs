/*
 * Obtains OAuth 2.0 access tokens for the client whose settings the fields hold. Authorize tries
 * each route in turn: a cached unexpired token, the stored refresh token, a code already given,
 * client credentials, the password grant, and last the interactive browser flow through a local
 * WebServer. GetAuthorizationURL saves the state and PKCE verifier that Authorize checks and
 * ExchangeCode sends later, so the URL must be built in the same sign-in as the exchange. Every
 * grant ends in PostToken, which posts a form body and copies the JSON answer into the token
 * fields and expiresAt, which Expired then reads.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>The sync family's OAuth 2.0 core (the base of OAuthClient2 and the engine of the Oauth
	/// component): builds the authorization URL (state, scope, redirect URI, PKCE S256 or plain), takes the
	/// code from the browser's redirect through the local WebServer, and exchanges it, or a refresh token,
	/// at the token endpoint (application/x-www-form-urlencoded POST, JSON answer). Grant types: 0 the code from
	/// the browser through the local web server, 1 a code already given, 2 client credentials, 3 password.</summary>
	internal class OAuthCore : IAuthorizer {
		/// <summary>
		/// String fields start as "" and their setters turn null into "", so the code can test
		/// Length without null checks.
		/// </summary>
		public string ClientId = "", ClientSecret = "", ServerAuthURL = "", ServerTokenURL = "", AuthorizationScope = "";
		public string RedirectURI = "", WebServerHost = "127.0.0.1";
		private string state = "", codeVerifier = "", accessToken = "", refreshToken = "", tokenType = "";
		/// <summary>
		/// browserTimeout is in seconds and is multiplied by 1000 before the wait;
		/// challengeEncoding 2 selects S256.
		/// </summary>
		private int expiresIn, webServerPort, browserTimeout = 120, challengeEncoding = 2;
		private bool usePkce, interactive = true, includeEmptyRedirect, reuseWebServer, webServerSsl;
		private int clientProfile, grantType;
		private string authorizationCode = "", expiresAt = "", tokenTypeSetting = "Bearer", jwtXPath = "", username = "";
		private string webServerResponse = "", webServerFailedResponse = "", idToken = "";
		private Certificate2 webServerCertificate;
		private WebServer activeServer;
		/// <summary>
		/// Holds HeaderField items that GetAuthorizationURL appends to the query; ResetTokens
		/// empties it.
		/// </summary>
		private readonly ObjectList extraParams = new ObjectList();

		// ---- the client's parameters, in the names OAuthClient2 and ClientProfile use ----
		public void SetClientId(string clientId) { ClientId = clientId ?? ""; }
		public void SetClientSecret(string clientSecret) { ClientSecret = clientSecret ?? ""; }
		public void SetScope(string scope) { AuthorizationScope = scope ?? ""; }
		public void SetAuthURL(string authUrl) { ServerAuthURL = authUrl ?? ""; }
		public void SetTokenURL(string tokenUrl) { ServerTokenURL = tokenUrl ?? ""; }
		public void SetRedirectURI(string redirectUri) { RedirectURI = redirectUri ?? ""; }
		/// <summary>The client profile: 0 application, 1 browser (2, device, is refused by ClientProfile).</summary>
		public void SetClientProfile(int profile) { clientProfile = profile; }
		public void SetGrantType(int grant) { grantType = grant; }
		/// <summary>The grant type.</summary>
		public int GetGrantType() { return grantType; }
		/// <summary>The authorization code to exchange (grant type 1).</summary>
		public void SetAuthorizationCode(string code) { authorizationCode = code ?? ""; }
		/// <summary>The code the last exchange used.</summary>
		public string GetAuthorizationCode() { return authorizationCode; }
		/// <summary>When the access token expires (UTC, ISO 8601), set or as the last exchange reported.</summary>
		public void SetExpiresAt(string expiry) { expiresAt = expiry ?? ""; }
		public string GetExpiresAt() { return expiresAt; }
		/// <summary>Whether a browser sign-in may run when no token can be had otherwise.</summary>
		public void SetInteractive(bool value) { interactive = value; }
		public string GetTokenTypeSetting() { return tokenTypeSetting; }
		public void SetTokenTypeSetting(string value) { tokenTypeSetting = value ?? ""; }
		public bool GetIncludeEmptyRedirect() { return includeEmptyRedirect; }
		public void SetIncludeEmptyRedirect(bool value) { includeEmptyRedirect = value; }
		public string GetUsername() { return username; }
		public void SetUsername(string value) { username = value ?? ""; }
		public bool GetReuseWebServer() { return reuseWebServer; }
		public void SetReuseWebServer(bool value) { reuseWebServer = value; }
		public string GetWebServerFailedResponse() { return webServerFailedResponse; }
		public void SetWebServerFailedResponse(string value) { webServerFailedResponse = value ?? ""; }
		public string GetWebServerResponse() { return webServerResponse; }
		public void SetWebServerResponse(string value) { webServerResponse = value ?? ""; }
		public void SetWebServerCertificate(Certificate2 certificate) { webServerCertificate = certificate; }
		public bool GetWebServerSsl() { return webServerSsl; }
		public void SetWebServerSsl(bool value) { webServerSsl = value; }
		/// <summary>True while the local web server listens.</summary>
		public bool IsWebServerRunning() { return activeServer != null; }
		/// <summary>Starts the local web server (kept until StopWebServer).</summary>
		public void StartWebServer() { if (activeServer == null) { activeServer = NewServer(); webServerPort = activeServer.Start(WebServerHost, webServerPort); } }
		/// <summary>
		/// Clearing activeServer makes the next interactive Authorize create and start a new
		/// server.
		/// </summary>
		public void StopWebServer() { if (activeServer != null) { activeServer.Stop(); activeServer = null; } }
		public string GetJwtXPath() { return jwtXPath; }
		public void SetJwtXPath(string value) { jwtXPath = value ?? ""; }
		/// <summary>The JSON payload of the last id_token (else access token) when it is a JWT.</summary>
		public string GetJwtPayload() {
			// The id_token wins when present; with neither token, Split gives one part and the
			// method returns "".
			string jwt = idToken.Length > 0 ? idToken : accessToken;
			string[] parts = jwt.Split('.');
			if (parts.Length != 3) return "";
			string b64 = parts[1].Replace('-', '+').Replace('_', '/');
			// Restores base64 padding: a 10-character segment gives (4 - 2) % 4 = 2 '=' signs, and
			// a 12-character one gives 0.
			b64 = b64.PadRight(b64.Length + (4 - b64.Length % 4) % 4, '=');
			// Bad base64 yields "" instead of an exception.
			try { return Encoding.UTF8.GetString(Convert.FromBase64String(b64)); } catch (FormatException) { return ""; }
		}
		/// <summary>The payload value at the JWT XPath ("/json/name").</summary>
		public string GetJwtValue() {
			string payload = GetJwtPayload();
			if (payload.Length == 0 || jwtXPath.Length == 0) return "";
			JsonResponseReader json = new JsonResponseReader(null, this);
			json.Parse(payload);
			if (!json.HasPath(jwtXPath)) return "";
			json.SelectPath(jwtXPath);
			// Removes any double quotes at either end of the selected value.
			return json.GetValue().Trim('"');
		}

		private WebServer NewServer() {
			// Because of this check, turning on webServerSsl makes StartWebServer and the
			// interactive path of Authorize throw 601.
			if (webServerSsl) throw new ServiceException(601, "The local web server answers over plain HTTP on the loopback host only.");
			WebServer server = new WebServer();
			// Without a configured text the server keeps its own response.
			if (webServerResponse.Length > 0) server.ResponseText = webServerResponse;
			return server;
		}

		public OAuthCore(object owner, object context) : base(context ?? owner) { }

		/// <summary>Back to no token, no PKCE, S256 challenges.</summary>
		public virtual void ResetTokens() {
			// Only token and grant state is cleared: ClientId, the URLs, the secret, the username
			// and the web server settings stay as they are.
			state = codeVerifier = accessToken = refreshToken = tokenType = "";
			expiresIn = 0; usePkce = false; challengeEncoding = 2;
			authorizationCode = expiresAt = idToken = "";
			interactive = true; grantType = 0; clientProfile = 0;
			extraParams.Clear();
		}

		/// <summary>Use PKCE.</summary>
		public void SetUsePkce(bool value) { usePkce = value; }
		public bool GetUsePkce() { return usePkce; }
		/// <summary>PKCE challenge encoding: 1 plain, 2 S256.</summary>
		public void SetChallengeEncoding(int value) { challengeEncoding = value; }
		public int GetChallengeEncoding() { return challengeEncoding; }
		public void SetBrowserTimeout(int seconds) { browserTimeout = seconds; }
		public int GetBrowserTimeout() { return browserTimeout; }
		public void SetWebServerHost(string host) { WebServerHost = host; }
		public string GetWebServerHost() { return WebServerHost; }
		public void SetWebServerPort(int port) { webServerPort = port; }
		public int GetWebServerPort() { return webServerPort; }
		/// <summary>Extra authorization parameters (HeaderField name/value).</summary>
		public ObjectList GetExtraParams() { return extraParams; }
		/// <summary>Seconds the access token is valid.</summary>
		public int GetExpiresIn() { return expiresIn; }
		public string GetAccessToken() { return accessToken; }
		public string GetRefreshToken() { return refreshToken; }
		public void SetRefreshToken(string value) { refreshToken = value ?? ""; }
		public string GetTokenType() { return tokenType; }

		/// <summary>The URL the user's browser opens to grant access; a new state (and PKCE verifier) each call.</summary>
		public string GetAuthorizationURL() {
			if (ClientId.Length == 0 || ServerAuthURL.Length == 0 || ServerTokenURL.Length == 0)
				throw new ServiceException(801, "ClientId, ServerAuthURL and ServerTokenURL must be set.");
			// A new state on each call: a redirect carrying the state of an earlier URL fails the
			// check in Authorize.
			state = RandomText(16);
			StringBuilder url = new StringBuilder(ServerAuthURL);
			// Joins onto a query already in ServerAuthURL with '&' and starts a new one with '?'.
			url.Append(ServerAuthURL.IndexOf('?') >= 0 ? '&' : '?');
			url.Append("response_type=code&client_id=").Append(TextFormat.UrlEncode(ClientId));
			// With includeEmptyRedirect and no URI, "redirect_uri=" is sent with an empty value.
			if (RedirectURI.Length > 0 || includeEmptyRedirect) url.Append("&redirect_uri=").Append(TextFormat.UrlEncode(RedirectURI));
			if (AuthorizationScope.Length > 0) url.Append("&scope=").Append(TextFormat.UrlEncode(AuthorizationScope));
			// Left unencoded because base64url text uses only URL-safe characters.
			url.Append("&state=").Append(state);
			if (usePkce) {
				// 32 random bytes give 43 base64url characters, since the single '=' of the
				// 44-character base64 is trimmed.
				codeVerifier = RandomText(32);
				string challenge = codeVerifier;
				// Any value other than 2 sends the verifier itself with the method "plain".
				if (challengeEncoding == 2) {
					using (SHA256 sha = SHA256.Create()) challenge = Base64Url(sha.ComputeHash(Encoding.ASCII.GetBytes(codeVerifier)));
				}
				url.Append("&code_challenge=").Append(challenge).Append("&code_challenge_method=").Append(challengeEncoding == 2 ? "S256" : "plain");
			}
			// Extra parameters come last, with name and value URL-encoded; repeated names are sent
			// as they are.
			for (int i = 0; i < extraParams.Count; i++) {
				HeaderField p = (HeaderField)extraParams[i];
				url.Append('&').Append(TextFormat.UrlEncode(p.GetName())).Append('=').Append(TextFormat.UrlEncode(p.GetValue()));
			}
			return url.ToString();
		}

		/// <summary>Interactive sign-in: listens for the browser's redirect on the local web server (the
		/// redirect URI points at it), checks the state and exchanges the code.</summary>
		public string Authorize(bool forceRefresh) {
			// forceRefresh skips only the cached token; a stored refresh token is still used
			// before any grant type.
			if (!forceRefresh && accessToken.Length > 0 && !Expired()) return accessToken;
			if (refreshToken.Length > 0) return RefreshAccessToken();
			// Grant 1 with no code falls through to the interactive flow below.
			if (grantType == 1 && authorizationCode.Length > 0) return ExchangeCode(authorizationCode);
			if (grantType == 2) return PostToken(new StringBuilder("grant_type=client_credentials").Append(AuthorizationScope.Length > 0 ? "&scope=" + TextFormat.UrlEncode(AuthorizationScope) : ""));
			// The password field carries ClientSecret.
			if (grantType == 3) return PostToken(new StringBuilder("grant_type=password&username=").Append(TextFormat.UrlEncode(username)).Append("&password=").Append(TextFormat.UrlEncode(ClientSecret)));
			if (!interactive) throw new ServiceException(816, "No access token, refresh token or code is at hand.");
			// An active server is reused on its known port; otherwise a new one is started and the
			// port it actually bound is used.
			WebServer server = activeServer ?? NewServer();
			int port = activeServer != null ? webServerPort : server.Start(WebServerHost, webServerPort);
			try {
				if (RedirectURI.Length == 0) RedirectURI = "http://" + WebServerHost + ":" + port + "/";
				// Must follow the RedirectURI default so the URL carries it; this call also sets
				// the state and verifier that are checked below.
				FireLog(1, "Open " + GetAuthorizationURL() + " to sign in.", "Info");
				// An empty target means nothing arrived within the timeout, 120000 ms with the
				// default of 120 seconds.
				string target = server.WaitForRequest(browserTimeout * 1000);
				if (target.Length == 0) throw new ServiceException(816, "No authorization code was received in time.");
				Dictionary<string, string> query = ParseQuery(target);
				string value;
				// Checks go in this order: an error reply, then a state match, then the presence
				// of a code.
				if (query.TryGetValue("error", out value)) throw new ServiceException(817, "Authorization refused: " + value);
				if (!query.TryGetValue("state", out value) || value != state) throw new ServiceException(818, "The state of the redirect does not match the request.");
				if (!query.TryGetValue("code", out value)) throw new ServiceException(816, "The redirect carried no authorization code.");
				authorizationCode = value;
				return ExchangeCode(value);
			} finally {
				// Runs on failure too: a server made by this call is stopped unless reuseWebServer
				// keeps it as activeServer, and a server that was already active stays up.
				if (activeServer == null && !reuseWebServer) server.Stop();
				else if (activeServer == null) activeServer = server;
			}
		}

		private bool Expired() {
			DateTime at;
			// An empty or unparsable expiresAt counts as not expired, and an expiry equal to now
			// counts as expired.
			return expiresAt.Length > 0 && DateTime.TryParse(expiresAt, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal | System.Globalization.DateTimeStyles.AssumeUniversal, out at) && at <= DateTime.UtcNow;
		}

		/// <summary>Exchanges an authorization code at the token endpoint; returns the access token.</summary>
		public string ExchangeCode(string code) {
			StringBuilder body = new StringBuilder("grant_type=authorization_code&code=").Append(TextFormat.UrlEncode(code));
			// Sends the same redirect URI the authorization URL used, including the default set in
			// Authorize.
			if (RedirectURI.Length > 0) body.Append("&redirect_uri=").Append(TextFormat.UrlEncode(RedirectURI));
			// The verifier comes from the last GetAuthorizationURL with PKCE on; for a code
			// obtained elsewhere it may be empty and is then left out.
			if (codeVerifier.Length > 0) body.Append("&code_verifier=").Append(codeVerifier);
			return PostToken(body);
		}

		public string RefreshAccessToken() {
			return PostToken(new StringBuilder("grant_type=refresh_token&refresh_token=").Append(TextFormat.UrlEncode(refreshToken)));
		}

		private string PostToken(StringBuilder body) {
			// The client id, and the secret when set, go in the body for every grant.
			body.Append("&client_id=").Append(TextFormat.UrlEncode(ClientId));
			if (ClientSecret.Length > 0) body.Append("&client_secret=").Append(TextFormat.UrlEncode(ClientSecret));
			SetRequestHeaderText("Content-Type: application/x-www-form-urlencoded\r\nAccept: application/json\r\n");
			SetAuthorization("");
			SetRequestData(Encoding.UTF8.GetBytes(body.ToString()));
			try {
				DoPost(ServerTokenURL);
			} catch (ServiceException ex) {
				// Adds the response body text to the message so the server's error details reach
				// the caller.
				throw new ServiceException(ex, 816, "Token request failed: " + ex.Message + " " + ByteArrayHelper.ToText(GetResponseBody()));
			}
			JsonResponseReader json = new JsonResponseReader(null, this);
			json.Parse(ByteArrayHelper.ToText(GetResponseBody()));
			accessToken = Field(json, "access_token");
			// At this point accessToken has already been overwritten, so it stays empty after this
			// throw.
			if (accessToken.Length == 0) throw new ServiceException(816, "The token response carried no access_token.");
			string refresh = Field(json, "refresh_token");
			// A response without a refresh_token keeps the earlier one.
			if (refresh.Length > 0) refreshToken = refresh;
			tokenType = Field(json, "token_type");
			idToken = Field(json, "id_token");
			// If expires_in is missing or not a number, expiresIn becomes 0 and expiresAt "", so
			// Expired never reports expiry; 3600 gives an expiry one hour from now.
			int.TryParse(Field(json, "expires_in"), out expiresIn);
			expiresAt = expiresIn > 0 ? DateTime.UtcNow.AddSeconds(expiresIn).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", System.Globalization.CultureInfo.InvariantCulture) : "";
			return accessToken;
		}

		private static string Field(JsonResponseReader json, string name) {
			// Absent fields read as "", so optional members need no checks by the caller.
			if (!json.HasPath("/json/" + name)) return "";
			json.SelectPath("/json/" + name);
			return json.GetValue().Trim('"');
		}

		private static Dictionary<string, string> ParseQuery(string target) {
			Dictionary<string, string> result = new Dictionary<string, string>();
			// Only the part after '?' is read; pairs without '=' or with an empty name are
			// skipped, and a repeated name keeps its last value.
			int q = target.IndexOf('?');
			if (q < 0) return result;
			foreach (string pair in target.Substring(q + 1).Split('&')) {
				int eq = pair.IndexOf('=');
				// '+' turns into a space in values only, before unescaping.
				if (eq > 0) result[Uri.UnescapeDataString(pair.Substring(0, eq))] = Uri.UnescapeDataString(pair.Substring(eq + 1).Replace('+', ' '));
			}
			return result;
		}

		private static string RandomText(int bytes) {
			byte[] b = new byte[bytes];
			// Uses the cryptographic generator, because these values serve as state and PKCE
			// secrets.
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(b);
			return Base64Url(b);
		}
		/// <summary>
		/// Base64url: '+' becomes '-', '/' becomes '_', and the '=' padding is removed.
		/// </summary>
		private static string Base64Url(byte[] data) { return Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_'); }
	}
}
