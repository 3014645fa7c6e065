/*
 * Uploads file content and metadata to the Drive v3 files endpoint and turns error responses into
 * ApiException codes. SaveResourceAsync may first encrypt the content into a temporary file, then
 * either sends a metadata-only JSON command (size zero) or uploads the bytes in one request or
 * through TransferFileAsync. It saves the resource name, other headers and retry limit first, and
 * restores them in its finally block along with deleting the temp file. WriteBytesAsync is the
 * shared send path for byte bodies: it refreshes authorization, builds the URL, sets the body and
 * sends with retry.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
  internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient {
    public async Task SaveResourceAsync(string folderId, string title, UploadRequest request, bool updateExisting) {
      // A resume (AutoCloseFlag with StartByte above zero) needs fileName already set, otherwise
      // error 609 is thrown before any work.
      if (AutoCloseFlag && StartByte > 0L && fileName.GetLength() == 0) {
        throw new ApiException(609, "ResumeURL must be set before attempting to resume an upload.");
      }
      ValidateLocalFileReadable();
      TextBuffer2 tempPath = new TextBuffer2();
      bool usedTempFile = false;
      long size = GetUploadSize(fileContent);
      // With encryption configured, the content or stream is processed into a temp file, and size
      // is re-read from that file so later range headers match the bytes actually sent.
      if ((size > 0L || UploadStream != null) && IsEncryptionConfigured()) {
        GenerateTempPath(tempPath);
        await ProcessFileAsync(tempPath.GetText(), true, fileContent, UploadStream);
        usedTempFile = true;
        size = GetFileSize(tempPath.GetText());
      }

      TextBuffer2 savedName = new TextBuffer2();
      TextBuffer2 savedHeaders = new TextBuffer2();
      // These three values are changed during the upload and restored in the finally block.
      int savedRetryLimit = GetRetryLimit();
      try {
        savedName.Assign(GetResourceName());
        savedHeaders.Assign(GetOtherHeaders());
        ClearLogs();
        LogRequestResponse = true;
        if (updateExisting) {
          // When updating, the title is passed only if there is content to upload; a zero-size
          // update sends an empty title.
          await SetPermissionAsync(request.GetFolderId(), (size > 0L ? request.GetTitle() : ""), request, true);
        } else {
          await SetPermissionAsync(folderId, title, request, false);
        }

        // Zero size means no body upload: the JSON built by httpSession goes to the files path,
        // using method 7 for an update (with the encoded token and an optional revisions segment)
        // and 2 for a create.
        if (size == 0L) {
          TextBuffer2 path = new TextBuffer2();
          path.Assign("/drive/v3/files");
          if (updateExisting) {
            path.AppendChar('/');
            path.AppendEncoded(request.GetToken());
            if (userAgent.GetLength() > 0) {
              path.Append("/revisions/");
              path.AppendEncoded(userAgent.GetText());
            }
          } else {
            BeginNestedProgress(0L);
          }
          AddHeader("supportsAllDrives", "true");
          await SendCommandAsync(path.GetText(), (updateExisting ? 7 : 2), httpSession.GetJson());
        } else {
          // When resuming, the initial UploadChunkAsync is skipped and the transfer continues from
          // StartByte.
          if (!AutoCloseFlag || StartByte <= 0L) {
            await UploadChunkAsync(size, title, (updateExisting ? request.GetToken() : ""));
          }

          SetResourceName(title);
          if (AutoCloseFlag) {
            // Retries are disabled for TransferFileAsync, and the saved limit is restored in
            // finally.
            SetRetryLimit(0);
            await TransferFileAsync(size, fileContent, tempPath.GetText());
          } else {
            await DownloadChunkAsync(size, tempPath.GetText());
          }
        }
      } finally {
        if (usedTempFile) {
          DeleteFileQuietly(tempPath.GetText());
        }

        SetResourceName(savedName.GetText());
        SetOtherHeaders(savedHeaders.GetText());
        SetRetryLimit(savedRetryLimit);
        LogRequestResponse = false;
        ResetState();
      }
    }

    public async Task SetFileSharedAsync(string fileId, bool trashed) {
      TextBuffer2 path = new TextBuffer2();
      path.Assign("/drive/v3/files");
      path.AppendChar('/');
      path.AppendEncoded(fileId);
      AddHeader("supportsAllDrives", "true");
      AddHeader("fields", "id,trashed");
      ResetJsonWriter();
      await httpSession.StartObjectAsync();
      await WritePropertyAsync("trashed", trashed);
      await httpSession.EndObjectAsync();
      await SendCommandAsync(path.GetText(), 7, httpSession.GetJson());
    }

    public async Task DownloadChunkAsync(long size, string path) {
      // The range covers the whole content, e.g. size 100 gives bytes 0 to 99 of 100.
      WriteContentRangeHeader(size, 0L, (size - 1L), size);
      bool useBuffer = await CanSkipUploadAsync(path);
      // Nothing is sent when CanSkipUploadAsync is true and there is no buffered content.
      if (useBuffer && fileContent.GetLength() == 0) {
        return;
      }

      try {
        BeginNestedProgress(size);
        isCancelled = true;
        if (useBuffer) {
          await WriteBytesAsync(fileName.GetText(), 5, fileContent.GetBuffer(), fileContent.GetLength(), true);
        } else {
          await SendCommandAsync(fileName.GetText(), 5, "");
        }
      } finally {
        EndProgress();
      }
    }

    public async Task UploadBlockAsync(long rangeEnd, ByteBuffer2 chunk) {
      isCancelled = true;
      // For example, StartByte 200 and a 100-byte chunk give the range 200 to 299, ending at
      // rangeEnd; StartByte advances only after a successful send.
      WriteContentRangeHeader(chunk.GetLength(), StartByte, (StartByte + (chunk.GetLength() - 1L)), rangeEnd);
      try {
        await WriteBytesAsync(fileName.GetText(), 5, chunk.GetBuffer(), chunk.GetLength(), true);
        StartByte = rangeEnd;
      } catch (ApiException) {
        isCancelled = false;
        if (ResolveResumeStatus() > 0) {
          throw;
        }
      }
    }

    protected internal override async Task WriteBytesAsync(string path, int method, byte[] data, int length, bool retry) {
      // A negative length means the whole array is sent.
      if (length < 0) {
        length = data.Length;
      }

      // The authorizer is used only when contentType is empty; an expired token is refreshed
      // before its value is applied.
      if (authorizer.IsEnabled() && contentType.GetLength() == 0) {
        if (authorizer.IsExpired()) {
          await authorizer.RefreshAsync(false);
        }
        SetBaseUrl(authorizer.GetAuthorizationValue());
      }

      TextBuffer2 url = new TextBuffer2();
      try {
        AppendPathAndQuery(path, url);
        LogWarning(url.GetText());
        SetRequestBody(data, 0, length);
        await SendWithRetryAsync(method, retry);
      } finally {
        // Logs are kept while LogRequestResponse is set, which SaveResourceAsync does for its
        // whole duration.
        if (!LogRequestResponse) {
          ClearLogs();
        }

        LogTransfer();
        ResetState();
      }
    }

    private async Task ThrowErrorResponseAsync(TextBuffer2 response) {
      TextBuffer2 message = new TextBuffer2();
      ResetParser();
      try {
        jsonParser.SetInput(response.GetText());
        await jsonParser.ParseAsync();
        jsonParser.SetXPath("/json/error/message");
        message.Assign(jsonParser.GetValue());
      } catch (Exception) {
        // If parsing fails, the raw response bytes become the message.
        message.AssignBytes(response.ToBytes());
      }

      // The two credential texts map to 603 and everything else to 600, so this method always
      // throws.
      if (message.ContainsText("Invalid Credentials") || message.ContainsText("Login Required")) {
        throw new ApiException(603, message.GetText());
      }

      throw new ApiException(600, message.GetText());
    }
  }
}
