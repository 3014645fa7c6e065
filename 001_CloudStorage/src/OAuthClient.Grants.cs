/*
 * Runs OAuth grant flows for OAuthClient and reads the token endpoint's reply. The browser flows
 * (AuthorizeAsync, BrowserLoginAsync) build a redirect URI, raise the launch-browser event and
 * wait on webServer until waitOver is set, the listener stops or a deadline passes.
 * EnsureTokenAsync, ValidateAuthCodeAsync and JwtAssertionAsync then await fm(false).
 * PasswordGrantAsync posts its credentials directly through PostFormAsync. PostFormAsync turns a
 * JSON reply into responseFields and copies access_token, refresh_token, token_type and expires_in
 * into client state. currentAccessToken, authorizationCode, redirectUri, AuthorizationUrl and
 * AuthorizationRequest are shared state that decides which steps each call repeats.
 */
using System;

namespace CloudStorage {
	internal partial class OAuthClient : HttpRequestSender {
		/// <summary>
		/// The first argument becomes the target URL and the second the posted form body, which is
		/// how PasswordGrantAsync passes them. An ApiException from the request is held rather than
		/// thrown, so a JSON error body can still be read; it is rethrown at once only when the
		/// response text is empty.
		/// </summary>
		private async System.Threading.Tasks.Task PostFormAsync(string RequestBody, string RequestUrl, bool ReportErrors) {
			ApiException PendingError = null;
			string ResponseText = null;
			try {
				this.SetPostData(StringUtil2.GetBytes(RequestUrl));
				this.SetRequestContentType("application/x-www-form-urlencoded");
				this.SetTargetUrl(RequestBody);
				await this.RunActionAsync(2);
			} catch (ApiException CaughtError) {
				PendingError = CaughtError;
			}
			ResponseText = this.awn.Decode(this.GetResponseBytes());
			if (PendingError != null && string.IsNullOrEmpty(ResponseText)) throw PendingError;
			// Fields from an earlier call are cleared so that FindResponseField sees only this
			// reply.
			this.responseFields.Clear();
			ResponseText = ResponseText.Trim();
			// A reply not starting with '{' throws 811, and that exception replaces any held
			// request error.
			if (ResponseText.StartsWith("{",StringComparison.Ordinal)) {
				this.jsonReader.Clear();
				this.jsonReader.SetJsonMode(true);
				this.jsonReader.SetBuildTree(true);
				await this.jsonReader.ParseAsync(ResponseText);
				this.jsonReader.SelectXPath("/");
				// Only top-level members of the root object are copied; nested objects are not
				// walked.
				JsonNode Node = this.jsonReader.Current.GetFirstChild();
				while (Node != null) {
					this.responseFields.Add(new HttpHeader(Node.GetName(),Node.GetValue(),false));
					Node = Node.GetNext();
				}
			}
			else {
				throw new ApiException(811, "Unexpected response: " + ResponseText);
			}
			HttpHeader Field;
			for (int Index = 0; Index < this.responseFields.Count; Index++) {
				Field = (HttpHeader)this.responseFields[Index];
				// Entries whose flag is set are skipped; the entries added above pass false.
				if (Field.GetFlag()) {
					continue;
				}
				// Names are compared in lower case, so Access_Token also matches.
				string FieldName = Field.x().ToLower(System.Globalization.CultureInfo.InvariantCulture);
				if (FieldName.Equals("access_token")) {
					this.StoreAccessToken(Field.I());
					// A token with exactly three dot-separated parts and a base64url middle part
					// is treated as a JWT and its payload is decoded; other tokens are only
					// stored.
					string[] TokenParts = StringUtil2.Split(this.currentAccessToken,".");
					if (TokenParts.Length == 3 && StringUtil2.IsBase64Url(StringUtil2.RawBytes(TokenParts[1]))) {
						// Padding is restored before decoding: a length of 2 mod 4 gets "==" and 3
						// mod 4 gets "=". For example, a 22-character part has 22 % 4 = 2 and
						// becomes 24 characters.
						if (TokenParts[1].Length % 4 == 2) {
							TokenParts[1] += "==";
						}
						else if (TokenParts[1].Length % 4 == 3) {
							TokenParts[1] += "=";
						}
						try {
							this.JwtPayload = StringUtil2.GetString(StringUtil2.FromBase64Url(TokenParts[1]));
						} catch (Exception) {
							continue;
						}
						this.JwtXPathSettings.Clear();
						this.JwtXPathSettings.SetJsonMode(true);
						this.JwtXPathSettings.SetBuildTree(true);
						await this.JwtXPathSettings.ParseAsync(this.JwtPayload);
					}
				}
				else if (FieldName.Equals("refresh_token")) {
					this.StoreRefreshToken(Field.I());
				}
				else if (FieldName.Equals("token_type")) {
					this.ParseTokenType(Field.I());
				}
				else if (FieldName.Equals("expires_in")) {
					this.SetExpiresIn(Field.I());
				}
			}
			// With ReportErrors false, a held request error and any error field in the body are
			// both dropped.
			if (ReportErrors) {
				// A held request error takes priority over an error field in the body.
				if (PendingError != null) throw PendingError;
				string ErrorCode = this.FindResponseField("error");
				if (!string.IsNullOrEmpty(ErrorCode)) {
					// Only grantMode 4 adds error_description, giving for example "Error:
					// invalid_grant, description: bad code"; other modes report the code alone.
					if (this.grantMode == 4) {
						string ErrorDescription = this.FindResponseField("error_description");
						throw new ApiException(811, "Error: " + ErrorCode + ((ErrorDescription.Length > 0) ? (", description: " + ErrorDescription) : ""));
					}
					else {
						throw new ApiException(811, "Error: " + ErrorCode);
					}
				}
			}
		}

		/// <summary>
		/// ForceAuthorize runs the listener setup even when redirectUri is already set, but keeps
		/// that value. allowMissingCode matters only when webServer.M() is false, where it makes
		/// the method return instead of throwing 809.
		/// </summary>
		private async System.Threading.Tasks.Task AuthorizeAsync(bool allowMissingCode, bool ForceAuthorize) {
			if (!this.CanLaunchBrowser()) throw new ApiException(816, "AllowLaunchBrowser is false, launch browser failed.");
			if (string.IsNullOrEmpty(this.redirectUri) | ForceAuthorize) {
				if (!this.webServer.M())
				{
					await this.fi();
				}
				if (string.IsNullOrEmpty(this.redirectUri)) this.redirectUri = ((this.WebServerSsl()) ? "https" : "http") + "://" + this.WebServerHost + ":" + this.webServer.Af();
			}
			// Later requests regenerate AuthorizationUrl through fV(); the first request uses the
			// value already set.
			if (this.AuthorizationRequest) {
				this.AuthorizationUrl = await this.fV();
			}
			this.AuthorizationRequest = true;
			string[] BrowserLaunchArgs = new string[] { OAuthClient.BrowserCommand() };
			// clientProfile 3 blanks the browser command, so no browser starts unless a
			// LaunchBrowser handler puts a command back.
			if (this.clientProfile == 3) BrowserLaunchArgs[0] = "";
			string[] AuthUrls = new string[] { this.AuthorizationUrl };
			// One-element arrays let event handlers replace both the URL and the command; the URL
			// is copied back right after.
			this.RaiseLaunchBrowser(AuthUrls, BrowserLaunchArgs);
			this.AuthorizationUrl = AuthUrls[0];
			if (!string.IsNullOrEmpty(BrowserLaunchArgs[0])) {
				this.WriteInfo("Launching a browser with the authorization URL: " + this.AuthorizationUrl);
				OAuthClient.LaunchBrowser(BrowserLaunchArgs[0], this.AuthorizationUrl, true, this.CreateNoWindow);
			}
			if (this.webServer.M()) {
				this.webServer.J(true);
				// The deadline is now plus BrowserResponseTimeout scaled by timeoutUnitMs. A timeout of 0 or
				// less means the wait has no limit.
				if (this.BrowserResponseTimeout > 0) this.browserDeadline = MonotonicClock.NowMilliseconds() + this.BrowserResponseTimeout * this.timeoutUnitMs;
				// The wait ends when the listener stops or waitOver is set.
				while (this.webServer.x() && !this.waitOver) {
					await this.HandleNextEventAsync();
					await this.webServer.k();
					if (this.waitOver)
					{
						this.webServer.J(false);
					}
					// The deadline is checked only after each event and k() step, so a slow step
					// can run past it before 201 is thrown.
					if (this.BrowserResponseTimeout > 0 && MonotonicClock.NowMilliseconds() > this.browserDeadline) {
						this.webServer.J(false);
						// On timeout, fo() is awaited whatever ReuseWebServer says.
						await this.fo();
						throw new ApiException(201, "Timeout.");
					}
				}
				// After a normal exit, fo() is skipped when ReuseWebServer is true.
				if (!this.ReuseWebServer) {
					await this.fo();
				}
			}
			else if (!allowMissingCode) {
				throw new ApiException(809, "The AuthorizationCode property must be set before calling this method.");
			}
		}

		/// <summary>
		/// Returns at once when a token is stored; otherwise it runs AuthorizeAsync if no
		/// authorization code exists, then awaits fm(false).
		/// </summary>
		private async System.Threading.Tasks.Task EnsureTokenAsync() {
			if (string.IsNullOrEmpty(this.currentAccessToken)) {
				if (string.IsNullOrEmpty(this.authorizationCode)) {
					await this.AuthorizeAsync(false, false);
				}
				await this.fm(false);
			}
		}

		/// <summary>
		/// Like EnsureTokenAsync but never opens a browser: with no token and no code it prepares
		/// AuthorizationUrl and throws 809, which leaves that URL available to the caller.
		/// </summary>
		private async System.Threading.Tasks.Task ValidateAuthCodeAsync() {
			if (string.IsNullOrEmpty(this.currentAccessToken)) {
				if (string.IsNullOrEmpty(this.authorizationCode))
				{
					if (this.AuthorizationRequest) {
						this.AuthorizationUrl = await this.fV();
					}
					this.AuthorizationRequest = true;
					throw new ApiException(809, "The AuthorizationCode property must be set before calling this method.");
				}
				await this.fm(false);
			}
		}

		/// <summary>
		/// Builds "header.payload.signature" into jwtAssertion, then awaits fm(false); nothing
		/// happens when a token is already stored.
		/// </summary>
		private async System.Threading.Tasks.Task JwtAssertionAsync() {
			if (!string.IsNullOrEmpty(this.currentAccessToken)) {
				return;
			}
			// For provider 1, empty issuer and subject default to clientId.
			if (this.JwtServiceProvider == 1) {
				if (StringUtil2.IsNullOrEmpty(this.JwtIssuer)) {
					this.JwtIssuer = this.clientId;
				}
				if (StringUtil2.IsNullOrEmpty(this.JwtSubject)) {
					this.JwtSubject = this.clientId;
				}
			}
			this.jwtAssertion = "";
			TextBuilder CurrentSegment = new TextBuilder();
			OAuthClient.BeginJson(CurrentSegment);
			OAuthClient.AddJsonString("typ", "JWT", CurrentSegment);
			OAuthClient.AddJsonString("alg", this.jwtSignatureAlgorithm, CurrentSegment);
			if (this.JwtServiceProvider == 1) {
				// The certificate thumbprint is hex, turned into bytes and then into base64url
				// text for x5t.
				CertificateHandle Certificate = new CertificateHandle(this.JwtCertStoreType, this.JwtCertStore, this.JwtCertStorePassword, this.JwtCertSubject);
				OAuthClient.AddJsonString("x5t", StringUtil2.ToBase64Url(StringUtil2.FromHex(Certificate.Thumbprint())), CurrentSegment);
				Certificate = null;
			}
			OAuthClient.EndJson(CurrentSegment);
			this.jwtAssertion = StringUtil2.EncodeString(14, CurrentSegment.GetText());

			// iat is whole Unix seconds and exp adds JwtValidityTime to it, so iat 1000 with
			// validity 3600 gives exp 4600.
			long IssuedAtSeconds = (PollEngine.Now().ToUnixMilliseconds()) / 1000;
			CurrentSegment = new TextBuilder();
			OAuthClient.BeginJson(CurrentSegment);
			OAuthClient.AddJsonString("iss", this.JwtIssuer, CurrentSegment);
			OAuthClient.AddJsonString("scope", this.authorizationScope, CurrentSegment);
			OAuthClient.AddJsonString("aud", this.JwtAudience, CurrentSegment);
			OAuthClient.AddJsonNumber("iat", IssuedAtSeconds, CurrentSegment);
			OAuthClient.AddJsonNumber("exp", IssuedAtSeconds + this.JwtValidityTime, CurrentSegment);
			OAuthClient.AddJsonString("sub", this.JwtSubject, CurrentSegment);
			OAuthClient.EndJson(CurrentSegment);
			this.jwtAssertion += "." + StringUtil2.EncodeString(14, CurrentSegment.GetText());
			// Only RS256, in any letter case, is accepted, and the signature covers the
			// "header.payload" text built so far. Any other algorithm throws 814 while
			// jwtAssertion already holds the header and payload.
			if (!string.IsNullOrEmpty(this.jwtSignatureAlgorithm) && StringUtil2.EqualsIgnoreCase(this.jwtSignatureAlgorithm, "RS256")) {
				this.jwtAssertion += "." + StringUtil2.RawString(StringUtil2.Encode(14, OAuthClient.SignJwt(this.jwtAssertion, this.JwtCertStoreType, this.JwtCertStore, this.JwtCertStorePassword, this.JwtCertSubject)));
			}
			else {
				throw new ApiException(814, "Invalid JWT signature algorithm.");
			}

			await this.fm(false);
		}

		/// <summary>
		/// Runs the browser flow of AuthorizeAsync only when no token is stored. It passes false as
		/// LaunchBrowser's third argument and returns without error when webServer.M() is false. It
		/// requests no token afterward.
		/// </summary>
		private async System.Threading.Tasks.Task BrowserLoginAsync() {
			if (string.IsNullOrEmpty(this.currentAccessToken)) {
				if (!this.CanLaunchBrowser()) throw new ApiException(816, "AllowLaunchBrowser is false, launch browser failed.");
				if (string.IsNullOrEmpty(this.redirectUri)) {
					if (!this.webServer.M())
					{
						await this.fi();
					}
					this.redirectUri = ((this.WebServerSsl()) ? "https" : "http") + "://" + this.WebServerHost + ":" + this.webServer.Af();
				}
				if (this.AuthorizationRequest) {
					this.AuthorizationUrl = await this.fV();
				}
				this.AuthorizationRequest = true;
				string[] BrowserArgs = new string[] { OAuthClient.BrowserCommand() };
				if (this.clientProfile == 3) BrowserArgs[0] = "";
				string[] AuthUrls = new string[] { this.AuthorizationUrl };
				this.RaiseLaunchBrowser(AuthUrls, BrowserArgs);
				this.AuthorizationUrl = AuthUrls[0];
				if (!string.IsNullOrEmpty(BrowserArgs[0])) {
					this.WriteInfo("Launching a browser with the authorization URL: " + this.AuthorizationUrl);
					OAuthClient.LaunchBrowser(BrowserArgs[0], this.AuthorizationUrl, false, this.CreateNoWindow);
				}
				if (this.webServer.M()) {
					this.webServer.J(true);
					if (this.BrowserResponseTimeout > 0) this.browserDeadline = MonotonicClock.NowMilliseconds() + this.BrowserResponseTimeout * this.timeoutUnitMs;
					while (this.webServer.x() && !this.waitOver) {
						await this.HandleNextEventAsync();
						await this.webServer.k();
						if (this.waitOver)
						{
							this.webServer.J(false);
						}
						if (this.BrowserResponseTimeout > 0 && MonotonicClock.NowMilliseconds() > this.browserDeadline) {
							this.webServer.J(false);
							await this.fo();
							throw new ApiException(201, "Timeout.");
						}
					}
					if (!this.ReuseWebServer) {
						await this.fo();
					}
				}
			}
		}

		private async System.Threading.Tasks.Task PasswordGrantAsync() {

			TextBuffer2 FormBody = new TextBuffer2();

			// With Username "u", clientId "c", secret "p" and no scope, the body is
			// grant_type=password&client_id=c&username=u&password=p.
			FormBody.Append("grant_type=password");
			// When Username is set, clientId goes out as client_id. Otherwise clientId itself is sent as the
			// username.
			if (this.Username.Length > 0) {
				FormBody.Append("&client_id=");
				FormBody.AppendUrlEncoded(this.clientId);
				FormBody.Append("&username=");
				FormBody.AppendUrlEncoded(this.Username);
			} else {
				FormBody.Append("&username=");
				FormBody.AppendUrlEncoded(this.clientId);
			}
			FormBody.Append("&password=");
			FormBody.AppendUrlEncoded(this.clientSecret);
			if (this.authorizationScope.Length > 0) {
				FormBody.Append("&scope=");
				FormBody.AppendUrlEncoded(this.authorizationScope);
			}
			// Extra field names are appended raw and their values URL-encoded; FormVarValues is
			// read at the same index as each name, so it needs at least as many entries.
			for (int FieldIndex = 0; FieldIndex < this.FormVarNames.Count(); FieldIndex++) {
				FormBody.Append("&");
				FormBody.Append(this.FormVarNames.Get(FieldIndex));
				FormBody.Append("=");
				FormBody.AppendUrlEncoded(this.FormVarValues.Get(FieldIndex));
			}
			try {
				// The user and the @in value are set only for this post and reset to empty in
				// finally, even when the post throws.
				this.SetUser((this.Username.Length > 0) ? this.Username : this.clientId);
				this.@in(this.clientSecret);
				// The token URL goes first and the body second, matching how PostFormAsync uses
				// them; errors in the reply are reported.
				await this.PostFormAsync(this.serverTokenUrl, FormBody.GetText(),true);
			}
			finally {
				this.SetUser("");
				this.@in("");
			}
		}
	}
}
