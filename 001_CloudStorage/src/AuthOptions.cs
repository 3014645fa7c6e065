/*
 * Holds the settings for one authentication setup as text buffers plus one integer mechanism code,
 * each read through a Value method and written through a Set method. ClearAll empties the buffers
 * in place, so references to them stay valid, while Clone gives a copy that shares no buffer with
 * its source.
 */
using System;

namespace CloudStorage {
	internal sealed class AuthOptions : ICloneable{
		private TextBuffer clientId = new TextBuffer();
		private TextBuffer clientSecret = new TextBuffer();
		private TextBuffer redirectUri = new TextBuffer();
		private TextBuffer scope = new TextBuffer();
		/// <summary>
		/// Only 0 through 5 are accepted by SetAuthMechanism; 0 is both the starting value and what
		/// ClearAll restores.
		/// </summary>
		private int authMechanism = 0;
		private TextBuffer audience = new TextBuffer();
		private TextBuffer username = new TextBuffer();
		private TextBuffer password = new TextBuffer();
		private TextBuffer realm = new TextBuffer();
		private TextBuffer issuer = new TextBuffer();

		/// <summary>
		/// Clears every field in place and keeps the existing buffer objects.
		/// </summary>
		public void ClearAll()
		{
			clientId.Clear();
			this.clientSecret.Clear();
			redirectUri.Clear();
			this.scope.Clear();
			authMechanism = 0;
			audience.Clear();
			username.Clear();
			password.Clear();
			realm.Clear();
			this.issuer.Clear();
		}

		public string ClientIdValue()
		{
			return clientId.GetText();
		}

		public void SetClientId(string value)
		{
			clientId.Set(value);
		}

		public string ClientSecretValue()
		{
			return this.clientSecret.GetText();
		}

		public void SetClientSecret(string value)
		{
			this.clientSecret.Set(value);
		}
		public string RedirectUriValue()
		{
			return redirectUri.GetText();
		}

		public void SetRedirectUri(string value)
		{
			redirectUri.Set(value);
		}

		public string ScopeValue()
		{
			return this.scope.GetText();
		}

		public void SetScope(string value)
		{
			this.scope.Set(value);
		}

		public int AuthMechanismValue()
		{
			return authMechanism;
		}

		public void SetAuthMechanism(int value)
		{
			// Bounds are inclusive: 0 and 5 pass, while -1 or 6 raise ServiceException with code
			// 202 and leave the stored value as it was.
			if (value < 0 || value > 5 ) throw new ServiceException(202, "Invalid AuthMechanism, must be 0, 1, 2, 3, 4, or 5.");
			authMechanism = value;
		}


		public string AudienceValue()
		{
			return audience.GetText();
		}

		public void SetAudience(string value)
		{
			audience.Set(value);
		}

		public string UsernameValue()
		{
			return username.GetText();
		}

		public void SetUsername(string value)
		{
			username.Set(value);
		}
		public string PasswordValue()
		{
			return password.GetText();
		}

		public void SetPassword(string value)
		{
			password.Set(value);
		}

		public string RealmValue()
		{
			return realm.GetText();
		}

		public void SetRealm(string value)
		{
			realm.Set(value);
		}

		public string IssuerValue()
		{
			return this.issuer.GetText();
		}

		public void SetIssuer(string value)
		{
			this.issuer.Set(value);
		}

		/// <summary>
		/// Each TextBuffer is copied into a new object, so a clone and the original can be
		/// changed independently.
		/// </summary>
		public object Clone() {
			// MemberwiseClone copies the int directly, and each shared buffer reference is
			// replaced below, so every TextBuffer field must appear in this list or the two
			// objects will share that buffer.
			AuthOptions copy = (AuthOptions)MemberwiseClone();
			copy.clientId = CopyBuffer(clientId);
			copy.clientSecret = CopyBuffer(clientSecret);
			copy.redirectUri = CopyBuffer(redirectUri);
			copy.scope = CopyBuffer(scope);
			copy.audience = CopyBuffer(audience);
			copy.username = CopyBuffer(username);
			copy.password = CopyBuffer(password);
			copy.realm = CopyBuffer(realm);
			copy.issuer = CopyBuffer(issuer);
			return copy;
		}

		/// <summary>
		/// Builds a fresh buffer from the source's text rather than reusing the source object.
		/// </summary>
		private static TextBuffer CopyBuffer(TextBuffer source)
		{
			TextBuffer copy = new TextBuffer();
			copy.Set(source.GetText());
			return copy;
		}

	}
}
