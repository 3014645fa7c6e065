/*
 * Carries one bucket name to an OnBucketList handler; the name is set only at construction.
 */
using System;

namespace nsoftware.CloudStorage {
  public class Amazons3BucketListEventArgs : EventArgs {
    internal Amazons3BucketListEventArgs(string bucketName) { BucketName = bucketName; }
    public string BucketName { get; }
  }
}
