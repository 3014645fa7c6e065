namespace CloudStorage {
	/// <summary>ShareFile item record (ItemSyncClient's item lists; ItemData is the same record): text1 id, text2 name,
	/// text3 parent id, text4 path, text5 creator first name, text6 creator last name, text7 creation date,
	/// text8 description, text9 expiration date, longValue size, intValue item type. The short getters give the
	/// ItemList event's values in its order: GetId, W name, U parent id, GetPath, GetCreatorFirstName, GetItemType,
	/// GetCreatorLastName, GetCreationDate, H description, C expiration date, GetSize.</summary>
	internal sealed partial class ItemDetailWriter {
		public void SetId(string value) { text1.Set(value); }
		public string GetId() { return text1.GetText(); }
		public void SetName(string value) { text2.Set(value); }
		public string W() { return text2.GetText(); }
		public string GetName() { return text2.GetText(); }
		public void SetParentId(string value) { text3.Set(value); }
		public string U() { return text3.GetText(); }
		public string GetParentId() { return text3.GetText(); }
		public void SetPath(string value) { text4.Set(value); }
		public string GetPath() { return text4.GetText(); }
		public void SetCreatorFirstName(string value) { text5.Set(value); }
		public string GetCreatorFirstName() { return text5.GetText(); }
		public void SetCreatorLastName(string value) { text6.Set(value); }
		public string GetCreatorLastName() { return text6.GetText(); }
		public void SetCreationDate(string value) { text7.Set(value); }
		public string GetCreationDate() { return text7.GetText(); }
		public void SetDescription(string value) { text8.Set(value); }
		public string H() { return text8.GetText(); }
		public string GetDescription() { return text8.GetText(); }
		public void SetExpirationDate(string value) { text9.Set(value); }
		public string C() { return text9.GetText(); }
		public string GetExpirationDate() { return text9.GetText(); }
		public void SetSize(long value) { longValue = value; }
		public long GetSize() { return longValue; }
		public void SetItemType(int value) { intValue = value; }
		public int GetItemType() { return intValue; }
	}
}
