// Azurefile component of the cloud library, with the members the program calls.
using System.ComponentModel;

namespace nsoftware.CloudStorage {
  public class Azurefile : Component {
    public Azurefile() { }
    public Azurefile(IContainer container) { container?.Add(this); }

    public string About { get; set; } = "";
  }
}
