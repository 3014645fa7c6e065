/*
 * Runs one HTTP request at a time through ExecuteRequestAsync, which loops over attempts. Each
 * attempt clears per-attempt state, fills Authorization through BuildAuthorizationAsync and sends
 * by method code, then reads LastError to choose between a redirect from CheckRedirectAsync, a
 * retry through LK, or stopping. The retries budget starts at frc and drops by one for each
 * redirect taken. ActiveAction is the shared busy flag: it is set at the start and cleared to 0 in
 * the finally block, so a second call made during a run throws error 143. CompressPostDataAsync
 * fills ContentCodec once, and GetResponseLengthAsync reads the length of that result.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class HttpRequestSender : FormUploader
	{
		/// <summary>
		/// IsAcceptingData is read before AcceptDataAsync(false) is forced, and the final
		/// AcceptDataAsync call passes that earlier value back once the byte limit is set.
		/// </summary>
		internal async Task SendAsync(bool flush, long byteCount)
		{
			bool completed = IsAcceptingData();
			await AcceptDataAsync(false);
			JB(flush);
			oE(flush ? CharsetHolder.awe : CharsetHolder.awa);
			// byteCount is narrowed to int, and in the default unchecked context values above
			// int.MaxValue wrap.
			Connection.SetByteLimit((int)byteCount);
			await AcceptDataAsync(completed);
		}

		/// <summary>
		/// Compresses the body only once, because a result already held in ContentCodec.S() is returned
		/// unchanged. A body opened here from file path k is always disposed. On failure, error 305
		/// is raised and null is returned.
		/// </summary>
		internal async Task<IAuthMethod> CompressPostDataAsync()
		{
			if (ContentCodec.S() == null)
			{
				try
				{
					IAuthMethod body = uploadStream;
					// A caller-supplied uploadStream is closed only when AutoCloseStreams is set.
					bool shouldDispose = this.AutoCloseStreams;
					if (body == null && !StringUtil2.IsNullOrEmpty(this.k))
					{
						body = (IAuthMethod)(Stream)new StreamAdapter(new FileUploadStream(this.k));
						shouldDispose = true;
					}
					try
					{
						await ContentCodec.C(postData, body);
					}
					finally
					{
						if (shouldDispose)
						{
							// Errors from closing the stream are swallowed, so they neither hide a
							// compression failure nor turn a success into error 305.
							try
							{
								body.CloseStream();
							}
							catch (Exception)
							{
							}
						}
					}
				}
				catch (Exception compressException)
				{
					FireError(305, "Faield to compress the post data: " + ApiException.ErrorMessage(compressException));
					return null;
				}
			}
			return ContentCodec.S();
		}

		internal async Task<int> GetResponseLengthAsync()
		{
			try
			{
				IAuthMethod response = await CompressPostDataAsync();
				// A failed compression yields null, which is reported here as length 0.
				return response == null ? 0 : response.uB();
			}
			catch (Exception)
			{
				return 0;
			}
		}

		/// <summary>
		/// A nonempty RedirectLocation is a redirect location. Mode j 1 always follows it, mode 2 follows it
		/// only when K leaves the host fox unchanged, and any other mode ignores it. The method
		/// returns true only when the redirect is taken.
		/// </summary>
		internal async Task<bool> CheckRedirectAsync(int redirectCount)
		{
			if (RedirectLocation.Length != 0)
			{
				bool isRedirect;
				switch (maxRedirects)
				{
					case 1:
						isRedirect = true;
						break;
					case 2:
						// These one-element arrays serve as output slots for K, and only
						// originalHosts[0] is read afterward.
						string[] originalHosts = new string[] { fox };
						string[] currentHosts = new string[] { ServerHost };
						int[] ports = new int[] { fqh };
						string[] paths = new string[] { foz };
						string[] schemes = new string[] { AuthUser };
						string[] queries = new string[] { authPassword };
						K(RedirectLocation, originalHosts, currentHosts, paths, schemes, queries, ports, true);
						isRedirect = StringUtil2.EqualsIgnoreCase(fox, originalHosts[0]);
						break;
					default:
						isRedirect = false;
						break;
				}
				if (isRedirect)
				{
					// redirectCount is the remaining budget from ExecuteRequestAsync. With frc 2,
					// two redirects are taken (2 to 1, then 1 to 0) and the third gets error 310.
					if (redirectCount > 0)
					{
						// t can clear flags[0] to refuse the redirect, and in that case false is
						// returned and nothing is followed.
						bool[] flags = new bool[] { true };
						t(RedirectLocation, flags);
						if (flags[0])
						{
							SetPendingError(null);
							g(RedirectLocation, true);
							await HandleNextEventAsync();
						}
						return flags[0];
					}
					// The earlier pending error is cleared before error 310 is set.
					SetPendingError(null);
					SetPendingError(new ApiException(310, "There were too many redirects."));
					return false;
				}
			}
			else
			{
				// responseCode defaults to "", so a failing LM cannot match a 3xx status.
				string responseCode = "";
				try
				{
					responseCode = LM(ResponseStatus);
				}
				catch (Exception)
				{
				}
				// Applies only to actions 1, 2 and 3. For example, status "302" with no location
				// sets error 151, while "304" and "305" do not.
				if (maxRedirects != 0 && (ActiveAction == 1 || ActiveAction == 3 || ActiveAction == 2) && (responseCode.StartsWith("3", StringComparison.Ordinal) && !responseCode.Equals("304")) && !responseCode.Equals("305"))
				{
					SetPendingError(null);
					SetPendingError(new ApiException(151, "HTTP protocol error. Expected header 'redirectlocation' was not found."));
				}
			}
			return false;
		}

		internal async Task ResetStateAsync(int attempt)
		{
			try
			{
				await LC(attempt);
			}
			finally
			{
				// fpt is reset even when LC throws.
				fpt = 0;
			}
		}

		/// <summary>
		/// Method 0 only calls u. Otherwise this runs one request with the method codes 1 GET, 2
		/// POST, 3 HEAD, 5 PUT, 6 DELETE, and 4 calls Z. It loops for as long as a redirect or
		/// retry is taken, and ActiveAction holds the active method until the finally block clears it.
		/// </summary>
		internal async Task ExecuteRequestAsync(int method)
		{
			if (method == 0)
			{
				await u();
				return;
			}
			// A nonzero ActiveAction means another request is still running, so this one is rejected.
			if (ActiveAction != 0)
			{
				throw new ApiException(143, "Busy performing other action.");
			}
			WriteVerbose("URL: " + ew(), "Info");
			WriteDebug("UseFIPSComplaintAPI: " + CharsetHolder.awi.ToString(), "Info");
			ActiveAction = method;
			int retries = frc;
			// keepAlive is declared outside the loop so the finally block can read its last value,
			// including after an exception.
			bool keepAlive = false;
			try
			{
				bool redirected;
				do
				{
					// Each pass clears headers, status, redirect location and codec state, so
					// values from the previous attempt do not carry into this attempt's checks.
					G();
					fqz.Clear();
					ContentCodec.v();
					ResponseStatus = "";
					RedirectLocation = "";
					ev = "";
					foj = 0;
					fqs.Reset();
					to();
					try
					{
						if (ActiveAction != 4)
						{
							await BuildAuthorizationAsync(true);
							UsesTls();
						}
						// When fpu or fpv is nonempty but no matching authorization was built,
						// error 160 is set and no request is sent.
						if (ActiveAction != 4 && fpu.Length > 0 && Authorization.Length == 0)
						{
							string errorMessage = "Server requires authentication but valid authorization credentials could not be found.";
							SetPendingError(new ApiException(160, errorMessage));
						}
						else if (ActiveAction != 4 && fpv.Length > 0 && ProxyInfo.authorizationValue.Length == 0)
						{
							string proxyErrorMessage = "Server requires proxy authentication but valid proxy authorization credentials could not be found.";
							SetPendingError(new ApiException(160, proxyErrorMessage));
						}
						else
						{
							switch (ActiveAction)
							{
								case 1:
									await e("GET", false);
									break;
								case 2:
									await e("POST", true);
									break;
								case 5:
									await e("PUT", true);
									break;
								case 3:
									await e("HEAD", false);
									break;
								case 6:
									await e("DELETE", false);
									break;
								case 4:
									Z();
									// Returning here still runs the finally block but skips
									// this.v() after it.
									return;
							}
						}
					}
					catch (ApiException failure)
					{
						// An ApiException is turned into the pending error so the loop can still
						// try a redirect or retry. Any other exception leaves through the finally
						// block.
						SetPendingError(new ApiException(failure));
					}
					if (frm.Length > 0 && frm.Contains(LM(ResponseStatus)) && fri && ef() == 5)
					{
						if (Authorization.ToLower(CultureInfo.InvariantCulture).StartsWith("negotiate", StringComparison.Ordinal))
							Authorization = "";
						// fpu set to "NTLM" lets BuildAuthorizationAsync move scheme 5 to scheme 4
						// when frh is set.
						fpu = "NTLM";
					}
					bool connectionClose = foo;
					if (connectionClose)
					{
						MetadataEntry connectionHeader = HeaderParser.p(fqz, "Connection");
						// connectionClose stays true only when foo is set and the response has no
						// "Connection: close" header.
						connectionClose = connectionHeader == null || !StringUtil2.EqualsIgnoreCase(connectionHeader.p(), "close");
					}
					bool[] flags = new bool[] { !connectionClose };
					redirected = false;
					bool needsRetry = false;
					if (LastError != null)
					{
						int statusCode = LastError.GetCode();
						// Errors 151, 157 and 32000 first try a redirect, then a retry through LK.
						// Error 201 forces flags[0].
						switch (statusCode)
						{
							case 151:
							case 157:
							case 32000:
								bool canRetry = await CheckRedirectAsync(retries);
								if (canRetry)
								{
									// A redirect uses up one unit of budget and resets fpt. A
									// retry increments fpt and leaves the budget as it is.
									retries--;
									fpt = 0;
									redirected = true;
								}
								else if (LK(flags))
								{
									fpt++;
									redirected = true;
									needsRetry = true;
								}
								break;
							case 201:
								flags[0] = true;
								break;
						}
					}
					keepAlive = !(connectionClose || flags[0] || needsRetry);
					// After the session is closed, keepAlive is set again so remaining events are
					// drained and eh runs in the finally block.
					if (flags[0])
					{
						await CloseSessionAsync(false, false);
						keepAlive = true;
					}
					if (keepAlive)
					{
						while (HasConnection() || (firewallData != null && firewallData.IsConnected()))
						{
							await HandleNextEventAsync();
						}
					}
				}
				while (redirected);
			}
			finally
			{
				// eh runs only when keepAlive is set, while the state below is cleared in every
				// case.
				if (keepAlive)
				{
					await ((ChatSession)this).eh();
				}
				ActiveAction = 0;
				((IConnectionSettings)this).S();
				RedirectLocation = "";
				fpu = "";
				fpv = "";
				ContentCodec.v();
				g();
			}
			this.v();
		}

		/// <summary>
		/// Does nothing when calculateAuthorization is false. Each handled scheme clears
		/// Authorization first, so missing credentials leave an empty header, and scheme values
		/// other than 0, 1, 4 and 5 leave it untouched.
		/// </summary>
		internal async Task BuildAuthorizationAsync(bool trace)
		{
			if (!calculateAuthorization)
			{
				return;
			}
			// frg is set again only on the scheme 5 path.
			frg = false;
			int scheme = ggt;
			// For example, fpu "NTLM" with frh set and ggt 5 builds an NTLM header instead of a
			// Negotiate header.
			if (frh && scheme == 5 && fpu.ToLower(CultureInfo.InvariantCulture).IndexOf("ntlm", StringComparison.Ordinal) > -1)
			{
				scheme = 4;
			}
			switch (scheme)
			{
				case 0:
					Authorization = "";
					if (AuthUser.Length != 0 || authPassword.Length != 0)
					{
						if (trace) WriteVerbose("AuthScheme: Basic", "Info");
						// Either a user or a password is enough, and the pair is joined as
						// "user:password" before encoding.
						Authorization = "Basic " + StringUtil2.EncodeAs(1, AuthUser + ":" + authPassword);
					}
					break;
				case 1:
					Authorization = "";
					// Digest also needs a challenge in fpu or the fqc flag.
					if ((AuthUser.Length != 0 || authPassword.Length != 0) && (fpu.Length > 0 || fqc))
					{
						if (trace) WriteVerbose("AuthScheme: Digest", "Info");
						fqd.SetCredentials(AuthUser, authPassword);
						fqd.BuildAuthorization(fqo, eh(), eS());
						Authorization = fqd.GetAuthorization();
					}
					break;
				case 4:
					Authorization = "";
					if ((fpy && fpx.Length == 0) || fpu.Length > 0)
					{
						if (trace) WriteVerbose("AuthScheme: NTLM", "Info");
						// The header prefix comes from fpw, not from a fixed scheme name.
						Authorization = fpw + " " + D(fpw, AuthUser, authPassword, ServerHost, fpx);
						if (trace) WriteVerbose(this.DescribeAuthentication(), "Info");
					}
					break;
				case 5:
					Authorization = "";
					if (fpy || fpu.Length > 0)
					{
						if (trace) WriteVerbose("AuthScheme: Negotiate", "Info");
						string spn = ((ChatSession)this).eG();
						// Falls back to "HTTP/" plus ServerHost when eG gives no SPN.
						if (spn == null || spn.Length == 0) spn = "HTTP/" + ServerHost;
						// A ticket is requested when frk is set or a keytab file is configured.
						// Otherwise the token comes from D.
						if (frk || !StringUtil2.IsNullOrEmpty(frl.GetKeytabFile()))
						{
							// The password (authPassword) is passed to frl only when frl has neither an S value nor
							// an e value.
							if (StringUtil2.IsNullOrEmpty(frl.GetKeytabFile()) && StringUtil2.IsNullOrEmpty(frl.GetCacheFile()))
							{
								frl.SetPassword(authPassword);
							}
							frl.SetServicePrincipal(spn);
							frl.SetUser(AuthUser);
							// The KDC host is bjj when set, and ServerHost otherwise.
							if (!StringUtil2.IsNullOrEmpty(bjj))
							{
								frl.SetKdcHost(bjj);
							}
							else
							{
								frl.SetKdcHost(ServerHost);
							}
							frl.SetMutualAuth(true);
							await frl.RequestTicketAsync();
							Authorization = StringUtil2.GetString(frl.GetToken());
						}
						else
						{
							Authorization = D("Negotiate", AuthUser, authPassword, spn, fpx);
							if (trace) WriteVerbose(this.DescribeAuthentication(), "Info");
						}
						// frg is computed from the raw token before the "Negotiate " prefix is
						// added.
						frg = TokenEncoder.IsKerberos(Authorization);
						Authorization = "Negotiate " + Authorization;
					}
					break;
			}
			if (trace)
			{
				// The header is passed through dL before it is written to the log.
				string header = dL(Authorization);
				WriteVerbose("Authorization: " + header, "Info");
			}
		}
	}
}
