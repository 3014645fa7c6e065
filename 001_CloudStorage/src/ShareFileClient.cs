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
    public new string e() { return GetAuthorizationText(); }
    public new void q(string value) { SetAuthorizationText(value); }
    /// <summary>ResumeURL (the upload's chunk address).</summary>
    public string r() { return GetResumeUrl(); }
    public new void e(string value) { SetResumeUrl(value); }
    /// <summary>CreateLinkOptions, CreatePermissionOptions.</summary>
    public new LinkOptionsData p() { return GetCreateLinkOptions(); }
    public void J(LinkOptionsData value) { SetCreateLinkOptions(value ?? new LinkOptionsData()); }
    public new PermissionOptionsData C() { return GetCreatePermissionOptions(); }
    public void p(PermissionOptionsData value) { SetCreatePermissionOptions(value ?? new PermissionOptionsData()); }
    /// <summary>ItemData (the upload data, or what a download got).</summary>
    public new byte[] Z() { return GetItemData(); }
    public void I(byte[] value) { SetItemData(value); }
    /// <summary>Items, Links, Permissions, QueryParams.</summary>
    public new ObjectList2 W() { return GetItems(); }
    public new ObjectList2 U() { return GetLinks(); }
    public new ObjectList2 I() { return GetPermissions(); }
    public ObjectList2 K() { return GetQueryParams(); }
    /// <summary>OAuth, Proxy.</summary>
    public OAuthConfig pJ() { return GetOAuth(); }
    public new ProxyData eo() { return GetProxyInfo(); }
    public void LT(ProxyData value) { SetProxyInfo(value); }
  }
}
