namespace CloudStorage {
using System;
using System.Threading.Tasks;

internal partial class HttpRequestSender : FormUploader {
public async Task<int>  b(byte[] buffer, int offset, int count)
{
System.Exception pendingError = null;
// A null or empty buffer, or a count of zero, ends the transfer: the stream is closed and 0 is
// returned without reading.
if ((buffer == null || buffer.Length == 0) || count == 0)
    {
try
    {
await AcceptDataAsync(false);
Connection.SetReceiving(false);
await CloseSessionAsync(false, false);
    }
finally
    {
// Closing sits in its own try so that ggs is still cleared if Close throws; the exception is kept
// in pendingError.
try
{
ggs.Close();
}
catch (System.Exception ex) {
pendingError = ex;
}
ggs = null;
    }
return 0;
    }
// The request is started only when there is neither a connection nor a stream, so later calls go
// straight to reading.
if (! HasConnection() && ggs == null)
    {
string httpMethod = "GET";
ActiveAction = 1;
await T(httpMethod);
await p();
c = await Ln(httpMethod);
await SendWholeAsync(c, 1);
if (ggs == null)
    {
DescribeAuthentication();
ggs = new ReadBlockingStream(awr, Connection);
    }
    await v(true, 0L);
// The loop body runs at most once while foj stays 1 after the first pass.
while (HasConnection() && foj == 0) {
ResponseStatus = await I(0, ew());
foj = 1;
await AcceptDataAsync(true);
}
    }
// Casting through object lets ggs be read as a ReadBlockingStream whatever its declared type.
return ((ReadBlockingStream)(object)ggs).Read(buffer, offset, count);
}

public async Task<String>  p(String httpMethod)
{
return await p(httpMethod, true);
}

public async Task<String>  p(String httpMethod, bool includeRequestLine)
{
fqo = httpMethod;
// The default port is 80, or 443 when eJ() is not 3; a default port is left out of the URL and the
// Host header, so fqh 8080 appends ":8080".
bool isDefaultPort = fqh == 80;
if (eJ() != 3)
    {
isDefaultPort = fqh == 443;
    }
    TextBuilder header = new TextBuilder();
if (includeRequestLine)
    {
header.Append(String.Concat(httpMethod, " "));
bool bypassProxy = ProxyData.IsInBypassList(base.ek(), ServerHost, fqh, fox);
if (ProxyInfo.GetProxyServer().Length > 0 && ProxyInfo.GetRequestSslMode(StringUtil2.EqualsIgnoreCase(fox, el)) != 3 && !bypassProxy)
    {
header.Append(String.Concat(fox, "://", ServerHost));
if (! isDefaultPort)
    {
header.Append(String.Concat(":", fqh.ToString()));
    }
    }
    if (frb)
    {
header.Append(fow);
}
else
    {
header.Append(foz);
    }
    header.Append(String.Concat(" HTTP/", X == null || X.Length == 0 ? HttpVersion : X, "\r\n"));
    }
// Strings shorter than five characters cannot start with "host:", so an empty fpm still gets a
// Host header.
string hostPrefix = fpm.Length > 4 ? fpm.Substring(0, 5) : "";
bool hasHostHeader = StringUtil2.EqualsIgnoreCase(hostPrefix, "host:");
if (! hasHostHeader && ! frb)
    {
header.Append(String.Concat("Host: ", ServerHost));
if (! isDefaultPort)
    {
header.Append(String.Concat(":", fqh.ToString()));
    }
    header.Append("\r\n");
}
if (Authorization.Length > 0)
    header.Append(String.Concat("Authorization: ", Authorization, "\r\n"));
if (ProxyInfo.GetAuthorization().Length > 0)
    header.Append(String.Concat("Proxy-Authorization: ", ProxyInfo.GetAuthorization(), "\r\n"));
if (fph.Length > 0)
    header.Append(String.Concat("Accept: ", fph, "\r\n"));
if (foq && fpi.Length > 0)
    header.Append(String.Concat("Accept-Encoding: ", fpi, "\r\n"));
if (fpj.Length > 0)
    header.Append(String.Concat("From: ", fpj, "\r\n"));
if (fpp.Length > 0)
    header.Append(String.Concat("User-Agent: ", fpp, "\r\n"));
if (h.Length > 0)
    header.Append(String.Concat("If-Modified-Since: ", h, "\r\n"));
if (fpk.Length > 0)
    header.Append(String.Concat("Referer: ", fpk, "\r\n"));
if (fpl.Length > 0)
    header.Append(String.Concat("Pragma: ", fpl, "\r\n"));
// With neither keep-alive flag set and no proxy, HTTP 1.1 and 2.0 requests ask the server to close
// the connection.
if (HttpVersion.Equals("1.1") || HttpVersion.Equals("2.0"))
    {
if (w.Length > 0)
    header.Append(String.Concat("Range: bytes=", w, "\r\n"));
if (! foo && ! fop && ProxyInfo.GetProxyServer().Length == 0)
    {
header.Append("Connection: close\r\n");
}
}
else
    if (HttpVersion.Equals("1.0"))
    {
if (foo) header.Append("Connection: Keep-Alive\r\n");
}
// A one-shot cookie string in eM wins and is cleared after use; otherwise the fqr cookies are
// joined with "; ".
if (eM.Length > 0)
    {
header.Append("Cookie: ").Append(eM).Append("\r\n");
eM = "";
}
else
    if (fqr.Count > 0)
    {
header.Append("Cookie: ").Append(iK(0).ToString());
int cookieCount = fqr.Count;
for (int cookieIndex = 1; cookieIndex < cookieCount; cookieIndex++) {
header.Append("; ").Append(iK(cookieIndex).ToString());
}
header.Append("\r\n");
}
Lg(header);
bool hasBody = (postData != null && postData.Length > 0) || uploadStream != null || (base.k != null && base.k.Length > 0);
// Body headers are written only when there is body data or ActiveAction is 2 or 5, and never for
// ActiveAction 1, 3 or 6.
if (hasBody || ActiveAction == 2 || ActiveAction == 5)
    {
if (ActiveAction != 1 && ActiveAction != 3 && ActiveAction != 6)
    {
if (HasRequestBody())
    {
if (fql.Length > 0)
    header.Append(String.Concat("Content-Type: ", fql, "\r\n"));
if (! ChunkedTransfer)
    {
if (!ContentCodec.J())
    {
// For example, 100 bytes of postData and an upload length of 50 give Content-Length: 150.
header.Append(String.Concat("Content-Length: ", (postData.Length + GetUploadLength()).ToString(), "\r\n"));
}
else
    {
header.Append("Content-encoding: gzip\r\n");
// With gzip the Content-Length is the compressed size, not postData.Length plus GetUploadLength().
int compressedLength = await eQ();
header.Append(String.Concat("Content-Length: ", compressedLength.ToString(), "\r\n"));
}
}
else
    {
header.Append("Transfer-Encoding: chunked\r\n");
}
}
else
    {
header.Append("Content-Length: 0\r\n"); // the protocol requires this header for some methods, but not all (i.e. when there is a content-type). some components can use GET or POST for the same resource, this just assumes the one that takes a body always does.
}
    }
}
// The custom header text fpm comes last, followed by the blank line that ends the header block.
if (fpm.Length > 0)
    header.Append(fpm);
header.Append("\r\n");
return header.GetText();
}

public async Task<ObjectList2>  I(String httpMethod)
{
// The list alternates name then value: pseudo-headers first, then every header from p except Host,
// which :authority replaces.
ObjectList2 headers = new ObjectList2();
headers.Add(":method");
headers.Add(httpMethod.ToUpper(System.Globalization.CultureInfo.InvariantCulture));
headers.Add(":scheme");
headers.Add(fox);
headers.Add(":path");
if (frb)
    {
headers.Add(fow);
}
else
    {
headers.Add(foz);
}
headers.Add(":authority");
// Unlike p, only port 80 is omitted here, so port 443 is still written.
if (fqh == 80)
    {
headers.Add(ServerHost);
}
else
    {
headers.Add(String.Concat(ServerHost, ":", fqh.ToString()));
}
// c is set from Ln here and then overwritten at the end with the encoded joined headers.
c = await Ln(httpMethod);
string headerText = await p(httpMethod, false);
string[] headerLines = StringUtil2.Split(headerText, "\r\n");
for (int lineIndex = 0; lineIndex < headerLines.Length; lineIndex  +=  1) {
String line = headerLines[lineIndex];
int colonIndex = line.IndexOf(":", System.StringComparison.Ordinal);
if (colonIndex >= 0)
    {
string headerName = line.Substring(0, colonIndex).Trim();
string headerValue = line.Substring(colonIndex + 1).Trim();
if (! StringUtil2.EqualsIgnoreCase(headerName, "Host"))
    {
headers.Add(headerName);
headers.Add(headerValue);
}
    }
}
string joinedHeaders = "";
// The index steps by two, relying on the name/value alternation.
for (int pairIndex = 0; pairIndex < headers.Count; pairIndex  +=  2) {
joinedHeaders = String.Concat(new string[]{joinedHeaders, (string)headers[pairIndex], ": ", (string)headers[pairIndex + 1], "\r\n"});
}
c = awn.Encode(joinedHeaders);
return headers;
}

public async Task<byte[]>  Ln(String httpMethod)
{
TextDecoder encoder = awn;
string text = await LE(httpMethod);
return encoder.Encode(text);
}
}}
