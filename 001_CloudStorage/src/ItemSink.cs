using System;
using System.ComponentModel.Design;

namespace CloudStorage
{
  /// <summary>
  /// Credential and hash details for an item. Only hashAlgorithm is range-checked; every other
  /// setter accepts any value.
  /// </summary>
  internal partial class ItemSink : ICloneable
  {
    private TextBuffer2 userName = new TextBuffer2();
    private TextBuffer2 password = new TextBuffer2();
    private TextBuffer2 clientId = new TextBuffer2();
    private TextBuffer2 clientSecret = new TextBuffer2();
    private TextBuffer2 scope = new TextBuffer2();
    private TextBuffer2 redirectUri = new TextBuffer2();
    private TextBuffer2 audience = new TextBuffer2();
    private TextBuffer2 issuer = new TextBuffer2();
    private TextBuffer2 subject = new TextBuffer2();
    private TextBuffer2 nonce = new TextBuffer2();
    private TextBuffer2 signature = new TextBuffer2();
    private TextBuffer2 publicKey = new TextBuffer2();
    private TextBuffer2 privateKey = new TextBuffer2();
    private TextBuffer2 certificate = new TextBuffer2();
    private TextBuffer2 sha256Hash = new TextBuffer2();
    private TextBuffer2 sha512Hash = new TextBuffer2();
    private TextBuffer2 salt = new TextBuffer2();
    private int keySize;
    private bool useSalt;
    private int hashAlgorithm;
    private long timestamp;
    private int iterations;

    /// <summary>
    /// Starts from Reset, so hashAlgorithm is 0 and every number is zero.
    /// </summary>
    public ItemSink() => this.Reset();

    /// <summary>
    /// hashAlgorithm returns to 0, so after Reset GetHashValue reads sha256Hash.
    /// </summary>
    public void Reset()
    {
      this.keySize = 0;
      this.userName.D();
      this.password.D();
      this.clientId.D();
      this.clientSecret.D();
      this.useSalt = false;
      this.scope.D();
      this.redirectUri.D();
      this.audience.D();
      this.issuer.D();
      this.hashAlgorithm = 0;
      this.subject.D();
      this.nonce.D();
      this.signature.D();
      this.publicKey.D();
      this.privateKey.D();
      this.certificate.D();
      this.sha256Hash.D();
      this.sha512Hash.D();
      this.salt.D();
      this.timestamp = 0L;
      this.iterations = 0;
    }

    public int GetKeySize() => this.keySize;

    public void SetKeySize(int c) => this.keySize = c;

    public string GetUserName() => this.userName.K();

    public void SetUserName(string c) => this.userName.S(c);

    public string GetPassword() => this.password.K();

    public void SetPassword(string c) => this.password.S(c);

    public string GetClientId() => this.clientId.K();

    public void SetClientId(string c) => this.clientId.S(c);

    public string GetClientSecret() => this.clientSecret.K();

    public void SetClientSecret(string c) => this.clientSecret.S(c);

    public bool IsUseSalt() => this.useSalt;

    public void SetUseSalt(bool c) => this.useSalt = c;

    public string GetScope() => this.scope.K();

    public void SetScope(string c) => this.scope.S(c);

    public string GetRedirectUri() => this.redirectUri.K();

    public void SetRedirectUri(string c) => this.redirectUri.S(c);

    public string GetAudience() => this.audience.K();

    public void SetAudience(string c) => this.audience.S(c);

    /// <summary>
    /// Chooses the returned text by hashAlgorithm: 0 gives sha256Hash and 2 gives sha512Hash.
    /// </summary>
    public string GetHashValue()
    {
      switch (this.hashAlgorithm)
      {
        case 0:
          return this.sha256Hash.K();
        case 1:
          return this.clientId.K();
        case 2:
          return this.sha512Hash.K();
        // Not reached through the shown setters, since SetHashAlgorithm admits only 0, 1 and 2.
        default:
          return "";
      }
    }

    public int GetHashAlgorithm() => this.hashAlgorithm;

    /// <summary>
    /// Accepts 0 to 2. Any other value throws ApiException 202 and keeps the previous setting.
    /// </summary>
    public void SetHashAlgorithm(int c)
    {
      if (c < 0 || c >= 3)
        throw new ApiException(202, "Invalid HashAlgorithm value.");
      this.hashAlgorithm = c;
    }

    public string GetIssuer() => this.issuer.K();

    public void SetIssuer(string c) => this.issuer.S(c);

    public string GetSubject() => this.subject.K();

    public void SetSubject(string c) => this.subject.S(c);

    public string GetNonce() => this.nonce.K();

    public void SetNonce(string c) => this.nonce.S(c);

    public string GetSignature() => this.signature.K();

    public void SetSignature(string c) => this.signature.S(c);

    public string GetPublicKey() => this.publicKey.K();

    public void SetPublicKey(string c) => this.publicKey.S(c);

    public string GetPrivateKey() => this.privateKey.K();

    public void SetPrivateKey(string c) => this.privateKey.S(c);

    public string GetCertificate() => this.certificate.K();

    public void SetCertificate(string c) => this.certificate.S(c);

    public string GetSha256Hash() => this.sha256Hash.K();

    public void SetSha256Hash(string c) => this.sha256Hash.S(c);

    public string GetSha512Hash() => this.sha512Hash.K();

    public void SetSha512Hash(string c) => this.sha512Hash.S(c);

    public long GetTimestamp() => this.timestamp;

    public void SetTimestamp(long c) => this.timestamp = c;

    public int GetIterations() => this.iterations;

    public void SetIterations(int c) => this.iterations = c;

    public string GetSalt() => this.salt.K();

    public void SetSalt(string c) => this.salt.S(c);

    /// <summary>
    /// Shallow copy: the clone refers to the same TextBuffer2 objects as this one, including
    /// password and privateKey. CopyFrom writes into separate buffers instead.
    /// </summary>
    public virtual object Clone() => this.MemberwiseClone();

    /// <summary>
    /// Copies every field from c into this instance's own buffers; a null c throws
    /// NullReferenceException.
    /// </summary>
    public void CopyFrom(ItemSink c)
    {
      this.SetKeySize(c.GetKeySize());
      this.SetUserName(c.GetUserName());
      this.SetPassword(c.GetPassword());
      this.SetClientId(c.GetClientId());
      this.SetClientSecret(c.GetClientSecret());
      this.SetUseSalt(c.IsUseSalt());
      this.SetScope(c.GetScope());
      this.SetRedirectUri(c.GetRedirectUri());
      this.SetAudience(c.GetAudience());
      // Goes through the range check again. c's value already passed that check, so this does not
      // throw.
      this.SetHashAlgorithm(c.GetHashAlgorithm());
      this.SetIssuer(c.GetIssuer());
      this.SetSubject(c.GetSubject());
      this.SetNonce(c.GetNonce());
      this.SetSignature(c.GetSignature());
      this.SetPublicKey(c.GetPublicKey());
      this.SetPrivateKey(c.GetPrivateKey());
      this.SetCertificate(c.GetCertificate());
      this.SetSha256Hash(c.GetSha256Hash());
      this.SetSha512Hash(c.GetSha512Hash());
      this.SetTimestamp(c.GetTimestamp());
      this.SetIterations(c.GetIterations());
      this.SetSalt(c.GetSalt());
    }
  }
}
