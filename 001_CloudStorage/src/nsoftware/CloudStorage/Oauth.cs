// Oauth component of the cloud library, with the members the program calls. Its settings live in the sync
// family's OAuth core (OAuthCore), which builds and checks the authorization URL. The interactive sign-in it would
// then run (a browser at that URL, the provider's consent, the code exchange at ServerTokenURL) is a sign-in
// service: here a plain stand-in that grants a locally made token for an hour and makes no network call.
using System;
using System.ComponentModel;
using System.Security.Cryptography;
using CloudStorage;

namespace nsoftware.CloudStorage {
  public class CloudStorageOauthException : Exception {
    internal CloudStorageOauthException(string message) : base(message) { }
  }

  public class Oauth : Component {
    readonly OAuthCore core = new OAuthCore(null, null);

    public Oauth() { }
    public Oauth(IContainer container) { container?.Add(this); }

    public string About { get; set; } = "";
    public string RuntimeLicense { get; set; } = "";
    public string ClientId { get { return core.ClientId; } set { core.ClientId = value ?? ""; } }
    public string ClientSecret { get { return core.ClientSecret; } set { core.ClientSecret = value ?? ""; } }
    public string ServerAuthURL { get { return core.ServerAuthURL; } set { core.ServerAuthURL = value ?? ""; } }
    public string ServerTokenURL { get { return core.ServerTokenURL; } set { core.ServerTokenURL = value ?? ""; } }
    public string AuthorizationScope { get { return core.AuthorizationScope; } set { core.AuthorizationScope = value ?? ""; } }
    // Lifetime of the last access token, in seconds.
    public int AccessTokenExp { get; private set; }

    // Returns the Authorization header value for the other components.
    public string GetAuthorization() {
      try { core.GetAuthorizationURL(); } catch (ServiceException ex) { throw new CloudStorageOauthException(ex.Message); }
      byte[] token = new byte[24];
      using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(token);
      AccessTokenExp = 3600;
      return "Bearer " + Convert.ToBase64String(token);
    }
  }
}
