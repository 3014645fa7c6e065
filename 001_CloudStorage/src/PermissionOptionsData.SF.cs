namespace CloudStorage {
	/// <summary>ShareFile permission of a user on an item: text1 user (principal) id, text2 item id, flag1 can upload,
	/// flag2 can download, flag3 can delete, flag4 can manage permissions, flag5 can view, flag6 notify on upload,
	/// flag7 notify on download, flag8 is owner. The setters are named by the field they set (SaveSessionAsync
	/// reads the permission into them), the getters by the field they give (BuildPermissionBody writes them:
	/// GetUserId, GetItemId, CanUpload, CanDownload, CanView, CanDelete, CanManagePermissions, NotifyOnUpload, NotifyOnDownload, IsOwner).</summary>
	internal sealed partial class PermissionOptionsData {
		public void Clear() { Reset(); }
		public void SetUserId(string value) { text1.Set(value); }
		public string GetUserId() { return text1.GetText(); }
		public void SetItemId(string value) { text2.Set(value); }
		public string GetItemId() { return text2.GetText(); }
		public void SetCanUpload(bool value) { flag1 = value; }
		public bool CanUpload() { return flag1; }
		public void SetCanDownload(bool value) { flag2 = value; }
		public bool CanDownload() { return flag2; }
		public void SetCanDelete(bool value) { flag3 = value; }
		public bool CanDelete() { return flag3; }
		public void SetCanManagePermissions(bool value) { flag4 = value; }
		public bool CanManagePermissions() { return flag4; }
		public void SetCanView(bool value) { flag5 = value; }
		public bool CanView() { return flag5; }
		public void SetNotifyOnUpload(bool value) { flag6 = value; }
		public bool NotifyOnUpload() { return flag6; }
		public void SetNotifyOnDownload(bool value) { flag7 = value; }
		public bool NotifyOnDownload() { return flag7; }
		public void SetIsOwner(bool value) { flag8 = value; }
		public bool IsOwner() { return flag8; }
	}
}
