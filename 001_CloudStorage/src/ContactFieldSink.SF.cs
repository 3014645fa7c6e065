namespace CloudStorage {
	/// <summary>ShareFile user (contact): text1 id, text2 first name, text3 last name, text4 company, text5 email,
	/// text6 creation date. The getters give the UserList event's values in its order: GetId, S first name,
	/// J last name, e company, o email, GetCreationDate.</summary>
	internal sealed partial class ContactFieldSink {
		public void Clear() { Reset(); }
		public void SetId(string value) { text1.Set(value); }
		public string GetId() { return text1.GetText(); }
		public void SetFirstName(string value) { text2.Set(value); }
		public string S() { return text2.GetText(); }
		public void SetLastName(string value) { text3.Set(value); }
		public string J() { return text3.GetText(); }
		public void SetCompany(string value) { text4.Set(value); }
		public string e() { return text4.GetText(); }
		public void SetEmail(string value) { text5.Set(value); }
		public string o() { return text5.GetText(); }
		public void SetCreationDate(string value) { text6.Set(value); }
		public string GetCreationDate() { return text6.GetText(); }
		public string GetFirstName() { return text2.GetText(); }
		public string GetLastName() { return text3.GetText(); }
		public string GetCompany() { return text4.GetText(); }
		public string GetEmail() { return text5.GetText(); }
	}
}
