/*
 * Wraps the Drive v3 REST endpoints as async client operations: listing permissions, revisions and
 * shared drives, changing parents, permissions and drive visibility, fetching resources, and
 * sending arbitrary requests. Each operation checks the required Ids with RequireResourceId,
 * builds a path with URL-encoded Ids, sets query parameters and then sends the request. The three
 * list methods share one paging pattern: a stored page token is sent, the collection is cleared
 * unless results are being accumulated onto a later page, the reply is parsed into it, and the
 * next token is saved or cleared. The batchInProgress flag is raised around multi-request
 * operations.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient
	{
		public async Task ListPermissions(
			string fileId)
		{
			RequireResourceId(fileId, "Must specify a file, folder, or shared drive Id when calling this method.", true);
			TextBuffer2 sb = new TextBuffer2();
			sb.Set("/drive/v3/files");
			sb.AppendChar('/');
			sb.AppendEncoded(fileId);
			sb.Append("/permissions");
			SetQueryParameter("supportsAllDrives", "true");
			SetFieldsParameter("permissions(allowFileDiscovery,domain,emailAddress,id,role,type),nextPageToken");
			// An empty stored token sends no pageToken, so the first page is requested.
			SetOptionalQueryParameter("pageToken", permissionsPageToken.GetText());
			// A page size of -1 leaves pageSize out of the request.
			SetQueryParameterIf((permissionsPageSize != (-1)), "pageSize", permissionsPageSize);
			SetQueryParameterIf(useDomainAdminAccess, "useDomainAdminAccess", "true");
			await SendRequest(sb.GetText(), 1, "");
			// Clearing happens when accumulation is off or this is a first page. With
			// accumulateResults on, call one (empty token) clears, parses and stores the returned
			// token; call two sends that token and appends without clearing.
			if ((!accumulateResults) || (permissionsPageToken.GetLength() == 0))
			{
				permissions.Clear();
			}
			await ParsePermissions();
			bool hasMore = await JsonPathExists("/json/nextPageToken");
			// When no nextPageToken is returned the token is reset to empty, so the next call
			// starts again at page one.
			SetPermissionsPageToken(hasMore ? GetSelectedText() : "");
		}

		public async Task Setup()
		{
			await SetupCore(false);
		}

		public async Task ListRevisions(
			string fileId)
		{
			RequireResourceId(fileId, "Must specify a file Id when calling this method.", true);
			TextBuffer2 sb = new TextBuffer2();
			sb.Set("/drive/v3/files");
			sb.AppendChar('/');
			sb.AppendEncoded(fileId);
			sb.Append("/revisions");
			SetQueryParameterIf((revisionsPageSize != (-1)), "pageSize", revisionsPageSize);
			SetOptionalQueryParameter("pageToken", revisionsPageToken.GetText());
			SetFieldsParameter("revisions(id,mimeType,modifiedTime,originalFilename,md5Checksum,size),nextPageToken");
			await SendRequest(sb.GetText(), 1, "");
			// Same clear-then-append rule as the permissions listing, keyed on the revisions
			// token.
			if ((!accumulateResults) || (revisionsPageToken.GetLength() == 0))
			{
				revisions.Clear();
			}
			await ParseRevisions();
			bool hasMore = await JsonPathExists("/json/nextPageToken");
			SetRevisionsPageToken(hasMore ? GetSelectedText() : "");
		}

		public async Task ListDrives()
		{
			SetFieldsParameter("drives(capabilities,createdTime,hidden,id,name,restrictions),nextPageToken");
			SetOptionalQueryParameter("pageToken", drivesPageToken.GetText());
			SetQueryParameterIf((drivesPageSize != (-1)), "pageSize", drivesPageSize);
			SetQueryParameterIf(useDomainAdminAccess, "useDomainAdminAccess", "true");
			await SendRequest("/drive/v3/drives", 1, "");
			// Same paging rule, keyed on the drives token.
			if ((!accumulateResults) || (drivesPageToken.GetLength() == 0))
			{
				drives.Clear();
			}
			await ParseDrives();
			bool hasMore = await JsonPathExists("/json/nextPageToken");
			SetDrivesPageToken(hasMore ? GetSelectedText() : "");
		}

		public async Task UpdateParents(
			string fileId,
			string removeParents)
		{
			RequireResourceId(fileId, "Must specify a resource Id when calling this method.", true);
			UploadRequest sb = new UploadRequest();
			try
			{
				// The flag is set before ClearState so that both requests, the metadata read and
				// the parent change, run as one batch.
				batchInProgress = true;
				ClearState();
				// Reads only the parents field into sb, and its note is then passed to
				// ModifyParents together with the parents to remove.
				await FetchFileMetadata(fileId, "parents", sb);
				await ModifyParents(fileId, sb.GetNote(), removeParents);
			}
			finally
			{
				batchInProgress = false;
			}
		}

		public async Task RemoveItem(
			string resourceId,
			string name)
		{
			RequireResourceId(resourceId, "Must specify a resource Id when calling this method.", true);
			// Passes an empty string as the third argument, where UpdateParents passes its
			// removeParents value.
			await ModifyParents(resourceId, name, "");
		}

		public async Task UpdatePermission(
			string driveId,
			string permissionId)
		{
			RequireResourceId(driveId, "Must specify a shared drive Id when calling this method.", true);
			RequireResourceId(permissionId, "Must specify a permission Id when calling this method.", true);
			UploadWindow permission = new UploadWindow();
			permission.SetNotes(permissionId);
			permission.SetLevel(3);
			await ApplyPermission(driveId, permission);
		}

		public async Task FetchResource(
			string resourceId)
		{
			RequireResourceId(resourceId, "Must specify a resource Id when calling this method.", true);
			await RetrieveResource(resourceId, false);
		}

		public async Task FetchFlaggedResource(
			string resourceId)
		{
			RequireResourceId(resourceId, "Must specify a resource Id when calling this method.", true);
			await RetrieveResource(resourceId, true);
		}

		public async Task SendCustomRequest(
			string httpMethod,
			string requestPath,
			string content)
		{
			int methodCode = ParseHttpMethod(httpMethod, 1);
			// Any method code outside this set is rejected before a request is built.
			if (!((methodCode == 1) || (methodCode == 3) || (methodCode == 2) || (methodCode == 5) || (methodCode == 7) || (methodCode == 6)))
				throw new ApiException(202, "HttpMethod must be GET, HEAD, POST, PUT, PATCH, or DELETE.");
			if (LengthOf(requestPath) == 0)
				throw new ApiException(202, "RequestPath must not be empty.");
			TextBuffer2 sb = new TextBuffer2();
			sb.Set("/drive/v3");
			// A missing leading slash is added, so both "files" and "/files" become
			// "/drive/v3/files".
			if (requestPath[0] != '/')
				sb.AppendChar('/');
			sb.Append(requestPath);
			
			// Transfer state is reset before sending, and the reply is read into responseTarget.
			ResetTransfer(false, (-1L), false);
			await SendHttpRequest(sb.GetText(), methodCode, content, false);
			await ReadResponse(responseTarget, false);
			// The response event fires only when the reply has content.
			if (HasResponseContent())
			{
				TextBuffer2 data2 = new TextBuffer2();
				GetResponseText(data2);
				await FireResponse(data2);
			}
		}

		public async Task HideDrive(
			string driveId,
			bool hide)
		{
			RequireResourceId(driveId, "Must specify a shared drive Id when calling this method.", true);
			TextBuffer2 sb = new TextBuffer2();
			sb.Set("/drive/v3/drives");
			sb.AppendChar('/');
			sb.AppendEncoded(driveId);
			// The same drive path gets "/hide" or "/unhide" depending on the flag.
			sb.Append(hide ? "/hide" : "/unhide");
			await SendRequest(sb.GetText(), 2, "");
		}

		public async Task UpdatePermissions(
			string resourceId)
		{
			RequireResourceId(resourceId, "Must specify a resource Id when calling this method.", true);
			ClearState();
			batchInProgress = true;
			// Applies the permissions one by one. Items before a failing index are not undone
			// here.
			for (int i = 0; i < permissions.Count; i++)
			{
				UploadWindow item = (UploadWindow)permissions[i];
				try
				{
					await ApplyPermission(resourceId, item);
				}
				catch (Exception e)
				{
					// The flag is reset before rethrowing, because no finally block covers the
					// loop.
					batchInProgress = false;
					TextBuffer2 sb = new TextBuffer2();
					sb.Set("The following error occurred while processing the Permission item at index ");
					sb.AppendNumber(i);
					sb.Append(": ");
					sb.Append(ApiException.ErrorMessage(e));
					// Keeps the original error code and puts the failing index in front of the
					// message.
					throw new ApiException(ApiException.ErrorCode(e), sb.GetText());
				}
			}
			batchInProgress = false;
		}

		public async Task GetResource(
			string resourceId)
		{
			RequireResourceId(resourceId, "Must specify a resource Id when calling this method.", true);
			// Looks the Id up in the local collection, with no request made at this step.
			UploadRequest sb = FindResource(resourceId);
			if (sb == null)
			{
				TextBuffer2 sb2 = new TextBuffer2();
				// The pieces join to read "Resources collection property".
				sb2.Set("Could not find an item in the Resource");
				sb2.Append("s collection property");
				sb2.Append(" with the specified resource Id.");
				throw new ApiException(604, sb2.GetText());
			}
			await LoadResource("", "", sb, true);
		}
	}
}
