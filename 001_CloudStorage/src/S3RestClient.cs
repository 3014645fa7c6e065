/*
 * S3RestClient makes REST calls to S3-compatible services. Each public operation checks its
 * inputs, builds a method, bucket, key, query pairs, headers and body, and calls SendAsync.
 * SendAsync adds the shared queryParams and OtherHeaders, signs the request, sends it with
 * HttpWebRequest and raises the log, header and transfer events. The XML answer is then parsed
 * into Objects, Parts, ParsedHeaders or ObjectData. Settings, the result lists and the in-flight
 * request are instance fields, so each call overwrites the results of the previous one. The
 * synchronous methods at the end block on the async ones with no cancellation token, so only
 * Interrupt or the timeout can stop them.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using nsoftware.async.CloudStorage;

namespace CloudStorage {
	/// <summary>The async family's S3 client behind the public S3 and Amazons3 components: REST calls on buckets and
	/// objects, signed with AWS Signature V4 by RequestSigner (the sync family's signer), XML answers. The endpoint is the
	/// setting CloudStorageS3URL (environment variable, else appSettings key; path-style requests), else the service
	/// provider's. Every request goes through SendAsync, the one place that talks HTTP.</summary>
	internal sealed class S3RestClient : XmlResponseBase {
		private readonly ICertificateHolder events;
		private readonly ICloudClient tlsEvents;
		private readonly RequestSigner signer;
		/// <summary>
		/// SetRegion puts the region back to us-east-1 whenever it is given null or an empty value,
		/// so the region is never empty.
		/// </summary>
		private string accessKey = "", secretKey = "", bucket = "", region = "us-east-1", range = "", versionId = "";
		private string versionMarker = "", partMarker = "", otherHeaders = "", url = "";
		private int serviceProvider, timeout = 60;
		private bool useSSL = true, useVirtualHosting = true;
		/// <summary>
		/// objectData is the upload source and the download target whenever LocalFile is empty.
		/// </summary>
		private byte[] objectData = new byte[0];
		private ProxyData proxy;
		/// <summary>
		/// current is the request in flight; Interrupt aborts it, and SendAsync clears it when the
		/// request ends.
		/// </summary>
		private HttpWebRequest current;
		/// <summary>
		/// SendAsync adds queryParams to every request, and this class never clears them, so they
		/// stay in effect for all later calls.
		/// </summary>
		private readonly ObjectList2 objects = new ObjectList2(), parts = new ObjectList2(), queryParams = new ObjectList2();
		/// <summary>
		/// metadata is turned into x-amz-meta- headers on the next put or append and is cleared
		/// only after that put succeeds.
		/// </summary>
		private readonly ObjectList2 parsedHeaders = new ObjectList2(), metadata = new ObjectList2();

		public S3RestClient(object owner) : base(owner, owner) {
			// Either interface may be missing from the owner, which leaves the field null; every
			// use below goes through ?., so events are then simply not raised.
			events = owner as ICertificateHolder;
			tlsEvents = owner as ICloudClient;
			signer = new RequestSigner(this);
		}

		internal static string Setting(string key) {
			// The environment variable wins unless it is null or empty; only then is the
			// appSettings key read, which may also give null.
			string v = Environment.GetEnvironmentVariable(key);
#pragma warning disable 618
			// The obsolete-API warning is silenced for the ConfigurationSettings call.
			return string.IsNullOrEmpty(v) ? System.Configuration.ConfigurationSettings.AppSettings[key] : v;
#pragma warning restore 618
		}

		// ---- settings (the S3 component's Get/Set names, and the Amazons3 component's names for the same) ----
		public string GetAccessKey() { return accessKey; }
		public void SetAccessKey(string value) { accessKey = value ?? ""; }
		public string GetBucket() { return bucket; }
		public void SetBucket(string value) { bucket = value ?? ""; }
		public byte[] GetObjectData() { return objectData; }
		public void SetObjectData(byte[] value) { objectData = value ?? new byte[0]; }
		public string GetSecretKey() { return secretKey; }
		public string SecretKey() { return secretKey; }
		public void SetSecretKey(string value) { secretKey = value ?? ""; }
		public string GetRegion() { return region; }
		public string Region() { return region; }
		public void SetRegion(string value) { region = string.IsNullOrEmpty(value) ? "us-east-1" : value; }
		public string GetRange() { return range; }
		public string Range() { return range; }
		public void SetRange(string value) { range = value ?? ""; }
		public string GetVersionId() { return versionId; }
		public string VersionId() { return versionId; }
		public void SetVersionId(string value) { versionId = value ?? ""; }
		public string GetVersionMarker() { return versionMarker; }
		public string VersionMarker() { return versionMarker; }
		public void SetVersionMarker(string value) { versionMarker = value ?? ""; }
		public string GetPartMarker() { return partMarker; }
		public string PartMarker() { return partMarker; }
		public void SetPartMarker(string value) { partMarker = value ?? ""; }
		public string OtherHeaders() { return otherHeaders; }
		/// <summary>
		/// new hides the base member of the same name. The text is parsed in SendAsync as one
		/// "Name: value" header per line.
		/// </summary>
		public new void SetOtherHeaders(string value) { otherHeaders = value ?? ""; }
		public int GetServiceProvider() { return serviceProvider; }
		public void SetServiceProvider(int value) { serviceProvider = value; }
		public bool GetUseSSL() { return useSSL; }
		public bool UseSSL() { return useSSL; }
		public void SetUseSSL(bool value) { useSSL = value; }
		public bool GetUseVirtualHosting() { return useVirtualHosting; }
		public bool UseVirtualHosting() { return useVirtualHosting; }
		public void SetUseVirtualHosting(bool value) { useVirtualHosting = value; }
		/// <summary>The request timeout in seconds (0: none).</summary>
		public void SetTimeout(int value) { if (value < 0) throw new ApiException(202, "Timeout must not be negative."); timeout = value; }
		public ProxyData GetProxy() { return proxy; }
		public void SetProxy(ProxyData value) { proxy = value; }
		public ObjectList2 GetParts() { return parts; }
		public ObjectList2 Parts() { return parts; }
		public ObjectList2 Objects() { return objects; }
		public ObjectList2 GetQueryParams() { return queryParams; }
		public ObjectList2 QueryParams() { return queryParams; }
		public ObjectList2 ParsedHeaders() { return parsedHeaders; }

		/// <summary>The service's address: the one set by Config("URL=..."), else the CloudStorageS3URL setting, else the
		/// provider's endpoint for the region.</summary>
		public string ServiceUrl() {
			// A URL set through Config wins over both the setting and the provider endpoint.
			if (url != "") return url;
			string setting = Setting("CloudStorageS3URL");
			if (!string.IsNullOrEmpty(setting)) return setting.TrimEnd('/');
			string scheme = useSSL ? "https://" : "http://";
			switch (serviceProvider) {
				case 1: return scheme + region + ".digitaloceanspaces.com";
				case 2: return scheme + "storage.googleapis.com";
				case 3: return scheme + "s3." + region + ".wasabisys.com";
				case 4: return scheme + "s3." + region + ".backblazeb2.com";
				default: return scheme + (region == "us-east-1" ? "s3.amazonaws.com" : "s3." + region + ".amazonaws.com");
			}
		}

		private string Url(string bucketName, string objectName) {
			string baseUrl = ServiceUrl();
			// Each path segment is encoded on its own, so slashes between segments are kept; a
			// null object name gives no key path.
			string key = objectName == null ? "" : "/" + string.Join("/", Array.ConvertAll(objectName.Split('/'), TextFormat.UrlEncode));
			// With no bucket the request goes to the service root, as ListBuckets needs.
			if (string.IsNullOrEmpty(bucketName)) return baseUrl + "/";
			// Virtual-hosted style (bucket.host) for the provider's endpoint; a set endpoint is taken as it is (path style).
			if (useVirtualHosting && url == "" && string.IsNullOrEmpty(Setting("CloudStorageS3URL"))) {
				int hostStart = baseUrl.IndexOf("://", StringComparison.Ordinal) + 3;
				return baseUrl.Substring(0, hostStart) + bucketName + "." + baseUrl.Substring(hostStart) + (key == "" ? "/" : key);
			}
			return baseUrl + "/" + bucketName + key;
		}

		/// <summary>A "name" or "name=value" setting (URL and Region read and set, LastCanonicalRequest read); returns the value.</summary>
		public string Config(string configurationString) {
			string s = configurationString ?? "";
			int eq = s.IndexOf('=');
			// "Region=eu-west-1" splits into name and value; "Region" alone has a null value and
			// only reads the setting.
			string name = (eq < 0 ? s : s.Substring(0, eq)).Trim(), value = eq < 0 ? null : s.Substring(eq + 1).Trim();
			if (name.Equals("Region", StringComparison.OrdinalIgnoreCase)) { if (value != null) SetRegion(value); return region; }
			// Setting URL to an empty value clears the override, and ServiceUrl falls back to the
			// setting or the provider endpoint.
			if (name.Equals("URL", StringComparison.OrdinalIgnoreCase)) { if (value != null) url = value.TrimEnd('/'); return ServiceUrl(); }
			// LastCanonicalRequest can only be read; given a value, it falls through to the
			// unknown-setting error.
			if (name.Equals("LastCanonicalRequest", StringComparison.OrdinalIgnoreCase) && value == null) return signer.GetCanonicalRequest();
			throw new ApiException(201, "Unknown configuration setting: " + name);
		}

		public void AddMetadata(string name, string value) { metadata.Add(new QueryParam(name, value)); }
		public void AddQueryParam(string name, string value) { queryParams.Add(new QueryParam(name, value)); }

		/// <summary>Aborts the request in progress.</summary>
		public void Interrupt() { HttpWebRequest r = current; if (r != null) r.Abort(); }

		// ---- the HTTP seam ----
		internal sealed class Response {
			public int Status;
			public byte[] Body;
			/// <summary>
			/// LoadXml throws XmlException on an empty or non-XML body; Fail catches that case.
			/// </summary>
			public XmlDocument Xml() { XmlDocument doc = new XmlDocument(); doc.LoadXml(Encoding.UTF8.GetString(Body)); return doc; }
		}

		/// <summary>Sends one signed request (query: name/value pairs, sub-resources with empty values) and returns the
		/// answer; an error answer (status 300 and up) throws ApiException with the status and the service's code and message.</summary>
		internal async Task<Response> SendAsync(string method, string bucketName, string objectName, string[] query, string[] headers, byte[] body, CancellationToken cancellationToken) {
			ObjectList q = new ObjectList(), h = new ObjectList();
			// Query items are read in name/value pairs; a trailing unpaired item is ignored, and a
			// null array adds nothing.
			for (int i = 0; i + 1 < (query ?? new string[0]).Length; i += 2) q.Add(new NameValuePair(query[i], query[i + 1]));
			// The shared query parameters come after the call's own pairs, in this order both in
			// the address and for the signer.
			foreach (QueryParam p in queryParams) q.Add(new NameValuePair(p.GetName(), p.GetValue()));
			for (int i = 0; i + 1 < (headers ?? new string[0]).Length; i += 2) h.Add(new NameValuePair(headers[i], headers[i + 1]));
			foreach (string line in otherHeaders.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)) {
				int colon = line.IndexOf(':');
				// Lines with no colon, or with a colon in first place, are dropped.
				if (colon > 0) h.Add(new NameValuePair(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()));
			}
			StringBuilder address = new StringBuilder(Url(bucketName, objectName));
			for (int i = 0; i < q.Count; i++) {
				NameValuePair p = (NameValuePair)q[i];
				// Names and values are both encoded, and a sub-resource with an empty value
				// becomes "name=", for example "?versioning=".
				address.Append(i == 0 ? '?' : '&').Append(TextFormat.UrlEncode(p.GetName())).Append('=').Append(TextFormat.UrlEncode(p.GetValue()));
			}
			string payloadHash;
			// A null body is hashed as an empty one.
			using (SHA256 sha = SHA256.Create()) payloadHash = RequestSigner.Hex(sha.ComputeHash(body ?? new byte[0]));
			TextBuffer authorization = new TextBuffer();
			signer.SetCredentials(accessKey, secretKey, "s3");
			// The address signed here must be the one requested below, because any later change to
			// the query would invalidate the signature.
			signer.Sign(false, method, region, address.ToString(), q, h, payloadHash, authorization);

			HttpWebRequest req = (HttpWebRequest)WebRequest.Create(address.ToString());
			req.Method = method;
			// With redirects off, a 3xx answer comes back as is and is turned into an ApiException
			// by the status check below.
			req.AllowAutoRedirect = false;
			if (proxy != null && proxy.GetServer() != "") {
				WebProxy wp = new WebProxy(proxy.GetServer(), proxy.GetPort());
				if (proxy.GetUser() != "") wp.Credentials = new NetworkCredential(proxy.GetUser(), proxy.GetPassword());
				req.Proxy = wp;
			}
			req.ServerCertificateValidationCallback = CheckServerCertificate;
			for (int i = 0; i < h.Count; i++) {
				NameValuePair p = (NameValuePair)h[i];
				string name = p.GetName();
				// Content-Type and Range are restricted headers on HttpWebRequest and must be set
				// through its members; setting them through Headers throws.
				if (name.Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) req.ContentType = p.GetValue();
				else if (name.Equals("Range", StringComparison.OrdinalIgnoreCase)) SetRange(req, p.GetValue());
				else req.Headers[name] = p.GetValue();
			}
			// The Authorization value is the one Sign wrote into the buffer above.
			req.Headers["Authorization"] = authorization.GetText();
			// ParsedHeaders is cleared here, so it holds only this request's response headers,
			// including those of an error answer.
			parsedHeaders.Clear();
			events?.FireLog(1, method + " " + address, "Request");
			// Storing the request before sending lets Interrupt abort it during the await.
			current = req;
			using (CancellationTokenSource cts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)) {
				// The timeout is in seconds, so 60 gives 60000 ms; 0 sets no timer.
				if (timeout > 0) cts.CancelAfter(timeout * 1000);
				// Cancelling by the caller or by the timer aborts the request, which surfaces as
				// the WebException handled below.
				using (cts.Token.Register(req.Abort)) {
					try {
						// A body goes out when it is non-empty, or even when empty for PUT and
						// POST, so those send Content-Length 0 (as copies do). A null body sends
						// nothing.
						if (body != null && (body.Length > 0 || method == "PUT" || method == "POST")) {
							req.ContentLength = body.Length;
							events?.FireStartTransfer(0);
							using (Stream s = await req.GetRequestStreamAsync().ConfigureAwait(false)) await s.WriteAsync(body, 0, body.Length).ConfigureAwait(false);
							// The transfer and progress events fire once, with the whole body at
							// 100 percent, after the write finishes.
							events?.FireTransfer(0, body.Length, 100, body);
							events?.FireProgress(0, body.Length, body.Length, 100);
							events?.FireEndTransfer(0);
						}
						using (HttpWebResponse resp = (HttpWebResponse)await req.GetResponseAsync().ConfigureAwait(false)) {
							// A HEAD answer has no body to read, so only its status and headers
							// are taken.
							Response r = await ReadAsync(resp, method != "HEAD");
							if (r.Status >= 300) throw Fail(r);
							return r;
						}
					} catch (WebException ex) when (ex.Response != null) {
						// An error answer's body is read so that Fail can take the service's code
						// and message from it.
						using (HttpWebResponse resp = (HttpWebResponse)ex.Response) throw Fail(await ReadAsync(resp, true));
					} catch (WebException ex) {
						// If the linked token fired, the caller's own token decides the error: 103
						// "Interrupted." when it was cancelled, else 301 "Timeout." from the
						// timer.
						if (cts.IsCancellationRequested) throw new ApiException(ex, cancellationToken.IsCancellationRequested ? 103 : 301, cancellationToken.IsCancellationRequested ? "Interrupted." : "Timeout.");
						// An abort from Interrupt shows as RequestCanceled and is reported as 103;
						// other network failures are 300.
						throw new ApiException(ex, ex.Status == WebExceptionStatus.RequestCanceled ? 103 : 300, ex.Message);
					} finally {
						current = null;
					}
				}
			}
		}

		private static void SetRange(HttpWebRequest req, string value) {
			// "bytes=100-199" splits into "100" and "199" and adds the range 100 to 199;
			// "bytes=100-" has an empty second end and adds an open range from 100.
			string[] ends = value.Substring(value.IndexOf('=') + 1).Split('-');
			if (ends[1].Length == 0) req.AddRange(long.Parse(ends[0], CultureInfo.InvariantCulture));
			else req.AddRange(long.Parse(ends[0], CultureInfo.InvariantCulture), long.Parse(ends[1], CultureInfo.InvariantCulture));
		}

		private bool CheckServerCertificate(object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors errors) {
			byte[] encoded = cert.GetRawCertData();
			// The raw server certificate is recorded before the decision is made.
			sslServerCertEncoded = encoded;
			CertificateHandle accept = GetSSLAcceptServerCert();
			// The certificate is accepted when the chain has no policy errors, or when its raw
			// bytes equal those of the configured accepted certificate.
			bool[] accepted = { errors == SslPolicyErrors.None || (accept != null && Convert.ToBase64String(encoded) == Convert.ToBase64String(accept.Encoded())) };
			// The decision is passed in an array so the SSLServerAuthentication handler can change
			// it; the value read afterwards is what the connection uses.
			tlsEvents?.FireSSLServerAuthentication(encoded, cert.Subject, cert.Issuer, errors == SslPolicyErrors.None ? "OK" : errors.ToString(), accepted);
			return accepted[0];
		}

		private async Task<Response> ReadAsync(HttpWebResponse resp, bool readBody) {
			events?.FireLog(1, (int)resp.StatusCode + " " + resp.StatusDescription, "Response");
			foreach (string name in resp.Headers.AllKeys) {
				// Each response header is added to ParsedHeaders and raised as a Header event.
				parsedHeaders.Add(new Header(name, resp.Headers[name]));
				events?.FireHeader(name, resp.Headers[name]);
			}
			// The body stays empty unless it is read below.
			Response r = new Response { Status = (int)resp.StatusCode, Body = new byte[0] };
			if (!readBody) return r;
			using (Stream s = resp.GetResponseStream()) using (MemoryStream m = new MemoryStream()) {
				events?.FireStartTransfer(1);
				await s.CopyToAsync(m).ConfigureAwait(false);
				r.Body = m.ToArray();
			}
			// The download events fire once, after the whole body is in memory.
			events?.FireTransfer(1, r.Body.Length, 100, r.Body);
			events?.FireProgress(1, r.Body.Length, r.Body.Length, 100);
			events?.FireEndTransfer(1);
			return r;
		}

		private static ApiException Fail(Response r) {
			// If the body cannot be parsed as XML, the message stays "HTTP <status>", for example
			// "HTTP 404".
			string message = "HTTP " + r.Status;
			try {
				XmlElement e = r.Xml().DocumentElement;
				// With an XML error body the message reads "<status> <Code>: <Message>"; a missing
				// element adds an empty text.
				message = r.Status + " " + e["Code"]?.InnerText + ": " + e["Message"]?.InnerText;
			} catch (XmlException) { }
			return new ApiException(r.Status, message);
		}

		/// <summary>
		/// A missing child element reads as "", so optional fields never throw here.
		/// </summary>
		private static string Text(System.Xml.XmlNode node, string name) { System.Xml.XmlNode n = node[name]; return n == null ? "" : n.InnerText; }

		// ---- buckets ----
		private void RequireBucket() { if (bucket == "") throw new ApiException(102, "Bucket must be set."); }

		public async Task CreateBucketAsync(CancellationToken ct) {
			RequireBucket();
			// In us-east-1 the bucket is created with an empty body; any other region sends its
			// name as the LocationConstraint.
			byte[] body = region == "us-east-1" ? new byte[0] : Encoding.UTF8.GetBytes(
				"<CreateBucketConfiguration xmlns=\"http://s3.amazonaws.com/doc/2006-03-01/\"><LocationConstraint>" + region + "</LocationConstraint></CreateBucketConfiguration>");
			await SendAsync("PUT", bucket, null, null, null, body, ct);
		}

		public async Task DeleteBucketAsync(CancellationToken ct) { RequireBucket(); await SendAsync("DELETE", bucket, null, null, null, null, ct); }

		public async Task<bool> BucketExistsAsync(CancellationToken ct) {
			RequireBucket();
			// Only a 404 means the bucket does not exist; any other error is thrown to the caller.
			try { await SendAsync("HEAD", bucket, null, null, null, null, ct); return true; } catch (ApiException ex) when (ex.GetCode() == 404) { return false; }
		}

		/// <summary>Lists the account's buckets, handing each name and creation date to onBucket.</summary>
		public async Task ListBucketsAsync(Action<string, string> onBucket, CancellationToken ct) {
			// A null bucket sends the request to the service root.
			XmlDocument doc = (await SendAsync("GET", null, null, null, null, null, ct)).Xml();
			foreach (XmlElement b in doc.GetElementsByTagName("Bucket")) onBucket(Text(b, "Name"), Text(b, "CreationDate"));
		}

		public async Task<string> GetBucketLocationAsync(CancellationToken ct) {
			RequireBucket();
			// The location is the text of the answer's root element.
			return (await SendAsync("GET", bucket, null, new[] { "location", "" }, null, null, ct)).Xml().DocumentElement.InnerText;
		}

		public async Task SetVersioningAsync(bool enabled, CancellationToken ct) {
			RequireBucket();
			byte[] body = Encoding.UTF8.GetBytes("<VersioningConfiguration xmlns=\"http://s3.amazonaws.com/doc/2006-03-01/\"><Status>"
				+ (enabled ? "Enabled" : "Suspended") + "</Status></VersioningConfiguration>");
			// The versioning sub-resource is sent as "?versioning=" with the Status document as
			// the body.
			await SendAsync("PUT", bucket, null, new[] { "versioning", "" }, null, body, ct);
		}

		public async Task<bool> CheckVersioningEnabledAsync(CancellationToken ct) {
			RequireBucket();
			XmlDocument doc = (await SendAsync("GET", bucket, null, new[] { "versioning", "" }, null, null, ct)).Xml();
			// A missing Status (never configured) or "Suspended" both give false.
			return Text(doc.DocumentElement, "Status") == "Enabled";
		}

		/// <summary>Lists the bucket's objects into Objects.</summary>
		public async Task ListObjectsAsync(CancellationToken ct) {
			RequireBucket();
			objects.Clear();
			// Only the shared query parameters refine this listing, so a prefix or marker must be
			// added through AddQueryParam first.
			XmlElement root = (await SendAsync("GET", bucket, null, null, null, null, ct)).Xml().DocumentElement;
			foreach (XmlElement c in root.GetElementsByTagName("Contents")) {
				XmlElement owner = c["Owner"];
				// Prefixing "0" turns an empty Size into "0" and leaves "123" as 123 ("0123").
				// ETag quotes are trimmed.
				objects.Add(new S3Object {
					ObjectName = Text(c, "Key"), Size = long.Parse("0" + Text(c, "Size"), CultureInfo.InvariantCulture), LastModified = Text(c, "LastModified"),
					ETag = Text(c, "ETag").Trim('"'), StorageClass = Text(c, "StorageClass"),
					OwnerId = owner == null ? "" : Text(owner, "ID"), OwnerDisplayName = owner == null ? "" : Text(owner, "DisplayName") });
			}
		}

		/// <summary>Lists the bucket's unfinished multipart uploads into Objects (name and UploadId).</summary>
		public async Task ListMultipartUploadsAsync(CancellationToken ct) {
			RequireBucket();
			objects.Clear();
			// The uploads sub-resource lists the bucket's multipart uploads; the initiation time
			// is stored as LastModified.
			XmlDocument doc = (await SendAsync("GET", bucket, null, new[] { "uploads", "" }, null, null, ct)).Xml();
			foreach (XmlElement u in doc.GetElementsByTagName("Upload"))
				objects.Add(new S3Object { ObjectName = Text(u, "Key"), UploadId = Text(u, "UploadId"), LastModified = Text(u, "Initiated"), StorageClass = Text(u, "StorageClass") });
		}

		// ---- objects ----
		private static void RequireName(string objectName) { if (string.IsNullOrEmpty(objectName)) throw new ApiException(102, "The object name must be set."); }

		/// <summary>
		/// LocalFile wins over ObjectData and is read into memory whole.
		/// </summary>
		private byte[] Content() { return GetLocalFile() != "" ? File.ReadAllBytes(GetLocalFile()) : objectData; }

		private string[] PutHeaders() {
			// Each metadata pair becomes one header, for example "author" becomes
			// "x-amz-meta-author".
			string[] h = new string[metadata.Count * 2];
			for (int i = 0; i < metadata.Count; i++) { QueryParam m = (QueryParam)metadata[i]; h[2 * i] = "x-amz-meta-" + m.GetName(); h[2 * i + 1] = m.GetValue(); }
			return h;
		}

		/// <summary>Puts the object with the content of LocalFile, else ObjectData, and the metadata added since the last put.</summary>
		public async Task CreateObjectAsync(string objectName, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			await SendAsync("PUT", bucket, objectName, null, PutHeaders(), Content(), ct);
			// If the PUT throws, this line is not reached and the metadata stays for the next
			// attempt.
			metadata.Clear();
		}

		/// <summary>Adds the content of LocalFile, else ObjectData, to the end of the object (a new object when there is none).</summary>
		public async Task AppendObjectAsync(string objectName, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			byte[] old;
			// The whole current object is downloaded, and a 404 counts as empty, so appending to a
			// missing key creates it.
			try { old = (await SendAsync("GET", bucket, objectName, null, null, null, ct)).Body; } catch (ApiException ex) when (ex.GetCode() == 404) { old = new byte[0]; }
			// The object is rewritten in full as the old bytes followed by the new ones.
			byte[] add = Content(), all = new byte[old.Length + add.Length];
			Buffer.BlockCopy(old, 0, all, 0, old.Length);
			Buffer.BlockCopy(add, 0, all, old.Length, add.Length);
			await SendAsync("PUT", bucket, objectName, null, PutHeaders(), all, ct);
			metadata.Clear();
		}

		/// <summary>Gets the object (its VersionId, its Range or from StartByte) into LocalFile, else ObjectData.</summary>
		public async Task GetObjectAsync(string objectName, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			string file = GetLocalFile();
			// The Overwrite check is skipped when StartByte is set, because that case appends to
			// the existing file.
			if (file != "" && File.Exists(file) && !GetOverwrite() && StartByte == 0) throw new ApiException(608, "LocalFile exists and Overwrite is set to False.");
			// Range wins over StartByte; StartByte 1000 alone gives "bytes=1000-".
			string r = range != "" ? range : StartByte > 0 ? "bytes=" + StartByte + "-" : "";
			// A set VersionId fetches that version; the Range header is applied through SetRange
			// in SendAsync.
			Response resp = await SendAsync("GET", bucket, objectName, versionId == "" ? null : new[] { "versionId", versionId }, r == "" ? null : new[] { "Range", r }, null, ct);
			if (file == "") { objectData = resp.Body; return; }
			// A nonzero StartByte appends to the file; otherwise the file is created or truncated.
			using (FileStream f = new FileStream(file, StartByte > 0 ? FileMode.Append : FileMode.Create)) f.Write(resp.Body, 0, resp.Body.Length);
		}

		/// <summary>Reads the object's headers (HEAD) into ParsedHeaders.</summary>
		public async Task GetObjectInfoAsync(string objectName, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			// The headers land in ParsedHeaders through ReadAsync.
			await SendAsync("HEAD", bucket, objectName, versionId == "" ? null : new[] { "versionId", versionId }, null, null, ct);
		}

		public async Task DeleteObjectAsync(string objectName, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			await SendAsync("DELETE", bucket, objectName, versionId == "" ? null : new[] { "versionId", versionId }, null, null, ct);
		}

		private string CopySource(string srcObjectName) {
			// The copy source is always in this client's bucket; a set VersionId selects the
			// source version, not the destination's.
			return "/" + bucket + "/" + string.Join("/", Array.ConvertAll(srcObjectName.Split('/'), TextFormat.UrlEncode)) + (versionId == "" ? "" : "?versionId=" + versionId);
		}

		/// <summary>Copies the bucket's object to destBucket (this bucket when empty) under destObjectName.</summary>
		public async Task CopyObjectAsync(string srcObjectName, string destBucket, string destObjectName, CancellationToken ct) {
			RequireBucket(); RequireName(srcObjectName); RequireName(destObjectName);
			// An empty, non-null body makes the PUT carry Content-Length 0.
			await SendAsync("PUT", string.IsNullOrEmpty(destBucket) ? bucket : destBucket, destObjectName, null, new[] { "x-amz-copy-source", CopySource(srcObjectName) }, new byte[0], ct);
		}

		/// <summary>Copies the bucket's object (its Range, if set) as part destPartNumber of a multipart upload.</summary>
		public async Task CopyPartAsync(string srcObjectName, string destBucket, string destObjectName, int destPartNumber, string destUploadId, CancellationToken ct) {
			RequireBucket(); RequireName(srcObjectName); RequireName(destObjectName);
			// The client's Range is reused as the range of the source to copy.
			string[] h = range == "" ? new[] { "x-amz-copy-source", CopySource(srcObjectName) }
				: new[] { "x-amz-copy-source", CopySource(srcObjectName), "x-amz-copy-source-range", range };
			await SendAsync("PUT", string.IsNullOrEmpty(destBucket) ? bucket : destBucket, destObjectName,
				new[] { "partNumber", destPartNumber.ToString(CultureInfo.InvariantCulture), "uploadId", destUploadId }, h, new byte[0], ct);
		}

		public async Task AbortMultipartUploadAsync(string objectName, string uploadId, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			await SendAsync("DELETE", bucket, objectName, new[] { "uploadId", uploadId }, null, null, ct);
		}

		/// <summary>Lists the upload's parts into Parts (from PartMarker; PartMarker then holds the next page's marker).</summary>
		public async Task ListPartsAsync(string objectName, string uploadId, CancellationToken ct) {
			parts.Clear();
			// A set partMarker continues a previous partial listing.
			string[] q = partMarker == "" ? new[] { "uploadId", uploadId } : new[] { "uploadId", uploadId, "part-number-marker", partMarker };
			XmlElement root = (await SendAsync("GET", bucket, objectName, q, null, null, ct)).Xml().DocumentElement;
			foreach (XmlElement p in root.GetElementsByTagName("Part"))
				parts.Add(new S3Part { PartNumber = int.Parse(Text(p, "PartNumber"), CultureInfo.InvariantCulture), Size = long.Parse("0" + Text(p, "Size"), CultureInfo.InvariantCulture),
					ETag = Text(p, "ETag"), LastModified = Text(p, "LastModified") });
			// The marker is kept only when the answer says it is truncated; otherwise it is
			// cleared to end paging.
			partMarker = Text(root, "IsTruncated") == "true" ? Text(root, "NextPartNumberMarker") : "";
		}

		/// <summary>Completes the upload from all of its parts.</summary>
		public async Task CompleteMultipartUploadAsync(string objectName, string uploadId, CancellationToken ct) {
			RequireBucket(); RequireName(objectName);
			StringBuilder xml = new StringBuilder("<CompleteMultipartUpload>");
			// The marker is reset so completion lists from the first part. Pages are then fetched
			// until the marker is empty, so parts from every page go into the document in the
			// order they were listed.
			partMarker = "";
			do {
				await ListPartsAsync(objectName, uploadId, ct);
				// ETags go in as the listing returned them, without trimming quotes.
				foreach (S3Part p in parts) xml.Append("<Part><PartNumber>").Append(p.PartNumber).Append("</PartNumber><ETag>").Append(p.ETag).Append("</ETag></Part>");
			} while (partMarker != "");
			Response r = await SendAsync("POST", bucket, objectName, new[] { "uploadId", uploadId }, null, Encoding.UTF8.GetBytes(xml.Append("</CompleteMultipartUpload>").ToString()), ct);
			// S3 may answer 200 with an error document.
			if (r.Body.Length > 0 && r.Xml().DocumentElement.Name == "Error") throw Fail(new Response { Status = 500, Body = r.Body });
		}

		/// <summary>A presigned GET address of the object (its VersionId), valid for expires seconds: Signature V4 in the query,
		/// the host the only signed header, the payload unsigned.</summary>
		public string GetLink(string objectName, int expires) {
			RequireBucket(); RequireName(objectName);
			// The link uses the same address style (virtual-hosted or path) as normal requests.
			Uri uri = new Uri(Url(bucket, objectName));
			// The timestamp has the compact form yyyyMMddTHHmmssZ; its first eight characters are
			// the date used in the scope.
			string now = DateTime.UtcNow.ToString("yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture);
			string scope = now.Substring(0, 8) + "/" + region + "/s3/aws4_request";
			// Ordinal sorting puts the query in the byte order the canonical request needs.
			SortedDictionary<string, string> q = new SortedDictionary<string, string>(StringComparer.Ordinal) {
				{ "X-Amz-Algorithm", "AWS4-HMAC-SHA256" }, { "X-Amz-Credential", accessKey + "/" + scope }, { "X-Amz-Date", now },
				{ "X-Amz-Expires", expires.ToString(CultureInfo.InvariantCulture) }, { "X-Amz-SignedHeaders", "host" } };
			if (versionId != "") q["versionId"] = versionId;
			List<string> pairs = new List<string>();
			foreach (KeyValuePair<string, string> p in q) pairs.Add(TextFormat.UrlEncode(p.Key) + "=" + TextFormat.UrlEncode(p.Value));
			string query = string.Join("&", pairs);
			// The canonical request lists the method, path, sorted query, the host header line, a
			// blank line, the signed header names and UNSIGNED-PAYLOAD. The port is included only
			// when it is not the default, for example localhost:9000.
			string canonical = "GET\n" + uri.AbsolutePath + "\n" + query + "\nhost:" + (uri.IsDefaultPort ? uri.Host : uri.Host + ":" + uri.Port) + "\n\nhost\nUNSIGNED-PAYLOAD";
			// The signing key starts as "AWS4" plus the secret key.
			byte[] key = Encoding.UTF8.GetBytes("AWS4" + secretKey);
			using (SHA256 sha = SHA256.Create()) {
				string toSign = "AWS4-HMAC-SHA256\n" + now + "\n" + scope + "\n" + RequestSigner.Hex(sha.ComputeHash(Encoding.UTF8.GetBytes(canonical)));
				// The key is chained through HMACs of the scope parts in order: date, region,
				// "s3", then "aws4_request".
				foreach (string part in scope.Split('/')) key = Hmac(key, part);
				// The signature is appended last, outside the query that was signed.
				return uri.GetLeftPart(UriPartial.Path) + "?" + query + "&X-Amz-Signature=" + RequestSigner.Hex(Hmac(key, toSign));
			}
		}

		private static byte[] Hmac(byte[] key, string text) { using (HMACSHA256 h = new HMACSHA256(key)) return h.ComputeHash(Encoding.UTF8.GetBytes(text)); }

		// ---- the Amazons3 component's synchronous calls (it runs each on a worker task) ----
		private static T Wait<T>(Task<T> task) { return task.GetAwaiter().GetResult(); }
		/// <summary>
		/// GetResult blocks the caller and rethrows the task's own exception, not an
		/// AggregateException.
		/// </summary>
		private static void Wait(Task task) { task.GetAwaiter().GetResult(); }
		/// <summary>
		/// These calls pass CancellationToken.None, so only Interrupt or the timeout can stop them
		/// early.
		/// </summary>
		public void AbortMultipartUpload(string objectName, string uploadId) { Wait(AbortMultipartUploadAsync(objectName, uploadId, CancellationToken.None)); }
		public void AppendObject(string objectName) { Wait(AppendObjectAsync(objectName, CancellationToken.None)); }
		public bool BucketExists() { return Wait(BucketExistsAsync(CancellationToken.None)); }
		public bool CheckVersioningEnabled() { return Wait(CheckVersioningEnabledAsync(CancellationToken.None)); }
		public void CompleteMultipartUpload(string objectName, string uploadId) { Wait(CompleteMultipartUploadAsync(objectName, uploadId, CancellationToken.None)); }
		public void CopyObject(string src, string destBucket, string dest) { Wait(CopyObjectAsync(src, destBucket, dest, CancellationToken.None)); }
		public void CopyPart(string src, string destBucket, string dest, int partNumber, string uploadId) { Wait(CopyPartAsync(src, destBucket, dest, partNumber, uploadId, CancellationToken.None)); }
		public void CreateBucket() { Wait(CreateBucketAsync(CancellationToken.None)); }
		public void CreateObject(string objectName) { Wait(CreateObjectAsync(objectName, CancellationToken.None)); }
		public void DeleteBucket() { Wait(DeleteBucketAsync(CancellationToken.None)); }
		public void DeleteObject(string objectName) { Wait(DeleteObjectAsync(objectName, CancellationToken.None)); }
		public void DisableVersioning() { Wait(SetVersioningAsync(false, CancellationToken.None)); }
		public void EnableVersioning() { Wait(SetVersioningAsync(true, CancellationToken.None)); }
		public string GetBucketLocation() { return Wait(GetBucketLocationAsync(CancellationToken.None)); }
		public void GetObject(string objectName) { Wait(GetObjectAsync(objectName, CancellationToken.None)); }
		public void SetContainer(string value) { SetBucket(value); }
		/// <summary>
		/// This one returns the task without waiting, so the caller must await it.
		/// </summary>
		public Task DownloadFileAsync(string objectName) { return GetObjectAsync(objectName, CancellationToken.None); }
		public void GetObjectInfo(string objectName) { Wait(GetObjectInfoAsync(objectName, CancellationToken.None)); }
		public void ListBuckets(Action<string, string> onBucket) { Wait(ListBucketsAsync(onBucket, CancellationToken.None)); }
		public void ListObjects() { Wait(ListObjectsAsync(CancellationToken.None)); }
		/// <summary>Lets the events and continuations that wait for this thread run.</summary>
		public void DoEvents() { Thread.Yield(); }
	}
}
