/*
 * Sends B2 request bodies and turns B2 error answers into ApiException codes. A large-file part
 * goes out through WriteBytesAsync, which sets authorization stage 3 and puts the part URL's
 * token, the part number and the SHA-1 headers on the request. It then hands the bytes to
 * UploadPartAsync, which builds the URL, sends with retries and resets per-request state whether
 * or not the send succeeded. An error answer reaches ProcessErrorResponseAsync, and the code it
 * throws depends on the authStage value the sending step left behind.
 */
namespace CloudStorage
{
    using System;
    using System.Threading.Tasks;

    //---------------------------------------------------------------

    internal partial class B2Api : ClientBase, IUploadSource, ICertificateHolder, ICloudClient
    {
        //---------------------------------------------------------------
        private async Task WriteBytesAsync(ByteBuffer2 Options, string contentSha1)
        {
            // Stage 3 makes an auth-token error clear the resumable name and hash and raise 702.
            authStage = 3;
            // This is the part upload URL's own token, not the account token; because authStage is
            // no longer 0, UploadPartAsync leaves it in place.
            SetUploadAuthorization(partUploadToken.GetText());
            AddRequestHeaderInt("X-Bz-Part-Number", resumablePartNumber);
            AddRequestHeader("X-Bz-Content-Sha1", contentSha1);
            await UploadPartAsync(
                partUploadUrl.GetText(),
                2,
                Options.GetBytes(),
                Options.GetLength(),
                true
            );
            // Reached only when the upload did not throw, so a failed part keeps its start offset
            // and part number and is sent again under the same number.
            StartByte = StartByte + Options.GetLength();
            resumablePartNumber = resumablePartNumber + 1;
        }

        private async Task UploadPartAsync(
            string fileName,
            int partIndex,
            byte[] data,
            int length,
            bool isFinal)
        {
            // A negative length means the whole array.
            if (length < 0)
                length = data.Length;
            // Holds the built request URL, not the server's answer.
            TextBuffer2 response = new TextBuffer2();
            try
            {
                // Only stage 0 sends the account token; every other stage keeps the Authorization
                // value its caller already set.
                if (authStage == 0)
                {
                    SetAuthorizationValue(authorizationToken.GetText());
                }
                BuildRequestUrl(fileName, response);
                ParseHeaders();
                SerializeHeaders();
                SetTargetUrl(response.GetText());
                SetBodyBytes(data, 0, length);
                // partIndex carries the HTTP method code (2 from WriteBytesAsync) and isFinal
                // carries the retry flag, as the WriteBytesAsync override passes them.
                await SendWithRetryAsync(partIndex, isFinal);
            }
            finally
            {
                // Runs on success and failure alike, so logs are dropped unless LogRequestResponse
                // is set, and the next request starts clean.
                if (!LogRequestResponse)
                    ClearLogs();
                LogTransfer();
                ResetState();
            }
        }

        //---------------------------------------------------------------
        // All errors pass through this method.
        private async Task ProcessErrorResponseAsync(TextBuffer2 response)
        {
            TextBuffer2 log = new TextBuffer2();
            ClearResponse();
            try
            {
                JsonDocument.Load(response.GetText());
                await JsonDocument.ParseAsync();
                JsonDocument.SelectPath("/json/code");
                // For {"code":"bad_auth_token","message":"x"} the text becomes "Server Error
                // [bad_auth_token]: x".
                log.Format("Server Error [%s]", new object[1]
                {
                    GetResponseText()
                });
                bool hasMessage = await TrySelectAsync("/json/message");
                if (hasMessage)
                {
                    if (!pJ())
                        log.AppendFormat(": %s", new object[1]
                        {
                            GetResponseText()
                        });
                }
            }
            catch (Exception)
            {
                // A body that fails to parse is kept raw, so the checks below search its plain
                // text.
                log.Append(response.GetText());
            }
            // The words are matched anywhere in the text, so a message that mentions a token fault
            // counts too; this check runs before the busy and unauthorized checks.
            if (log.Contains("bad_auth_token") ||
                log.Contains("expired_auth_token"))
            {
                int errorCode = 700;
                int authState = authStage;
                // Stages 2 and 3 give 702, stage 1 gives 701, and stage 0 or any other stage keeps
                // 700. Only stage 0 clears authorizationToken.
                switch (authState)
                {
                case 0:
                    authorizationToken.Clear();
                    break;
                case 1:
                    errorCode = 701;
                    break;
                case 3:
                    partUploadToken.Clear();
                    partUploadUrl.Clear();
                    errorCode = 702;
                    break;
                case 2:
                    errorCode = 702;
                    break;
                }
                throw new ApiException(errorCode, log.GetText());
            }
            // Both words are needed; a service_unavailable answer without busy falls through to
            // the checks below.
            if (log.Contains("service_unavailable") &&
                log.Contains("busy"))
                throw new ApiException(702, log.GetText());
            if (log.Contains("unauthorized") || log.Contains("unsupported"))
                throw new ApiException(603, log.GetText());
            // Every path ends in a throw, so this method never returns normally.
            throw new ApiException(600, log.GetText());
        }
    }
    //---------------------------------------------------------------
}
