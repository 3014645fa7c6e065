/*
 * Obtains and caches OAuth access tokens for the client, and builds the authorization URLs and
 * bearer headers that go with them. AcquireTokenAsync reuses a token until 90% of its lifetime has
 * passed, otherwise refreshes or requests one through GetAuthorizationHeaderAsync. The new token
 * is then written both to the keyed cache in cachedTokenKeys/cachedTokenValues and to the shared
 * token store. GetAuthorizationHeaderAsync picks a grant flow from clientProfile and grantMode,
 * and BuildAuthorizationUrlAsync assembles query strings from the flagged entries in
 * responseFields.
 */
using System;
using System.Threading.Tasks;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using CloudStorage;

namespace CloudStorage {
internal partial class OAuthClient: HttpRequestSender {
  private async Task LookupTenantAsync() {
    string url;
    url = await fV();
    #pragma warning disable CS0618
    AuthorizationUrl = url;
    #pragma warning restore CS0618
    // AuthorizationRequest is saved, forced off for the call below, and restored in the finally
    // block, so an exception cannot leave it changed.
    bool savedRequest = AuthorizationRequest;

    try {
      AuthorizationRequest = false;
      await b(false, true);
    }
    finally {
      AuthorizationRequest = savedRequest;
    }
#pragma warning disable CS0618 // Type or member is obsolete
    // The tenant lookup counts as failed, with error 812, when the call completes but leaves the
    // tenant empty.
    if (Microsoft365AdminConsentTenant.Length == 0) throw new ApiException(812, "Failed to get tenant");
#pragma warning restore CS0618 // Type or member is obsolete
  }
  private async Task SetParameterAsync(string name, string value) {
    int index;

    // The name is lowercased with the invariant culture so that lookups and stored header names
    // match regardless of case or locale.
    name = name.ToLower(System.Globalization.CultureInfo.InvariantCulture);
    index = IndexOfField(name, true);
    if (index >= 0) ((HttpHeader)responseFields[index]).SetValue(value);
    else responseFields.Add(new HttpHeader(name.ToLower(System.Globalization.CultureInfo.InvariantCulture), value));
  }
  private async Task CheckDeviceCodeAsync() {
    string url;

    // An existing access token makes the device-code check a no-op.
    if (!string.IsNullOrEmpty(currentAccessToken)) return;
    // With no code yet, AuthorizationUrl is still filled in before throwing 809, so the caller can
    // read it after catching the error.
    if (string.IsNullOrEmpty(authorizationCode)) {
      url = await fV();
      #pragma warning disable CS0618
      AuthorizationUrl = url;
      #pragma warning restore CS0618
      throw new ApiException(809, "DeviceUserCode must be set before calling this method.");
    }
    await pz();
  }
  private async Task<string> AcquireTokenAsync(bool interactive) {
    // Single-element arrays act as out parameters, letting the calls below fill in the token,
    // refresh token, issue time and lifetime.
    string[] tokens = new string[] { "" };
    string[] refreshTokens = new string[] { "" };
    long[] timestamps = new long[1];
    long[] lifetimes = new long[1];

    await e(tokens, refreshTokens, timestamps, lifetimes);
    ReadSharedToken(KeyGrantType(), KeyClientId(), KeyClientSecret(), KeyServerAuthUrl(), KeyServerTokenUrl(), KeyScope(), tokens, refreshTokens, timestamps, lifetimes);
    // A cached token is reused only before 90% of its lifetime. For example, with lifetime 3600 s
    // it is valid until timestamp + 3,240,000 ms.
    if ((0 < tokens[0].Length) && (MonotonicClock.NowMilliseconds() < timestamps[0] + lifetimes[0] * 1000 * 0.9)) return tokens[0];

    if (interactive) {
      if (HasNoClientOrServer()) {
        StoreServerAuthUrl("https://oauth.nsoftware.example/oauth");
        await fi();
        string redirect = StringUtil2.ToBase64(StringUtil2.GetBytes("http://localhost:" + WebServerPort().ToString()));
        fQ(redirect);
      }
      else if (!ReadServerAuthUrl().Equals("")) {
        await fi();
        string redirect = StringUtil2.ToBase64(StringUtil2.GetBytes("http://localhost:" + WebServerPort().ToString()));
        fQ(redirect);
      }
    }

    // A refresh token is used only when one exists and the access token is missing or past the 90%
    // mark; otherwise a new token is requested.
    if ((0 < refreshTokens[0].Length) && ((tokens[0].Length == 0) || (MonotonicClock.NowMilliseconds() >= timestamps[0] + lifetimes[0] * 1000 * 0.9))) {
      #pragma warning disable CS0618 // Type or member is obsolete
      WriteInfo("Refreshing OAuth token.");
      #pragma warning restore CS0618 // Type or member is obsolete
      StoreRefreshToken(refreshTokens[0]);
    }
    else {
      #pragma warning disable CS0618 // Type or member is obsolete
      WriteInfo("Getting OAuth token.");
      #pragma warning restore CS0618 // Type or member is obsolete
    }

    string header = await fl();
    string token = header;
    // The "Bearer " prefix (7 characters) is removed so that only the raw token is cached and
    // returned.
    if (token.StartsWith("Bearer ", StringComparison.Ordinal)) token = StringUtil2.SubstringFrom(token, "Bearer ".Length);
    // Issue time comes from the monotonic clock, matching the clock used for the expiry checks
    // above.
    timestamps[0] = MonotonicClock.NowMilliseconds();
    lifetimes[0] = GetExpiresIn();
    #pragma warning disable CS0618 // Type or member is obsolete
    WriteInfo(TextBuffer2.Printf("OAuth token obtained. (timestamp=%lld, expire=%lld)", timestamps[0], lifetimes[0]));
    #pragma warning restore CS0618 // Type or member is obsolete
    // The token is stored in two places, the per-client cache record and the shared store keyed by
    // grant settings, so later lookups through either path find it.
    await SaveTokenRecordAsync(ClientKey(), token, ReadRefreshToken(), timestamps[0], lifetimes[0], true);
    StoreSharedToken(KeyGrantType(), KeyClientId(), KeyClientSecret(), KeyServerAuthUrl(), KeyServerTokenUrl(), KeyScope(), token, ReadRefreshToken(), timestamps[0], lifetimes[0]);

    if (interactive && webServer.M()) await fo();
    return token;
  }
  private async Task SaveTokenRecordAsync(string key, string accessToken, string refreshToken, long issuedAt, long expiresIn, bool save) {
    // Each key in cachedTokenKeys owns four consecutive cachedTokenValues entries (access token, refresh token, issue time,
    // lifetime), so key index i maps to cachedTokenValues slots i*4 through i*4+3.
    int index = cachedTokenKeys.IndexOf(key);
    if (index >= 0) {
      cachedTokenKeys.RemoveAt(index);
      // Slots are removed from highest to lowest so that earlier removals do not shift the indices
      // of the later ones.
      cachedTokenValues.RemoveAt(index * 4 + 3);
      cachedTokenValues.RemoveAt(index * 4 + 2);
      cachedTokenValues.RemoveAt(index * 4 + 1);
      cachedTokenValues.RemoveAt(index * 4);
    }
    // A replaced key is re-added at the end, so its four values always sit at the tail of
    // cachedTokenValues.
    cachedTokenKeys.Add(key);
    cachedTokenValues.Add(accessToken);
    cachedTokenValues.Add(refreshToken);
    cachedTokenValues.Add(issuedAt.ToString() ?? "");
    cachedTokenValues.Add(expiresIn.ToString() ?? "");
    if (save) await aa(key);
  }
  private async Task<string> BuildAuthorizationUrlAsync() {
    string url;
    TextBuffer2 buffer = new TextBuffer2();
    int index;
    HttpHeader header;

    if (string.IsNullOrEmpty(clientId)) throw new ApiException(803, "The ClientId property must be set before calling this method.");
    // grantMode 4 skips the ServerAuthURL requirement and uses the fixed admin-consent endpoint
    // instead.
    if (grantMode != 4) {  // Not Admin Consent
      if (string.IsNullOrEmpty(serverAuthUrl)) throw new ApiException(802, "The ServerAuthURL property must be set before calling this method.");
      if (clientProfile == 2) {

        await pR();
        // The device profile returns the server's verification_url and falls back to
        // verification_uri when the former is empty.
        if (StringUtil2.IsNullOrEmpty(FindResponseField("verification_url"))) return FindResponseField("verification_uri");
        return FindResponseField("verification_url");

      }
      buffer.Set(serverAuthUrl);
      // The separator is '?' unless serverAuthUrl already holds a query, in which case parameters
      // are added after '&'.
      buffer.Append(serverAuthUrl.IndexOf("?", StringComparison.Ordinal) < 0 ? '?' : '&');
      SetParameter("client_id", clientId);
      // Without an explicit responseType, grant type 1 asks for "token" and every other grant asks
      // for "code".
      if (StringUtil2.IsNullOrEmpty(responseType)) SetParameter("response_type", IsGrantType(1) ? "token" : "code");
      else SetParameter("response_type", responseType);
      SetParameter("redirect_uri", redirectUri);
      SetParameter("scope", authorizationScope);
      SetParameter("state", authState);
      if ((grantMode == 0) && (CodeChallengeMethod != 0)) {
        SetParameter("code_challenge", CodeChallenge());
        if (CodeChallengeMethod == 2) SetParameter("code_challenge_method", "S256");
      }
    }
    else {
      buffer.Set("https://login.microsoftonline.com/common/adminconsent?");
      SetParameter("client_id", clientId);
      SetParameter("redirect_uri", redirectUri);
      SetParameter("state", authState);
    }
    for (index = 0; index < responseFields.Count; index++) {
      header = (HttpHeader)responseFields[index];
      // Only fields whose flag is set are emitted as name=value pairs, each followed by '&'.
      if (header.GetFlag()) {
        buffer.AppendUrlEncoded(header.x());
        buffer.Append('=');
        buffer.AppendUrlEncoded(header.I());
        buffer.Append('&');
      }
    }
    // This drops the final character: the trailing '&', or the lone '?'/'&' separator when no
    // field was emitted. Example: "auth?client_id=a&" becomes "auth?client_id=a".
    buffer.Truncate(buffer.Length() - 1);
    url = buffer.GetText();

    return url;
  }
  private async Task<string> GetAuthorizationHeaderAsync() {
    string header;
    // waitOver is reset at the start of every header request.
    waitOver = false;
    if (string.IsNullOrEmpty(currentRefreshToken)) {
      if (clientProfile == 1) {
        await ff();
      }
      else if (clientProfile == 2) {
        await fQ();
      }
      else if (clientProfile == 4) {
        await fN();
      }
      else if (clientProfile == 0 || clientProfile == 3) {
        if (grantMode == 1) {
          await fA();
        }
        else if (grantMode == 2) {
          await fU();
        }
        else if (grantMode == 3) {
          await fb();
        }
        else if (grantMode == 4) {
          // The admin-consent grant returns an empty header, and the token checks below do not run
          // for it.
          await fj();
          return "";
        }
        else {
          await fp();
        }
      }
    }
    else {
      await fm(true);
    }
    if (ExpectsAccessToken() && string.IsNullOrEmpty(currentAccessToken)) throw new ApiException(801, "The server did not return an access token.");
    // Any token type other than 0 is rejected, so every returned header is a Bearer header.
    if (tokenType != 0) throw new ApiException(806, "Unsupported token type. Only the Bearer token type is allowed.");
    if (EncodeBearerToken)
        header = "Bearer " + StringUtil2.EncodeString(3, currentAccessToken);
    else header = "Bearer " + currentAccessToken;
    return header;
  }
  private async Task ClientCredentialsGrantAsync() {
    TextBuffer2 body = new TextBuffer2();
    body.Append("grant_type=client_credentials");
    if (authorizationScope.Length > 0) {
      body.Append("&scope=");
      body.AppendUrlEncoded(authorizationScope);
    }
    // Extra form variables are appended with their names as given and their values URL-encoded.
    for (int index = 0; index < FormVarNames.Count(); index++) {
      body.Append("&");
      body.Append(FormVarNames.Get(index));
      body.Append("=");
      body.AppendUrlEncoded(FormVarValues.Get(index));
    }
    try {
      SetUser(clientId);
      @in(clientSecret);
      await e(serverTokenUrl, body.GetText(), true);
    }
    finally {
      // User and secret are cleared in finally so the client credentials do not carry over to
      // later requests, even after a failure.
      SetUser("");
      @in("");
    }
  }
  private async Task<string> ProcessAsync(string input) {
    return fT(input);
  }
}
}
