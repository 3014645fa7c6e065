// Amazon S3 client behind the Amazons3 component: the sync family's S3 back end (AmazonS3Transfer, requests
// signed with AWS Signature V4 by RequestSigner) does the calls. The endpoint is the setting CloudStorageS3URL
// (environment variable, else appSettings key), default https://s3.amazonaws.com.
using System;
using CloudStorage;

namespace nsoftware.CloudStorage {
  internal class S3Exception : Exception {
    internal S3Exception(string message, Exception inner) : base(message, inner) { }
  }

  internal class S3Client {
    internal string AccessKey = "", SecretKey = "", Bucket = "", Region = "us-east-1";
    internal string URL = AmazonS3Transfer.Setting("CloudStorageS3URL") ?? "https://s3.amazonaws.com";

    AmazonS3Transfer Connect() {
      var s3 = new AmazonS3Transfer(null, this);
      s3.setClientId(AccessKey);
      s3.setClientSecret(SecretKey);
      s3.setRegion(Region);
      s3.SetUrl(URL);
      return s3;
    }

    // Lists the account's buckets (GET on the service) and hands each name to onBucket.
    internal void ListBuckets(Action<string> onBucket) {
      try { Connect().ListBuckets(onBucket); } catch (ServiceException ex) { throw new S3Exception(ex.Message, ex); }
    }

    // Lists the bucket's objects and hands each key to onObject.
    internal void ListObjects(Action<string> onObject) {
      try { Connect().ListObjects(Bucket, "", "", (key, isFolder, size, modified) => onObject(key)); } catch (ServiceException ex) { throw new S3Exception(ex.Message, ex); }
    }

    // The object's content.
    internal byte[] GetObject(string name) {
      try { return Connect().GetObject(Bucket, name); } catch (ServiceException ex) { throw new S3Exception(ex.Message, ex); }
    }

    // Puts an object under the name, with the given content or empty (a "folder/" name makes the folder marker).
    internal void CreateObject(string name, byte[] content = null) {
      try { Connect().PutObject(Bucket, name, content ?? new byte[0]); } catch (ServiceException ex) { throw new S3Exception(ex.Message, ex); }
    }
  }
}
