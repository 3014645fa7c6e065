/*
 * Runs the synchronous Amazons3 component against a moto_server started once per test class.
 * S3StandIn finds a free loopback port, launches the server and polls it until it answers. It then
 * publishes the server's address in the process-wide CloudStorageS3URL variable, which Dispose
 * clears before killing the server. The tests make buckets with raw PUTs through Request, then
 * check what Amazons3 lists and creates, and that a missing bucket raises
 * CloudStorageAmazons3Exception.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using nsoftware.CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // Starts the local S3 stand-in (moto_server) on a free loopback port, and points Amazons3 at it with CloudStorageS3URL.
  public sealed class S3StandIn : IDisposable {
    readonly Process server;
    public readonly string Url;

    public S3StandIn() {
      // Binding to port 0 makes the system pick a free port; the listener is stopped at once so
      // that moto_server can bind that port itself.
      var l = new TcpListener(IPAddress.Loopback, 0);
      l.Start();
      int port = ((IPEndPoint)l.LocalEndpoint).Port;
      l.Stop();
      Url = "http://127.0.0.1:" + port;
      server = Process.Start(new ProcessStartInfo("moto_server", "-H 127.0.0.1 -p " + port) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
      // Both output streams are drained into empty handlers so that a full pipe cannot stall the
      // server.
      server.ErrorDataReceived += (s, e) => { };
      server.OutputDataReceived += (s, e) => { };
      server.BeginErrorReadLine();
      server.BeginOutputReadLine();
      // Polls up to 101 times, 200 ms apart (about 20 seconds); the filter stops catching after i
      // reaches 100, so the last WebException escapes and fails the fixture.
      for (int i = 0; ; i++) {
        try { Request("GET", "/"); break; } catch (WebException) when (i < 100) { Thread.Sleep(200); }
      }
      Environment.SetEnvironmentVariable("CloudStorageS3URL", Url);
    }

    public string Request(string method, string path) {
      var req = WebRequest.Create(Url + path);
      req.Method = method;
      // A PUT of a path such as /release creates that bucket on moto_server; it sends no content,
      // so the body length is set to zero.
      if (method == "PUT") req.ContentLength = 0;
      using (var resp = req.GetResponse()) return new StreamReader(resp.GetResponseStream()).ReadToEnd();
    }

    public void Dispose() {
      Environment.SetEnvironmentVariable("CloudStorageS3URL", null);
      server.Kill();
      server.WaitForExit();
    }
  }

  // The classes that read CloudStorageS3URL run one after the other, each with its own moto_server.
  [Collection("S3")]
  public class Amazons3Tests : IClassFixture<S3StandIn> {
    readonly S3StandIn s3;
    public Amazons3Tests(S3StandIn s3) { this.s3 = s3; }

    Amazons3 Connect(string bucket) {
      return new Amazons3 { AccessKey = "AKIDEXAMPLE", SecretKey = "secret", Bucket = bucket };
    }

    [Fact]
    public void ListBucketsRaisesEachBucketAndCreateObjectMakesTheFolder() {
      s3.Request("PUT", "/release");
      s3.Request("PUT", "/archive");
      var amazons3 = Connect("release");
      var names = new List<string>();
      amazons3.OnBucketList += (sender, e) => names.Add(e.BucketName);
      amazons3.ListBuckets();
      names.Sort();
      Assert.Equal(new[] { "archive", "release" }, names.ToArray());

      // A key ending in a slash is the folder marker; the check reads moto_server's ListObjectsV2
      // XML for the bucket directly rather than through Amazons3.
      amazons3.CreateObject("Batch 7/");
      Assert.Contains("<Key>Batch 7/</Key><LastModified>", s3.Request("GET", "/release?list-type=2"));
    }

    [Fact]
    public void CreateObjectInAMissingBucketFails() {
      var ex = Assert.Throws<CloudStorageAmazons3Exception>(() => Connect("nobucket").CreateObject("x/"));
      // The assertion relies on the exception message beginning with the S3 error code.
      Assert.StartsWith("NoSuchBucket", ex.Message);
    }
  }
}
