/*
 * Exposes a component's OAuthConfig as public properties that read and write that same object, so
 * changes land in the config directly.
 */
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>The OAuth settings of a component (its client's OAuthConfig): client, endpoints, grant and tokens.</summary>
	public class OAuthSettings {
		private readonly OAuthConfig item;
		internal OAuthSettings(OAuthConfig item) { this.item = item; }
		/// <summary>
		/// String setters store "" in place of null. For example, ClientId = null stores "". The
		/// numeric and boolean settings are passed on as given.
		/// </summary>
		public string ClientId { get { return item.ClientId; } set { item.ClientId = value ?? ""; } }
		public string ClientSecret { get { return item.ClientSecret; } set { item.ClientSecret = value ?? ""; } }
		public string ServerAuthURL { get { return item.ServerAuthUrl; } set { item.ServerAuthUrl = value ?? ""; } }
		public string ServerTokenURL { get { return item.ServerTokenUrl; } set { item.ServerTokenUrl = value ?? ""; } }
		public string AuthorizationScope { get { return item.AuthorizationScope; } set { item.AuthorizationScope = value ?? ""; } }
		public string ReturnURL { get { return item.ReturnUrl; } set { item.ReturnUrl = value ?? ""; } }
		public int GrantType { get { return item.GrantType; } set { item.GrantType = value; } }
		public int ClientProfile { get { return item.ClientProfile; } set { item.ClientProfile = value; } }
		public string AccessToken { get { return item.AccessToken; } set { item.AccessToken = value ?? ""; } }
		public string RefreshToken { get { return item.RefreshToken; } set { item.RefreshToken = value ?? ""; } }
		public long ExpiresIn { get { return item.ExpiresIn; } set { item.ExpiresIn = value; } }
		public bool AutomaticRefresh { get { return item.AutomaticRefresh; } set { item.AutomaticRefresh = value; } }
	}
}
