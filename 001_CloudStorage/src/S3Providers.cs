/*
 * These transfer classes build on AmazonS3Transfer. Some only choose a provider's default endpoint
 * when the CloudStorageS3URL setting is absent. BucketTransfer keeps a current bucket, prefix,
 * delimiter and continuation marker, and passes that bucket to the base's bucket and object calls.
 * listObjects requests one page with list-type 2 parameters and stores the returned token in
 * nextMarker, so repeated calls walk the pages. It keeps the page's non-directory entries as
 * BucketObject and reports each entry with a non-empty name through Item.
 */
using System.Collections.Generic;

namespace CloudStorage {
	/// <summary>Any S3-compatible service (its URL the config setting URL, else CloudStorageS3URL).</summary>
	internal sealed class S3Transfer : AmazonS3Transfer {
		public S3Transfer(TransferEventsBase events, object context, object client) : base(events, context) { }
	}

	/// <summary>DigitalOcean Spaces through its S3 API: the region (Realm) names the endpoint.</summary>
	internal sealed class DigitalOceanTransfer : AmazonS3Transfer {
		public DigitalOceanTransfer(TransferEventsBase events, object context, object client) : base(events, context) {
			// The endpoint is set only when the CloudStorageS3URL setting is null; an empty
			// setting string is not null and skips this default.
			if (Setting("CloudStorageS3URL") == null) SetUrl("https://nyc3.digitaloceanspaces.com");
		}
	}

	/// <summary>Backblaze B2 through its S3-compatible API.</summary>
	internal sealed class BackblazeTransfer : AmazonS3Transfer {
		public BackblazeTransfer(TransferEventsBase events, object context) : base(events, context) {
			// As above, the fixed us-west-004 endpoint is used only when the CloudStorageS3URL
			// setting is null.
			if (Setting("CloudStorageS3URL") == null) SetUrl("https://s3.us-west-004.backblazeb2.com");
		}
	}

	/// <summary>A listed object of a bucket.</summary>
	internal sealed class BucketObject {
		/// <summary>
		/// The key and modified time are kept exactly as the listing returned them; the key is
		/// never shortened by the prefix.
		/// </summary>
		private readonly string key, modified;
		private readonly long size;
		public BucketObject(string key, long size, string modified) { this.key = key; this.size = size; this.modified = modified; }
		public string getKey() { return key; }
		public long getSize() { return size; }
		public string getModified() { return modified; }
	}

	/// <summary>The bucket-and-key form of an S3-compatible store: a current bucket, prefix and delimiter, and one
	/// page of objects per listObjects (getNextMarker is "" on the last page). Each listed item also goes to the
	/// DirList event.</summary>
	internal abstract class BucketTransfer : AmazonS3Transfer {
		/// <summary>
		/// An empty nextMarker stands for "start from the first page"; it sends no continuation
		/// token on the next listObjects.
		/// </summary>
		private string bucket = "", prefix = "", delimiter = "", nextMarker = "";
		private bool restrictToFolder;
		private readonly ObjectList objects = new ObjectList();

		protected BucketTransfer(TransferEventsBase events, object context) : base(events, context) { }

		public void setBucket(string value) { bucket = value ?? ""; }
		/// <summary>
		/// Clearing the prefix also resets the marker, so the next listing starts over; setting a
		/// non-empty prefix keeps the old marker.
		/// </summary>
		public void setPrefix(string value) { prefix = value ?? ""; if (prefix.Length == 0) nextMarker = ""; }
		public void setDelimiter(string value) { delimiter = value ?? ""; }
		/// <summary>Names are shown relative to the prefix.</summary>
		public void setRestrictToFolder(bool value) { restrictToFolder = value; }
		public string getNextMarker() { return nextMarker; }
		public ObjectList getObjects() { return objects; }

		/// <summary>
		/// Buckets are reported as directories with size 0 and empty modified time and key.
		/// </summary>
		public void listBuckets() { ListBuckets(name => Item(name, true, 0, "", "")); }
		public void createBucket() { CreateBucket(bucket); }
		public void deleteBucket() { DeleteBucket(bucket); }
		/// <summary>
		/// Start and End bracket the transfer with 0 for the upload here and 1 for the download
		/// below, the same direction numbers the transfer events use.
		/// </summary>
		public void putObject(string key) { Start(0); PutObject(bucket, key, ReadUpload()); End(0); }
		public void getObject(string key) { Start(1); WriteDownload(GetObject(bucket, key)); End(1); }
		public void getObjectInfo(string key) { GetObjectInfo(bucket, key); }
		public void deleteObject(string key) { DeleteObject(bucket, key); }
		public void renameObject(string key, string newKey) {
			// A leading slash makes newKey a full key; otherwise it replaces only the last
			// segment. For example, key "a/b.txt" with newKey "c.txt" gives "a/c.txt", newKey
			// "/x/c.txt" gives "x/c.txt", and key "b.txt" gives "c.txt".
			string target = newKey.StartsWith("/") ? newKey.TrimStart('/') : (key.LastIndexOf('/') < 0 ? "" : key.Substring(0, key.LastIndexOf('/') + 1)) + newKey;
			// Copy runs before delete, so if the copy throws the source is left in place.
			CopyObject(bucket, key, bucket, target);
			DeleteObject(bucket, key);
		}

		/// <summary>One page of the bucket's objects under the prefix.</summary>
		public void listObjects() {
			// The list is cleared on every call, so it holds only the current page.
			objects.Clear();
			List<string[]> page = new List<string[]>();
			AddQueryParam("list-type", "2");
			AddQueryParamIfSet("prefix", prefix);
			AddQueryParamIfSet("delimiter", delimiter);
			// The token saved from the previous page continues the listing.
			AddQueryParamIfSet("continuation-token", nextMarker);
			string token = ListPage(bucket, page);
			// The new token replaces the old one before the items are processed.
			nextMarker = token;
			foreach (string[] item in page) {
				// Each page item holds the key, type, size and modified time in that order. An
				// entry counts as a directory when its type is "dir" or its key ends in a slash.
				bool isDir = item[1] == "dir" || item[0].EndsWith("/");
				// With restrictToFolder set and prefix "docs/", the key "docs/a.txt" shows as
				// "a.txt". The key "docs/" becomes empty and is skipped on the next line.
				string name = restrictToFolder && item[0].StartsWith(prefix) ? item[0].Substring(prefix.Length) : item[0];
				if (name.Length == 0) continue;
				// Only files are stored, with the full key and a size parsed from the text field.
				if (!isDir) objects.Add(new BucketObject(item[0], ByteArrayHelper.ParseLong(item[2]), item[3]));
				// The trailing slash is removed from directory names for display, and the full key
				// is passed last.
				Item(name.TrimEnd('/'), isDir, ByteArrayHelper.ParseLong(item[2]), item[3], item[0]);
			}
		}
	}

	internal sealed class FtpTransfer : BucketTransfer {
		public FtpTransfer(TransferEventsBase events, object context) : base(events, context) { }
	}

	internal sealed class DigitalOceanSpacesTransfer : BucketTransfer {
		public DigitalOceanSpacesTransfer(TransferEventsBase events, object context) : base(events, context) {
			if (Setting("CloudStorageS3URL") == null) SetUrl("https://nyc3.digitaloceanspaces.com");
		}
	}

	internal sealed class HttpTransfer : BucketTransfer {
		public HttpTransfer(TransferEventsBase events, object context) : base(events, context) { }
	}
}
