/*
 * Starts a Python ShareFile stub and gets an OAuth password-grant token from it. It points the
 * Sharefile component at the stub through an environment variable, then lists, uploads and
 * downloads, and checks a 404. A second test stands up a one-shot HttpListener and captures the
 * body that ItemSyncClient posts for a permission. Both tests clear CloudStorageShareFileURL in
 * finally so later tests in the collection don't inherit it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using nsoftware.async.CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // The public Sharefile component against its own ShareFile stand-in (stubs/ShareFile) on a free loopback port, its
  // client pointed there by CloudStorageShareFileURL.
  [Collection("Async HTTP clients")]
  public class SharefileComponentTests {
    [Fact]
    public void ListsUploadsAndDownloadsAnItem() {
      // A fresh temporary directory serves as the stub's file store, so each run starts with only
      // index.txt.
      string data = Path.Combine(Path.GetTempPath(), "sf-" + Guid.NewGuid().ToString("N"));
      Directory.CreateDirectory(data);
      File.WriteAllText(Path.Combine(data, "index.txt"), "batch 7");
      // Climbs five levels from the test output directory to reach the repository's stubs folder.
      string script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/ShareFile/sharefile_server.py"));
      // Port 0 lets the stub choose a port; stdout is redirected so its first line can be read
      // below.
      var server = Process.Start(new ProcessStartInfo("python3", "\"" + script + "\" --port 0 --data \"" + data + "\"") { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
      try {
        // Blocks until the stub prints its base URL, which ends in /sf/v3.
        string baseUrl = server.StandardOutput.ReadLine();
        string token;
        using (var web = new WebClient()) {
          // The token endpoint sits beside the API root, so swapping /sf/v3 for /oauth/token gives
          // its URL.
          string answer = web.UploadString(baseUrl.Replace("/sf/v3", "/oauth/token"), "grant_type=password&username=u&password=p");
          // Splitting on both spacings of the key covers either JSON style; e.g. {"access_token":
          // "abc"} splits to abc"} and then to abc.
          token = answer.Split(new[] { "\"access_token\": \"", "\"access_token\":\"" }, StringSplitOptions.None)[1].Split('"')[0];
        }
        // Must be set before the component is created and called, since it finds its endpoint
        // here.
        Environment.SetEnvironmentVariable("CloudStorageShareFileURL", baseUrl);
        var sharefile = new Sharefile { AccountSubdomain = "solredor", Authorization = "Bearer " + token };
        var names = new System.Collections.Generic.List<string>();
        sharefile.OnItemList += (s, e) => names.Add(e.Name);
        sharefile.ListItems("home").GetAwaiter().GetResult();
        // The store holds only index.txt, so the home listing must give exactly that one name.
        Assert.Equal(new[] { "index.txt" }, names.ToArray());

        sharefile.ItemData = "page 1 of batch 7";
        string id = sharefile.UploadFile("page1.txt", "home").GetAwaiter().GetResult();
        Assert.Equal("page 1 of batch 7", File.ReadAllText(Path.Combine(data, "page1.txt")));

        // Cleared first so the next assertion proves the download refilled ItemData.
        sharefile.ItemData = "";
        sharefile.DownloadFile(id).GetAwaiter().GetResult();
        Assert.Equal("page 1 of batch 7", sharefile.ItemData);
        var missing = Assert.Throws<CloudStorageSharefileException>(() => sharefile.DownloadFile("fimissing").GetAwaiter().GetResult());
        Assert.Equal(404, missing.Code);
        // A JSON error answer gives "code:message".
        Assert.StartsWith("404:", missing.Message);
      } finally {
        Environment.SetEnvironmentVariable("CloudStorageShareFileURL", null);
        // Kill, then wait, so the stub has released the directory before it is deleted.
        server.Kill();
        server.WaitForExit();
        Directory.Delete(data, true);
      }
    }

    // A permission's notification message with quotes and a line break reaches the server as one JSON string.
    [Fact]
    public async System.Threading.Tasks.Task PermissionMessageIsSentAsOneJsonString() {
      // Binds port 0 to learn a free port, then releases it so HttpListener can take it.
      var free = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
      free.Start();
      string url = "http://127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port + "/";
      free.Stop();
      var http = new HttpListener();
      http.Prefixes.Add(url);
      http.Start();
      // Serves exactly one request, answers with an empty JSON object and returns the raw body.
      var body = System.Threading.Tasks.Task.Run(() => {
        HttpListenerContext context = http.GetContext();
        string text = new StreamReader(context.Request.InputStream).ReadToEnd();
        byte[] answer = Encoding.UTF8.GetBytes("{}");
        context.Response.ContentType = "application/json";
        context.Response.OutputStream.Write(answer, 0, answer.Length);
        context.Response.Close();
        return text;
      });
      try {
        Environment.SetEnvironmentVariable("CloudStorageShareFileURL", url + "sf/v3");
        var client = new ItemSyncClient(null, null);
        await client.ResolveParameterAsync(new CommandRequest("CreatePermissionNotify=true"));
        // The message holds quotes and a CRLF, which must be escaped in JSON.
        await client.ResolveParameterAsync(new CommandRequest("CreatePermissionNotifyMessage=Please sign \"batch 7\"\r\nby Friday"));
        await client.RunCommandAsync(21);
        var json = new XmlReader();
        // Parses the captured body and reads its Message; equality with the original shows the
        // escapes came back intact.
        await json.ParseAsync(await body);
        json.SelectXPath("/json/Message");
        Assert.Equal("Please sign \"batch 7\"\r\nby Friday", json.GetXText());
      } finally {
        Environment.SetEnvironmentVariable("CloudStorageShareFileURL", null);
        http.Close();
      }
    }
  }
}
