/*
 * Puts one client in front of a set of per-provider transfer objects, keeping its own copy of
 * every setting and a virtual current directory built from path segments. Each public operation
 * goes through DoAction. DoAction rejects overlapping calls, then runs SetupState, which creates
 * the object for mServiceProvider on first use and pushes the local settings into it. It then
 * calls a handler that resolves the remote path against the current directory and dispatches on
 * the provider number. Callbacks from the provider objects come back through the On* methods,
 * which filter or adjust them before the Fire* methods pass them to the owner. mLastAction is the
 * state these parts share: it blocks reentry while an action runs and tells OnDirList whether
 * listing results should be collected.
 */
using System;
#pragma warning disable 1591

namespace CloudStorage {

  // Transfers files between the local host and the selected cloud storage provider.
  internal sealed partial class CloudTransferClient : ITimeoutSettings, ITransferEvents, IBlobEvents {

    /// <summary>
    /// Value of mLastAction whenever no action is running. isIdle and CheckIfBusy compare against
    /// it, and the finally block in DoAction restores it even when a handler throws.
    /// </summary>
    const int ACTION_NONE = 0;
    /// <summary>
    /// Action code used by ListDirectory. OnDirList stores and forwards entries only while
    /// mLastAction holds this value, so directory callbacks that arrive during any other action are
    /// dropped.
    /// </summary>
    const int ACTION_DIR_LIST = 7;

    //-- private members

    bool mAllowTransferEventOnly;
    int mTimeout;
    bool mIgnoreFileMaskCasing;
    bool mNewVersionOnOverwrite;
    bool mOverwrite;
    /// <summary>
    /// For providers whose listDirectory takes a flag, this value is passed straight through. In
    /// the bucket-style branches of ListRemoteDirectory it decides whether a "/" delimiter is set,
    /// which limits results to one folder level.
    /// </summary>
    protected internal bool recursiveDirList;
    /// <summary>
    /// Selects the provider object that every switch in this class uses. setServiceProvider keeps
    /// it within 0 to 14 and excludes 5.
    /// </summary>
    int mServiceProvider;
    /// <summary>
    /// Pushed to the provider in SetupState. UploadFile sets the provider's start byte back to 0 in
    /// every branch, so a nonzero value only reaches downloads.
    /// </summary>
    long mStartByte;
    AmazonS3Transfer amazonS3Transfer;
    AzureBlobTransferV2 azureBlobTransferV2;
    AzureFileTransfer azureFileTransfer;
    BackblazeTransfer backblazeTransfer;
    S3Transfer s3Transfer;
    AzureBlobTransfer azureBlobTransfer;
    B2Transfer b2Transfer;
    DigitalOceanTransfer oceanTransfer;
    /// <summary>
    /// Holds the code of the running action, or ACTION_NONE. It is set before SetupState and kept
    /// during the handler so that callbacks fired inside the handler can see which action produced
    /// them.
    /// </summary>
    int mLastAction;
    FirewallSettings mFirewall;
    ProxySettings mProxy;
    Certificate2 mConnectionSettings;
    Certificate2 mClientCertificate;
    /// <summary>
    /// There is no public setter. SetupState copies this from the provider object before the
    /// handler runs, so it holds whatever that object reported at that moment.
    /// </summary>
    Certificate2 mServerCertificate;
    int mConnectionMode;
    /// <summary>
    /// Receives every forwarded event. It stays null when the owner passed to the constructor does
    /// not implement ITransferEvents, and then each Fire* method does nothing.
    /// </summary>
    ITransferEvents mEvents;
    AuthOptions mTransferOptions = new AuthOptions();
    /// <summary>
    /// Filled by OnDirList and emptied at the start of every ListRemoteDirectory, so it only ever
    /// holds the latest listing. NormalizedFileName queries index into it.
    /// </summary>
    ObjectList mFileList = new ObjectList();
    TextBuffer mAuthorization = new TextBuffer();
    TextBuffer mDateFormat = new TextBuffer();
    TextBuffer mEncryptionPassword = new TextBuffer();
    TextBuffer mEncryptionIV = new TextBuffer();
    TextBuffer mEncryptionKey = new TextBuffer();
    LocalPath mLocalFile = new LocalPath();
    TextBuffer mLocalHost = new TextBuffer();
    /// <summary>
    /// Target path for download, upload and rename. During a listing it acts as a file mask for the
    /// returned names. MakeRemoteDirectory overwrites it with the resolved folder path.
    /// </summary>
    TextBuffer mRemotePath = new TextBuffer();
    /// <summary>
    /// ChangeDirectory rebuilds this from mPathSegments as "/seg1/seg2", or leaves it empty for the
    /// root. Relative remote paths are resolved against it by ValidatePath.
    /// </summary>
    TextBuffer mCurrentDirectory = new TextBuffer();
    /// <summary>
    /// The parsed form of mCurrentDirectory. ChangeDirectory edits these segments first and then
    /// rebuilds the string, so the two must always be changed together.
    /// </summary>
    StringList mPathSegments = new StringList();
    /// <summary>
    /// Download destination handed to the provider on every download, including when it is null.
    /// This replaces any stream the provider still held from an earlier call.
    /// </summary>
    Stream2 mLocalStream = null;
    /// <summary>
    /// Handed to the provider as the upload source. When it is non-null, UploadFile accepts an
    /// empty local file name.
    /// </summary>
    Stream2 mRemoteStream = null;

    /// <summary>
    /// Candidate patterns tried by DateValue.ParseDateString when FormatDate parses a modified date
    /// reported by a provider. The parsed value is then written out again using the DateFormat
    /// setting.
    /// </summary>
    public static string[] DateFormats = new string[] {
      "yyyy-MM-dd'T'HH:mm:ss.SSS'Z'",
      "yyyy-MM-dd'T'HH:mm:ss.fff'Z'",
      "yyyy-MM-dd'T'HH:mm:ss.SS'Z'",
      "yyyy-MM-dd'T'HH:mm:ss.ff'Z'",
      "yyyy-MM-dd'T'HH:mm:ss.S'Z'",
      "yyyy-MM-dd'T'HH:mm:ss.f'Z'",
      "yyyy-MM-dd'T'HH:mm:ss'Z'",
      "yyyy-MM-dd'T'HH:mm:sszzzz",
      "yyyy-MM-dd HH:mm:ss",
      "yyyyMMdd HH:mm:ss",
      "E, dd MMM yyyy HH:mm:ss z",
      "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'"
    };

    /// <summary>
    /// The firewall and proxy objects are created here rather than in Initialize. ResetState
    /// therefore keeps them, together with the certificates and the event owner.
    /// </summary>
    public CloudTransferClient(object owner, object ownerArg) : base(ownerArg) {
      if (owner is ITransferEvents) mEvents = (ITransferEvents)owner;
      mFirewall = new FirewallSettings();
      mProxy = new ProxySettings();

      // initialize state
      Initialize();
    }

    /// <summary>
    /// Returns every per-action setting to its default and drops all provider object references, so
    /// the next SetupState or forwarded config call builds a fresh object. DateFormat goes back to
    /// "yyyy-MM-dd'T'HH:mm:ss", IgnoreFileMaskCasing goes back to true, and the current directory
    /// returns to the root.
    /// </summary>
    void Initialize() {
      mAllowTransferEventOnly = false;
      mLastAction = ACTION_NONE;
      mLocalStream = null;
      mTimeout = 0;
      mIgnoreFileMaskCasing = true;
      mNewVersionOnOverwrite = false;
      mOverwrite = false;
      recursiveDirList = false;
      // Cleared together with mCurrentDirectory further down so the segment list and the directory
      // string keep agreeing.
      mPathSegments.clear();
      mServiceProvider = 0;
      mStartByte = 0L;
      mRemoteStream = null;
      mConnectionMode = 0;
      ftpTransfer = null;
      amazonS3Transfer = null;
      azureBlobTransferV2 = null;
      backblazeTransfer = null;
      azureFileTransfer = null;
      digitalOceanTransfer = null;
      s3Transfer = null;
      azureBlobTransfer = null;
      googleDriveTransfer = null;
      b2Transfer = null;
      sftpTransfer = null;
      webDavTransfer = null;
      oceanTransfer = null;
      httpTransfer = null;
      mTransferOptions.ClearAll();
      mAuthorization.clear();
      mDateFormat.setValue("yyyy-MM-dd'T'HH:mm:ss");
      mFileList.Clear();
      mEncryptionPassword.clear();
      mEncryptionIV.clear();
      mEncryptionKey.clear();
      mLocalFile.clear();
      mLocalHost.clear();
      mRemotePath.clear();
      mCurrentDirectory.clear();
    }

    //-- public functions

    public string getAuthorization() { return mAuthorization.getValue(); }
    /// <summary>
    /// The stored value is only read in SetupState. Depending on the provider branch it is passed
    /// on as the authorization value or as a delegation token.
    /// </summary>
    public void setAuthorization(string value) { mAuthorization.setValue(value); }

    /// <summary>
    /// Like most settings here, a new timeout reaches the provider only in the next SetupState,
    /// which means at the start of the next action.
    /// </summary>
    public int getTimeout() { return mTimeout; }
    public void setTimeout(int value) { mTimeout = value; }

    public string EncryptionIV() { return mEncryptionIV.getValue(); }
    public void setEncryptionIV(string value) { mEncryptionIV.setValue(value); }

    public string EncryptionKey() { return mEncryptionKey.getValue(); }
    public void setEncryptionKey(string value) { mEncryptionKey.setValue(value); }

    public string RemoteFile() { return mEncryptionPassword.getValue(); }
    public void setEncryptionPassword(string value) { mEncryptionPassword.setValue(value); }

    /// <summary>
    /// True between actions. It is false while a handler or one of its callbacks is running.
    /// </summary>
    public bool isIdle() { return mLastAction == ACTION_NONE; }

    public string getLocalFileName() { return getLocalFile(); }
    public void setLocalFile(string value) { mLocalFile.setValue(value); }
    public string getLocalFile() { return mLocalFile.getValue(); }
    /// <summary>
    /// Copies the given path into the existing LocalPath object instead of keeping a reference to
    /// the caller's object.
    /// </summary>
    public void setLocalFilePath(LocalPath value) { mLocalFile.copyFrom(value); }

    public string getLocalHost() { return mLocalHost.getValue(); }
    public void setLocalHost(string value) { mLocalHost.setValue(value); }

    public bool getOverwrite() { return mOverwrite; }
    public void setOverwrite(bool value) { mOverwrite = value; }

    public string getRemotePath() { return mRemotePath.getValue(); }
    /// <summary>
    /// Backslashes are replaced by forward slashes, so "dir\\file.txt" is stored as "dir/file.txt".
    /// ValidatePath only treats a leading "/" as absolute, so this conversion matters.
    /// </summary>
    public void setRemotePath(string value) {
      mRemotePath.setValue(value);
      mRemotePath.replace("\\", "/");
    }

    public string getCurrentDirectory() { return mCurrentDirectory.getValue(); }

    /// <summary>
    /// Changes only local state and makes no provider call, so nothing checks that the directory
    /// exists remotely. Later actions resolve relative paths against the result.
    /// </summary>
    public void ChangeDirectory(string remoteDir) {
      TextBuffer path = new TextBuffer();
      // Throws 143 if an action is running, for example when this is called from an event handler
      // during a transfer.
      CheckIfBusy();
      path.setValue(remoteDir);
      path.replace("\\", "/");
      // An empty argument or a lone "/" takes the else branch and resets to the root.
      if (path.getLength() > 0 && !path.equalsText("/")) {
        StringList parts = new StringList();
        bool absolute = path.startsWith("/");
        SplitPath(path.getValue(), "/", parts);
        // An absolute path replaces all existing segments. SplitPath has already dropped empty
        // parts, so "/a//b/" becomes the segments a and b.
        if (absolute) {
          mPathSegments.clear();
          for (int i = 0; i < parts.count(); i++) {
            mPathSegments.add(parts.get(i));
          }
        } else {
          // Relative parts apply one at a time. With segments [a, b], the argument "../c" skips
          // nothing, removes b, then adds c, giving [a, c].
          for (int i = 0; i < parts.count(); i++) {
            if (CompareStrings(".", parts.get(i)) == 0) continue;
            if (CompareStrings("..", parts.get(i)) == 0) {
              if (mPathSegments.count() > 0) {
                mPathSegments.removeAt(mPathSegments.count() - 1);
              } else {
                // A ".." at the root cannot go higher, so it is rejected with 604.
                throw new ServiceException(604, "Cannot change to parent directory. The current directory is the root.");
              }
            } else {
              mPathSegments.add(parts.get(i));
            }
          }
        }
        // Rebuilds the string from the segments, so [a, c] becomes "/a/c" and an empty list gives
        // "".
        mCurrentDirectory.clear();
        for (int i = 0; i < mPathSegments.count(); i++) {
          mCurrentDirectory.append("/");
          mCurrentDirectory.append(mPathSegments.get(i));
        }
      } else {
        // The root is kept as an empty string, not "/". ValidatePath relies on that to prefix a
        // bare "/" to relative paths.
        mCurrentDirectory.setValue("");
        mPathSegments.clear();
      }
    }

    public int ServiceProvider() { return mServiceProvider; }
    public void setServiceProvider(int value) {
      // Values below 0, the value 5 and anything from 15 up are rejected with 202, and the
      // previous selection stays. The object built for the previous provider is not discarded; it
      // keeps its field until ResetState.
      if (value < 0 || value == 5 || value >= 15) throw new ServiceException(202, "Invalid service provider.");
      mServiceProvider = value;
    }

    public long StartByte() { return mStartByte; }
    public void setStartByte(long value) { mStartByte = value; }

    public AuthOptions TransferOptions() { return mTransferOptions; }
    /// <summary>
    /// Replaces the whole options object by reference. SetupState reads the credential values from
    /// whichever object is set at the time of the next action.
    /// </summary>
    public void setTransferOptions(AuthOptions value) { mTransferOptions = value; }

    /// <summary>
    /// Returns the live list, not a copy, so the next listing clears what the caller holds.
    /// </summary>
    public ObjectList FileList() { return mFileList; }

    public FirewallSettings Firewall() { return mFirewall; }
    public void setFirewall(FirewallSettings value) { mFirewall = value; }

    public ProxySettings Proxy() { return mProxy; }
    public void setProxy(ProxySettings value) { mProxy = value; }

    public Certificate2 ConnectionSettingsValue() { return mConnectionSettings; }
    public void setConnectionSettings(Certificate2 value) { mConnectionSettings = value; }

    public Certificate2 getClientCertificate() { return mClientCertificate; }
    public void setClientCertificate(Certificate2 value) { mClientCertificate = value; }

    /// <summary>
    /// Reflects the last SetupState, so it is only meaningful after at least one action has run.
    /// </summary>
    public Certificate2 getServerCertificate() { return mServerCertificate; }

    public int ConnectionMode() { return mConnectionMode; }
    public void setConnectionMode(int value) { mConnectionMode = value; }

    /// <summary>
    /// Unlike Reset, this clears this client's own settings and forgets every provider object.
    /// </summary>
    public void ResetState() { Initialize(); }

    // config code
    protected internal override string GetOrSetConfig(ConfigLine prop) {
      // A query returns the current value as text, and an assignment returns an empty string. The
      // names handled here are tested first, so a provider object never sees them. Every other
      // name falls through to the forwarding switch at the end.
      if (prop.matches("AllowTransferEventOnly")) {
        // bool.ToString yields "True" or "False", the same text the NewVersionOnOverwrite branch
        // writes out explicitly.
        if (prop.isQuery()) return mAllowTransferEventOnly.ToString();
        else {
          mAllowTransferEventOnly = prop.boolValue();
          return "";
        }
      }
      else if (prop.matches("DateFormat")) {
        if (prop.isQuery()) return mDateFormat.getValue();
        else {
          // FormatDate reads this. An empty format makes FormatDate leave provider dates
          // unchanged.
          mDateFormat.setValue(prop.stringValue());
          return "";
        }
      }
      else if (prop.matches("EncryptionIV")) {
        if (prop.isQuery()) return this.EncryptionIV();
        else {
          this.setEncryptionIV(prop.stringValue());
          return "";
        }
      }
      else if (prop.matches("EncryptionKey")) {
        if (prop.isQuery()) return this.EncryptionKey();
        else {
          this.setEncryptionKey(prop.stringValue());
          return "";
        }
      }
      else if (prop.matches("IgnoreFileMaskCasing")) {
        if (prop.isQuery()) return mIgnoreFileMaskCasing.ToString();
        else {
          // Passed to PatternMatch as ignoreCase when OnDirList tests names against the
          // mRemotePath mask.
          mIgnoreFileMaskCasing = prop.boolValue();
          return "";
        }
      }
      else if (prop.matches("NewVersionOnOverwrite")) {
        if (prop.isQuery()) return mNewVersionOnOverwrite ? "True" : "False";
        else {
          // Read only by the provider-1 branch of UploadFile. It makes an overwrite upload a new
          // version instead of deleting the old file first.
          mNewVersionOnOverwrite = prop.boolValue();
          return "";
        }
      }
      else if (prop.matches("NormalizedFileName") && prop.isQuery()) {
        // Only a query reaches this branch. An assignment to NormalizedFileName matches no earlier
        // test and is forwarded to the provider object. The query throws 601 unless
        // mServiceProvider is 3.
        if (mServiceProvider != 3) throw new ServiceException(601, "NormalizedFileName can only be used with the GoogleDrive provider.");
        int idx = prop.getIndex();
        // The index selects an entry from the latest listing. An index outside the list, such as 5
        // after three entries, returns "" instead of throwing.
        if (idx >= 0 && idx < mFileList.Count) {
          return ((DirectoryEntry)mFileList[idx]).getNormalizedFileName();
        }
        else return "";
      }
      else if (prop.matches("RecursiveDirList")) {
        if (prop.isQuery()) return recursiveDirList.ToString();
        else {
          // Takes effect at the next ListDirectory, where ListRemoteDirectory reads it.
          recursiveDirList = prop.boolValue();
          return "";
        }
      }
      else {
        // Forwards any other name to the object for the selected provider and creates that object
        // first if needed, so provider-specific settings can be given before any action has run.
        // With the values setServiceProvider accepts, every number has a case here. base is
        // reached only for a number without one.
        switch (mServiceProvider) {
          case 0:
            if (ftpTransfer == null) {
              // The events adapter is built first, the transfer object is built around it, and
              // setObject then links the adapter back to the object. The adapter needs that last
              // step because the object does not exist yet when the adapter is created.
              FtpTransferEvents internalObject = new FtpTransferEvents(this);
              ftpTransfer = new FtpTransfer(internalObject, this.ownerArg);
              internalObject.setObject(ftpTransfer);
            }
            return ftpTransfer.GetOrSetConfig(prop);
          case 6:
            if (amazonS3Transfer == null) {
              AmazonS3TransferEvents internalObject = new AmazonS3TransferEvents(this);
              amazonS3Transfer = new AmazonS3Transfer(internalObject, this.ownerArg);
              internalObject.setObject(amazonS3Transfer);
            }
            return amazonS3Transfer.GetOrSetConfig(prop);
          case 11:
            if (azureBlobTransferV2 == null) {
              AzureBlobTransferV2Events internalObject = new AzureBlobTransferV2Events(this);
              azureBlobTransferV2 = new AzureBlobTransferV2(internalObject, this.ownerArg);
              internalObject.setObject(azureBlobTransferV2);
            }
            return azureBlobTransferV2.GetOrSetConfig(prop);
          case 12:
            if (azureFileTransfer == null) {
              AzureFileTransferEvents internalObject = new AzureFileTransferEvents(this);
              azureFileTransfer = new AzureFileTransfer(internalObject, this.ownerArg);
              internalObject.setObject(azureFileTransfer);
            }
            return azureFileTransfer.GetOrSetConfig(prop);
          case 1:
            if (backblazeTransfer == null) {
              BackblazeTransferEvents internalObject = new BackblazeTransferEvents(this);
              backblazeTransfer = new BackblazeTransfer(internalObject, this.ownerArg);
              internalObject.setObject(backblazeTransfer);
            }
            return backblazeTransfer.GetOrSetConfig(prop);
          case 8:
            if (digitalOceanTransfer == null) {
              DigitalOceanSpacesTransferEvents internalObject = new DigitalOceanSpacesTransferEvents(this);
              digitalOceanTransfer = new DigitalOceanSpacesTransfer(internalObject, this.ownerArg);
              internalObject.setObject(digitalOceanTransfer);
            }
            return digitalOceanTransfer.GetOrSetConfig(prop);
          case 2:
            if (s3Transfer == null) {
              S3TransferEvents internalObject = new S3TransferEvents(this);
              s3Transfer = new S3Transfer(internalObject, this.ownerArg, this);
              internalObject.setObject(s3Transfer);
            }
            return s3Transfer.GetOrSetConfig(prop);
          case 3:
            if (azureBlobTransfer == null) {
              AzureBlobTransferEvents internalObject = new AzureBlobTransferEvents(this);
              azureBlobTransfer = new AzureBlobTransfer(internalObject, this.ownerArg, this);
              internalObject.setObject(azureBlobTransfer);
            }
            return azureBlobTransfer.GetOrSetConfig(prop);
          case 9:
            if (googleDriveTransfer == null) {
              GoogleDriveTransferEvents internalObject = new GoogleDriveTransferEvents(this);
              googleDriveTransfer = new GoogleDriveTransfer(internalObject, this.ownerArg, this);
              internalObject.setObject(googleDriveTransfer);
            }
            return googleDriveTransfer.GetOrSetConfig(prop);
          case 10:
            if (b2Transfer == null) {
              B2TransferEvents internalObject = new B2TransferEvents(this);
              b2Transfer = new B2Transfer(internalObject, this.ownerArg, this);
              internalObject.setObject(b2Transfer);
            }
            return b2Transfer.GetOrSetConfig(prop);
          case 13:
            if (sftpTransfer == null) {
              SftpTransferEvents internalObject = new SftpTransferEvents(this);
              sftpTransfer = new SftpTransfer(internalObject, this.ownerArg, this);
              internalObject.setObject(sftpTransfer);
            }
            return sftpTransfer.GetOrSetConfig(prop);
          case 14:
            if (webDavTransfer == null) {
              WebDavTransferEvents internalObject = new WebDavTransferEvents(this);
              webDavTransfer = new WebDavTransfer(internalObject, this.ownerArg, this);
              internalObject.setObject(webDavTransfer);
            }
            return webDavTransfer.GetOrSetConfig(prop);
          case 4:
            if (oceanTransfer == null) {
              DigitalOceanTransferEvents internalObject = new DigitalOceanTransferEvents(this);
              oceanTransfer = new DigitalOceanTransfer(internalObject, this.ownerArg, this);
              internalObject.setObject(oceanTransfer);
            }
            return oceanTransfer.GetOrSetConfig(prop);
          case 7:
            if (httpTransfer == null) {
              HttpTransferEvents internalObject = new HttpTransferEvents(this);
              httpTransfer = new HttpTransfer(internalObject, this.ownerArg);
              internalObject.setObject(httpTransfer);
            }
            return httpTransfer.GetOrSetConfig(prop);
        }
        return base.GetOrSetConfig(prop);
      }
    }

    /// <summary>
    /// Each public operation only passes a numeric action code and an argument to DoAction.
    /// DoAction does the busy check, the provider setup and the dispatch to the handler for that
    /// code.
    /// </summary>
    public void Download(string remoteFile) {
      this.DoAction(6, remoteFile);
    }

    public void Delete() {
      this.DoAction(4, "");
    }

    /// <summary>
    /// Resets only the selected provider's object, and only if that object has been built. Objects
    /// for other providers and this client's own settings are left unchanged.
    /// </summary>
    public override void Reset() {
      switch (mServiceProvider) {
        case 0:
          if (ftpTransfer != null) ftpTransfer.Reset();
          break;
        case 6:
          if (amazonS3Transfer != null) amazonS3Transfer.Reset();
          break;
        case 11:
          if (azureBlobTransferV2 != null) azureBlobTransferV2.Reset();
          break;
        case 12:
          if (azureFileTransfer != null) azureFileTransfer.Reset();
          break;
        case 1:
          if (backblazeTransfer != null) backblazeTransfer.Reset();
          break;
        case 8:
          if (digitalOceanTransfer != null) digitalOceanTransfer.Reset();
          break;
        case 2:
          if (s3Transfer != null) s3Transfer.Reset();
          break;
        case 3:
          if (azureBlobTransfer != null) azureBlobTransfer.Reset();
          break;
        case 9:
          if (googleDriveTransfer != null) googleDriveTransfer.Reset();
          break;
        case 10:
          if (b2Transfer != null) b2Transfer.Reset();
          break;
        case 13:
          if (sftpTransfer != null) sftpTransfer.Reset();
          break;
        case 14:
          if (webDavTransfer != null) webDavTransfer.Reset();
          break;
        case 4:
          if (oceanTransfer != null) oceanTransfer.Reset();
          break;
        case 7:
          if (httpTransfer != null) httpTransfer.Reset();
          break;
      }
    }

    /// <summary>
    /// Results are delivered through OnDirList, which fills FileList and forwards DirList events.
    /// </summary>
    public void ListDirectory() {
      this.DoAction(ACTION_DIR_LIST, "");
    }

    public void Upload(string remotePath) {
      this.DoAction(1, remotePath);
    }

    public void Rename(string remoteDir) {
      this.DoAction(2, remoteDir);
    }

    public void renameFile(string newRemoteFile) {
      this.DoAction(5, newRemoteFile);
    }

    public void SetLocalStream(Stream2 value) {
      // A non-null stream clears the local file name. DownloadFile's check against overwriting an
      // existing file then no longer applies. Passing null does not restore the old name.
      mLocalStream = value;
      if (value != null)
        setLocalFile("");
    }

    public void SetRemoteStream(Stream2 value) {
      // A non-null stream clears the local file name, leaving the stream as the only upload
      // source.
      mRemoteStream = value;
      if (value != null)
        setLocalFile("");
    }

    public void CreateDirectory() {
      this.DoAction(3, "");
    }

    //internal methods

    void DoAction(int action, string arg) {
      // The busy check sits outside the try block. A rejected second call therefore never reaches
      // the finally block, and the running action's mLastAction is left intact.
      CheckIfBusy();
      mLastAction = action;

      try {
        // SetupState creates the provider if needed and pushes every local setting into it, so
        // changes made since the last call take effect for this action. If it throws, the finally
        // block below still clears mLastAction.
        SetupState();

        // The switch reads mLastAction rather than the parameter. mLastAction stays set while the
        // handler runs, so OnDirList can tell a listing apart from other actions. A code with no
        // case here does nothing after SetupState.
        switch (mLastAction) {
          case 6:
            DeleteRemoteFile(arg);
            break;
          case 4:
            DownloadFile();
            break;
          case 7:
            ListRemoteDirectory();
            break;
          case 1:
            MakeRemoteDirectory(arg);
            break;
          case 2:
            RemoveRemoteDirectory(arg);
            break;
          case 5:
            RenameRemoteFile(arg);
            break;
          case 3:
            UploadFile();
            break;
        }
      }
      finally {
        // Ensure that the LastAction is ACTION_NONE, even if there was an error.
        mLastAction = ACTION_NONE;
      }
    }

    // Sets up the state of the provider so that it is synchronized with the local settings.
    void SetupState() {
      // Every branch follows the same order. It creates the object if needed, updates the
      // firewall, proxy, certificates and connection mode, reads back the server certificate, then
      // sets credentials, timeout, encryption values, overwrite, local host, local file and start
      // byte. Which credential values are passed differs from branch to branch, so check each
      // branch separately before changing one.
      switch (mServiceProvider) {
        case 0:
          if (ftpTransfer == null) {
            FtpTransferEvents internalObject = new FtpTransferEvents(this);
            ftpTransfer = new FtpTransfer(internalObject, this.ownerArg);
            internalObject.setObject(ftpTransfer);
          }
          // The firewall comes first. Applying it may disconnect the provider, and that must
          // happen before the other settings are pushed.
          UpdateFirewall(ftpTransfer);
          ftpTransfer.setProxy(mProxy);
          ftpTransfer.setClientCertificate(mClientCertificate);
          ftpTransfer.setConnectionSettings(mConnectionSettings);
          ftpTransfer.setConnectionMode(mConnectionMode);
          // The certificate is read before the handler connects, so it comes from the provider's
          // state after its previous action.
          mServerCertificate = ftpTransfer.getServerCertificate();
          ftpTransfer.setClientId(mTransferOptions.ClientIdValue());
          ftpTransfer.setRealm(mTransferOptions.RealmValue());
          ftpTransfer.setTimeout(mTimeout);
          ftpTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          ftpTransfer.setEncryptionIV(mEncryptionIV.getValue());
          ftpTransfer.setEncryptionKey(mEncryptionKey.getValue());
          ftpTransfer.setOverwrite(mOverwrite);
          UpdateLocalHost(ftpTransfer);
          ftpTransfer.setLocalFile(mLocalFile);
          ftpTransfer.setStartByte(mStartByte);
          // Called last in each branch, after every explicit setter, with this client's collected
          // config settings.
          ftpTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 6:
          if (amazonS3Transfer == null) {
            AmazonS3TransferEvents internalObject = new AmazonS3TransferEvents(this);
            amazonS3Transfer = new AmazonS3Transfer(internalObject, this.ownerArg);
            internalObject.setObject(amazonS3Transfer);
          }
          UpdateFirewall(amazonS3Transfer);
          amazonS3Transfer.setProxy(mProxy);
          amazonS3Transfer.setClientCertificate(mClientCertificate);
          amazonS3Transfer.setConnectionSettings(mConnectionSettings);
          amazonS3Transfer.setConnectionMode(mConnectionMode);
          mServerCertificate = amazonS3Transfer.getServerCertificate();
          amazonS3Transfer.setClientId(mTransferOptions.ClientIdValue());
          amazonS3Transfer.setClientSecret(mTransferOptions.ClientSecretValue());
          amazonS3Transfer.setTimeout(mTimeout);
          amazonS3Transfer.setEncryptionPassword(mEncryptionPassword.getValue());
          amazonS3Transfer.setEncryptionIV(mEncryptionIV.getValue());
          amazonS3Transfer.setEncryptionKey(mEncryptionKey.getValue());
          amazonS3Transfer.setOverwrite(mOverwrite);
          UpdateLocalHost(amazonS3Transfer);
          amazonS3Transfer.setLocalFile(mLocalFile);
          // The extra headers are set to empty on every action for this provider.
          amazonS3Transfer.setExtraHeaders("");
          amazonS3Transfer.setStartByte(mStartByte);
          amazonS3Transfer.applyConfigSettings(GetConfigSettings());
          break;
        case 11:
          if (azureBlobTransferV2 == null) {
            AzureBlobTransferV2Events internalObject = new AzureBlobTransferV2Events(this);
            azureBlobTransferV2 = new AzureBlobTransferV2(internalObject, this.ownerArg);
            internalObject.setObject(azureBlobTransferV2);
          }
          UpdateFirewall(azureBlobTransferV2);
          azureBlobTransferV2.setProxy(mProxy);
          azureBlobTransferV2.setClientCertificate(mClientCertificate);
          azureBlobTransferV2.setConnectionSettings(mConnectionSettings);
          azureBlobTransferV2.setConnectionMode(mConnectionMode);
          mServerCertificate = azureBlobTransferV2.getServerCertificate();
          azureBlobTransferV2.setClientId(mTransferOptions.ClientIdValue());
          azureBlobTransferV2.setClientSecret(mTransferOptions.ClientSecretValue());
          azureBlobTransferV2.setTimeout(mTimeout);
          azureBlobTransferV2.setEncryptionPassword(mEncryptionPassword.getValue());
          azureBlobTransferV2.setEncryptionIV(mEncryptionIV.getValue());
          azureBlobTransferV2.setEncryptionKey(mEncryptionKey.getValue());
          azureBlobTransferV2.setOverwrite(mOverwrite);
          UpdateLocalHost(azureBlobTransferV2);
          azureBlobTransferV2.setLocalFile(mLocalFile);
          azureBlobTransferV2.setStartByte(mStartByte);
          azureBlobTransferV2.applyConfigSettings(GetConfigSettings());
          break;
        case 12:
          if (azureFileTransfer == null) {
            AzureFileTransferEvents internalObject = new AzureFileTransferEvents(this);
            azureFileTransfer = new AzureFileTransfer(internalObject, this.ownerArg);
            internalObject.setObject(azureFileTransfer);
          }
          UpdateFirewall(azureFileTransfer);
          azureFileTransfer.setProxy(mProxy);
          azureFileTransfer.setClientCertificate(mClientCertificate);
          azureFileTransfer.setConnectionSettings(mConnectionSettings);
          azureFileTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = azureFileTransfer.getServerCertificate();
          azureFileTransfer.SetApplicationKeyId(mTransferOptions.ScopeValue());
          azureFileTransfer.SetApplicationKey(mTransferOptions.RedirectUriValue());
          azureFileTransfer.setTimeout(mTimeout);
          azureFileTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          azureFileTransfer.setEncryptionIV(mEncryptionIV.getValue());
          azureFileTransfer.setEncryptionKey(mEncryptionKey.getValue());
          azureFileTransfer.setOverwrite(mOverwrite);
          azureFileTransfer.setLocalFile(mLocalFile);
          UpdateLocalHost(azureFileTransfer);
          azureFileTransfer.setStartByte(mStartByte);
          azureFileTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 1:
          if (backblazeTransfer == null) {
            BackblazeTransferEvents internalObject = new BackblazeTransferEvents(this);
            backblazeTransfer = new BackblazeTransfer(internalObject, this.ownerArg);
            internalObject.setObject(backblazeTransfer);
          }
          UpdateFirewall(backblazeTransfer);
          backblazeTransfer.setProxy(mProxy);
          backblazeTransfer.setClientCertificate(mClientCertificate);
          backblazeTransfer.setConnectionSettings(mConnectionSettings);
          backblazeTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = backblazeTransfer.getServerCertificate();
          backblazeTransfer.setAuthorization(mAuthorization.getValue());
          backblazeTransfer.setTimeout(mTimeout);
          backblazeTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          backblazeTransfer.setEncryptionIV(mEncryptionIV.getValue());
          backblazeTransfer.setEncryptionKey(mEncryptionKey.getValue());
          backblazeTransfer.setOverwrite(mOverwrite);
          backblazeTransfer.setLocalFile(mLocalFile);
          UpdateLocalHost(backblazeTransfer);
          backblazeTransfer.setStartByte(mStartByte);
          backblazeTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 8:
          if (digitalOceanTransfer == null) {
            DigitalOceanSpacesTransferEvents internalObject = new DigitalOceanSpacesTransferEvents(this);
            digitalOceanTransfer = new DigitalOceanSpacesTransfer(internalObject, this.ownerArg);
            internalObject.setObject(digitalOceanTransfer);
          }
          UpdateFirewall(digitalOceanTransfer);
          digitalOceanTransfer.setProxy(mProxy);
          digitalOceanTransfer.setClientCertificate(mClientCertificate);
          digitalOceanTransfer.setConnectionSettings(mConnectionSettings);
          digitalOceanTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = digitalOceanTransfer.getServerCertificate();
          digitalOceanTransfer.setClientId(mTransferOptions.ClientIdValue());
          digitalOceanTransfer.setRealm(mTransferOptions.RealmValue());
          digitalOceanTransfer.setTimeout(mTimeout);
          digitalOceanTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          digitalOceanTransfer.setEncryptionIV(mEncryptionIV.getValue());
          digitalOceanTransfer.setEncryptionKey(mEncryptionKey.getValue());
          digitalOceanTransfer.setOverwrite(mOverwrite);
          UpdateLocalHost(digitalOceanTransfer);
          digitalOceanTransfer.setLocalFile(mLocalFile);
          digitalOceanTransfer.setStartByte(mStartByte);
          digitalOceanTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 2:
          if (s3Transfer == null) {
            S3TransferEvents internalObject = new S3TransferEvents(this);
            s3Transfer = new S3Transfer(internalObject, this.ownerArg, this);
            internalObject.setObject(s3Transfer);
          }
          UpdateFirewall(s3Transfer);
          s3Transfer.setProxy(mProxy);
          s3Transfer.setClientCertificate(mClientCertificate);
          s3Transfer.setConnectionSettings(mConnectionSettings);
          s3Transfer.setConnectionMode(mConnectionMode);
          mServerCertificate = s3Transfer.getServerCertificate();
          s3Transfer.setAuthorization(mAuthorization.getValue());
          s3Transfer.setTimeout(mTimeout);
          s3Transfer.setEncryptionPassword(mEncryptionPassword.getValue());
          s3Transfer.setEncryptionIV(mEncryptionIV.getValue());
          s3Transfer.setEncryptionKey(mEncryptionKey.getValue());
          s3Transfer.setLocalFile(mLocalFile);
          UpdateLocalHost(s3Transfer);
          s3Transfer.setOverwrite(mOverwrite);
          s3Transfer.setStartByte(mStartByte);
          s3Transfer.applyConfigSettings(GetConfigSettings());
          break;
        case 3:
          if (azureBlobTransfer == null) {
            AzureBlobTransferEvents internalObject = new AzureBlobTransferEvents(this);
            azureBlobTransfer = new AzureBlobTransfer(internalObject, this.ownerArg, this);
            internalObject.setObject(azureBlobTransfer);
          }
          UpdateFirewall(azureBlobTransfer);
          azureBlobTransfer.setProxy(mProxy);
          azureBlobTransfer.setClientCertificate(mClientCertificate);
          azureBlobTransfer.setConnectionSettings(mConnectionSettings);
          azureBlobTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = azureBlobTransfer.getServerCertificate();
          azureBlobTransfer.setAuthorization(mAuthorization.getValue());
          azureBlobTransfer.setTimeout(mTimeout);
          azureBlobTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          azureBlobTransfer.setEncryptionIV(mEncryptionIV.getValue());
          azureBlobTransfer.setEncryptionKey(mEncryptionKey.getValue());
          azureBlobTransfer.setLocalFile(mLocalFile);
          UpdateLocalHost(azureBlobTransfer);
          azureBlobTransfer.setOverwrite(mOverwrite);
          azureBlobTransfer.setStartByte(mStartByte);
          azureBlobTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 9:
          if (googleDriveTransfer == null) {
            GoogleDriveTransferEvents internalObject = new GoogleDriveTransferEvents(this);
            googleDriveTransfer = new GoogleDriveTransfer(internalObject, this.ownerArg, this);
            internalObject.setObject(googleDriveTransfer);
          }
          UpdateFirewall(googleDriveTransfer);
          googleDriveTransfer.setProxy(mProxy);
          googleDriveTransfer.setClientCertificate(mClientCertificate);
          googleDriveTransfer.setConnectionSettings(mConnectionSettings);
          googleDriveTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = googleDriveTransfer.getServerCertificate();
          googleDriveTransfer.setClientId(mTransferOptions.ClientIdValue());
          googleDriveTransfer.setAuthorization(mAuthorization.getValue());
          googleDriveTransfer.setRealm(mTransferOptions.RealmValue());
          googleDriveTransfer.setTimeout(mTimeout);
          googleDriveTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          googleDriveTransfer.setEncryptionIV(mEncryptionIV.getValue());
          googleDriveTransfer.setEncryptionKey(mEncryptionKey.getValue());
          googleDriveTransfer.setOverwrite(mOverwrite);
          UpdateLocalHost(googleDriveTransfer);
          googleDriveTransfer.setLocalFile(mLocalFile);
          googleDriveTransfer.setPassword(mTransferOptions.PasswordValue());
          googleDriveTransfer.setStartByte(mStartByte);
          googleDriveTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 10:
          if (b2Transfer == null) {
            B2TransferEvents internalObject = new B2TransferEvents(this);
            b2Transfer = new B2Transfer(internalObject, this.ownerArg, this);
            internalObject.setObject(b2Transfer);
          }
          UpdateFirewall(b2Transfer);
          b2Transfer.setProxy(mProxy);
          b2Transfer.setClientCertificate(mClientCertificate);
          b2Transfer.setConnectionSettings(mConnectionSettings);
          b2Transfer.setConnectionMode(mConnectionMode);
          mServerCertificate = b2Transfer.getServerCertificate();
          b2Transfer.SetAuthMechanism(mTransferOptions.AuthMechanismValue());
          b2Transfer.SetDelegationToken(mAuthorization.getValue());
          b2Transfer.setTimeout(mTimeout);
          b2Transfer.setEncryptionPassword(mEncryptionPassword.getValue());
          b2Transfer.setEncryptionIV(mEncryptionIV.getValue());
          b2Transfer.setEncryptionKey(mEncryptionKey.getValue());
          b2Transfer.setOverwrite(mOverwrite);
          UpdateLocalHost(b2Transfer);
          b2Transfer.setLocalFile(mLocalFile);
          b2Transfer.SetPassword(mTransferOptions.UsernameValue());
          b2Transfer.setStartByte(mStartByte);
          b2Transfer.SetBasePath(mTransferOptions.AudienceValue());
          b2Transfer.SetUserName(mTransferOptions.IssuerValue());
          b2Transfer.applyConfigSettings(GetConfigSettings());
          break;
        case 13:
          if (sftpTransfer == null) {
            SftpTransferEvents internalObject = new SftpTransferEvents(this);
            sftpTransfer = new SftpTransfer(internalObject, this.ownerArg, this);
            internalObject.setObject(sftpTransfer);
          }
          UpdateFirewall(sftpTransfer);
          sftpTransfer.setProxy(mProxy);
          sftpTransfer.setClientCertificate(mClientCertificate);
          sftpTransfer.setConnectionSettings(mConnectionSettings);
          sftpTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = sftpTransfer.getServerCertificate();
          sftpTransfer.setClientId(mTransferOptions.ClientIdValue());
          sftpTransfer.setRealm(mTransferOptions.RealmValue());
          sftpTransfer.setTimeout(mTimeout);
          sftpTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          sftpTransfer.setEncryptionIV(mEncryptionIV.getValue());
          sftpTransfer.setEncryptionKey(mEncryptionKey.getValue());
          sftpTransfer.setOverwrite(mOverwrite);
          UpdateLocalHost(sftpTransfer);
          sftpTransfer.setLocalFile(mLocalFile);
          sftpTransfer.setStartByte(mStartByte);
          sftpTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 14:
          if (webDavTransfer == null) {
            WebDavTransferEvents internalObject = new WebDavTransferEvents(this);
            webDavTransfer = new WebDavTransfer(internalObject, this.ownerArg, this);
            internalObject.setObject(webDavTransfer);
          }
          UpdateFirewall(webDavTransfer);
          webDavTransfer.setProxy(mProxy);
          webDavTransfer.setClientCertificate(mClientCertificate);
          webDavTransfer.setConnectionSettings(mConnectionSettings);
          webDavTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = webDavTransfer.getServerCertificate();
          webDavTransfer.setClientId(mTransferOptions.ClientIdValue());
          webDavTransfer.setRealm(mTransferOptions.RealmValue());
          webDavTransfer.setTimeout(mTimeout);
          webDavTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          webDavTransfer.setEncryptionIV(mEncryptionIV.getValue());
          webDavTransfer.setEncryptionKey(mEncryptionKey.getValue());
          webDavTransfer.setOverwrite(mOverwrite);
          UpdateLocalHost(webDavTransfer);
          webDavTransfer.setLocalFile(mLocalFile);
          webDavTransfer.setStartByte(mStartByte);
          webDavTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 4:
          if (oceanTransfer == null) {
            DigitalOceanTransferEvents internalObject = new DigitalOceanTransferEvents(this);
            oceanTransfer = new DigitalOceanTransfer(internalObject, this.ownerArg, this);
            internalObject.setObject(oceanTransfer);
          }
          UpdateFirewall(oceanTransfer);
          oceanTransfer.setProxy(mProxy);
          oceanTransfer.setClientCertificate(mClientCertificate);
          oceanTransfer.setConnectionSettings(mConnectionSettings);
          oceanTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = oceanTransfer.getServerCertificate();
          oceanTransfer.setAuthorization(mAuthorization.getValue());
          oceanTransfer.setTimeout(mTimeout);
          oceanTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          oceanTransfer.setEncryptionIV(mEncryptionIV.getValue());
          oceanTransfer.setEncryptionKey(mEncryptionKey.getValue());
          oceanTransfer.setLocalFile(mLocalFile);
          UpdateLocalHost(oceanTransfer);
          oceanTransfer.setOverwrite(mOverwrite);
          oceanTransfer.setStartByte(mStartByte);
          oceanTransfer.applyConfigSettings(GetConfigSettings());
          break;
        case 7:
          if (httpTransfer == null) {
            HttpTransferEvents internalObject = new HttpTransferEvents(this);
            httpTransfer = new HttpTransfer(internalObject, this.ownerArg);
            internalObject.setObject(httpTransfer);
          }
          UpdateFirewall(httpTransfer);
          httpTransfer.setProxy(mProxy);
          httpTransfer.setClientCertificate(mClientCertificate);
          httpTransfer.setConnectionSettings(mConnectionSettings);
          httpTransfer.setConnectionMode(mConnectionMode);
          mServerCertificate = httpTransfer.getServerCertificate();
          httpTransfer.setClientId(mTransferOptions.ClientIdValue());
          httpTransfer.setRealm(mTransferOptions.RealmValue());
          httpTransfer.setTimeout(mTimeout);
          httpTransfer.setEncryptionPassword(mEncryptionPassword.getValue());
          httpTransfer.setEncryptionIV(mEncryptionIV.getValue());
          httpTransfer.setEncryptionKey(mEncryptionKey.getValue());
          httpTransfer.setOverwrite(mOverwrite);
          UpdateLocalHost(httpTransfer);
          httpTransfer.setLocalFile(mLocalFile);
          httpTransfer.setStartByte(mStartByte);
          httpTransfer.applyConfigSettings(GetConfigSettings());
          break;
        default:
          throw new ServiceException(601, "The specified ServiceProvider is not supported.");
      }
    }

    /// <summary>
    /// AutoDetect is copied onto the provider's firewall before the comparison, so a difference in
    /// that flag alone never calls setFirewall. When the settings already match, the method returns
    /// without risking a disconnect.
    /// </summary>
    void UpdateFirewall(IAuthorizer provider) {
      provider.getFirewall().setAutoDetect(mFirewall.getAutoDetect());
      if (provider.getFirewall().Equals(mFirewall)) return;
      try {
        provider.setFirewall(mFirewall);
      } catch (ServiceException e) {
        // Code 211 is handled as a refusal to change the firewall while connected. The method logs
        // the change, disconnects the provider and applies the firewall a second time.
        if (e.getCode() == 211) {
          // Firewall changed.  Disconnect and apply it again.
          FireLog(1, "Firewall changed, disconnect the current connection", "Info");
          provider.disconnect();
          provider.setFirewall(mFirewall);
        }
      }
    }

    /// <summary>
    /// Follows the same pattern as UpdateFirewall. An unchanged local host is skipped. On code 211
    /// the method logs, disconnects and sets the local host again.
    /// </summary>
    void UpdateLocalHost(IAuthorizer provider) {
      if (provider.localHost.Equals(mLocalHost.getValue())) return;
      try {
        provider.setLocalHost(mLocalHost.getValue());
      } catch (ServiceException e) {
        if (e.getCode() == 211) {
          FireLog(1, "LocalHost changed, disconnect the current connection", "Info");
          provider.disconnect();
          provider.setLocalHost(mLocalHost.getValue());
        }
      }
    }

    /// <summary>
    /// Resolves the argument against the current directory. The bucket-style branches (0, 8 and 7)
    /// split the result into bucket and key, require a non-empty bucket (604), select the bucket
    /// and delete the key. The other branches pass the whole resolved path to the provider.
    /// </summary>
    void DeleteRemoteFile(string remoteFile) {
      TextBuffer path = new TextBuffer();
      ValidatePath(remoteFile, mCurrentDirectory.getValue(), path);
      switch (mServiceProvider) {
        case 0:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          // The true argument asks for the bucket/key form of the split. The directory-creating
          // and uploading branches that need a parent folder and a name pass false instead.
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          ValidatePath(bucket);
          ftpTransfer.setBucket(bucket.getValue());
          ftpTransfer.deleteObject(key.getValue());
          break;
        case 6:
          amazonS3Transfer.deleteFile(path.getValue());
          break;
        case 11:
          azureBlobTransferV2.deleteFile(path.getValue());
          break;
        case 12:
          azureFileTransfer.deleteFile(path.getValue());
          break;
        case 1:
          backblazeTransfer.deleteFile(path.getValue());
          break;
        case 8:
          TextBuffer bucket1 = new TextBuffer();
          TextBuffer key1 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket1, key1, true);
          ValidatePath(bucket1);
          digitalOceanTransfer.setBucket(bucket1.getValue());
          digitalOceanTransfer.deleteObject(key1.getValue());
          break;
        case 2:
          s3Transfer.deleteFile(path.getValue());
          break;
        case 3:
          azureBlobTransfer.deleteFile(path.getValue());
          break;
        case 9:
          googleDriveTransfer.deleteFile(path.getValue());
          break;
        case 10:
          b2Transfer.deleteFile(path.getValue());
          break;
        case 13:
          sftpTransfer.deleteFile(path.getValue());
          break;
        case 14:
          webDavTransfer.deleteFile(path.getValue());
          break;
        case 4:
          oceanTransfer.deleteFile(path.getValue());
          break;
        case 7:
          TextBuffer bucket2 = new TextBuffer();
          TextBuffer key2 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket2, key2, true);
          ValidatePath(bucket2);
          httpTransfer.setBucket(bucket2.getValue());
          httpTransfer.deleteObject(key2.getValue());
          break;
      }
    }

    /// <summary>
    /// All argument checks run before path resolution and before any provider call, so a failed
    /// check leaves the provider untouched.
    /// </summary>
    void DownloadFile() {
      TextBuffer path = new TextBuffer();

      if (mRemotePath.getLength() == 0)
        throw new ServiceException(604, "Please specify a remote file for download.");
      // An empty local file name is allowed when a local stream is set, or when
      // AllowTransferEventOnly is on and data arrives only through Transfer events.
      if (!mAllowTransferEventOnly && mLocalFile.getLength() == 0 && mLocalStream == null)
        throw new ServiceException(611, "Please specify a local file for download");
      // With StartByte 0, an existing LocalFile and Overwrite false, the call throws 608. After
      // SetLocalStream the name is empty, so this check is skipped.
      if (mStartByte == 0L && mLocalFile.getLength() > 0 && FileExists(mLocalFile) && !mOverwrite)
        throw new ServiceException(608, "LocalFile already exists and Overwrite is False.");
      // A nonzero StartByte with no encryption password, key or IV requires the local file to
      // exist already. If any encryption value is set, this check is skipped.
      if (mStartByte > 0L && mEncryptionPassword.getLength() == 0 && mEncryptionKey.getLength() == 0 && mEncryptionIV.getLength() == 0 && !FileExists(mLocalFile))
        throw new ServiceException(611, "Local file does not exist and StartByte > 0.");

      ValidatePath(mRemotePath.getValue(), mCurrentDirectory.getValue(), path);

      switch (mServiceProvider) {
        case 0:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          // The stream is set before the bucket checks. The provider therefore holds the current
          // stream, or null, even when ValidatePath then throws for an empty bucket.
          ftpTransfer.setLocalStream(mLocalStream);
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          ValidatePath(bucket);
          ftpTransfer.setBucket(bucket.getValue());
          ftpTransfer.getObject(key.getValue());
          break;
        case 6:
          amazonS3Transfer.setLocalStream(mLocalStream);
          amazonS3Transfer.downloadFile(path.getValue());
          break;
        case 11:
          azureBlobTransferV2.setLocalStream(mLocalStream);
          azureBlobTransferV2.downloadFile(path.getValue());
          break;
        case 12:
          azureFileTransfer.setLocalStream(mLocalStream);
          azureFileTransfer.downloadFile(path.getValue());
          break;
        case 1:
          backblazeTransfer.setLocalStream(mLocalStream);
          backblazeTransfer.downloadFile(path.getValue());
          break;
        case 8:
          TextBuffer bucket1 = new TextBuffer();
          TextBuffer key1 = new TextBuffer();
          digitalOceanTransfer.setLocalStream(mLocalStream);
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket1, key1, true);
          ValidatePath(bucket1);
          digitalOceanTransfer.setBucket(bucket1.getValue());
          digitalOceanTransfer.getObject(key1.getValue());
          break;
        case 2:
          s3Transfer.setLocalStream(mLocalStream);
          s3Transfer.downloadFile(path.getValue());
          break;
        case 3:
          azureBlobTransfer.setLocalStream(mLocalStream);
          azureBlobTransfer.downloadFile(path.getValue());
          break;
        case 9:
          googleDriveTransfer.setLocalStream(mLocalStream);
          googleDriveTransfer.downloadFile(path.getValue());
          break;
        case 10:
          b2Transfer.setLocalStream(mLocalStream);
          b2Transfer.downloadFile(path.getValue());
          break;
        case 13:
          sftpTransfer.setLocalStream(mLocalStream);
          sftpTransfer.downloadFile(path.getValue());
          break;
        case 14:
          webDavTransfer.setLocalStream(mLocalStream);
          webDavTransfer.downloadFile(path.getValue());
          break;
        case 4:
          oceanTransfer.setLocalStream(mLocalStream);
          oceanTransfer.downloadFile(path.getValue());
          break;
        case 7:
          TextBuffer bucket2 = new TextBuffer();
          TextBuffer key2 = new TextBuffer();
          httpTransfer.setLocalStream(mLocalStream);
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket2, key2, true);
          ValidatePath(bucket2);
          httpTransfer.setBucket(bucket2.getValue());
          httpTransfer.getObject(key2.getValue());
          break;
      }
    }

    /// <summary>
    /// Lists the current directory, not mRemotePath. mRemotePath only filters names afterwards in
    /// OnDirList. Clearing the list first ensures a failed listing never leaves stale entries.
    /// </summary>
    void ListRemoteDirectory() {
      TextBuffer path = new TextBuffer();
      mFileList.Clear();

      path.append(mCurrentDirectory.getValue());
      switch (mServiceProvider) {
        case 0:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          // An empty bucket means the current directory is the root. For these providers the root
          // holds the buckets themselves, so they are listed instead of objects.
          if (bucket.getLength() == 0) {
            ftpTransfer.listBuckets();
          } else {
            ftpTransfer.setBucket(bucket.getValue());
            // Without a delimiter the provider returns every key under the prefix.
            // RecursiveDirList therefore gives a flat listing of all nested objects.
            if (!recursiveDirList)
              ftpTransfer.setDelimiter("/");
            if (key.getLength() > 0) {
              // The trailing "/" limits the prefix to one folder. Key "2020" becomes "2020/", so
              // keys such as "2020-old/x" do not match, although a bare "2020" prefix would match
              // them.
              if (!key.endsWith("/")) {
                key.append("/");
              }
              ftpTransfer.setPrefix(key.getValue());
              ftpTransfer.setRestrictToFolder(true);
            }
            try {
              // Each listObjects call reports its entries through OnDirList. The loop repeats
              // while the provider returns a non-empty next marker, so every page is collected.
              do {
                ftpTransfer.listObjects();
              } while (TextLength(ftpTransfer.getNextMarker()) > 0);
            }
            finally {
              // Prefix, folder restriction and delimiter are cleared even when a page fails, so
              // later calls on the same object, such as RemoveRemoteDirectory's listObjects, are
              // not filtered by this listing.
              ftpTransfer.setPrefix("");
              ftpTransfer.setRestrictToFolder(false);
              ftpTransfer.setDelimiter("");
            }
          }
          break;
        case 6:
          amazonS3Transfer.listDirectory(path.getValue(), recursiveDirList);
          break;
        case 11:
          azureBlobTransferV2.listDirectory(path.getValue());
          break;
        case 12:
          azureFileTransfer.listDirectory(path.getValue(), recursiveDirList);
          break;
        case 1:
          backblazeTransfer.listDirectory(path.getValue());
          break;
        case 8:
          TextBuffer bucket1 = new TextBuffer();
          TextBuffer key1 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket1, key1, true);
          if (bucket1.getLength() == 0) {
            digitalOceanTransfer.listBuckets();
          } else {
            digitalOceanTransfer.setBucket(bucket1.getValue());
            if (!recursiveDirList)
              digitalOceanTransfer.setDelimiter("/");
            if (key1.getLength() > 0) {
              if (!key1.endsWith("/")) {
                key1.append("/");
              }
              digitalOceanTransfer.setPrefix(key1.getValue());
              digitalOceanTransfer.setRestrictToFolder(true);
            }
            try {
              do {
                digitalOceanTransfer.listObjects();
              } while (TextLength(digitalOceanTransfer.getNextMarker()) > 0);
            }
            finally {
              digitalOceanTransfer.setPrefix("");
              digitalOceanTransfer.setRestrictToFolder(false);
              digitalOceanTransfer.setDelimiter("");
            }
          }
          break;
        case 2:
          s3Transfer.listDirectory(path.getValue());
          break;
        case 3:
          azureBlobTransfer.listDirectory(path.getValue());
          break;
        case 9:
          googleDriveTransfer.listDirectory(path.getValue(), recursiveDirList);
          break;
        case 10:
          b2Transfer.listDirectory(path.getValue());
          break;
        case 13:
          sftpTransfer.listDirectory(path.getValue(), recursiveDirList);
          break;
        case 14:
          webDavTransfer.listDirectory(path.getValue(), recursiveDirList);
          break;
        case 4:
          oceanTransfer.listDirectory(path.getValue());
          break;
        case 7:
          TextBuffer bucket2 = new TextBuffer();
          TextBuffer key2 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket2, key2, true);
          if (bucket2.getLength() == 0) {
            httpTransfer.listBuckets();
          } else {
            httpTransfer.setBucket(bucket2.getValue());
            if (!recursiveDirList)
              httpTransfer.setDelimiter("/");
            if (key2.getLength() > 0) {
              if (!key2.endsWith("/")) {
                key2.append("/");
              }
              httpTransfer.setPrefix(key2.getValue());
              httpTransfer.setRestrictToFolder(true);
            }
            try {
              do {
                httpTransfer.listObjects();
              } while (TextLength(httpTransfer.getNextMarker()) > 0);
            }
            finally {
              httpTransfer.setPrefix("");
              httpTransfer.setRestrictToFolder(false);
              httpTransfer.setDelimiter("");
            }
          }
          break;
      }
    }

    /// <summary>
    /// For bucket-style branches, an empty key creates the bucket itself. Otherwise a key ending in
    /// "/" is put as the folder. Branches 1, 3 and 4 split the path with false into a parent and a
    /// folder name. The remaining branches pass the whole resolved path.
    /// </summary>
    void MakeRemoteDirectory(string remoteDir) {
      TextBuffer path = new TextBuffer();
      ValidatePath(remoteDir, mCurrentDirectory.getValue(), path);
      switch (mServiceProvider) {
        case 0:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          ftpTransfer.setBucket(bucket.getValue());
          if (key.getLength() == 0) {
            ftpTransfer.createBucket();
          } else {
            if (!key.endsWith("/")) {
              key.append("/");
            }
            ftpTransfer.putObject(key.getValue());
          }
          break;
        case 6:
          amazonS3Transfer.createFolder(path.getValue());
          break;
        case 11:
          azureBlobTransferV2.createFolder(path.getValue());
          break;
        case 12:
          azureFileTransfer.createFolder(path.getValue());
          break;
        case 1:
          TextBuffer parentDir = new TextBuffer();
          TextBuffer folderName = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), parentDir, folderName, false);
          backblazeTransfer.createFolder(parentDir.getValue(), folderName.getValue());
          break;
        case 8:
          TextBuffer bucket1 = new TextBuffer();
          TextBuffer key1 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket1, key1, true);
          digitalOceanTransfer.setBucket(bucket1.getValue());
          if (key1.getLength() == 0) {
            digitalOceanTransfer.createBucket();
          } else {
            if (!key1.endsWith("/")) {
              key1.append("/");
            }
            digitalOceanTransfer.putObject(key1.getValue());
          }
          break;
        case 2:
          s3Transfer.createFolder(path.getValue());
          break;
        case 3:
          TextBuffer parentDir1 = new TextBuffer();
          TextBuffer folderName1 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), parentDir1, folderName1, false);
          azureBlobTransfer.createFolder(parentDir1.getValue(), folderName1.getValue());
          break;
        case 9:
          googleDriveTransfer.createFolder(path.getValue());
          break;
        case 10:
          b2Transfer.createFolder(path.getValue());
          break;
        case 13:
          sftpTransfer.createFolder(path.getValue());
          break;
        case 14:
          webDavTransfer.createFolder(path.getValue());
          break;
        case 4:
          TextBuffer parentDir2 = new TextBuffer();
          TextBuffer folderName2 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), parentDir2, folderName2, false);
          oceanTransfer.createFolder(parentDir2.getValue(), folderName2.getValue());
          break;
        case 7:
          TextBuffer bucket2 = new TextBuffer();
          TextBuffer key2 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket2, key2, true);
          httpTransfer.setBucket(bucket2.getValue());
          if (key2.getLength() == 0) {
            httpTransfer.createBucket();
          } else {
            if (!key2.endsWith("/")) {
              key2.append("/");
            }
            httpTransfer.putObject(key2.getValue());
          }
          break;
      }
      // Reached only after the provider call succeeds. The created folder's absolute path becomes
      // mRemotePath, so later operations that read mRemotePath target it.
      mRemotePath.setValue(path.getValue());
    }

    /// <summary>
    /// Resolves the argument like the other handlers. With a bucket and a key, the branches delete
    /// the folder object key plus "/". With an empty key, branches 0 and 8 delete every object
    /// returned by one listObjects call and then the bucket, while branch 7 deletes the bucket
    /// directly.
    /// </summary>
    void RemoveRemoteDirectory(string remoteDir) {
      TextBuffer path = new TextBuffer();
      ValidatePath(remoteDir, mCurrentDirectory.getValue(), path);
      switch (mServiceProvider) {
        case 0:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          ftpTransfer.setBucket(bucket.getValue());
          if (key.getLength() == 0) {
            ftpTransfer.listObjects();
            for (int i = 0; i < ftpTransfer.getObjects().Count; i++) {
              ftpTransfer.deleteObject(((BucketObject)ftpTransfer.getObjects()[i]).getKey());
            }
            ftpTransfer.deleteBucket();
          } else {
            if (!key.endsWith("/")) {
              key.append("/");
            }
            ftpTransfer.deleteObject(key.getValue());
          }
          break;
        case 6:
          amazonS3Transfer.removeDirectory(path.getValue());
          break;
        case 11:
          azureBlobTransferV2.removeDirectory(path.getValue());
          break;
        case 12:
          azureFileTransfer.removeDirectory(path.getValue());
          break;
        case 1:
          backblazeTransfer.removeDirectory(path.getValue());
          break;
        case 8:
          TextBuffer bucket1 = new TextBuffer();
          TextBuffer key1 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket1, key1, true);
          digitalOceanTransfer.setBucket(bucket1.getValue());
          if (key1.getLength() == 0) {
            digitalOceanTransfer.listObjects();
            for (int i = 0; i < digitalOceanTransfer.getObjects().Count; i++) {
              digitalOceanTransfer.deleteObject(((BucketObject)digitalOceanTransfer.getObjects()[i]).getKey());
            }
            digitalOceanTransfer.deleteBucket();
          } else {
            if (!key1.endsWith("/")) {
              key1.append("/");
            }
            digitalOceanTransfer.deleteObject(key1.getValue());
          }
          break;
        case 2:
          s3Transfer.removeDirectory(path.getValue());
          break;
        case 3:
          azureBlobTransfer.removeDirectory(path.getValue());
          break;
        case 9:
          googleDriveTransfer.removeDirectory(path.getValue());
          break;
        case 10:
          b2Transfer.removeDirectory(path.getValue());
          break;
        case 13:
          sftpTransfer.removeDirectory(path.getValue());
          break;
        case 14:
          webDavTransfer.removeDirectory(path.getValue());
          break;
        case 4:
          oceanTransfer.removeDirectory(path.getValue());
          break;
        case 7:
          TextBuffer bucket2 = new TextBuffer();
          TextBuffer key2 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket2, key2, true);
          httpTransfer.setBucket(bucket2.getValue());
          if (key2.getLength() == 0) {
            httpTransfer.deleteBucket();
          } else {
            if (!key2.endsWith("/")) {
              key2.append("/");
            }
            httpTransfer.deleteObject(key2.getValue());
          }
          break;
      }
    }

    /// <summary>
    /// The source is mRemotePath resolved against the current directory. The argument is only the
    /// new name within the same folder.
    /// </summary>
    void RenameRemoteFile(string newRemoteFile) {
      TextBuffer path = new TextBuffer();
      path.setValue(newRemoteFile);

      if (mRemotePath.getLength() == 0)
        throw new ServiceException(604, "Please specify a remote file for rename.");
      // Checked before resolution, so "new.txt" passes and "sub/new.txt" throws 601. The buffer is
      // then cleared and reused for the resolved source path.
      if (path.contains("/"))
        throw new ServiceException(601, "Renaming a file to a different path is not supported.");

      path.clear();
      ValidatePath(mRemotePath.getValue(), mCurrentDirectory.getValue(), path);

      switch (mServiceProvider) {
        case 0:
          // These branches throw 601 after path resolution but before any provider call.
          throw new ServiceException(601, "RenameFile is not supported for AmazonS3.");
        case 6:
          throw new ServiceException(601, "RenameFile is not supported for AzureBlob.");
        case 11:
          throw new ServiceException(601, "RenameFile is not supported for AzureFile.");
        case 12:
          throw new ServiceException(601, "RenameFile is not supported for BackblazeB2.");
        case 1:
          // The provider's file info is reset first, so the rename does not start with details
          // left from an earlier call.
          backblazeTransfer.getFileInfo().reset();
          backblazeTransfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 8:
          throw new ServiceException(601, "RenameFile is not supported for DigitalOcean.");
        case 2:
          s3Transfer.getFileInfo().reset();
          s3Transfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 3:
          azureBlobTransfer.getFileInfo().reset();
          azureBlobTransfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 9:
          googleDriveTransfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 10:
          b2Transfer.getFileInfo().reset();
          b2Transfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 13:
          sftpTransfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 14:
          webDavTransfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 4:
          oceanTransfer.getFileInfo().reset();
          oceanTransfer.renameFile(path.getValue(), newRemoteFile);
          break;
        case 7:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          ValidatePath(bucket);
          httpTransfer.setBucket(bucket.getValue());
          // Only the key part is renamed inside the selected bucket. The new name has no folder
          // part, as checked above.
          httpTransfer.renameObject(key.getValue(), newRemoteFile);
          break;
      }
    }

    /// <summary>
    /// Needs mRemotePath and either a local file name or a remote stream, checked before path
    /// resolution. Every branch sets the provider's start byte to 0. That overrides the value
    /// SetupState pushed, so uploads always start from the beginning.
    /// </summary>
    void UploadFile() {
      TextBuffer path = new TextBuffer();

      if (mRemotePath.getLength() == 0)
        throw new ServiceException(604, "Please specify a remote file for upload.");
      if (mLocalFile.getLength() == 0 && mRemoteStream == null)
        throw new ServiceException(611, "Please specify a local file for upload.");

      ValidatePath(mRemotePath.getValue(), mCurrentDirectory.getValue(), path);

      switch (mServiceProvider) {
        case 0:
          TextBuffer bucket = new TextBuffer();
          TextBuffer key = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket, key, true);
          ValidatePath(bucket);
          ftpTransfer.setStartByte(0L);
          ftpTransfer.setBucket(bucket.getValue());
          // Without Overwrite the existing object is probed first. Any ServiceException from
          // getObjectInfo is taken to mean the object does not exist, and only a successful probe
          // throws 608.
          if (!mOverwrite) {
            bool exists = false;
            try {
              ftpTransfer.getObjectInfo(key.getValue());
              exists = true;
            }
            catch (ServiceException) {
              // the object does not exist
            }
            if (exists) throw new ServiceException(608, "Item with the same name already exists.");
          }
          ftpTransfer.setUploadStream(mRemoteStream);
          ftpTransfer.putObject(key.getValue());
          break;
        case 6:
          amazonS3Transfer.setUploadStream(mRemoteStream);
          amazonS3Transfer.setStartByte(0L);
          amazonS3Transfer.uploadFile(path.getValue());
          break;
        case 11:
          azureBlobTransferV2.setUploadStream(mRemoteStream);
          azureBlobTransferV2.setStartByte(0L);
          azureBlobTransferV2.uploadFile(path.getValue());
          break;
        case 12:
          azureFileTransfer.setUploadStream(mRemoteStream);
          azureFileTransfer.setStartByte(0L);
          azureFileTransfer.uploadFile(path.getValue(), mOverwrite);
          break;
        case 1:
          TextBuffer dirPath = new TextBuffer();
          TextBuffer fileName = new TextBuffer();
          // Existing file with Overwrite and NewVersionOnOverwrite: upload a new version to the
          // full path. Existing file with Overwrite only: delete it, then upload using the
          // parent/name split. Existing file without Overwrite: throw 608. No existing file: plain
          // upload.
          bool newVersion = false;
          if (backblazeTransfer.fileExists(path.getValue())) {
            if (mOverwrite) {
              if (mNewVersionOnOverwrite) newVersion = true; else {
                backblazeTransfer.deleteFile(path.getValue());
              }
            }
            else throw new ServiceException(608, "Item with the same name already exists.");
          }
          backblazeTransfer.setUploadStream(mRemoteStream);
          backblazeTransfer.setStartByte(0L);
          if (newVersion) {
            backblazeTransfer.uploadNewVersion(path.getValue());
          } else {
            GlacierRequestBase.ParseBucketPath(path.getValue(), dirPath, fileName, false);
            backblazeTransfer.uploadFile(dirPath.getValue(), fileName.getValue());
          }
          break;
        case 8:
          TextBuffer bucket1 = new TextBuffer();
          TextBuffer key1 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket1, key1, true);
          ValidatePath(bucket1);
          digitalOceanTransfer.setStartByte(0L);
          digitalOceanTransfer.setBucket(bucket1.getValue());
          if (!mOverwrite) {
            bool exists1 = false;
            try {
              digitalOceanTransfer.getObjectInfo(key1.getValue());
              exists1 = true;
            }
            catch (ServiceException) {
              // the object does not exist
            }
            if (exists1) throw new ServiceException(608, "Item with the same name already exists.");
          }
          digitalOceanTransfer.setUploadStream(mRemoteStream);
          digitalOceanTransfer.putObject(key1.getValue());
          break;
        case 2:
          if (!mOverwrite && s3Transfer.fileExists(path.getValue())) throw new ServiceException(608, "Item with the same name already exists.");
          s3Transfer.setUploadStream(mRemoteStream);
          s3Transfer.setStartByte(0L);
          s3Transfer.uploadFile(path.getValue());
          break;
        case 3:
          TextBuffer dirPath1 = new TextBuffer();
          TextBuffer fileName1 = new TextBuffer();
          // An existing file is deleted before the upload when Overwrite is set, otherwise 608 is
          // thrown. The upload then receives the parent folder and the file name separately.
          if (azureBlobTransfer.fileExists(path.getValue())) {
            if (mOverwrite) {
              azureBlobTransfer.deleteFile(path.getValue());
            }
            else throw new ServiceException(608, "Item with the same name already exists.");
          }
          azureBlobTransfer.setUploadStream(mRemoteStream);
          azureBlobTransfer.setStartByte(0L);
          GlacierRequestBase.ParseBucketPath(path.getValue(), dirPath1, fileName1, false);
          azureBlobTransfer.uploadFile(dirPath1.getValue(), fileName1.getValue());
          break;
        case 9:
          googleDriveTransfer.setUploadStream(mRemoteStream);
          googleDriveTransfer.setStartByte(0L);
          // This branch and the others that receive mOverwrite leave the existing-file decision to
          // the provider object.
          googleDriveTransfer.uploadFile(path.getValue(), mOverwrite);
          break;
        case 10:
          if (!mOverwrite && b2Transfer.fileExists(path.getValue())) throw new ServiceException(608, "Item with the same name already exists.");
          b2Transfer.setUploadStream(mRemoteStream);
          b2Transfer.setStartByte(0L);
          b2Transfer.uploadFile(path.getValue());
          break;
        case 13:
          sftpTransfer.setUploadStream(mRemoteStream);
          sftpTransfer.setStartByte(0L);
          sftpTransfer.uploadFile(path.getValue(), mOverwrite);
          break;
        case 14:
          webDavTransfer.setUploadStream(mRemoteStream);
          webDavTransfer.setStartByte(0L);
          webDavTransfer.uploadFile(path.getValue(), mOverwrite);
          break;
        case 4:
          TextBuffer dirPath2 = new TextBuffer();
          TextBuffer fileName2 = new TextBuffer();
          if (!mOverwrite && oceanTransfer.fileExists(path.getValue())) throw new ServiceException(608, "Item with the same name already exists.");
          oceanTransfer.setUploadStream(mRemoteStream);
          oceanTransfer.setStartByte(0L);
          GlacierRequestBase.ParseBucketPath(path.getValue(), dirPath2, fileName2, false);
          oceanTransfer.uploadFile(dirPath2.getValue(), fileName2.getValue());
          break;
        case 7:
          TextBuffer bucket2 = new TextBuffer();
          TextBuffer key2 = new TextBuffer();
          GlacierRequestBase.ParseBucketPath(path.getValue(), bucket2, key2, true);
          ValidatePath(bucket2);
          httpTransfer.setStartByte(0L);
          httpTransfer.setBucket(bucket2.getValue());
          if (!mOverwrite) {
            bool exists2 = false;
            try {
              httpTransfer.getObjectInfo(key2.getValue());
              exists2 = true;
            }
            catch (ServiceException) {
              // the object does not exist
            }
            if (exists2) throw new ServiceException(608, "Item with the same name already exists.");
          }
          httpTransfer.setUploadStream(mRemoteStream);
          httpTransfer.putObject(key2.getValue());
          break;
      }
    }

    //internal utility methods

    void CheckIfBusy() {
      // Shared by DoAction and ChangeDirectory, so a call made from an event handler during an
      // action fails with 143 instead of disturbing the running state.
      if (mLastAction != ACTION_NONE)
        throw new ServiceException(143, "Busy performing current action");
    }

    /// <summary>
    /// Used for bucket names split from a resolved path, where an empty name means the path had no
    /// bucket part.
    /// </summary>
    void ValidatePath(TextBuffer path) {
      if (path.getLength() == 0)
        throw new ServiceException(604, "RemotePath must be specified.");
    }

    // Combines two paths, relative or absolute, into an absolute path using any existing absolute path and the containing
    // directory of any existing relative path.
    void ValidatePath(string path1, string path2, TextBuffer fullPath) {
      // An empty path1 stays empty. An absolute path1 such as "/x" is returned as is. Otherwise
      // path2 is made absolute and joined with a slash. "docs/a.txt" with "/bucket" gives
      // "/bucket/docs/a.txt", with "bucket" also gives "/bucket/docs/a.txt", and with "" gives
      // "/docs/a.txt".
      fullPath.setValue(path1);
      if (fullPath.getLength() > 0) {
        if (fullPath.startsWith("/")) {
          return;
        }
        fullPath.setValue(path2);
        if (fullPath.getLength() > 0 && !fullPath.startsWith("/")) {
          fullPath.setValue("/");
          fullPath.append(path2);
        }
        fullPath.append("/");
        fullPath.append(path1);
      }
    }

    /// <summary>
    /// The path is treated as a file mask by FileMaskMatcher, and the result reports whether a
    /// matching local file exists.
    /// </summary>
    bool FileExists(LocalPath path) {
      return new FileMaskMatcher(path.getValue()).exists();
    }

    // Converts a date returned by the provider into the configured DateFormat.
    void FormatDate(TextBuffer date) {
      // An empty date or an empty DateFormat leaves the text unchanged. Otherwise the date is
      // parsed against DateFormats and rewritten in DateFormat.
      TextBuffer format = new TextBuffer();
      format.setValue(mDateFormat.getValue());
      if (date.getLength() > 0 && format.getLength() > 0) {
        DateValue value = new DateValue(DateValue.ParseDateString(date.getValue(), DateFormats, true));
        // For every provider except 1, a date whose text ends in "Z" is shifted by GetOffsetHours.
        // If that returns 2, "2020-01-01T10:00:00Z" is written out as 12:00.
        if (mServiceProvider != 1) {
          if (date.endsWith("Z")) {
            int offset = value.GetOffsetHours();
            value.AddHours(offset);
          }
        }
        date.setValue(value.Format(mDateFormat.getValue()));
      }
    }

    bool PatternMatch(TextBuffer file, TextBuffer pattern, bool ignoreCase) {
      return PathMatcher.Matches(file.getValue(), pattern.getValue(), ignoreCase);
    }

    /// <summary>
    /// The result list is cleared first, and empty parts are dropped. "/a//b/" split on "/"
    /// therefore gives exactly a and b, and an empty path gives an empty list.
    /// </summary>
    void SplitPath(string path, string delimiter, StringList result) {
      result.clear();
      string[] parts = ByteArrayHelper.Split(path, delimiter);
      for (int i = 0; i < parts.Length; i++) {
        if (parts[i].Length > 0) {
          result.add(parts[i]);
        }
      }
    }

    //event implementation methods

    public void OnDirList(string itemName, bool isDir, long size, string modified, string extra) {
      // A null name becomes empty text for the mask test, but the stored entry and the forwarded
      // event still receive the original value.
      TextBuffer objName = new TextBuffer();
      if (itemName != null) objName.setValue(itemName);

      if (mLastAction == ACTION_DIR_LIST) {
        // With an empty mRemotePath every entry is kept. Otherwise PathMatcher decides, ignoring
        // case when IgnoreFileMaskCasing is true.
        if (mRemotePath.getLength() == 0 || PatternMatch(objName, mRemotePath, mIgnoreFileMaskCasing)) {
          TextBuffer date = new TextBuffer();
          date.setValue(modified);
          // The date is reformatted before it is stored, so FileList and the DirList event show
          // the same value. The extra text is stored in the entry but not forwarded.
          FormatDate(date);
          modified = date.getValue();
          DirectoryEntry entry = new DirectoryEntry(itemName, modified, isDir, size, extra);
          mFileList.Add(entry);
          FireDirList(itemName, isDir, size, modified);
        }
      }
    }

    /// <summary>
    /// These handlers pass provider callbacks on unchanged. Filtering happens only in OnDirList and
    /// OnTransfer.
    /// </summary>
    public void OnEndTransfer(int direction) {
      FireEndTransfer(direction);
    }

    // firing events from events in other classes
    public void OnError(int errorCode, string errorDescription) {
      FireError(errorCode, errorDescription);
    }

    public void OnLog(int logLevel, string message, string logType) {
      FireLog(logLevel, message, logType);
    }

    public void OnProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
      FireProgress(direction, bytesTransferred, totalBytes, percentDone);
    }

    public void OnSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
      FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
    }

    public void OnSSLStatus(string message) {
      FireSSLStatus(message);
    }

    public void OnStartTransfer(int direction) {
      FireStartTransfer(direction);
    }

    public void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
      // When AllowTransferEventOnly is on, the selected provider is aborted on the first Transfer
      // callback. The data of that callback is still forwarded below, so the owner receives it.
      if (mAllowTransferEventOnly) {
        switch (mServiceProvider) {
          case 0:
            ftpTransfer.abort();
            break;
          case 6:
            amazonS3Transfer.abort();
            break;
          case 11:
            azureBlobTransferV2.abort();
            break;
          case 12:
            azureFileTransfer.abort();
            break;
          case 1:
            backblazeTransfer.abort();
            break;
          case 8:
            digitalOceanTransfer.abort();
            break;
          case 2:
            s3Transfer.abort();
            break;
          case 3:
            azureBlobTransfer.abort();
            break;
          case 9:
            googleDriveTransfer.abort();
            break;
          case 10:
            b2Transfer.abort();
            break;
          case 13:
            sftpTransfer.abort();
            break;
          case 14:
            webDavTransfer.abort();
            break;
          case 4:
            oceanTransfer.abort();
            break;
          case 7:
            httpTransfer.abort();
            break;
        }
      }

      FireTransfer(direction, bytesTransferred, percentDone, text);
    }

    /// <summary>
    /// Each Fire* method forwards only when an event owner was found in the constructor. Without
    /// one, all events are dropped.
    /// </summary>
    public void FireDirList(string itemName, bool isDir, long size, string modified) {
      if (mEvents != null) mEvents.FireDirList(itemName, isDir, size, modified);
    }

    public void FireEndTransfer(int direction) {
      if (mEvents != null) mEvents.FireEndTransfer(direction);
    }

    public override void FireError(int errorCode, string errorDescription) {
      if (mEvents != null) mEvents.FireError(errorCode, errorDescription);
    }

    public void FireLog(int logLevel, string message, string logType) {
      if (mEvents != null) mEvents.FireLog(logLevel, message, logType);
    }

    public void FireProgress(int direction, long bytesTransferred, long totalBytes, int percentDone) {
      if (mEvents != null) mEvents.FireProgress(direction, bytesTransferred, totalBytes, percentDone);
    }

    public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
      if (mEvents != null) mEvents.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
    }

    public void FireSSLStatus(string message) {
      if (mEvents != null) mEvents.FireSSLStatus(message);
    }

    public void FireStartTransfer(int direction) {
      if (mEvents != null) mEvents.FireStartTransfer(direction);
    }

    public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
      if (mEvents != null) mEvents.FireTransfer(direction, bytesTransferred, percentDone, text);
    }
  }
}
