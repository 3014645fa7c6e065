/*
 * Holds one set of connection credentials: nine text values, each kept in its own TextBuffer2,
 * plus a numeric auth mechanism. Each getter and setter passes straight through to its buffer's
 * GetText or Set. ResetAll clears every buffer and zeroes the mechanism, and Clone makes a shallow
 * copy with MemberwiseClone.
 */
using System;
namespace CloudStorage {
  internal sealed class CredentialSettings : System.ICloneable {
    private int authMechanism;
    /// <summary>
    /// Setting the mechanism to 0 keeps it inside the range that SetAuthMechanism accepts.
    /// </summary>
    public void ResetAll() {
      this.userName.Clear();
      this.password.Clear();
      this.authSource.Clear();
      this.authDatabase.Clear();
      authMechanism = 0;
      serviceName.Clear();
      realm.Clear();
      applicationName.Clear();
      proxyHost.Clear();
      replicaSetName.Clear();
    }
    public string GetUserName() {
      return this.userName.GetText();
    }
    public void SetUserName(string value) {
      this.userName.Set(value);
    }
    public string GetPassword() {
      return this.password.GetText();
    }
    public void SetPassword(string value) {
      this.password.Set(value);
    }
    public string GetAuthSource() {
      return this.authSource.GetText();
    }
    public void SetAuthSource(string value) {
      this.authSource.Set(value);
    }
    public string GetAuthDatabase() {
      return this.authDatabase.GetText();
    }
    public void SetAuthDatabase(string value) {
      this.authDatabase.Set(value);
    }
    public int GetAuthMechanism() {
      return authMechanism;
    }
    public void SetAuthMechanism(int value) {
      // Only 0 through 5 inclusive pass. For example, 6 or -1 throws ApiException code 202 and
      // leaves the stored mechanism unchanged.
      if (value < 0 || value > 5) {
        throw new ApiException(202, "Invalid AuthMechanism, must be 0, 1, 2, 3, 4, or 5.");
      }
      authMechanism = value;
    }
    public string GetServiceName() {
      return serviceName.GetText();
    }
    public void SetServiceName(string value) {
      serviceName.Set(value);
    }
    public string GetRealm() {
      return realm.GetText();
    }
    public void SetRealm(string value) {
      realm.Set(value);
    }
    public string GetApplicationName() {
      return applicationName.GetText();
    }
    public void SetApplicationName(string value) {
      applicationName.Set(value);
    }
    public string GetProxyHost() {
      return proxyHost.GetText();
    }
    public void SetProxyHost(string value) {
      proxyHost.Set(value);
    }
    public string GetReplicaSetName() {
      return replicaSetName.GetText();
    }
    public void SetReplicaSetName(string value) {
      replicaSetName.Set(value);
    }
    public object Clone() {
      // MemberwiseClone copies each field's value, so whether the clone gets its own buffers
      // depends on what kind of type TextBuffer2 is.
      return MemberwiseClone();
    }
    /// <summary>
    /// Each buffer is created when the object is built. The getters never meet a null field,
    /// because nothing here reassigns the buffers.
    /// </summary>
    private TextBuffer2 userName = new TextBuffer2();
    private TextBuffer2 password = new TextBuffer2();
    private TextBuffer2 authSource = new TextBuffer2();
    private TextBuffer2 authDatabase = new TextBuffer2();
    private TextBuffer2 serviceName = new TextBuffer2();
    private TextBuffer2 realm = new TextBuffer2();
    private TextBuffer2 applicationName = new TextBuffer2();
    private TextBuffer2 proxyHost = new TextBuffer2();
    private TextBuffer2 replicaSetName = new TextBuffer2();
  }
}
