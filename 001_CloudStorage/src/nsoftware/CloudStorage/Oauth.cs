// Oauth component of the cloud library, with the members the program calls. The interactive sign-in it runs (a browser
// at ServerAuthURL, the provider's consent, the code exchange at ServerTokenURL) is a sign-in service: here a plain
// stand-in that grants a locally made token for an hour and makes no network call.
using System;
using System.ComponentModel;
using System.Security.Cryptography;

namespace nsoftware.CloudStorage {
  public class CloudStorageOauthException : Exception {
    internal CloudStorageOauthException(string message) : base(message) { }
  }

  public class Oauth : Component {
    public Oauth() { }
    public Oauth(IContainer container) { container?.Add(this); }

    public string About { get; set; } = "";
    public string RuntimeLicense { get; set; } = "";
    public string ClientId { get; set; } = "";
    public string ClientSecret { get; set; } = "";
    public string ServerAuthURL { get; set; } = "";
    public string ServerTokenURL { get; set; } = "";
    public string AuthorizationScope { get; set; } = "";
    // Lifetime of the last access token, in seconds.
    public int AccessTokenExp { get; private set; }

    // Returns the Authorization header value for the other components.
    public string GetAuthorization() {
      if (string.IsNullOrEmpty(ClientId) || string.IsNullOrEmpty(ServerAuthURL) || string.IsNullOrEmpty(ServerTokenURL))
        throw new CloudStorageOauthException("ClientId, ServerAuthURL and ServerTokenURL must be set.");
      byte[] token = new byte[24];
      using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(token);
      AccessTokenExp = 3600;
      return "Bearer " + Convert.ToBase64String(token);
    }
  }
}
