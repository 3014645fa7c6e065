namespace CloudStorage {
	/// <summary>SessionInfo is also the OneDrive drive record (DriveBrowser's drive list): the names under which
	/// DriveBrowser sets a drive's fields from Graph (/drives, /me/drive) and reads them for its drive list event.
	/// id, name, description, owner id and owner name are the five texts; deleted, remaining, total and used bytes
	/// of the quota the four numbers; quota state and drive type the two counts.</summary>
	internal partial class SessionInfo {
		public void M(string v) { SetUserAgent(v); } public string W() { return GetUserAgent(); }
		public void H(string v) { SetAccept(v); } public string x() { return GetAccept(); }
		public void I(string v) { SetHttpMethod(v); } public string D() { return GetHttpMethod(); }
		public void C(string v) { SetEndpoint(v); } public string I() { return GetEndpoint(); }
		public void K(string v) { SetToken(v); } public string b() { return GetToken(); }
		public void x(long v) { SetRequestStartTime(v); }
		public void a(long v) { SetResponseTime(v); }
		public void T(long v) { SetRetryDelay(v); }
		public void S(long v) { SetTotalBytes(v); }
		/// <summary>Quota state: 0 normal, 1 nearing, 2 critical, 3 exceeded.</summary>
		public void p(int v) { SetStatusCode(v); }
		/// <summary>Drive type: 0 personal, 1 business, 2 document library.</summary>
		public void n(int v) { SetRetryCount(v); } public int n() { return GetRetryCount(); }
	}
}
