using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>The sync family's OAuth 2.0 core (the base of OAuthClient2 and the engine of the Oauth
	/// component): builds the authorization URL (state, scope, redirect URI, PKCE S256 or plain), takes the
	/// code from the browser's redirect through the local WebServer, and exchanges it, or a refresh token,
	/// at the token endpoint (application/x-www-form-urlencoded POST, JSON answer).</summary>
	internal class mZA : IAuthorizer {
		public string ClientId = "", ClientSecret = "", ServerAuthURL = "", ServerTokenURL = "", AuthorizationScope = "";
		public string RedirectURI = "", WebServerHost = "127.0.0.1";
		private string state = "", codeVerifier = "", accessToken = "", refreshToken = "", tokenType = "";
		private int expiresIn, webServerPort, browserTimeout = 120, challengeEncoding = 2;
		private bool usePkce;
		private readonly ObjectList extraParams = new ObjectList();

		public mZA(object owner, object context) : base(context ?? owner) { }

		/// <summary>Back to no token, no PKCE, S256 challenges.</summary>
		public virtual void OA() {
			state = codeVerifier = accessToken = refreshToken = tokenType = "";
			expiresIn = 0; usePkce = false; challengeEncoding = 2;
			extraParams.Clear();
		}

		/// <summary>Use PKCE.</summary>
		public void mA(bool value) { usePkce = value; }
		public bool eh() { return usePkce; }
		/// <summary>PKCE challenge encoding: 1 plain, 2 S256.</summary>
		public void mW(int value) { challengeEncoding = value; }
		public int eX() { return challengeEncoding; }
		public void mX(int seconds) { browserTimeout = seconds; }
		public int ey() { return browserTimeout; }
		public void mN(string host) { WebServerHost = host; }
		public string eO() { return WebServerHost; }
		public void mO(int port) { webServerPort = port; }
		public int ed() { return webServerPort; }
		/// <summary>Extra authorization parameters (HeaderField name/value).</summary>
		public ObjectList n() { return extraParams; }
		/// <summary>Seconds the access token is valid.</summary>
		public int e() { return expiresIn; }
		public string GetAccessToken() { return accessToken; }
		public string GetRefreshToken() { return refreshToken; }
		public void SetRefreshToken(string value) { refreshToken = value ?? ""; }
		public string GetTokenType() { return tokenType; }

		/// <summary>The URL the user's browser opens to grant access; a new state (and PKCE verifier) each call.</summary>
		public string GetAuthorizationURL() {
			if (ClientId.Length == 0 || ServerAuthURL.Length == 0 || ServerTokenURL.Length == 0)
				throw new ServiceException(801, "ClientId, ServerAuthURL and ServerTokenURL must be set.");
			state = RandomText(16);
			StringBuilder url = new StringBuilder(ServerAuthURL);
			url.Append(ServerAuthURL.IndexOf('?') >= 0 ? '&' : '?');
			url.Append("response_type=code&client_id=").Append(TextFormat.UrlEncode(ClientId));
			if (RedirectURI.Length > 0) url.Append("&redirect_uri=").Append(TextFormat.UrlEncode(RedirectURI));
			if (AuthorizationScope.Length > 0) url.Append("&scope=").Append(TextFormat.UrlEncode(AuthorizationScope));
			url.Append("&state=").Append(state);
			if (usePkce) {
				codeVerifier = RandomText(32);
				string challenge = codeVerifier;
				if (challengeEncoding == 2) {
					using (SHA256 sha = SHA256.Create()) challenge = Base64Url(sha.ComputeHash(Encoding.ASCII.GetBytes(codeVerifier)));
				}
				url.Append("&code_challenge=").Append(challenge).Append("&code_challenge_method=").Append(challengeEncoding == 2 ? "S256" : "plain");
			}
			for (int i = 0; i < extraParams.Count; i++) {
				HeaderField p = (HeaderField)extraParams[i];
				url.Append('&').Append(TextFormat.UrlEncode(p.GetName())).Append('=').Append(TextFormat.UrlEncode(p.GetValue()));
			}
			return url.ToString();
		}

		/// <summary>Interactive sign-in: listens for the browser's redirect on the local web server (the
		/// redirect URI points at it), checks the state and exchanges the code.</summary>
		public string fd(bool forceRefresh) {
			if (!forceRefresh && accessToken.Length > 0) return accessToken;
			if (refreshToken.Length > 0) return RefreshAccessToken();
			WebServer server = new WebServer();
			int port = server.Start(WebServerHost, webServerPort);
			try {
				if (RedirectURI.Length == 0) RedirectURI = "http://" + WebServerHost + ":" + port + "/";
				FireLog(1, "Open " + GetAuthorizationURL() + " to sign in.", "Info");
				string target = server.WaitForRequest(browserTimeout * 1000);
				if (target.Length == 0) throw new ServiceException(816, "No authorization code was received in time.");
				Dictionary<string, string> query = ParseQuery(target);
				string value;
				if (query.TryGetValue("error", out value)) throw new ServiceException(817, "Authorization refused: " + value);
				if (!query.TryGetValue("state", out value) || value != state) throw new ServiceException(818, "The state of the redirect does not match the request.");
				if (!query.TryGetValue("code", out value)) throw new ServiceException(816, "The redirect carried no authorization code.");
				return ExchangeCode(value);
			} finally {
				server.Stop();
			}
		}

		/// <summary>Exchanges an authorization code at the token endpoint; returns the access token.</summary>
		public string ExchangeCode(string code) {
			StringBuilder body = new StringBuilder("grant_type=authorization_code&code=").Append(TextFormat.UrlEncode(code));
			if (RedirectURI.Length > 0) body.Append("&redirect_uri=").Append(TextFormat.UrlEncode(RedirectURI));
			if (codeVerifier.Length > 0) body.Append("&code_verifier=").Append(codeVerifier);
			return PostToken(body);
		}

		public string RefreshAccessToken() {
			return PostToken(new StringBuilder("grant_type=refresh_token&refresh_token=").Append(TextFormat.UrlEncode(refreshToken)));
		}

		private string PostToken(StringBuilder body) {
			body.Append("&client_id=").Append(TextFormat.UrlEncode(ClientId));
			if (ClientSecret.Length > 0) body.Append("&client_secret=").Append(TextFormat.UrlEncode(ClientSecret));
			SetRequestHeaderText("Content-Type: application/x-www-form-urlencoded\r\nAccept: application/json\r\n");
			SetAuthorization("");
			SetRequestData(Encoding.UTF8.GetBytes(body.ToString()));
			try {
				DoPost(ServerTokenURL);
			} catch (ServiceException ex) {
				throw new ServiceException(ex, 816, "Token request failed: " + ex.Message + " " + ByteArrayHelper.ToText(GetResponseBody()));
			}
			JsonResponseReader json = new JsonResponseReader(null, this);
			json.Parse(ByteArrayHelper.ToText(GetResponseBody()));
			accessToken = Field(json, "access_token");
			if (accessToken.Length == 0) throw new ServiceException(816, "The token response carried no access_token.");
			string refresh = Field(json, "refresh_token");
			if (refresh.Length > 0) refreshToken = refresh;
			tokenType = Field(json, "token_type");
			int.TryParse(Field(json, "expires_in"), out expiresIn);
			return accessToken;
		}

		private static string Field(JsonResponseReader json, string name) {
			if (!json.HasPath("/json/" + name)) return "";
			json.SelectPath("/json/" + name);
			return json.GetValue().Trim('"');
		}

		private static Dictionary<string, string> ParseQuery(string target) {
			Dictionary<string, string> result = new Dictionary<string, string>();
			int q = target.IndexOf('?');
			if (q < 0) return result;
			foreach (string pair in target.Substring(q + 1).Split('&')) {
				int eq = pair.IndexOf('=');
				if (eq > 0) result[Uri.UnescapeDataString(pair.Substring(0, eq))] = Uri.UnescapeDataString(pair.Substring(eq + 1).Replace('+', ' '));
			}
			return result;
		}

		private static string RandomText(int bytes) {
			byte[] b = new byte[bytes];
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(b);
			return Base64Url(b);
		}
		private static string Base64Url(byte[] data) { return Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_'); }
	}
}
