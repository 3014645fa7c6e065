// Onedrive component of the cloud library, with the members the program calls (it only stores them).
using System.ComponentModel;

namespace nsoftware.async.CloudStorage {
  public class Onedrive : Component {
    public Onedrive() { }
    public Onedrive(IContainer container) { container?.Add(this); }

    public string About { get; set; } = "";
    public string RuntimeLicense { get; set; } = "";
    public string Authorization { get; set; } = "";
  }
}
