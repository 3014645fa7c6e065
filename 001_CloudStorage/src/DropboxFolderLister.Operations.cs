using System;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient
	{
		private async Task DeleteResourceAsync(string folderPath)
		{
			TextBuffer2 request = new TextBuffer2();
			W("Resource", folderPath, true, true, true, false, false, request);
			base.K();
			await dud.Lq();
			await i("path", request.K());
			await f("parent_rev", dwa.K(), 2);
			await dud.LE();
			await T(dwf ? "https://api.dropboxapi.com/2/files/permanently_delete" : "https://api.dropboxapi.com/2/files/delete_v2", 2, dud.r());
		}

		private async Task DownloadResourceAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			W("Resource", path, true, true, true, true, false, request);
			UploadPlan options = new UploadPlan();
			await q(request.K(), options);
			// An attempts value of 1 marks the item as a folder, which is sent to download_zip and
			// never takes the export or thumbnail options.
			bool isFolder = options.GetAttempts() == 1;
			if (isFolder && !dvs)
				throw new ApiException(607, "The AllowDownloadFolders configuration setting must be enabled before attempting to download a folder resource.");
			bool exportRequired = !isFolder && W(options.GetKind()) > 0;
			base.K();
			await dud.Lq();
			await i("path", request.K());
			// Format, mode and size go into the argument JSON only for a non-folder when dvz is 1,
			// which is the get_thumbnail case below.
			if (!isFolder && dvz == 1)
			{
				o(y, request);
				await i("format", request.K());
				F(dwp, request);
				await i("mode", request.K());
				T(dwq, request);
				await i("size", request.K());
			}
			await dud.LE();
			// Content endpoints take their JSON in the "arg" header, so it is set before the
			// request is sent.
			jR("arg", dud.r());
			if (isFolder)
			{
				await UploadRangeAsync("https://content.dropboxapi.com/2/files/download_zip", false);
				return;
			}
			// Only a non-folder item that needs export gets its extension handled here; the local
			// path is extended only when one is set, icm is null and the path does not already end
			// with ".kind".
			if (exportRequired && icf.uz() > 0 && icm == null)
			{
				TextBuffer2 extension = new TextBuffer2();
				TextBuffer2 localPath = new TextBuffer2();
				extension.S(".");
				extension.v(options.GetKind());
				extension.b();
				localPath.S(icf.Vy());
				localPath.b();
				// For a kind of "docx" the check looks for ".docx", so a path already ending in
				// ".docx" is left as it is.
				if (!localPath.ee(extension.K()))
				{
					icf.q(".");
					icf.q(options.GetKind());
					Gh(icf);
				}
			}
			switch (dvz)
			{
				case 0:
					// Export results are requested with the second argument false, while plain
					// downloads pass true.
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

		private async Task LoadAccountAsync()
		{
			try
			{
				icq = true;
				eh();
				dvo.J();
				// dwv is set again before each call, so both requests run with it true.
				dwv = true;
				await T("https://api.dropboxapi.com/2/users/get_current_account", 2, "");
				await QQ(dvo);
				dwv = true;
				await T("https://api.dropboxapi.com/2/users/get_space_usage", 2, "");
				await Qd(dvo);
			}
			finally
			{
				// icq is cleared even when a request throws, so it is never left set after a
				// failed load.
				icq = false;
			}
		}

		internal async Task GetLatestCursorAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			W("FolderResource", path, true, true, true, false, true, request);
			TextBuffer2 url = new TextBuffer2();
			url.S("https://api.dropboxapi.com/2/files/list_folder");
			url.v("/get_latest_cursor");
			base.K();
			await dud.Lq();
			await i("path", request.K());
			await base.R("recursive", dwg);
			await base.R("include_deleted", N);
			await base.R("include_mounted_folders", A);
			if (O > 0)
				await f("limit", O);
			await dud.LE();
			await T(url.K(), 2, dud.r());
			bool hasCursor = await l("/json/cursor");
			// With no cursor in the response, an empty string is reported.
			n(hasCursor ? I() : "");
		}

		private async Task ListResourceAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			W("Resource", path, true, true, true, true, false, request);
			UploadPlan options = new UploadPlan();
			await i(request.K(), options);
			// j is cleared first, so it holds only the item just listed.
			j.Clear();
			j.Add(options);
			FireResourceList(options.g(), options.GetSuffix(), options.GetBody(), options.GetAttempts(), options.W(), options.GetSize(), options.x(), options.b(), options.GetDescription(), options.U());
		}

		private async Task FolderRequestAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			W("FolderResource", path, true, true, true, false, true, request);
			await U(0, request.K(), "");
		}

		private async Task FolderOperationAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			W("FolderResource", path, true, true, true, false, true, request);
			await U(1, request.K(), "");
		}

		private async Task FileOperationAsync(string path)
		{
			TextBuffer2 request = new TextBuffer2();
			W("FileResource", path, true, true, true, false, false, request);
			await U(2, request.K(), "");
		}
	}
}
