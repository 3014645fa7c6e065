/*
 * Carries read-only transfer progress to event handlers: direction, bytes moved, percent done and
 * raw text bytes, with all values set from inside the assembly.
 */
using System;

namespace nsoftware.async.CloudStorage {
  public class DropboxTransferEventArgs : EventArgs
  {
    public int Direction
    {
      get {
        return _Direction;
      }
    }

    public long BytesTransferred
    {
      get {
        return _BytesTransferred;
      }
    }

    public int PercentDone
    {
      get {
        return _PercentDone;
      }
    }

    public byte[] TextB
    {
      get {
        return _TextB;
      }
    }

    /// <summary>
    /// Decodes TextB with Charset again on every read rather than caching the string.
    /// </summary>
    public string Text
    {
      get {
        return global::CloudStorage.ByteEncoder.GetString(TextB, Charset);
      }
    }

    /// <summary>
    /// Names the encoding that Text hands to the decoder.
    /// </summary>
    internal string Charset;
    internal int _Direction;
    internal long _BytesTransferred;
    internal int _PercentDone;
    internal byte[] _TextB;
  }
}
