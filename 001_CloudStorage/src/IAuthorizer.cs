/*
 * Sends one HTTP request at a time through HttpWebRequest and keeps the response's status, headers
 * and body in fields for the getters. Send clears the previous response, applies the timeouts and
 * the proxy or firewall, and turns the header text into request headers while recording the
 * request text it sent. It then writes a body for PUT, POST and PATCH and hands the response to
 * ReadResponse, which sends the body to the download stream, the local file or memory. abort
 * raises a flag that the upload and download loops check between blocks, and every Send clears
 * that flag first.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace CloudStorage {
	/// <summary>The firewall of a sync-family connection (a proxy the requests go through).</summary>
	internal sealed class FirewallSettings {
		private bool autoDetect;
		public string Host = "", User = "", Password = "";
		public int Port, Type;

		public bool getAutoDetect() { return autoDetect; }
		public void setAutoDetect(bool value) { autoDetect = value; }
		/// <summary>
		/// Equality covers every field, password included, while the hash uses only host and port,
		/// so equal objects still hash alike.
		/// </summary>
		public override bool Equals(object obj) {
			FirewallSettings o = obj as FirewallSettings;
			return o != null && o.autoDetect == autoDetect && o.Host == Host && o.Port == Port && o.Type == Type && o.User == User && o.Password == Password;
		}
		/// <summary>
		/// A null Host hashes as the empty string, so the hash itself does not throw on it.
		/// </summary>
		public override int GetHashCode() { return (Host ?? "").GetHashCode() ^ Port; }
	}

	/// <summary>The HTTP proxy of a sync-family connection.</summary>
	internal sealed class ProxySettings {
		public string Server = "", User = "", Password = "";
		/// <summary>
		/// Used only when Server is non-empty, since Send skips the proxy for an empty server.
		/// </summary>
		public int Port = 80;
	}

	/// <summary>The sync family's HTTP client: one request at a time (DoGet, DoPut, ...), the request's
	/// header text, authorization and body set beforehand; status, headers and body kept for the caller.
	/// The body of a download goes to the download stream, the local file or memory.</summary>
	internal abstract class IAuthorizer : ITimeoutSettings {
		private FirewallSettings firewall = new FirewallSettings();
		private ProxySettings proxy = new ProxySettings();
		private string requestHeaderText = "";
		private string authorization = "";
		private byte[] requestData = StringUtil.EmptyBytes;
		/// <summary>
		/// A value of -1 means the length is unknown, which makes an upload stream go out chunked;
		/// SetRequestData replaces it with the array's length.
		/// </summary>
		private long contentLength = -1;
		/// <summary>
		/// Any non-zero value lets HttpWebRequest follow redirects itself.
		/// </summary>
		private int followRedirects = 1;
		private int bufferSize = 65536;
		/// <summary>
		/// Only a successful response in this mode goes to the download stream or the local file;
		/// otherwise the body is kept in memory.
		/// </summary>
		private bool downloadMode;
		private bool aborted;
		private string statusLine = "";
		private int statusCode;
		private string responseHeaders = "";
		private WebHeaderCollection responseHeaderList = new WebHeaderCollection();
		private byte[] responseBody = StringUtil.EmptyBytes;
		protected internal TextBuffer localFile = new TextBuffer();
		protected internal Stream2 uploadStream;
		protected internal Stream2 downloadStream;
		/// <summary>
		/// Filled by Send with the request line, each accepted header line and the Authorization
		/// line, encoded as UTF-8.
		/// </summary>
		protected internal byte[] transferredRequestHeaders = StringUtil.EmptyBytes;
		protected internal ByteBuffer transferredRequestBody = new ByteBuffer();
		private bool transferredRequest;
		private Certificate2 serverCertificate;
		private ICredentials credentials;
		private string defaultContentType = "", methodOverride = "";
		public string localHost { get; private set; } = "";

		protected IAuthorizer(object owner) : base(owner) { }

		public FirewallSettings getFirewall() { return firewall; }
		public void setFirewall(FirewallSettings value) { firewall = value ?? new FirewallSettings(); }
		public ProxySettings getProxy() { return proxy; }
		public void setProxy(ProxySettings value) { proxy = value ?? new ProxySettings(); }
		public void setLocalHost(string value) { localHost = value ?? ""; }
		/// <summary>Each request has its own connection: nothing stays open between requests.</summary>
		public void disconnect() { aborted = false; }
		/// <summary>
		/// Already-transferred data stays where it was written, and the next Send clears the flag
		/// again.
		/// </summary>
		public void abort() { aborted = true; }
		/// <summary>The TLS certificate the server showed on the last https request (null before one).</summary>
		public Certificate2 getServerCertificate() { return serverCertificate; }

		/// <summary>
		/// Log entries climb the chain of owners while the owner is another IAuthorizer, and they
		/// stop at the first owner that is not one.
		/// </summary>
		public virtual void FireLog(int level, string message, string logType) {
			IAuthorizer parent = ownerArg as IAuthorizer;
			if (parent != null && parent != this) parent.FireLog(level, message, logType);
		}

		/// <summary>The Content-Type of a request body when the header text names none.</summary>
		public void SetContentType(string value) { defaultContentType = value ?? ""; }
		public string GetContentType() { return defaultContentType; }
		/// <summary>Sent as X-HTTP-Method-Override ("" for none).</summary>
		public void SetMethodOverride(string method) { methodOverride = method ?? ""; }
		/// <summary>Credentials for Digest, NTLM or Negotiate sign-in (null: none).</summary>
		public void SetCredentials(ICredentials value) { credentials = value; }
		public void SetRequestHeaderText(string text) { requestHeaderText = text ?? ""; }
		public string GetRequestHeaderText() { return requestHeaderText; }
		public void SetAuthorization(string value) { authorization = value ?? ""; }
		public string GetAuthorization() { return authorization; }
		/// <summary>
		/// This also resets the content length to the array's length, so a SetContentLength call
		/// must come after it to take effect.
		/// </summary>
		public void SetRequestData(byte[] data) { requestData = data ?? StringUtil.EmptyBytes; contentLength = requestData.Length; }
		public void SetContentLength(long length) { contentLength = length; }
		public void SetFollowRedirects(int value) { followRedirects = value; }
		/// <summary>
		/// Values below 1024 are raised to 1024, so 100 becomes 1024 and 65536 stays 65536.
		/// </summary>
		public void SetBufferSize(int value) { bufferSize = Math.Max(1024, value); }
		public void SetDownloadMode(bool value) { downloadMode = value; }
		public void EndDownload() { downloadMode = false; }
		public bool GetTransferredRequest() { return transferredRequest; }
		public void SetTransferredRequest(bool value) { transferredRequest = value; }
		public string GetLocalFile() { return localFile.GetText(); }
		public void SetLocalFile(string path) { localFile.SetText(path); }
		public void SetUploadStream(Stream2 stream) { uploadStream = stream; }
		public void SetDownloadStream(Stream2 stream) { downloadStream = stream; }

		public string GetStatusLine() { return statusLine; }
		public int GetStatusCode() { return statusCode; }
		public string GetResponseHeaders() { return responseHeaders; }
		/// <summary>
		/// A header the response lacks comes back as "" rather than null.
		/// </summary>
		public string GetResponseHeader(string name) { return responseHeaderList[name] ?? ""; }
		public byte[] GetResponseBody() { return responseBody; }
		public void ReadResponseBody(ByteBuffer target) { target.Set(responseBody); }

		/// <summary>
		/// Each Do method and its Send twin issue the same call.
		/// </summary>
		public void DoGet(string url) { Send("GET", url); }
		public void DoPost(string url) { Send("POST", url); }
		public void DoPut(string url) { Send("PUT", url); }
		public void DoDelete(string url) { Send("DELETE", url); }
		public void DoHead(string url) { Send("HEAD", url); }
		public void SendGet(string url) { Send("GET", url); }
		public void SendPost(string url) { Send("POST", url); }
		public void SendPut(string url) { Send("PUT", url); }
		public void SendDelete(string url) { Send("DELETE", url); }
		public void SendHead(string url) { Send("HEAD", url); }

		/// <summary>Called with the status line, the response headers and each block of the body.</summary>
		protected internal virtual void OnStatus(TextBuffer status) { FireLog(2, status.GetText(), "Status"); }
		protected internal virtual void OnHeaders(TextBuffer headers) { FireLog(3, headers.GetText(), "Headers"); }
		protected internal virtual void OnTransfer(string name, int length, byte[] data, int offset, bool last) { FireLog(3, name + ": " + length + " bytes", "Transfer"); }

		/// <summary>Sends one request and reads the whole response. A status of 300 or more (after
		/// redirects) throws ServiceException with the status code.</summary>
		public void Send(string method, string url) {
			// The previous response is cleared first, so the getters never mix two requests, even
			// when this one throws.
			aborted = false;
			statusLine = ""; statusCode = 0; responseHeaders = ""; responseBody = StringUtil.EmptyBytes;
			responseHeaderList = new WebHeaderCollection();
			HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
			req.Method = method;
			req.AllowAutoRedirect = followRedirects != 0;
			req.KeepAlive = false;
			if (credentials != null) req.Credentials = credentials;
			// A positive C() result is multiplied by 1000 and set as both timeouts, which
			// HttpWebRequest reads as milliseconds, so 30 gives 30000.
			if (C() > 0) req.Timeout = req.ReadWriteTimeout = C() * 1000;
			// A proxy server takes precedence over the firewall, and only the firewall's host and
			// port are used here.
			if (proxy.Server.Length > 0) {
				WebProxy wp = new WebProxy(proxy.Server, proxy.Port);
				if (proxy.User.Length > 0) wp.Credentials = new NetworkCredential(proxy.User, proxy.Password);
				req.Proxy = wp;
			} else if (firewall.Host.Length > 0) {
				req.Proxy = new WebProxy(firewall.Host, firewall.Port);
			}
			StringBuilder sent = new StringBuilder(method + " " + url + " HTTP/1.1\r\n");
			foreach (string line in requestHeaderText.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)) {
				int colon = line.IndexOf(':');
				// A line with no colon, or one that starts with a colon, is skipped and is not
				// recorded in the sent text.
				if (colon <= 0) continue;
				SetHeader(req, line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim());
				sent.Append(line).Append("\r\n");
			}
			if (methodOverride.Length > 0) req.Headers["X-HTTP-Method-Override"] = methodOverride;
			// The default type is applied only to body methods and only when the header text set
			// none.
			if (defaultContentType.Length > 0 && string.IsNullOrEmpty(req.ContentType) && (method == "PUT" || method == "POST" || method == "PATCH")) req.ContentType = defaultContentType;
			if (authorization.Length > 0) {
				req.Headers["Authorization"] = authorization;
				sent.Append("Authorization: ").Append(authorization).Append("\r\n");
			}
			transferredRequestHeaders = Encoding.UTF8.GetBytes(sent.ToString());
			transferredRequestBody.Clear();
			try {
				// Only these three methods write a body; the rest send headers alone.
				if (method == "PUT" || method == "POST" || method == "PATCH") WriteBody(req);
				using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse()) ReadResponse(resp);
				// The certificate is captured only after a response that did not throw.
				if (req.ServicePoint.Certificate != null) serverCertificate = new Certificate2(new CertEntry(req.ServicePoint.Certificate.GetRawCertData()));
			} catch (WebException ex) {
				HttpWebResponse resp = ex.Response as HttpWebResponse;
				// With no response to read, the failure is wrapped together with 301 and the
				// exception's message.
				if (resp == null) throw new ServiceException(ex, 301, ex.Message);
				// Reading with success false keeps an error body in memory even in download mode,
				// so the status, headers and body stay readable after the throw.
				using (resp) ReadResponse(resp, false);
				throw new ServiceException(statusCode, statusLine);
			}
		}

		/// <summary>
		/// Some headers must be set through HttpWebRequest properties rather than the Headers
		/// collection; Host, Connection and Expect are dropped. The long.Parse and DateTime.Parse
		/// calls can throw outside the try block in Send.
		/// </summary>
		private static void SetHeader(HttpWebRequest req, string name, string value) {
			switch (name.ToLowerInvariant()) {
				case "content-type": req.ContentType = value; break;
				case "content-length": req.ContentLength = long.Parse(value, CultureInfo.InvariantCulture); break;
				case "accept": req.Accept = value; break;
				case "user-agent": req.UserAgent = value; break;
				case "host": case "connection": case "expect": break;
				case "date": req.Date = DateTime.Parse(value, CultureInfo.InvariantCulture); break;
				case "range":
					// "bytes=100-199" gives AddRange(100, 199), while "bytes=500-" has an empty
					// end and gives AddRange(500).
					string[] r = value.Replace("bytes=", "").Split('-');
					long from = long.Parse(r[0], CultureInfo.InvariantCulture);
					if (r.Length > 1 && r[1].Length > 0) req.AddRange(from, long.Parse(r[1], CultureInfo.InvariantCulture)); else req.AddRange(from);
					break;
				default: req.Headers[name] = value; break;
			}
		}

		/// <summary>The body: the upload stream when set, else the request data.</summary>
		private void WriteBody(HttpWebRequest req) {
			// Without an upload stream the length always comes from requestData, whatever
			// SetContentLength set, and the body is recorded only while transferredRequest is on.
			if (uploadStream == null) {
				req.ContentLength = requestData.Length;
				using (Stream s = req.GetRequestStream()) s.Write(requestData, 0, requestData.Length);
				if (transferredRequest) transferredRequestBody.Set(requestData);
				return;
			}
			if (contentLength >= 0) req.ContentLength = contentLength; else req.SendChunked = true;
			byte[] buffer = new byte[bufferSize];
			using (Stream s = req.GetRequestStream()) {
				int n;
				// The loop ends at the end of the stream or at the first check after abort is
				// called.
				while (!aborted && (n = uploadStream.Read(buffer, 0, buffer.Length)) > 0) {
					s.Write(buffer, 0, n);
					OnTransfer("upload", n, buffer, 0, false);
				}
			}
		}

		private void ReadResponse(HttpWebResponse resp, bool success = true) {
			statusCode = (int)resp.StatusCode;
			// A version of 1.1 with a status of 200 and the description OK gives "HTTP/1.1 200
			// OK".
			statusLine = "HTTP/" + resp.ProtocolVersion + " " + statusCode + " " + resp.StatusDescription;
			responseHeaderList = resp.Headers;
			StringBuilder h = new StringBuilder();
			foreach (string key in resp.Headers.AllKeys) h.Append(key).Append(": ").Append(resp.Headers[key]).Append("\r\n");
			responseHeaders = h.ToString();
			OnStatus(new TextBuffer(statusLine));
			OnHeaders(new TextBuffer(responseHeaders));
			Stream target = null;
			bool ownsTarget = false;
			// The download stream wins over the local file, and an empty local file path leaves
			// the body in memory.
			if (success && downloadMode) {
				if (downloadStream != null) target = downloadStream.BaseStream;
				else if (localFile.GetLength() > 0) { target = File.Create(localFile.GetText()); ownsTarget = true; }
			}
			MemoryStream memory = new MemoryStream();
			try {
				using (Stream body = resp.GetResponseStream()) {
					byte[] buffer = new byte[bufferSize];
					int n;
					while (!aborted && (n = body.Read(buffer, 0, buffer.Length)) > 0) {
						(target ?? memory).Write(buffer, 0, n);
						OnTransfer("download", n, buffer, 0, false);
					}
				}
			} finally {
				// Only a file opened here is closed; the caller's download stream stays open.
				if (ownsTarget) target.Close();
			}
			responseBody = memory.ToArray();
		}
	}
}
