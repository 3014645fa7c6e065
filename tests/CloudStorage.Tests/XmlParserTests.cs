/*
 * Feeds an S3 bucket listing, an Azure blob listing and small tag samples to XmlTextParser through
 * a fixed setup sequence, then queries them by XPath. The queries check positional and last()
 * selection, attributes, entity decoding, empty elements and child counts. The test also runs one
 * case through the synchronous MarkupReader, and checks that a truncated document fails with a
 * coded ApiException.
 */
using System.Threading.Tasks;
using Xunit;

namespace CloudStorage.Tests {
  // The XML parser as the service clients drive it: build the DOM, feed the reply, walk it by XPath.
  public class XmlParserTests {
    /// <summary>
    /// Has a default namespace, and the second bucket's name holds an &amp;amp; entity that must
    /// come back as &amp;.
    /// </summary>
    const string S3 = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<ListAllMyBucketsResult xmlns=\"http://s3.amazonaws.com/doc/2006-03-01/\">" +
      "<Owner><ID>abc123</ID><DisplayName>me</DisplayName></Owner><Buckets>" +
      "<Bucket><Name>first</Name><CreationDate>2024-01-02T03:04:05.000Z</CreationDate></Bucket>" +
      "<Bucket><Name>second &amp; more</Name><CreationDate>2024-02-03T04:05:06.000Z</CreationDate></Bucket></Buckets></ListAllMyBucketsResult>";
    /// <summary>
    /// Starts with a byte-order mark, carries attributes on the root and ends with a self-closing
    /// NextMarker.
    /// </summary>
    const string Azure = "\uFEFF<?xml version=\"1.0\" encoding=\"utf-8\"?><EnumerationResults ServiceEndpoint=\"http://127.0.0.1:10000/devstoreaccount1\" ContainerName=\"docs\">" +
      "<Prefix>scan/</Prefix><Blobs><Blob><Name>scan/a.pdf</Name><Properties><Content-Length>1024</Content-Length><BlobType>BlockBlob</BlobType></Properties></Blob>" +
      "<Blob><Name>scan/b.tif</Name><Properties><Content-Length>2048</Content-Length><BlobType>BlockBlob</BlobType></Properties></Blob></Blobs><NextMarker /></EnumerationResults>";

    /// <summary>
    /// The same setup, feed and Flush sequence every test uses before querying.
    /// </summary>
    static async Task<XmlTextParser> Parse(string xml) {
      var parser = new XmlTextParser(null, null);
      parser.ia();
      parser.jp(true);
      await parser.jM(xml);
      parser.Flush();
      return parser;
    }

    /// <summary>
    /// The XPath is passed as the assertion message, so a failed lookup names the path.
    /// </summary>
    static string Text(XmlTextParser parser, string xpath) {
      Assert.True(parser.jn(xpath), xpath);
      parser.jz(xpath);
      return parser.iX();
    }

    [Fact]
    public async Task ReadsS3AndAzureListingsAndRejectsACutOffDocument() {
      var s3 = await Parse(S3);
      ChildCount(s3, "/ListAllMyBucketsResult/Buckets", 2);
      Assert.Equal("first", Text(s3, "/ListAllMyBucketsResult/Buckets/Bucket[1]/Name"));
      // last() selects the second of the two buckets.
      Assert.Equal("second & more", Text(s3, "/ListAllMyBucketsResult/Buckets/Bucket[last()]/Name"));
      Assert.Equal("abc123", Text(s3, "/ListAllMyBucketsResult/Owner/ID"));
      // There are only two buckets, so index 3 must not match.
      Assert.False(s3.jn("/ListAllMyBucketsResult/Buckets/Bucket[3]"));

      var azure = await Parse(Azure);
      azure.jz("/EnumerationResults");
      // The root was selected first, so this attribute is read from EnumerationResults.
      Assert.Equal("docs", azure.jR("ContainerName"));
      ChildCount(azure, "/EnumerationResults/Blobs", 2);
      Assert.Equal("scan/b.tif", Text(azure, "/EnumerationResults/Blobs/Blob[2]/Name"));
      Assert.Equal("2048", Text(azure, "/EnumerationResults/Blobs/Blob[2]/Properties/Content-Length"));
      // A self-closing element yields an empty string, not a failure.
      Assert.Equal("", Text(azure, "/EnumerationResults/NextMarker"));

      var cut = new XmlTextParser(null, null);
      // The text is cut just after "<Name>first", so the first bucket is left open, and parsing
      // must fail with code 206.
      var error = await Assert.ThrowsAsync<ApiException>(() => cut.ParseStringAsync(S3.Substring(0, S3.IndexOf("</Name>")), true));
      Assert.Equal(206, error.GetCode());
    }

    // A valueless attribute right before "/>" is one attribute, and an unquoted value keeps its text around an entity.
    const string Tags = "<r><a b/><c v=x&amp;y></c></r>";

    [Fact]
    public async Task ReadsValuelessAndUnquotedEntityAttributes() {
      var parser = await Parse(Tags);
      parser.jz("/r/a");
      // "b/" must count as one attribute named b, not swallow the slash.
      Assert.Equal(1, parser.iH().Count);
      parser.jz("/r/c");
      Assert.Equal("x&y", parser.jR("v"));
    }

    /// <summary>
    /// Repeats the attribute cases through MarkupReader's synchronous API, which must give the same
    /// results.
    /// </summary>
    [Fact]
    public void SyncReaderReadsValuelessAndUnquotedEntityAttributes() {
      var reader = new MarkupReader(null, null);
      reader.ResetParser();
      reader.SetBuildTree(true);
      reader.AppendText(Tags);
      reader.ValidateXPath("/r/a");
      Assert.Equal(1, reader.GetCurrentAttributes().Count);
      reader.ValidateXPath("/r/c");
      Assert.Equal("x&y", reader.GetAttribute("v"));
    }

    static void ChildCount(XmlTextParser parser, string xpath, int children) {
      parser.jz(xpath);
      Assert.Equal(children, parser.iQ());
    }
  }
}
