namespace CloudStorage {
	/// <summary>ShareFile permission of a user on an item: text1 user (principal) id, text2 item id, flag1 can upload,
	/// flag2 can download, flag3 can delete, flag4 can manage permissions, flag5 can view, flag6 notify on upload,
	/// flag7 notify on download, flag8 is owner. Setters a, e, v, M, l, S, J, I and b, n (ids, as SaveSessionAsync
	/// reads them); getters as BuildPermissionBody writes them: r user, b item, l upload, M download, I view,
	/// e delete, a manage, n notify on upload, S notify on download, J is owner.</summary>
	internal sealed partial class PermissionOptionsData {
		public void v() { Reset(); }
		public void b(string value) { text1.Set(value); }
		public string r() { return text1.GetText(); }
		public void n(string value) { text2.Set(value); }
		public string b() { return text2.GetText(); }
		public void a(bool value) { flag1 = value; }
		public bool l() { return flag1; }
		public void e(bool value) { flag2 = value; }
		public bool M() { return flag2; }
		public void v(bool value) { flag3 = value; }
		public bool e() { return flag3; }
		public void M(bool value) { flag4 = value; }
		public bool a() { return flag4; }
		public void l(bool value) { flag5 = value; }
		public bool I() { return flag5; }
		public void S(bool value) { flag6 = value; }
		public bool n() { return flag6; }
		public void J(bool value) { flag7 = value; }
		public bool S() { return flag7; }
		public void I(bool value) { flag8 = value; }
		public bool J() { return flag8; }
	}
}
