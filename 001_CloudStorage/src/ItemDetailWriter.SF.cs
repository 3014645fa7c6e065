namespace CloudStorage {
	/// <summary>ShareFile item record (ItemSyncClient's item lists; ItemData is the same record): text1 id, text2 name,
	/// text3 parent id, text4 path, text5 creator first name, text6 creator last name, text7 creation date,
	/// text8 description, text9 expiration date, longValue size, intValue item type. The short getters give the
	/// ItemList event's values in its order: r id, W name, U parent id, K path, p creator first name, q type,
	/// J creator last name, T creation date, H description, C expiration date, S size.</summary>
	internal sealed partial class ItemDetailWriter {
		public void K(string value) { text1.S(value); }
		public string r() { return text1.K(); }
		public void a(string value) { text2.S(value); }
		public string W() { return text2.K(); }
		public string GetName() { return text2.K(); }
		public void p(string value) { text3.S(value); }
		public string U() { return text3.K(); }
		public string GetParentId() { return text3.K(); }
		public void T(string value) { text4.S(value); }
		public string K() { return text4.K(); }
		public void x(string value) { text5.S(value); }
		public string p() { return text5.K(); }
		public void I(string value) { text6.S(value); }
		public string J() { return text6.K(); }
		public void M(string value) { text7.S(value); }
		public string T() { return text7.K(); }
		public void H(string value) { text8.S(value); }
		public string H() { return text8.K(); }
		public string GetDescription() { return text8.K(); }
		public void C(string value) { text9.S(value); }
		public string C() { return text9.K(); }
		public string GetExpirationDate() { return text9.K(); }
		public void n(long value) { longValue = value; }
		public long S() { return longValue; }
		public void S(int value) { intValue = value; }
		public int q() { return intValue; }
	}
}
