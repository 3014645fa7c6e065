/*
 * Drives the OAuth client through both steps against HttpRequestSenderTests' server. The
 * authorization URL is built from the client id, scope and return URL, with the redirect URI
 * percent-encoded. The authorization code is then posted to /token, whose canned JSON supplies the
 * access token.
 */
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The OAuth client: the authorization URL from its settings, then the code exchanged for a token at a
  // loopback token endpoint (HttpRequestSenderTests' server).
  public class OAuthClientTests {
    [Fact]
    public async Task BuildsTheAuthorizationUrlAndExchangesTheCode() {
      using (var server = new HttpRequestSenderTests.Server()) {
        var oauth = new OAuthClient(null, null);
        oauth.SetClientId("client1");
        oauth.SetClientSecret("secret1");
        oauth.SetServerAuthUrl(server.Url("/auth"));
        oauth.SetServerTokenUrl(server.Url("/token"));
        oauth.SetAuthorizationScope("files");
        oauth.SetReturnUrl("http://127.0.0.1/back");
        string url = await oauth.GetAuthorizationUrlAsync();
        Assert.StartsWith(server.Url("/auth") + "?", url);
        Assert.Contains("client_id=client1", url);
        Assert.Contains("response_type=code", url);
        Assert.Contains("scope=files", url);
        Assert.Contains("redirect_uri=http%3A%2F%2F127.0.0.1%2Fback", url);

        oauth.SetClientProfile(1);
        oauth.SetAuthorizationCode("code42");
        Assert.Equal("Bearer tok123", await oauth.GetAuthorizationAsync());
        // Only the token exchange reaches the server, so the first recorded request must be that
        // POST.
        string request = server.Requests.Take();
        Assert.StartsWith("POST /token ", request);
        Assert.Contains("grant_type=authorization_code", request);
        Assert.Contains("code=code42", request);
        Assert.Equal("tok123", oauth.GetAccessToken());
      }
    }
  }
}
