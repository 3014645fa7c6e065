/*
 * Holds private async operations that copy their arguments into instance fields, such as itemId,
 * folderId, customMethod and searchQuery, and then run ExecuteCommandAsync with a numeric command
 * code. Those fields are the state the operations share, so each one is set before the command
 * call is awaited. The Add and Fetch methods build one record object, fill it through a helper,
 * append it to a list and raise a list event with the record's values.
 */
#region Import Directives
using System;
using System.IO;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Security;
using System.Threading.Tasks;
#endregion

namespace CloudStorage {
	internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient {
		#region Dependencies

		private async Task ListFolderAsync(string folderId)
		{
			pd();
			// A null folder id is rejected with code 202 before anything is staged, so no field
			// changes on failure.
			if (folderId == null) throw new ApiException(202, "Folder id can not be null when calling this method.");
			// The id is not passed to ExecuteCommandAsync, so it must be written here before
			// command 24 runs.
			itemId.Set(folderId);
			await ExecuteCommandAsync(24);
		}

		private async Task SyncAsync()
		{
			pd();
			await ExecuteCommandAsync(20);
		}

		private async Task SetItemParentAsync(string itemId, string parentId, string optionalId)
		{
			pd();
			jy(itemId, "Item id must be set before calling this method.");
			if (parentId == null) throw new ApiException(202, "Parent id can not be null when calling this method.");
			this.itemId.Set(itemId);
			folderId.Set(parentId);
			// optionalId is not checked, so a null value is written into fileName as is.
			fileName.Set(optionalId);
			await ExecuteCommandAsync(27);
		}

		private async Task SearchItemAsync(string itemId)
		{
			pd();
			searchQuery.Set(itemId);
			await ExecuteCommandAsync(25);
		}

		private async Task SendRequestAsync(string method, string path, string content)
		{
			pd();
			if (method == null) throw new ApiException(202, "Invalid HTTP Method.");
			// A result of 0 from CompareNames counts as a match, so only these six verbs are
			// accepted.
			if (CompareNames(method, "GET") == 0 || CompareNames(method, "POST") == 0 || CompareNames(method, "HEAD") == 0 || CompareNames(method, "PUT") == 0 || CompareNames(method, "DELETE") == 0 || CompareNames(method, "PATCH") == 0)
			{
				customMethod.Set(method);
			}
			else if (CompareNames(method, "") == 0)
			{
				customMethod.Set("GET");
			}
			else
			{
				throw new ApiException(202, "Invalid HTTP Method.");
			}
			// The path check runs after customMethod is set, so a bad path throws with the method
			// already staged.
			if (GetLength(path) == 0) throw new ApiException(202, "RequestPath must not be empty.");
			customPath.Set(path);
			shareBody.SetText(content);
			U(false, -1L, false);
			await ExecuteCommandAsync(26);
			// After command 26, bodyBuffer is handed to a, and only if IsResponseTrue holds is a
			// new TextBuffer2 filled by ce and passed to Gs.
			await a(bodyBuffer, false);
			if (this.IsResponseTrue())
			{
				TextBuffer2 buffer = new TextBuffer2();
				ce(buffer);
				await Gs(buffer);
			}
		}

		private async Task ProcessItemAsync(string itemId)
		{
			pd();
			Y(itemId, 4);
			this.itemId.Set(itemId);
			await ExecuteCommandAsync(4);
		}

		private async Task ProcessLinkAsync(string itemId)
		{
			pd();
			Y(itemId, 12);
			linkId.Set(itemId);
			await ExecuteCommandAsync(12);
		}

		private async Task UpdatePermissionAsync(int index, bool enabled)
		{
			pd();
			// The index is checked against esv, the list that AddPermissionAsync appends to, so
			// permissions must be added before they can be updated.
			if (!(index < esv.Count)) throw new ApiException(202, "Invalid index.");
			recursive = enabled;
			ety = index;
			await ExecuteCommandAsync(22);
		}

		private async Task UpdateUserAsync(string userId, string givenName, string familyName, string userEmail, string companyName)
		{
			pd();
			// Only userId is checked; the name, email and company fields are stored even when
			// null.
			jy(userId, "User id must be set before calling this method.");
			this.userId.Set(userId);
			y.Set(givenName);
			etl.Set(familyName);
			emailAddress.Set(userEmail);
			V.Set(companyName);
			await ExecuteCommandAsync(18);
		}

		private async Task<string> CreateFileAsync(string fileName, string parentId)
		{
			// Starts as an empty string, but is overwritten by the value read from answerId after pe()
			// completes.
			string item_id = "";
			pd();
			jy(fileName, "File name must be set before calling this method.");
			if (parentId == null) throw new ApiException(202, "Parent id can not be null when calling this method.");
			this.fileName.Set(fileName);
			itemId.Set(parentId);
			// Unlike the other operations, this one awaits pe() and then reads the new id from
			// answerId.
			await pe();
			item_id = answerId.GetText();
			return item_id;
		}

		/// <summary>
		/// The item is added to items before FireItemList is raised, so event handlers already see
		/// it in the list.
		/// </summary>
		private async Task AddItemAsync(string itemId)
		{
			ItemDetailWriter item = new ItemDetailWriter();
			await J(itemId, item);
			items.Add(item);
			FireItemList(item.GetId(), item.W(), item.U(), item.GetPath(), item.GetCreatorFirstName(), item.GetItemType(), item.GetCreatorLastName(), item.GetCreationDate(), item.H(), item.C(), item.GetSize());
		}

		private async Task AddLinkAsync(string linkId, bool notify)
		{
			LinkOptionsData link = new LinkOptionsData();
			await n(linkId, link);
			links.Add(link);
			// The link is always added to links, but the event is raised only when notify is true.
			if (notify) FireLinkList(link.GetId(), link.S(), link.GetUri(), link.GetShareType(), link.q(), link.r(), link.GetCreationDate(), link.K(), link.v(), link.GetTotalDownloads(), link.o());
		}

		private async Task AddUserAsync(string userId)
		{
			ContactFieldSink user = new ContactFieldSink();
			await f(userId, user);
			userList.Add(user);
			FireUserList(user.GetId(), user.S(), user.J(), user.e(), user.o(), user.GetCreationDate());
		}

		private async Task AddPermissionAsync(string permissionId)
		{
			PermissionOptionsData permission = new PermissionOptionsData();
			await a(permissionId, permission);
			esv.Add(permission);
			FirePermissionList(permission.GetItemId(), permission.GetUserId(), permission.CanDelete(), permission.CanDownload(), permission.CanManagePermissions(), permission.CanUpload(), permission.CanView(), permission.IsOwner(), permission.NotifyOnDownload(), permission.NotifyOnUpload());
		}

		private async Task FetchItemAsync(string itemId)
		{
			// This matches AddItemAsync except that the record is filled by i rather than J.
			ItemDetailWriter item = new ItemDetailWriter();
			await i(itemId, item);
			items.Add(item);
			FireItemList(item.GetId(), item.W(), item.U(), item.GetPath(), item.GetCreatorFirstName(), item.GetItemType(), item.GetCreatorLastName(), item.GetCreationDate(), item.H(), item.C(), item.GetSize());
		}
		#endregion
	}
}
