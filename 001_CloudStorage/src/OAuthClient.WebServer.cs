/*
 * Answers the browser redirect that an OAuth authorization server sends to a local listener.
 * ClientSession gathers request bytes, cuts the target out of a GET line and passes it to
 * OAuthClient.PostFormAsync. PostFormAsync parses the query into responseFields and pulls out the
 * admin-consent results, implicit tokens or an authorization code, depending on the grant. It then
 * writes an HTTP reply that the ReturnUrl event may rewrite. Calls made outside
 * CachedTokenSource's context are queued through CleanupHandler, and MessageBuffer.FlushAsync
 * replays them through PostFormAsync.
 */
using System;
using System.Globalization;
using System.Net;

namespace CloudStorage
{
	internal partial class OAuthClient : HttpRequestSender
	{
		public async System.Threading.Tasks.Task PostFormAsync(string connectionId, string request)
		{
			string path;
			string query;
			int pos;
			string markup = null;

			// A caller outside CachedTokenSource's context only enqueues the request and waits, so
			// the parsing and the reply run in that context.
			if (this.CachedTokenSource != null && !(CollectionUtil.CurrentContext() == CachedTokenSource))
			{
				this.CleanupHandler.Enqueue(connectionId, request);
				this.WaitUntilComplete();
				return;
			}

			path = request;
			query = "";
			// With pos > 0, "/?code=abc&state=x" splits into path "/" and query
			// "code=abc&state=x". A '?' at index 0 leaves the whole request as the path and the
			// query empty.
			pos = request.IndexOf("?", System.StringComparison.Ordinal);
			if (pos > 0)
			{
				path = StringUtil2.Substring(request, 0, pos);
				query = StringUtil2.SubstringFrom(request, pos + 1);
			}
			var succeeded = false;


			StringList2 pairs = new StringList2();
			this.SplitList(query, "&", pairs);
			// Clearing drops earlier entries, including parameters that BuildAuthorizationUrlAsync
			// would append, so only this query's pairs remain.
			this.responseFields.Clear();
			{
				StringList2 pair = new StringList2();
				int pairIndex;
				for (pairIndex = 0; pairIndex < pairs.Count(); pairIndex++)
				{
					pair.Clear();
					this.SplitList(pairs.Get(pairIndex), "=", pair);

					// The AS may return a "key" with no "value".
					if (pair.Count() == 2)
					{
						// Only the value is URL-decoded; the name is stored as received. The false
						// flag keeps these fields out of the parameters that
						// BuildAuthorizationUrlAsync appends.
						pair.SetItem(1, StringUtil2.UrlDecode(pair.Get(1)));
						this.responseFields.Add(new HttpHeader(pair.Get(0), pair.Get(1), false));
					}
				}
			}

			// Admin consent returns a tenant and admin_consent instead of a code. Success requires
			// admin_consent to equal "true" in any letter case. The tenant stored here is the
			// value LookupTenantAsync checks after its lookup.
			if (this.grantMode == 4)
			{
				
				string key, value;
				var headers = this.responseFields;
				int index;
				for (index = 0; index < headers.Count; index++)
				{
					HttpHeader header = ((HttpHeader)headers[index]);
					key = header.GetName().ToLower(CultureInfo.InvariantCulture);
					value = header.GetValue();
					if (key.Equals("tenant"))
					{
						this.Microsoft365AdminConsentTenant = value;
					}
					else if (key.Equals("admin_consent"))
					{
						succeeded = StringUtil2.EqualsIgnoreCase(value, "true");
						this.adminConsentGiven = succeeded;
					}
					else if (key.Equals("error"))
					{
						this.Microsoft365AdminConsentError = value;
					}
					else if (key.Equals("error_description"))
					{
						this.Microsoft365AdminConsentErrorDesc = value;
					}
				}
			}
			else if (this.IsGrantType(1))
			{
				
				// The implicit grant returns its tokens in the URL fragment, which the browser
				// does not send. The first request therefore gets a page whose script re-sends the
				// fragment as a query to this resolver path.
				if (path.Equals("/nsoftwareURLFragmentResolver"))
				{
					// Resetting the path to "/" stops the resolver request from being answered
					// with 404 below, and it lets the listener be restarted.
					path = "/";
					string key, value;
					var headers = this.responseFields;
					int index;
					for (index = 0; index < headers.Count; index++)
					{
						HttpHeader header = ((HttpHeader)headers[index]);
						key = header.GetName().ToLower(CultureInfo.InvariantCulture);
						value = header.GetValue();
						if (key.Equals("access_token"))
						{
							this.StoreAccessToken(value);
							succeeded = true;
						}
						else if (key.Equals("refresh_token"))
						{
							this.StoreRefreshToken(value);
						}
						else if (key.Equals("token_type"))
						{
							this.ParseTokenType(value);
						}
						else if (key.Equals("expires_in"))
						{
							this.SetExpiresIn(value);
						}
						else if (key.Equals("code"))
						{
							this.StoreAuthorizationCode(value);
						}
					}
				}
				else
				{
					// The script builds the resolver URL from the listener's own scheme, host and
					// port.
					string page = "<!DOCTYPE html>\n<html lang=\"en\">\n    <HEAD>\n      <script>\n          window.onload = function(e) {\n              var url = window.location.href\n              var pos = url.indexOf('#')\n              var para = url.substring(pos + 1)\n              var getUrl = '" + (this.webServer.en() ? "https://" : "http://") + this.webServer.GetLocalHost() + ":" + this.webServer.GetLocalPort() + "/nsoftwareURLFragmentResolver?' + para\n              var http = new(this.XMLHttpRequest || ActiveXObject)('MSXML2.XMLHTTP.3.0');\n              http.open('GET', getUrl, true);\n              http.send(null);\n          }\n      </script>\n    </HEAD>\n    <body><h3 style='color:green;margin:30px'>OAuth Get Authorization Successful!</h3></body>\n</HTML>";
					string reply = "HTTP/1.1 200 OK\r\nContent-Length: " + page.Length + "\r\nContent-Type: text/html\r\n";
					reply = reply + "\r\n" + page;
					await this.webServer.SendDataAsync(connectionId, StringUtil2.RawBytes(reply));
					// This returns without closing the connection or restarting the listener, so
					// the follow-up resolver request can still arrive.
					return;
				}
			}
			else
			{
				
				// Only the first field named "code", in any letter case, is used. Success depends
				// only on its presence, and error fields are not examined here.
				var headers = this.responseFields;
				int index;
				for (index = 0; index < headers.Count; index++)
				{
					HttpHeader header = ((HttpHeader)headers[index]);
					if (StringUtil2.EqualsIgnoreCase((header.GetName()), "code"))
					{
						this.authorizationCode = header.GetValue();
						succeeded = true;
						break;
					}
				}
			}

			bool isError = false;
			// Any path other than "/" gets a 404 below and leaves the listener running for the
			// real redirect.
			if (path != null && !path.Equals("/"))
			{
				isError = true;
			}

			// The markup is built once from the heading and message and cached in the property.
			// Later redirects reuse it until it is emptied.
			if (this.ResponseSuccessMarkup.Length == 0)
			{
				markup = await this.FetchStringAsync(this.ResponseSuccessHeading, this.ResponseSuccessMessage);
				this.ResponseSuccessMarkup = markup;
				markup = null;
			}
			if (this.ResponseFailureMarkup.Length == 0)
			{
				markup = await this.FetchStringAsync(this.ResponseFailureHeading, this.ResponseFailureMessage);
				this.ResponseFailureMarkup = markup;
				markup = null;
			}


			// Single-element arrays let the ReturnUrl handler replace the header block and the
			// body.
			string[] responseHeaders = new string[]{"Content-Type: text/html\r\n"};
			string[] responseBodies = new string[]{(succeeded ? this.ResponseSuccessMarkup : this.ResponseFailureMarkup)};
			if (isError)
			{
				responseHeaders[0] = "HTTP/1.1 404 Not Found\r\nConnection: Close\r\n";
				responseBodies[0] = "Not Found";
			}

			WriteInfo("Redirecting to the embedded web server with the QueryString: " + query);
			this.RaiseReturnUrl(path, query, responseHeaders, responseBodies);
			var response = responseHeaders[0];

			// A header block from the handler that has no status line gets "200 OK". A missing
			// trailing CRLF and a missing Content-Length, counted in characters of the body, are
			// added.
			if (!response.StartsWith("HTTP/", System.StringComparison.Ordinal))
			{
				response = "HTTP/1.1 200 OK\r\n" + response;
			}

			if (!response.EndsWith("\r\n", System.StringComparison.Ordinal))
			{
				response += "\r\n";
			}

			if (response.IndexOf("Content-Length", System.StringComparison.Ordinal) < 0)
			{
				response += "Content-Length: " + responseBodies[0].Length + "\r\n";
			}

			response += "\r\n" + responseBodies[0];

			await this.webServer.SendDataAsync(connectionId, StringUtil2.GetBytes(response));
			await this.webServer.CloseConnectionAsync(connectionId);
			// Only a reply to "/" clears the web server's enabled flag and calls RestartAsync.
			if (!isError)
			{
				this.webServer.SetEnabled2(false);
				await this.webServer.RestartAsync();
			}
		}

		public async System.Threading.Tasks.Task NotifyConnectedAsync(int connectionId, string endpoint)
		{
			if (this.eventSink != null) this.eventSink.FireConnected(connectionId, endpoint);
		}
		public async System.Threading.Tasks.Task NotifyDisconnectedAsync(int connectionId, string endpoint)
		{
			// The base status is forwarded before the Disconnected event fires.
			await this.ForwardBaseStatusAsync(connectionId, endpoint);
			if (this.eventSink != null)
			{
				this.eventSink.FireDisconnected(connectionId, endpoint);
			}
		}

	}

	/// <summary>
	/// Listener for the redirect. OnDataAsync collects bytes into one buffer and hands each
	/// complete GET target to the owning OAuthClient.
	/// </summary>
	internal sealed class ClientSession : SecureServer
	{
		private OAuthClient client = null;
		private bool enabled = false;
		private TextBuffer2 buffer = new TextBuffer2();

		public ClientSession(OAuthClient owner, object context) : base(owner, context)
		{
			client = owner;
			JB(true);
			oS(65536);
		}
		public void SetEnabled2(bool value)
		{
			this.enabled = value;
		}
		public bool IsEnabled()
		{
			return this.enabled;
		}
		public async System.Threading.Tasks.Task StartSession(string sessionName, int timeout)
		{
			// Any earlier listening is shut down first.
			await this.GetConnectionTimeout();

			this.G();

			if (!StringUtil2.IsNullOrEmpty(sessionName))
				this.SetLocalHost(sessionName);

			this.SetEnabled(true);
			await this.ListenAsync(true);
			await this.oh(true);
		}
		/// <summary>
		/// Clears enabled, then keeps pumping the client's events and reaping idle connections,
		/// with argument 20, until td() returns true. After that it stops listening.
		/// </summary>
		public async System.Threading.Tasks.Task GetConnectionTimeout()
		{
			this.enabled = false;
			await this.oh(false);
			await this.f(false, false);

			while (!this.td())
			{
				await this.client.HandleNextEventAsync();
				await this.ReapIdleConnectionsAsync(20);
			}

			await this.ListenAsync(false);
		}
		/// <summary>
		/// Bytes accumulate until isGet is true. For "GET /?code=x HTTP/1.1", the kept range runs
		/// from index 4 to the last space, leaving the target between the method and the protocol.
		/// </summary>
		protected internal override async System.Threading.Tasks.Task OnDataAsync(String clientId, byte[] data, bool isGet)
		{
			if ((this.enabled && data.Length > 0))
			{
				buffer.AppendBytes(data);
				if (!isGet)
				{
					return;
				}
				if ((buffer.StartsWith(("GET "))))
				{
					if ((((buffer.Length() > 5) && (buffer.IndexOf(" ", 5) >= 0))))
					{
						buffer.KeepRange(4, buffer.LastIndexOf(" "));
						await this.client.PostFormAsync(clientId, buffer.GetText());
					}
					else
					{
						// A GET with no space after index 5 is still incomplete, so the buffer is
						// kept for more data.
						return;
					}
				}
				// Non-GET text and dispatched requests both leave an empty buffer.
				buffer.Clear();
			}
		}
		protected internal override bool HasConnectionSlot()
		{
			return true;
		}
		/// <summary>
		/// Every incoming connection is accepted.
		/// </summary>
		protected internal override void OnConnectionAttempt(string host, int port, bool[] accept)
		{
			accept[0] = true;
		}
	}

	/// <summary>
	/// Holds connection ids and request targets queued by PostFormAsync until FlushAsync replays
	/// them in their original order.
	/// </summary>
	internal sealed class MessageBuffer
	{
		private OAuthClient owner = null;
		private object lockObject = null;
		private int pending = 0;
		private ObjectList2 names = new ObjectList2();
		private ObjectList2 values = new ObjectList2();

		internal MessageBuffer(OAuthClient owner, object lockObject)
		{
			this.owner = owner;
			this.lockObject = lockObject;
		}
		internal async System.Threading.Tasks.Task FlushAsync()
		{
			int pendingState;
			pendingState = this.pending;
			// The pending flag is cleared before the replay. lockObject is notified even when
			// nothing was queued, so waiters always wake.
			this.pending = 0;
			int mode;
			mode = pendingState;
			if ((mode == 1))
			{
				var i = 0;
				while (i < this.values.Count)
				{
					await this.owner.PostFormAsync((this.names[i]).ToString(), (this.values[i]).ToString());
					i++;
				}
				this.values.Clear();
				this.names.Clear();
			}
			CollectionUtil.Notify(this.lockObject);
		}
		internal bool IsEmpty()
		{
			return pending == 0;
		}
		internal bool IsComplete()
		{
			return IsEmpty();
		}
		internal System.Threading.Tasks.Task CompleteAsync()
		{
			return FlushAsync();
		}
		internal void Enqueue(string name, string value)
		{
			pending = 1;
			names.Add(name);
			values.Add(value);
		}
	}

	internal sealed class HttpHeader : CloneableBase
	{
		private string name;
		private string value;
		private bool flag;

		public HttpHeader() : this("", "", true)
		{
		}
		public HttpHeader(string name, string value) : this(name, value, true)
		{
		}
		public HttpHeader(string name, string value, bool flag)
		{
			this.name = name;
			this.value = value;
			this.flag = flag;
		}
		public String GetName()
		{
			return name;
		}
		public String x()
		{
			return name;
		}
		public String I()
		{
			return value;
		}
		public String GetValue()
		{
			return value;
		}
		public bool GetFlag()
		{
			return flag;
		}
		public void SetName(string a)
		{
			name = a;
		}
		public void SetValue(string a)
		{
			value = a;
		}
		public override Object Clone()
		{
			return MemberwiseClone();
		}
	}
}
