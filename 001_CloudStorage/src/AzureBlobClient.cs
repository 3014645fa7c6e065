namespace CloudStorage {
  /// <summary>
  /// The Azure Blob client as the public Azureblob component reaches it (its obj): the component's short names for
  /// the client's settings and lists. They stand here, not on BlobContainerClient, because several of them (C, I, q,
  /// v, Z, U) are also XmlResponseBase's names for reading an answer, which the client's own code calls.
  /// </summary>
  internal sealed class AzureBlobClient : BlobContainerClient {
    private object syncRoot;

    public AzureBlobClient(object owner, object config) : base(owner, config) {
    }

    public void w(object value) { syncRoot = value; }
    public new object E() { return syncRoot; }
    public string AR() { return GetLocalHost(); }
    public void E(string value) { SetLocalHost(value); }
    public bool eP() { return IsIdle(); }
    /// <summary>Firewall: the connection's firewall settings (ChatSession's).</summary>
    public FirewallData tJ() { return firewallData; }
    public void oW(FirewallData value) { firewallData = value; }

    /// <summary>AccessKey.</summary>
    public new string v() { return GetAccessKey(); }
    public new void J(string value) { SetAccessKey(value); }
    /// <summary>Account.</summary>
    public new string S() { return GetAccountHost(); }
    public new void p(string value) { SetAccountHost(value); }
    /// <summary>Authorization.</summary>
    public new string q() { return GetAuthorizationProperty(); }
    public new void q(string value) { SetAuthorizationProperty(value); }
    /// <summary>BlobData.</summary>
    public new byte[] C() { return GetContentBytes(); }
    public void e(byte[] value) { SetContentBytes(value); }
    /// <summary>BlobDelimiter.</summary>
    public string T() { return GetBlobDelimiter(); }
    public void W(string value) { SetBlobDelimiter(value); }
    /// <summary>BlobMarker.</summary>
    public new string b() { return GetBlobMarker(); }
    public new void U(string value) { SetBlobMarker(value); }
    /// <summary>Container.</summary>
    public new string Z() { return GetSelectedContainer(); }
    public new void I(string value) { SetSelectedContainer(value); }
    /// <summary>ContainerMarker.</summary>
    public string mm() { return GetContainerMarker(); }
    public void S(string value) { SetContainerMarker(value); }
    /// <summary>LeaseId.</summary>
    public string mO() { return GetLeaseId(); }
    public void r(string value) { SetLeaseId(value); }

    /// <summary>AccessPolicies, Blobs, Blocks, Containers, Metadata.</summary>
    public new ObjectList2 H() { return GetSignedIdentifiers(); }
    public new ObjectList2 p() { return GetBlobs(); }
    public new ObjectList2 I() { return GetBlockList(); }
    public ObjectList2 mg() { return GetContainers(); }
    public ObjectList2 mj() { return GetMetadataList(); }
    /// <summary>OAuth.</summary>
    public OAuthConfig mN() { return GetRequestRunner(); }
  }
}
