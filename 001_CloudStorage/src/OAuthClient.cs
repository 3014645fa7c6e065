/*
 * Forwards notifications from the HttpRequestSender base to eventSink when one is set, and runs
 * OAuth token requests: device-code issue and polling, authorization-code, refresh and JWT
 * assertion exchanges, and Office 365 service discovery. Each token method first checks its
 * required settings. It then builds a URL-encoded form body in a TextBuffer2, passes it to e, and
 * reads the reply through FindResponseField or jsonReader. ObtainUserCode stores device_code in
 * authorizationCode, and PollDeviceToken then sends that value until it gets a token or a reply
 * other than pending. GetToken can call fC after a code exchange, and DiscoverServiceEndpointURI
 * ends by storing the matched resource and calling fm(true). These calls read and write shared
 * fields such as waitOver, deviceSecondsLeft, currentAccessToken and the authorization value.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
    internal partial class OAuthClient : HttpRequestSender {

        /// <summary>
        /// Notifies awr, then blocks the calling thread on CollectionUtil.WaitAsync(awr, 20)
        /// through AsyncHelper.RunSync until pollState reports empty, and notifies awr once more
        /// before returning; if pollState never empties, the loop never ends.
        /// </summary>
        private void WaitUntilComplete()
        {
            CollectionUtil.Notify(this.awr);
            while (!(this.pollState.IsEmpty()))
            {
                AsyncHelper.RunSync(CollectionUtil.WaitAsync(this.awr, 20));
            }

            CollectionUtil.Notify(this.awr);
        }

        private void ResetPendingCodes()
        {
            this.pendingUserCode = "";
            this.pendingDeviceCode = "";
        }

        /// <summary>
        /// Each Raise, Fire and Notify method below passes its arguments to the matching eventSink
        /// method and does nothing when eventSink is null; names and values are passed as given,
        /// with no check that their lengths agree.
        /// </summary>
        public virtual void RaiseReturnUrl(string url, string state, string[] names, string[] values)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireReturnURL(url, state, names, values);
            }

        }

        public virtual void RaiseLaunchBrowser(string[] names, string[] values)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireLaunchBrowser(names, values);
            }

        }

        /// <summary>
        /// The extra argument is not forwarded; eventSink.FireConnectionStatus receives only the
        /// event, code and description.
        /// </summary>
        public override void NotifyConnectionStatus(string connectionEvent, int statusCode, string description, string extra)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireConnectionStatus(connectionEvent, statusCode, description);
            }

        }

        /// <summary>
        /// accept is an array, so any values a handler writes into it are visible to the caller
        /// after this returns.
        /// </summary>
        public override void NotifyRedirect(string location, bool[] accept)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireRedirect(location, accept);
            }

        }

        public override void FireHeader(string field, string value)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireHeader(field, value);
            }

        }

        public override void NotifySetCookie(string name, string value, string expires, string domain, string path, bool secure)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireSetCookie(name, value, expires, domain, path, secure);
            }

        }

        /// <summary>
        /// Only direction 1 reaches eventSink, and calls with any other direction return without
        /// raising anything; FireTransfer and FireEndTransfer use the same filter, so a handler
        /// sees start, progress and end for that one direction only.
        /// </summary>
        public override void FireStartTransfer(int direction)
        {
            if ((direction == 1))
            {
                if ((this.eventSink != null))
                {
                    this.eventSink.FireStartTransfer(direction);
                }

                return ;
            }

        }

        public override void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text)
        {
            if ((direction == 1))
            {
                if ((this.eventSink != null))
                {
                    this.eventSink.FireTransfer(direction, bytesTransferred, percentDone, text);
                }

                return ;
            }

        }

        public override void FireEndTransfer(int direction)
        {
            if ((direction == 1))
            {
                if ((this.eventSink != null))
                {
                    this.eventSink.FireEndTransfer(direction);
                }

                return ;
            }

        }

        public override void FireError(int errorCode, string description)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireError(errorCode, description);
            }

        }

        public override void NotifyStatus(string httpVersion, int statusCode, string description)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireStatus(httpVersion, statusCode, description);
            }

        }

        public override void FireLog(int logLevel, string message, string logType)
        {
            if ((this.eventSink != null))
            {
                this.eventSink.FireLog(logLevel, message, logType);
            }

        }

        /// <summary>
        /// These private wrappers call the base-class members directly and skip any override in
        /// this class, e.g. DelegateToBaseDelayAsync(n) awaits base.RunActionAsync(n).
        /// </summary>
        private async System.Threading.Tasks.Task DelegateToBaseDelayAsync(int value)
        {
            await base.RunActionAsync(value);
        }

        private async System.Threading.Tasks.Task ForwardBaseCompleteAsync()
        {
            await base.d();
        }

        private async System.Threading.Tasks.Task<string> ForwardBaseRequestAsync(CommandRequest request)
        {
            return (await base.SendRequestAsync(request));
        }

        private async System.Threading.Tasks.Task ForwardBaseWaitAsync(int value)
        {
            await base.DelayAsync(value);
        }

        private async System.Threading.Tasks.Task ForwardBaseStatusAsync(int code, string text)
        {
            await base.HandleStatusAsync(code, text);
        }

        /// <summary>
        /// Both image helpers pass a response image setting to fp and return what it yields.
        /// </summary>
        private async System.Threading.Tasks.Task<string> GetProductImageHtmlAsync()
        {
            return (await this.fp(this.ResponseProductImage));
        }

        private async System.Threading.Tasks.Task<string> GetCompanyImageHtmlAsync()
        {
            return (await this.fp(this.ResponseCompanyImage));
        }

        private async System.Threading.Tasks.Task<string> GetHTMLImg(string path)
        {
            string result;
            FileInfo fileSource;
            if ((!path.StartsWith("http://", StringComparison.Ordinal) && !path.StartsWith("https://", StringComparison.Ordinal)))
            {
                fileSource = new FileInfo(path);
                // When fileSource.Y() is false the method returns null instead of HTML, and no
                // exception is raised.
                if (fileSource.Y())
                {
                    ByteBuffer3 imageBuffer;
                    byte[] chunkBuffer;
                    int bytesRead;
                    imageBuffer = new ByteBuffer3();
                    // The file is read in chunks of 64*1024 = 65536 bytes, each appended to
                    // imageBuffer, until ReadAsync returns 0.
                    chunkBuffer = new byte[64*1024];
                    bytesRead = 0;
                    FileUploadStream reader = null;
                    try
                    {
                        try
                        {
                            reader = new FileUploadStream(fileSource);
                            while ((bytesRead = (await reader.ReadAsync(chunkBuffer))) > 0)
                            {
                                imageBuffer.Append(chunkBuffer, 0, bytesRead);
                            }

                            reader.CloseStream();
                        }
                        catch (Exception)
                        {
                            // Any exception while opening or reading is replaced by ApiException
                            // 305 naming fileSource.U(), and the original exception is not kept.
                            throw new ApiException(305, ("Could not read file (" + (fileSource.U() + ").")));
                        }
                    }
                    finally
                    {
                        // CloseStream runs again here so the stream is also closed after a failed
                        // read; errors from this second close are swallowed, so they cannot
                        // replace the 305 error or a successful result.
                        if (reader != null)
                        {
                            try
                            {
                                reader.CloseStream();
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }

                    // ".svg" is matched case-sensitively; SVG bytes are returned as text and so
                    // are inlined as markup, while "logo.SVG" falls through to the base64 branch.
                    if (path.EndsWith(".svg", StringComparison.Ordinal))
                    {
                        result = StringUtil2.RawString(imageBuffer.ToArray());
                    }
                    else
                    {
                        // Every other file is embedded as a base64 data URI labelled image/png,
                        // whatever format the file holds.
                        string base64Data;
                        base64Data = StringUtil2.ToBase64(imageBuffer.ToArray());
                        result = ("<img src=\"data:image/png;base64," + (base64Data + "\" />"));
                    }

                }
                else
                {
                    result = null;
                }

            }
            else
            {
                result = ("<img src=\"" + (path + "\" />"));
            }

            return result;
        }

        /// <summary>
        /// pollResult is new PollEngine() plus timeout seconds; HandleNextEventAsync is called
        /// while waitOver is false and pollResult still compares later than PollEngine.Now(). The
        /// method returns normally in both cases, so callers must check waitOver to see which one
        /// ended the loop.
        /// </summary>
        private async System.Threading.Tasks.Task PollUserStatus(int timeout)
        {
            PollEngine pollResult;
            pollResult = new PollEngine().AddSeconds(timeout);
            while ((!this.waitOver && pollResult.CompareTo(PollEngine.Now()) > 0))
            {
                await this.HandleNextEventAsync();
            }
        }

        /// <summary>
        /// clientId (error 803) and serverAuthUrl (802) are checked before any request is made.
        /// </summary>
        private async System.Threading.Tasks.Task ObtainUserCode()
        {
            if ((string.IsNullOrEmpty(this.clientId) == true))
            {
                throw new ApiException(803, "The ClientId property must be set before calling this method.");
            }

            if ((string.IsNullOrEmpty(this.serverAuthUrl) == true))
            {
                throw new ApiException(802, "The ServerAuthURL property must be set before calling this method.");
            }

            // The body is "client_id=<encoded id>", plus "&scope=<encoded scope>" only when
            // authorizationScope is non-empty.
            TextBuffer2 body;
            body = new TextBuffer2();
            body.Append("client_id=");
            body.AppendUrlEncoded(this.clientId);
            if ((string.IsNullOrEmpty(this.authorizationScope) == false))
            {
                body.Append("&scope=");
                body.AppendUrlEncoded(this.authorizationScope);
            }

            await this.e(this.serverAuthUrl, body.GetText(), true);
            // device_code goes into authorizationCode, the field that PollDeviceToken requires and
            // sends as code.
            this.authorizationCode = this.FindResponseField("device_code");
            // SetExpiresIn receives expires_in as the raw string from FindResponseField, even when
            // it is empty.
            this.SetExpiresIn(this.FindResponseField("expires_in"));
            string interval;
            interval = this.FindResponseField("interval");
            if ((string.IsNullOrEmpty(interval) == false))            //  interval is optional.
            {
                // PollingInterval keeps its earlier value when the reply has no interval;
                // otherwise it becomes ParseSeconds of the reply text.
                this.PollingInterval = OAuthClient.ParseSeconds(interval);
            }
        }

        /// <summary>
        /// Checks run in the order clientId (803), serverTokenUrl (810), authorizationCode (809),
        /// so the first missing setting decides the error.
        /// </summary>
        private async System.Threading.Tasks.Task PollDeviceToken()
        {
            if ((string.IsNullOrEmpty(this.clientId) == true))
            {
                throw new ApiException(803, "The ClientId property must be set before calling this method.");
            }

            if ((string.IsNullOrEmpty(this.serverTokenUrl) == true))
            {
                throw new ApiException(810, "The ServerTokenURL property must be set before calling this method.");
            }

            if ((string.IsNullOrEmpty(this.authorizationCode) == true))
            {
                throw new ApiException(809, "No AuthorizationCode specified. Call GetAuthorizationURL first to populate AuthorizationCode automatically.");
            }

            // The body is built once and resent unchanged on every poll; grant_type is appended
            // from DeviceGrantType without URL encoding.
            TextBuffer2 body;
            body = new TextBuffer2();
            body.Append("code=");
            body.AppendUrlEncoded(this.authorizationCode);
            body.Append("&client_id=");
            body.AppendUrlEncoded(this.clientId);
            if ((string.IsNullOrEmpty(this.clientSecret) == false))
            {
                body.Append("&client_secret=");
                body.AppendUrlEncoded(this.clientSecret);
            }

            body.Append("&grant_type=");
            body.Append(this.DeviceGrantType);
            string error;
            error = "authorization_pending";
            // error starts as "authorization_pending" only so the first pass enters the loop.
            // Polling stops on cancellation (waitOver), when the remaining time deviceSecondsLeft runs out, once currentAccessToken is
            // filled, or on any reply other than authorization_pending. For example, deviceSecondsLeft = 600 with
            // PollingInterval = 5 allows at most 120 requests.
            while ((!this.waitOver && this.deviceSecondsLeft > 0 && string.IsNullOrEmpty(this.currentAccessToken) && StringUtil2.EqualsIgnoreCase(error, "authorization_pending")))
            {
                // The wait through fn comes before each request, and deviceSecondsLeft is reduced
                // before sending. With deviceSecondsLeft = 7 and PollingInterval = 5, the first
                // pass leaves 2 and the second leaves -3, so two requests are made.
                await this.fn(this.PollingInterval);
                this.deviceSecondsLeft = (this.deviceSecondsLeft - this.PollingInterval);
                await this.e(this.serverTokenUrl, body.GetText(), false);
                // An empty error field ends the loop, because it no longer equals
                // authorization_pending.
                error = this.FindResponseField("error");
            }

            // error is checked whatever ended the loop. If polling stopped through waitOver or ran
            // out of time while still pending, ApiException 811 is raised with "Error:
            // authorization_pending". The same happens when the loop never ran because waitOver
            // was set, deviceSecondsLeft was at most 0, or currentAccessToken was already filled.
            if ((string.IsNullOrEmpty(error) == false))
            {
                throw new ApiException(811, String.Concat("Error: ", error));
            }
        }

        /// <summary>
        /// Builds and posts the token request for the code, refresh or assertion flow, chosen by
        /// clientProfile and isRefresh.
        /// </summary>
        private async System.Threading.Tasks.Task GetToken(bool isRefresh)
        {
            // The assertion flow (clientProfile == 4) skips the ClientId and AuthorizationCode checks, because
            // neither assertion body below uses the authorization code. ServerTokenURL is still
            // required for every flow.
            if (!(this.clientProfile == 4))
            {
                if ((string.IsNullOrEmpty(this.clientId) == true))
                {
                    throw new ApiException(803, "The ClientId property must be set before calling this method.");
                }

                // Only a first exchange needs authorizationCode; the refresh branch sends
                // currentRefreshToken without checking it.
                if ((isRefresh == false && string.IsNullOrEmpty(this.authorizationCode) == true))
                {
                    throw new ApiException(809, "No AuthorizationCode specified.");
                }

            }

            if ((string.IsNullOrEmpty(this.serverTokenUrl) == true))
            {
                throw new ApiException(810, "The ServerTokenURL property must be set before calling this method.");
            }

            TextBuffer2 body;
            body = new TextBuffer2();
            // With clientProfile 4, JwtServiceProvider 1 sends a client_credentials request with
            // jwtAssertion as the client assertion. JwtServiceProvider 0 sends a jwt-bearer grant
            // with jwtAssertion as the assertion. Any other value leaves the body empty at this
            // point.
            if ((this.clientProfile == 4))
            {
                if ((this.JwtServiceProvider == 1))
                {
                    body.Append("scope=");
                    body.AppendUrlEncoded(this.authorizationScope);
                    body.Append("&client_id=");
                    body.AppendUrlEncoded(this.clientId);
                    body.Append("&client_assertion_type=");
                    body.AppendUrlEncoded("urn:ietf:params:oauth:client-assertion-type:jwt-bearer");
                    body.Append("&client_assertion=");
                    body.AppendUrlEncoded(this.jwtAssertion);
                    body.Append("&grant_type=client_credentials");
                }
                else if ((this.JwtServiceProvider == 0))
                {
                    body.Append("grant_type=");
                    body.AppendUrlEncoded("urn:ietf:params:oauth:grant-type:jwt-bearer");
                    body.Append("&assertion=");
                    body.AppendUrlEncoded(this.jwtAssertion);
                }

            }
            else
            {
                if ((isRefresh == true))
                {
                    body.Append("refresh_token=");
                    body.AppendUrlEncoded(this.currentRefreshToken);
                }
                else
                {
                    body.Append("code=");
                    body.AppendUrlEncoded(this.authorizationCode);
                    // redirectUri is read through .Length, so it must not be null here; an empty
                    // redirect_uri= field is still sent when IncludeEmptyRedirectUri is true.
                    if ((this.redirectUri.Length > 0 || this.IncludeEmptyRedirectUri))
                    {
                        body.Append("&redirect_uri=");
                        body.AppendUrlEncoded(this.redirectUri);
                    }

                }

                // With AuthMethod 1 the client id and secret are handed to SelectAuthScheme/SetUser/in rather than
                // written into the form body, so they never appear as client_id or client_secret
                // fields.
                if ((this.AuthMethod == 1))
                {
                    this.SelectAuthScheme(0);
                    this.SetUser(this.clientId);
                    this.@in(this.clientSecret);
                }
                else
                {
                    body.Append("&client_id=");
                    body.AppendUrlEncoded(this.clientId);
                    if ((string.IsNullOrEmpty(this.clientSecret) == false))
                    {
                        body.Append("&client_secret=");
                        body.AppendUrlEncoded(this.clientSecret);
                    }

                }

                // This check does not look at isRefresh, so code_verifier is also added to refresh
                // requests when grantMode is 0 and CodeChallengeMethod is not 0.
                if ((this.grantMode == 0 && this.CodeChallengeMethod != 0))
                {
                    body.Append("&code_verifier=");
                    body.AppendUrlEncoded(this.codeVerifier);
                }

                // The last field is grant_type=refresh_token or grant_type=authorization_code,
                // written unencoded.
                body.Append(String.Concat("&grant_type=", (isRefresh ? "refresh_token" : "authorization_code")));
            }

            // When both Office 365 settings are present and ReadOffice365Resource() is empty, the discovery address
            // is passed to StoreOffice365Resource before the token request is sent.
            if ((string.IsNullOrEmpty(this.Office365ServiceCapability) == false && string.IsNullOrEmpty(this.Office365ServiceApiVersion) == false && string.IsNullOrEmpty(this.ReadOffice365Resource()) == true))
            {
                this.StoreOffice365Resource("https://api.office.com/discovery/");
            }

            // Extra form variables are appended in index order, names raw and values URL-encoded.
            // FormVarValues is read at each index of FormVarNames, so it needs at least as many
            // entries; e.g. names ["audience"] and values ["x"] add "&audience=x".
            int index;
            for (index = 0; (index < this.FormVarNames.Count()); index = (index + 1))
            {
                body.Append("&");
                body.Append(this.FormVarNames.Get(index));
                body.Append("=");
                body.AppendUrlEncoded(this.FormVarValues.Get(index));
            }

            // The finished body goes to e with serverTokenUrl and true, as in ObtainUserCode.
            await this.e(this.serverTokenUrl, body.GetText(), true);
            // Service discovery runs only after an authorization-code exchange that produced a
            // non-empty currentAccessToken with both Office 365 settings present. A refresh never triggers it.
            if ((isRefresh == false && string.IsNullOrEmpty(this.currentAccessToken) == false && string.IsNullOrEmpty(this.Office365ServiceCapability) == false && string.IsNullOrEmpty(this.Office365ServiceApiVersion) == false))
            {
                await this.fC();
            }
        }

        /// <summary>
        /// Looks up the Office 365 service whose capability and API version match the configured
        /// pair, and records its endpoint and resource id.
        /// </summary>
        private async System.Threading.Tasks.Task DiscoverServiceEndpointURI()
        {
            ApiException pendingError = null;
            string savedAuth;
            // The current authorization value is saved here and restored in the finally block, so
            // the temporary Bearer value does not stay set after this request, even when uk or
            // RunActionAsync throws.
            savedAuth = this.GetAuthorizationValue();
            string resourceId = null;
            try
            {
                await this.uk();
                this.SetAuthorizationValue(String.Concat("Bearer ", StringUtil2.EncodeString(3, this.currentAccessToken)));
                this.SetTargetUrl("https://api.office.com/discovery/v2.0/me/services");
                await this.RunActionAsync(1);
            }
            catch (ApiException caughtError)
            {
                // Only an ApiException is held back, so the response body can still be read; other
                // exception types propagate at once, after the finally block restores the header.
                pendingError = caughtError;
            }
            finally
            {
                this.SetAuthorizationValue(savedAuth);
            }

            string json;
            json = this.awn.Decode(this.GetResponseBytes());
            // A held error is rethrown at once only when the response body is empty; otherwise the
            // body is parsed first.
            if ((pendingError != null && string.IsNullOrEmpty(json) == true))
            {
                throw pendingError;
            }

            json = json.Trim();
            // A trimmed body that does not start with "{" raises 811 with the body text, and this
            // replaces any held ApiException.
            if ((json.StartsWith("{", StringComparison.Ordinal) == true))
            {
                this.jsonReader.Clear();
                this.jsonReader.SetJsonMode(true);
                this.jsonReader.SetBuildTree(true);
                await this.jsonReader.ParseAsync(json);
                string valuePath;
                valuePath = "/json/value";
                if ((this.jsonReader.HasXPath(valuePath) == true))
                {
                    // Entries are visited as "/json/value/[1]" up to GetChildCount(). The first
                    // entry whose capability and serviceApiVersion both match, ignoring case, wins
                    // and stops the loop.
                    this.jsonReader.SelectXPath(valuePath);
                    int count;
                    count = this.jsonReader.GetChildCount();
                    int index;
                    index = 1;
                    while ((index <= count))
                    {
                        string itemPath;
                        itemPath = String.Concat(valuePath, ("/["), index.ToString(), ("]"));
                        this.jsonReader.SelectXPath(itemPath);
                        string capability;
                        capability = this.GetJsonField(("capability"));
                        string apiVersion;
                        apiVersion = this.GetJsonField(("serviceApiVersion"));
                        if ((StringUtil2.EqualsIgnoreCase(capability, this.Office365ServiceCapability) == true && StringUtil2.EqualsIgnoreCase(apiVersion, this.Office365ServiceApiVersion) == true))
                        {
                            // Office365ServiceEndpoint is assigned before the held-error check, so
                            // it may already have changed when that error is thrown below.
                            this.Office365ServiceEndpoint = this.GetJsonField(("serviceEndpointUri"));
                            resourceId = this.GetJsonField(("serviceResourceId"));
                            break;
                        }

                        index = (index + 1);
                    }

                }

            }
            else
            {
                throw new ApiException(811, String.Concat(("Unexpected response: "), json));
            }

            // A held ApiException is thrown in place of the 812 not-found error, even when a
            // matching service was found.
            if ((pendingError != null))
            {
                throw pendingError;
            }

            // resourceId stays null when /json/value is absent or no entry matches, which leads to
            // 812.
            if ((string.IsNullOrEmpty(resourceId) == true))
            {
                throw new ApiException(812, "An Office 365 service matching the specified capability and API version could not be found.");
            }

            // The matched resource id is passed to StoreOffice365Resource before fm(true) is called.
            this.StoreOffice365Resource(resourceId);
            await this.fm(true);
        }
    }
}
