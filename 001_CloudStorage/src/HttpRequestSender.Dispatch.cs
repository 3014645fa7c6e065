/*
 * Sends one HTTP request and reads its response, choosing the client from the configured HTTP
 * version. DispatchRequestAsync logs, records the active version and sends "2.0" to
 * SendPlatformRequestAsync, "3.0" to SendInternalRequestAsync and any other version to
 * SendSocketRequestAsync. The platform path sets TLS flags process-wide, then builds an
 * HttpWebRequest with auth, headers and proxy. It streams PostData and then a file or stream body,
 * raising transfer events as it goes. It waits for the request stream and then the response by
 * polling one StateFlag, and routes the response body either to ResponseSink or to the parser.
 */
using System;
using System.Runtime;
using System.IO;
using System.Security.Authentication;
using System.Threading.Tasks;

namespace CloudStorage {
  internal partial class HttpRequestSender : FormUploader {
    /// <summary>
    /// Compared against AuthScheme to decide how credentials and the Authorization header are
    /// applied below.
    /// </summary>
    private const int AuthSchemeBasic = 2;
    private const int AuthSchemeNegotiate = 4;
    private const int AuthSchemeNtlm = 5;

    /// <summary>Handle asynchronous/synchronous HTTP requests.  This method may not return until the complete response is read.</summary>
    /// <param name="method">The HTTP method.</param>
    /// <param name="hasBody">Whether a request body is sent.</param>
    protected async Task SendPlatformRequestAsync(string method, bool hasBody) {
      // Set custom SSL security as specified
      int timeout = GetTimeout() * TimeoutScale;
      // Only protocols present in the GetSecurityProtocols mask are copied into flags, so a bit
      // that is not requested is never enabled.
      int flags = 0;
	  int intSecurityProtocol = GetSecurityProtocols();
      if ((intSecurityProtocol & (int)SslProtocols.Tls) == (int)SslProtocols.Tls) flags |= (int)SslProtocols.Tls;
      if ((intSecurityProtocol & (int)SslProtocols.Ssl3) == (int)SslProtocols.Ssl3) flags |= (int)SslProtocols.Ssl3;
      // The 768 and 3072 bits are added only when SecurityProtocolType defines those values, so
      // the cast at 31 never carries an undefined member on runtimes that lack them.
      if (System.Enum.IsDefined(typeof(System.Net.SecurityProtocolType), 768)) {
        if ((intSecurityProtocol & 768) == 768) flags |= 768;
      }
      if (System.Enum.IsDefined(typeof(System.Net.SecurityProtocolType), 3072)) {
        if ((intSecurityProtocol & 3072) == 3072) flags |= 3072;
      }
      // ServicePointManager.SecurityProtocol is static, so this setting also affects other
      // requests in the process; it is left alone when no bit matched.
      if (flags != 0) {
        System.Net.ServicePointManager.SecurityProtocol = (System.Net.SecurityProtocolType)flags;
      }
      string url = UrlScheme + "://" + UrlHost + ":" + UrlPort.ToString() + UrlPath;
      System.Net.HttpWebRequest oReq = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(new Uri(url));
      // Reset request
      oReq.Method = method;
      // bSkipAuth ends up true only with no UserName and a scheme other than Basic, Negotiate or
      // NTLM; only then is a built Authorization header passed through at 65.
      bool bSkipAuth = false;
      if (AuthScheme == AuthSchemeBasic) {
        oReq.Headers["Authorization"] = AuthorizationValue;
      }
      if ((string.IsNullOrEmpty(UserName)) && (AuthScheme == AuthSchemeNegotiate || AuthScheme == AuthSchemeNtlm)) {
        oReq.Credentials = System.Net.CredentialCache.DefaultCredentials;
      }else if (!string.IsNullOrEmpty(UserName)) oReq.Credentials = new System.Net.NetworkCredential(UserName, Password, Domain);
      else if (AuthScheme != AuthSchemeBasic) bSkipAuth = true;
      // Any nonzero FollowRedirects value enables redirects.
      oReq.AllowAutoRedirect = FollowRedirects == 0 ? false : true;
      oReq.SendChunked = UseChunkedTransfer;
      oReq.KeepAlive = UseKeepAlive;
      oReq.PreAuthenticate = UsePreAuthentication;
      if (AllowCompression) oReq.AutomaticDecompression = System.Net.DecompressionMethods.GZip | System.Net.DecompressionMethods.Deflate;
      oReq.Timeout = timeout == 0 ? -1 : timeout;
      oReq.ReadWriteTimeout = timeout == 0 ? -1 : timeout;
      // ConfigureRequest runs before the content type and custom headers are applied, so those
      // later assignments override what it set for the same properties.
      ConfigureRequest(oReq);
      if (!(RequestContentType == null || RequestContentType.Length == 0)) oReq.ContentType = RequestContentType;
      // Allow writing, this simplifies setting the content-length header, which cannot be set without getting the request stream
      oReq.AllowWriteStreamBuffering = false;
      // Set the mandatory http headers
      RequestHeaderBytes = await BuildHeaderBytesAsync(method);
      
      // Set the headers for the request by looping all the headers
      ObjectList2 headers = new ObjectList2();
      // Custom set them based on the headers dictionary
      HeaderParser.Parse(headers, await BuildHeadersAsync(method, false));
      // Headers such as Accept, Content-Type and Referer are restricted in HttpWebRequest and must
      // be set through their properties. Content-Length and If-Modified-Since are parsed here and
      // throw if the value is malformed.
      foreach (MetadataEntry header in headers) {
        switch (header.GetName()) {
        case "Authorization": if (bSkipAuth) oReq.Headers[header.GetName()] = header.GetValue(); break;
        case "Accept": oReq.Accept = header.GetValue(); break;
        case "Content-Type": oReq.ContentType = header.GetValue(); break;
        case "Content-Length": oReq.ContentLength = Int64.Parse(header.GetValue()); break;
        case "If-Modified-Since": oReq.IfModifiedSince = DateTime.Parse(header.GetValue()); break;
        case "Referer": oReq.Referer = header.GetValue(); break;
        case "User-Agent": oReq.UserAgent = header.GetValue(); break;
        case "Host": break;  // Can't set host.  It is always the URL.
        case "Proxy-Authorization": break;  // The framework appends its own header and will throw an exception this set
        case "Connection": break;  // Managed by flags
        case "Transfer-Encoding": break;  // Managed by flags
        default: oReq.Headers[header.GetName()] = header.GetValue(); break;
        }
      }
      // A proxy from Firewall takes precedence, and ProxySettings is consulted only when none was
      // set.
      bool bProxySet = false;
      if (Firewall.IsAutoDetect()) {
        oReq.Proxy = System.Net.WebProxy.GetDefaultProxy();
        bProxySet = true;
      } else {
        // Firewall types 1, 4 and 5 all become a WebProxy at the firewall host and port, and 0
        // means no firewall. Any other type throws error 118 before the request is sent.
        switch (Firewall.GetFirewallType()) {
        case 1:
        case 4:
        case 5:
          oReq.Proxy = new System.Net.WebProxy(Firewall.GetHost(), Firewall.GetPort());
          bProxySet = true;
          // With no firewall user, the process's default credentials are given to the proxy.
          if (!(Firewall.GetUser() == null || Firewall.GetUser().Length == 0)) oReq.Proxy.Credentials = new System.Net.NetworkCredential(Firewall.GetUser(), Firewall.GetPassword());
          else oReq.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
          break;
        case 0:
            break;
        default:
          throw new ApiException(118, "Only HTTP/NTLM/NEGOTIATE firewall tunnels are support with platform client.");
        }
      }
      // With auto-detect off and an empty server, Proxy is left at the framework default.
      if (!bProxySet) {
        if (ProxySettings.IsAutoDetect()) oReq.Proxy = System.Net.WebProxy.GetDefaultProxy();
        else if (!StringUtil2.IsEmpty(ProxySettings.GetServer())) {
          oReq.Proxy = new System.Net.WebProxy(ProxySettings.GetServer(), ProxySettings.GetPort());
          if (!StringUtil2.IsEmpty(ProxySettings.GetUser())) oReq.Proxy.Credentials = new System.Net.NetworkCredential(ProxySettings.GetUser(), ProxySettings.GetPassword());
          else oReq.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
        }
      }
      // Start request
      IAsyncResult res = null;
      // The same flag serves both waits: the request-stream wait and, after the reset at 208, the
      // response wait.
      StateFlag resultEx = new StateFlag();
      if (hasBody) {
        System.IO.Stream oOut = null;
        System.Net.WebException streamError = null;
        try {
          res = oReq.BeginGetRequestStream(OnRequestCallback, resultEx);
          // The loop exits only once Signaled becomes true. CheckRequestState runs on each pass,
          // so it can end the wait by throwing.
          while (!resultEx.Signaled) {
            CheckRequestState(oReq);
            await YieldAsync();
          }
          oOut = oReq.EndGetRequestStream(res);
          // OnRequestStreamAsync receives null on success or the wrapped error on failure.
          // Exceptions other than WebException skip it and propagate unchanged.
          await OnRequestStreamAsync(null);
        } catch (System.Net.WebException atp) {
          streamError = atp;
        }
        if (streamError != null) {
          ApiException nw3 = new ApiException(streamError, 151, "Cannot get HTTP request stream: " + ApiException.GetMessage(streamError));
          await OnRequestStreamAsync(nw3);
          throw nw3;
        }
        System.IO.Stream oStreamSrc = oOut;
        try {
          // Send content
          System.IO.Stream ef = null;  
          bool bCloseSource = false;
          string sourceType = "";
          // With compression on, the compressed stream is the only content sent; PostData is not
          // written separately and the stream is always closed afterwards.
          if (PostDataCompression.IsEnabled()) {
            ef = await CompressPostDataAsync();
            bCloseSource = true;
            sourceType = "DeflateStream";
          } else {
            ef = UploadStream;
            bCloseSource = CloseStreamAfterTransfer;
            sourceType = "UploadStream";
            // AttachedFile is opened only when no UploadStream is set, and an IOException while
            // opening becomes error 151.
            if (ef == null && AttachedFile != null && AttachedFile.Length > 0) {
              try {
                ef = new System.IO.FileStream(AttachedFile, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                sourceType = "AttachedFile";
                bCloseSource = true;
              } catch (System.IO.IOException openError) {
                throw new ApiException(openError, 151, "Cannot open AttachedFile: " + ApiException.GetMessage(openError));
              }
            }
            // TotalBytes is the sum of both sources, e.g. 1000 bytes of PostData and a 5000-byte
            // stream give 6000.
            BytesUploaded = 0;
            TransferStats[0].TotalBytes = 0;
            if (PostData != null) TransferStats[0].TotalBytes = TransferStats[0].TotalBytes + PostData.Length;
            if (ef != null) TransferStats[0].TotalBytes = TransferStats[0].TotalBytes + ef.Length;
            // Start and end events use the same condition here and at 195, so they fire as a pair.
            if (TransferStats[0].TotalBytes > 0 || FireEmptyTransfers) FireStartTransfer(0);
            if (!(PostData == null)) {
              try {
                // PostData goes out in slices of at most 4096 bytes, e.g. 10000 bytes are sent as
                // 4096, 4096 and 1808, after which chunk is 0. Empty PostData writes nothing.
                int remaining = PostData.Length;
                int offset = 0;
                int chunk = System.Math.Min(remaining, 4096);
                while (chunk > 0) {
                  CheckRequestState(oReq);
                  oStreamSrc.Write(PostData, offset, chunk);
                  if (UploadSink != null) UploadSink.Write(PostData, offset, chunk);
                  BytesUploaded = BytesUploaded + chunk;
                  // This event receives the whole PostData array, while the stream loop at 187
                  // passes only the bytes just written.
                  await FireTransferAsync(0, BytesUploaded, PostData);
                  remaining = remaining - chunk;
                  offset += chunk;
                  chunk = System.Math.Min(remaining, 4096);
                }
              } catch (System.IO.IOException uploadError) {
                throw new ApiException(uploadError, 151, "Cannot upload data: " + ApiException.GetMessage(uploadError));
              }
            }
          }
          // If a filestream was specified, send that now
          if (!(ef == null)) {
            try {
              int count = 0;
              byte[] buffer = new byte[4096];
              while ((count = ef.Read(buffer, 0, buffer.Length)) > 0) {
                CheckRequestState(oReq);
                oStreamSrc.Write(buffer, 0, count);
                if (UploadSink != null) UploadSink.Write(buffer, 0, count);
                BytesUploaded = BytesUploaded + count;
                await FireTransferChunkAsync(0, BytesUploaded, buffer, 0, count);
              }
            } catch (System.IO.IOException uploadError) {
              throw new ApiException(uploadError, 151, "Cannot upload " + sourceType + ": " + ApiException.GetMessage(uploadError));
            } finally {
              // The source is closed only when this method owns it: the compressed stream, the
              // opened file, or UploadStream when CloseStreamAfterTransfer is set.
              if (bCloseSource) ef.Close();
            }
          }
          if (TransferStats[0].TotalBytes > 0 || FireEmptyTransfers) FireEndTransfer(0);
        } finally {
          // The request stream is disposed even when an upload step throws.
          if (oOut != null) oOut.Dispose();
        }
        oStreamSrc = null;
      } else {
        // A request without a body raises transfer events only when FireEmptyTransfers is set.
        if (FireEmptyTransfers) {
          FireStartTransfer(0);
          FireEndTransfer(0);
        }
      }
      int index = 0;
      string status = "";
      resultEx.Signaled = false;
      System.Net.HttpWebResponse response = null;
      ApiException responseError = null;
      // Get HTTP response
      try {
        res = oReq.BeginGetResponse(OnRequestCallback, resultEx);
        while (!resultEx.Signaled) {
          CheckRequestState(oReq);
          await YieldAsync();
        }
        response = (System.Net.HttpWebResponse)oReq.EndGetResponse(res);
      } catch (System.Net.WebException bad) {
        // A WebException that carries a response, such as an error status, is handled as a normal
        // response so its status and body are still read. Only failures without a response become
        // error 151.
        if (bad.Response != null) response = (System.Net.HttpWebResponse)bad.Response;
        else responseError = new ApiException(bad, 151, "Cannot retrieve HTTP response: " + ApiException.GetMessage(bad));
      } catch (ApiException apiError) {
        responseError = apiError;
      } catch (Exception otherError) {
        responseError = new ApiException(otherError, 151, "Cannot retrieve HTTP response: " + ApiException.GetMessage(otherError));
      }
      // A body-less request had no request-stream phase, so OnRequestStreamAsync is called here,
      // with any response error.
      if (!hasBody) {
        await OnRequestStreamAsync(responseError);
      }
      if (responseError != null) throw responseError;
      System.Net.HttpWebResponse oRes = response;
      // Read response 
      try {
        index = (int)oRes.StatusCode;
        status = oRes.StatusDescription;
        OnStatus(GetHttpVersion(), index, status);
        // The version in StatusLine comes from GetHttpVersion, not from the response.
        StatusLine = "HTTP/" + GetHttpVersion() + " " + index + " " + status;
        headers.Clear();
        ResponseHeaderBuffer.Reset();
        // A header with several values yields one "Name: value\r\n" line and one OnHeader call per
        // value, encoded with ResponseCharset.
        foreach (string headerName in oRes.Headers.Keys) {
          string[] headerValues = oRes.Headers.GetValues(headerName);
          for (int i=0;i<headerValues.Length;i++) {
            string it = headerValues[i];
            ResponseHeaderBuffer.Append(StringUtil2.GetBytes(headerName + ": " + it + "\r\n", ResponseCharset.GetEncoding()));
            OnHeader(headerName, it);
          }
        }
        try {
          Exception readError = null;
          try {
            System.IO.Stream sIn = oRes.GetResponseStream();
            try {
              ResetResponseState();
              ResponseSink.Reset();
              // Mode 2 feeds the parser and opens a response file only when ResponseFile is
              // non-empty; mode 1 stores raw bytes in ResponseSink.
              if (IsParsingResponse()) {
                ResponseMode = 2;
                if (!(ResponseFile == null || ResponseFile.Length == 0)) {
                  OpenResponseTarget(CreateResponseTarget());
                }
              } else {
                ResponseMode = 1;
              }
              int count = 0;
              byte[] buffer = new byte[4096];
              FireStartTransfer(1);
              while ((count = sIn.Read(buffer, 0, buffer.Length)) > 0) {
                CheckRequestState(oReq);
                // Increment byte count
                BytesDownloaded = BytesDownloaded + count;
                TotalBytesReceived = TotalBytesReceived + count;
                if (ResponseMode == 1) {
                  // ContentLimit caps stored bytes, e.g. a limit of 5000 with 4096 already read
                  // and a 4096-byte chunk stores 904. Later chunks compute a negative count and
                  // store nothing, while BytesDownloaded still counts every byte read.
                  if (ContentLimit > 0) count = System.Math.Min(count, (int)(ContentLimit - (BytesDownloaded - count)));
                  if (count>0) ResponseSink.Write(buffer, 0, count);
                  await FireTransferAsync(1, BytesDownloaded, StringUtil2.Copy(buffer, 0, count));
                } else if (ResponseMode == 2) {
                  try {
                    await ProcessResponseDataAsync(buffer, 0, count, CharsetHolder.EmptyBuffer);
                    await FireTransferAsync(1, BytesDownloaded, CharsetHolder.EmptyBuffer);
                  } catch (ApiException e) {
                    // After a parse error, mode 0 makes the rest of the body be read and counted
                    // but neither parsed nor stored.
                    ResponseMode = 0;
                    OnParseError(e);
                    RecordError(e);
                  }
                }
              }
              FireEndTransfer(1);
            } finally {
              if (sIn != null) sIn.Dispose();
            }
            await OnTransferCompleteAsync(null);
          } catch (Exception arp) {
            readError = arp;
          }
          if (readError != null) {
            ApiException nw1 = new ApiException(readError, 163, "HTTP protocol error. Cannot read reply: " + ApiException.GetMessage(readError));
            await OnTransferCompleteAsync(nw1);
            throw nw1;
          }
        } finally {
          // CleanupResponse runs whether or not reading succeeded, and before the response is
          // disposed.
          CleanupResponse();
        }
      } finally {
        if (oRes != null) oRes.Dispose();
      }
      oRes = null;
    }
    /// <summary>Sends the request with the client that matches the configured HTTP version.</summary>
    protected async Task DispatchRequestAsync(string method, bool hasBody) {
      // The version is validated before anything is logged or any state changes.
      ValidateHttpVersion(RequestHttpVersion);
      Log("HTTP Method: " + method, "Info");
      Log("HTTP Version: " + RequestHttpVersion, "Info");
      // Set http version
      ActiveHttpVersion = RequestHttpVersion;
      // Previous response text is cleared unless PreservesResponse asks to keep it.
      if (!PreservesResponse()) SetResponseText("");
      LogDetail("UsePlatformHTTPClient: " + UsePlatformHttpClient, "Info");
      LogDetail("UseInternalSecurityAPI: " + (RequestHttpVersion.Equals("3.0") || UsesInternalSecurityApi()), "Info");
      // Only the exact strings "2.0" and "3.0" are matched; every other version goes to the socket
      // client.
      if (RequestHttpVersion.Equals("2.0")) {
        await SendPlatformRequestAsync(method, hasBody);
        return;
      }
      if (RequestHttpVersion.Equals("3.0")) {
        await SendInternalRequestAsync(method, hasBody);
        return;
      }
      await SendSocketRequestAsync(method, hasBody);
    }
    
  }
}
