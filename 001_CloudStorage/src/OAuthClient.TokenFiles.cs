/*
 * Keeps OAuth token records in two shared lists, cachedTokenKeys and cachedTokenValues, where each
 * key owns four consecutive values, and moves them between memory and the text file named by
 * cacheFile. ReadTokenFileAsync parses a key=value file into one record and passes it to K.
 * WriteTokenFileAsync serializes one key's four values back to disk through WriteFileAsync. Both
 * bracket the file access with ar and ab, and track whether ab is still owed so a finally block
 * can make that call after a failure. LockFileAsync and UnlockFileAsync act on a companion path
 * ending in ".lock", retrying for up to 2000 ms of MonotonicClock time and awaiting
 * HandleNextEventAsync between attempts. RequestTokenInfoAsync queries TokenInfoUrl and flattens
 * the top-level JSON members of the reply into TokenInfoFields and TokenInfoValues.
 */
using System;
using System.Threading;
namespace CloudStorage {
  #pragma warning disable 1591
  internal partial class OAuthClient : HttpRequestSender {
    /// <summary>
    /// Polls until the deadline. When Y() is false it tries x() and returns on true. When Y() is
    /// true but I() is more than 2000 below NowMilliseconds(), it calls M() and tries again on the
    /// next pass. On timeout it throws ApiException code 0 with the first recorded failure, or else
    /// a generic "already locked" message.
    /// </summary>
    internal async System.Threading.Tasks.Task LockFileAsync(string filePath) {
      string lockFilePath = filePath + ".lock";
      long deadline = MonotonicClock.NowMilliseconds() + 2000;
      string lockError = null;
      while (MonotonicClock.NowMilliseconds() < deadline) {
        FileInfo lockFile = new FileInfo(lockFilePath);
        if (!lockFile.Y()) {
          try {
            if (lockFile.x()) {
              WriteInfo("Locked file '" + filePath + "' successfully.");
              return;
            }
            // Only the first failure message of the call is kept; later failures never overwrite
            // it.
            if (lockError == null) {
              lockError = "Lock file '" + filePath + "' failed.";
            }
          } catch (System.IO.IOException ioError) {
            if (lockError == null) {
              lockError = ApiException.ErrorMessage(ioError);
            }
          }
        } else if (lockFile.I() < MonotonicClock.NowMilliseconds() - 2000) {
          try {
            // Exceptions from M() are dropped, so a failed call only leads to another pass until
            // the deadline.
            lockFile.M();
          } catch (Exception) {
          }
        }
        // Each pass ends here before the clock is checked again; the next pass builds a new
        // FileInfo rather than reusing this one.
        await HandleNextEventAsync();
      }
      if (lockError == null) {
        lockError = "The file '" + filePath + "' is already locked by another process.";
      }
      throw new ApiException(0, lockError);
    }

    /// <summary>
    /// Returns at once when Y() is false. Otherwise it retries M() until it returns true or 2000 ms
    /// pass, then throws ApiException code 0 with the first exception message or a generic failure
    /// text. A false result from M() records no message.
    /// </summary>
    internal async System.Threading.Tasks.Task UnlockFileAsync(string filePath) {
      string lockFilePath = filePath + ".lock";
      string unlockError = null;
      long deadline = MonotonicClock.NowMilliseconds() + 2000;
      while (MonotonicClock.NowMilliseconds() < deadline) {
        FileInfo lockFile = new FileInfo(lockFilePath);
        if (!lockFile.Y()) {
          return;
        }
        try {
          if (lockFile.M()) {
            WriteInfo("Unlocked file '" + filePath + "' successfully.");
            return;
          }
        } catch (Exception caughtError) {
          if (unlockError == null) {
            unlockError = ApiException.ErrorMessage(caughtError);
          }
        }
        await HandleNextEventAsync();
      }
      if (unlockError == null) {
        unlockError = "Unlocking file '" + filePath + "' failed.";
      }
      throw new ApiException(0, unlockError);
    }

    /// <summary>
    /// Each array is a one-element output slot filled at index 0. When ClientKey() has no entry,
    /// the arrays keep whatever the caller put in them. long.Parse throws if the stored timestamp
    /// or expires-in text is not a whole number.
    /// </summary>
    internal async System.Threading.Tasks.Task LoadTokenFieldsAsync(string[] tokens, string[] refreshTokens, long[] timestamps, long[] expiresIn) {
      // An empty key list triggers fS() before the lookup. If the list stays empty, IndexOf gives
      // -1 and nothing is written.
      if (cachedTokenKeys.Count == 0) {
        await fS();
      }
      // cachedTokenValues holds four strings per key in cachedTokenKeys: access token, refresh token, timestamp, expires-in.
      // Key index 2 maps to cachedTokenValues[8..11].
      int index = cachedTokenKeys.IndexOf(ClientKey());
      if (index >= 0) {
        tokens[0] = cachedTokenValues[index * 4];
        refreshTokens[0] = cachedTokenValues[index * 4 + 1];
        timestamps[0] = long.Parse(cachedTokenValues[index * 4 + 2]);
        expiresIn[0] = long.Parse(cachedTokenValues[index * 4 + 3]);
      }
    }

    /// <summary>
    /// Reloads the cache from file cacheFile, clearing both lists first; an empty cacheFile means no file is used
    /// and the cache stays empty.
    /// </summary>
    protected async System.Threading.Tasks.Task ReadTokenFileAsync() {
      // Both lists are cleared up front, so any failure before K runs leaves the cache empty
      // rather than holding old records.
      cachedTokenKeys.Clear();
      cachedTokenValues.Clear();
      if (cacheFile.Length > 0) {
        // needsRewrite is true only between ar and its matching ab. If ReadFile throws in that
        // span, the finally block makes the ab call that was skipped.
        bool needsRewrite = false;
        WriteInfo("Reading OAuth token information from file '" + cacheFile + "'.");
        try {
          try {
            FileInfo fileHandle = new FileInfo(cacheFile);
            if (fileHandle.Y() && fileHandle.a()) {
              await ar(cacheFile);
              needsRewrite = true;
              byte[] fileBytes = ChainValidator.ReadFile(cacheFile);
              await ab(cacheFile);
              needsRewrite = false;
              string fileText = StringUtil2.GetString(fileBytes);
              string grantType = "";
              string clientId = "";
              string clientSecret = "";
              string authUrl = "";
              string tokenUrl = "";
              string scope = "";
              string accessToken = "";
              string refreshToken = "";
              string timestamp = "";
              string expiresIn = "";
              // Lines are split on "\r\n" only, so a bare "\n" is not treated as a line break.
              string[] lines = StringUtil2.Split(fileText, "\r\n", true);
              for (int lineIndex = 0; lineIndex < lines.Length; lineIndex++) {
                string currentLine = lines[lineIndex];
                // A line ending in '=', such as "OauthAuthorizationScope=", becomes
                // "OauthAuthorizationScope= " before the split, so the part after '=' is a space
                // rather than nothing.
                if (lines[lineIndex].Length > 0 && currentLine.EndsWith("=", StringComparison.Ordinal)) {
                  lines[lineIndex] += " ";
                }
                string[] keyValue = StringUtil2.SplitBy(lines[lineIndex], "=", true, true);
                // Any line that does not split into exactly two parts is logged and skipped rather
                // than failing the whole read.
                if (keyValue.Length != 2) {
                  WriteInfo("Invalid OAuth cache file line '" + lines[lineIndex] + "', ignoring it.");
                  continue;
                }
                // Keys match case-sensitively, and unknown keys are ignored. A repeated key keeps
                // the value from its last line.
                if (keyValue[0].Equals("OauthGrantType")) {
                  grantType = keyValue[1];
                }
                if (keyValue[0].Equals("OauthClientID")) {
                  clientId = keyValue[1];
                }
                if (keyValue[0].Equals("OauthClientSecret")) {
                  clientSecret = keyValue[1];
                }
                if (keyValue[0].Equals("OauthServerAuthURL")) {
                  authUrl = keyValue[1];
                }
                if (keyValue[0].Equals("OauthServerTokenURL")) {
                  tokenUrl = keyValue[1];
                }
                if (keyValue[0].Equals("OauthAuthorizationScope")) {
                  scope = keyValue[1];
                }
                if (keyValue[0].Equals("OauthToken")) {
                  accessToken = keyValue[1];
                }
                if (keyValue[0].Equals("OauthRefreshToken")) {
                  refreshToken = keyValue[1];
                }
                if (keyValue[0].Equals("OauthTokenTimestamp")) {
                  timestamp = keyValue[1];
                }
                if (keyValue[0].Equals("OauthTokenExpiresIn")) {
                  expiresIn = keyValue[1];
                }
              }
              // Grant type, client ID, client secret, both URLs, timestamp and expires-in must
              // each be non-empty; scope may be empty. Each missing field throws, and the outer
              // catch turns that into error 305.
              if (grantType.Length == 0) {
                throw new Exception("'OauthGrantType' is missing.");
              }
              if (clientId.Length == 0) {
                throw new Exception("'OauthClientID' is missing.");
              }
              if (clientSecret.Length == 0) {
                throw new Exception("'OauthClientSecret' is missing.");
              }
              if (authUrl.Length == 0) {
                throw new Exception("'OauthServerAuthURL' is missing.");
              }
              if (tokenUrl.Length == 0) {
                throw new Exception("'OauthServerTokenURL' is missing.");
              }
              if (timestamp.Length == 0) {
                throw new Exception("'OauthTokenTimestamp' is missing.");
              }
              if (expiresIn.Length == 0) {
                throw new Exception("'OauthTokenExpiresIn' is missing.");
              }
              // One of the two tokens is enough; a file with only OauthRefreshToken set passes and
              // loads an empty access token.
              if (accessToken.Length == 0 && refreshToken.Length == 0) {
                throw new Exception("'OauthToken' and'OauthRefreshToken' is missing.");
              }
              // int.Parse and long.Parse throw on non-numeric text before K is called, which also
              // ends in error 305 with nothing loaded.
              string oauthClient = CacheRecordHeader(int.Parse(grantType), clientId, clientSecret, authUrl, tokenUrl, scope);
              await K(oauthClient, accessToken, refreshToken, long.Parse(timestamp), long.Parse(expiresIn), false);
              WriteInfo("Loaded OAuth cache file '" + cacheFile + "' successfully.");
            }
            else {
              WriteInfo("File '" + cacheFile + "' doesn't exist.");
            }
          } catch (Exception caughtError) {
            // Read failures go to FireError instead of propagating to the caller.
            FireError(305, "Failed to read OAuth token information from file '" + cacheFile + "'. " + ApiException.ErrorMessage(caughtError));
          }
        } finally {
          if (needsRewrite) {
            await ab(cacheFile);
          }
        }
      }
    }

    /// <summary>
    /// Builds one record as accountKey followed directly by four "Name=value" lines joined with
    /// CRLF, with no trailing line break, and replaces cacheFile with it. An empty cacheFile skips
    /// writing entirely, and any failure is rethrown as ApiException 304.
    /// </summary>
    protected async System.Threading.Tasks.Task WriteTokenFileAsync(string accountKey) {
      if (cacheFile.Length != 0) {
        bool flag = false;
        WriteInfo("Writing OAuth token information to file '" + cacheFile + "'.");
        try {
          try {
            // IndexOf returns -1 for an unknown key, giving a negative index into cachedTokenValues; the
            // resulting exception is wrapped as ApiException 304.
            int count = cachedTokenKeys.IndexOf(accountKey);
            // For count 1, the four values come from cachedTokenValues[4] through [7].
            string key = accountKey + "OauthToken=" + cachedTokenValues[count * 4] + "\r\nOauthRefreshToken=" + cachedTokenValues[count * 4 + 1] + "\r\nOauthTokenTimestamp=" + cachedTokenValues[count * 4 + 2] + "\r\nOauthTokenExpiresIn=" + cachedTokenValues[count * 4 + 3];
            await ar(cacheFile);
            // flag marks that ar has run without its ab. If WriteFileAsync throws, the finally
            // block still calls ab while the 304 exception propagates.
            flag = true;
            await WriteFileAsync(StringUtil2.RawBytes(key), cacheFile);
            await ab(cacheFile);
            flag = false;
          } catch (Exception caughtError) {
            throw new ApiException(304, "Failed to write OAuth token information to file '" + cacheFile + "'. " + ApiException.ErrorMessage(caughtError));
          }
        } finally {
          if (flag) {
            await ab(cacheFile);
          }
        }
      }
    }

    /// <summary>
    /// Calls M() first when Y() is true, then opens a FileStreamWriter in "w" mode and writes every
    /// byte of content. Any failure is rethrown wrapped in ApiException. The stream is closed in
    /// finally even after a failed write, and an IOException from Close is dropped so it cannot
    /// replace the original error.
    /// </summary>
    internal static async System.Threading.Tasks.Task WriteFileAsync(byte[] content, string filePath) {
      FileStreamWriter fileStream = null;
      try {
        try {
          FileInfo fileHandle = new FileInfo(filePath);
          if (fileHandle.Y()) {
            fileHandle.M();
          }
          fileStream = new FileStreamWriter(filePath, "w");
          await fileStream.WriteAsync(content, 0, content.Length);
        } catch (Exception writeError) {
          throw new ApiException(writeError);
        }
      } finally {
        if (fileStream != null) {
          try {
            fileStream.Close();
          } catch (System.IO.IOException) {
          }
        }
      }
    }

    public async System.Threading.Tasks.Task StartWebServerAsync() {
      await webServer.K(WebServerHost, WebServerPort());
    }

    protected async System.Threading.Tasks.Task WaitForWebServerAsync() {
      await webServer.I();
    }

    public async System.Threading.Tasks.Task GetOAuthAuthorizationURL() {
      pE();
      SetPostData(CharsetHolder.awa);
      await DelegateToBaseDelayAsync(4);
    }

    public async System.Threading.Tasks.Task OAuthConnect() {
      // Setting waitOver before delegating changes how the shared completion path runs for a connect.
      waitOver = true;
      await ForwardBaseCompleteAsync();
    }

    /// <summary>
    /// Sends the current access token as a query parameter and parses the reply even when the
    /// request fails, so a JSON error body can supply the message. On success the lists hold each
    /// top-level member in order; on failure the thrown ApiException keeps the request's code.
    /// </summary>
    private async System.Threading.Tasks.Task RequestTokenInfoAsync() {
      // Both lists are cleared first so entries from an earlier call never mix with this reply.
      // They stay parallel: field i pairs with value i.
      TokenInfoValues.Clear();
      TokenInfoFields.Clear();
      ApiException loginError = null;
      string responseText = null;
      try {
        SetPostData(CharsetHolder.awa);
        SetTargetUrl(TokenInfoUrl + "?access_token=" + ReadAccessToken());
        await RunActionAsync(1);
      } catch (ApiException caughtError) {
        loginError = caughtError;
      }
      // The body is read whether or not RunActionAsync threw. Only a failed request with an empty
      // body rethrows the original exception unchanged.
      responseText = awn.Decode(GetResponseBytes());
      if (loginError != null && string.IsNullOrEmpty(responseText)) {
        throw loginError;
      }
      string errorDescription = "";
      responseText = responseText.Trim();
      // A body that does not start with '{' after trimming throws code 811, even when the request
      // itself failed and the original error is replaced.
      if (responseText.StartsWith("{", StringComparison.Ordinal)) {
        jsonReader.Clear();
        jsonReader.SetJsonMode(true);
        jsonReader.SetBuildTree(true);
        await jsonReader.ParseAsync(responseText);
        jsonReader.SelectXPath("/");
        JsonNode jsonNode = jsonReader.Current.GetFirstChild();
        while (jsonNode != null) {
          // Names are lower-cased with the invariant culture, so "Error" and "ERROR" both set
          // errorDescription. Only the first level under the root is walked, and duplicate names
          // are kept as separate entries.
          string key = jsonNode.GetName().ToLower(System.Globalization.CultureInfo.InvariantCulture);
          string value = jsonNode.GetValue();
          if (key.Equals("error")) {
            errorDescription = value;
          }
          TokenInfoFields.Add(key);
          TokenInfoValues.Add(value);
          jsonNode = jsonNode.GetNext();
        }
      } else {
        throw new ApiException(811, "Unexpected response: " + responseText);
      }
      if (loginError != null) {
        // Keeps the failing request's code but uses the JSON "error" value as the message, which
        // is empty when the reply had no such member.
        throw new ApiException(loginError.GetCode(), errorDescription);
      }
    }
    #pragma warning restore 1591
  }
}
