// Box component of the cloud library, with the members the program calls (it only stores them).
using System.ComponentModel;

namespace nsoftware.CloudStorage {
  public class Box : Component {
    public Box() { }
    public Box(IContainer container) { container?.Add(this); }

    public string About { get; set; } = "";
    public string RuntimeLicense { get; set; } = "";
    public string Authorization { get; set; } = "";
  }
}
