/*
 * Sends Dropbox API v2 requests to delete, download, list and look up account data. Most methods
 * first pass the caller's path through ValidatePath into a TextBuffer2, then call
 * base.StartNewRequest, build a JSON object on JsonBody between BeginObjectAsync and
 * EndObjectAsync, and hand the result to SendCommandAsync or UploadRangeAsync. The listing
 * variants differ only in the mode number passed to ListFolderInternalAsync and the label and
 * flags given to ValidatePath.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient
	{
		private async Task DeleteResourceAsync(string folderPath)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("Resource", folderPath, true, true, true, false, false, request);
			base.StartNewRequest();
			await JsonBody.BeginObjectAsync();
			await WriteJsonStringAsync("path", request.GetText());
			await WriteJsonPropertyAsync("parent_rev", updateRevision.GetText(), 2);
			await JsonBody.EndObjectAsync();
			// permanentlyDelete picks the permanent endpoint over delete_v2; both get the same
			// body with path and parent_rev.
			await SendCommandAsync(permanentlyDelete ? "https://api.dropboxapi.com/2/files/permanently_delete" : "https://api.dropboxapi.com/2/files/delete_v2", 2, JsonBody.ToJson());
		}

		private async Task DownloadResourceAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("Resource", path, true, true, true, true, false, request);
			UploadPlan options = new UploadPlan();
			await CacheEntryAsync(request.GetText(), options);
			// After CacheEntryAsync fills options, the entry counts as a folder when GetAttempts
			// reports 1.
			bool isFolder = options.GetAttempts() == 1;
			if (isFolder && !allowFolderDownloads)
				throw new ApiException(607, "The AllowDownloadFolders configuration setting must be enabled before attempting to download a folder resource.");
			// An export is needed for a non-folder entry whose kind text is non-empty.
			bool exportRequired = !isFolder && GetLength(options.GetKind()) > 0;
			base.StartNewRequest();
			await JsonBody.BeginObjectAsync();
			await WriteJsonStringAsync("path", request.GetText());
			// The request buffer is reused as scratch for each thumbnail value, so the path must
			// already have been written above.
			if (!isFolder && downloadType == 1)
			{
				FormatThumbnailFormat(thumbnailFormat, request);
				await WriteJsonStringAsync("format", request.GetText());
				FormatThumbnailMode(thumbnailMode, request);
				await WriteJsonStringAsync("mode", request.GetText());
				FormatThumbnailSize(thumbnailSize, request);
				await WriteJsonStringAsync("size", request.GetText());
			}
			await JsonBody.EndObjectAsync();
			// Here the argument JSON goes into the "arg" header, and UploadRangeAsync is called
			// without a body.
			AddHeader("arg", JsonBody.ToJson());
			if (isFolder)
			{
				await UploadRangeAsync("https://content.dropboxapi.com/2/files/download_zip", false);
				return;
			}
			// Both sides are lowercased before comparing. For example, kind "XLSX" gives ".xlsx",
			// so a local path "REPORT.XLSX" is left alone, while "Report" makes "." and the kind
			// go to LocalFileStore and raises OnLocalFileSet.
			if (exportRequired && LocalFileStore.uz() > 0 && icm == null)
			{
				TextBuffer2 extension = new TextBuffer2();
				TextBuffer2 localPath = new TextBuffer2();
				extension.Set(".");
				extension.Append(options.GetKind());
				extension.ToLower();
				localPath.Set(LocalFileStore.Vy());
				localPath.ToLower();
				if (!localPath.EndsWith(extension.GetText()))
				{
					LocalFileStore.q(".");
					LocalFileStore.q(options.GetKind());
					OnLocalFileSet(LocalFileStore);
				}
			}
			// Any downloadType other than 0, 1 or 2 sends no download request. Only the plain
			// download passes true to UploadRangeAsync.
			switch (downloadType)
			{
				case 0:
					await UploadRangeAsync(exportRequired ? "https://content.dropboxapi.com/2/files/export" : "https://content.dropboxapi.com/2/files/download", !exportRequired);
					break;
				case 1:
					await UploadRangeAsync("https://content.dropboxapi.com/2/files/get_thumbnail", false);
					break;
				case 2:
					await UploadRangeAsync("https://content.dropboxapi.com/2/files/get_preview", false);
					break;
			}
		}

		/// <summary>
		/// busy is reset in finally, so it drops back to false even when a call throws.
		/// </summary>
		private async Task LoadAccountAsync()
		{
			try
			{
				busy = true;
				eh();
				account.J();
				// skipContentType is set before each of the two calls, both of which send an empty
				// body.
				skipContentType = true;
				await SendCommandAsync("https://api.dropboxapi.com/2/users/get_current_account", 2, "");
				await LoadAccountInfoAsync(account);
				skipContentType = true;
				await SendCommandAsync("https://api.dropboxapi.com/2/users/get_space_usage", 2, "");
				await LoadSpaceAllocationAsync(account);
			}
			finally
			{
				busy = false;
			}
		}

		internal async Task GetLatestCursorAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("FolderResource", path, true, true, true, false, true, request);
			TextBuffer2 url = new TextBuffer2();
			url.Set("https://api.dropboxapi.com/2/files/list_folder");
			url.Append("/get_latest_cursor");
			base.StartNewRequest();
			await JsonBody.BeginObjectAsync();
			await WriteJsonStringAsync("path", request.GetText());
			await base.WriteJsonBooleanAsync("recursive", recurseSubfolders);
			await base.WriteJsonBooleanAsync("include_deleted", N);
			await base.WriteJsonBooleanAsync("include_mounted_folders", includeMounted);
			// "limit" is written only when maxResults is positive; zero or less leaves it out.
			if (maxResults > 0)
				await WriteJsonPropertyAsync("limit", maxResults);
			await JsonBody.EndObjectAsync();
			await SendCommandAsync(url.GetText(), 2, JsonBody.ToJson());
			bool hasCursor = await TrySelectAsync("/json/cursor");
			// If the response has no /json/cursor, the latest cursor is stored as an empty string
			// rather than left unchanged.
			SetLatestCursor(hasCursor ? GetResponseText() : "");
		}

		private async Task ListResourceAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("Resource", path, true, true, true, true, false, request);
			UploadPlan options = new UploadPlan();
			await ProcessEntryAsync(request.GetText(), options);
			// j is cleared first, so after this call it holds only this one entry when the event
			// fires.
			j.Clear();
			j.Add(options);
			FireResourceList(options.g(), options.GetSuffix(), options.GetBody(), options.GetAttempts(), options.W(), options.GetSize(), options.x(), options.b(), options.GetDescription(), options.U());
		}

		private async Task FolderRequestAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("FolderResource", path, true, true, true, false, true, request);
			// Mode 0. FolderOperationAsync passes 1, and FileOperationAsync passes 2 after
			// validating with the "FileResource" label and a false last flag.
			await ListFolderInternalAsync(0, request.GetText(), "");
		}

		private async Task FolderOperationAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("FolderResource", path, true, true, true, false, true, request);
			await ListFolderInternalAsync(1, request.GetText(), "");
		}

		private async Task FileOperationAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			ValidatePath("FileResource", path, true, true, true, false, false, request);
			await ListFolderInternalAsync(2, request.GetText(), "");
		}
	}
}
