using System;

namespace CloudStorage {
	/// <summary>
	/// Wraps the OAuth client. It copies profile settings in, fetches a token, and forwards log,
	/// error and SSL events to the authorizer with an "[OAuth] " prefix.
	/// </summary>
	internal sealed class OAuthClient2 : OAuthCore {
		private IAuthorizer authorizer;
		private ClientProfile profile;
		private string accessToken;
		private bool automaticRefresh = true;
		private bool forceRefresh = false;
		private int certStoreType = 0;
		private byte[] certStore = StringUtil.pkc;
		private string certStorePassword = "";
		private string certSubject = "";

		public OAuthClient2(object owner, object context, object parent) : base(owner, context) {
			this.authorizer = (IAuthorizer) parent;
			accessToken = "";
			profile = new ClientProfile(this);
			automaticRefresh = true;
		}

		public void ConfigureParams(string userAgent, string region, string manufacturer) {
			this.OA();
			profile.SetUserAgent(userAgent);
			profile.SetRegion(region);
			profile.SetManufacturer(manufacturer);
		}

		public bool HasAccessToken() {
			return !ByteArrayHelper.pR(profile.GetPlatform());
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
		/// The profile and token are cleared before base.OA runs, and the PKCE flag and the value 2
		/// are applied after it, so the base reset cannot undo them.
		/// </summary>
		public override void OA() {
			profile.Reset();
			automaticRefresh = true;
			forceRefresh = false;
			accessToken = "";
			base.OA();
			this.mA(true);
			this.mW(2);
		}

		public void FetchAccessToken(bool interactive) {
			this.fj(interactive);
			g(profile.GetDeviceId());
			H(profile.GetManufacturer());
			this.S(profile.GetPlatform());
			this.q(profile.GetLocale());
			this.W(profile.GetWidth());
			p(profile.GetHeight());
			this.C(profile.GetTimezone());
			this.T(profile.GetLanguage());
			this.b(profile.GetUserAgent());
			this.I(profile.GetRegion());
			// The device name is only passed on when I() returns 1.
			if (this.I() == 1) {
				this.v(profile.GetDeviceName());
			}

			try {
				accessToken = this.fd(forceRefresh);
			} catch (ServiceException e) {
				// Error 816 from a non-interactive fetch becomes error 701, which reports that the
				// token is missing or expired. Interactive fetches rethrow the original error.
				if (!interactive && e.g() == 816) {
					throw new ServiceException(701,
						"Access token is not set or expired.");
				} else {
					// Writing "throw e" resets the stack trace to this point.
					throw e;
				}
			}

			// The check is ordinal and case-sensitive, so an existing "Bearer " prefix is never
			// doubled. For example, "abc" becomes "Bearer abc".
			if (!accessToken.StartsWith("Bearer ", StringComparison.Ordinal)) {
				accessToken = "Bearer " + accessToken;
			}
			// Device name, id and timezone produced by the fetch are written back to the profile
			// so the next fetch sends them.
			profile.SetDeviceName(this.M());
			profile.SetDeviceId(this.v());
			profile.SetTimezone(base.b());
		}

		public bool IsUnknownProperty(ConfigLine setting) {
			// True when the setting is one of the listed OAuth names, in spite of the method name;
			// ProcessSetting handles those same names.
			if (!(!setting.l("OAuthAccessTokenExpiration")
				&& !setting.l("OAuthAuthorizationTokenType")
				&& !setting.l("OAuthAutomaticRefresh")
				&& !setting.l("OAuthBrowserResponseTimeout")
				&& !setting.l("OAuthIncludeEmptyRedirectURI")
				&& !setting.l("OAuthJWTPayload")
				&& !setting.l("OAuthJWTXPath")
				&& !setting.l("OAuthJWTXText")
				&& !setting.l("OAuthParamCount")
				&& !setting.l("OAuthParamName")
				&& !setting.l("OAuthParamValue")
				&& !setting.l("OAuthPasswordGrantUsername")
				&& !setting.l("OAuthPKCEChallengeEncoding")
				&& !setting.l("OAuthReUseWebServer")
				&& !setting.l("OAuthUsePKCE")
				&& !setting.l("OAuthWebServerFailedResponse")
				&& !setting.l("OAuthWebServerHost")
				&& !setting.l("OAuthWebServerPort")
				&& !setting.l("OAuthWebServerResponse")
				&& !setting.l("OAuthWebServerCertStore")
				&& !setting.l("OAuthWebServerCertStorePassword")
				&& !setting.l("OAuthWebServerCertStoreType")
				&& !setting.l("OAuthWebServerCertSubject")
				&& !setting.l("OAuthWebServerSSLEnabled")) || setting.l("OAuthWebServerActive")) {
				return true;
			}
			return false;
		}

		public string ProcessSetting(ConfigLine setting) {
			// The expiration can only be read. Writing it is not matched here and falls through to
			// return "".
			if (setting.l("OAuthAccessTokenExpiration") && setting.p()) {
				return e().ToString() ?? "";
			}
			else if (setting.l("OAuthAuthorizationTokenType")) {
				if (setting.p()) return this.Z();
				this.Z(setting.e());
			} else if (setting.l("OAuthAutomaticRefresh")) {
				if (setting.p()) return automaticRefresh ? "True" : "False" ;
				automaticRefresh = setting.g();
			} else if (setting.l("OAuthBrowserResponseTimeout")) {
				if (setting.p()) return ey().ToString() ?? "";
				this.mX(setting.W());
			} else if (setting.l("OAuthIncludeEmptyRedirectURI")) {
				if (setting.p()) return eS() ? "True" : "False";
				this.mH(setting.g());
			} else if (setting.l("OAuthJWTPayload")) {
				if (setting.p()) return ek();
			} else if (setting.l("OAuthJWTXPath")) {
				if (setting.p()) return eb();
				this.mS(setting.e());
			} else if (setting.l("OAuthJWTXText")) { 
				if (setting.p()) return en();
			} else if (setting.l("OAuthParamCount")) {
				if (setting.p()) return n().Count.ToString() ?? "";
				int count = setting.W();
				// The list only grows. A smaller count, or zero, leaves the existing entries in
				// place.
				while (count > 0 && n().Count < count) {
					n().Add(new HeaderField());
				}
			} else if (setting.l("OAuthParamName")) {
				int index = setting.v();
				// A negative index passes this check and reaches the list indexer.
				if (!(index < n().Count)) return "";
				if (setting.p()) return ((HeaderField) n()[index]).GetName();
				((HeaderField) n()[index]).SetName(setting.e());
			} else if (setting.l("OAuthParamValue")) {
				int index = setting.v();
				if (!(index < n().Count)) return "";
				if (setting.p()) return ((HeaderField) n()[index]).GetValue();
				((HeaderField) n()[index]).SetValue(setting.e());
			} else if (setting.l("OAuthPasswordGrantUsername")) {
				if (setting.p()) return et();
				this.mR(setting.e());
			} else if (setting.l("OAuthPKCEChallengeEncoding")) {
				if (setting.p()) return eX().ToString() ?? "";
				this.mW(setting.W());
			} else if (setting.l("OAuthReUseWebServer")) {
				if (setting.p()) return ef() ? "True" : "False";
				this.mE(setting.g());
			} else if (setting.l("OAuthUsePKCE")) {
				if (setting.p()) return eh() ? "True" : "False";
				this.mA(setting.g());
			} else if (setting.l("OAuthWebServerFailedResponse")) {
				if (setting.p()) return eG();
				this.mv(setting.e());
			} else if (setting.l("OAuthWebServerHost")) {
				if (setting.p()) return eO();
				this.mN(setting.e());
			} else if (setting.l("OAuthWebServerPort")) {
				if (setting.p()) return ed().ToString() ?? "";
				this.mO(setting.W());
			} else if (setting.l("OAuthWebServerResponse")) {
				if (setting.p()) return eI();
				this.my(setting.e());
			} else if (setting.l("OAuthWebServerCertStore")) {
				// The certificate is built only when the subject is set, so the store, password
				// and type must be set before the subject.
				if (setting.p()) return ByteArrayHelper.pV(certStore);
				certStore = ByteArrayHelper.pY(setting.e());
			} else if (setting.l("OAuthWebServerCertStorePassword")) {
				if (setting.p()) return certStorePassword;
				certStorePassword = setting.e();
			} else if (setting.l("OAuthWebServerCertStoreType")) {
				if (setting.p()) return certStoreType.ToString() ?? "";
				certStoreType = setting.W();
			} else if (setting.l("OAuthWebServerCertSubject")) {
				if (setting.p()) return certSubject;
				certSubject = setting.e();
				this.mk(new Certificate2(certStoreType, certStore, certStorePassword, certSubject));
			} else if (setting.l("OAuthWebServerSSLEnabled")) {
				if (setting.p()) return eQ() ? "True" : "False";
				this.mf(setting.g());
			} else if (setting.l("OAuthWebServerActive")) {
				if (setting.p()) return er() ? "True" : "False";
				// Setting the value to true calls QX and setting it to false calls Qf; reading it
				// returns er().
				if (setting.g()) {
					QX();
				}
				else {
					Qf();
				}
			} else {
				return base.VX(setting);
			}
			return "";
		}


		public override void FireLog(int level, string message, string logType) {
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
