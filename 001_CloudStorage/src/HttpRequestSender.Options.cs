/*
 * Routes each named advanced setting to the field, property or helper object that stores it,
 * through one long if/else chain in HttpOptionAsync where the first matching name wins. A read
 * converts the current value to text. A write parses the request's value as bool, int, long or
 * string, stores it and returns an empty string. Many settings live in collaborators rather than
 * on this class: proxy values in ProxyInfo, Kerberos values in frl, HTTP/2 tuning in Http2Session,
 * codec switches in ContentCodec and QUIC logging in Http3Session. Unmatched names, and read-only
 * names sent as writes, are not caught by their own branch; they run down the chain to the final
 * else, which hands them to qL or Http3Session.
 */
using System;
using System.Security;

namespace CloudStorage
{
    internal partial class HttpRequestSender : FormUploader
    {
        /// <summary>
        /// Reads or sets one named advanced setting. If v.a() is true it is a read and returns the
        /// value as text; otherwise it is a write and returns "". Names not matched here go on to
        /// the general handler qL, or to Http3Session for the HTTP/3 TLS names.
        /// </summary>
        private async System.Threading.Tasks.Task<string> HttpOptionAsync(CommandRequest v)
        {
			// Branch order matters because the first name that matches wins. A request matching no
			// branch reaches the final else instead of failing here.
			if (v.Matches("UsePlatformHTTPClient"))
			{
				if (v.IsQuery())
				{
					 // Boolean reads use .NET's bool.ToString(), so callers see "True" or "False"
					 // with a capital letter.
					 return this.tt().ToString();
				}
				this.iM(v.GetBool());
				return "";
			}
			else if (v.Matches("HttpVersion"))
			{
				if (v.IsQuery())
				{
					 return this.tQ();
				}
				this.ia(v.GetValue());
				return "";
			}
			else if (v.Matches("UseChunkedEncoding"))
			{
				if (v.IsQuery())
				{
					 return this.ChunkedTransfer.ToString();
				}
				this.iL(v.GetBool());
				return "";
			}
			else if (v.Matches("IgnoreInvalidChunkHeaders"))
			{
				return "";
			}
			else if (v.Matches("AllowHTTPCompression"))
			{
				if (v.IsQuery())
				{
					 return this.eY().ToString();
				}
				this.iP(v.GetBool());
				return "";
			}
			else if (v.Matches("UserAgent"))
			{
				if (v.IsQuery())
				{
					 return this.er();
				}
				this.id(v.GetValue());
				return "";
			}
			else if (v.Matches("Authorization"))
			{
				if (v.IsQuery())
				{
					// Before the stored value is returned, the read blocks synchronously on
					// iq(false) through AsyncHelper.RunSync. The async method therefore stalls its
					// caller for however long iq takes.
					AsyncHelper.RunSync(this.iq(false));
					return this.GetAuthorizationValue();
				}
				this.SetAuthorizationValue(v.GetValue());
				return "";
			}
			else if (v.Matches("AuthorizationString"))
			{
				if (v.IsQuery())
				{
					// This blocks on iq(false) the same way the Authorization read does, but
					// returns e() rather than GetAuthorizationValue().
					AsyncHelper.RunSync(this.iq(false));
					return this.e();
				}
				this.q(v.GetValue());
				return "";
			}
			else if (v.Matches("TransferredDataLimit") || v.Matches("MaxTransferredData"))
			{
				if (v.IsQuery())
				{
					 // TransferredDataLimit and MaxTransferredData are two names for the same
					 // MaxResponseSize property, so a write through either name changes what both
					 // names read.
					 return this.MaxResponseSize.ToString();
				}
				this.MaxResponseSize = v.GetLong();
				return "";
			}
			else if (v.Matches("TransferredData") && v.IsQuery())
			{
				// Only reads reach this branch. A write named TransferredData fails the condition
				// and continues down the chain to the final else, and the same holds for the other
				// query-only names below.
				return StringUtil2.GetUtf8String(this.GetResponseBytes());
			}
			else if (v.Matches("ResetTransferredData") && v.IsQuery())
			{
				// Although it is a query, this read has the side effect of calling to(), and it
				// returns an empty string rather than a value.
				this.to();
				return "";
			}
			else if (v.Matches("TransferredHeaders") && v.IsQuery())
			{
				return this.tL();
			}
			else if (v.Matches("StatusLine") && v.IsQuery())
			{
				return this.ReadStatusLine();
			}
			else if (v.Matches("TransferredRequest"))
			{
				if (v.IsQuery())
				{
					 // A null from em() is turned into an empty string, so callers never receive
					 // null for this name.
					 return this.em() ?? "";
				}
				// The value is compared with "On" without regard to case. "on" or "ON" passes
				// true, while any other text, such as "yes" or "1", passes false.
				this.Lz(StringUtil2.EqualsIgnoreCase(v.GetValue(), "On"));
				return "";
			}
			else if (v.Matches("SentHeaders") && v.IsQuery())
			{
				// When c is null this returns an empty string. Otherwise c is decoded as UTF-8 and
				// passed to C together with eI, the value stored under SecureHeaderFields.
				return this.c == null ? "" : this.C(StringUtil2.GetUtf8String(this.c), this.eI);
			}
			else if (v.Matches("SecureHeaderFields"))
			{
				if (v.IsQuery())
				{
					 return this.eI;
				}
				// This stores the text that the SentHeaders read passes to C along with the sent
				// header bytes.
				this.eI = v.GetValue();
				return "";
			}
			else if (v.Matches("ReturnedContentType") && v.IsQuery())
			{
				return this.ek();
			}
			else if (v.Matches("KeepAlive"))
			{
				if (v.IsQuery())
				{
					 return this.AQ().ToString();
				}
				this.AA(v.GetBool());
				return "";
			}
			else if (v.Matches("ProxyAuthScheme"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetAuthScheme().ToString();
				}
				this.ProxyInfo.SetAuthScheme(v.GetInt());
				return "";
			}
			else if (v.Matches("ProxyAuthorization"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetAuthorization();
				}
				this.ProxyInfo.SetAuthorization(v.GetValue());
				return "";
			}
			else if (v.Matches("ProxyPassword"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetProxyPassword();
				}
				this.ProxyInfo.SetPassword(v.GetValue());
				return "";
			}
			else if (v.Matches("ProxyUser"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetProxyUser();
				}
				this.ProxyInfo.SetUser(v.GetValue());
				return "";
			}
			else if (v.Matches("ProxyServer"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetProxyServer();
				}
				this.ProxyInfo.SetServer(v.GetValue());
				return "";
			}
			else if (v.Matches("ProxyPort"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetProxyPort().ToString();
				}
				this.ProxyInfo.SetPort(v.GetInt());
				return "";
			}
			else if (v.Matches("ProxySSL"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetSslMode().ToString();
				}
				this.ProxyInfo.SetSslMode(v.GetInt());
				return "";
			}
			else if (v.Matches("ProxyKerberosSPN"))
			{
				if (v.IsQuery())
				{
					 return this.ProxyInfo.GetServicePrincipal();
				}
				this.ProxyInfo.SetServicePrincipal(v.GetValue());
				return "";
			}
			else if (v.Matches("IfModifiedSince"))
			{
				if (v.IsQuery())
				{
					 return this.eZ();
				}
				this.iV(v.GetValue());
				return "";
			}
			else if (v.Matches("LocalFile"))
			{
				if (v.IsQuery())
				{
					 return this.M();
				}
				this.a(v.GetValue());
				return "";
			}
			else if (v.Matches("MaxHTTPCookies"))
			{
				if (v.IsQuery())
				{
					 return this.fqx.ToString();
				}
				this.fqx = v.GetInt();
				return "";
			}
			else if (v.Matches("MaxHeaders"))
			{
				if (v.IsQuery())
				{
					 return this.fqy.ToString();
				}
				this.fqy = v.GetInt();
				return "";
			}
			else if (v.Matches("AcceptEncoding"))
			{
				if (v.IsQuery())
				{
					 // A null fpi is read back as an empty string.
					 return this.fpi ?? "";
				}
				this.fpi = v.GetValue();
				return "";
			}
			else if (v.Matches("EncodeURL"))
			{
				if (v.IsQuery())
				{
					 return this.ea().ToString();
				}
				this.iE(v.GetBool());
				return "";
			}
			else if (v.Matches("EncodeQueryString"))
			{
				if (v.IsQuery())
				{
					 return this.fpc.ToString();
				}
				this.fpc = v.GetBool();
				return "";
			}
			else if (v.Matches("EncodeRedirectLocation"))
			{
				if (v.IsQuery())
				{
					 return this.A.ToString();
				}
				this.A = v.GetBool();
				return "";
			}
			else if (v.Matches("GetOn302Redirect"))
			{
				if (v.IsQuery())
				{
					 return this.fpd.ToString();
				}
				this.fpd = v.GetBool();
				return "";
			}
			else if (v.Matches("AbsoluteURI"))
			{
				if (v.IsQuery())
				{
					 return this.frb.ToString();
				}
				this.frb = v.GetBool();
				return "";
			}
			else if (v.Matches("AuthenticateAfterHeader"))
			{
				if (v.IsQuery())
				{
					 // AuthenticateAfterHeader keeps no field of its own; it is stored as the
					 // negation of fpy. Writing true stores fpy = false, so a later read of
					 // PreAuthenticate returns "False".
					 return (!this.fpy).ToString();
				}
				this.fpy = !v.GetBool();
				return "";
			}
			else if (v.Matches("PreAuthenticate"))
			{
				if (v.IsQuery())
				{
					 // This reads the same fpy field that AuthenticateAfterHeader stores inverted,
					 // so each setting always reads as the opposite of the other.
					 return this.fpy.ToString();
				}
				this.fpy = v.GetBool();
				return "";
			}
			else if (v.Matches("Append"))
			{
				if (v.IsQuery())
				{
					 return this.fps.ToString();
				}
				this.fps = v.GetBool();
				return "";
			}
			else if (v.Matches("PostDataAfterNegotiate"))
			{
				if (v.IsQuery())
				{
					 return this.fpz.ToString();
				}
				this.fpz = v.GetBool();
				return "";
			}
			else if (v.Matches("DontClearCookiesOnUrlChange"))
			{
				if (v.IsQuery())
				{
					 return this.fqa.ToString();
				}
				this.fqa = v.GetBool();
				return "";
			}
			else if (v.Matches("FollowRedirects"))
			{
				if (v.IsQuery())
				{
					 return this.GetRedirectLimit().ToString();
				}
				// FollowRedirects goes through the redirect-limit accessors. MaxRedirectAttempts
				// below is stored separately in frc, so setting one leaves the other unchanged.
				this.SetRedirectLimit(v.GetInt());
				return "";
			}
			else if (v.Matches("MaxRedirectAttempts"))
			{
				if (v.IsQuery())
				{
					 return this.frc.ToString();
				}
				this.frc = v.GetInt();
				return "";
			}
			else if (v.Matches("HttpCookies"))
			{
				if (v.IsQuery())
				{
					 return this.eM ?? "";
				}
				this.eM = v.GetValue();
				return "";
			}
			else if (v.Matches("BytesTransferred") && v.IsQuery())
			{
				return this.fon.ToString();
			}
			else if (v.Matches("ChunkSize"))
			{
				if (v.IsQuery())
				{
					 return this.frd.ToString();
				}
				this.frd = v.GetInt();
				// The chunk size is stored in frd and also pushed to Http2Session, so later changes must
				// keep the two in step.
				this.Http2Session.x(this.frd);
				return "";
			}
			else if (v.Matches("AllowIdenticalRedirectURL"))
			{
				if (v.IsQuery())
				{
					 return this.frf.ToString();
				}
				this.frf = v.GetBool();
				return "";
			}
			else if (v.Matches("ProxyAuthenticateAfterHeader"))
			{
				if (v.IsQuery())
				{
					 // As with AuthenticateAfterHeader, this is stored inverted in fqb: writing
					 // true stores false.
					 return (!this.fqb).ToString();
				}
				this.fqb = !v.GetBool();
				return "";
			}
			else if (v.Matches("SpnegoSecurityData"))
			{
				// Only a write whose value equals "kerberos", compared without regard to case,
				// awaits tS. Every read, and every write with any other value, awaits tV instead,
				// and that result is returned rather than an empty string.
				if (!v.IsQuery() && StringUtil2.EqualsIgnoreCase(v.GetValue(), "kerberos"))
				{
					return await this.tS();
				}
				return await this.tV();
			}
			else if (v.Matches("OtherHeaders"))
			{
				if (v.IsQuery())
				{
					 return this.GetOtherHeaders() ?? "";
				}
				this.SetOtherHeaders(v.GetValue());
				return "";
			}
			else if (v.Matches("KerberosToken") && !v.IsQuery())
			{
				// This is a write-only branch. It selects auth scheme 2 and stores a Negotiate
				// header value: token "abc" becomes "Negotiate abc". A read of KerberosToken fails
				// the condition and goes on to the final else.
				this.SelectAuthScheme(2);
				this.SetAuthorizationValue("Negotiate " + v.GetValue());
				return "";
			}
			else if (v.Matches("NegotiatedHTTPVersion") && v.IsQuery())
			{
				return this.X;
			}
			else if (v.Matches("LogLevel"))
			{
				if (v.IsQuery())
				{
					 return this.y().ToString();
				}
				this.y(v.GetInt());
				return "";
			}
			else if (v.Matches("AllowNTLMFallback"))
			{
				if (v.IsQuery())
				{
					 return this.frh.ToString();
				}
				this.frh = v.GetBool();
				return "";
			}
			else if (v.Matches("AllowHTTPFallback"))
			{
				if (v.IsQuery())
				{
					 return this.fri.ToString();
				}
				this.fri = v.GetBool();
				return "";
			}
			else if (v.Matches("HTTP2HeadersWithoutIndexing"))
			{
				if (v.IsQuery())
				{
					 return this.Http2Session.T();
				}
				this.Http2Session.g(v.GetValue());
				return "";
			}
			else if (v.Matches("UseInternalKerberos"))
			{
				if (v.IsQuery())
				{
					 return this.frk.ToString();
				}
				this.frk = v.GetBool();
				return "";
			}
			else if (v.Matches("KerberosKeytabFile"))
			{
				// Both reads and writes of this name are handed unchanged to frl.G, and its result
				// is returned as it is.
				return await this.frl.G(v);
			}
			else if (v.Matches("KerberosEncryptionTypes"))
			{
				return await this.frl.G(v);
			}
			else if (v.Matches("KerberosUseTCP"))
			{
				if (v.IsQuery())
				{
					 return this.frl.GetUseTcp().ToString();
				}
				this.frl.SetUseTcp(v.GetBool());
				return "";
			}
			else if (v.Matches("KerberosCredentialsCacheFile"))
			{
				if (v.IsQuery())
				{
					 return this.frl.GetCacheFile();
				}
				this.frl.SetCacheFile(v.GetValue());
				return "";
			}
			else if (v.Matches("KerberosTGSKDCHost"))
			{
				if (v.IsQuery())
				{
					 return this.frl.GetTgsKdcHost();
				}
				this.frl.SetTgsKdcHost(v.GetValue());
				return "";
			}
			else if (v.Matches("KerberosTGSKDCPort"))
			{
				if (v.IsQuery())
				{
					 return this.frl.GetTgsKdcPort().ToString();
				}
				this.frl.SetTgsKdcPort(v.GetInt());
				return "";
			}
			else if (v.Matches("KerberosTGSRealm") || v.Matches("KerberosServiceRealm"))
			{
				if (v.IsQuery())
				{
					 // KerberosTGSRealm and KerberosServiceRealm share one realm in frl, so a
					 // write through either name changes what both names read.
					 return this.frl.GetRealm();
				}
				this.frl.SetRealm(v.GetValue());
				return "";
			}
			else if (v.Matches("KerberosKDCPort"))
			{
				if (v.IsQuery())
				{
					 return this.frl.GetKdcPort().ToString();
				}
				this.frl.SetKdcPort(v.GetInt());
				return "";
			}
			else if (v.Matches("KerberosAutoRefreshToken"))
			{
				if (v.IsQuery())
				{
					 return this.frl.HasAutoRefreshToken().ToString();
				}
				this.frl.SetAutoRefresh(v.GetBool());
				return "";
			}
			else if (v.Matches("KerberosMaxAuthRetryCount"))
			{
				if (v.IsQuery())
				{
					 return this.frl.GetMaxAuthRetries().ToString();
				}
				this.frl.SetMaxAuthRetries(v.GetInt());
				return "";
			}
			else if (v.Matches("KerberosGSSChecksum"))
			{
				if (v.IsQuery())
				{
					// The read passes the bare key to frl.J and returns whatever text J produces.
					return await frl.J("GSSChecksum");
				}
				// A write sends "key=value" text to J and does not return here. Control leaves the
				// if/else chain and reaches the final return of an empty string.
				await frl.J("GSSChecksum=" + v.GetValue());
			}
			else if (v.Matches("KerberosIncludePAC"))
			{
				if (v.IsQuery())
				{
					return await frl.J("IncludePAC");
				}
				// Before the value is sent, this write forces UseInternalKerberos (frk) and
				// KerberosUseTCP on. It does so even when the value written is false.
				this.frk = true;
				this.frl.SetUseTcp(true);
				// The bool is concatenated as text, so writing false sends "IncludePAC=False".
				await frl.J("IncludePAC=" + v.GetBool());
			}
			else if (v.Matches("KerberosIntermediateTGSCount"))
			{
				if (v.IsQuery())
				{
					return await frl.J("IntermediateTGSCount");
				}
				// The int is appended as decimal text; for example, 2 gives
				// "IntermediateTGSCount=2".
				await frl.J("IntermediateTGSCount=" + v.GetInt());
			}
			else if (v.Matches("KerberosIntermediateTGSKDCHosts"))
			{
				if (v.IsQuery())
				{
					return await frl.J("IntermediateTGSKDCHosts");
				}
				await frl.J("IntermediateTGSKDCHosts=" + v.GetValue());
			}
			else if (v.Matches("KerberosIntermediateTGSKDCPorts"))
			{
				if (v.IsQuery())
				{
					return await frl.J("IntermediateTGSKDCPorts");
				}
				// GetInt means this write sends a single port number, for example
				// "IntermediateTGSKDCPorts=88".
				await frl.J("IntermediateTGSKDCPorts=" + v.GetInt());
			}
			else if (v.Matches("KerberosIntermediateTGSRealms"))
			{
				if (v.IsQuery())
				{
					return await frl.J("IntermediateTGSRealms");
				}
				await frl.J("IntermediateTGSRealms=" + v.GetValue());
			}
			else if (v.Matches("RetryErrorCodes"))
			{
				if (v.IsQuery())
				{
					 return this.frm;
				}
				this.frm = v.GetValue();
				return "";
			}
			else if (v.Matches("UseIDNs"))
			{
				if (v.IsQuery())
				{
					 return this.fot.ToString();
				}
				this.fot = v.GetBool();
				return "";
			}
			else if (v.Matches("PreserveConnection"))
			{
				if (v.IsQuery())
				{
					 return this.B.ToString();
				}
				this.B = v.GetBool();
				return "";
			}
			else if (v.Matches("FireTransferForProxyAuthErrors"))
			{
				if (v.IsQuery())
				{
					 return this.fov.ToString();
				}
				this.fov = v.GetBool();
				return "";
			}
			else if (v.Matches("AlwaysFireStartTransfer"))
			{
				if (v.IsQuery())
				{
					 return this.AlwaysFireTransferEvents.ToString();
				}
				this.AlwaysFireTransferEvents = v.GetBool();
				return "";
			}
			else if (v.Matches("UsePlatformDeflate"))
			{
				if (v.IsQuery())
				{
					 return this.ContentCodec.e().ToString();
				}
				this.ContentCodec.C(v.GetBool());
				return "";
			}
			else if (v.Matches("CompressHTTPRequest"))
			{
				if (v.IsQuery())
				{
					 return this.ContentCodec.J().ToString();
				}
				this.ContentCodec.U(v.GetBool());
				return "";
			}
			else if (v.Matches("CalculateAuthorization"))
			{
				if (v.IsQuery())
				{
					 return this.calculateAuthorization.ToString();
				}
				this.calculateAuthorization = v.GetBool();
				return "";
			}
			else if (v.Matches("InBufferSize"))
			{
				if (!v.IsQuery())
				{
					// On a write, fqt is first grown with EnsureCapacity to the requested size.
					// Reads and writes then both continue to qL, so the general handler also
					// processes the name.
					this.fqt.EnsureCapacity(v.GetInt());
				}
				return await this.qL(v);
			}
			else if (v.Matches("HTTP2LocalWindowSize"))
			{
				if (v.IsQuery())
				{
					 return this.Http2Session.q().ToString();
				}
				this.Http2Session.b(v.GetInt());
				return "";
			}
			else if (v.Matches("ReuseDigest"))
			{
				if (v.IsQuery())
				{
					 return this.fqc.ToString();
				}
				this.fqc = v.GetBool();
				return "";
			}
			else if (v.Matches("HTTP2KeepaliveInterval"))
			{
				if (v.IsQuery())
				{
					 return this.Http2Session.b().ToString();
				}
				this.Http2Session.e(v.GetInt());
				return "";
			}
			else if (v.Matches("FallBackToHttpProxy"))
			{
				if (v.IsQuery())
				{
					 return this.L.ToString();
				}
				this.L = v.GetBool();
				return "";
			}
			else if (v.Matches("Http3EnableQUICLogs"))
			{
				// This throws error 702 when Http3Session is null, on reads as well as writes.
				if (this.Http3Session == null)
				{
					throw new ApiException(702, "Please set HTTPVersion to 3 before using the feature.");
				}
				if (v.IsQuery())
				{
					 return this.Http3Session.e().ToString();
				}
				this.Http3Session.K(v.GetBool());
				return "";
			}
			else if (v.Matches("UseProxyAutoConfigURL"))
			{
				if (v.IsQuery())
				{
					 return this.pd.ToString();
				}
				this.pd = v.GetBool();
				return "";
			}
			else
			{
				// The SSLNegotiated* names go to Http3Session only when HttpVersion is exactly "3.0". In every
				// other case, including those names under other versions, they go to qL.
				if (!this.HttpVersion.Equals("3.0") || (!v.Matches("SSLNegotiatedVersion") && !v.Matches("SSLNegotiatedCipher") && !v.Matches("SSLNegotiatedCipherEncAlg") && !v.Matches("SSLNegotiatedCipherSuite") && !v.Matches("SSLNegotiatedKeySize") && !v.Matches("SSLNegotiatedKeyExchange") && !v.Matches("SSLNegotiatedKeyExchangeSize")))
				{
					return await this.qL(v);
				}
				return await this.Http3Session.D(v);
			}
			// The only paths that reach this line are the six Kerberos write branches above that
			// call frl.J without returning.
			return "";
		}

	}
}
