/*
 * Request plumbing for a B2 storage client. BuildRequestUrl and ParseHeaders turn a URL or raw
 * header text into name/value lists, and SerializeHeaders writes the ico header list back as one
 * header block. ResolvePropertyAsync reads or writes named settings and hands any name it does not
 * match to the base class. AuthorizeAsync, FinishLargeFileAsync and CancelLargeFileAsync each send
 * one API call, and the large-file calls first run RunEnsureAuthorizedAsync. The Fire methods pass
 * events on to a listener only when one is attached.
 */
#pragma warning disable 1591

namespace CloudStorage
{
    #region Imports

    using System;
    

    using System.Threading.Tasks;

    #endregion
    
internal partial class B2Api : ClientBase, IUploadSource, ICertificateHolder, ICloudClient
{
    #region OtherMethods

    private void BuildRequestUrl(string url, global::CloudStorage.TextBuffer2 buffer)
    {
          // Trimming first means leading or trailing whitespace in the URL cannot end up in the
          // last query value or the base path.
          buffer.Set(url);
          buffer.Trim();
          int queryStart;
          // Every entry in headers2 is passed to jR before the query string is looked at, so
          // custom headers are handled ahead of query pairs.
          for (int headerIndex = 0; headerIndex < headers2.Count; headerIndex++) {
              global::CloudStorage.QueryParam header = (global::CloudStorage.QueryParam)headers2[headerIndex];
              jR(header.GetName(), header.GetValue());
          }

          queryStart = buffer.IndexOf('?');
          if (queryStart > -1) {
              global::CloudStorage.StringList2 pairs = new global::CloudStorage.StringList2();
              // The text after the first '?' is split on '&', and the buffer is then cut back to
              // the bare path so the parameters can be rebuilt below.
              a(buffer.SubstringFrom(queryStart + 1), "&", pairs);
              buffer.KeepRange(0, queryStart);

              global::CloudStorage.TextBuffer2 name = new global::CloudStorage.TextBuffer2();
              global::CloudStorage.TextBuffer2 value = new global::CloudStorage.TextBuffer2();

              for (int pairIndex = 0; pairIndex < pairs.Count(); pairIndex++) {
                  name.Set(pairs.Get(pairIndex));
                  int separator = name.IndexOf('=');
                  // A piece with no '=' or with '=' as its last character keeps the whole piece as
                  // the name and an empty value. For example "flag" gives ("flag", "") and "x="
                  // gives ("x=", "").
                  if (separator < 0 || !(separator < name.Length()-1)) {
                      value.Clear();
                  }
                  else if (separator > 0) {
                      value.Set(name.SubstringFrom(separator + 1));
                      name.KeepRange(0, separator);
                  }
                  else {
                      // A piece that starts with '=', such as "=x", has no name and is skipped.
                      continue;
                  }

                  jR(name.GetText(), value.GetText());
              }
          }

          for (int paramIndex = 0; paramIndex < icp.Count; paramIndex++) {
              global::CloudStorage.QueryParam param = (global::CloudStorage.QueryParam)icp[paramIndex];

              // The buffer was cut at '?', so the first parameter always opens with '?' and each
              // later one with '&'. Names and values are URL-encoded, but the base path is not.
              buffer.Append(paramIndex > 0 ? '&' : '?');
              buffer.AppendUrlEncoded(param.GetName());
              buffer.Append('=');
              buffer.AppendUrlEncoded(param.GetValue());
          }
    }

    /// <summary>
    /// Parses the Request Headers.
    ///
    /// Note that headers may be spread over multiple lines; a line without a colon continues the previous header.
    /// </summary>
    protected internal void ParseHeaders()
    {
      global::CloudStorage.TextBuffer2 line = new global::CloudStorage.TextBuffer2();
      global::CloudStorage.HeaderParser2 lines = new global::CloudStorage.HeaderParser2();

      global::CloudStorage.Header header = null;

      // The raw header text is read from remoteFileId and split on CRLF.
      lines.C(remoteFileId.GetText(), "\r\n");
      lines.M(true);
      while (lines.o()) {
        line.Set(lines.e());

        int colon = line.IndexOf(':');
        // A line with a colon starts a new header. Its value is everything after the first colon,
        // trimmed, so "Content-Type: text/plain" gives the value "text/plain".
        if (colon >= 0) {
          header = new global::CloudStorage.Header();
          header.SetFromLine(line.GetText(), colon);

          line.RemoveStart(colon + 1);
          line.Trim();

          header.SetValue(line.GetText());
          ico.Add(header);
        }
        else if (header != null) {
          line.Trim();

          header.AppendValue(" ");
          header.AppendValue(line.GetText());
        }
      }
    }

    private void SerializeHeaders()
    {
          global::CloudStorage.TextBuffer2 text = new global::CloudStorage.TextBuffer2();

          global::CloudStorage.QueryParam header = null;
          // Each header in ico becomes "Name: Value\r\n". An empty list clears the other-headers
          // setting to an empty string.
          for (int headerIndex = 0; headerIndex < ico.Count; headerIndex++) {
              header = (global::CloudStorage.QueryParam)ico[headerIndex];
              text.Append(header.GetName());
              text.Append(": ");
              text.Append(header.GetValue());
              text.Append("\r\n");
          }

          base.SetOtherHeaders(text.GetText());
    }

    #region LDR::DoReset

    /// <summary>
    /// Resets reusable transaction properties in preparation for begining a transaction.
    /// </summary>
    protected internal override void ResetState()
    {
      authStage = 0;

      // After a cancellation only the two header lists are cleared and base.ResetState is skipped.
      // Either way, the credential, authorization, content-type and other-headers values below are
      // blanked.
      if (isCancelled) {
        ico.Clear();
        headers2.Clear();
      }
      else {
        base.ResetState();
      }

      base.SetUser("");
      base.@in("");
      base.SetAuthorizationValue("");
      base.SetRequestContentType("");
      base.SetOtherHeaders("");
      base.SetBodyContentType("");
    }

    #endregion

    #endregion


    #region BasicMethods

    private async Task<string> ResolvePropertyAsync(global::CloudStorage.CommandRequest request)
    {
      // APIURL and APIVersion answer only queries. A set request for either falls through to
      // base.G at the end.
      if (request.Matches("APIURL") && request.IsQuery()) {
        return apiUrl.GetText();
      }

      if (request.Matches("APIVersion") && request.IsQuery()) {
        return "v2";
      }

      // Each matched name follows the same pattern: a query returns the current value as text, and
      // a set stores the request value and returns an empty string.
      if (request.Matches("ClientModifiedTime")) {
        if (request.IsQuery()) {
          return clientModifiedTime.GetText();
        }

        else {
          clientModifiedTime.Set(request.GetValue());
          return "";
        }
      }

      if (request.Matches("DownloadAuthToken")) {
        if (request.IsQuery()) {
          return cwn.GetText();
        }
        cwn.Set(request.GetValue());
        return "";
      }

      if (request.Matches("DownloadURL")) {
        if (request.IsQuery()) {
          return cwo.GetText();
        }
        cwo.Set(request.GetValue());
        return "";
      }

      if (request.Matches("FragmentSize")) {
        if (request.IsQuery()) {
          return GetFragmentSize().ToString()??"";
        }
        SetFragmentSize(request.GetInt());
        return "";
      }

      if (request.Matches("IfRevision")) {
        if (request.IsQuery()) {
          return ifRevision.GetText();
        }
        ifRevision.Set(request.GetValue());
        return "";
      }

      if (request.Matches("ListWithMetadata")) {
        if (request.IsQuery()) {
          // Booleans are returned as "True" or "False".
          return listWithMetadata == true ? "True" : "False" ;
        }
        listWithMetadata = request.GetBool();
        return "";
      }

      if (request.Matches("MaxAppKeyResults")) {
        if (request.IsQuery()) {
          return GetMaxAppKeyResults().ToString()??"";
        }
        SetMaxAppKeyResults(request.GetInt());
        return "";
      }

      if (request.Matches("MaxPartResults")) {
        if (request.IsQuery()) {
          return GetMaxPartResults().ToString()??"";
        }
        SetMaxPartResults(request.GetInt());
        return "";
      }

      if (request.Matches("MaxResults")) {
        if (request.IsQuery()) {
          return GetMaxResults().ToString()??"";
        }
        SetMaxResults(request.GetInt());
        return "";
      }

      if (request.Matches("ResumableUploadState")) {
        if (request.IsQuery()) {
          return GetResumableUploadState();
        }
        SetResumableUploadState(request.GetValue());
        return "";
      }

      if (request.Matches("SendMetadataOnCopy")) {
        if (request.IsQuery()) {
          return sendMetadataOnCopy == true ? "True" : "False" ;
        }
        sendMetadataOnCopy = request.GetBool();
        return "";
      }

      if (request.Matches("SimpleUploadLimit")) {
        if (request.IsQuery()) {
          return GetSimpleUploadLimit().ToString()??"";
        }
        SetSimpleUploadLimit(request.GetLong());
        return "";
      }

      // Any name not handled above is resolved by the base class.
      return (await base.G(request));
    }

    #endregion

    private async Task AuthorizeAsync()
    {
      // Both the key id and the key must be set before any request state is changed.
      jy(applicationKeyId.GetText(), "The ApplicationKeyId property must be set before calling this method.");
      jy(applicationKey.GetText(), "The ApplicationKey property must be set before calling this method.");
      SelectAuthScheme(0);

      // The key id and key go into the base user and @in fields before the authorize call, and
      // authStage is set to -1 for that call. ResetState later blanks these fields and sets
      // authStage back to 0.
      base.SetUser(applicationKeyId.GetText());
      base.@in(applicationKey.GetText());
      authStage = -1;
      await T("https://api.backblazeb2.com/b2api/v2/b2_authorize_account", 1, "");
      // The authorize response is read only after T has finished.
      await RunReadAuthorizationAsync();
    }



    public async Task FinishLargeFileAsync(string fileId)
    {
      global::CloudStorage.ObjectList2 parts;
      global::CloudStorage.PartInfo2 currentPart;
      global::CloudStorage.TextBuffer2 finishRequest;
      
      int partIndex;
      
      await RunEnsureAuthorizedAsync();

      W(fileId, "MultipartFileId must be specified when calling this method.", true);

      try
      {
        // icq is set for the whole operation, and the finally block clears it and calls ResetState
        // even if listing or sending fails.
        icq = true;
        eh();
        parts = new global::CloudStorage.ObjectList2();

        // ics is cleared first so listing starts at the beginning. Parts are then requested 1000
        // at a time until ics comes back empty, with all pages gathered into parts.
        ics.Clear();
        do {
          await RunListPartsAsync(fileId, 1000, false, parts, ics);
        }
        while (ics.Length() > 0);

        finishRequest = new global::CloudStorage.TextBuffer2();
        BuildApiUrl("b2_finish_large_file", finishRequest);

        // The request body is written through dud as fileId and then the partSha1Array name,
        // followed by one T() value per listed part in listing order.
        base.StartNewRequest();

        await dud.Lq();
        await base.WriteJsonStringAsync("fileId", fileId);

        await dud.W("partSha1Array");
        await dud.Lr();

        currentPart = null;

        for (partIndex = 0; partIndex < parts.Count; partIndex++) {
          currentPart = (global::CloudStorage.PartInfo2)parts[partIndex];

          await dud.C(currentPart.T(), 2);
        }
        await dud.Ln();
        await dud.LE();

        // Unlike CancelLargeFileAsync, this call passes 2 and sends the built body.
        await T(finishRequest.GetText(), 2, dud.r());

        parts = null;
        finishRequest = null;
        currentPart = null;
      }
      finally
      {
        icq = false;
        ResetState();
      }
    }

    public async Task CancelLargeFileAsync(string fileId)
    {
      global::CloudStorage.TextBuffer2 request;
      await RunEnsureAuthorizedAsync();

      W(fileId, "MultipartFileId must be specified when calling this method.", true);

      request = new global::CloudStorage.TextBuffer2();
      BuildApiUrl("b2_cancel_large_file", request);
      // The file id is given to jR instead of a body, and T is called with 1 and an empty body.
      jR("fileId", fileId);

      await T(request.GetText(), 1, "");

    }

    private async Task AddFileEntryAsync(string name, string value)
    {
      // The name is required, but the value is stored as given, and a repeated name adds another
      // entry.
      jy(name, "Name must be specified when calling this method.");
      FileInfoEntry2 fileEntry = new FileInfoEntry2();
      fileEntry.J(name);
      fileEntry.p(value);
      fileInfoFields.Add(fileEntry);
    }

    private async Task AddRequestHeaderAsync(string name, string value)
    {
      // Headers added here are stored in headers2, which BuildRequestUrl passes to jR on each URL
      // build.
      U(headers2, name, value, false);
    }


    /// <summary>
    /// Each Fire method forwards its arguments unchanged, and when no listener is set the event is
    /// dropped.
    /// </summary>
    public void FireAppKeyList(string keyId, string keyName, string capabilities, string bucketId, string namePrefix, long expirationTime)
    {
      if (listener != null) {
        listener.FireAppKeyList(keyId, keyName, capabilities, bucketId, namePrefix, expirationTime);
      }
    }
    
    public void FireBucketList(string bucketId, string bucketName, string bucketType, long revision)
    {
      if (listener != null) {
        listener.FireBucketList(bucketId, bucketName, bucketType, revision);
      }
    }
    
    public void FireFileList(string fileName, string fileId, string contentType, long contentLength, string contentSha1, long uploadTimestamp, long lastModified, string contentMd5, string action)
    {
      if (listener != null) {
        listener.FireFileList(fileName, fileId, contentType, contentLength, contentSha1, uploadTimestamp, lastModified, contentMd5, action);
      }
    }
    
    /// <summary>
    /// The interrupt array is passed through as-is, so a listener can write into it and the caller
    /// sees the change.
    /// </summary>
    public override void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt)
    {
      if (listener != null) {
        listener.FireFragmentComplete(fragmentNumber, fragmentCount, interrupt);
      }
    }
    
    public void FireMetadataList(string fileName, string fileId, string name, string value)
    {
      if (listener != null) {
        listener.FireMetadataList(fileName, fileId, name, value);
      }
    }
    
    public void FirePartList(int partNumber, string contentSha1, long contentLength, long uploadTimestamp, string contentMd5)
    {
      if (listener != null) {
        listener.FirePartList(partNumber, contentSha1, contentLength, uploadTimestamp, contentMd5);
      }
    }
  }
}
