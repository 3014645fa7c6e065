// Amazon S3 client behind the Amazons3 component: path-style REST requests signed with AWS Signature V4.
// The endpoint is the setting CloudStorageS3URL (environment variable, else appSettings key), default https://s3.amazonaws.com.
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace nsoftware.CloudStorage {
  internal class S3Exception : Exception {
    internal S3Exception(string message, Exception inner) : base(message, inner) { }
  }

  internal class S3Client {
    internal string AccessKey = "", SecretKey = "", Bucket = "", Region = "us-east-1";
    internal string URL = Setting("CloudStorageS3URL") ?? "https://s3.amazonaws.com";

    static string Setting(string key) {
      string v = Environment.GetEnvironmentVariable(key);
#pragma warning disable 618
      return string.IsNullOrEmpty(v) ? System.Configuration.ConfigurationSettings.AppSettings[key] : v;
#pragma warning restore 618
    }

    // Lists the account's buckets (GET on the service) and hands each name to onBucket.
    internal void ListBuckets(Action<string> onBucket) {
      var doc = new XmlDocument();
      doc.LoadXml(SendText("GET", "/"));
      foreach (XmlElement b in doc.GetElementsByTagName("Bucket")) onBucket(b["Name"]?.InnerText);
    }

    // Lists the bucket's objects (GET on the bucket) and hands each key to onObject.
    internal void ListObjects(Action<string> onObject) {
      var doc = new XmlDocument();
      doc.LoadXml(SendText("GET", "/" + Bucket));
      foreach (XmlElement c in doc.GetElementsByTagName("Contents")) onObject(c["Key"]?.InnerText);
    }

    // The object's content.
    internal byte[] GetObject(string name) { return Send("GET", ObjectPath(name)); }

    // Puts an object under the name, with the given content or empty (a "folder/" name makes the folder marker).
    internal void CreateObject(string name, byte[] content = null) {
      Send("PUT", ObjectPath(name), content ?? new byte[0]);
    }

    string ObjectPath(string name) { return "/" + Bucket + "/" + string.Join("/", Array.ConvertAll(name.Split('/'), Uri.EscapeDataString)); }

    string SendText(string method, string path) { return Encoding.UTF8.GetString(Send(method, path)); }

    byte[] Send(string method, string path, byte[] body = null) {
      var uri = new Uri(URL.TrimEnd('/') + path);
      string now = DateTime.UtcNow.ToString("yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture);
      string scope = now.Substring(0, 8) + "/" + Region + "/s3/aws4_request";
      string payload = Hex(Sha256(body ?? new byte[0]));
      const string signed = "host;x-amz-content-sha256;x-amz-date";
      string canonical = method + "\n" + uri.AbsolutePath + "\n\nhost:" + uri.Authority + "\nx-amz-content-sha256:" + payload
        + "\nx-amz-date:" + now + "\n\n" + signed + "\n" + payload;
      byte[] key = Encoding.UTF8.GetBytes("AWS4" + SecretKey);
      foreach (string part in scope.Split('/')) key = Hmac(key, part);
      string signature = Hex(Hmac(key, "AWS4-HMAC-SHA256\n" + now + "\n" + scope + "\n" + Hex(Sha256(canonical))));
      var req = (HttpWebRequest)WebRequest.Create(uri);
      req.Method = method;
      req.Headers["x-amz-date"] = now;
      req.Headers["x-amz-content-sha256"] = payload;
      req.Headers["Authorization"] = "AWS4-HMAC-SHA256 Credential=" + AccessKey + "/" + scope + ", SignedHeaders=" + signed + ", Signature=" + signature;
      try {
        if (body != null) {
          req.ContentLength = body.Length;
          using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
        }
        using (var resp = req.GetResponse()) using (var r = resp.GetResponseStream()) using (var m = new MemoryStream()) { r.CopyTo(m); return m.ToArray(); }
      } catch (WebException ex) {
        string msg = ex.Message;
        if (ex.Response != null) using (var r = new StreamReader(ex.Response.GetResponseStream())) {
          try {
            var doc = new XmlDocument();
            doc.LoadXml(r.ReadToEnd());
            msg = doc.DocumentElement["Code"]?.InnerText + ": " + doc.DocumentElement["Message"]?.InnerText;
          } catch (XmlException) { }
        }
        throw new S3Exception(msg, ex);
      }
    }

    static byte[] Sha256(string s) { return Sha256(Encoding.UTF8.GetBytes(s)); }
    static byte[] Sha256(byte[] b) { using (var h = SHA256.Create()) return h.ComputeHash(b); }
    static byte[] Hmac(byte[] key, string s) { using (var h = new HMACSHA256(key)) return h.ComputeHash(Encoding.UTF8.GetBytes(s)); }
    static string Hex(byte[] b) { return BitConverter.ToString(b).Replace("-", "").ToLowerInvariant(); }
  }
}
