/*
 * Builds paged listing requests against a drive service, sends them, and walks the JSON reply.
 * PagedDeltaSyncMachine picks, for each listing kind, either a stored continuation link or a
 * freshly built path. After the reply arrives it saves the reply's nextLink and deltaLink so the
 * next call resumes where this one stopped. ItemListLoader and RemoteItemListLoader each walk the
 * /json/value array of the current reply, fill one object per element and pass its values on.
 * ItemPropertiesReader copies optional fields found under a given path into a SessionInfo.
 */
using System;
using nsoftware.async;
using nsoftware.CloudStorage;
using System.Threading.Tasks;


#pragma warning disable CS1998

namespace CloudStorage {
internal partial class DriveBrowser: ClientBase, IRemoteItem, ICertificateHolder, ICloudClient
  {
    /// <summary>
    /// Builds the request for one page of the listing named by listingKind: 0 is changes since the
    /// last sync, 1 is a folder's children, 2 is a search, 3 is items shared with the user.
    /// </summary>
    private async Task PagedDeltaSyncMachine(int listingKind, string searchText)
    {
      TextBuffer2 buffer;
      bool flagA;
      int indexA;
      int indexB;
      bool flagB;
      bool flagC;
      bool flagD;
      bool flagE;

      buffer = new TextBuffer2();
      // flagA stays true only while a stored link is used as the whole request target; every
      // branch that builds a fresh path clears it.
      flagA = true;
      indexA = listingKind;
      switch(indexA)
      {
        case 0:
          // The "latest" value sends a token=latest header and is then cleared, so the request
          // goes on with deltaLink or a fresh delta path.
          if(deltaNextLink.IsEqual("latest"))
          {
            AddHeader("token", "latest");
            deltaNextLink.Clear();
          }
          // Order of preference: a pending nextLink mid-paging, then the deltaLink from the last
          // finished sync, then a new delta path.
          if(deltaNextLink.Length() > 0)
          {
            buffer.Set(deltaNextLink.GetText());
          }
          else if(deltaLink.Length() > 0)
          {
            buffer.Set(deltaLink.GetText());
          }
          else
          {
            H("delta", "", "", buffer);
            flagA = false;
          }
          break;
        case 1:
          if(childrenNextLink.Length() > 0)
          {
            buffer.Set(childrenNextLink.GetText());
          }
          else
          {
            X("children", "", buffer);
            flagA = false;
          }
          break;
        // Shared listings page through the same childrenNextLink as folder children.
        case 3:
          if(childrenNextLink.Length() > 0)
          {
            buffer.Set(childrenNextLink.GetText());
          }
          else
          {
            // With a userId set, the path targets that user's drive, otherwise the signed-in
            // user's.
            if(userId.Length() > 0)
            {
              buffer.Format("/users/%s/drive/sharedWithMe", userId.GetText());
            }
            else
            { buffer.Set("/me/drive/sharedWithMe"); }
            flagA = false;
          }
          break;
        case 2:
          if(searchNextLink.Length() > 0)
          {
            buffer.Set(searchNextLink.GetText());
          }
          else
          {
            X("search", "", buffer);
            // The search text is URL-encoded and placed inside the quoted q argument.
            buffer.Append("(q='");
            buffer.AppendUrlEncoded(searchText);
            buffer.Append("')");
            flagA = false;
          }
          break;
      }

      // Page size is added only to a freshly built path; when a stored link is reused, flagA also
      // sets completeUrl and skipQuery below.
      if(!flagA && (maxResults > 0))
      { AddHeaderInt("$top", maxResults); }

      completeUrl = skipQuery = flagA;

      await SendCommandAsync(buffer.GetText(), 1, "");

      // When accumulateResults is set, the same kind of listing was requested last time, and a stored link is
      // reused, ds() is skipped.
      if(((accumulateResults && (lastListingKind == listingKind)) && flagA))
      {}
      else
      { ds(); }

      await jz();


      indexB = listingKind;
      switch(indexB)
      {
        case 0:
          // A missing link is stored as an empty string, so after the last page the next call of
          // the same kind falls back to deltaLink or a fresh path.
          flagB = await TrySelectAsync("/json/@odata.nextLink");

          SetDeltaNextLink((flagB ? this.GetResponseText() : ""));

          flagC = await TrySelectAsync("/json/@odata.deltaLink");

          SetDeltaLink((flagC ? this.GetResponseText() : ""));

          break;
        case 1:
        case 3:
          flagD = await TrySelectAsync("/json/@odata.nextLink");

          SetChildrenNextLink((flagD ? this.GetResponseText() : ""));

          break;
        case 2:
          flagE = await TrySelectAsync("/json/@odata.nextLink");

          SetSearchNextLink((flagE ? this.GetResponseText() : ""));

          break;
      }

      // Recorded after the reply is handled; the accumulate check on the next call compares
      // against it.
      lastListingKind = listingKind;
    }

    private async Task ItemListLoader()
    {
      TextBuffer2 requestBuilder;
      int count;
      int index;
      SessionInfo item;

      requestBuilder = new TextBuffer2();
      SelectPath("/json/value");
      count = this.GetChildCount();
      // Array elements are addressed from 1 up to count; a count of 0 skips the loop.
      for(index = 1;index<=count;index++)
      {
        item = new SessionInfo();
        requestBuilder.Format("/json/value/[%d]", index);
        await R(requestBuilder.GetText(), item);
        Gf(item);
        u(item.W(), item.x(), item.D(), item.n(), item.I(), item.b());
        item = null;
      }
    }

    private async Task ItemPropertiesReader(string itemId, SessionInfo target)
    {
      // Each field is set only when the reply has it, so absent fields keep whatever the target
      // already held.
      if(await TrySelectAsync(itemId, "/quota/deleted"))
      { target.x(GetResponseLong()); }
      if(await TrySelectAsync(itemId, "/description"))
      { target.I(this.GetResponseText()); }
      if(await TrySelectAsync(itemId, "/id"))
      { target.M(this.GetResponseText()); }
      if(await TrySelectAsync(itemId, "/name"))
      { target.H(this.GetResponseText()); }
      if(await TrySelectAsync(itemId, "/owner/user/id"))
      { target.C(this.GetResponseText()); }
      if(await TrySelectAsync(itemId, "/owner/user/displayName"))
      { target.K(this.GetResponseText()); }
      // Group id and name go to the same setters as the user ones and are read later, so when both
      // are present the group values win.
      if(await TrySelectAsync(itemId, "/owner/group/id"))
      { target.C(this.GetResponseText()); }
      if(await TrySelectAsync(itemId, "/owner/group/displayName"))
      { target.K(this.GetResponseText()); }
      if(await TrySelectAsync(itemId, "/quota/remaining"))
      { target.a(GetResponseLong()); }
      if(await TrySelectAsync(itemId, "/quota/state"))
      { target.p(cI(this.GetResponseText())); }
      if(await TrySelectAsync(itemId, "/quota/total"))
      { target.T(GetResponseLong()); }
      if(await TrySelectAsync(itemId, "/driveType"))
      { target.n(cO(this.GetResponseText())); }
      if(await TrySelectAsync(itemId, "/quota/used"))
      { target.S(GetResponseLong()); }
    }


    private async Task RemoteItemListLoader()
    {
      TextBuffer2 requestBuilder;
      int count;
      int index;
      ItemSink item;

      requestBuilder = new TextBuffer2();
      SelectPath("/json/value");
      count = this.GetChildCount();
      for(index = 1;index<=count;index++)
      {
        item = new ItemSink();
        // When listSharedItems is set, the item data is read from the element's remoteItem object.
        requestBuilder.Format((listSharedItems ? "/json/value/[%d]/remoteItem" : "/json/value/[%d]"), index);
        await ReadItemAsync(requestBuilder.GetText(), item);
        Gm(item);
        // One FireResourceList call is raised per element, in array order.
        FireResourceList(item.Id(), item.Name(), item.Path(), item.Description(), item.ItemType(), item.Created(), item.Modified(), item.Size(), item.ETag(), item.Deleted());
        item = null;
      }
    }
  }
}
