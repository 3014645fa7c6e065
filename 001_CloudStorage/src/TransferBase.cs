/*
 * Provides shared machinery for cloud-storage transfers that run through HttpRequestSender: it
 * keeps transfer settings, chooses where request bodies come from and where responses go, and
 * tracks progress. Uploads run through TransferFileAsync, which cuts the source into
 * FragmentBufferSize pieces and hands each one to the SendFragmentAsync override. Downloads start
 * in BeginTransferCore, which sends the response to DownloadStream or the local file. When
 * encryption is configured it goes to a temp file instead, and StartUploadAsync later decrypts
 * that file through ProcessFileAsync. Both ProcessFileAsync and CreateDecryptor get their key
 * material from DeriveKeyAndIv. Transfer events from the base class reach UpdateProgress, a small
 * state machine that BeginProgress or BeginNestedProgress must start and that EndProgress or
 * reaching the total ends.
 */
using System;
using System.Security.Cryptography;
using System.IO;

namespace CloudStorage {
  internal abstract partial class TransferBase : HttpRequestSender {
    protected internal bool AccumulatePages;
    /// <summary>
    /// When set, FireTransfer calls to() before forwarding the event; it starts false and only
    /// changes through the AllowTransferEventOnly command.
    /// </summary>
    private bool AllowTransferEventOnly;
    /// <summary>
    /// Takes effect only through ApplyDataLimit: BeginTransferCore passes this value to ij, and
    /// FinishTransfer replaces it with 0 again.
    /// </summary>
    protected internal long TransferredDataLimit;
    /// <summary>
    /// Code looked up in CreateSymmetricAlgorithm, 0 to 12; ProcessFileAsync treats codes 6, 11 and
    /// 12 as stream ciphers that need no block holdback.
    /// </summary>
    protected internal int EncryptionAlgorithm;
    /// <summary>
    /// Chooses how a password becomes key and IV in DeriveKeyAndIv: 0 uses KeyDerivation, 1 uses a
    /// SHA-256 salt with HMACSHA256 rounds.
    /// </summary>
    protected internal int EncryptionKdf;
    /// <summary>
    /// Bytes per upload fragment in TransferFileAsync and ReadChunkAsync; the default is 10485760,
    /// that is 10 MiB.
    /// </summary>
    protected internal int FragmentBufferSize;
    protected internal bool Overwrite;
    /// <summary>
    /// When true, progress counts include StartByte, so a resumed transfer reports its place in the
    /// whole file rather than counting from the resume point.
    /// </summary>
    protected internal bool ProgressAbsolute;
    /// <summary>
    /// Smallest growth in percent that lets ReportProgress fire another event; 0 fires on every
    /// update, because any difference is at least 0.
    /// </summary>
    protected internal int ProgressStepValue;
    /// <summary>
    /// Offset a transfer begins at. BuildRangeHeader adds it to the Range start, and
    /// TransferFileAsync resets it to 0 once its loop completes.
    /// </summary>
    protected internal long StartByte;
    /// <summary>
    /// Selects which provider code ComputeFileHash passes to TransferCrypto.CreateHash; changing it
    /// through SetUsePlatformHash drops the cached hash.
    /// </summary>
    protected internal bool UsePlatformHash;
    protected internal bool AutoCloseFlag;
    protected internal bool LogRequestResponse;
    /// <summary>
    /// FragmentCount and FragmentIndex only mean something inside TransferFileAsync, which passes
    /// them to FireFragmentComplete and zeroes them afterwards.
    /// </summary>
    private int FragmentCount;
    private int FragmentIndex;
    /// <summary>
    /// Set by d() and consumed once by ThrowIfInterrupted.
    /// </summary>
    private bool Interrupted;
    protected internal bool DisableResume;
    /// <summary>
    /// 0 means no tracking; 1 and 2 are the start and running states of nested fragment progress,
    /// and 3 and 4 those of a single transfer. UpdateProgress moves 1 to 2 and 3 to 4 on the first
    /// event it handles.
    /// </summary>
    private int ProgressState;
    /// <summary>
    /// Bytes already counted before the current request; the reported position is ProgressBase +
    /// ProgressCurrent. All four progress numbers hold -1 while tracking is off.
    /// </summary>
    private long ProgressBase;
    /// <summary>
    /// Percent of the last fired event; it is -1 after a reset, so the first report always passes
    /// the step check.
    /// </summary>
    private int LastPercent;
    private long ProgressCurrent;
    /// <summary>
    /// Depth of BeginNestedProgress calls. Only the outermost call resets the counters, and only
    /// its matching release clears them.
    /// </summary>
    private int ProgressNesting;
    /// <summary>
    /// -1 means the total is unknown, which makes GetPercentDone return -1.
    /// </summary>
    private long ProgressTotal;
    /// <summary>
    /// Algorithm name CachedHash was made for; asking ComputeFileHash for a different name creates
    /// a new hash object.
    /// </summary>
    private string CachedHashName;

    /// <summary>
    /// Sends one command with a body; SendRequestAsync2 passes the encoded text with -1 as the
    /// length.
    /// </summary>
    protected internal abstract System.Threading.Tasks.Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag);
    /// <summary>
    /// Called by SendWithRetryAsync when a request failed but still returned a non-empty body.
    /// </summary>
    protected internal abstract System.Threading.Tasks.Task ReportErrorAsync(TextBuffer2 body);
    /// <summary>
    /// Receives the decoded response body when SendWithRetryAsync is asked to read it.
    /// </summary>
    protected internal abstract System.Threading.Tasks.Task SendBodyAsync(TextBuffer2 body);

    /// <summary>
    /// Path of an encrypted download before it is decrypted. BeginTransferCore fills it through
    /// GenerateTempPath when it is empty, and StartUploadAsync deletes the file and clears the path
    /// after decrypting.
    /// </summary>
    protected internal TextBuffer2 DownloadTempFile = new TextBuffer2();
    protected internal TextBuffer2 EncryptionIvBuffer = new TextBuffer2();
    protected internal TextBuffer2 EncryptionKeyBuffer = new TextBuffer2();
    /// <summary>
    /// Used only while EncryptionKeyBuffer or EncryptionIvBuffer is empty; see DeriveKeyAndIv.
    /// </summary>
    protected internal TextBuffer2 EncryptionPasswordBuffer = new TextBuffer2();
    protected internal LocalFileHolder LocalFileStore = new LocalFileHolder();
    /// <summary>
    /// Range text such as "0-99" without the "bytes=" prefix, which BuildRangeHeader adds. The
    /// resume checks treat any value not starting with "0-" as a resumed transfer.
    /// </summary>
    protected internal TextBuffer2 RangeHeader = new TextBuffer2();
    /// <summary>
    /// Filled by LogTransfer and returned by the RawRequest and RawResponse commands; ClearLogs
    /// empties both buffers.
    /// </summary>
    protected internal TextBuffer2 RawRequestBuffer = new TextBuffer2();
    protected internal TextBuffer2 RawResponseBuffer = new TextBuffer2();
    protected internal TextBuffer2 TempPathBuffer = new TextBuffer2();
    /// <summary>
    /// Set only when the owner passed to the constructor implements ICertificateHolder; every Fire
    /// method checks it for null before forwarding.
    /// </summary>
    private ICertificateHolder EventOwner = null;
    /// <summary>
    /// When set, downloads are routed here instead of to a file; UploadStream likewise takes the
    /// local file's place as an upload source.
    /// </summary>
    protected internal IAuthMethod DownloadStream = null;
    protected internal IAuthMethod UploadStream = null;
    /// <summary>
    /// RequestHeaders keeps duplicate names, while AdditionalHeaders replaces the value of an
    /// existing name; ResetRequestState empties both lists.
    /// </summary>
    protected internal ObjectList2 RequestHeaders = new ObjectList2();
    protected internal ObjectList2 AdditionalHeaders = new ObjectList2();
    protected internal TextBuffer2 ExtraBuffer = new TextBuffer2();
    /// <summary>
    /// Reused across ComputeFileHash calls as long as the algorithm name and UsePlatformHash stay
    /// the same.
    /// </summary>
    private System.Security.Cryptography.HashAlgorithm CachedHash = null;

    /// <summary>
    /// InitAsync runs synchronously through AsyncHelper.RunSync, so every field holds its default
    /// before the constructor returns.
    /// </summary>
    public TransferBase(object owner, object ints) : base(owner, ints) {
      if (owner is ICertificateHolder) EventOwner = (ICertificateHolder)owner;
      AsyncHelper.RunSync(InitAsync());
    }

    /// <summary>
    /// Restores every setting to its default. ExecuteBaseAsync calls it again after the base reset,
    /// so it has to leave the object exactly as construction does.
    /// </summary>
    private async System.Threading.Tasks.Task InitAsync() {
      AccumulatePages = true;
      LogRequestResponse = false;
      DownloadStream = null;
      TransferredDataLimit = 0L;
      EncryptionAlgorithm = 0;
      EncryptionKdf = 0;
      FragmentCount = 0;
      FragmentIndex = 0;
      FragmentBufferSize = 10485760;
      Interrupted = false;
      Overwrite = false;
      ProgressAbsolute = true;
      ProgressNesting = 0;
      ProgressStepValue = 1;
      DisableResume = false;
      StartByte = 0L;
      UploadStream = null;
      // UsePlatformHash is false before the first call, so this call also clears CachedHash; on a
      // later reset, with the flag already true, the cache is kept.
      SetUsePlatformHash(true);
      AutoCloseFlag = false;
      // With nesting at 0, ReleaseProgress drops it to -1 and then resets every progress field to
      // its idle value.
      EndProgress();
      ClearLogs();
      mB(1048576);
      CachedHashName = "";
      DownloadTempFile.Clear();
      EncryptionIvBuffer.Clear();
      EncryptionKeyBuffer.Clear();
      EncryptionPasswordBuffer.Clear();
      LocalFileStore.Vk();
      RequestHeaders.Clear();
      AdditionalHeaders.Clear();
      RangeHeader.Clear();
      ExtraBuffer.Clear();
      TempPathBuffer.Clear();
      await this.J("AlwaysFireStartTransfer=True");
      AllowTransferEventOnly = false;
      awn.SetCharset("utf-8");
      awn.SetName("utf-8");
    }

    // ——— get methods ————————————————————————————

    public int GetEncryptionAlgorithm() {
      return EncryptionAlgorithm;
    }

    public void SetEncryptionAlgorithm(int value) {
      // The accepted range matches the cases of CreateSymmetricAlgorithm, 0 to 12.
      if (value < 0 || value > 12) throw new ApiException(202, "Invalid encryption algorithm.");
      EncryptionAlgorithm = value;
    }

    public string GetEncryptionIv() {
      return EncryptionIvBuffer.GetText();
    }

    public void SetEncryptionIv(string value) {
      EncryptionIvBuffer.Set(value);
    }

    public string GetEncryptionKey() {
      return EncryptionKeyBuffer.GetText();
    }

    public void SetEncryptionKey(string value) {
      EncryptionKeyBuffer.Set(value);
    }

    public string GetEncryptionPassword() {
      return EncryptionPasswordBuffer.GetText();
    }

    public void SetEncryptionPassword(string value) {
      EncryptionPasswordBuffer.Set(value);
    }

    public int GetEncryptionKdf() {
      return EncryptionKdf;
    }

    public void SetEncryptionKdf(int value) {
      // Only 0 and 1 have branches in DeriveKeyAndIv.
      if (value < 0 || value > 1) throw new ApiException(202, "Invalid KDF algorithm.");
      EncryptionKdf = value;
    }

    public virtual int GetFragmentSize() {
      return FragmentBufferSize;
    }

    public virtual void SetFragmentSize(int value) {
      // Zero and negative sizes are refused because TransferFileAsync divides by this value to
      // count fragments.
      if (value < 1 || value > Int32.MaxValue) throw new ApiException(202, "Valid values for FragmentSize are 1 to 2147483647, inclusive.");
      FragmentBufferSize = value;
    }

    public string GetLocalFile() {
      return this.GetLocalFilePath();
    }

    /// <summary>
    /// After LocalFileStore.J takes the value, a nonzero uz() clears both DownloadStream and
    /// UploadStream by running the async setters synchronously.
    /// </summary>
    public void SetLocalFile(string value) {
      LocalFileStore.J(value);
      if (LocalFileStore.uz() != 0) {
        AsyncHelper.RunSync(SetDownloadStreamAsync(null));
        AsyncHelper.RunSync(SetUploadStreamAsync(null));
      }
    }

    public string GetLocalFilePath() {
      return LocalFileStore.VA();
    }

    public LocalFileHolder GetLocalFileStore() {
      return LocalFileStore;
    }

    /// <summary>
    /// Does the same as SetLocalFile, but copies from another holder through C and awaits the
    /// stream setters.
    /// </summary>
    public async System.Threading.Tasks.Task ResetLocalFileAsync(LocalFileHolder value) {
      LocalFileStore.C(value);
      if (LocalFileStore.uz() != 0) {
        await SetDownloadStreamAsync(null);
        await SetUploadStreamAsync(null);
      }
    }

    protected internal virtual void OnLocalFileSet(LocalFileHolder value) {
    }

    public bool GetOverwrite() {
      return this.Overwrite;
    }

    public void SetOverwrite(bool value) {
      this.Overwrite = value;
    }

    public int GetProgressStep() {
      return ProgressStepValue;
    }

    public void SetProgressStep(int value) {
      if (value < 0 || value > 99) throw new ApiException(202, "Valid values for ProgressStep are 0 to 99, inclusive.");
      ProgressStepValue = value;
    }

    public long GetStartByte() {
      return StartByte;
    }

    public void SetStartByte(long value) {
      // Negative offsets are clamped to 0, so the checks elsewhere only need to test for greater
      // than 0 or equal to 0.
      StartByte = value < 0 ? 0 : value;
    }

    public bool GetAutoClose() {
      return AutoCloseFlag;
    }

    public void SetAutoClose(bool value) {
      AutoCloseFlag = value;
    }

    /// <summary>
    /// Any change drops CachedHash, so the next ComputeFileHash builds one from the other provider.
    /// </summary>
    public void SetUsePlatformHash(bool value) {
      if (value != this.UsePlatformHash) {
        CachedHash = null;
        this.UsePlatformHash = value;
      }
    }

    // ——— public methods ————————————————————————————

    public override async System.Threading.Tasks.Task ExecuteBaseAsync() {
      // Resets the base first, then calls ij(0L), and then lets InitAsync restore this class's
      // defaults.
      await base.ExecuteBaseAsync();
      ij(0L);
      await InitAsync();
    }

    /// <summary>
    /// Handles text configuration commands. A query returns the current value as text; any other
    /// form stores the parsed value and returns an empty string. Unknown names fall through to the
    /// base class.
    /// </summary>
    protected internal override async System.Threading.Tasks.Task<string> ExecuteBaseRequestAsync(CommandRequest args) {
      if (args.Matches("AccumulatePages")) {
        if (args.IsQuery()) return AccumulatePages ? "True" : "False";
        AccumulatePages = args.GetBool();
      }
      else if (args.Matches("AllowTransferEventOnly")) {
        if (args.IsQuery()) return AllowTransferEventOnly ? "True" : "False";
        AllowTransferEventOnly = args.GetBool();
      }
      else if (args.Matches("DownloadTempFile")) {
        if (args.IsQuery()) return DownloadTempFile.GetText();
        DownloadTempFile.Set(args.GetValue());
      }
      else if (args.Matches("EncryptionIV")) {
        if (args.IsQuery()) return GetEncryptionIv();
        SetEncryptionIv(args.GetValue());
      }
      else if (args.Matches("EncryptionKey")) {
        if (args.IsQuery()) return GetEncryptionKey();
        SetEncryptionKey(args.GetValue());
      }
      else if (args.Matches("EncryptionPasswordKDF")) {
        if (args.IsQuery()) return GetEncryptionKdf().ToString() ?? "";
        SetEncryptionKdf(args.GetInt());
      }
      else if (args.Matches("FragmentSize")) {
        if (args.IsQuery()) return GetFragmentSize().ToString() ?? "";
        SetFragmentSize(args.GetInt());
      }
      else if (args.Matches("Interrupt")) {
        // Interrupt acts only when sent as a query; a plain set does nothing.
        if (args.IsQuery())
          await base.d();
      }
      else if (args.Matches("ProgressAbsolute")) {
        if (args.IsQuery()) return ProgressAbsolute ? "True" : "False";
        ProgressAbsolute = args.GetBool();
      }
      else if (args.Matches("ProgressStep")) {
        if (args.IsQuery()) return GetProgressStep().ToString() ?? "";
        SetProgressStep(args.GetInt());
      }
      else if (args.Matches("RawRequest") || args.Matches("FullRequest")) {
        // RawRequest and RawResponse are read-only. Assigning them is accepted but stores nothing,
        // and both require base.eG() to be true.
        if (!base.eG()) throw new ApiException(602, "You must set TransferredRequest to On first.");
        if (args.IsQuery()) return RawRequestBuffer.GetText();
      }
      else if (args.Matches("RawResponse") || args.Matches("FullResponse")) {
        if (!base.eG()) throw new ApiException(602, "You must set TransferredRequest to On first.");
        if (args.IsQuery()) return RawResponseBuffer.GetText();
      }
      else if (args.Matches("TempPath")) {
        if (args.IsQuery()) return TempPathBuffer.GetText();
        TempPathBuffer.Set(args.GetValue());
      }
      else if (args.Matches("TransferredDataLimit")) {
        if (args.IsQuery()) return TransferredDataLimit.ToString() ?? "";
        // Stored as given; it takes effect when ApplyDataLimit(true) runs at the start of a
        // transfer.
        TransferredDataLimit = args.GetLong();
      }
      else if (args.Matches("UsePlatformHash")) {
        if (args.IsQuery()) return UsePlatformHash ? "True" : "False";
        // Goes through the setter, so a change also drops the cached hash.
        SetUsePlatformHash(args.GetBool());
      }
      else {
        return await base.ExecuteBaseRequestAsync(args);
      }

      return "";
    }

    /// <summary>
    /// Marks the object as interrupted before the base call, so the next ThrowIfInterrupted throws
    /// 301.
    /// </summary>
    public override async System.Threading.Tasks.Task d() {
      Interrupted = true;
      await base.d();
    }

    /// <summary>
    /// A non-null stream makes LocalFileStore.Vk() run; null leaves the local file setting as it
    /// was.
    /// </summary>
    public async System.Threading.Tasks.Task SetDownloadStreamAsync(IAuthMethod value) {
      DownloadStream = value;
      if (DownloadStream != null) LocalFileStore.Vk();
    }

    public async System.Threading.Tasks.Task SetUploadStreamAsync(IAuthMethod value) {
      UploadStream = value;
      if (UploadStream != null) LocalFileStore.Vk();
    }

    // ——— protected methods ————————————————————————————

    protected internal void ThrowIfInterrupted() {
      if (Interrupted) {
        Interrupted = false;
        throw new ApiException(301, "Interrupted.");
      }
    }

    /// <summary>
    /// Maps a verb name to the action codes used by WriteHttpMethod and SendWithRetryAsync; a name
    /// that matches none returns defaultAction unchanged.
    /// </summary>
    protected internal int ParseHttpMethod(string method, int defaultAction) {
      if (CompareNames("GET", method) == 0) return 1;
      else if (CompareNames("POST", method) == 0) return 2;
      else if (CompareNames("HEAD", method) == 0) return 3;
      else if (CompareNames("PUT", method) == 0) return 5;
      else if (CompareNames("DELETE", method) == 0) return 6;
      else if (CompareNames("PATCH", method) == 0) return 7;
      else if (CompareNames("MOVE", method) == 0) return 8;
      else return defaultAction;
    }

    /// <summary>
    /// Inverse of ParseHttpMethod; any code without a case, 4 included, throws 202.
    /// </summary>
    protected internal void WriteHttpMethod(int action, TextBuffer2 output) {
      switch (action) {
        case 1:
          output.Set("GET");
          break;
        case 2:
          output.Set("POST");
          break;
        case 3:
          output.Set("HEAD");
          break;
        case 5:
          output.Set("PUT");
          break;
        case 6:
          output.Set("DELETE");
          break;
        case 7:
          output.Set("PATCH");
          break;
        case 8:
          output.Set("MOVE");
          break;
        default:
          throw new ApiException(202, "Invalid HTTP action.");
      }
    }

    /// <summary>
    /// True from BeginProgress or BeginNestedProgress until ReleaseProgress clears the state.
    /// </summary>
    protected internal bool IsTransferring() {
      return ProgressState != 0;
    }

    /// <summary>
    /// Ignores a missing stream and negative positions, so it can take GetUploadPosition's -1
    /// result unchanged.
    /// </summary>
    protected internal void SeekUploadStream(long position) {
      if (UploadStream == null || position < 0L) return;
      try {
        UploadStream.g.Seek(position, System.IO.SeekOrigin.Begin);
      }
      catch (System.IO.IOException ex) {
        throw new ApiException(612, ApiException.ErrorMessage(ex));
      }
    }

    /// <summary>
    /// Returns -1 when there is no upload stream; otherwise it requires uL() to be true and throws
    /// 612 when it is not.
    /// </summary>
    protected internal long GetUploadPosition() {
      if (UploadStream == null) {
        return -1L;
      }
      else {
        if (!UploadStream.uL()) throw new ApiException(612, "Upload stream must support seeking.");
        return UploadStream.g.Position;
      }
    }

    /// <summary>
    /// Passes the configured limit to ij when enabled and 0 when disabled; BeginTransferCore
    /// enables it and FinishTransfer disables it.
    /// </summary>
    protected internal void ApplyDataLimit(bool enable) {
      ij(enable ? TransferredDataLimit : 0L);
    }

    /// <summary>
    /// Hashes the first available source, in this order: data, fileName, UploadStream, the local
    /// file, then fallback. It writes the text form into output. The hash object is created once
    /// per algorithm name and reset with Initialize when reused.
    /// </summary>
    protected internal void ComputeFileHash(string algorithm, string fileName, ByteBuffer2 data, ByteBuffer2 fallback, bool closeStream, bool hexOutput, TextBuffer2 output) {
      byte[] hash;
      IAuthMethod fileStream;
      try {
        if (CachedHash == null || !algorithm.Equals(CachedHashName)) {
          // The provider code passed to CreateHash is 2 when CharsetHolder.awi is set, 3 when
          // UsePlatformHash is true, and 1 otherwise.
          if (CharsetHolder.awi) {
            CachedHash = TransferCrypto.CreateHash(algorithm, 2);
          }
          else if (this.UsePlatformHash) {
            CachedHash = TransferCrypto.CreateHash(algorithm, 3);
          }
          else {
            CachedHash = TransferCrypto.CreateHash(algorithm, 1);
          }
          CachedHashName = algorithm;
        }
        else {
          // Same algorithm as last time, so the existing object is reset instead of replaced.
          CachedHash.Initialize();
        }
      }
      catch (CryptographicException ex) {
        throw new ApiException(2801, ex.Message);
      }
      hash = null;
      fileStream = null;
      try {
        try {
          if (data != null) {
            hash = CachedHash.ComputeHash(data.GetBuffer(), 0, data.GetLength());
          }
          else if (fileName.Length > 0) {
            fileStream = new FileUploadStream(fileName);
            hash = CachedHash.ComputeHash(fileStream);
          }
          else if (UploadStream != null) {
            // The position is saved before hashing and restored after, so the stream can still be
            // uploaded from where it was.
            long position = GetUploadPosition();
            hash = CachedHash.ComputeHash(UploadStream);
            SeekUploadStream(position);
            // With closeStream set, the stream is closed and dropped after hashing, so later
            // uploads no longer see it.
            if (closeStream) {
              UploadStream.CloseStream();
              UploadStream = null;
            }
          }
          else if (LocalFileStore.uz() > 0) {
            fileStream = new FileUploadStream(this.GetLocalFilePath());
            hash = CachedHash.ComputeHash(fileStream);
          }
          else {
            hash = CachedHash.ComputeHash(fallback.GetBuffer(), 0, fallback.GetLength());
          }
        }
        catch (System.Exception ex) {
          // Any failure while reading or hashing, I/O errors included, becomes an ApiException;
          // the finally block still closes a file opened here.
          throw new ApiException(ex);
        }
      }
      finally {
        // Only streams opened by this method are closed here; a caller's UploadStream stays open
        // unless closeStream closed it above.
        if (fileStream != null) {
          try {
            fileStream.CloseStream();
          }
          catch (System.Exception) {
          }
        }
      }
      // With hexOutput set, the text comes from StringUtil2.Base64Lines; otherwise the hash is
      // appended as Base64 and trimmed.
      if (hexOutput) {
        output.Set(StringUtil2.GetString(StringUtil2.Base64Lines(hash, false)));
      }
      else {
        output.Clear();
        output.AppendBase64(hash);
        output.Trim();
      }
    }

    /// <summary>
    /// Any one non-empty value among password, IV and key counts as configured, although
    /// DeriveKeyAndIv needs both key and IV before it skips the password.
    /// </summary>
    protected internal bool IsEncryptionConfigured() {
      return EncryptionPasswordBuffer.Length() > 0 || EncryptionIvBuffer.Length() > 0 || EncryptionKeyBuffer.Length() > 0;
    }

    /// <summary>
    /// Maps EncryptionAlgorithm codes to cipher names. The codes do not follow name order: for
    /// example, 1 is blowfish and 8 is 3des. Provider errors become 601.
    /// </summary>
    protected internal System.Security.Cryptography.SymmetricAlgorithm CreateSymmetricAlgorithm(int algorithm) {
      try {
        switch (algorithm) {
          case 0:
            return TransferCrypto.CreateCipher("aes");
          case 3:
            return TransferCrypto.CreateCipher("des");
          case 4:
            return TransferCrypto.CreateCipher("idea");
          case 5:
            return TransferCrypto.CreateCipher("rc2");
          case 6:
            return TransferCrypto.CreateCipher("rc4");
          case 11:
            return TransferCrypto.CreateCipher("chacha20");
          case 8:
            return TransferCrypto.CreateCipher("3des");
          case 1:
            return TransferCrypto.CreateCipher("blowfish");
          case 9:
            return TransferCrypto.CreateCipher("twofish");
          case 2:
            return TransferCrypto.CreateCipher("cast5");
          case 7:
            return TransferCrypto.CreateCipher("xxtea");
          case 10:
            return TransferCrypto.CreateCipher("Rijndael");
          case 12:
            return TransferCrypto.CreateCipher("salsa20");
          default:
            throw new ApiException(601, "Unsupported algorithm");
        }
      }
      catch (CryptographicException ex) {
        throw new ApiException(601, ex.Message);
      }
    }

    /// <summary>
    /// Returns the IV length in bytes: 12 for chacha20 (code 11), 24 for salsa20 (code 12), and
    /// otherwise the block size in bytes, so 128 bits gives 16.
    /// </summary>
    internal int GetKeySizeBytes(int algorithm, int blockSizeBits) {
      if (algorithm == 11) {
        return 12;
      }
      else if (algorithm == 12) {
        return 24;
      }
      else return blockSizeBits / 8;
    }

    /// <summary>
    /// Encrypts or decrypts in CBC mode with PKCS7 padding, reading 262144 bytes at a time.
    /// Encryption writes to fileName and reads from inputStream, data or the local file. Decryption
    /// reads fileName and writes to the local file or, when no local path is set, back into data.
    /// </summary>
    protected internal async System.Threading.Tasks.Task ProcessFileAsync(string fileName, bool encrypt, ByteBuffer2 data, IAuthMethod inputStream) {
      IAuthMethod input = null;
      IAuthMethod output = null;
      bool closeInput;
      bool closeOutput;
      bool streamCipher;

      // Either data or a local file path must be present for both directions, even when
      // inputStream is given.
      if (data == null && GetLength(GetLocalFilePath()) == 0) throw new ApiException(508, "Must provide either a file or data to encrypt/decrypt.");

      // Initialize encryption mechanism.
      System.Security.Cryptography.SymmetricAlgorithm cryptor = CreateSymmetricAlgorithm(EncryptionAlgorithm);
      TransferCrypto.SetMode(cryptor, System.Security.Cryptography.CipherMode.CBC);
      TransferCrypto.SetPadding(cryptor, System.Security.Cryptography.PaddingMode.PKCS7);

      closeInput = true;
      closeOutput = true;
      // For rc4, chacha20 and salsa20, every buffered byte is transformed at once; block ciphers
      // hold data back, as shown in the loop below.
      streamCipher = EncryptionAlgorithm == 6 || EncryptionAlgorithm == 11 || EncryptionAlgorithm == 12;

      if (encrypt) {
        try {
          output = new CertFileStream(fileName);
        }
        catch (System.IO.FileNotFoundException ex) {
          throw new ApiException(306, "An I/O exception has occurred: " + ApiException.ErrorMessage(ex));
        }

        if (inputStream != null) {
          // A caller's stream is closed afterwards only when eo() allows it; streams opened in
          // this method are closed in the finally block.
          closeInput = this.eo();
          input = inputStream;
        }
        else if (data != null && data.GetLength() > 0) {
          input = new BufferInputStream(data.GetBytes());
        }
        else {
          try {
            input = new FileUploadStream(GetLocalFilePath());
          }
          catch (System.IO.FileNotFoundException ex) {
            throw new ApiException(305, "An I/O exception has occurred: " + ApiException.ErrorMessage(ex));
          }
        }
      }
      else {
        try {
          input = new FileUploadStream(fileName);
        }
        catch (System.IO.FileNotFoundException ex) {
          throw new ApiException(305, "An I/O exception has occurred: " + ApiException.ErrorMessage(ex));
        }

        // A local path means the plaintext goes to disk and the Overwrite rule applies; otherwise
        // it goes into an in-memory buffer that is copied into data at close.
        if (GetLength(GetLocalFilePath()) > 0) {
          bool fileExists = new FileInfo(GetLocalFilePath()).Y();
          if (fileExists && !GetOverwrite()) {
            throw new ApiException(608, "LocalFile exists and Overwrite is set to False.");
          }

          try {
            output = new CertFileStream(GetLocalFilePath());
          }
          catch (System.IO.FileNotFoundException ex) {
            throw new ApiException(306, "An I/O exception has occurred: " + ApiException.ErrorMessage(ex));
          }
        }
        else {
          output = new ByteBuffer3();
        }
      }

      TextBuffer2 key = new TextBuffer2();
      TextBuffer2 iv = new TextBuffer2();
      // Key and IV come from the explicit settings or from the password; see DeriveKeyAndIv.
      DeriveKeyAndIv(key, iv);
      try {
        TransferCrypto.SetIV(cryptor, iv.GetText());
        TransferCrypto.SetKey(cryptor, key.GetText());
      }
      catch (CryptographicException) {
        throw new ApiException(2801, "Error when generating Key and IV.");
      }

      byte[] fileBytes = new byte[262144];
      int bytesRead = 0;
      ByteBuffer2 transformedBuffer = new ByteBuffer2();
      ByteBuffer2 pendingBuffer = new ByteBuffer2();
      // Becomes 2 or 3 once any bytes have been read and stays 0 for empty input, which the
      // empty-input check after the loop relies on.
      int chunkMode = 0;

      // Get the transform.
      System.Security.Cryptography.ICryptoTransform transform;
      try {
        if (encrypt) transform = cryptor.CreateEncryptor(); else transform = cryptor.CreateDecryptor();
      }
      catch (CryptographicException ex) {
        throw new ApiException(ex);
      }

      try {
        try {
          do {
            bytesRead = await input.ReadAsync(fileBytes);
            if (bytesRead > 0) {
              int blockBytes = 0;
              int numOutBytes = 0;
              transformedBuffer.Reset();

              int blockSizeBytes = TransferCrypto.GetBlockSize(cryptor) / 8;
              chunkMode = encrypt ? 2 : 3;
              pendingBuffer.Append(fileBytes, bytesRead);
              if (streamCipher) {
                blockBytes = pendingBuffer.GetLength();
              }
              else {
                // Block ciphers keep at least one whole block, plus any partial block, pending, so
                // TransformFinalBlock always gets the padded last block. With 16-byte blocks, 40
                // pending bytes give (40 / 16 - 1) * 16 = 16 bytes transformed and 24 kept; 20
                // pending bytes give 0 and wait for more input.
                blockBytes = (pendingBuffer.GetLength() / blockSizeBytes - 1) * blockSizeBytes;
              }

              if (blockBytes > 0) {
                try {
                  byte[] outBytes = new byte[blockBytes];
                  numOutBytes = transform.TransformBlock(pendingBuffer.GetBytes(), 0, blockBytes, outBytes, 0);
                  transformedBuffer.Append(outBytes, numOutBytes);
                }
                catch (System.Exception ex) {
                  throw new ApiException(ApiException.ErrorMessage(ex));
                }
                pendingBuffer.RemoveStart(blockBytes);
              }
              // Written every round; it may be empty when nothing could be transformed yet.
              output.Write(transformedBuffer.GetBytes());
            }
          } while (bytesRead > 0);

          // Transform the final block.
          if (bytesRead <= 0 && !encrypt && chunkMode != 3 && EncryptionAlgorithm != 6) {
            throw new ApiException("Input cannot be empty.");
          }
          byte[] finalBytes;
          try {
            // Processes the pending tail. PKCS7 adds padding when encrypting and strips it when
            // decrypting, so bad padding or a wrong key fails at this step.
            finalBytes = transform.TransformFinalBlock(pendingBuffer.GetBytes(), 0, pendingBuffer.GetLength());
          }
          catch (System.Exception ex) {
            int code = ApiException.ErrorCode(ex);
            throw new ApiException(code, ApiException.ErrorMessage(ex));
          }
          output.Write(finalBytes);
        }
        catch (System.IO.IOException ex) {
          throw new ApiException(305, "An I/O exception has occurred: " + ApiException.ErrorMessage(ex));
        }
      }
      finally {
        try {
          // Close the streams.
          if (closeInput && input != null) {
            input.CloseStream();
            input = null;
          }
          if (closeOutput && output != null) {
            // An in-memory decryption result is copied into data just before its buffer is closed.
            if (output is ByteBuffer3 && !encrypt && GetLength(GetLocalFilePath()) == 0) {
              data.Load(((ByteBuffer3)(object)output).ToArray());
            }
            output.CloseStream();
            output = null;
          }
        }
        catch (System.IO.IOException) {
          throw new ApiException(304, "Error writing data.");
        }
      }
    }

    /// <summary>
    /// Flushes a CryptoWrapperStream left by a decrypting download when eo() is false, turning any
    /// error into 2801; other streams and null are ignored.
    /// </summary>
    private void FinishDecryption(IAuthMethod stream) {
      if (stream != null && stream is CryptoWrapperStream && !this.eo()) {
        try {
          stream.Flush();
        }
        catch (System.Exception ex) {
          throw new ApiException(ex, 2801, "Error during decryption.");
        }
      }
    }

    /// <summary>
    /// Builds a CBC/PKCS7 decryptor from the derived key and IV, which BeginTransferCore wraps
    /// around DownloadStream. When CharsetHolder.awi is set, only algorithms 0 (aes) and 8 (3des)
    /// are accepted.
    /// </summary>
    protected internal System.Security.Cryptography.ICryptoTransform CreateDecryptor() {
      TextBuffer2 key = new TextBuffer2();
      TextBuffer2 iv = new TextBuffer2();
      DeriveKeyAndIv(key, iv);
      if (CharsetHolder.awi && EncryptionAlgorithm != 0 && EncryptionAlgorithm != 8) {
        throw new ApiException("FIPS does not support this algorithm.");
      }
      try {
        System.Security.Cryptography.SymmetricAlgorithm cryptor = CreateSymmetricAlgorithm(EncryptionAlgorithm);
        TransferCrypto.SetMode(cryptor, System.Security.Cryptography.CipherMode.CBC);
        TransferCrypto.SetPadding(cryptor, System.Security.Cryptography.PaddingMode.PKCS7);
        return cryptor.CreateDecryptor(TextFormat.RawBytes(key.GetText()), TextFormat.RawBytes(iv.GetText()));
      }
      catch (System.Exception ex) {
        throw new ApiException(ex.Message);
      }
    }

    /// <summary>
    /// Uses the explicit key and IV only when both are set. If either is missing, the password goes
    /// through the KDF chosen by EncryptionKdf, sized to the cipher's key and IV lengths. Results
    /// are appended to key and iv, so callers pass fresh buffers.
    /// </summary>
    protected internal void DeriveKeyAndIv(TextBuffer2 key, TextBuffer2 iv) {
      if (EncryptionKeyBuffer.Length() > 0 && EncryptionIvBuffer.Length() > 0) {
        DeriveKeyFromBytes(TextFormat.RawBytes(EncryptionKeyBuffer.GetText()), key);
        DeriveKeyFromBytes(TextFormat.RawBytes(EncryptionIvBuffer.GetText()), iv);
      }
      else {
        // With CharsetHolder.awi set, KDF 0 is refused with 601.
        if (CharsetHolder.awi && EncryptionKdf == 0) {
          throw new ApiException(601, "The specified EncryptionPasswordKDF is not FIPS compliant.");
        }
        try {
          System.Security.Cryptography.SymmetricAlgorithm cryptor = CreateSymmetricAlgorithm(EncryptionAlgorithm);
          int keyLength = TransferCrypto.GetKeySize(cryptor) / 8;
          int ivLength = GetKeySizeBytes(EncryptionAlgorithm, TransferCrypto.GetBlockSize(cryptor));
          byte[] keyBytes = new byte[keyLength];
          byte[] ivBytes = new byte[ivLength];
          if (EncryptionKdf == 0) {
            KeyDerivation derivation = new KeyDerivation();
            derivation.SetPassword(EncryptionPasswordBuffer.GetText());
            derivation.Derive(10, keyBytes, ivBytes, false);
          }
          else if (EncryptionKdf == 1) {
            // The salt is the SHA-256 of the password itself. 1000 rounds of HMACSHA256 yield
            // keyLength + ivLength bytes; with 32 + 16 = 48, the first 32 become the key and the
            // next 16 the IV.
            byte[] salt = TransferCrypto.ComputeHash("sha256", EncryptionPasswordBuffer.GetText());
            byte[] derived = TransferCrypto.DeriveKey(1000, "HMACSHA256", EncryptionPasswordBuffer.GetText(), salt, keyLength + ivLength);
            Array.Copy(derived, 0, keyBytes, 0, keyBytes.Length);
            Array.Copy(derived, keyBytes.Length, ivBytes, 0, ivBytes.Length);
          }
          key.AppendBytes(keyBytes);
          iv.AppendBytes(ivBytes);
        }
        catch (System.Exception) {
          throw new ApiException(2801, "Error when generating Key and IV.");
        }
      }
    }

    /// <summary>
    /// Runs the raw setting bytes through CodecOptions and appends the codec's input bytes; if
    /// codec.e() throws ApiException, CharsetHolder.awa is appended first.
    /// </summary>
    protected internal void DeriveKeyFromBytes(byte[] value, TextBuffer2 output) {
      CodecOptions codec = new CodecOptions(null, awr);
      codec.C(false);
      codec.U(value);
      codec.W(8);
      try {
        codec.e();
      }
      catch (ApiException) {
        output.AppendBytes(CharsetHolder.awa);
      }
      output.AppendBytes(codec.InputBytes());
    }

    /// <summary>
    /// Calls x() on the local path only when transferCounters[1].total is 0, turning I/O errors
    /// into 611. StartUploadAsync calls it instead of reading the body when a local file is set.
    /// </summary>
    protected internal void CreateLocalFile() {
      if (transferCounters[1].total == 0L) {
        try {
          new FileInfo(this.GetLocalFilePath()).x();
        }
        catch (System.IO.IOException ex) {
          throw new ApiException(611, ApiException.ErrorMessage(ex));
        }
      }
    }

    /// <summary>
    /// Best-effort delete: null or empty paths are skipped and every error is swallowed.
    /// </summary>
    protected internal void DeleteFileQuietly(string path) {
      if (path == null || path.Length == 0) return;
      try {
        new FileInfo(path).M();
      }
      catch (System.Exception) {
      }
    }

    /// <summary>
    /// Builds a path from TempPath through FileInfo.e and g and writes it to output;
    /// BeginTransferCore uses it to fill DownloadTempFile.
    /// </summary>
    protected internal void GenerateTempPath(TextBuffer2 output) {
      FileInfo tempFile = FileInfo.e(TempPathBuffer.GetText());
      string path = tempFile.g();
      output.Set(path);
    }

    /// <summary>
    /// Returns 0 for a null or empty path instead of failing.
    /// </summary>
    protected internal long GetFileSize(string path) {
      if (GetLength(path) > 0) {
        return new FileInfo(path).b();
      }
      else return 0L;
    }

    /// <summary>
    /// Bytes left to upload: from UploadStream's current position to its end, else the local file
    /// size when uz() is nonzero, else the length of data.
    /// </summary>
    protected internal long GetUploadSize(ByteBuffer2 data) {
      if (UploadStream != null) {
        return UploadStream.g.Length - UploadStream.g.Position;
      }
      else if (LocalFileStore.uz() != 0) {
        return new FileInfo(this.GetLocalFilePath()).b();
      }
      else if (data.GetLength() != 0) return data.GetLength();
      else return 0L;
    }

    /// <summary>
    /// Checked only when uz() is above 0; fails with 611 when Y() is false for the local path.
    /// </summary>
    protected internal void ValidateLocalFileReadable() {
      if (LocalFileStore.uz() > 0) {
        if (!new FileInfo(this.GetLocalFilePath()).Y()) throw new ApiException(611, "Cannot open file \"" + this.GetLocalFilePath() + "\" for reading.");
      }
    }

    /// <summary>
    /// Refuses to replace an existing local file without Overwrite unless the transfer resumes. A
    /// nonzero StartByte, or a Range not starting at "0-" while resume is allowed, keeps the
    /// existing file. For example, Range "500-" passes with DisableResume false and throws 608 with
    /// it true.
    /// </summary>
    protected internal void ValidateOverwrite() {
      if (LocalFileStore.uz() > 0) {
        bool fileExists = new FileInfo(this.GetLocalFilePath()).Y();
        if (!this.Overwrite && fileExists && StartByte == 0L && (DisableResume || RangeHeader.Length() == 0 || RangeHeader.StartsWith("0-")))
          throw new ApiException(608, "LocalFile exists and Overwrite is set to False.");
      }
    }

    /// <summary>
    /// Writes the HTTP Range value into output, or leaves output empty when neither StartByte nor
    /// Range is set. StartByte 100 with Range "200-999" gives "bytes=300-999"; StartByte 50 with no
    /// Range gives "bytes=50-"; StartByte 0 with "0-99" gives "bytes=0-99".
    /// </summary>
    protected internal void BuildRangeHeader(TextBuffer2 output) {
      output.Clear();
      if (StartByte <= 0L && RangeHeader.Length() > 0) {
        output.Set("bytes=");
        output.Append(RangeHeader.GetText());
      }
      else if (StartByte > 0L) {
        long firstByte = StartByte;
        long lastByte = -1L;
        if (RangeHeader.Length() > 0) {
          int dashIndex = RangeHeader.IndexOf('-');
          // A Range with no start before the dash, such as "-500", can't be shifted by StartByte
          // and is refused.
          if (dashIndex <= 0) throw new ApiException(202, "The Range property's value is not formatted correctly.");
          output.CopyFrom(RangeHeader);
          output.KeepRange(0, dashIndex);
          firstByte += output.ToLong();
          if (RangeHeader.Length() > dashIndex + 1) {
            output.Set(RangeHeader.SubstringFrom(dashIndex + 1));
            lastByte = output.ToLong();
            // The shifted start must stay below the end: StartByte 800 with "200-999" gives 1000,
            // which is at least 999, so it throws.
            if (firstByte >= lastByte) throw new ApiException(202, "The StartByte property must be less than the size of the byte range specified by the Range property.");
          }
        }
        output.Set("bytes=");
        output.Append(firstByte);
        output.Append('-');
        if (lastByte > -1L) {
          output.Append(lastByte);
        }
      }
    }

    /// <summary>
    /// For a resumed transfer, calls SetResponseTarget(true) when the response goes to a plain
    /// local file, or to DownloadTempFile when it is encrypted. Resuming an encrypted download into
    /// DownloadStream throws 609.
    /// </summary>
    protected internal void ResumeIfNeeded(bool encrypted) {
      if (StartByte > 0L || !DisableResume && RangeHeader.Length() > 0 && !RangeHeader.StartsWith("0-")) {
        if (!encrypted || !IsEncryptionConfigured()) {
          if (LocalFileStore.uz() > 0) {
            SetResponseTarget(true);
          }
        }
        else {
          if (DownloadStream != null) throw new ApiException(609, "Resuming a download of an encrypted file to a stream is not supported.");
          if (DownloadTempFile.Length() > 0) {
            SetResponseTarget(true);
          }
        }
      }
    }

    protected internal void BeginTransfer(bool decrypt) {
      // Passes -1 as the content length, which leaves ProgressTotal at -1 until the first transfer
      // event fills it in.
      BeginTransferAt(decrypt, -1L);
    }

    protected internal void BeginTransferAt(bool decrypt, long contentLength) {
      BeginTransferCore(decrypt, contentLength, true);
    }

    /// <summary>
    /// Prepares the response in this order: the overwrite check for a local file, the data limit,
    /// then the destination. The destination is a decrypting wrapper around DownloadStream, the
    /// encrypted temp file, DownloadStream itself, or the local file. Progress starts last, and
    /// only when startProgress is set.
    /// </summary>
    protected internal void BeginTransferCore(bool decrypt, long contentLength, bool startProgress) {
      if (DownloadStream == null && LocalFileStore.uz() > 0) {
        ValidateOverwrite();
      }
      ApplyDataLimit(true);
      if (decrypt && IsEncryptionConfigured()) {
        if (DownloadStream != null) base.W(new CryptoWrapperStream(DownloadStream, CreateDecryptor()));
        else {
          if (DownloadTempFile.Length() == 0) {
            // A resumed encrypted download has to name its temp file, because a freshly generated
            // path would not hold the earlier part.
            if (StartByte > 0L || !DisableResume && RangeHeader.Length() > 0 && !RangeHeader.StartsWith("0-"))
              throw new ApiException(610, "DownloadTempFile must be specified when resuming download of an encrypted file.");
            GenerateTempPath(DownloadTempFile);
          }
          base.a(DownloadTempFile.GetText());
        }
      }
      else {
        if (DownloadStream != null) base.W(DownloadStream);
        else if (LocalFileStore.uz() > 0) base.a(GetLocalFile());
      }
      if (startProgress)
        BeginProgress(contentLength);
    }

    /// <summary>
    /// Undoes BeginTransferCore: it ends progress, turns the response target off, sets the data
    /// limit back to 0 and clears per-request headers and streams.
    /// </summary>
    protected internal void FinishTransfer() {
      EndProgress();
      SetResponseTarget(false);
      ApplyDataLimit(false);
      ResetRequestState();
    }

    /// <summary>
    /// Runs once a download has completed. Without a temp file or stream, the body goes into data
    /// when no local file is set, and otherwise CreateLocalFile runs. An encrypted temp download is
    /// then decrypted into the local file or data, and the temp file is removed.
    /// </summary>
    protected internal async System.Threading.Tasks.Task StartUploadAsync(ByteBuffer2 data, bool decrypt) {
      if ((!decrypt || DownloadTempFile.Length() == 0) && DownloadStream == null) {
        if (LocalFileStore.uz() == 0)
          ReadBodyBytes(data);
        else
          CreateLocalFile();
      }
      if (decrypt && DownloadTempFile.Length() > 0) {
        await ProcessFileAsync(DownloadTempFile.GetText(), false, data, null);
        DeleteFileQuietly(DownloadTempFile.GetText());
        DownloadTempFile.Clear();
      }
    }

    /// <summary>
    /// Attaches the first available body source, checking the remote path, then UploadStream, then
    /// the local file. Returns true only when none of them exists.
    /// </summary>
    protected internal async System.Threading.Tasks.Task<bool> CanSkipUploadAsync(string remotePath) {
      if (GetLength(remotePath) > 0) {
        this.SetAttachedFilePath(remotePath);
        return false;
      }
      if (UploadStream != null) {
        await base.K(UploadStream);
        return false;
      }
      if (LocalFileStore.uz() > 0) {
        this.SetAttachedFilePath(this.GetLocalFilePath());
        return false;
      }
      return true;
    }

    /// <summary>
    /// Fills chunk with the next fragment, starting at StartByte. Its length is the smaller of
    /// FragmentBufferSize and what remains: 25 MiB total, 10 MiB fragments and StartByte at 20 MiB
    /// give 5 MiB.
    /// </summary>
    private async System.Threading.Tasks.Task ReadChunkAsync(IAuthMethod source, ByteBuffer2 data, bool fromFile, long totalLength, ByteBuffer2 chunk) {
      int chunkLength = (int)(totalLength - StartByte > FragmentBufferSize ? FragmentBufferSize : totalLength - StartByte);
      if (UploadStream != null | fromFile) {
        chunk.SetZeroed(chunkLength);
        int remaining = chunkLength;
        // A read may return fewer bytes than asked for, so the loop keeps asking for the remainder
        // at the matching offset until the chunk is full.
        while (remaining > 0) {
          try {
            int before = remaining;
            int read = await source.ReadBytesAsync(chunk.GetBuffer(), chunkLength - remaining, remaining);
            remaining = before - read;
          }
          catch (System.IO.IOException ex) {
            chunk.Reset();
            if (fromFile) throw new ApiException(611, "Error when reading file: " + ApiException.ErrorMessage(ex));
            throw new ApiException(612, "Error when reading stream: " + ApiException.ErrorMessage(ex));
          }
        }
      }
      else {
        // In-memory data is copied from StartByte instead of being read from a stream.
        chunk.SetBytes(data.CopyFrom((int)StartByte), chunkLength);
      }
    }

    /// <summary>
    /// Uploads totalLength bytes in fragments from fileName, the local file, UploadStream or data,
    /// starting at StartByte. It calls SendFragmentAsync and then FireFragmentComplete for each
    /// fragment. On success, StartByte and the fragment counters return to 0 and the source is
    /// closed if owned, or if eo() allows it.
    /// </summary>
    protected internal async System.Threading.Tasks.Task TransferFileAsync(long totalLength, ByteBuffer2 data, string fileName) {
      // An empty upload still fires a 0% and a 100% progress event so listeners see a start and an
      // end; listener errors are ignored.
      if (totalLength == 0L) {
        try {
          FireProgress(0, 0L, 0L, 0);
        }
        catch (System.Exception) {
        }
        try {
          FireProgress(0, 0L, 0L, 100);
        }
        catch (System.Exception) {
        }
        return;
      }

      bool ownsFile = false;
      FileUploadStream fileStream = null;
      // A named file comes first; the local file is used only when there is no UploadStream. Files
      // opened here are owned by this method, which also closes them.
      if (GetLength(fileName) > 0 || UploadStream == null && LocalFileStore.uz() > 0) {
        string path = GetLength(fileName) > 0 ? fileName : GetLocalFilePath();
        try {
          fileStream = new FileUploadStream(path);
          if (StartByte > 0L) fileStream.SeekFromStart(StartByte);
        }
        catch (System.Exception) {
          if (fileStream != null) {
            try {
              fileStream.CloseStream();
            }
            catch (System.IO.IOException) {
            }
          }
          throw new ApiException(611, "Cannot open file \"" + path + "\" for reading.");
        }
        ownsFile = true;
      }
      else if (UploadStream != null && StartByte > 0L) {
        try {
          UploadStream.SeekFromStart(StartByte);
        }
        catch (System.Exception) {
          throw new ApiException(612, "Could not seek upload stream to StartByte.");
        }
      }

      // Rounds up: 25 MiB in 10 MiB fragments gives 2 + 1 = 3. FragmentIndex starts at the
      // fragment holding StartByte, so 20 MiB gives 2.
      FragmentCount = (int)(totalLength / FragmentBufferSize) + (totalLength % FragmentBufferSize == 0L ? 0 : 1);
      FragmentIndex = (int)(StartByte / FragmentBufferSize);
      if (StartByte < totalLength) {
        // Nested progress spans the whole upload, so per-request events inside SendFragmentAsync
        // add up instead of starting over.
        BeginNestedProgress(totalLength);
        try {
          try {
            ByteBuffer2 chunk = new ByteBuffer2();
            // Ends only when StartByte reaches totalLength. Neither ReadChunkAsync nor
            // FireFragmentComplete here changes StartByte, so SendFragmentAsync overrides must
            // advance it.
            while (StartByte < totalLength) {
              await ReadChunkAsync(ownsFile ? fileStream : UploadStream, data, ownsFile, totalLength, chunk);
              await SendFragmentAsync(chunk, totalLength);
              FragmentIndex++;
              // FireFragmentComplete sets aborted[0] to stop the upload; the default
              // implementation here never sets it.
              bool[] aborted = new bool[1];
              FireFragmentComplete(FragmentIndex, FragmentCount, aborted);
              if (aborted[0]) {
                throw new ApiException(606, "Upload was aborted by user.");
              }
            }
          }
          catch (ApiException) {
            if (ownsFile) {
              try {
                fileStream.CloseStream();
              }
              catch (System.IO.IOException) {
              }
            }
            throw;
          }
        }
        finally {
          EndProgress();
        }
      }

      // Reset so the next transfer does not resume from this transfer's offset.
      StartByte = 0L;
      FragmentIndex = FragmentCount = 0;
      if (UploadStream != null && this.eo()) {
        try {
          UploadStream.CloseStream();
        }
        catch (System.Exception ex) {
          throw new ApiException(612, "Error when closing stream: " + ApiException.ErrorMessage(ex));
        }
      }
      if (ownsFile) {
        try {
          fileStream.CloseStream();
        }
        catch (System.IO.IOException ex) {
          throw new ApiException(611, "Error when closing file: " + ApiException.ErrorMessage(ex));
        }
      }
    }

    /// <summary>
    /// Does nothing by default; derived transfers send the fragment here.
    /// </summary>
    protected internal virtual async System.Threading.Tasks.Task SendFragmentAsync(ByteBuffer2 fragment, long totalLength) {
    }

    /// <summary>
    /// Returns -1 when the total is unknown, and 100 when the count equals the total or a finished
    /// transfer had a total of 0. Otherwise it returns the truncated percent: 250 of 1000 bytes
    /// gives 25.
    /// </summary>
    private int GetPercentDone() {
      long done = ProgressBase + ProgressCurrent;
      if (ProgressTotal == -1L) return -1;
      else if (done == 0L) {
        if (ProgressTotal == 0L && (ProgressState == 2 || ProgressState == 4)) return 100; else return 0;
      }
      else if (done == ProgressTotal) return 100;
      else return (int)(done / (double)ProgressTotal * 100d);
    }

    /// <summary>
    /// Starts single-transfer tracking in state 3. With ProgressAbsolute, counting starts at
    /// StartByte and the total stays whole. Otherwise StartByte is subtracted: total 1000 and
    /// StartByte 400 give a total of 600, counted from 0. A negative total leaves ProgressTotal at
    /// -1 for UpdateProgress to fill in.
    /// </summary>
    protected internal void BeginProgress(long total) {
      EndProgress();
      ProgressBase = ProgressAbsolute ? StartByte : 0L;
      ProgressCurrent = 0L;
      if (total >= 0L) {
        ProgressTotal = total;
        if (!ProgressAbsolute) ProgressTotal -= StartByte;
      }
      ProgressState = 3;
    }

    /// <summary>
    /// Only the outermost call resets the counters and enters state 1; inner calls only deepen the
    /// nesting, so their EndProgress calls leave the outer tracking intact.
    /// </summary>
    protected internal void BeginNestedProgress(long total) {
      if (ProgressNesting == 0) {
        EndProgress();
        ProgressNesting++;
        ProgressBase = ProgressAbsolute ? StartByte : 0L;
        ProgressCurrent = 0L;
        ProgressTotal = total;
        if (!ProgressAbsolute) ProgressTotal -= StartByte;
        ProgressState = 1;
      }
      else ProgressNesting++;
    }

    /// <summary>
    /// Fires only when the percent is unknown, has reached 100, or has grown by at least
    /// ProgressStepValue since the last event; with a step of 5 and a last value of 10, 14 is
    /// skipped and 15 fires.
    /// </summary>
    private void ReportProgress(int direction) {
      int percent = GetPercentDone();
      if (percent == -1 || percent == 100 || percent - LastPercent >= ProgressStepValue) {
        LastPercent = percent;
        FireProgress(direction, ProgressBase + ProgressCurrent, ProgressTotal, LastPercent);
      }
    }

    protected internal void EndProgress() {
      ReleaseProgress(false);
    }

    /// <summary>
    /// force clears the state whatever the nesting depth; it is used when a transfer reaches its
    /// total, so outer levels stop as well.
    /// </summary>
    private void ReleaseProgress(bool force) {
      ProgressNesting--;
      if (force || ProgressNesting <= 0) {
        ProgressNesting = 0;
        ProgressState = 0;
        ProgressTotal = -1L;
        ProgressCurrent = -1L;
        ProgressBase = -1L;
        LastPercent = -1;
      }
    }

    /// <summary>
    /// Turns base transfer events into progress; value is -1 on start, -2 on end, and otherwise the
    /// count from base.b(). States 1 and 2 react only to direction 0, states 3 and 4 only to
    /// direction 1, and state 0 ignores everything.
    /// </summary>
    private void UpdateProgress(int direction, long value) {
      bool skip = true;
      if (ProgressState != 0 && (ProgressState > 2 || direction == 0)) {
        skip = ProgressState >= 3 && direction != 1;
      }
      if (skip) return;
      switch (ProgressState) {
        case 1:
          try {
            ReportProgress(direction);
          }
          finally {
            // The first event in state 1 only reports; counting begins in state 2.
            ProgressState = 2;
          }
          break;
        case 2:
          // Start events carry no count in the nested states.
          if (value == -1L) return;
          if (value == -2L) {
            if (ProgressBase + ProgressCurrent == ProgressTotal) {
              value = 0L;
            }
            else {
              // One request ended without reaching the total. Its bytes move into ProgressBase,
              // and the next request counts from 0 again: base 0 with current 10485760 becomes
              // base 10485760 with current 0.
              ProgressBase += ProgressCurrent;
              ProgressCurrent = 0L;
              break;
            }
          }
          else if (ProgressBase + value > ProgressTotal) {
            // Counts past the total are clipped, so the percent in this state stays at most 100.
            value = ProgressTotal - ProgressBase;
          }
          if (value >= 0L) ProgressCurrent = value;
          try {
            ReportProgress(direction);
          }
          finally {
            // Reaching the total ends tracking at every nesting level.
            if (ProgressBase + ProgressCurrent == ProgressTotal) ReleaseProgress(true);
          }
          break;
        case 3:
          // An unknown total is filled in on the first event from transferCounters[1].total, plus
          // StartByte when ProgressAbsolute is set. It stays -1 when base.J() and base.n() both
          // return 2.
          if (ProgressTotal < 0L) {
            if (base.J() == 2 && base.n() == 2) {
              ProgressTotal = -1L;
            }
            else {
              ProgressTotal = transferCounters[1].total;
              if (ProgressAbsolute) ProgressTotal += StartByte;
            }
          }
          try {
            ReportProgress(direction);
          }
          finally {
            ProgressState = 4;
          }
          break;
        case 4:
          if (value == -2L) {
            if (ProgressBase + ProgressCurrent == ProgressTotal) {
              value = 0L;
            }
            else if (ProgressTotal == -1L) {
              ReleaseProgress(true);
              break;
            }
          }
          if (value >= 0L) ProgressCurrent = value;
          try {
            ReportProgress(direction);
          }
          finally {
            if (ProgressBase + ProgressCurrent == ProgressTotal) ReleaseProgress(true);
          }
          break;
      }
    }

    /// <summary>
    /// Sends text as a command body with flag true; SendRequestAsync2 encodes it through awn and
    /// passes -1 as the length.
    /// </summary>
    protected internal async System.Threading.Tasks.Task SendCommandAsync(string command, int expectedCode, string body) {
      await SendRequestAsync2(command, expectedCode, body, true);
    }

    protected internal async System.Threading.Tasks.Task SendRequestAsync2(string command, int expectedCode, string body, bool flag) {
      await SendChunkAsync(command, expectedCode, awn.Encode(body), -1, flag);
    }

    /// <summary>
    /// Clears per-request state after each transfer. x() is read before base.W(null) and
    /// base.Y(null) run, and that earlier value is then passed to FinishDecryption.
    /// </summary>
    protected internal virtual void ResetRequestState() {
      RequestHeaders.Clear();
      AdditionalHeaders.Clear();
      base.a("");
      this.SetAttachedFilePath("");
      IAuthMethod stream = x();
      base.W(null);
      base.Y(null);
      FinishDecryption(stream);
    }

    /// <summary>
    /// A leading Utf8Bom is skipped so it does not end up as text at the start of the decoded body.
    /// </summary>
    protected internal void ReadBodyText(TextBuffer2 output) {
      byte[] body = GetResponseBytes();
      if (ByteBuffer3.StartsWith(body, Utf8Bom)) output.Set(awn.Decode(body, Utf8Bom.Length, body.Length - Utf8Bom.Length));
      else output.Set(awn.Decode(body));
    }

    protected internal virtual void OnRetryRequired() {
    }

    protected internal void ReadBodyBytes(ByteBuffer2 data) {
      data.Load(GetResponseBytes());
    }

    /// <summary>
    /// Runs one request and routes its outcome. PATCH (7) and MOVE (8) go out as action 5 after iC
    /// receives the verb name, and iC is reset to "" in every case. A failure with a body, other
    /// than codes 301 and 201, goes to ReportErrorAsync instead of being rethrown. Other failures
    /// are rethrown, and for action 3 OnRetryRequired is called first.
    /// </summary>
    protected internal async System.Threading.Tasks.Task SendWithRetryAsync(int action, bool readBody) {
      ApiException error = null;
      try {
        if (action == 7) {
          iC("PATCH");
          action = 5;
        }
        else if (action == 8) {
          iC("MOVE");
          action = 5;
        }
        await RunActionAsync(action);
      }
      catch (ApiException ex) {
        error = ex;
      }
      finally {
        iC("");
      }

      TextBuffer2 body = new TextBuffer2();
      if (error != null) {
        ReadBodyText(body);
        if (body.Length() > 0 && error.GetCode() != 301 && error.GetCode() != 201) {
          await ReportErrorAsync(body);
        }
        else {
          if (action == 3) {
            OnRetryRequired();
          }
          throw error;
        }
      }

      // With readBody set, the body is decoded and passed to SendBodyAsync, even after
      // ReportErrorAsync has handled a failure.
      if (readBody) {
        ReadBodyText(body);
        await SendBodyAsync(body);
      }
    }

    /// <summary>
    /// The request text is c, when it is non-null, followed by fqq, both read as UTF-8; base.eG()
    /// must be true.
    /// </summary>
    private void WriteRawRequest(TextBuffer2 output) {
      if (!base.eG()) throw new ApiException(602, "You must set TransferredRequest to ON first.");
      output.Append((c != null ? StringUtil2.GetUtf8String(c) : "") + StringUtil2.GetUtf8String(fqq.ToArray()));
    }

    /// <summary>
    /// Writes the status line, then tL(), then the body, separated by CRLF.
    /// </summary>
    private void WriteRawResponse(TextBuffer2 output) {
      if (!base.eG()) throw new ApiException(602, "You must set TransferredRequest to ON first.");
      output.Append(ReadStatusLine() + "\r\n" + tL() + "\r\n" + StringUtil2.GetString(GetResponseBytes()));
    }

    /// <summary>
    /// Returns the value of the first entry in tw() whose name matches, or an empty string when
    /// none does.
    /// </summary>
    protected internal string GetHeaderValue(string name) {
      ObjectList2 headers = tw();
      for (int i = 0; i < headers.Count; i++) {
        MetadataEntry entry = (MetadataEntry)headers[i];
        if (entry.NameMatches(name)) return entry.p();
      }
      return "";
    }

    /// <summary>
    /// Appends the raw request and response to the log buffers when base.eG() is true; with
    /// LogRequestResponse set, each entry is framed by BEGIN and END markers. Errors are swallowed
    /// so logging cannot stop a transfer.
    /// </summary>
    protected internal void LogTransfer() {
      if (!base.eG()) return;
      try {
        if (LogRequestResponse) RawRequestBuffer.Append("*********BEGIN REQUEST*********\r\n");
        WriteRawRequest(RawRequestBuffer);
        if (LogRequestResponse) {
          RawRequestBuffer.Append("\r\n*********END REQUEST*********\r\n");
          RawResponseBuffer.Append("*********BEGIN RESPONSE*********\r\n");
        }
        WriteRawResponse(RawResponseBuffer);
        if (LogRequestResponse) RawResponseBuffer.Append("\r\n*********END RESPONSE*********\r\n");
      }
      catch (System.Exception) {
      }
    }

    protected internal void ClearLogs() {
      RawRequestBuffer.Clear();
      RawResponseBuffer.Clear();
    }

    /// <summary>
    /// Request headers keep duplicates: adding the same name twice yields two entries.
    /// </summary>
    protected internal void AddRequestHeader(string name, string value) {
      SetHeaderIn(RequestHeaders, name, value, true);
    }

    protected internal void AddRequestHeaderInt(string name, int value) {
      QueryParam header = new QueryParam();
      header.SetName(name);
      header.SetValue(value);
      AddHeaderEntry(RequestHeaders, header, true);
    }

    protected internal void AddRequestHeaderLong(string name, long value) {
      QueryParam header = new QueryParam();
      header.SetName(name);
      header.SetValue(value);
      AddHeaderEntry(RequestHeaders, header, true);
    }

    /// <summary>
    /// Null or empty values add nothing.
    /// </summary>
    protected internal void AddRequestHeaderIfNotEmpty(string name, string value) {
      if (value != null && GetLength(value) > 0) AddRequestHeader(name, value);
    }

    protected internal void AddHeaderInt(string name, int value) {
      QueryParam header = new QueryParam();
      header.SetName(name);
      header.SetValue(value);
      AddHeaderEntry(AdditionalHeaders, header, false);
    }

    protected internal void AddHeaderLong(string name, long value) {
      QueryParam header = new QueryParam();
      header.SetName(name);
      header.SetValue(value);
      AddHeaderEntry(AdditionalHeaders, header, false);
    }

    protected internal void AddHeader(string name, string value) {
      SetHeaderIn(AdditionalHeaders, name, value, false);
    }

    protected internal void SetHeaderIn(ObjectList2 headers, string name, string value, bool allowDuplicates) {
      QueryParam header = new QueryParam();
      header.SetName(name);
      header.SetValue(value);
      AddHeaderEntry(headers, header, allowDuplicates);
    }

    /// <summary>
    /// Entries with empty names are dropped. Without duplicates, an entry with the same exact name
    /// has only its value replaced and keeps its place: adding X: 1 and then X: 2 leaves a single
    /// entry X: 2.
    /// </summary>
    private void AddHeaderEntry(ObjectList2 headers, QueryParam header, bool allowDuplicates) {
      if (GetLength(header.GetName()) == 0) return;
      int index = allowDuplicates ? -1 : FindHeaderIndex(headers, header.GetName());
      if (index >= 0) ((QueryParam)headers[index]).SetValue(header.GetValue());
      else headers.Add(header);
    }

    protected internal void AddHeaderIfInt(bool condition, string name, int value) {
      if (condition) AddHeaderInt(name, value);
    }

    protected internal void AddHeaderIf(bool condition, string name, string value) {
      if (condition) AddHeader(name, value);
    }

    protected internal void AddHeaderIfValue(string name, string value) {
      AddHeaderIf(value != null && GetLength(value) > 0, name, value);
    }

    protected internal bool ContainsHeader(ObjectList2 headers, string name) {
      return FindHeaderIndex(headers, name) >= 0;
    }

    /// <summary>
    /// Linear search with CompareNamesExact; returns the first match, or -1.
    /// </summary>
    protected internal int FindHeaderIndex(ObjectList2 headers, string name) {
      for (int i = 0; i < headers.Count; i++) {
        QueryParam header = (QueryParam)headers[i];
        if (CompareNamesExact(name, header.GetName()) == 0) {
          return i;
        }
      }
      return -1;
    }

    /// <summary>
    /// Removes only the first matching entry.
    /// </summary>
    protected internal void RemoveHeader(ObjectList2 headers, string name) {
      int index = FindHeaderIndex(headers, name);
      if (index >= 0) headers.RemoveAt(index);
    }

    /// <summary>
    /// True only when every bit of flag is set: value 6 with flag 2 is true, but with flag 3 it is
    /// false, since 6 &amp; 3 is 2.
    /// </summary>
    protected internal bool HasFlag(int value, int flag) {
      return (value & flag) == flag;
    }

    protected internal void WriteBoundary(TextBuffer2 output) {
      output.Set(StringUtil2.NewBoundary());
    }

    /// <summary>
    /// output is cleared first, so an empty list yields an empty string.
    /// </summary>
    protected internal void WriteJoinedValues(StringList2 values, string delimiter, TextBuffer2 output) {
      output.Clear();
      if (values.Count() == 0) return;
      for (int i = 0; i < values.Count(); i++) {
        if (i > 0) {
          output.Append(delimiter);
        }
        output.Append(values.Get(i));
      }
    }

    protected internal void ParseValues(string value, string delimiter, StringList2 values) {
      SplitValues(value, delimiter, values, true, false, false);
    }

    /// <summary>
    /// Splits value by delimiter into values. An empty value returns before values is cleared, so
    /// the list keeps its old content. With trimming and no empties or duplicates, "a, b,,a" split
    /// on "," gives a and b.
    /// </summary>
    protected internal void SplitValues(string value, string delimiter, StringList2 values, bool trimParts, bool keepEmpty, bool allowDuplicates) {
      if (GetLength(value) == 0) return;
      HeaderParser2 parser = new HeaderParser2(value, delimiter, false);
      parser.M(!keepEmpty);
      values.Clear();
      TextBuffer2 part = new TextBuffer2();
      while (parser.o()) {
        part.Set(parser.e());
        if (trimParts) {
          part.Trim();
          if (!keepEmpty && part.Length() == 0) {
            continue;
          }
        }
        if (allowDuplicates || values.IndexOf(part.GetText()) < 0) values.Add(part.GetText());
      }
    }

    /// <summary>
    /// Replaces the content of output with value trimmed and without duplicates: "a, b,a" gives
    /// "a,b".
    /// </summary>
    protected internal void AppendValues(string value, string delimiter, TextBuffer2 output) {
      if (GetLength(value) == 0) return;
      StringList2 values = new StringList2();
      ParseValues(value, delimiter, values);
      WriteJoinedValues(values, delimiter, output);
    }

    /// <summary>
    /// Splits path at a slash into parentPath and lastName. File paths split at the last slash:
    /// "dir/sub/file.txt" gives "dir/sub" and "file.txt". Folder paths drop a leading slash and
    /// split at the first one: "/dir/sub/x" gives "dir" and "sub/x". Without a slash, a file path
    /// becomes lastName with an empty parent, and a folder path leaves lastName unchanged.
    /// </summary>
    public static void SplitPath(string path, TextBuffer2 parentPath, TextBuffer2 lastName, bool folder) {
      parentPath.Set(path);
      if (folder && parentPath.StartsWith("/")) {
        parentPath.RemoveStart(1);
      }
      int index = folder ? parentPath.IndexOf("/") : parentPath.LastIndexOf("/");
      if (index > -1) {
        // A trailing slash leaves lastName untouched: "dir/" gives the parent "dir".
        if (index < parentPath.Length() - 1) {
          lastName.Set(parentPath.SubstringFrom(index + 1));
        }
        parentPath.KeepRange(0, index);
      }
      else if (!folder) {
        lastName.Set(parentPath.GetText());
        parentPath.Set("");
      }
    }

    protected internal void CheckNotEmpty(string value, string message) {
      ThrowIfEmpty(value, message, false);
    }

    /// <summary>
    /// invalidConfig selects error 604 instead of 202.
    /// </summary>
    protected internal void ThrowIfEmpty(string value, string message, bool invalidConfig) {
      if (value == null || GetLength(value) == 0) throw new ApiException(invalidConfig ? 604 : 202, message);
    }

    /// <summary>
    /// The owner is notified before progress is updated with -2, the end marker.
    /// </summary>
    public override void FireEndTransfer(int direction) {
      if (EventOwner != null) EventOwner.FireEndTransfer(direction);
      UpdateProgress(direction, -2L);
    }

    public override void FireError(int errorCode, string description) {
      if (EventOwner != null) EventOwner.FireError(errorCode, description);
    }

    /// <summary>
    /// The default never sets interrupt[0], so fragments keep going.
    /// </summary>
    public virtual void FireFragmentComplete(int fragmentNumber, int fragmentCount, bool[] interrupt) {
    }

    public override void FireHeader(string field, string value) {
      if (EventOwner != null) EventOwner.FireHeader(field, value);
    }

    public override void FireLog(int logLevel, string message, string logType) {
      if (EventOwner != null) EventOwner.FireLog(logLevel, message, logType);
    }

    public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
      if (EventOwner != null) EventOwner.FireProgress(direction, bytesTransferred, totalBytes, percentDone);
    }

    public override void FireStartTransfer(int direction) {
      if (EventOwner != null) EventOwner.FireStartTransfer(direction);
      // -1 marks a start event for UpdateProgress.
      UpdateProgress(direction, -1L);
    }

    /// <summary>
    /// base.b() supplies the count used for progress; when AllowTransferEventOnly is set, to() runs
    /// first.
    /// </summary>
    public override void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
      if (AllowTransferEventOnly) to();
      if (EventOwner != null) EventOwner.FireTransfer(direction, bytesTransferred, percentDone, text);
      UpdateProgress(direction, base.b());
    }

    /// <summary>
    /// Prefix skipped by ReadBodyText before it decodes a response body.
    /// </summary>
    public static byte[] Utf8Bom = new byte[] { 0xEF, 0xBB, 0xBF };
  }
}
