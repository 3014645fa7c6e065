/*
 * Reads a folder or file resource, lists folder items, search results or file versions page by
 * page, and copies the signed-in user's profile fields into a sink. FetchItem checks entries
 * already held in webhookList through FindWebhook before calling RefreshFolder. ListItems sends
 * the request, then LoadEntries parses each returned entry into webhookList and raises
 * FireResourceList for it. The paging cursors V, dcr and dcu and the last mode in dda persist
 * between ListItems calls, so a repeated call with the same mode continues from the stored cursor.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;

namespace CloudStorage {
  internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {
    /// <summary>
    /// Falls back to a server request only when FindWebhook finds no entry for Path.
    /// </summary>
    internal async Task FetchItem(System.String Path, FileRequestOptions Target) {
      FileRequestOptions Result = FindWebhook(Path);
      if (Result != null) {
        Target.po(Result);
      }
      else {
        await RefreshFolder(Path, Target);
      }
    }
    /// <summary>
    /// The "fields" header is added only when AdditionalHeaders has none, so a caller's own field
    /// list is sent unchanged.
    /// </summary>
    internal async Task RefreshFolder(System.String FolderPath, FileRequestOptions Fields) {
      TextBuffer2 Request = new TextBuffer2();
      AppendResourcePath("", FolderPath, Request);
      if (!ContainsHeader(AdditionalHeaders, "fields")) {
        AddHeader("fields", defaultResourceFields.GetText());
      }
      try {
        ddb = true;
        await SendCommandAsync(Request.GetText(), 1, "");
      }
      catch (ApiException ApiError) {
        if (ApiError.GetCode() == 702) {
          Request.Append("/trash");
          await SendCommandAsync(Request.GetText(), 1, "");
        }
        else {
          throw;
        }
      } finally {
        ddb = false;
        Reset();
      }
      await ParseResourceAsync("/json", Fields);
    }
    /// <summary>
    /// Mode 0 lists folder items with marker paging, 2 lists them with offset paging, 1 searches
    /// with FolderId as the query text, and 3 lists versions.
    /// </summary>
    internal async Task ListItems(int Mode, System.String FolderId) {
      TextBuffer2 Request = new TextBuffer2();
      bool HasMore = false;
      switch (Mode) {
        case 0:
        case 2:
          AppendResourcePath("/items", FolderId, Request);
          if (maxResults > 0) {
            AddHeaderInt("limit", maxResults);
          }
          if (Mode == 0) {
            AddHeader("usemarker", "true");
          }
          // A cursor is sent only when the previous call used the same mode. For example, a mode 2
          // call after a mode 0 call starts from the first page even if V is non-empty.
          HasMore = dda == Mode && V.Length() > 0;
          if (HasMore) {
            AddHeader(Mode == 0 ? "marker" : "offset", V.GetText());
          }
          break;
        case 1:
          Request.Set("https://api.box.com/2.0/search"
            );
          AddHeader("query"
            , FolderId);
          if (maxSearchResults > 0) {
            AddHeaderInt("limit", maxSearchResults
              );
          }
          HasMore = dcr.Length() > 0;
          if (HasMore) {
            AddHeader("offset", dcr.GetText()
              );
          }
          // Strips every "d:" from an existing ancestor_folder_ids parameter before the search is
          // sent.
          int AncestorIndex = FindHeaderIndex(folderItems, "ancestor_folder_ids");
          if (AncestorIndex > -1) {
            QueryParam Ancestor = (QueryParam)folderItems[AncestorIndex];
            TextBuffer2 AncestorRequest = new TextBuffer2();
            AncestorRequest.Set(Ancestor.GetValue());
            AncestorRequest.Replace("d:", "");
            Ancestor.SetValue(AncestorRequest.GetText());
          }
          break;
        case 3:
          AppendResourcePath("/versions"
            , FolderId, Request);
          if (maxResults > 0) {
            AddHeaderInt("limit", maxResults
              );
          }
          HasMore = dcu.Length() > 0;
          if (HasMore) {
            AddHeader("offset", dcu.GetText()
              );
          }
          break;
      }
      if (Mode != 3) {
        AddHeader("fields", defaultResourceFields.GetText());
      }
      skipQueryParameters = true;
      await SendCommandAsync(Request.GetText(), 1, "");
      // The list is kept only when AccumulatePages is set and this call continued the previous
      // mode's paging. A first page or a mode change always starts a new list.
      if (!(AccumulatePages && dda == Mode) || !HasMore) {
        webhookList.Clear(); // clear the "current" buffer, unless we're asking for more data
      }
      // Only versions pass FolderId on, so version entries record the file they belong to.
      await LoadEntries(Mode == 3 ? FolderId : "");
      switch (Mode) {
        case 0:
          bool HasMoreResult = await TrySelectAsync("/json/next_marker"
            );
          // Stores the next marker when one is present and IsSelectedNull() is false; otherwise stores an
          // empty string, which ends marker paging.
          q(HasMoreResult && !IsSelectedNull() ? this.GetResponseText() : "");
          break;
        case 1:
          await UpdatePagingAsync(dcr);
          break;
        case 2:
          await UpdatePagingAsync(V);
          break;
        case 3:
          await UpdatePagingAsync(dcu);
          break;
      }
      // Recorded last, so the next call's HasMore check compares against this mode.
      dda = Mode;
    }
    /// <summary>
    /// Each field is passed to the sink only if it is present in the response, so absent fields
    /// leave the sink's value untouched.
    /// </summary>
    internal async Task LoadUserInfo(IUserInfoSink Sink) {
      bool HasAddress = await TrySelectAsync("/json/address");
      if (HasAddress) {
        Sink.U(this.GetResponseText());
      }
      bool HasCreatedAt = await TrySelectAsync("/json/created_at");
      if (HasCreatedAt) {
        Sink.b(this.GetResponseText());
      }
      bool HasLogin = await TrySelectAsync("/json/login");
      if (HasLogin) {
        Sink.T(this.GetResponseText());
      }
      bool HasEnterpriseId = await TrySelectAsync("/json/enterprise/id");
      if (HasEnterpriseId) {
        Sink.l(this.GetResponseText());
      }
      bool HasId = await TrySelectAsync("/json/id");
      if (HasId) {
        Sink.r(this.GetResponseText());
      }
      bool HasMaxUploadSize = await TrySelectAsync("/json/max_upload_size");
      if (HasMaxUploadSize) {
        Sink.v(this.GetResponseLong());
      }
      bool HasModifiedAt = await TrySelectAsync("/json/modified_at");
      if (HasModifiedAt) {
        Sink.I(this.GetResponseText());
      }
      bool HasName = await TrySelectAsync("/json/name");
      if (HasName) {
        Sink.a(this.GetResponseText());
      }
      bool HasPhone = await TrySelectAsync("/json/phone");
      if (HasPhone) {
        Sink.x(this.GetResponseText());
      }
      bool HasRole = await TrySelectAsync("/json/role");
      if (HasRole) {
        // Role and status text are converted by GetAdminRole and GetDeleteRestriction before being
        // passed on.
        Sink.W(GetAdminRole(this.GetResponseText()));
      }
      bool HasStatus = await TrySelectAsync("/json/status");
      if (HasStatus) {
        Sink.H(GetDeleteRestriction(this.GetResponseText()));
      }
      bool HasTags = await TrySelectAsync("/json/my_tags");
      if (HasTags) {
        StringList2 TagList = new StringList2();
        // Tags are collected into TagList and joined with commas, so ["a","b"] becomes "a,b".
        M(TagList);
        WriteJoinedValues(TagList, ",", tempBuilder2);
        Sink.K(tempBuilder2.GetText());
      }
      bool HasSpaceAmount = await TrySelectAsync("/json/space_amount");
      if (HasSpaceAmount) {
        Sink.Y(this.GetResponseLong());
      }
      bool HasSpaceUsed = await TrySelectAsync("/json/space_used");
      if (HasSpaceUsed) {
        Sink.J(this.GetResponseLong());
      }
    }
    internal async Task LoadEntries(System.String FolderId) {
      TextBuffer2 Request = new TextBuffer2();
      SelectPath("/json/entries");
      int EntryCount = this.GetChildCount();
      int Index;
      // Entry paths are 1-based, from [1] to [EntryCount]. A count of zero adds nothing.
      for (Index = 1; Index <= EntryCount; Index += 1) {
        Request.Format("/json/entries/[%d]", new object[] {
            Index}
          );
        Q(Request.GetText(), "/type");
        // Entries whose type is "web_link" are skipped. With three entries where the second is a
        // web link, two are added and two events are fired.
        if (CompareNames("web_link", this.GetResponseText()) != 0) {
          FileRequestOptions Entry = new FileRequestOptions();
          Entry.F(FolderId);
          await ParseResourceAsync(Request.GetText(), Entry);
          webhookList.Add(Entry);
          FireResourceList(Entry.I(), Entry.bR(), Entry.q()
            , Entry.bl(), Entry.D(), Entry.Z(), Entry.bq(), Entry.bI(), Entry.v(), Entry.l(),
            Entry.bE(), Entry.bC());
        }
      }
    }
  }
}
