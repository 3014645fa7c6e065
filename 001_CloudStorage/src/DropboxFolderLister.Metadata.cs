/*
 * Reads Dropbox JSON responses into entry objects and uploads files. LoadMetadataAsync probes
 * fields under a JSON path one at a time with TrySelectAsync and copies each one found into an
 * UploadPlan. LoadSharedLinksAsync walks the /json/links array, fills a ChunkInfo for each entry
 * through LoadSharedLinkAsync, stores it in sharedLinks and raises FireSharedLinkList.
 * NormalizeParentPathAsync reuses LoadMetadataAsync to rewrite the leading path segment.
 * UploadFileAsync may first process the content into a temporary file, sends it, and restores the
 * shared request settings in its finally block.
 */
using System;
using System.Threading.Tasks;
namespace CloudStorage {
internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient
{

  /// <summary>
  /// Each value is read with GetResponseText only after TrySelectAsync reports that its field
  /// exists. A .tag of "deleted" marks the entry finished, and "folder" clears isFile. A missing
  /// tag leaves isFile true, so attempts becomes 0 for files and for a missing tag, and 1 for
  /// folders.
  /// </summary>
  internal virtual async System.Threading.Tasks.Task LoadMetadataAsync(string path, UploadPlan entry) {
    TextBuffer2 buffer = new TextBuffer2();
    bool isFile = true;
    if (await TrySelectAsync(path, "/.tag") != false) {
      buffer.Set(GetResponseText());
      entry.SetFinished(buffer.EqualsIgnoreCase("deleted"));
      isFile = !buffer.EqualsIgnoreCase("folder");
    }

    entry.SetAttempts(isFile ? 0 : 1);
    if (await TrySelectAsync(path, "/name") != false) entry.SetSuffix(GetResponseText());
    if (await TrySelectAsync(path, "/path_lower") != false) entry.SetBody(GetResponseText());

    // When entry.U() is true, the id, sharing and file-only fields are never read.
    if (entry.U()) return;

    if (await TrySelectAsync(path, "/id") != false) entry.SetFolder(GetResponseText());

    // Index defaults to 0. Traverse_only on a folder gives 2 and wins over everything else.
    // No_access on a folder gives 3. Otherwise read_only gives 1 for files or folders.
    entry.SetIndex(0);
    if (await TrySelectAsync(path, "/sharing_info") != false) {
      bool flag = !isFile;
      if (flag)
        flag = await TrySelectAsync(path, "/sharing_info/traverse_only");
      if (flag && IsSelectedTrue()) {
        entry.SetIndex(2);
      } else {
        flag = !isFile;
        if (flag)
          flag = await TrySelectAsync(path, "/sharing_info/no_access");
        if (flag && IsSelectedTrue()) {
          entry.SetIndex(3);
        } else {
          if (await TrySelectAsync(path, "/sharing_info/read_only") != false &&
          IsSelectedTrue())
            entry.SetIndex(1);
        }
      }

      // Shared_folder_id is read only for folders, but parent_shared_folder_id is read for any
      // entry.
      flag = !isFile;
      if (flag)
        flag = await TrySelectAsync(path, "/sharing_info/shared_folder_id");
      if (flag)
        entry.SetLink(GetResponseText());
      if (await TrySelectAsync(path, "/sharing_info/parent_shared_folder_id") != false)
        entry.SetFormat(GetResponseText());
    }

    if (isFile) {
      if (await TrySelectAsync(path, "/client_modified") != false)
        entry.SetTitle(f(GetResponseText(), "yyyy-MM-ddTHH:mm:ssZ", dateFormat.GetText()));
      if (await TrySelectAsync(path, "/export_info/export_as") != false)
        entry.SetKind(GetResponseText());
      if (await TrySelectAsync(path, "/content_hash") != false)
        entry.SetDescription(GetResponseText());
      if (await TrySelectAsync(path, "/server_modified") != false)
        entry.SetPrefix(f(GetResponseText(), "yyyy-MM-ddTHH:mm:ssZ", dateFormat.GetText()));
      // The "rev:" prefix is 4 characters, so the footer is set only when the rev text is
      // non-empty: "abc" gives "rev:abc", length 7.
      if (await TrySelectAsync(path, "/rev") != false) {
        buffer.Set("rev:");
        buffer.Append(GetResponseText());
        if (buffer.Length() > 4)
          entry.SetFooter(buffer.GetText());
      }
      if (await TrySelectAsync(path, "/size") != false)
        entry.SetSize(GetResponseLong());
    }
  }

  private async System.Threading.Tasks.Task LoadSharedLinksAsync() {
    TextBuffer2 linkPath = new TextBuffer2();
    SelectPath("/json/links");
    int count = GetChildCount();
    // Array positions in the path are 1-based, so a count of 3 selects [1], [2] and [3].
    for (int i = 1; i <= count; i++) {
      ChunkInfo link = new ChunkInfo();
      linkPath.Format("/json/links/[%d]", i);
      await LoadSharedLinkAsync(linkPath.GetText(), link);
      sharedLinks.Add(link);
      FireSharedLinkList(link.GetLocation(), link.GetMime(), link.GetHash(), link.GetChecksum(), link.GetChunkIndex(), link.GetChunkCount(), link.GetName());
      link = null;
    }
  }

  private async System.Threading.Tasks.Task LoadSharedLinkAsync(string path, ChunkInfo link) {
    // A link without .tag throws and ends the loop, while links already added stay in sharedLinks.
    if (await TrySelectAsync(path, "/.tag") == false)
      throw new ApiException(600, "Cannot parse shared link.");
    // ChunkIndex is 0 when the tag compares equal to "file" and 1 for any other tag.
    link.SetChunkIndex(CompareNames("file", GetResponseText()) == 0 ? 0 : 1);

    if (await TrySelectAsync(path, "/link_permissions/can_revoke") != false)
      link.SetIsLast(IsSelectedTrue());

    if (await TrySelectAsync(path, "/expires") != false)
      link.SetName(GetResponseText());
    if (await TrySelectAsync(path, "/id") != false)
      link.SetHash(GetResponseText());
    if (await TrySelectAsync(path, "/name") != false)
      link.SetMime(GetResponseText());
    if (await TrySelectAsync(path, "/path_lower") != false)
      link.SetChecksum(GetResponseText());
    if (await TrySelectAsync(path, "/url") != false)
      link.SetLocation(GetResponseText());
    if (await TrySelectAsync(path, "/link_permissions/resolved_visibility/.tag") != false)
      link.SetChunkCount(ParseVisibility(GetResponseText()));
  }

  private async System.Threading.Tasks.Task NormalizeParentPathAsync(TextBuffer2 source) {
    TextBuffer2 parentPath;
    UploadPlan metadata;
    // The source is left untouched when eZ returns false.
    if (!eZ(source.GetText())) return;
    parentPath = new TextBuffer2();
    metadata = new UploadPlan();
    parentPath.Set(source.GetText());
    // The text before the first '/' is looked up, and that text in source is then replaced by the
    // path_lower value that LoadMetadataAsync stores through SetBody.
    parentPath.KeepRange(0, parentPath.IndexOf('/'));
    await LoadMetadataAsync(parentPath.GetText(), metadata);
    source.Replace(parentPath.GetText(), metadata.GetBody());
  }

  public async System.Threading.Tasks.Task UploadFileAsync(string sourcePath, string targetPath) {
    // Resuming with AutoCloseFlag set and StartByte above 0 needs an existing session id, and this
    // is checked before any file work.
    if (AutoCloseFlag && this.StartByte > 0 && uploadSessionId.Length() == 0)
      throw new ApiException(609, "UploadSessionId must be set before attempting to resume an upload.");

    ValidateLocalFileReadable();
    TextBuffer2 tempFile = new TextBuffer2();
    bool isTempFile = false;
    long size = GetUploadSize(content);
    // With encryption configured, the content goes through ProcessFileAsync into a temporary file,
    // and the size is re-read from that file.
    if ((size > 0 || UploadStream != null) && IsEncryptionConfigured()) {
      GenerateTempPath(tempFile);
      await ProcessFileAsync(tempFile.GetText(), true, content, UploadStream);
      isTempFile = true;
      size = GetFileSize(tempFile.GetText());
    }

    TextBuffer2 savedHeader = new TextBuffer2();
    TextBuffer2 savedMetadata = new TextBuffer2();
    int savedSetting = GetRedirectLimit();
    // Header, metadata and the SetRedirectLimit setting are saved first so the finally block can restore them
    // even when the upload throws.
    try {
      savedHeader.Set(GetRequestContentType());
      savedMetadata.Set(GetOtherHeaders());
      ClearLogs();
      SetRequestContentType("application/octet-stream");
      LogRequestResponse = true;
      TextBuffer2 arg = new TextBuffer2();
      if (size > 0 && AutoCloseFlag) {
        // After the transfer, the commit builds the arg header for the finish call. Clearing
        // uploadSessionId afterwards stops a later call from resuming a finished session.
        SetRedirectLimit(0);
        await TransferFileAsync(size, content, tempFile.GetText());
        await CommitUploadSessionAsync(sourcePath, targetPath, size, arg);
        AddHeader("arg", arg.GetText());
        await SendCommandAsync("https://content.dropboxapi.com/2/files/upload_session/finish", 2, "");
        uploadSessionId.Clear();
      } else {
        // In this branch the arg header is built before StartSessionUploadAsync sends the data.
        await CommitUploadSessionAsync(sourcePath, targetPath, size, arg);
        AddHeader("arg", arg.GetText());
        await StartSessionUploadAsync(size, tempFile.GetText());
      }
      arg = null;
    } finally {
      // The temporary file is deleted only when one was created.
      if (isTempFile) DeleteFileQuietly(tempFile.GetText());
      SetRequestContentType(savedHeader.GetText());
      SetOtherHeaders(savedMetadata.GetText());
      SetRedirectLimit(savedSetting);
      LogRequestResponse = false;
      ResetRequestState();
    }
  }
}
}
