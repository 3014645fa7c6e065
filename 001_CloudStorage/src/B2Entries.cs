using System;
using System.Globalization;
using System.Text;

// The records of the async B2 client (B2Api, BucketClient): the account state of
// b2_authorize_account, a file, a file info (metadata) field, a bucket and a part of a large file as
// the B2 JSON answers give them, and the timestamp formatter of BucketClient.
namespace CloudStorage {
	/// <summary>The account of the last b2_authorize_account: its id, the bucket an application key is
	/// restricted to, and the part size the service recommends for large files.</summary>
	internal sealed class AccountState {
		private string accountId = "", allowedBucketId = "";
		private long recommendedPartSize;

		/// <summary>Back to no account.</summary>
		public void v() {
			accountId = allowedBucketId = "";
			recommendedPartSize = 0;
		}
		/// <summary>accountId.</summary>
		public string e() { return accountId; }
		public void SetAccountId(string value) { accountId = value ?? ""; }
		/// <summary>allowed.bucketId: the bucket the key is restricted to ("" for all).</summary>
		public string M() { return allowedBucketId; }
		public void SetAllowedBucketId(string value) { allowedBucketId = value ?? ""; }
		/// <summary>recommendedPartSize (bytes).</summary>
		public long GetRecommendedPartSize() { return recommendedPartSize; }
		public void SetRecommendedPartSize(long value) { recommendedPartSize = value; }
	}

	/// <summary>A file (or file version, or unfinished large file) as B2 lists it.</summary>
	internal sealed class UploadEvents {
		private string fileId = "", fileName = "", contentType = "", contentSha1 = "", contentMd5 = "", action = "";
		private long contentLength, uploadTimestamp, lastModified;

		/// <summary>fileId.</summary>
		public string l() { return fileId; }
		/// <summary>fileName.</summary>
		public string F() { return fileName; }
		/// <summary>contentType.</summary>
		public string v() { return contentType; }
		/// <summary>contentLength.</summary>
		public long e() { return contentLength; }
		/// <summary>contentSha1.</summary>
		public string a() { return contentSha1; }
		/// <summary>uploadTimestamp (ms since 1970).</summary>
		public long q() { return uploadTimestamp; }
		/// <summary>fileInfo.src_last_modified_millis (0 when absent).</summary>
		public long o() { return lastModified; }
		/// <summary>action: "upload", "hide", "start" (unfinished large file) or "folder".</summary>
		public string D() { return action; }
		/// <summary>contentMd5.</summary>
		public string T() { return contentMd5; }

		public void SetFileId(string value) { fileId = value ?? ""; }
		public void SetFileName(string value) { fileName = value ?? ""; }
		public void SetContentType(string value) { contentType = value ?? ""; }
		public void SetContentLength(long value) { contentLength = value; }
		public void SetContentSha1(string value) { contentSha1 = value ?? ""; }
		public void SetUploadTimestamp(long value) { uploadTimestamp = value; }
		public void SetLastModified(long value) { lastModified = value; }
		public void SetAction(string value) { action = value ?? ""; }
		public void SetContentMd5(string value) { contentMd5 = value ?? ""; }
	}

	/// <summary>One file info (metadata) field: a name and its value.</summary>
	internal sealed class FileInfoEntry2 {
		private string name = "", value = "";

		public void J(string text) { name = text ?? ""; }
		public void p(string text) { value = text ?? ""; }
		public string GetName() { return name; }
		public string GetValue() { return value; }
	}

	/// <summary>A bucket as b2_list_buckets gives it.</summary>
	internal sealed class BucketEntry {
		private string bucketId = "", bucketName = "", bucketType = "";
		private long revision;

		public BucketEntry(string bucketId, string bucketName, string bucketType, long revision) {
			this.bucketId = bucketId ?? "";
			this.bucketName = bucketName ?? "";
			this.bucketType = bucketType ?? "";
			this.revision = revision;
		}
		/// <summary>bucketName.</summary>
		public string b() { return bucketName; }
		/// <summary>bucketId.</summary>
		public string p() { return bucketId; }
		public string GetBucketType() { return bucketType; }
		public long GetRevision() { return revision; }
	}

	/// <summary>An uploaded part of a large file as b2_list_parts gives it.</summary>
	internal sealed class PartInfo2 {
		private readonly int partNumber;
		private readonly string contentSha1, contentMd5;
		private readonly long contentLength, uploadTimestamp;

		public PartInfo2(int partNumber, string contentSha1, long contentLength, long uploadTimestamp, string contentMd5) {
			this.partNumber = partNumber;
			this.contentSha1 = contentSha1 ?? "";
			this.contentLength = contentLength;
			this.uploadTimestamp = uploadTimestamp;
			this.contentMd5 = contentMd5 ?? "";
		}
		/// <summary>contentSha1.</summary>
		public string T() { return contentSha1; }
		public int GetPartNumber() { return partNumber; }
		public long GetContentLength() { return contentLength; }
		public long GetUploadTimestamp() { return uploadTimestamp; }
		public string GetContentMd5() { return contentMd5; }
	}

	/// <summary>Formats a time given in milliseconds since 1970 (UTC). In a pattern, y M d H m s are the
	/// date and time fields, a run of x is the milliseconds, other letters and quoted text are literal.</summary>
	internal sealed class DateTimeFormatter {
		private DateTime time = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

		/// <summary>The time, in ms since 1970.</summary>
		public void S(long milliseconds) { time = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(milliseconds); }

		/// <summary>Writes the time in the pattern to output.</summary>
		public void x(TextBuffer2 output, string pattern) {
			StringBuilder format = new StringBuilder();
			for (int i = 0; i < pattern.Length; i++) {
				char c = pattern[i];
				if (c == '\'') {
					int end = pattern.IndexOf('\'', i + 1);
					if (end < 0) end = pattern.Length;
					format.Append('\'').Append(pattern, i + 1, end - i - 1).Append('\'');
					i = end;
				} else if (c == 'x') {
					format.Append('f');
				} else if ("yMdHms".IndexOf(c) >= 0 || !char.IsLetter(c)) {
					if (c == '\\' || c == '%' || c == '"') format.Append('\\');
					format.Append(c);
				} else {
					format.Append('\'').Append(c).Append('\'');
				}
			}
			output.Set(time.ToString(format.ToString(), CultureInfo.InvariantCulture));
		}
	}
}
