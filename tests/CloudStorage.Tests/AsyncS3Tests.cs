/*
 * Tests the async family's S3 and Amazons3 components against a moto_server that AsyncS3Server
 * starts once per test class on a free loopback port. Each test points its component at that
 * server through Config before any other call and creates its own bucket. It then round-trips
 * objects: upload from ObjectData or from a LocalFile, then copy, delete, list and download. A
 * missing bucket or object must fail with code 404.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using nsoftware.async.CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // A moto_server of its own on a free loopback port; the components are pointed at it with Config("URL=..."), so the
  // process-wide CloudStorageS3URL that S3StandIn sets is left alone.
  public sealed class AsyncS3Server : IDisposable {
    readonly Process server;
    public readonly string Url;

    public AsyncS3Server() {
      var l = new TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      Url = "http://127.0.0.1:" + port;
      // Output and error are read into empty handlers so that the server never blocks on a full
      // pipe.
      server = Process.Start(new ProcessStartInfo("moto_server", "-H 127.0.0.1 -p " + port) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
      server.ErrorDataReceived += (s, e) => { };
      server.OutputDataReceived += (s, e) => { };
      server.BeginErrorReadLine();
      server.BeginOutputReadLine();
      for (int i = 0; ; i++) {
        // Up to 101 attempts, 200 ms apart; each response is disposed at once, and after the
        // hundredth retry the WebException is no longer caught and fails the fixture.
        try { using (WebRequest.Create(Url + "/").GetResponse()) break; } catch (WebException) when (i < 100) { Thread.Sleep(200); }
      }
    }

    public void Dispose() { server.Kill(); server.WaitForExit(); }
  }

  public class AsyncS3Tests : IClassFixture<AsyncS3Server> {
    readonly AsyncS3Server moto;
    public AsyncS3Tests(AsyncS3Server moto) { this.moto = moto; }

    /// <summary>
    /// Every S3 instance is made here, so none sends a request before Config has given it the
    /// moto_server address.
    /// </summary>
    async Task<S3> Connect(string bucket) {
      var s3 = new S3 { AccessKey = "AKIDEXAMPLE", SecretKey = "secret", Bucket = bucket };
      await s3.Config("URL=" + moto.Url);
      return s3;
    }

    [Fact]
    public async Task ObjectsGoInComeBackAreCopiedAndDeleted() {
      var s3 = await Connect("pub-s3");
      await s3.CreateBucket();
      s3.ObjectData = Encoding.UTF8.GetBytes("one");
      await s3.CreateObject("a/one.txt");
      s3.ObjectData = Encoding.UTF8.GetBytes("two!");
      await s3.CreateObject("a/two words.txt");
      await s3.CopyObject("a/two words.txt", "", "b/copy.txt");
      await s3.DeleteObject("a/one.txt");
      await s3.ListObjects();
      // The sizes are byte counts: "two!" is 4 bytes in UTF-8 and the copy keeps them, while
      // one.txt is gone after the delete; the names are sorted because the listing order is not
      // asserted.
      Assert.Equal(new[] { "a/two words.txt:4", "b/copy.txt:4" }, s3.Objects.Select(o => o.ObjectName + ":" + o.Size).OrderBy(n => n).ToArray());
      // ObjectData is cleared so that the next assertion can only pass on data that GetObject
      // fills in.
      s3.ObjectData = null;
      await s3.GetObject("b/copy.txt");
      Assert.Equal("two!", Encoding.UTF8.GetString(s3.ObjectData));

      // A second component on a bucket that was never created; listing it must fail with the
      // service's 404 and NoSuchBucket.
      var missing = await Connect("pub-missing");
      var ex = await Assert.ThrowsAsync<CloudStorageS3Exception>(() => missing.ListObjects());
      Assert.Equal(404, ex.Code);
      Assert.Contains("NoSuchBucket", ex.Message);
    }
  }

  public class AsyncAmazons3Tests : IClassFixture<AsyncS3Server> {
    readonly AsyncS3Server moto;
    public AsyncAmazons3Tests(AsyncS3Server moto) { this.moto = moto; }

    [Fact]
    public async Task ListsBucketsAndSendsAndGetsALocalFile() {
      var s3 = new Amazons3 { AccessKey = "AKIDEXAMPLE", SecretKey = "secret", Bucket = "pub-amazons3" };
      await s3.Config("URL=" + moto.Url);
      await s3.CreateBucket();
      var names = new System.Collections.Generic.List<string>();
      s3.OnBucketList += (sender, e) => names.Add(e.BucketName);
      await s3.ListBuckets();
      Assert.Contains("pub-amazons3", names);

      // GetTempFileName creates an empty file that serves first as the upload source and then,
      // once deleted, as the download target, so the text read back can only come from GetObject.
      string file = Path.GetTempFileName();
      try {
        File.WriteAllText(file, "release page");
        s3.LocalFile = file;
        await s3.CreateObject("Batch 7/page.txt");
        File.Delete(file);
        await s3.GetObject("Batch 7/page.txt");
        Assert.Equal("release page", File.ReadAllText(file));
        File.Delete(file);
        // The 404 for a key that does not exist reaches the test as the exception's Code.
        Assert.Equal(404, (await Assert.ThrowsAsync<CloudStorageAmazons3Exception>(() => s3.GetObject("Batch 7/missing.txt"))).Code);
      } finally {
        // File.Delete raises no error for a file that is already gone, so this cleanup holds
        // whichever step above the test stopped at.
        File.Delete(file);
      }
    }
  }
}
