/*
 * Loads Drive v3 data (changes, account info, file metadata, shared drives, permissions, parents,
 * folder contents) and checks resumable upload status. Each method sets query parameters and
 * headers on the client's shared request state. It then calls SendRequest and reads the JSON reply
 * by path with TrySelectAsync, GetResponseText and GetResponseLong. Parsed items replace the
 * contents of lists such as about, resources, sharedDrives and permissionList, and each item is
 * reported through a Fire event. Change paging depends on the changesToken and startToken fields,
 * which LoadChangesList and LoadStartPageToken read and feed.
 */
namespace CloudStorage
{
	using System;
	using System.Threading.Tasks;

	internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient
	{

		public async Task LoadChangesList()
		{
			// When neither token has any text, ja() is awaited first, before any query parameter
			// is set.
			if ((changesToken.Length() == 0) && (startToken.Length() == 0))
			{
				await ja();
			}
			string changesServiceURL;
			{
				changesServiceURL = "/drive/v3/changes";
			}

			// changesToken wins over startToken: with changesToken "abc" and startToken "xyz",
			// pageToken is "abc"; startToken is used only when changesToken is empty.
			SetQueryParameter("pageToken", (changesToken.Length() > 0) ? changesToken.GetText() : startToken.GetText());
			SetQueryParameter("supportsAllDrives", "true");
			if (inSharedDrive)
			{
				// Items from shared drives are requested only when inSharedDrive is set, and the call is
				// then scoped to one drive id.
				SetQueryParameter("includeItemsFromAllDrives", "true");
				jM("driveId", sharedDriveId.GetText());
			}
			// "pageSize" is sent only when pageSize is not -1, so -1 leaves the page size to the service.
			r((pageSize != -1), "pageSize", pageSize);

			await SendRequest(changesServiceURL, 1, "");

			// The stored list is kept only when iby is set and a token from changesToken exists, so pages
			// can accumulate; otherwise each call starts from an empty list.
			if ((!iby) || (changesToken.Length() == 0))
			{
				changes.Clear();
			}
			await jw();

			// nextPageToken is checked first, and its text goes to g. Only when it is absent is
			// newStartPageToken read and passed to the one-argument SendRequest overload.
			if (await TrySelectAsync("/json/nextPageToken"))
			{
				g(GetResponseText());
			}
			else if (await TrySelectAsync("/json/newStartPageToken"))
			{
				SendRequest(GetResponseText());
			}
		}

		public async Task LoadAbout()
		{
			// Each quota, user and capability field below is set only if its JSON path is found,
			// so a missing field keeps the value about.Clear() gave it.
			mE("canCreateDrives,storageQuota(usageInDrive,limit,usage,usageInDriveTrash),user(emailAddress,displayName,permissionId)");
			await SendRequest("/drive/v3/about", 1, "");
			// The clear comes after the request, so if SendRequest throws, the previous about
			// values stay in place.
			about.Clear();
			if (await TrySelectAsync("/json/canCreateDrives"))
			{
				about.SetCanCreateDrives(IsSelectedTrue());
			}
			if (await TrySelectAsync("/json/storageQuota/usageInDrive"))
			{
				about.SetUsageInDrive(GetResponseLong());
			}
			if (await TrySelectAsync("/json/user/emailAddress"))
			{
				about.SetEmailAddress(GetResponseText());
			}
			if (await TrySelectAsync("/json/user/displayName"))
			{
				about.SetDisplayName(GetResponseText());
			}
			if (await TrySelectAsync("/json/user/permissionId"))
			{
				about.SetPermissionId(GetResponseText());
			}
			if (await TrySelectAsync("/json/storageQuota/limit"))
			{
				about.SetStorageLimit(GetResponseLong());
			}
			if (await TrySelectAsync("/json/storageQuota/usage"))
			{
				about.SetStorageUsage(GetResponseLong());
			}
			if (await TrySelectAsync("/json/storageQuota/usageInDriveTrash"))
			{
				about.SetUsageInDriveTrash(GetResponseLong());
			}
		}

		public async Task LoadFileList(string resourceIds)
		{
			StringList2 folderIdList = new StringList2();
			// A non-empty revisionFilter switches to the short field list and to the p("") reset
			// instead of Z("").
			bool useMinimalFields = revisionFilter.Length() > 0;
			// folderIdList is filled from resourceIds using "," as the separator, and the loop
			// below walks it in order.
			AddFieldsQuery(resourceIds, ",", folderIdList);

			try
			{
				ObjectList2 files = new ObjectList2();
				// Files are fetched one request per id, in input order, and are published only
				// after all succeed, so a failure leaves resources untouched.
				for (int folderIndex = 0; folderIndex < folderIdList.Count(); folderIndex++)
				{
					UploadRequest currentFile = new UploadRequest();
					TextBuffer2 fieldsBuilder = new TextBuffer2();
					// The check ignores case, so "Default" also picks a built-in list; any other
					// fieldsMode text is sent as the field list unchanged.
					if (fieldsMode.EqualsIgnoreCase("default"))
					{
						fieldsBuilder.Set(useMinimalFields ? "id,mimeType,modifiedTime,originalFilename,md5Checksum,size" : "copyRequiresWriterPermission,createdTime,description,fullFileExtension,iconLink,id,md5Checksum,mimeType,modifiedTime,name,originalFilename,owners(displayName,emailAddress),parents,driveId,resourceKey,size,starred,trashed,viewedByMe,webViewLink");
					}
					else
					{
						fieldsBuilder.Set(fieldsMode.GetText());
					}
					await FetchFileMetadata(folderIdList.Get(folderIndex), fieldsBuilder.GetText(), currentFile);
					files.Add(currentFile);
				}

				if (useMinimalFields)
				{
					resources.Clear();
					p("");
				}
				else
				{
					resources.Clear();
					Z("");
				}
				// Resources are added and events fired in the same order as the ids were given.
				for (int i = 0; i < files.Count; i++)
				{
					UploadRequest resultFile = (UploadRequest)files[i];
					resources.Add(resultFile);
					FireResourceList(resultFile.GetToken(), resultFile.Name(), resultFile.GetHeader(), resultFile.GetMethod(), resultFile.GetRetryCount(), resultFile.GetExtra(), resultFile.GetUrl(), resultFile.Md5Checksum(), resultFile.GetPosition(), resultFile.IsDone());
				}
			}
			finally
			{
				// GE() runs whether the fetches succeed or throw.
				GE();
			}
		}

		public async Task LoadSharedDrive(string driveId)
		{
			RequireResourceId(driveId, "Must specify a shared drive Id when calling this method.", true);
			TextBuffer2 requestUrl = new TextBuffer2();
			ChunkStatus sharedDrive = new ChunkStatus();
			requestUrl.Set("/drive/v3/drives");
			requestUrl.Append('/');
			// The id is URL-encoded so that characters such as '/' stay inside one path segment.
			requestUrl.AppendUrlEncoded(driveId);
			mE("capabilities,createdTime,hidden,id,name,restrictions");
			v(domainAdminAccess, "useDomainAdminAccess", "true");

			await SendRequest(requestUrl.GetText(), 1, "");
			await oS("/json", sharedDrive);

			// The list is cleared only after the response is parsed, so after success it holds
			// exactly this one drive.
			sharedDrives.Clear();
			mf("");
			sharedDrives.Add(sharedDrive);
			FireSharedDriveList(sharedDrive.GetSubject(), sharedDrive.GetSummary(), sharedDrive.GetTitle(), sharedDrive.IsValid(), sharedDrive.GetIndex(), sharedDrive.GetTotal());
		}

		public async Task LoadPermission(string fileId, string permissionId)
		{
			RequireResourceId(fileId, "Must specify a file, folder, or shared drive Id when calling this method.", true);
			RequireResourceId(permissionId, "Must specify a permission Id when calling this method.", true);
			TextBuffer2 requestUrl = new TextBuffer2();
			UploadWindow permission = new UploadWindow();
			requestUrl.Set("/drive/v3/files");
			requestUrl.Append('/');
			requestUrl.AppendUrlEncoded(fileId);
			requestUrl.Append("/permissions/");
			// With fileId "f" and permissionId "p", the path becomes
			// /drive/v3/files/f/permissions/p.
			requestUrl.AppendUrlEncoded(permissionId);
			SetQueryParameter("supportsAllDrives", "true");
			mE("allowFileDiscovery,domain,emailAddress,id,role,type");
			v(domainAdminAccess, "useDomainAdminAccess", "true");

			await SendRequest(requestUrl.GetText(), 1, "");
			await p("/json", permission);

			// As with shared drives, the old list survives a failed request, and after success it
			// holds only this permission.
			permissionList.Clear();
			b("");
			permissionList.Add(permission);
			FirePermissionList(permission.PermissionId(), permission.GetWidth(), permission.GetHeight(), permission.GetFooter(), permission.GetCaption(), permission.GetEnabled());
		}

		public async Task LoadParents(string resourceId)
		{
			RequireResourceId(resourceId, "Must specify a resource Id when calling this method.", true);
			UploadRequest parentsResource = new UploadRequest();

			try
			{
				// keepRequestState stays true for the metadata fetch and the mj call, and the
				// finally block resets it even if either throws.
				keepRequestState = true;
				eh();
				await FetchFileMetadata(resourceId, "parents", parentsResource);
				await mj(parentsResource.GetNote());
			}
			finally
			{
				keepRequestState = false;
			}
		}

		public async Task LoadFolderQuery(string folderIds)
		{
			StringList2 Q;
			TextBuffer2 A;
			int G;

			Q = new StringList2();
			AddFieldsQuery(folderIds, ",", Q);
			// An input that yields no ids, such as an empty string, fails here with code 604
			// before any request is made.
			if (Q.Count() == 0) throw new ApiException(604, "Must supply at least one folder Id when calling this method.");
			A = new TextBuffer2();
			// Ids "a,b" produce "'a' in parents or 'b' in parents", which is stored as "q" in
			// queryParams.
			for (G = 0; G < Q.Count(); G++)
			{
				if (G > 0)
				{
					A.Append(" or ");
				}
				A.Append('\'');
				A.Append(Q.Get(G));
				A.Append("' in parents");
			}
			U(queryParams, "q", A.GetText(), true);

			await mC(true);
		}

		public async Task CheckUploadStatus()
		{
			TextBuffer2 path;
			int savedChunkSize;

			RequireName(resumeUrl.GetText(), "ResumeURL must be set before calling this method.");

			// The current redirect limit and other headers are saved here so the finally block can
			// restore them after the probe.
			savedChunkSize = GetRedirectLimit();
			path = new TextBuffer2();
			TextBuffer2 entityPart = new TextBuffer2();
			path.Set(base.GetOtherHeaders());
			entityPart.Append("Content-Length: 0\r\n");
			entityPart.Append("Content-Range: bytes */*\r\n");
			SetRedirectLimit(0);
			base.SetOtherHeaders(entityPart.GetText());

			try
			{
				try
				{
					checkingUploadStatus = true;
					await SendRequest(resumeUrl.GetText(), 5, "");
				}
				catch (ApiException)
				{
					// An ApiException is swallowed when jS() returns 0 or less and rethrown
					// otherwise.
					if (jS() > 0)
					{
						throw;
					}
				}
			}
			finally
			{
				SetRedirectLimit(savedChunkSize);
				base.SetOtherHeaders(path.GetText());
				checkingUploadStatus = false;
			}
		}

		public async Task LoadStartPageToken()
		{
			TextBuffer2 changesServiceURL;
			{
				changesServiceURL = new TextBuffer2();
			}

			changesServiceURL.Set("/drive/v3/changes");
			changesServiceURL.Append("/startPageToken");

			SetQueryParameter("supportsAllDrives", "true");
			// Unlike LoadChangesList, driveId is passed here whether or not inSharedDrive is set.
			jM("driveId", sharedDriveId.GetText());

			await SendRequest(changesServiceURL.GetText(), 1, "");

			base.SelectPath("/json/startPageToken");
			// The startPageToken text goes to the same one-argument SendRequest overload used for
			// newStartPageToken.
			SendRequest(GetResponseText());
		}
	}
}
