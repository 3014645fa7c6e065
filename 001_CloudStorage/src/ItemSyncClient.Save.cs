/*
 * Fills an item, a shared link or a permission object from the current response, one field at a
 * time. Each setter runs only when the awaited call to t with the entry id and a field key returns
 * true. After that call, the value is read through GetResponseText, GetResponseLong or
 * IsSelectedTrue. Fields whose check is false keep whatever they already held.
 */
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
      // GetResponseText takes no key, so it reads whatever the preceding t call left. Each read
      // must stay directly after its own check, or a value could land in the wrong field.
      if (await t(itemId, "CreatorFirstName"))
        item.SetCreatorFirstName(GetResponseText());
      if (await t(itemId, "CreatorLastName"))
        item.SetCreatorLastName(GetResponseText());
      if (await t(itemId, "CreationDate"))
        item.SetCreationDate(GetResponseText());
      if (await t(itemId, "Description"))
        item.SetDescription(GetResponseText());
      if (await t(itemId, "ExpirationDate"))
        item.SetExpirationDate(GetResponseText());
      if (await t(itemId, "id"))
        item.SetId(GetResponseText());
      if (await t(itemId, "Name"))
        item.SetName(GetResponseText());
      if (await t(itemId, "path"))
        item.SetPath(GetResponseText());
      if (await t(itemId, "odata.type"))
        item.SetItemType(ParseItemType(GetResponseText()));
      if (await t(itemId, "FileSizeBytes"))
        item.SetSize(GetResponseLong());

      // The parent key is built from itemId followed by "Parent/", so an itemId of "x/" gives
      // "x/Parent/".
      TextBuffer2 parentPath = new TextBuffer2();
      parentPath.Set(itemId);
      parentPath.Append("Parent/");

      if (await t(parentPath.GetText(), "Id"))
        item.SetParentId(GetResponseText());
    }

    /// <summary>
    /// Parses a CloudStorage shared link item from the json response
    /// </summary>
    /// <param name="itemId">The starting Id entry</param>
    /// <param name="link">The shared link item</param>
    private async Task LoadLinkPropertiesAsync(string itemId, LinkOptionsData link)
    {
      if (await t(itemId, "Id"))
        link.SetId(GetResponseText());

      if (await t(itemId, "Uri"))
        link.SetUri(GetResponseText());

      if (await t(itemId, "Title"))
        link.SetTitle(GetResponseText());

      if (await t(itemId, "ShareType"))
        link.SetShareType(ParseRequestType(GetResponseText()));

      if (await t(itemId, "ShareAccessLevel"))
        link.SetAccessLevel(ParseAccessLevel(GetResponseText()));

      if (await t(itemId, "CreationDate"))
        link.SetCreationDate(GetResponseText());

      if (await t(itemId, "ExpirationDate"))
        link.SetExpirationDate(GetResponseText());

      if (await t(itemId, "IsViewOnly"))
        link.SetViewOnly(IsSelectedTrue());

      if (await t(itemId, "MaxDownloads"))
        link.SetMaxDownloads(GetResponseLong());

      // A key may hold a slash path below the entry, so this reads a nested Settings field.
      if (await t(itemId, "Settings/NotifyOnUse"))
        link.SetNotifyOnUse(IsSelectedTrue());

      if (await t(itemId, "TotalDownloads"))
        link.SetTotalDownloads(GetResponseLong());
    }

    /// <summary>
    /// Parses a CloudStorage permission item from the json response
    /// </summary>
    /// <param name="itemId">The starting Id entry</param>
    /// <param name="permission">The permission item</param>
    private async Task LoadPermissionPropertiesAsync(string itemId, PermissionOptionsData permission)
    {
      TextBuffer2 idBuilder = new TextBuffer2();
      TextBuffer2 nameBuilder = new TextBuffer2();
      TextBuffer2 valueBuilder = new TextBuffer2();

      // Every permission flag comes from IsSelectedTrue, so each is stored as a boolean.
      if (await t(itemId, "CanUpload"))
        permission.SetCanUpload(IsSelectedTrue());

      if (await t(itemId, "CanDownload"))
        permission.SetCanDownload(IsSelectedTrue());

      if (await t(itemId, "CanView"))
        permission.SetCanView(IsSelectedTrue());

      if (await t(itemId, "CanDelete"))
        permission.SetCanDelete(IsSelectedTrue());

      if (await t(itemId, "CanManagePermissions"))
        permission.SetCanManagePermissions(IsSelectedTrue());

      if (await t(itemId, "NotifyOnDownload"))
        permission.SetNotifyOnDownload(IsSelectedTrue());

      if (await t(itemId, "NotifyOnUpload"))
        permission.SetNotifyOnUpload(IsSelectedTrue());

      if (await t(itemId, "IsOwner"))
        permission.SetIsOwner(IsSelectedTrue());

      // The splits below read idBuilder, so it must be filled here first.
      await ReadJoinedPathAsync(itemId, "Id", idBuilder);

      // Both builders start as copies of the same text, and all positions come from idBuilder.
      // Trimming one therefore cannot shift the positions used for the other.
      nameBuilder.Set(idBuilder.GetText());
      valueBuilder.Set(idBuilder.GetText());

      // For "a=1,b=2", the first '=' is at 1 and the first ',' is at 3, so KeepRange gets 2 and 3.
      // RemoveStart gets 6, from the last '=' at 5.
      valueBuilder.KeepRange(idBuilder.IndexOf('=') + 1, idBuilder.IndexOf(','));
      nameBuilder.RemoveStart(idBuilder.LastIndexOf('=') + 1);

      permission.SetItemId(nameBuilder.GetText());
      permission.SetUserId(valueBuilder.GetText());
    }
  }
}
