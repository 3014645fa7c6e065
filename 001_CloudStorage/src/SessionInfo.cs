using System;
using System.ComponentModel.Design;

namespace CloudStorage
{
  /// <summary>
  /// Per-request details: text fields are held in TextBuffer2 objects and numbers in plain fields.
  /// </summary>
  internal partial class SessionInfo : ICloneable
  {
    private TextBuffer2 userAgent = new TextBuffer2();
    private TextBuffer2 accept = new TextBuffer2();
    private TextBuffer2 httpMethod = new TextBuffer2();
    private TextBuffer2 endpoint = new TextBuffer2();
    private TextBuffer2 token = new TextBuffer2();
    private long requestStartTime;
    private long responseTime;
    private int statusCode;
    private long retryDelay;
    private int retryCount;
    private long totalBytes;

    /// <summary>
    /// Starts from Reset, so a new instance and a reset one begin identical.
    /// </summary>
    public SessionInfo() => this.Reset();

    /// <summary>
    /// Numbers go back to zero. Keep this list in step with the fields and with CopyFrom when
    /// adding one.
    /// </summary>
    public void Reset()
    {
      this.requestStartTime = 0L;
      this.userAgent.D();
      this.accept.D();
      this.httpMethod.D();
      this.endpoint.D();
      this.token.D();
      this.responseTime = 0L;
      this.statusCode = 0;
      this.retryDelay = 0L;
      this.retryCount = 0;
      this.totalBytes = 0L;
    }

    public long GetRequestStartTime() => this.requestStartTime;

    public void SetRequestStartTime(long c) => this.requestStartTime = c;

    public string GetUserAgent() => this.userAgent.K();

    public void SetUserAgent(string c) => this.userAgent.S(c);

    public string GetAccept() => this.accept.K();

    public void SetAccept(string c) => this.accept.S(c);

    public string GetHttpMethod() => this.httpMethod.K();

    public void SetHttpMethod(string c) => this.httpMethod.S(c);

    public string GetEndpoint() => this.endpoint.K();

    public void SetEndpoint(string c) => this.endpoint.S(c);

    public string GetToken() => this.token.K();

    public void SetToken(string c) => this.token.S(c);

    public long GetResponseTime() => this.responseTime;

    public void SetResponseTime(long c) => this.responseTime = c;

    public int GetStatusCode() => this.statusCode;

    public void SetStatusCode(int c) => this.statusCode = c;

    public long GetRetryDelay() => this.retryDelay;

    public void SetRetryDelay(long c) => this.retryDelay = c;

    public int GetRetryCount() => this.retryCount;

    public void SetRetryCount(int c) => this.retryCount = c;

    public long GetTotalBytes() => this.totalBytes;

    public void SetTotalBytes(long c) => this.totalBytes = c;

    /// <summary>
    /// Copies every field from c into this instance's own buffers; a null c throws
    /// NullReferenceException.
    /// </summary>
    public void CopyFrom(SessionInfo c)
    {
      this.SetRequestStartTime(c.GetRequestStartTime());
      this.SetUserAgent(c.GetUserAgent());
      this.SetAccept(c.GetAccept());
      this.SetHttpMethod(c.GetHttpMethod());
      this.SetEndpoint(c.GetEndpoint());
      this.SetToken(c.GetToken());
      this.SetResponseTime(c.GetResponseTime());
      this.SetStatusCode(c.GetStatusCode());
      this.SetRetryDelay(c.GetRetryDelay());
      this.SetRetryCount(c.GetRetryCount());
      this.SetTotalBytes(c.GetTotalBytes());
    }

    /// <summary>
    /// Shallow copy: the clone refers to the same TextBuffer2 objects as this instance. CopyFrom
    /// writes into separate buffers instead.
    /// </summary>
    public virtual object Clone() => this.MemberwiseClone();
  }
}
