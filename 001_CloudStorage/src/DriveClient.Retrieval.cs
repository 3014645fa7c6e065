/*
 * Copies the fields of one JSON file resource, found under a given path, into an UploadRequest,
 * and loads the shared-drive array into sharedDrives. Every read goes through a current selection:
 * TrySelectAsync or SelectPath picks a node first, and then GetResponseText, GetResponseLong,
 * IsSelectedTrue or GetChildCount read from that node. A field that fails to select leaves its
 * record value unchanged. For each drive, AddPermissionAsync fills a ChunkStatus, which is then
 * stored and announced through FireSharedDriveList.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage {
	partial class DriveClient : ClientBase, IDriveFileOperations, ICertificateHolder, ICloudClient {
		  async Task RetrieveItemAsync(string path, UploadRequest record) {
		    if (await TrySelectAsync(path, "/copyRequiresWriterPermission")) {
		      // The selected boolean is stored negated, so a true field gives SetReady(false).
		      record.SetReady(!IsSelectedTrue());
		    }
		    if (await TrySelectAsync(path, "/createdTime")) {
		      record.SetUrl(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/description")) {
		      record.SetMethod(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/fullFileExtension")) {
		      record.SetHeader(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/iconLink")) {
		      record.SetBody(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/id")) {
		      record.SetToken(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/md5Checksum")) {
		      record.SetKey(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/mimeType")) {
		      record.SetSecret(GetResponseText());
		      // Retry count becomes 1 when the record's MimeType compares equal to the folder MIME
		      // type, and 0 otherwise.
		      record.SetRetryCount(CompareNames(record.MimeType(), "application/vnd.google-apps.folder") == 0 ? 1 : 0);
		    }
		    if (await TrySelectAsync(path, "/modifiedTime")) {
		      record.SetRegion(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/name")) {
		      record.SetBucket(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/originalFilename")) {
		      record.SetPrefix(GetResponseText());
		    }
		    // Array indices in these paths start at 1, so [1] is the first owner.
		    if (await TrySelectAsync(path, "/owners/[1]/displayName")) {
		      record.SetSuffix(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/owners/[1]/emailAddress")) {
		      record.SetLabel(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/parents")) {
		      TextBuffer2 parentsPath = new TextBuffer2();
		      parentsPath.Set(path);
		      parentsPath.Append("/parents");
		      StringList2 parents = new StringList2();
		      // The count comes from the /parents node that TrySelectAsync just selected, and is
		      // read before SelectChild moves the selection.
		      int parentCount = GetChildCount();
		      // m runs from 1 to parentCount inclusive, so two parents read children 1 and 2. With
		      // zero parents the list stays empty.
		      for (int m = 1; !(m > parentCount); m++) {
		        SelectChild(parentsPath.GetText(), m);
		        parents.Add(GetResponseText());
		      }
		      // The list, a comma and parentsPath are passed to I, and parentsPath's text
		      // afterwards becomes the note.
		      I(parents, ",", parentsPath);
		      record.SetNote(parentsPath.GetText());
		    }
		    if (await TrySelectAsync(path, "/driveId")) {
		      record.SetExtra(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/resourceKey")) {
		      record.SetTag(GetResponseText());
		    }
		    if (await TrySelectAsync(path, "/size")) {
		      record.SetPosition(GetResponseLong());
		    }
		    if (await TrySelectAsync(path, "/starred")) {
		      record.SetPaused(IsSelectedTrue());
		    }
		    if (await TrySelectAsync(path, "/trashed")) {
		      record.SetDone(IsSelectedTrue());
		    }
		    if (await TrySelectAsync(path, "/viewedByMe")) {
		      record.SetCanceled(IsSelectedTrue());
		    }
		    if (await TrySelectAsync(path, "/webViewLink")) {
		      record.SetError(GetResponseText());
		    }
		  }

		  async Task LoadSharedDrivesAsync() {
		    TextBuffer2 drivePath = new TextBuffer2();
		    drivePath.Set("/json/drives");
		    SelectPath(drivePath.GetText());
		    // An empty drives array skips the loop, so nothing is added or fired.
		    int driveCount = GetChildCount();
		    for (int index = 0; index < driveCount; index++) {
		      var drive = new ChunkStatus();
		      // The path is rebuilt on every pass because the previous pass appended to it. For
		      // index 0 it becomes "/json/drives/[1]".
		      drivePath.Set("/json/drives");
		      drivePath.Append("/[");
		      drivePath.AppendInt(index + 1);
		      drivePath.Append(']');
		      await AddPermissionAsync(drivePath.GetText(), drive);
		      // Each drive is stored before its event fires.
		      sharedDrives.Add(drive);
		      FireSharedDriveList(drive.GetSubject(), drive.GetSummary(), drive.GetTitle(), drive.IsValid(), drive.GetIndex(), drive.GetTotal());
		    }
		  }
	}
}
