/*
 * Carries one object name to an OnObjectList handler; the name is set only at construction.
 */
using System;

namespace nsoftware.CloudStorage {
  public class Amazons3ObjectListEventArgs : EventArgs {
    internal Amazons3ObjectListEventArgs(string objectName) { ObjectName = objectName; }
    public string ObjectName { get; }
  }
}
