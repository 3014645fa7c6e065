/*
 * Stores request-related text (user agent, accept value, method, endpoint, token) together with
 * timing, status, retry and byte counts. Every value has a plain Get/Set pair with no validation.
 * Reset, which the constructor calls, empties the text and zeroes the numbers. CopyFrom copies
 * value by value, whereas Clone shares the buffer objects with the original.
 */
using System;
using System.ComponentModel.Design;

namespace CloudStorage
{
  internal partial class SessionInfo : ICloneable
  {
    /// <summary>
    /// Text values live in buffers created with the object, and the setters write into these
    /// existing buffers.
    /// </summary>
    private TextBuffer2 userAgent = new TextBuffer2();
    private TextBuffer2 accept = new TextBuffer2();
    private TextBuffer2 httpMethod = new TextBuffer2();
    private TextBuffer2 endpoint = new TextBuffer2();
    private TextBuffer2 token = new TextBuffer2();
    /// <summary>
    /// Numeric values are stored as given; nothing here enforces units, ranges or non-negative
    /// counts.
    /// </summary>
    private long requestStartTime;
    private long responseTime;
    private int statusCode;
    private long retryDelay;
    private int retryCount;
    private long totalBytes;

    /// <summary>
    /// The initializers have already built the buffers, so Reset can clear them here.
    /// </summary>
    public SessionInfo() => this.Reset();

    public void Reset()
    {
      this.requestStartTime = 0L;
      this.userAgent.Clear();
      this.accept.Clear();
      this.httpMethod.Clear();
      this.endpoint.Clear();
      this.token.Clear();
      this.responseTime = 0L;
      this.statusCode = 0;
      this.retryDelay = 0L;
      this.retryCount = 0;
      this.totalBytes = 0L;
    }

    public long GetRequestStartTime() => this.requestStartTime;

    public void SetRequestStartTime(long c) => this.requestStartTime = c;

    public string GetUserAgent() => this.userAgent.GetText();

    public void SetUserAgent(string c) => this.userAgent.Set(c);

    public string GetAccept() => this.accept.GetText();

    public void SetAccept(string c) => this.accept.Set(c);

    public string GetHttpMethod() => this.httpMethod.GetText();

    public void SetHttpMethod(string c) => this.httpMethod.Set(c);

    public string GetEndpoint() => this.endpoint.GetText();

    public void SetEndpoint(string c) => this.endpoint.Set(c);

    public string GetToken() => this.token.GetText();

    public void SetToken(string c) => this.token.Set(c);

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
    /// Copies through the setters, so this object keeps its own buffers and only their text
    /// changes. Unlike ItemSink.CopyFrom, no setter here validates its input.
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
    /// This is a shallow copy, so the clone holds references to the same TextBuffer2 instances as
    /// the original.
    /// </summary>
    public virtual object Clone() => this.MemberwiseClone();
  }
}
