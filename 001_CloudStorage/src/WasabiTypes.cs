using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

// The types that WasabiStorage.API.Net.cs names and no file declares, written from
// their uses there: S3CompatibleClientBase<,,> the S3-style client base (bucket and object URLs, AWS Signature V4 signed
// requests, the XML answer selected by path), its bucket/object/part entry records WasabiBucketEntry, WasabiObjectEntry, WasabiPartEntry, the
// owner's event sink IWasabiEventSink, the compliance settings BucketComplianceSettings (bucket) and ObjectComplianceSettings (object), and the XML writer SimpleXmlWriter.
namespace CloudStorage {
	/// <summary>The base of an S3-compatible client: bucket and object URLs on the provider's endpoint,
	/// requests signed with AWS Signature V4 from its credentials, the XML answers read by path (b, T, I, g),
	/// and the bucket, object and part lists whose entries the client creates (Gf, Gm, GQ).</summary>
	internal abstract class S3CompatibleClientBase<TBucket, TObject, TPart> : XmlResponseBase {
		/// <summary>The bucket the object calls work on.</summary>
		protected internal readonly TextBuffer2 bucket = new TextBuffer2();
		/// <summary>A rename may replace an object that is there (OverwriteOnRename).</summary>
		protected internal bool overwriteOnRename = true;
		private readonly int provider;
		private readonly RequestSigner signer;
		private string accessKey = "", secretKey = "", region = "us-east-1", url = "";

		protected S3CompatibleClientBase(object owner, object context, int provider) : base(owner, context) {
			this.provider = provider;
			signer = new RequestSigner(this);
		}

		/// <summary>A new bucket, object and part entry.</summary>
		protected internal abstract TBucket Gf();
		protected internal abstract TObject Gm();
		protected internal abstract TPart GQ();
		/// <summary>The bucket, object and part lists.</summary>
		protected internal abstract ObjectList2 GX();
		protected internal abstract ObjectList2 Gc();
		protected internal abstract ObjectList2 Gt();
		/// <summary>A part of a multipart upload listed (the PartList event).</summary>
		public new abstract void k(int partNumber, string eTag, string lastModified, long size, string uploadId, string key, string storageClass);

		/// <summary>The settings of the S3 client: Bucket, AccessKey, SecretKey, Region and URL (the endpoint);
		/// the rest go to the transfer settings.</summary>
		protected internal override async Task<string> ExecuteBaseRequestAsync(CommandRequest request) {
			if (request.Matches("Bucket")) { if (request.IsQuery()) return bucket.GetText(); bucket.Set(request.GetValue()); return ""; }
			if (request.Matches("AccessKey")) { if (request.IsQuery()) return accessKey; accessKey = request.GetValue() ?? ""; return ""; }
			if (request.Matches("SecretKey")) { if (request.IsQuery()) return ""; secretKey = request.GetValue() ?? ""; return ""; }
			if (request.Matches("Region")) { if (request.IsQuery()) return region; region = request.GetValue() ?? ""; return ""; }
			if (request.Matches("URL")) { if (request.IsQuery()) return ServiceUrl(); url = (request.GetValue() ?? "").TrimEnd('/'); return ""; }
			return await base.ExecuteBaseRequestAsync(request);
		}

		/// <summary>The endpoint: the URL set, else the provider's for the region (3: Wasabi).</summary>
		private string ServiceUrl() {
			if (url.Length > 0) return url;
			switch (provider) {
				case 1: return "https://" + region + ".digitaloceanspaces.com";
				case 2: return "https://storage.googleapis.com";
				case 3: return region == "us-east-1" ? "https://s3.wasabisys.com" : "https://s3." + region + ".wasabisys.com";
				default: return region == "us-east-1" ? "https://s3.amazonaws.com" : "https://s3." + region + ".amazonaws.com";
			}
		}

		/// <summary>A bucket must be set before an object call.</summary>
		protected internal void qa() {
			if (bucket.Length() == 0) throw new ApiException(124, "Bucket must be specified before calling this method.");
		}

		public void SetContainer(string value) { bucket.Set(value); }

		/// <summary>Gets an object of the bucket into the output stream or local file, else the object data (A).</summary>
		public async Task DownloadFileAsync(string path) {
			qa();
			TextBuffer2 url = new TextBuffer2();
			e(bucket.GetText(), path, url);
			BeginTransfer(true);
			try {
				await SendRequestAsync2(url.GetText(), 1, "", false);
			} finally {
				FinishTransfer();
			}
			await StartUploadAsync(A, true);
		}

		/// <summary>The URL of an object in a bucket (path style, the key's segments URL-encoded); an empty path is the bucket.</summary>
		protected internal void e(string bucket, string path, TextBuffer2 result) {
			StringBuilder address = new StringBuilder(ServiceUrl()).Append('/').Append(Uri.EscapeDataString(bucket ?? ""));
			if (!string.IsNullOrEmpty(path)) {
				address.Append('/');
				address.Append(string.Join("/", Array.ConvertAll(path.TrimStart('/').Split('/'), Uri.EscapeDataString)));
			}
			result.Set(address.ToString());
		}

		/// <summary>The object data of the next upload; when it is empty the local file (SetLocalFile) is sent.</summary>
		protected internal new readonly ByteBuffer2 A = new ByteBuffer2();

		/// <summary>Sends the object content (A, else the local file) to a URL with a method.</summary>
		protected internal Task C(string address, int method, ByteBuffer2 data) {
			byte[] content = data.GetLength() > 0 || GetLocalFile().Length == 0 ? data.GetBytes() : System.IO.File.ReadAllBytes(GetLocalFile());
			return SendChunkAsync(address, method, content, -1, true);
		}

		/// <summary>One signed request: the query (AdditionalHeaders; a parameter without value is a sub-resource
		/// such as "?compliance") joins the URL, then x-amz-date, x-amz-content-sha256 and Authorization are added to the request's
		/// headers, which go out as its other headers.</summary>
		protected internal override Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) {
			if (data == null) data = CharsetHolder.awa;
			if (length < 0 || length > data.Length) length = data.Length;
			ObjectList query = new ObjectList(), headers = new ObjectList();
			StringBuilder address = new StringBuilder(command);
			for (int index = 0; index < AdditionalHeaders.Count; index++) {
				QueryParam param = (QueryParam)AdditionalHeaders[index];
				query.Add(new NameValuePair(param.GetName(), param.GetValue()));
				address.Append(index == 0 && command.IndexOf('?') < 0 ? '?' : '&').Append(Uri.EscapeDataString(param.GetName()));
				if (param.GetValue().Length > 0) address.Append('=').Append(Uri.EscapeDataString(param.GetValue()));
			}
			AdditionalHeaders.Clear();
			for (int index = 0; index < RequestHeaders.Count; index++) {
				QueryParam header = (QueryParam)RequestHeaders[index];
				headers.Add(new NameValuePair(header.GetName(), header.GetValue()));
			}
			TextBuffer2 methodName = new TextBuffer2();
			WriteHttpMethod(expectedCode, methodName);
			string payloadHash;
			using (SHA256 sha = SHA256.Create()) payloadHash = RequestSigner.Hex(sha.ComputeHash(data, 0, length));
			TextBuffer authorization = new TextBuffer();
			signer.SetCredentials(accessKey, secretKey, "s3");
			signer.Sign(false, methodName.GetText(), region, address.ToString(), query, headers, payloadHash, authorization);
			// The request's headers (Destination, Overwrite ... and the signature's) go out as the other headers.
			StringBuilder lines = new StringBuilder();
			for (int index = 0; index < headers.Count; index++) {
				NameValuePair header = (NameValuePair)headers[index];
				lines.Append(header.GetName()).Append(": ").Append(header.GetValue()).Append("\r\n");
			}
			lines.Append("Authorization: ").Append(authorization.GetText()).Append("\r\n");
			SetOtherHeaders(lines.ToString());
			return base.SendChunkAsync(address.ToString(), expectedCode, data, length, flag);
		}

		/// <summary>Selects an XML path of the answer when it is there.</summary>
		protected internal Task<bool> b(string path) { return TryReadPathAsync(path, new TextBuffer2()); }
		/// <summary>Selects an XML path of the answer when it is there (a field of a selected element).</summary>
		protected internal new Task<bool> T(string path) { return TryReadPathAsync(path, new TextBuffer2()); }
		/// <summary>The selected element's text.</summary>
		protected internal string I() { return GetNodeText(); }
		/// <summary>The selected element's text as a number (-1 when it is none).</summary>
		protected internal int g() {
			int value;
			return int.TryParse(GetNodeText(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : -1;
		}
	}

	/// <summary>A bucket of the bucket list.</summary>
	internal sealed class WasabiBucketEntry { }
	/// <summary>An object of the object list.</summary>
	internal sealed class WasabiObjectEntry { }
	/// <summary>A part of the part list of a multipart upload.</summary>
	internal sealed class WasabiPartEntry { }

	/// <summary>The owner of a Wasabi client that takes its events.</summary>
	internal interface IWasabiEventSink {
		void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt);
		void FirePartList(int partNumber, string eTag, string lastModified, long size, string uploadId, string key, string storageClass);
	}

	/// <summary>A bucket's compliance settings (BucketComplianceConfiguration).</summary>
	internal sealed class BucketComplianceSettings {
		private string status = "", lockTime = "", isLocked = "", conditionalHold = "", deleteAfterRetention = "";
		private int retentionDays = -1;

		/// <summary>Clears every setting (retention days unset: -1).</summary>
		public void Clear() {
			status = lockTime = isLocked = conditionalHold = deleteAfterRetention = "";
			retentionDays = -1;
		}
		/// <summary>Status ("enabled"/"disabled").</summary>
		public void SetStatus(string value) { status = value ?? ""; }
		public string GetStatus() { return status; }
		/// <summary>LockTime ("off" or a date).</summary>
		public void SetLockTime(string value) { lockTime = value ?? ""; }
		public string GetLockTime() { return lockTime; }
		/// <summary>IsLocked, as read.</summary>
		public void SetIsLocked(string value) { isLocked = value ?? ""; }
		/// <summary>RetentionDays (-1: unset).</summary>
		public void SetRetentionDays(int value) { retentionDays = value; }
		public int GetRetentionDays() { return retentionDays; }
		/// <summary>ConditionalHold.</summary>
		public void SetConditionalHold(string value) { conditionalHold = value ?? ""; }
		public string GetConditionalHold() { return conditionalHold; }
		/// <summary>DeleteAfterRetention.</summary>
		public void SetDeleteAfterRetention(string value) { deleteAfterRetention = value ?? ""; }
		public string GetDeleteAfterRetention() { return deleteAfterRetention; }
	}

	/// <summary>An object's compliance settings (ObjectComplianceConfiguration).</summary>
	internal sealed class ObjectComplianceSettings {
		private string retentionTime = "", conditionalHold = "", legalHold = "", sha256 = "";

		/// <summary>Clears every setting.</summary>
		public void Clear() { retentionTime = conditionalHold = legalHold = sha256 = ""; }
		/// <summary>RetentionTime.</summary>
		public void SetRetentionTime(string value) { retentionTime = value ?? ""; }
		public string GetRetentionTime() { return retentionTime; }
		/// <summary>ConditionalHold.</summary>
		public void SetConditionalHold(string value) { conditionalHold = value ?? ""; }
		public string GetConditionalHold() { return conditionalHold; }
		/// <summary>LegalHold.</summary>
		public void SetLegalHold(string value) { legalHold = value ?? ""; }
		public string GetLegalHold() { return legalHold; }
		/// <summary>SHA256, as read.</summary>
		public void SetSha256(string value) { sha256 = value ?? ""; }
	}

	/// <summary>Writes a small XML document: elements opened, text elements, elements closed.</summary>
	internal sealed class SimpleXmlWriter {
		private readonly StringBuilder text = new StringBuilder();
		private string lastValue = "";

		/// <summary>Starts a document, with the XML declaration or without.</summary>
		public void Start(bool declaration) {
			text.Length = 0;
			lastValue = "";
			if (declaration) text.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
		}
		/// <summary>Opens an element.</summary>
		public void Open(string name) { text.Append('<').Append(name).Append('>'); }
		/// <summary>Closes an element.</summary>
		public void Close(string name) { text.Append("</").Append(name).Append('>'); }
		/// <summary>An element with text.</summary>
		public void TextElement(string name, string value) {
			lastValue = value ?? "";
			text.Append('<').Append(name).Append('>').Append(System.Security.SecurityElement.Escape(lastValue)).Append("</").Append(name).Append('>');
		}
		/// <summary>An element with a number.</summary>
		public void NumberElement(string name, int value) { TextElement(name, value.ToString(CultureInfo.InvariantCulture)); }
		/// <summary>The last value written is this one (case ignored).</summary>
		public bool LastValueIs(string value) { return string.Equals(lastValue, value, StringComparison.OrdinalIgnoreCase); }
		/// <summary>The document.</summary>
		public string GetText() { return text.ToString(); }
	}
}
