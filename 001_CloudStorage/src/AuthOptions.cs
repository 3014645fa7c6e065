using System;

namespace CloudStorage {
	/// <summary>
	/// Holds the sign-in options as text buffers plus one integer mechanism code, which ClearAll
	/// sets back to 0.
	/// </summary>
	internal sealed class AuthOptions : ICloneable{
		private TextBuffer clientId = new TextBuffer();
		private TextBuffer clientSecret = new TextBuffer();
		private TextBuffer redirectUri = new TextBuffer();
		private TextBuffer scope = new TextBuffer();
		private int authMechanism = 0;
		private TextBuffer audience = new TextBuffer();
		private TextBuffer username = new TextBuffer();
		private TextBuffer password = new TextBuffer();
		private TextBuffer realm = new TextBuffer();
		private TextBuffer issuer = new TextBuffer();

		/// <summary>
		/// Clears every field in place and keeps the existing buffer objects, so clones made
		/// earlier still share them.
		/// </summary>
		public void ClearAll()
		{
			clientId.n();
			this.clientSecret.n();
			redirectUri.n();
			this.scope.n();
			authMechanism = 0;
			audience.n();
			username.n();
			password.n();
			realm.n();
			this.issuer.n();
		}

		public string ClientIdValue()
		{
			return clientId.M();
		}

		public void SetClientId(string value)
		{
			clientId.I(value);
		}

		public string ClientSecretValue()
		{
			return this.clientSecret.M();
		}

		public void SetClientSecret(string value)
		{
			this.clientSecret.I(value);
		}
		public string RedirectUriValue()
		{
			return redirectUri.M();
		}

		public void SetRedirectUri(string value)
		{
			redirectUri.I(value);
		}

		public string ScopeValue()
		{
			return this.scope.M();
		}

		public void SetScope(string value)
		{
			this.scope.I(value);
		}

		public int AuthMechanismValue()
		{
			return authMechanism;
		}

		public void SetAuthMechanism(int value)
		{
			// Only 0 through 5 are accepted; anything else raises error 202 and leaves the
			// previous mechanism in place.
			if (value < 0 || value > 5 ) throw new ServiceException(202, "Invalid AuthMechanism, must be 0, 1, 2, 3, 4, or 5.");
			authMechanism = value;
		}


		public string AudienceValue()
		{
			return audience.M();
		}

		public void SetAudience(string value)
		{
			audience.I(value);
		}

		public string UsernameValue()
		{
			return username.M();
		}

		public void SetUsername(string value)
		{
			username.I(value);
		}
		public string PasswordValue()
		{
			return password.M();
		}

		public void SetPassword(string value)
		{
			password.I(value);
		}

		public string RealmValue()
		{
			return realm.M();
		}

		public void SetRealm(string value)
		{
			realm.I(value);
		}

		public string IssuerValue()
		{
			return this.issuer.M();
		}

		public void SetIssuer(string value)
		{
			this.issuer.I(value);
		}

		/// <summary>
		/// MemberwiseClone copies references only, so a clone shares the same TextBuffer objects as
		/// the original and a setter called on either one affects both.
		/// </summary>
		public object Clone() {
			return MemberwiseClone();
		}

	}
}
