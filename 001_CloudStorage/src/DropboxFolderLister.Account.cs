/*
 * Copies values out of an already-parsed JSON response, using path queries, onto result objects.
 * Account fields and space usage go into an UploadState. Each listed entry becomes an UploadPlan
 * that is added to Resources and reported through FireResourceList. GetText and GetLong take no
 * path, so each reads the value at the path chosen by the HasPathAsync or SelectPath call just
 * before it.
 */
using System.Threading.Tasks;

namespace CloudStorage {

  internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient {
    /// <summary>
    /// Retrieve user account data.
    /// </summary>
    private async Task LoadAccountInfoAsync(UploadState response) {
      // Every field is optional. When a path is absent its setter is skipped, so the UploadState
      // keeps whatever value it already held.
      if (await HasPathAsync("/json/country")) {
        response.SetCountry(GetText());
      }

      if (await HasPathAsync("/json/name/display_name")) {
        response.SetName(GetText());
      }

      if (await HasPathAsync("/json/email")) {
        response.SetEmail(GetText());
      }

      if (await HasPathAsync("/json/name/given_name")) {
        response.SetGivenName(GetText());
      }

      if (await HasPathAsync("/json/root_info/home_path")) {
        response.SetEtag(GetText());
      }

      if (await HasPathAsync("/json/root_info/home_namespace_id")) {
        response.SetHomeNamespaceId(GetText());
      }

      if (await HasPathAsync("/json/account_id")) {
        response.SetFolder(GetText());
      }

      if (await HasPathAsync("/json/name/surname")) {
        response.SetMode(GetText());
      }

      if (await HasPathAsync("/json/root_info/root_namespace_id")) {
        response.SetOwner(GetText());
      }

      if (await HasPathAsync("/json/team/id")) {
        response.SetTeamId(GetText());
      }

      if (await HasPathAsync("/json/team_member_id")) {
        response.SetLabel(GetText());
      }

      if (await HasPathAsync("/json/team/name")) {
        response.SetSessionId(GetText());
      }

      if (await HasPathAsync("/json/account_type/.tag")) {
        // The tag text goes through ParseAccountType before it is stored.
        response.SetRetryCount(ParseAccountType(GetText()));
      }
    }

    /// <summary>
    /// Retrieve the space usage and allocation of the account.
    /// </summary>
    private async Task LoadSpaceUsageAsync(UploadState sink) {
      bool usedAvailable;

      usedAvailable = await HasPathAsync("/json/used");
      if (usedAvailable) {
        sink.SetTimestamp(GetLong());
      }

      // The tag is selected without a presence check, and Compare returning 0 means the allocation
      // is "individual".
      SelectPath("/json/allocation/.tag");
      if (Compare("individual", GetText()) == 0) {
        if (await HasPathAsync("/json/allocation/allocated")) {
          sink.SetChunkSize(GetLong());
        }
      } else {
        // For any other allocation, the team-wide allocated and used figures fill position and
        // total bytes. The user's share within the team goes into chunk size.
        if (await HasPathAsync("/json/allocation/allocated")) {
          sink.SetPosition(GetLong());
        }

        if (await HasPathAsync("/json/allocation/used")) {
          sink.SetTotalBytes(GetLong());
        }

        if (await HasPathAsync("/json/allocation/user_within_team_space_allocated")) {
          sink.SetChunkSize(GetLong());
        }

        // A chunk size still at 0 falls back to the team allocation. For example, allocated 5000
        // with no per-user share gives a chunk size of 5000.
        if (sink.GetChunkSize() == 0) {
          sink.SetChunkSize(sink.GetPosition());
        }
      }
    }

    /// <summary>
    /// Load the listed entries and report each of them.
    /// </summary>
    private async Task LoadEntriesAsync() {
      TextBuffer2 pathBuffer = new TextBuffer2();
      UploadPlan entry;

      bool isDeleted = await HasPathAsync("/json/is_deleted");
      // Entries are marked finished only when the response has is_deleted and IncludeDeleted()
      // also returns true.
      bool includeMetadata = isDeleted && IncludeDeleted();

      bool hasMatches = await HasPathAsync("/json/matches");
      // Search results come under matches. Otherwise the entries array is selected, so that
      // ChildCount counts the array selected last.
      if (!hasMatches) {
        SelectPath("/json/entries");
      }

      int entryCount = ChildCount();

      // Path indices are 1-based, so three entries produce /json/entries/[1] through
      // /json/entries/[3].
      for (int index = 1; index <= entryCount; index++) {
        entry = new UploadPlan();
        pathBuffer.Format(hasMatches ? "/json/matches/[%d]/metadata/metadata" : "/json/entries/[%d]", new object[] { index });
        await LoadMetadataAsync(pathBuffer.ToText(), entry);

        if (includeMetadata) {
          entry.SetFinished(true);
        }

        Resources.Add(entry);
        FireResourceList(entry.GetName(), entry.GetSuffix(), entry.GetBody(), entry.GetAttempts(), entry.GetFolder(), entry.GetSize(), entry.GetModifiedTime(), entry.GetContentHash(), entry.GetDescription(), entry.IsFinished());
      }
    }
  }
}
