// A short caller of the library's async S3, Amazons3, Azureblob and Sharefile components. The S3 address is the
// setting CloudStorageS3URL (e.g. a local moto_server); the keys are the arguments (any pair for moto). Azureblob runs
// when CloudStorageAzureBlobURL names a Blob service (e.g. azurite), with the account and key in AzureAccount and
// AzureKey; Sharefile runs when CloudStorageShareFileURL names the ShareFile API, with its token in ShareFileToken.
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using nsoftware.async.CloudStorage;

/// <summary>
/// Runs the async cloud storage components against whatever endpoints the settings name. It goes
/// through a full S3 bucket and object round, then a listing of a missing bucket that is expected
/// to fail, then an upload and download through Amazons3 from a local file. Azureblob and Sharefile
/// rounds follow only when their environment variables are set. Main returns 0 when every step
/// completes and 1 when the missing-bucket listing does not throw; any other exception escapes
/// Main.
/// </summary>
static class Program {
	static async Task<int> Main(string[] args) {
		// Without arguments a fixed key pair is used, which is enough for a server that accepts
		// any keys.
		string accessKey = args.Length > 0 ? args[0] : "AKIDEXAMPLE", secretKey = args.Length > 1 ? args[1] : "secret";
		S3 s3 = new S3 { AccessKey = accessKey, SecretKey = secretKey, Bucket = "example-bucket" };
		// The bucket is created first because the object calls below all go to it.
		await s3.CreateBucket();
		Console.WriteLine("S3: created bucket " + s3.Bucket);
		// ObjectData carries the bytes that CreateObject uploads and receives the bytes that
		// GetObject downloads.
		s3.ObjectData = Encoding.UTF8.GetBytes("first object");
		await s3.CreateObject("docs/one.txt");
		s3.ObjectData = Encoding.UTF8.GetBytes("second object");
		await s3.CreateObject("docs/two.txt");
		await s3.ListObjects();
		Console.WriteLine("S3: objects " + string.Join(", ", s3.Objects.Select(o => o.ObjectName + " (" + o.Size + " bytes)")));
		// Cleared so the text printed next can only come from GetObject and not from the last
		// upload.
		s3.ObjectData = null;
		await s3.GetObject("docs/one.txt");
		Console.WriteLine("S3: got docs/one.txt: " + Encoding.UTF8.GetString(s3.ObjectData));
		await s3.CopyObject("docs/two.txt", "", "docs/copy.txt");
		await s3.DeleteObject("docs/two.txt");
		await s3.ListObjects();
		Console.WriteLine("S3: after copy and delete " + string.Join(", ", s3.Objects.Select(o => o.ObjectName)));
		// The handler is attached before ListBuckets so that each bucket the call reports is
		// printed.
		s3.OnBucketList += (sender, e) => Console.WriteLine("S3: bucket " + e.BucketName);
		await s3.ListBuckets();
		try {
			// A new component aimed at a bucket that was never created; the listing is expected to
			// throw, and reaching the next line counts as a failure.
			await new S3 { AccessKey = accessKey, SecretKey = secretKey, Bucket = "no-such-bucket" }.ListObjects();
			Console.WriteLine("S3: listing a missing bucket did not fail");
			return 1;
		} catch (CloudStorageS3Exception ex) {
			Console.WriteLine("S3: missing bucket: error " + ex.Code + ": " + ex.Message);
		}

		Amazons3 amazons3 = new Amazons3 { AccessKey = accessKey, SecretKey = secretKey, Bucket = "example-bucket" };
		amazons3.OnBucketList += (sender, e) => Console.WriteLine("Amazons3: bucket " + e.BucketName);
		await amazons3.ListBuckets();
		// The temp file is uploaded through LocalFile and then deleted. GetObject, with LocalFile
		// still set, has to write the object back to that path for the read that follows to
		// succeed.
		string file = Path.GetTempFileName();
		File.WriteAllText(file, "from a local file");
		amazons3.LocalFile = file;
		await amazons3.CreateObject("docs/file.txt");
		File.Delete(file);
		await amazons3.GetObject("docs/file.txt");
		Console.WriteLine("Amazons3: got docs/file.txt: " + File.ReadAllText(file));
		File.Delete(file);

		if (Environment.GetEnvironmentVariable("CloudStorageAzureBlobURL") != null) {
			Azureblob blob = new Azureblob { Account = Environment.GetEnvironmentVariable("AzureAccount"), AccessKey = Environment.GetEnvironmentVariable("AzureKey") };
			// 409 is tolerated so that a rerun against an existing container carries on; any other
			// error propagates.
			try { await blob.CreateContainer("example-container"); } catch (CloudStorageAzureblobException ex) when (ex.Code == 409) { Console.WriteLine("Azureblob: container exists"); }
			blob.OnContainerList += (sender, e) => Console.WriteLine("Azureblob: container " + e.Name);
			await blob.ListContainers();
			blob.Container = "example-container";
			blob.BlobData = "a blob's text";
			await blob.PutBlob("docs/blob.txt");
			blob.OnBlobList += (sender, e) => Console.WriteLine("Azureblob: blob " + e.Name);
			await blob.ListBlobs();
			// Emptied so the printed text comes from GetBlob.
			blob.BlobData = "";
			await blob.GetBlob("docs/blob.txt");
			Console.WriteLine("Azureblob: got docs/blob.txt: " + blob.BlobData);
		}

		if (Environment.GetEnvironmentVariable("CloudStorageShareFileURL") != null) {
			Sharefile sharefile = new Sharefile { AccountSubdomain = "example", Authorization = "Bearer " + Environment.GetEnvironmentVariable("ShareFileToken") };
			sharefile.OnItemList += (sender, e) => Console.WriteLine("Sharefile: item " + e.Name);
			sharefile.ItemData = "an item's text";
			// UploadFile returns the new item's id, and that id is what DownloadFile takes.
			string id = await sharefile.UploadFile("item.txt", "home");
			await sharefile.ListItems("home");
			sharefile.ItemData = "";
			await sharefile.DownloadFile(id);
			Console.WriteLine("Sharefile: got item.txt: " + sharefile.ItemData);
		}
		return 0;
	}
}
