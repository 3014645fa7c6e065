namespace CloudStorage {
  /// <summary>
  /// The ShareFile client as the public Sharefile component reaches it (its obj): the component's short names for
  /// the client's settings and lists. They stand here, not on ItemSyncClient, because several of them (C, I, K, Z)
  /// are also ClientBase's names for reading an answer, which the client's own code calls.
  /// </summary>
  internal sealed class ShareFileClient : ItemSyncClient {
    private object syncRoot;

    public ShareFileClient(object owner, object config) : base(owner, config) {
    }

    public void w(object value) { syncRoot = value; }
    public new object E() { return syncRoot; }
    public string AR() { return GetLocalHost(); }
    public void E(string value) { SetLocalHost(value); }
    public bool eP() { return IsIdle(); }
    /// <summary>Firewall: the connection's firewall settings (ChatSession's).</summary>
    public FirewallData tJ() { return firewallData; }
    public void oW(FirewallData value) { firewallData = value; }

    /// <summary>AccountSubdomain.</summary>
    public string q() { return GetAccountSubdomain(); }
    public void C(string value) { SetAccountSubdomain(value); }
    /// <summary>Authorization.</summary>
    public new string e() { return GetBaseUrl(); }
    public new void q(string value) { SetBaseUrl(value); }
    /// <summary>ResumeURL (the upload's chunk address).</summary>
    public string r() { return GetAuthorizeUrl(); }
    public new void e(string value) { SetAuthorizeUrl(value); }
    /// <summary>CreateLinkOptions, CreatePermissionOptions.</summary>
    public new LinkOptionsData p() { return GetAccountInfo(); }
    public void J(LinkOptionsData value) { SetAccountInfo(value ?? new LinkOptionsData()); }
    public new PermissionOptionsData C() { return GetSessionInfo(); }
    public void p(PermissionOptionsData value) { SetSessionInfo(value ?? new PermissionOptionsData()); }
    /// <summary>ItemData (the upload data, or what a download got).</summary>
    public new byte[] Z() { return GetUploadBuffer(); }
    public void I(byte[] value) { SetUploadBuffer(value); }
    /// <summary>Items, Links, Permissions, QueryParams.</summary>
    public new ObjectList2 W() { return GetShareItems(); }
    public new ObjectList2 U() { return GetEntityList(); }
    public new ObjectList2 I() { return GetLinkList(); }
    public ObjectList2 K() { return GetItemList(); }
    /// <summary>OAuth, Proxy.</summary>
    public OAuthConfig pJ() { return GetConnectionInfo(); }
    public new ProxyData eo() { return GetProxyInfo(); }
    public void LT(ProxyData value) { SetProxyInfo(value); }
  }
}
