using System;
using System.Threading.Tasks;

namespace CloudStorage
{
  internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient
  {
    /// <summary>
    /// Parses a CloudStorage list item from the json response
    /// </summary>
    /// <param name="itemId">The starting Id entry</param>
    /// <param name="item">The list item</param>
    private async Task PrepareItemAsync(string itemId, ItemDetailWriter item)
    {
      // Each field is set only when its lookup succeeds, so an entry missing from the response
      // leaves that field untouched.
      if (await t(itemId, "CreatorFirstName"))
        item.x(GetResponseText());
      if (await t(itemId, "CreatorLastName"))
        item.I(GetResponseText());
      if (await t(itemId, "CreationDate"))
        item.M(GetResponseText());
      if (await t(itemId, "Description"))
        item.H(GetResponseText());
      if (await t(itemId, "ExpirationDate"))
        item.C(GetResponseText());
      if (await t(itemId, "id"))
        item.K(GetResponseText());
      if (await t(itemId, "Name"))
        item.a(GetResponseText());
      if (await t(itemId, "path"))
        item.T(GetResponseText());
      if (await t(itemId, "odata.type"))
        item.S(ParseItemType(GetResponseText()));
      if (await t(itemId, "FileSizeBytes"))
        item.n(GetResponseLong());

      // The parent Id is read under a key built from itemId followed by "Parent/", not directly
      // under itemId.
      TextBuffer2 parentPath = new TextBuffer2();
      parentPath.Set(itemId);
      parentPath.Append("Parent/");

      if (await t(parentPath.GetText(), "Id"))
        item.p(GetResponseText());
    }

    /// <summary>
    /// Parses a CloudStorage shared link item from the json response
    /// </summary>
    /// <param name="itemId">The starting Id entry</param>
    /// <param name="link">The shared link item</param>
    private async Task SaveEntityAsync(string itemId, LinkOptionsData link)
    {
      if (await t(itemId, "Id"))
        link.n(GetResponseText());

      if (await t(itemId, "Uri"))
        link.XH(GetResponseText());

      if (await t(itemId, "Title"))
        link.J(GetResponseText());

      if (await t(itemId, "ShareType"))
        link.Z(ParseRequestType(GetResponseText()));

      if (await t(itemId, "ShareAccessLevel"))
        link.H(ParseAccessLevel(GetResponseText()));

      if (await t(itemId, "CreationDate"))
        link.q(GetResponseText());

      if (await t(itemId, "ExpirationDate"))
        link.a(GetResponseText());

      if (await t(itemId, "IsViewOnly"))
        link.U(v());

      if (await t(itemId, "MaxDownloads"))
        link.e(GetResponseLong());

      // This key is a nested path under itemId rather than a top-level entry.
      if (await t(itemId, "Settings/NotifyOnUse"))
        link.T(v());

      if (await t(itemId, "TotalDownloads"))
        link.K(GetResponseLong());
    }

    /// <summary>
    /// Parses a CloudStorage permission item from the json response
    /// </summary>
    /// <param name="itemId">The starting Id entry</param>
    /// <param name="permission">The permission item</param>
    private async Task SaveSessionAsync(string itemId, PermissionOptionsData permission)
    {
      TextBuffer2 idBuilder = new TextBuffer2();
      TextBuffer2 nameBuilder = new TextBuffer2();
      TextBuffer2 valueBuilder = new TextBuffer2();

      if (await t(itemId, "CanUpload"))
        permission.a(v());

      if (await t(itemId, "CanDownload"))
        permission.e(v());

      if (await t(itemId, "CanView"))
        permission.l(v());

      if (await t(itemId, "CanDelete"))
        permission.v(v());

      if (await t(itemId, "CanManagePermissions"))
        permission.M(v());

      if (await t(itemId, "NotifyOnDownload"))
        permission.J(v());

      if (await t(itemId, "NotifyOnUpload"))
        permission.S(v());

      if (await t(itemId, "IsOwner"))
        permission.I(v());

      // Unlike the flags above, name and value below are always assigned, whatever this call put
      // into idBuilder.
      await SendBodyAsync(itemId, "Id", idBuilder);

      nameBuilder.Set(idBuilder.GetText());
      valueBuilder.Set(idBuilder.GetText());

      // Both cut positions come from idBuilder, not from the copy being cut, so they index the Id
      // text as read; the + 1 starts past the '=' found.
      valueBuilder.KeepRange(idBuilder.IndexOf('=') + 1, idBuilder.IndexOf(','));
      nameBuilder.RemoveStart(idBuilder.LastIndexOf('=') + 1);

      permission.n(nameBuilder.GetText());
      permission.b(valueBuilder.GetText());
    }
  }
}
