// Amazons3 component of the cloud library, with the members the program calls; S3Client does the S3 work.
using System;
using System.ComponentModel;
using System.IO;

namespace nsoftware.CloudStorage {
  public class CloudStorageAmazons3Exception : Exception {
    internal CloudStorageAmazons3Exception(Exception ex) : base(ex.Message, ex) { }
  }

  public class Amazons3 : Component {
    readonly S3Client obj = new S3Client();

    public Amazons3() { }
    public Amazons3(IContainer container) { container?.Add(this); }

    public string About { get; set; } = "";
    public string RuntimeLicense { get; set; } = "";
    public string AccessKey { get { return obj.AccessKey; } set { obj.AccessKey = value; } }
    public string SecretKey { get { return obj.SecretKey; } set { obj.SecretKey = value; } }
    public string Bucket { get { return obj.Bucket; } set { obj.Bucket = value; } }
    // The file that GetObject writes and CreateObject sends; empty: CreateObject puts an empty object.
    public string LocalFile { get; set; } = "";

    // Raised once for each bucket that ListBuckets returns.
    public event EventHandler<Amazons3BucketListEventArgs> OnBucketList;

    public void ListBuckets() {
      try { obj.ListBuckets(name => OnBucketList?.Invoke(this, new Amazons3BucketListEventArgs(name))); }
      catch (S3Exception ex) { throw new CloudStorageAmazons3Exception(ex); }
    }

    // Raised once for each object of the bucket that ListObjects returns.
    public event EventHandler<Amazons3ObjectListEventArgs> OnObjectList;

    public void ListObjects() {
      try { obj.ListObjects(name => OnObjectList?.Invoke(this, new Amazons3ObjectListEventArgs(name))); }
      catch (S3Exception ex) { throw new CloudStorageAmazons3Exception(ex); }
    }

    public void GetObject(string objectName) {
      try { File.WriteAllBytes(LocalFile, obj.GetObject(objectName)); } catch (S3Exception ex) { throw new CloudStorageAmazons3Exception(ex); }
    }

    public void CreateObject(string objectName) {
      try { obj.CreateObject(objectName, string.IsNullOrEmpty(LocalFile) ? null : File.ReadAllBytes(LocalFile)); }
      catch (S3Exception ex) { throw new CloudStorageAmazons3Exception(ex); }
    }
  }
}
