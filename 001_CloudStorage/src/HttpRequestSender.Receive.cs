/*
 * Processes an HTTP response as it arrives and updates the receive state that the rest of the
 * uploader shares. ProcessResponseEvent takes events that are already split up, keyed by Phase: 0
 * for a header, 1 once the status is known, 2 for body bytes and 3 for the end.
 * ProcessReceivedData takes raw header lines or body buffers and moves through foj: 1 while header
 * lines arrive, 2 while the body is read and 3 when no body is expected. For the body it also
 * moves through BodyFraming states that handle length-limited and chunked bodies. RequestNextChunk
 * advances the chunk states and picks the next read size from BodyBytesLeft and
 * GetMaxDeliverySize(). Body bytes are either kept in fqt (fol 1) or passed to J (fol 2), while
 * fon and Q keep running byte totals and fqs collects the raw header bytes.
 */
using System;

#pragma warning disable CS1591, CS0108

namespace CloudStorage
{
  internal partial class HttpRequestSender : FormUploader
  {
    /// <summary>
    /// Input depends on Phase: in phase 0 it is an ObjectList2 with the header name at index 0 and
    /// the value at index 1, in phase 2 it is a byte array, and in the other phases it is not read.
    /// </summary>
    public async global::System.Threading.Tasks.Task ProcessResponseEvent(int Phase, object Input)
    {
      if (Phase == 0)
      {
        string HeaderName = (string)((ObjectList2)Input)[0];
        string HeaderValue = (string)((ObjectList2)Input)[1];
        byte[] HeaderBytes = StringUtil2.GetBytes(HeaderName + ":" + HeaderValue);
        // The header is kept in fqs as "name:value" bytes followed by CharsetHolder.awe, so fqs
        // gathers every header in the order received.
        fqs.PutAll(HeaderBytes).Put(CharsetHolder.awe);
        if (LogLevel >= 3) { WriteDebug(StringUtil2.RawString(HeaderBytes), "ResponseHeaders"); }
        K(HeaderName, HeaderValue);
        HeaderName = null;
        HeaderValue = null;
        HeaderBytes = null;
      }
      else if (Phase == 1)
      {
        WriteVerbose("Response: " + ResponseStatus, "Info");
        // int.Parse throws FormatException if the trimmed status text is not numeric, and nothing
        // in this method catches it.
        int StatusCode = int.Parse(LM(ResponseStatus).Trim());
        // fpr is set for 401 and 407 unless fov is set. While fpr is true, the body branches below
        // skip their calls to i.
        fpr = ((StatusCode == 401) || (StatusCode == 407)) && !fov;
        // With foj set to 3, no body read is expected for an empty length-limited body or for
        // status 204, 304 or 101.
        if ((BodyFraming == 1 && BodyBytesLeft == 0) || ((StatusCode == 204 || StatusCode == 304)) || StatusCode == 101)
        {
          if (BodyFraming == 1 && BodyBytesLeft == 0 && AlwaysFireTransferEvents) { FireStartTransfer(1); }
          foj = 3;
        }
        if (RedirectLocation.Length == 0)
        {
          bool HasBody = ((FormUploader)this).WritesResponseToTarget();
          // HasBody is cleared only when the status is neither 200 nor 206 and w is empty. For
          // example, 404 with an empty w gives fol 1, but 404 with a non-empty w keeps HasBody.
          if (StatusCode != 200 && (StatusCode != 206 && w.Length == 0))
          {
            HasBody = false;
          }
          if (HasBody)
          {
            fol = 2;
            if (this.j.Length != 0)
            {
              try
              {
                // A failure while setting the target is recorded with SetPendingError and passed
                // to N. fol stays 2.
                this.SetResponseTarget(eC());
              }
              catch (ApiException HeaderError)
              {
                SetPendingError(HeaderError);
                N(HeaderError);
              }
            }
          }
          else
          {
            fol = 1;
          }
          FireStartTransfer(1);
        }
      }
      else if (Phase == 2)
      {
        byte[] BodyBuffer = (byte[])Input;
        if (RedirectLocation.Length == 0)
        {
          // BodyLength keeps the raw size for fon, while BytesRead may change to the decoded count
          // below.
          int BodyLength = BodyBuffer.Length;
          int BytesRead = BodyBuffer.Length;
          if (ContentCodec.M() != null)
          {
            ContentCodec.g(BodyBuffer, 0, BodyBuffer.Length);
            BodyBuffer = ContentCodec.a();
            BytesRead = ContentCodec.l();
            // When dataInBuffer is off and the decoded count differs from the buffer length, ContentCodec.I() is used
            // instead of ContentCodec.a().
            if (!dataInBuffer && BodyBuffer.Length != BytesRead)
            {
              BodyBuffer = ContentCodec.I();
            }
          }
          if (LogLevel >= 3)
          {
            WriteDebug(StringUtil2.RawPrefix(BodyBuffer, BytesRead), "ResponseBody");
          }
          fon = fon + BodyLength;
          // Q adds the decoded count when ContentCodec.M() is set and produced bytes. Otherwise it adds the
          // raw length. fon always adds the raw length.
          Q = Q + (!(ContentCodec.M() == null || BytesRead <= 0) ? BytesRead : BodyLength);
          if (fol == 1)
          {
            int WriteLength = BytesRead;
            if (MaxResponseSize > 0)
            {
              // The output is capped at MaxResponseSize bytes in total. For example, with MaxResponseSize 1000, 900
              // already written and 300 read, only 100 are written. Once the cap is reached, the
              // result is zero or negative and nothing is written.
              WriteLength = Math.Min(WriteLength, (int)(MaxResponseSize - fqt.GetCount()));
            }
            if (WriteLength > 0)
            {
              fqt.Put(BodyBuffer, 0, WriteLength);
            }
            // With dataInBuffer set, fro records how many bytes of BodyBuffer are valid after
            // decoding.
            if (dataInBuffer) { fro = BytesRead; }
            if (!fpr && BytesRead > 0)
            {
              await i(1, fon, BodyBuffer);
            }
          }
          else if (fol == 2)
          {
            try
            {
              // Only the first BytesRead bytes are passed on. After a successful write, i is given
              // CharsetHolder.awa rather than the data itself.
              await J(BodyBuffer, 0, BytesRead, CharsetHolder.awa);
              if (!fpr && BytesRead > 0)
              {
                await i(1, fon, CharsetHolder.awa);
              }
            }
            catch (ApiException ReadError)
            {
              // With fol at 0, neither the fol 1 nor the fol 2 branch runs, so later body bytes
              // are only counted.
              fol = 0;
              SetPendingError(ReadError);
              N(ReadError);
            }
          }
        }
        else
        {
          // When RedirectLocation is non-empty, body bytes are only counted, not stored.
          fon = fon + BodyBuffer.Length;
          Q = Q + BodyBuffer.Length;
        }
        BodyBuffer = null;
      }
      else if (Phase == 3)
      {
        // foj 4 marks the end. The logged byte count comes from GetResponseBytes() at that moment.
        foj = 4;
        WriteVerbose("Response Received", "Info");
        WriteInfo("Response:" + ResponseStatus + ", " + GetResponseBytes().Length + " Bytes Transferred");
        FireEndTransfer(1);
      }
    }

    /// <summary>
    /// Each call carries either one header line or one piece of body, depending on foj. An empty
    /// buffer while foj is 1 marks the end of the headers.
    /// </summary>
    public async global::System.Threading.Tasks.Task ProcessReceivedData(byte[] Buffer, bool DisposeStream)
    {
      // With dataInBuffer set, validByteCount gives the valid byte count and the buffer may be longer than that.
      int BytesRead = dataInBuffer ? validByteCount : Buffer.Length;

      // When both HttpVersion and X are "2.0", Http2Session handles the data entirely and none of the states below
      // are used.
      if (HttpVersion.Equals("2.0") && X.Equals("2.0"))
      {
        await Http2Session.H(Buffer, BytesRead, DisposeStream);
        return;
      }

      // Only foj values 1 and 2 are handled. In any other state the data is ignored.
      switch (foj)
      {
        case 1:
          {
            if (BytesRead > 0)
            {
              // A non-empty line is a header. It is appended to fqs and passed to K, and the
              // method then returns without touching the status.
              fqs.Put(Buffer, 0, BytesRead).Put(CharsetHolder.awe);
              string Line = StringUtil2.RawText(Buffer, 0, BytesRead);
              string HeaderName = HeaderParser.q(Line);
              string HeaderValue = HeaderParser.I(Line);

              WriteDebug(Line, "ResponseHeaders");
              K(HeaderName, HeaderValue);
              Line = null;
              HeaderName = null;
              HeaderValue = null;
              break;
            }
            try
            {
              // An empty status, or an interim 1xx status other than 101, resets BodyFraming and
              // foj to 0 and waits for the next status through AcceptDataAsync(false). If the
              // check throws ApiException, the error goes to N and handling goes on to parse the
              // status.
              if (ResponseStatus.Length == 0 || (LM(ResponseStatus).StartsWith("1", StringComparison.Ordinal) && !LM(ResponseStatus).StartsWith("101", StringComparison.Ordinal)))
              {
                BodyFraming = 0;
                foj = 0;
                await AcceptDataAsync(false);
                return;
              }
            }
            catch (ApiException FirstError)
            {
              N(FirstError);
            }
            // Index holds the numeric status code and is used just like StatusCode in phase 1 of
            // ProcessResponseEvent.
            int Index = int.Parse(LM(ResponseStatus).Trim());
            fpr = ((Index == 401) || (Index == 407)) && !fov;
            // No body is read for 204, 304 or 101, or when BodyFraming is 1 and BodyBytesLeft is 0. foj 3 skips the
            // body phase.
            if ((BodyFraming == 1 && BodyBytesLeft == 0) || ((Index == 204 || Index == 304)) || Index == 101)
            {
              if (BodyFraming == 1 && BodyBytesLeft == 0 && AlwaysFireTransferEvents) { FireStartTransfer(1); }
              foj = 3;
              await v(true, 0);
            }
            else
            {
              foj = 2;
              if (RedirectLocation.Length == 0)
              {
                bool Flag = ((FormUploader)this).WritesResponseToTarget();
                // Flag is cleared when the status is not 200, 201 or 206 and w is empty. Unlike
                // phase 1 of ProcessResponseEvent, 201 also keeps Flag here.
                if (Index != 200 && Index != 201 && (Index != 206 && w.Length == 0))
                {
                  Flag = false;
                }
                if (Flag)
                {
                  fol = 2;
                  if (this.j.Length != 0)
                  {
                    try
                    {
                      this.SetResponseTarget(eC());
                    }
                    catch (ApiException HeaderError)
                    {
                      SetPendingError(HeaderError);
                      N(HeaderError);
                    }
                  }
                }
                else
                {
                  fol = 1;
                }
                FireStartTransfer(1);
              }
              // For BodyFraming 2, no read size is requested here, so the next data handled is a
              // chunk-size line.
              if (BodyFraming != 2)
              {
                // A read never asks for more than GetMaxDeliverySize() bytes. When BodyFraming is 1 and BodyBytesLeft is below GetMaxDeliverySize(),
                // exactly BodyBytesLeft bytes are requested so the read stops at the end of the body.
                if ((BodyFraming == 1) && (BodyBytesLeft < GetMaxDeliverySize()))
                {
                  await v(false, BodyBytesLeft);
                }
                else
                {
                  await v(false, GetMaxDeliverySize());
                }
              }
            }
            break;
          }
        case 2:
          {
            // In BodyFraming 2, the buffer holds a chunk-size line only when DisposeStream is
            // true. Otherwise it falls through to the generic body branch.
            if (BodyFraming == 2 && DisposeStream)
            {
              if (BytesRead > 0)
              {
                try
                {
                  string ChunkLine = StringUtil2.RawText(Buffer, 0, BytesRead).Trim();
                  if (LogLevel >= 3)
                  {
                    WriteDebug(ChunkLine, "ResponseBody");
                  }
                  // Removed chunk-extension for RFC 7230
                  int Retries = ChunkLine.IndexOf(";", StringComparison.Ordinal);
                  // Only a ';' after position 0 is cut. For example, "1a;x=y" becomes "1a".
                  if (Retries > 0)
                  {
                    ChunkLine = StringUtil2.Substring(ChunkLine, 0, Retries);
                  }
                  // A zero size moves to trailer state 4. Any other value moves to state 3 and
                  // requests exactly that many data bytes.
                  BodyBytesLeft = S(ChunkLine, 16);
                  if (BodyBytesLeft == 0)
                  {
                    BodyFraming = 4;
                  }
                  else
                  {
                    BodyFraming = 3;
                    await v(false, BodyBytesLeft);
                  }
                  ChunkLine = null;
                }
                catch (ApiException ChunkError)
                {
                  try
                  {
                    // Errors from closing the session are ignored, so the size-line error is the
                    // one left pending.
                    await CloseSessionAsync(false, false);
                  }
                  catch (ApiException)
                  {
                  }
                  SetPendingError(ChunkError);
                }
              }
              else
              {
                // An empty line where a chunk size is due raises error 164, which is both fired
                // and left pending.
                ApiException ChunkSizeError = new ApiException(164, "Illegal or missing hexadecimal sequence in chunked-encoding.");
                FireError(ChunkSizeError.GetCode(), ChunkSizeError.GetMessage());
                SetPendingError(ChunkSizeError);
                ChunkSizeError = null;
              }
            }
            else if (BodyFraming == 4)
            {
              if (BytesRead > 0)
              {
                fqs.Put(Buffer, 0, BytesRead).Put(CharsetHolder.awe);
                string HeaderLine = StringUtil2.RawText(Buffer, 0, BytesRead);
                string HeaderKey = HeaderParser.q(HeaderLine);
                string HeaderText = HeaderParser.I(HeaderLine);
                WriteDebug("Header: " + HeaderLine, "ResponseHeaders");
                if (RedirectLocation.Length == 0)
                {
                  // Trailer headers are always kept in fqs, but they are passed to pC only when no
                  // redirect is pending.
                  pC(HeaderKey, HeaderText);
                }

                HeaderLine = null;
                HeaderKey = null;
                HeaderText = null;
              }
              else
              {
                // The empty line after the trailers ends the body, so foj becomes 3.
                foj = 3;
              }
            }
            else if (BodyFraming == 5)
            {
              // BodyBytesLeft counts how many of the two bytes after a chunk's data are still due. After the
              // subtraction, a single byte goes to index 1 - BodyBytesLeft: with 2 due it lands at 0 (BodyBytesLeft is
              // now 1), and the next single byte lands at 1 (BodyBytesLeft is now 0).
              BodyBytesLeft = BodyBytesLeft - (int)Math.Min(BytesRead, BodyBytesLeft);
              if (BytesRead == 1)
              {
                fqu[(1 - ((int)BodyBytesLeft))] = Buffer[0];
              }
              // When two or more bytes arrive at once, both expected bytes are taken from the
              // front of the buffer.
              if (BytesRead > 1)
              {
                fqu[0] = Buffer[0];
                fqu[1] = Buffer[1];
              }
              await r();
            }
            else
            {
              // Reached for BodyFraming 0, 1 and 3, and for 2 when DisposeStream is false.
              if (RedirectLocation.Length == 0)
              {
                int ChunkBytes = BytesRead;
                if (BodyFraming == 3 || BodyFraming == 1)
                {
                  // In states 1 and 3, the byte count is clamped to the remaining BodyBytesLeft so BodyBytesLeft never
                  // goes below zero.
                  ChunkBytes = (int)Math.Min(ChunkBytes, BodyBytesLeft);
                  BodyBytesLeft = BodyBytesLeft - ChunkBytes;
                }
                // FinalSize keeps the clamped raw count for fon, while Q below adds the length of
                // Buffer after any decoding.
                int FinalSize = ChunkBytes;
                if (ContentCodec.M() != null)
                {
                  // The codec is given all BytesRead raw bytes, not the clamped ChunkBytes.
                  if (ContentCodec.g(Buffer, 0, BytesRead))
                  {
                    Buffer = ContentCodec.a();
                    BytesRead = ContentCodec.l();
                    if (!dataInBuffer && Buffer.Length != BytesRead)
                    {
                      Buffer = ContentCodec.I();
                    }
                  }
                  else
                  {
                    // When ContentCodec.g returns false, nothing is counted or written. r() is still called
                    // so reading continues.
                    await r();
                    return;
                  }
                }
                fon = fon + FinalSize;
                Q = Q + Buffer.Length;
                if (LogLevel >= 3)
                {
                  WriteDebug(StringUtil2.RawPrefix(Buffer, BytesRead), "ResponseBody");
                }
                if (fol == 1)
                {
                  // Once decoding has run, BytesRead is the decoded count. That count, not the raw
                  // ChunkBytes, limits what is stored.
                  ChunkBytes = BytesRead;
                  if (MaxResponseSize > 0)
                  {
                    // Same cap as in phase 2: with MaxResponseSize set, the total in fqt never exceeds MaxResponseSize.
                    ChunkBytes = Math.Min(ChunkBytes, (int)(MaxResponseSize - fqt.GetCount()));
                  }
                  if (ChunkBytes > 0)
                  {
                    fqt.Put(Buffer, 0, ChunkBytes);
                  }
                  // With dataInBuffer set, fro records how many bytes of Buffer are valid after
                  // decoding.
                  if (dataInBuffer) { fro = BytesRead; }
                  if (!fpr && BytesRead > 0)
                  {
                    await i(1, fon, Buffer);
                  }
                }
                else if (fol == 2)
                {
                  try
                  {
                    await J(Buffer, 0, BytesRead, CharsetHolder.awa);
                    if (!fpr && BytesRead > 0)
                    {
                      await i(1, fon, CharsetHolder.awa);
                    }
                  }
                  catch (ApiException CopyError)
                  {
                    // After a write failure fol is 0, so later pieces skip both the fol 1 and fol
                    // 2 branches.
                    fol = 0;
                    SetPendingError(CopyError);
                    N(CopyError);
                  }
                }
              }
              else
              {
                // When RedirectLocation is non-empty, BodyBytesLeft still has to shrink in states 1 and 3 so the chunk
                // and body boundaries stay correct.
                if (BodyFraming == 3 || BodyFraming == 1)
                {
                  BodyBytesLeft = BodyBytesLeft - (int)(Math.Min(BytesRead, BodyBytesLeft));
                }
                fon = fon + BytesRead;
                Q = Q + BytesRead;
                if (LogLevel >= 3)
                {
                  WriteDebug(StringUtil2.RawPrefix(Buffer, BytesRead), "ResponseBody");
                }
              }
              // Every body piece, whether stored or only counted, ends by calling r().
              await r();
            }
            break;
          }
      }
    }

    /// <summary>
    /// Chooses the next step from BodyFraming and BodyBytesLeft. For BodyFraming 1, 3 or 5, when
    /// BodyBytesLeft is at least GetMaxDeliverySize() and not zero, no call is made here. Other
    /// BodyFraming values do nothing.
    /// </summary>
    public async global::System.Threading.Tasks.Task RequestNextChunk()
    {
      switch (BodyFraming)
      {
        case 1:
          {
            // In state 1 a BodyBytesLeft of zero means the whole body has been read, so the end is signalled
            // with v(true, 0).
            if (BodyBytesLeft == 0)
            {
              foj = 3;
              await v(true, 0);
            }
            else if (BodyBytesLeft < GetMaxDeliverySize())
            {
              await v(false, BodyBytesLeft);
            }
            break;
          }
        case 3:
          {
            if (BodyBytesLeft == 0)
            {
              // At the end of a chunk's data, state 5 expects exactly two more bytes, and fqu is
              // replaced so that bytes from the last chunk cannot stay in it.
              BodyFraming = 5;
              BodyBytesLeft = 2;
              fqu = new byte[2];
              await v(false, 2);
            }
            else if (BodyBytesLeft < GetMaxDeliverySize())
            {
              // Asking for exactly BodyBytesLeft keeps the read from running past the chunk's data
              // into the bytes after it.
              await v(false, BodyBytesLeft);
            }
            break;
          }
        case 5:
          {
            if (BodyBytesLeft == 0)
            {
              // If the two bytes after the chunk differ from CharsetHolder.awe, error 164 is
              // raised. Even so, BodyFraming goes back to 2 and v(true, 0) is still called.
              if (!ByteBuffer3.BytesEqual(fqu, CharsetHolder.awe))
              {
                ApiException ChunkError = new ApiException(164, "Malformed encoding found in chunked-encoding.");
                FireError(ChunkError.GetCode(), ChunkError.GetMessage());
                SetPendingError(ChunkError);
                ChunkError = null;
              }
              BodyFraming = 2;
              await v(true, 0);
            }
            else if (BodyBytesLeft < GetMaxDeliverySize())
            {
              // Reached only while some of the two bytes after a chunk are still due, so this
              // requests the one or two bytes left.
              await v(false, BodyBytesLeft);
            }
            break;
          }
      }
    }
  }
}
