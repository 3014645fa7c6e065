/*
 * Holds credential, key and hash settings as text buffers and plain numbers, each read and written
 * through a Get/Set pair. Reset returns everything to empty or zero, and the constructor calls it.
 * Only the hash algorithm is range-checked, and it decides which stored text GetHashValue returns.
 * CopyFrom copies value by value through the setters, while Clone makes a shallow copy.
 */
using System;
using System.ComponentModel.Design;

namespace CloudStorage
{
  internal partial class ItemSink : ICloneable
  {
    /// <summary>
    /// Each text field owns one TextBuffer2 created with the object, and the setters here call Set
    /// on that buffer rather than assigning a new one.
    /// </summary>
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
    /// <summary>
    /// These are numeric settings; keySize, timestamp and iterations accept any value with no range
    /// check.
    /// </summary>
    private int keySize;
    private bool useSalt;
    /// <summary>
    /// Selects what GetHashValue returns. SetHashAlgorithm keeps it between 0 and 2, and Reset sets
    /// it to 0.
    /// </summary>
    private int hashAlgorithm;
    private long timestamp;
    private int iterations;

    /// <summary>
    /// Field initializers run before this body, so the buffers already exist when Reset clears
    /// them.
    /// </summary>
    public ItemSink() => this.Reset();

    /// <summary>
    /// Clears every buffer and zeroes every number and flag. With hashAlgorithm back at 0,
    /// GetHashValue then returns the emptied SHA-256 text.
    /// </summary>
    public void Reset()
    {
      this.keySize = 0;
      this.userName.Clear();
      this.password.Clear();
      this.clientId.Clear();
      this.clientSecret.Clear();
      this.useSalt = false;
      this.scope.Clear();
      this.redirectUri.Clear();
      this.audience.Clear();
      this.issuer.Clear();
      this.hashAlgorithm = 0;
      this.subject.Clear();
      this.nonce.Clear();
      this.signature.Clear();
      this.publicKey.Clear();
      this.privateKey.Clear();
      this.certificate.Clear();
      this.sha256Hash.Clear();
      this.sha512Hash.Clear();
      this.salt.Clear();
      this.timestamp = 0L;
      this.iterations = 0;
    }

    public int GetKeySize() => this.keySize;

    public void SetKeySize(int c) => this.keySize = c;

    public string GetUserName() => this.userName.GetText();

    public void SetUserName(string c) => this.userName.Set(c);

    public string GetPassword() => this.password.GetText();

    public void SetPassword(string c) => this.password.Set(c);

    public string GetClientId() => this.clientId.GetText();

    public void SetClientId(string c) => this.clientId.Set(c);

    public string GetClientSecret() => this.clientSecret.GetText();

    public void SetClientSecret(string c) => this.clientSecret.Set(c);

    public bool IsUseSalt() => this.useSalt;

    public void SetUseSalt(bool c) => this.useSalt = c;

    public string GetScope() => this.scope.GetText();

    public void SetScope(string c) => this.scope.Set(c);

    public string GetRedirectUri() => this.redirectUri.GetText();

    public void SetRedirectUri(string c) => this.redirectUri.Set(c);

    public string GetAudience() => this.audience.GetText();

    public void SetAudience(string c) => this.audience.Set(c);

    /// <summary>
    /// Returns the stored text picked by hashAlgorithm: 0 gives the SHA-256 text and 2 gives the
    /// SHA-512 text. A value outside the listed cases yields an empty string.
    /// </summary>
    public string GetHashValue()
    {
      switch (this.hashAlgorithm)
      {
        case 0:
          return this.sha256Hash.GetText();
        case 1:
          return this.clientId.GetText();
        case 2:
          return this.sha512Hash.GetText();
        default:
          return "";
      }
    }

    public int GetHashAlgorithm() => this.hashAlgorithm;

    /// <summary>
    /// Accepts only 0, 1 or 2. For example, 3 or -1 throws ApiException 202 and leaves the current
    /// value unchanged.
    /// </summary>
    public void SetHashAlgorithm(int c)
    {
      if (c < 0 || c >= 3)
        throw new ApiException(202, "Invalid HashAlgorithm value.");
      this.hashAlgorithm = c;
    }

    public string GetIssuer() => this.issuer.GetText();

    public void SetIssuer(string c) => this.issuer.Set(c);

    public string GetSubject() => this.subject.GetText();

    public void SetSubject(string c) => this.subject.Set(c);

    public string GetNonce() => this.nonce.GetText();

    public void SetNonce(string c) => this.nonce.Set(c);

    public string GetSignature() => this.signature.GetText();

    public void SetSignature(string c) => this.signature.Set(c);

    public string GetPublicKey() => this.publicKey.GetText();

    public void SetPublicKey(string c) => this.publicKey.Set(c);

    public string GetPrivateKey() => this.privateKey.GetText();

    public void SetPrivateKey(string c) => this.privateKey.Set(c);

    public string GetCertificate() => this.certificate.GetText();

    public void SetCertificate(string c) => this.certificate.Set(c);

    public string GetSha256Hash() => this.sha256Hash.GetText();

    public void SetSha256Hash(string c) => this.sha256Hash.Set(c);

    public string GetSha512Hash() => this.sha512Hash.GetText();

    public void SetSha512Hash(string c) => this.sha512Hash.Set(c);

    public long GetTimestamp() => this.timestamp;

    public void SetTimestamp(long c) => this.timestamp = c;

    public int GetIterations() => this.iterations;

    public void SetIterations(int c) => this.iterations = c;

    public string GetSalt() => this.salt.GetText();

    public void SetSalt(string c) => this.salt.Set(c);

    /// <summary>
    /// This is a shallow copy, so the clone's buffer fields point at the same TextBuffer2 instances
    /// as this object.
    /// </summary>
    public virtual object Clone() => this.MemberwiseClone();

    /// <summary>
    /// Copies each value through this object's setters, so text lands in this object's own buffers
    /// instead of sharing the source's. SetHashAlgorithm re-checks the copied selector, so an
    /// out-of-range value would throw after the first nine fields were already copied.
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
