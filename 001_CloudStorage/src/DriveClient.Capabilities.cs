/*
 * Reads a file's JSON metadata into a ChunkStatus listener and opens a resumable upload session.
 * ReadFlagsAsync packs boolean fields under a JSON path into a bit mask, and LoadCapabilitiesAsync
 * uses it for capabilities and restrictions while passing other fields across as strings or
 * booleans. Each ReadBoolValue or ReadStringValue call comes only after HasJsonValue has returned
 * true for that path. CreateUploadSessionAsync swaps in its own headers and query parameters,
 * sends the request, then keeps the Location header in uploadSessionUrl.
 */
using System.Threading.Tasks;

namespace CloudStorage {
	internal partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient {
		/// <summary>
		/// Position is meaningful: name i becomes bit i of the mask, so inserting or reordering
		/// entries shifts every later bit.
		/// </summary>
		private static readonly string[] CapabilityNames = {
			"/canAddChildren",
			"/canChangeCopyRequiresWriterPermissionRestriction",
			"/canChangeDomainUsersOnlyRestriction",
			"/canChangeDriveBackground",
			"/canChangeDriveMembersOnlyRestriction",
			"/canComment",
			"/canCopy",
			"/canDeleteChildren",
			"/canDeleteDrive",
			"/canDownload",
			"/canEdit",
			"/canListChildren",
			"/canManageMembers",
			"/canReadRevisions",
			"/canRename",
			"/canRenameDrive",
			"/canShare",
			"/canTrashChildren"
		};

		/// <summary>
		/// Same bit rule, so "/domainUsersOnly" being true sets bit 2, value 4.
		/// </summary>
		private static readonly string[] RestrictionNames = {
			"/adminManagedRestrictions",
			"/copyRequiresWriterPermission",
			"/domainUsersOnly",
			"/driveMembersOnly"
		};

		private async Task<int> ReadFlagsAsync(string basePath, string[] names) {
			int flags = 0;
			for (int i = 0; i < names.Length; i++) {
				// An absent path short-circuits before ReadBoolValue, so missing and false fields
				// both leave the bit clear; names 0 and 3 true give 1 | 8 = 9.
				if (await HasJsonValue(basePath, names[i]) && ReadBoolValue()) {
					flags |= 1 << i;
				}
			}
			return flags;
		}

		private async Task LoadCapabilitiesAsync(string fileId, ChunkStatus listener) {
			if (await HasJsonValue(fileId, "/capabilities")) {
				// The base path is fileId followed by "/capabilities", and each flag name is
				// looked up beneath it.
				TextBuffer2 capabilityRequest = new TextBuffer2();
				capabilityRequest.Set(fileId);
				capabilityRequest.Append("/capabilities");
				int capabilityFlags = await ReadFlagsAsync(capabilityRequest.GetText(), CapabilityNames);
				listener.SetIndex(capabilityFlags);
			}
			if (await HasJsonValue(fileId, "/createdTime")) {
				listener.SetTitle(this.ReadStringValue());
			}
			if (await HasJsonValue(fileId, "/hidden")) {
				listener.SetValid(ReadBoolValue());
			}
			if (await HasJsonValue(fileId, "/id")) {
				listener.SetSubject(this.ReadStringValue());
			}
			if (await HasJsonValue(fileId, "/name")) {
				listener.SetSummary(this.ReadStringValue());
			}
			if (await HasJsonValue(fileId, "/restrictions")) {
				TextBuffer2 restrictionRequest = new TextBuffer2();
				restrictionRequest.Set(fileId);
				restrictionRequest.Append("/restrictions");
				int restrictionFlags = await ReadFlagsAsync(restrictionRequest.GetText(), RestrictionNames);
				listener.SetTotal(restrictionFlags);
			}
		}

		private async Task CreateUploadSessionAsync(long fileSize, string mimeType, string parentId) {
			TextBuffer2 sessionUrlBuilder = new TextBuffer2();
			TextBuffer2 headerBuilder = new TextBuffer2();
			TextBuffer2 bodyBuilder = new TextBuffer2();
			// Saves the current headers so the finally block can put them back after the request.
			bodyBuilder.Set(GetOtherHeaders());
			headerBuilder.Set(GetOtherHeaders());
			// Adds a CRLF so the first header appended next does not run into the last existing
			// line.
			if (headerBuilder.Length() > 0 && !headerBuilder.EndsWith("\r\n")) {
				headerBuilder.Append("\r\n");
			}
			if (reportUploadLength) {
				headerBuilder.Append("X-Upload-Content-Length");
				headerBuilder.Append(": ");
				headerBuilder.AppendNumber(fileSize);
				headerBuilder.Append("\r\n");
			}
			if (RequireResourceId(mimeType) != 0) {
				headerBuilder.Append("X-Upload-Content-Type");
				headerBuilder.Append(": ");
				headerBuilder.Append(mimeType);
				headerBuilder.Append("\r\n");
			}
			sessionUrlBuilder.Set("/upload/drive/v3/files");
			if (RequireResourceId(parentId) > 0) {
				sessionUrlBuilder.AppendChar('/');
				sessionUrlBuilder.AppendUrlEncoded(parentId);
			}
			SetQueryParameter("supportsAllDrives", "true");
			SetQueryParameter("uploadType", "resumable");
			SetOtherHeaders(headerBuilder.GetText());
			// The finally block restores the saved headers even when the request throws.
			try {
				await ExecuteRequestAsync(sessionUrlBuilder.GetText(), RequireResourceId(parentId) == 0 ? 2 : 7, httpSession.GetBody(), false);
			} finally {
				SetOtherHeaders(bodyBuilder.GetText());
			}
			uploadSessionUrl.Set(GetResponseHeader("Location"));
			// An empty Location header means no session URL came back, which is raised as error
			// 600.
			if (uploadSessionUrl.Length() == 0) {
				throw new ApiException(600, "Failed to create upload session.");
			}
		}
	}
}
