/*
 * Adapts the OAuth engine in OAuthCore to a per-client profile. FetchAccessToken copies profile
 * fields into the engine and runs the authorization, then writes the authorization code, refresh
 * token and expiry back into the profile for the next call. ProcessSetting and IsUnknownProperty
 * expose engine options as named get/set settings and pass other names to the base class. Log,
 * error and SSL-status events go to the parent authorizer. ConfigureParams relies on ResetTokens
 * running before the new values are stored.
 */
using System;

namespace CloudStorage {
	internal sealed class OAuthClient2 : OAuthCore {
		/// <summary>
		/// Receives every forwarded event; it comes from the parent argument, which must implement
		/// IAuthorizer or the constructor's cast throws.
		/// </summary>
		private IAuthorizer authorizer;
		private ClientProfile profile;
		/// <summary>
		/// Empty after construction and after ResetTokens; after a successful fetch it always
		/// carries the "Bearer " prefix.
		/// </summary>
		private string accessToken;
		private bool automaticRefresh = true;
		/// <summary>
		/// Passed to Authorize on each fetch; ResetTokens sets it back to false.
		/// </summary>
		private bool forceRefresh = false;
		/// <summary>
		/// These four certificate fields are only combined when OAuthWebServerCertSubject is set in
		/// ProcessSetting.
		/// </summary>
		private int certStoreType = 0;
		private byte[] certStore = StringUtil.EmptyBytes;
		private string certStorePassword = "";
		private string certSubject = "";

		public OAuthClient2(object owner, object context, object parent) : base(owner, context) {
			this.authorizer = (IAuthorizer) parent;
			accessToken = "";
			profile = new ClientProfile(this);
			automaticRefresh = true;
		}

		public void ConfigureParams(string userAgent, string region, string manufacturer) {
			// Reset goes first because it clears the profile; doing it after these setters would
			// erase the values just stored.
			this.ResetTokens();
			profile.SetUserAgent(userAgent);
			profile.SetRegion(region);
			profile.SetManufacturer(manufacturer);
		}

		public bool HasAccessToken() {
			return !ByteArrayHelper.IsNullOrEmpty(profile.GetPlatform());
		}

		public bool IsAutomaticRefresh() {
			return automaticRefresh;
		}

		public string GetAccessToken() {
			return accessToken;
		}

		public ClientProfile GetParameters() {
			return profile;
		}

		/// <summary>
		/// The profile and token are cleared before base.ResetTokens runs, and the PKCE flag and the value 2
		/// are applied after it, so the base reset cannot undo them.
		/// </summary>
		public override void ResetTokens() {
			profile.Reset();
			automaticRefresh = true;
			forceRefresh = false;
			accessToken = "";
			base.ResetTokens();
			this.SetUsePkce(true);
			this.SetChallengeEncoding(2);
		}

		public void FetchAccessToken(bool interactive) {
			this.SetInteractive(interactive);
			// Each profile field is pushed into the engine before Authorize, so values saved in
			// the profile by an earlier fetch are used.
			SetRefreshToken(profile.GetDeviceId());
			SetScope(profile.GetManufacturer());
			this.SetClientId(profile.GetPlatform());
			this.SetRedirectURI(profile.GetLocale());
			this.SetClientProfile(profile.GetWidth());
			SetGrantType(profile.GetHeight());
			this.SetExpiresAt(profile.GetTimezone());
			this.SetClientSecret(profile.GetLanguage());
			this.SetAuthURL(profile.GetUserAgent());
			this.SetTokenURL(profile.GetRegion());
			// An authorization code is passed on only when the grant type just loaded from the
			// profile's height value is 1.
			if (this.GetGrantType() == 1) {
				this.SetAuthorizationCode(profile.GetDeviceName());
			}

			try {
				accessToken = this.Authorize(forceRefresh);
			} catch (ServiceException e) {
				// In non-interactive mode, engine error 816 becomes error 701, reporting a missing
				// or expired token; every other error, and any error in interactive mode, is
				// rethrown.
				if (!interactive && e.g() == 816) {
					throw new ServiceException(701,
						"Access token is not set or expired.");
				} else {
					throw e;
				}
			}

			// Ordinal, case-sensitive check: "abc" becomes "Bearer abc", while "Bearer abc" is
			// kept as is.
			if (!accessToken.StartsWith("Bearer ", StringComparison.Ordinal)) {
				accessToken = "Bearer " + accessToken;
			}
			// The engine's updated code, refresh token and expiry go back into the same profile
			// fields they were read from, so a later fetch starts from them.
			profile.SetDeviceName(this.GetAuthorizationCode());
			profile.SetDeviceId(this.GetRefreshToken());
			profile.SetTimezone(base.GetExpiresAt());
		}

		public bool IsUnknownProperty(ConfigLine setting) {
			// True when the name matches none of the OAuth settings listed here;
			// OAuthWebServerActive is tested separately and also yields true.
			if (!(!setting.Is("OAuthAccessTokenExpiration")
				&& !setting.Is("OAuthAuthorizationTokenType")
				&& !setting.Is("OAuthAutomaticRefresh")
				&& !setting.Is("OAuthBrowserResponseTimeout")
				&& !setting.Is("OAuthIncludeEmptyRedirectURI")
				&& !setting.Is("OAuthJWTPayload")
				&& !setting.Is("OAuthJWTXPath")
				&& !setting.Is("OAuthJWTXText")
				&& !setting.Is("OAuthParamCount")
				&& !setting.Is("OAuthParamName")
				&& !setting.Is("OAuthParamValue")
				&& !setting.Is("OAuthPasswordGrantUsername")
				&& !setting.Is("OAuthPKCEChallengeEncoding")
				&& !setting.Is("OAuthReUseWebServer")
				&& !setting.Is("OAuthUsePKCE")
				&& !setting.Is("OAuthWebServerFailedResponse")
				&& !setting.Is("OAuthWebServerHost")
				&& !setting.Is("OAuthWebServerPort")
				&& !setting.Is("OAuthWebServerResponse")
				&& !setting.Is("OAuthWebServerCertStore")
				&& !setting.Is("OAuthWebServerCertStorePassword")
				&& !setting.Is("OAuthWebServerCertStoreType")
				&& !setting.Is("OAuthWebServerCertSubject")
				&& !setting.Is("OAuthWebServerSSLEnabled")) || setting.Is("OAuthWebServerActive")) {
				return true;
			}
			return false;
		}

		public string ProcessSetting(ConfigLine setting) {
			// Get-only: a set with this name matches no branch below and falls through to base.VX.
			if (setting.Is("OAuthAccessTokenExpiration") && setting.IsGet()) {
				return GetExpiresIn().ToString() ?? "";
			}
			else if (setting.Is("OAuthAuthorizationTokenType")) {
				if (setting.IsGet()) return this.GetTokenTypeSetting();
				// A branch that handles a set falls out of the chain and returns the empty string
				// at the end.
				this.SetTokenTypeSetting(setting.GetValue());
			} else if (setting.Is("OAuthAutomaticRefresh")) {
				if (setting.IsGet()) return automaticRefresh ? "True" : "False" ;
				automaticRefresh = setting.BoolValue();
			} else if (setting.Is("OAuthBrowserResponseTimeout")) {
				if (setting.IsGet()) return GetBrowserTimeout().ToString() ?? "";
				this.SetBrowserTimeout(setting.IntValue());
			} else if (setting.Is("OAuthIncludeEmptyRedirectURI")) {
				if (setting.IsGet()) return GetIncludeEmptyRedirect() ? "True" : "False";
				this.SetIncludeEmptyRedirect(setting.BoolValue());
			} else if (setting.Is("OAuthJWTPayload")) {
				// No setter exists for this name or for OAuthJWTXText: a set is ignored and
				// returns an empty string.
				if (setting.IsGet()) return GetJwtPayload();
			} else if (setting.Is("OAuthJWTXPath")) {
				if (setting.IsGet()) return GetJwtXPath();
				this.SetJwtXPath(setting.GetValue());
			} else if (setting.Is("OAuthJWTXText")) { 
				if (setting.IsGet()) return GetJwtValue();
			} else if (setting.Is("OAuthParamCount")) {
				if (setting.IsGet()) return GetExtraParams().Count.ToString() ?? "";
				int count = setting.IntValue();
				// Only grows the list: with 1 entry and a value of 3, two empty HeaderField
				// entries are added; 0, a negative value or one below the current count changes
				// nothing.
				while (count > 0 && GetExtraParams().Count < count) {
					GetExtraParams().Add(new HeaderField());
				}
			} else if (setting.Is("OAuthParamName")) {
				int index = setting.getIndex();
				// An index at or past the current count returns an empty string for both get and
				// set, so OAuthParamCount must be raised first.
				if (!(index < GetExtraParams().Count)) return "";
				if (setting.IsGet()) return ((HeaderField) GetExtraParams()[index]).GetName();
				((HeaderField) GetExtraParams()[index]).SetName(setting.GetValue());
			} else if (setting.Is("OAuthParamValue")) {
				int index = setting.getIndex();
				if (!(index < GetExtraParams().Count)) return "";
				if (setting.IsGet()) return ((HeaderField) GetExtraParams()[index]).GetValue();
				((HeaderField) GetExtraParams()[index]).SetValue(setting.GetValue());
			} else if (setting.Is("OAuthPasswordGrantUsername")) {
				if (setting.IsGet()) return GetUsername();
				this.SetUsername(setting.GetValue());
			} else if (setting.Is("OAuthPKCEChallengeEncoding")) {
				if (setting.IsGet()) return GetChallengeEncoding().ToString() ?? "";
				this.SetChallengeEncoding(setting.IntValue());
			} else if (setting.Is("OAuthReUseWebServer")) {
				if (setting.IsGet()) return GetReuseWebServer() ? "True" : "False";
				this.SetReuseWebServer(setting.BoolValue());
			} else if (setting.Is("OAuthUsePKCE")) {
				if (setting.IsGet()) return GetUsePkce() ? "True" : "False";
				this.SetUsePkce(setting.BoolValue());
			} else if (setting.Is("OAuthWebServerFailedResponse")) {
				if (setting.IsGet()) return GetWebServerFailedResponse();
				this.SetWebServerFailedResponse(setting.GetValue());
			} else if (setting.Is("OAuthWebServerHost")) {
				if (setting.IsGet()) return GetWebServerHost();
				this.SetWebServerHost(setting.GetValue());
			} else if (setting.Is("OAuthWebServerPort")) {
				if (setting.IsGet()) return GetWebServerPort().ToString() ?? "";
				this.SetWebServerPort(setting.IntValue());
			} else if (setting.Is("OAuthWebServerResponse")) {
				if (setting.IsGet()) return GetWebServerResponse();
				this.SetWebServerResponse(setting.GetValue());
			} else if (setting.Is("OAuthWebServerCertStore")) {
				if (setting.IsGet()) return ByteArrayHelper.GetUtf8String(certStore);
				// Stored as the bytes produced by EncodeText; a get decodes them as UTF-8.
				certStore = ByteArrayHelper.EncodeText(setting.GetValue());
			} else if (setting.Is("OAuthWebServerCertStorePassword")) {
				if (setting.IsGet()) return certStorePassword;
				certStorePassword = setting.GetValue();
			} else if (setting.Is("OAuthWebServerCertStoreType")) {
				if (setting.IsGet()) return certStoreType.ToString() ?? "";
				certStoreType = setting.IntValue();
			} else if (setting.Is("OAuthWebServerCertSubject")) {
				if (setting.IsGet()) return certSubject;
				certSubject = setting.GetValue();
				// The certificate is built from the store type, store and password held at this
				// moment, so those must be set before the subject; changing them later does not
				// rebuild it.
				this.SetWebServerCertificate(new Certificate2(certStoreType, certStore, certStorePassword, certSubject));
			} else if (setting.Is("OAuthWebServerSSLEnabled")) {
				if (setting.IsGet()) return GetWebServerSsl() ? "True" : "False";
				this.SetWebServerSsl(setting.BoolValue());
			} else if (setting.Is("OAuthWebServerActive")) {
				if (setting.IsGet()) return IsWebServerRunning() ? "True" : "False";
				if (setting.BoolValue()) {
					StartWebServer();
				}
				else {
					StopWebServer();
				}
			} else {
				return base.VX(setting);
			}
			return "";
		}


		public override void FireLog(int level, string message, string logType) {
			// Each event is passed on with the "[OAuth] " prefix added to its text.
			this.authorizer.FireLog(level, "[OAuth] " + message, logType);
		}

		public override void FireError(int code, string description)
		{
			this.authorizer.FireError(code, "[OAuth] " + description);
		}

		public override void FireSSLStatus(string message)
		{
			this.authorizer.FireSSLStatus("[OAuth] " + message);
		}
	}
}
