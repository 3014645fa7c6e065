/*
 * Public request operations of an HTTP client: verb helpers set the URL and pass a numeric code to
 * HandleRedirectAsync, event helpers forward log, cookie and redirect notices to an optional
 * listener, and a cookie jar is kept by replacing or appending. SendHeadersAsync clears the
 * previous response's state before sending headers. AppendBodyAsync streams an upload in pieces:
 * the first call sends headers and creates a queue stream, later calls queue bytes, and an empty
 * call finishes the body and closes the session.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal partial class HttpRequestSender : FormUploader
	{
		public virtual void WriteLog(string message, int level, string logType)
		{
			if (this.eventListener != null)
			{
				this.eventListener.y(message, level, logType);
			}
		}

		public override void FireLog(int level, string message, string logType)
		{
			if (this.eventListener != null)
			{
				this.eventListener.L(level, message, logType);
			}
		}

		public void EnqueueRequest(Cookie cookie)
		{
			int index = this.IndexOfCookie(cookie);
			// A cookie that matches an existing one replaces it in place; a new one is appended
			// only while cookieIndex is -1 or the jar holds fewer than cookieIndex entries. The
			// listener is notified in every case, even when the cookie was dropped.
			if (index != -1)
			{
				this.cookieJar.SetAt(cookie, index);
			}
			else if (this.cookieIndex == -1 || this.cookieJar.Count < this.cookieIndex)
			{
				this.cookieJar.Push(cookie);
			}
			this.LogRequest(cookie.GetName(), cookie.GetValue(), cookie.GetDomain(), cookie.GetPath(), cookie.GetExpires(), cookie.IsSecure());
		}

		public virtual void LogRequest(string name, string value, string domain, string path, string expires, bool secure)
		{
			// Cookie notices are suppressed once LastError is set.
			if (this.eventListener != null && this.LastError == null)
			{
				this.eventListener.m(name, value, domain, path, expires, secure);
			}
		}

		public virtual void NotifyRedirect(string location, bool[] accept)
		{
			if (this.eventListener != null)
			{
				this.eventListener.m(location, accept);
			}
		}

		public async Task ResetAsync()
		{
			this.Reset();
		}

		public override async Task DisconnectAsync()
		{
			// An HTTP/2 session is closed first. Then, for version "3.0", the HTTP/3 session is
			// closed instead of the base connection.
			if (this.http2Session.I())
			{
				await this.http2Session.mf();
			}
			if (this.httpVersion.Equals("3.0"))
			{
				await this.http3Session.J();
			}
			else
			{
				await base.DisconnectAsync();
			}
		}

		public async Task ConnectAsync()
		{
			await this.SendHeadersAsync(false);
		}

		public async Task GetAsync(string url)
		{
			this.SetUrl(url);
			// Verb codes used here: GET 6, DELETE 1, PUT 3, HEAD 2, OPTIONS 5, POST 4.
			await this.HandleRedirectAsync(6);
		}

		public async Task DeleteAsync(string url)
		{
			this.SetUrl(url);
			await this.HandleRedirectAsync(1);
		}

		public async Task PutAsync(string url)
		{
			this.SetUrl(url);
			await this.HandleRedirectAsync(3);
		}

		public override async Task ReadAllAsync()
		{
			// abortPending is set before the base read begins.
			this.abortPending = true;
			await base.ReadAllAsync();
		}

		public async Task HeadAsync(string url)
		{
			this.SetUrl(url);
			await this.HandleRedirectAsync(2);
		}

		public async Task OptionsAsync(string url)
		{
			this.SetUrl(url);
			await this.HandleRedirectAsync(5);
		}

		public async Task PostAsync()
		{
			// No URL is set, so the POST goes to whatever URL was last set.
			await this.HandleRedirectAsync(4);
		}

		public async Task AddCookieAsync(string name, string value)
		{
			// Unlike EnqueueRequest, no cookieIndex cap applies here, so a new name is always
			// appended.
			Cookie cookie = new Cookie(name, value, "", "", "", false, true);
			int index = this.IndexOfCookie(cookie);
			if (index == -1)
			{
				this.cookieJar.Push(cookie);
			}
			else
			{
				this.cookieJar.SetAt(cookie, index);
			}
		}

		public async Task ApplyRequestConfigAsync(IAuthMethod request)
		{
			await this.l(request);
			if (request != null)
			{
				this.k = "";
			}
		}

		public async Task ExecuteRequestAsync(IAuthMethod request)
		{
			this.SetResponseTarget(request);
			if (request != null)
			{
				this.j = "";
			}
		}

		public async Task SendHeadersAsync(string method)
		{
			// Per-response fields are cleared before sending, so values from an earlier response
			// cannot leak into this one.
			this.ResetCounters();
			this.foo = true;
			this.ExtraHeaders.Clear();
			this.contentCodec.v();
			this.ResponseStatusLine = "";
			this.redirectLocation = "";
			this.contentType = "";
			this.ResponseCode = 0;
			this.responseHeaderBytes.Reset();
			this.FlushBuffer();
			await this.SendHeadersAsync(true);
			this.ApplyProxyAuth();
			this.ValidateHttpVersion(this.httpVersion);
			// The version is copied to activeHttpVersion only after it has been validated.
			this.activeHttpVersion = this.httpVersion;
			this.g("");
			this.boundary = "";
			this.proxyAuthenticate = "";
			// An open connection is reused. Only the request line is logged, and BeginRequest is
			// skipped.
			if (!this.IsConnected())
			{
				this.BeginRequest(method);
			}
			else
			{
				this.LogInfo(string.Concat(new string[]
				{
					"Already Connected. Sending Request: ",
					method,
					" (HTTP ",
					this.httpVersion,
					") to ",
					this.GetRequestUrl()
				}));
			}
		}

		public async Task AppendBodyAsync(byte[] buffer, int offset, int count)
		{
			// A null or empty buffer, or a zero count, ends the upload.
			if (buffer == null || buffer.Length == 0 || count == 0)
			{
				try
				{
					while (this.IsConnected() && ((WriteQueueStream)this.uploadStream).GetQueuedBytes() > 0L)
					{
						await Connection.FlushWritesAsync();
					}
					// This is the chunked-encoding terminator: a zero-length chunk followed by a
					// blank line.
					await this.p("0\r\n\r\n", 1);
					await Connection.FlushWritesAsync();
					await this.HandleErrorAsync(null);
					this.@or(false);
					await this.CloseSessionAsync(false, false);
				}
				finally
				{
					try
					{
						this.uploadStream.Close();
					}
					catch (Exception)
					{
					}
					// Clearing the stream means the next data call opens a new upload. Errors from
					// Close are ignored so that this reset always happens.
					this.uploadStream = null;
				}
				return;
			}
			// Only the first data call of an upload (no queue stream yet) opens the connection, or
			// reuses a kept-alive one, and sends headers. Later calls just queue bytes.
			if (!this.IsConnected() || this.uploadStream == null)
			{
				string method = this.encoding;
				// PUT selects action 5; any other method selects 2.
				this.activeAction = (method.Equals("PUT") ? 5 : 2);
				this.allowCompression = true;
				this.foo = true;
				await this.SendHeadersAsync(method);
				await this.p();
				this.RequestBody = await this.DownloadBytesAsync(method);
				await this.SendWholeAsync(this.RequestBody, 1);
				if (this.uploadStream == null)
				{
					this.uploadStream = new WriteQueueStream(this.awr, this.Connection);
				}
				this.@or(true);
			}
			((WriteQueueStream)this.uploadStream).Write(buffer, offset, count);
		}
	}
}
