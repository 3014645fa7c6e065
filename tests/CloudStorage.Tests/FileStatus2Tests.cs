/*
 * Checks that a cloned WebHDFS file status is independent: changing the copy's path and owner
 * leaves the original's values as they were.
 */
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // FileStatus2, WebHDFS's status of a resource.
  public class FileStatus2Tests {
    [Fact]
    public void CloneKeepsItsOwnTextFields() {
      var status = new FileStatus2();
      status.SetPath("/data/a.txt");
      status.SetOwner("hdfs");
      var copy = (FileStatus2)status.Clone();
      copy.SetPath("/data/b.txt");
      copy.SetOwner("guest");
      Assert.Equal("/data/a.txt", status.GetPath());
      Assert.Equal("hdfs", status.GetOwner());
      Assert.Equal("/data/b.txt", copy.GetPath());
    }
  }
}
