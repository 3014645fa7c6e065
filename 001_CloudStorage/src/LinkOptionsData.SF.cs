namespace CloudStorage {
	/// <summary>ShareFile share link: text1 id, text2 URI, text3 title, text4 creation date, text5 expiration date,
	/// int1 access level, int2 max downloads (-1: no limit), int3 total downloads, int4 share type (0 send, 1 request),
	/// flag1 view only, flag2 notify on use. The short getters give the LinkList event's values in its order:
	/// GetId, S title, GetUri, GetShareType, q access level, r expiration, GetCreationDate, K view only,
	/// v max downloads, Y total downloads, o notify on use.</summary>
	internal sealed partial class LinkOptionsData {
		public void Clear() { Reset(); }
		public void SetId(string value) { text1.Set(value); }
		public string GetId() { return text1.GetText(); }
		public void SetUri(string value) { text2.Set(value); }
		public string GetUri() { return text2.GetText(); }
		public void SetTitle(string value) { text3.Set(value); }
		public string S() { return text3.GetText(); }
		public string GetTitle() { return text3.GetText(); }
		public void SetCreationDate(string value) { text4.Set(value); }
		public string GetCreationDate() { return text4.GetText(); }
		public void SetExpirationDate(string value) { text5.Set(value); }
		public string r() { return text5.GetText(); }
		public string GetExpirationDate() { return text5.GetText(); }
		public void SetAccessLevel(int value) { int1 = value; }
		public int q() { return int1; }
		public int GetAccessLevel() { return int1; }
		public void SetMaxDownloads(long value) { int2 = (int)value; }
		public int v() { return int2; }
		public int GetMaxDownloads() { return int2; }
		public void SetTotalDownloads(long value) { int3 = (int)value; }
		public int GetTotalDownloads() { return int3; }
		public void SetShareType(int value) { int4 = value; }
		public int GetShareType() { return int4; }
		public void SetViewOnly(bool value) { flag1 = value; }
		public bool K() { return flag1; }
		public bool IsViewOnly() { return flag1; }
		public void SetNotifyOnUse(bool value) { flag2 = value; }
		public bool o() { return flag2; }
		public bool NotifyOnUse() { return flag2; }
	}
}
