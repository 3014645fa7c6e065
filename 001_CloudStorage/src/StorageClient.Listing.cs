using System;
using System.Diagnostics;
using System.Threading.Tasks;

namespace CloudStorage {
  internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {
    /// <summary>
    /// Uses the record returned by mH when there is one and only requests the path otherwise.
    /// </summary>
    internal async Task FetchItem(System.String Path, FileRequestOptions Target) {
      FileRequestOptions Result = mH(Path);
      if (Result != null) {
        Target.po(Result);
      }
      else {
        await T(Path, Target);
      }
    }
    internal async Task RefreshFolder(System.String FolderPath, FileRequestOptions Fields) {
      TextBuffer2 Request = new TextBuffer2();
      p("", FolderPath, Request);
      if (!jV(icp, "fields")) {
        jR("fields", defaultResourceFields.K());
      }
      try {
        ddb = true;
        await T(Request.K(), 1, "");
      }
      catch (ApiException ApiError) {
        // On error 702 the same request is retried once with "/trash" appended; any other error is
        // rethrown unchanged.
        if (ApiError.U() == 702) {
          Request.v("/trash");
          await T(Request.K(), 1, "");
        }
        else {
          throw;
        }
      } finally {
        ddb = false;
        GE();
      }
      // Reads the refreshed record only after the request, and a possible trash retry, has
      // completed.
      await S("/json", Fields);
    }
    internal async Task ListItems(int Mode, System.String FolderId) {
      TextBuffer2 Request = new TextBuffer2();
      bool HasMore = false;
      switch (Mode) {
        case 0:
        case 2:
          p("/items", FolderId, Request);
          if (dcl > 0) {
            jI("limit", dcl);
          }
          if (Mode == 0) {
            jR("usemarker", "true");
          }
          // A page token is sent only when the last listing used this same mode, so a marker saved
          // by one mode is never reused by another.
          HasMore = dda == Mode && V.W() > 0;
          if (HasMore) {
            // Mode 0 pages with a marker and mode 2 with an offset, both held in V; dda decides
            // whose token it is.
            jR(Mode == 0 ? "marker" : "offset", V.K());
          }
          break;
        case 1:
          Request.S("https://api.box.com/2.0/search"
            );
          jR("query"
            , FolderId);
          if (dcm > 0) {
            jI("limit", dcm
              );
          }
          HasMore = dcr.W() > 0;
          if (HasMore) {
            jR("offset", dcr.K()
              );
          }
          // Strips every "d:" from the ancestor folder filter value before the search is sent.
          int AncestorIndex = jG(dcc, "ancestor_folder_ids");
          if (AncestorIndex > -1) {
            QueryParam Ancestor = (QueryParam)dcc[AncestorIndex];
            TextBuffer2 AncestorRequest = new TextBuffer2();
            AncestorRequest.S(Ancestor.I());
            AncestorRequest.r("d:", "");
            Ancestor.e(AncestorRequest.K());
          }
          break;
        case 3:
          p("/versions"
            , FolderId, Request);
          if (dcl > 0) {
            jI("limit", dcl
              );
          }
          HasMore = dcu.W() > 0;
          if (HasMore) {
            jR("offset", dcu.K()
              );
          }
          break;
      }
      // Version listings are sent without the "fields" parameter.
      if (Mode != 3) {
        jR("fields", defaultResourceFields.K());
      }
      dcy = true;
      await T(Request.K(), 1, "");
      // Keeps previously read entries only when this call continues the same listing mode with a
      // page token; a new mode or a first page starts from an empty buffer.
      if (!(iby && dda == Mode) || !HasMore) {
        dcd.Clear(); // clear the "current" buffer, unless we're asking for more data
      }
      // Only version listings pass the id along; other modes pass an empty string.
      await mT(Mode == 3 ? FolderId : "");
      switch (Mode) {
        case 0:
          bool HasMoreResult = await l("/json/next_marker"
            );
          // Stores the next marker when one is present and pJ() is false; otherwise stores an
          // empty string, which ends marker paging.
          q(HasMoreResult && !pJ() ? ((ClientBase)this).I() : "");
          break;
        case 1:
          await mX(dcr);
          break;
        case 2:
          await mX(V);
          break;
        case 3:
          await mX(dcu);
          break;
      }
      // Recorded last, so the next call can tell whether it continues this mode.
      dda = Mode;
    }
    /// <summary>
    /// Each field is passed to the sink only when it is present in the response; absent fields
    /// leave the sink untouched.
    /// </summary>
    internal async Task LoadUserInfo(IUserInfoSink Sink) {
      bool HasAddress = await l("/json/address");
      if (HasAddress) {
        Sink.U(((ClientBase)this).I());
      }
      bool HasCreatedAt = await l("/json/created_at");
      if (HasCreatedAt) {
        Sink.b(((ClientBase)this).I());
      }
      bool HasLogin = await l("/json/login");
      if (HasLogin) {
        Sink.T(((ClientBase)this).I());
      }
      bool HasEnterpriseId = await l("/json/enterprise/id");
      if (HasEnterpriseId) {
        Sink.l(((ClientBase)this).I());
      }
      bool HasId = await l("/json/id");
      if (HasId) {
        Sink.r(((ClientBase)this).I());
      }
      bool HasMaxUploadSize = await l("/json/max_upload_size");
      if (HasMaxUploadSize) {
        Sink.v(((ClientBase)this).Z());
      }
      bool HasModifiedAt = await l("/json/modified_at");
      if (HasModifiedAt) {
        Sink.I(((ClientBase)this).I());
      }
      bool HasName = await l("/json/name");
      if (HasName) {
        Sink.a(((ClientBase)this).I());
      }
      bool HasPhone = await l("/json/phone");
      if (HasPhone) {
        Sink.x(((ClientBase)this).I());
      }
      bool HasRole = await l("/json/role");
      if (HasRole) {
        Sink.W(mS(((ClientBase)this).I()));
      }
      bool HasStatus = await l("/json/status");
      if (HasStatus) {
        Sink.H(mR(((ClientBase)this).I()));
      }
      bool HasTags = await l("/json/my_tags");
      if (HasTags) {
        StringList2 TagList = new StringList2();
        M(TagList);
        I(TagList, ",", ics);
        Sink.K(ics.K());
      }
      bool HasSpaceAmount = await l("/json/space_amount");
      if (HasSpaceAmount) {
        Sink.Y(((ClientBase)this).Z());
      }
      bool HasSpaceUsed = await l("/json/space_used");
      if (HasSpaceUsed) {
        Sink.J(((ClientBase)this).Z());
      }
    }
    internal async Task LoadEntries(System.String FolderId) {
      TextBuffer2 Request = new TextBuffer2();
      v("/json/entries");
      int EntryCount = ((ClientBase)this).C();
      int Index;
      // Entries are numbered from 1 in the path.
      for (Index = 1; Index <= EntryCount; Index += 1) {
        Request.I("/json/entries/[%d]", new object[] {
            Index}
          );
        Q(Request.K(), "/type");
        // Entries of type "web_link" are skipped; all others are read, kept in dcd and reported
        // through an event.
        if (((CharsetHolder)this).C("web_link", ((ClientBase)this).I()) != 0) {
          FileRequestOptions Entry = new FileRequestOptions();
          Entry.F(FolderId);
          await S(Request.K(), Entry);
          dcd.Add(Entry);
          FireResourceList(Entry.I(), Entry.bR(), Entry.q()
            , Entry.bl(), Entry.D(), Entry.Z(), Entry.bq(), Entry.bI(), Entry.v(), Entry.l(),
            Entry.bE(), Entry.bC());
        }
      }
    }
  }
}
