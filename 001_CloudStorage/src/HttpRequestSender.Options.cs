using System;
using System.Security;

namespace CloudStorage
{
    internal partial class HttpRequestSender : FormUploader
    {
        /// <summary>
        /// Reads or sets one named advanced setting. If v.a() is true it is a read and returns the
        /// value as text; otherwise it is a write and returns "". Names not matched here go on to
        /// the general handler qL, or to fqg for the HTTP/3 TLS names.
        /// </summary>
        private async System.Threading.Tasks.Task<string> HttpOptionAsync(CommandRequest v)
        {
			if (v.H("UsePlatformHTTPClient"))
			{
				if (v.a())
				{
					 return this.tt().ToString();
				}
				this.iM(v.T());
				return "";
			}
			else if (v.H("HttpVersion"))
			{
				if (v.a())
				{
					 return this.tQ();
				}
				this.ia(v.e());
				return "";
			}
			else if (v.H("UseChunkedEncoding"))
			{
				if (v.a())
				{
					 return this.fos.ToString();
				}
				this.iL(v.T());
				return "";
			}
			else if (v.H("IgnoreInvalidChunkHeaders"))
			{
				// This name is accepted but has no effect. Reads and writes both return "".
				return "";
			}
			else if (v.H("AllowHTTPCompression"))
			{
				if (v.a())
				{
					 return this.eY().ToString();
				}
				this.iP(v.T());
				return "";
			}
			else if (v.H("UserAgent"))
			{
				if (v.a())
				{
					 return this.er();
				}
				this.id(v.e());
				return "";
			}
			else if (v.H("Authorization"))
			{
				if (v.a())
				{
					// The pending iq(false) call is waited on before the value is read.
					AsyncHelper.J(this.iq(false));
					return this.dy();
				}
				this.GB(v.e());
				return "";
			}
			else if (v.H("AuthorizationString"))
			{
				if (v.a())
				{
					// The same wait as for Authorization is done before this read.
					AsyncHelper.J(this.iq(false));
					return this.e();
				}
				this.q(v.e());
				return "";
			}
			else if (v.H("TransferredDataLimit") || v.H("MaxTransferredData"))
			{
				if (v.a())
				{
					 return this.fqp.ToString();
				}
				this.fqp = v.K();
				return "";
			}
			else if (v.H("TransferredData") && v.a())
			{
				return StringUtil2.Vb(this.tb());
			}
			else if (v.H("ResetTransferredData") && v.a())
			{
				this.to();
				return "";
			}
			else if (v.H("TransferredHeaders") && v.a())
			{
				return this.tL();
			}
			else if (v.H("StatusLine") && v.a())
			{
				return this.te();
			}
			else if (v.H("TransferredRequest"))
			{
				if (v.a())
				{
					 return this.em() ?? "";
				}
				// The flag is set only when the value matches "On" according to StringUtil2.my.
				this.Lz(StringUtil2.my(v.U(), "On"));
				return "";
			}
			else if (v.H("SentHeaders") && v.a())
			{
				// This returns "" when c is null; otherwise c is formatted together with the
				// SecureHeaderFields list in eI.
				return this.c == null ? "" : this.C(StringUtil2.Vb(this.c), this.eI);
			}
			else if (v.H("SecureHeaderFields"))
			{
				if (v.a())
				{
					 return this.eI;
				}
				this.eI = v.U();
				return "";
			}
			else if (v.H("ReturnedContentType") && v.a())
			{
				return this.ek();
			}
			else if (v.H("KeepAlive"))
			{
				if (v.a())
				{
					 return this.AQ().ToString();
				}
				this.AA(v.T());
				return "";
			}
			else if (v.H("ProxyAuthScheme"))
			{
				if (v.a())
				{
					 return this.fqv.v().ToString();
				}
				this.fqv.I(v.J());
				return "";
			}
			else if (v.H("ProxyAuthorization"))
			{
				if (v.a())
				{
					 return this.fqv.a();
				}
				this.fqv.T(v.e());
				return "";
			}
			else if (v.H("ProxyPassword"))
			{
				if (v.a())
				{
					 return this.fqv.q();
				}
				this.fqv.W(v.e());
				return "";
			}
			else if (v.H("ProxyUser"))
			{
				if (v.a())
				{
					 return this.fqv.o();
				}
				this.fqv.M(v.e());
				return "";
			}
			else if (v.H("ProxyServer"))
			{
				if (v.a())
				{
					 return this.fqv.D();
				}
				this.fqv.Y(v.e());
				return "";
			}
			else if (v.H("ProxyPort"))
			{
				if (v.a())
				{
					 return this.fqv.l().ToString();
				}
				this.fqv.p(v.J());
				return "";
			}
			else if (v.H("ProxySSL"))
			{
				if (v.a())
				{
					 return this.fqv.U().ToString();
				}
				this.fqv.x(v.J());
				return "";
			}
			else if (v.H("ProxyKerberosSPN"))
			{
				if (v.a())
				{
					 return this.fqv.T();
				}
				this.fqv.q(v.e());
				return "";
			}
			else if (v.H("IfModifiedSince"))
			{
				if (v.a())
				{
					 return this.eZ();
				}
				this.iV(v.U());
				return "";
			}
			else if (v.H("LocalFile"))
			{
				if (v.a())
				{
					 return this.M();
				}
				((FormUploader)this).a(v.U());
				return "";
			}
			else if (v.H("MaxHTTPCookies"))
			{
				if (v.a())
				{
					 return this.fqx.ToString();
				}
				this.fqx = v.J();
				return "";
			}
			else if (v.H("MaxHeaders"))
			{
				if (v.a())
				{
					 return this.fqy.ToString();
				}
				this.fqy = v.J();
				return "";
			}
			else if (v.H("AcceptEncoding"))
			{
				if (v.a())
				{
					 return this.fpi ?? "";
				}
				this.fpi = v.e();
				return "";
			}
			else if (v.H("EncodeURL"))
			{
				if (v.a())
				{
					 return this.ea().ToString();
				}
				this.iE(v.T());
				return "";
			}
			else if (v.H("EncodeQueryString"))
			{
				if (v.a())
				{
					 return this.fpc.ToString();
				}
				this.fpc = v.T();
				return "";
			}
			else if (v.H("EncodeRedirectLocation"))
			{
				if (v.a())
				{
					 return this.A.ToString();
				}
				this.A = v.T();
				return "";
			}
			else if (v.H("GetOn302Redirect"))
			{
				if (v.a())
				{
					 return this.fpd.ToString();
				}
				this.fpd = v.T();
				return "";
			}
			else if (v.H("AbsoluteURI"))
			{
				if (v.a())
				{
					 return this.frb.ToString();
				}
				this.frb = v.T();
				return "";
			}
			else if (v.H("AuthenticateAfterHeader"))
			{
				// This is stored inverted in fpy, the same field PreAuthenticate uses. Setting
				// either name changes what the other reports.
				if (v.a())
				{
					 return (!this.fpy).ToString();
				}
				// The stored value is inverted, so writing True here makes PreAuthenticate read
				// False.
				this.fpy = !v.T();
				return "";
			}
			else if (v.H("PreAuthenticate"))
			{
				if (v.a())
				{
					 return this.fpy.ToString();
				}
				this.fpy = v.T();
				return "";
			}
			else if (v.H("Append"))
			{
				if (v.a())
				{
					 return this.fps.ToString();
				}
				this.fps = v.T();
				return "";
			}
			else if (v.H("PostDataAfterNegotiate"))
			{
				if (v.a())
				{
					 return this.fpz.ToString();
				}
				this.fpz = v.T();
				return "";
			}
			else if (v.H("DontClearCookiesOnUrlChange"))
			{
				if (v.a())
				{
					 return this.fqa.ToString();
				}
				this.fqa = v.T();
				return "";
			}
			else if (v.H("FollowRedirects"))
			{
				if (v.a())
				{
					 return this.tX().ToString();
				}
				this.iS(v.J());
				return "";
			}
			else if (v.H("MaxRedirectAttempts"))
			{
				if (v.a())
				{
					 return this.frc.ToString();
				}
				this.frc = v.J();
				return "";
			}
			else if (v.H("HttpCookies"))
			{
				if (v.a())
				{
					 return this.eM ?? "";
				}
				this.eM = v.e();
				return "";
			}
			else if (v.H("BytesTransferred") && v.a())
			{
				return this.fon.ToString();
			}
			else if (v.H("ChunkSize"))
			{
				if (v.a())
				{
					 return this.frd.ToString();
				}
				this.frd = v.J();
				// The chunk size is stored in frd and also pushed to fqf, so later changes must
				// keep the two in step.
				this.fqf.x(this.frd);
				return "";
			}
			else if (v.H("AllowIdenticalRedirectURL"))
			{
				if (v.a())
				{
					 return this.frf.ToString();
				}
				this.frf = v.T();
				return "";
			}
			else if (v.H("ProxyAuthenticateAfterHeader"))
			{
				if (v.a())
				{
					 // This is stored inverted in fqb; a read returns the negation.
					 return (!this.fqb).ToString();
				}
				this.fqb = !v.T();
				return "";
			}
			else if (v.H("SpnegoSecurityData"))
			{
				// Only a write whose value matches "kerberos" goes to tS. Reads and all other
				// values go to tV.
				if (!v.a() && StringUtil2.my(v.e(), "kerberos"))
				{
					return await this.tS();
				}
				return await this.tV();
			}
			else if (v.H("OtherHeaders"))
			{
				if (v.a())
				{
					 return this.GetOtherHeaders() ?? "";
				}
				this.SetOtherHeaders(v.e());
				return "";
			}
			else if (v.H("KerberosToken") && !v.a())
			{
				this.ig(2);
				this.GB("Negotiate " + v.U());
				return "";
			}
			else if (v.H("NegotiatedHTTPVersion") && v.a())
			{
				return this.X;
			}
			else if (v.H("LogLevel"))
			{
				if (v.a())
				{
					 return this.y().ToString();
				}
				this.y(v.J());
				return "";
			}
			else if (v.H("AllowNTLMFallback"))
			{
				if (v.a())
				{
					 return this.frh.ToString();
				}
				this.frh = v.T();
				return "";
			}
			else if (v.H("AllowHTTPFallback"))
			{
				if (v.a())
				{
					 return this.fri.ToString();
				}
				this.fri = v.T();
				return "";
			}
			else if (v.H("HTTP2HeadersWithoutIndexing"))
			{
				if (v.a())
				{
					 return this.fqf.T();
				}
				this.fqf.g(v.e());
				return "";
			}
			else if (v.H("UseInternalKerberos"))
			{
				if (v.a())
				{
					 return this.frk.ToString();
				}
				this.frk = v.T();
				return "";
			}
			else if (v.H("KerberosKeytabFile"))
			{
				// The keytab and encryption-type settings are handed whole to frl.G, for both
				// reads and writes.
				return await this.frl.G(v);
			}
			else if (v.H("KerberosEncryptionTypes"))
			{
				return await this.frl.G(v);
			}
			else if (v.H("KerberosUseTCP"))
			{
				if (v.a())
				{
					 return this.frl.g().ToString();
				}
				this.frl.M(v.T());
				return "";
			}
			else if (v.H("KerberosCredentialsCacheFile"))
			{
				if (v.a())
				{
					 return this.frl.e();
				}
				this.frl.Y(v.e());
				return "";
			}
			else if (v.H("KerberosTGSKDCHost"))
			{
				if (v.a())
				{
					 return this.frl.a();
				}
				this.frl.S(v.e());
				return "";
			}
			else if (v.H("KerberosTGSKDCPort"))
			{
				if (v.a())
				{
					 return this.frl.W().ToString();
				}
				this.frl.o(v.J());
				return "";
			}
			else if (v.H("KerberosTGSRealm") || v.H("KerberosServiceRealm"))
			{
				if (v.a())
				{
					 return this.frl.cj();
				}
				this.frl.K(v.e());
				return "";
			}
			else if (v.H("KerberosKDCPort"))
			{
				if (v.a())
				{
					 return this.frl.Y().ToString();
				}
				this.frl.U(v.J());
				return "";
			}
			else if (v.H("KerberosAutoRefreshToken"))
			{
				if (v.a())
				{
					 return this.frl.cc().ToString();
				}
				this.frl.T(v.T());
				return "";
			}
			else if (v.H("KerberosMaxAuthRetryCount"))
			{
				if (v.a())
				{
					 return this.frl.cf().ToString();
				}
				this.frl.g(v.J());
				return "";
			}
			else if (v.H("KerberosGSSChecksum"))
			{
				// These Kerberos options are passed to frl as "Name" to read or "Name=value" to
				// write. A write falls through to the final return "".
				if (v.a())
				{
					return await ((CharsetHolder)this.frl).J("GSSChecksum");
				}
				await ((CharsetHolder)this.frl).J("GSSChecksum=" + v.e());
			}
			else if (v.H("KerberosIncludePAC"))
			{
				if (v.a())
				{
					return await ((CharsetHolder)this.frl).J("IncludePAC");
				}
				// Setting IncludePAC also turns on frk, the UseInternalKerberos flag. It also
				// calls frl.M(true), the same setter KerberosUseTCP uses, so either value written
				// here changes both of those settings.
				this.frk = true;
				this.frl.M(true);
				await ((CharsetHolder)this.frl).J("IncludePAC=" + v.T());
			}
			else if (v.H("KerberosIntermediateTGSCount"))
			{
				if (v.a())
				{
					return await ((CharsetHolder)this.frl).J("IntermediateTGSCount");
				}
				await ((CharsetHolder)this.frl).J("IntermediateTGSCount=" + v.J());
			}
			else if (v.H("KerberosIntermediateTGSKDCHosts"))
			{
				if (v.a())
				{
					return await ((CharsetHolder)this.frl).J("IntermediateTGSKDCHosts");
				}
				await ((CharsetHolder)this.frl).J("IntermediateTGSKDCHosts=" + v.e());
			}
			else if (v.H("KerberosIntermediateTGSKDCPorts"))
			{
				if (v.a())
				{
					return await ((CharsetHolder)this.frl).J("IntermediateTGSKDCPorts");
				}
				await ((CharsetHolder)this.frl).J("IntermediateTGSKDCPorts=" + v.J());
			}
			else if (v.H("KerberosIntermediateTGSRealms"))
			{
				if (v.a())
				{
					return await ((CharsetHolder)this.frl).J("IntermediateTGSRealms");
				}
				await ((CharsetHolder)this.frl).J("IntermediateTGSRealms=" + v.e());
			}
			else if (v.H("RetryErrorCodes"))
			{
				if (v.a())
				{
					 return this.frm;
				}
				this.frm = v.U();
				return "";
			}
			else if (v.H("UseIDNs"))
			{
				if (v.a())
				{
					 return this.fot.ToString();
				}
				this.fot = v.T();
				return "";
			}
			else if (v.H("PreserveConnection"))
			{
				if (v.a())
				{
					 return this.B.ToString();
				}
				this.B = v.T();
				return "";
			}
			else if (v.H("FireTransferForProxyAuthErrors"))
			{
				if (v.a())
				{
					 return this.fov.ToString();
				}
				this.fov = v.T();
				return "";
			}
			else if (v.H("AlwaysFireStartTransfer"))
			{
				if (v.a())
				{
					 return this.fou.ToString();
				}
				this.fou = v.T();
				return "";
			}
			else if (v.H("UsePlatformDeflate"))
			{
				if (v.a())
				{
					 return this.fra.e().ToString();
				}
				this.fra.C(v.T());
				return "";
			}
			else if (v.H("CompressHTTPRequest"))
			{
				if (v.a())
				{
					 return this.fra.J().ToString();
				}
				this.fra.U(v.T());
				return "";
			}
			else if (v.H("CalculateAuthorization"))
			{
				if (v.a())
				{
					 return this.calculateAuthorization.ToString();
				}
				this.calculateAuthorization = v.T();
				return "";
			}
			else if (v.H("InBufferSize"))
			{
				// A write is stored in fqt first and is then also passed to qL. Both reads and
				// writes end up in the general handler as well.
				if (!v.a())
				{
					this.fqt.e(v.J());
				}
				return await this.qL(v);
			}
			else if (v.H("HTTP2LocalWindowSize"))
			{
				if (v.a())
				{
					 return this.fqf.q().ToString();
				}
				this.fqf.b(v.J());
				return "";
			}
			else if (v.H("ReuseDigest"))
			{
				if (v.a())
				{
					 return this.fqc.ToString();
				}
				this.fqc = v.T();
				return "";
			}
			else if (v.H("HTTP2KeepaliveInterval"))
			{
				if (v.a())
				{
					 return this.fqf.b().ToString();
				}
				this.fqf.e(v.J());
				return "";
			}
			else if (v.H("FallBackToHttpProxy"))
			{
				if (v.a())
				{
					 return this.L.ToString();
				}
				this.L = v.T();
				return "";
			}
			else if (v.H("Http3EnableQUICLogs"))
			{
				// This throws error 702 when fqg is null, on reads as well as writes.
				if (this.fqg == null)
				{
					throw new ApiException(702, "Please set HTTPVersion to 3 before using the feature.");
				}
				if (v.a())
				{
					 return this.fqg.e().ToString();
				}
				this.fqg.K(v.T());
				return "";
			}
			else if (v.H("UseProxyAutoConfigURL"))
			{
				if (v.a())
				{
					 return this.pd.ToString();
				}
				this.pd = v.T();
				return "";
			}
			else
			{
				// The SSLNegotiated* names go to fqg only when fpo is exactly "3.0". In every
				// other case, including those names under other versions, they go to qL.
				if (!this.fpo.Equals("3.0") || (!v.H("SSLNegotiatedVersion") && !v.H("SSLNegotiatedCipher") && !v.H("SSLNegotiatedCipherEncAlg") && !v.H("SSLNegotiatedCipherSuite") && !v.H("SSLNegotiatedKeySize") && !v.H("SSLNegotiatedKeyExchange") && !v.H("SSLNegotiatedKeyExchangeSize")))
				{
					return await this.qL(v);
				}
				return await this.fqg.D(v);
			}
			return "";
		}

	}
}
