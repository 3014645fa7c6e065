namespace CloudStorage {
	/// <summary>ShareFile item record (ItemSyncClient's item lists; ItemData is the same record): text1 id, text2 name,
	/// text3 parent id, text4 path, text5 creator first name, text6 creator last name, text7 creation date,
	/// text8 description, text9 expiration date, longValue size, intValue item type. The short getters give the
	/// ItemList event's values in its order: r id, W name, U parent id, K path, p creator first name, q type,
	/// J creator last name, T creation date, H description, C expiration date, S size.</summary>
	internal sealed partial class ItemDetailWriter {
		public void K(string value) { text1.Set(value); }
		public string r() { return text1.GetText(); }
		public void a(string value) { text2.Set(value); }
		public string W() { return text2.GetText(); }
		public string GetName() { return text2.GetText(); }
		public void p(string value) { text3.Set(value); }
		public string U() { return text3.GetText(); }
		public string GetParentId() { return text3.GetText(); }
		public void T(string value) { text4.Set(value); }
		public string K() { return text4.GetText(); }
		public void x(string value) { text5.Set(value); }
		public string p() { return text5.GetText(); }
		public void I(string value) { text6.Set(value); }
		public string J() { return text6.GetText(); }
		public void M(string value) { text7.Set(value); }
		public string T() { return text7.GetText(); }
		public void H(string value) { text8.Set(value); }
		public string H() { return text8.GetText(); }
		public string GetDescription() { return text8.GetText(); }
		public void C(string value) { text9.Set(value); }
		public string C() { return text9.GetText(); }
		public string GetExpirationDate() { return text9.GetText(); }
		public void n(long value) { longValue = value; }
		public long S() { return longValue; }
		public void S(int value) { intValue = value; }
		public int q() { return intValue; }
	}
}
