namespace CloudStorage {
	/// <summary>FileRequestOptions is also the Box item (file or folder, GET /files|folders/{id}): the setters under
	/// which StorageClient's parser fills it and the getters its events, settings and requests read. Beside the
	/// fields of the same name: parent id in folderId, content created/modified time in title/status, creator and
	/// modifier logins in createdBy/updatedBy, owner login in ownerId, SHA-1 in message, file version id in targetId,
	/// purge time in triggers, shared link URL/download URL/unshared time in url/address/password, tags in permissions,
	/// trash time in targetType; type (0 file, 1 folder), shared link access in accessLevel, sync state in role; can
	/// download, password enabled and not active in the three flags.</summary>
	internal sealed partial class FileRequestOptions {
		public void F(string value) { SetId(value); } public string I() { return GetId(); }
		public void SetResourceId(string value) { SetId(value); }
		public void Z(string value) { SetName(value); } public string bR() { return GetName(); }
		public void pp(string value) { SetFolderId(value); } public string q() { return GetFolderId(); } public string bn() { return GetFolderId(); }
		public void SetParentId(string value) { SetFolderId(value); } public string GetParentId() { return GetFolderId(); }
		public void q(string value) { SetCreatedAt(value); } public string D() { return GetCreatedAt(); }
		public void e(string value) { SetUpdatedAt(value); } public string Z() { return GetUpdatedAt(); }
		public void D(string value) { SetEtag(value); } public string v() { return GetEtag(); }
		public void l(string value) { SetDescription(value); } public string bC() { return GetDescription(); }
		public void U(string value) { SetExpiresAt(value); } public string a() { return GetExpiresAt(); }
		public void p(string value) { SetTitle(value); } public string n() { return GetTitle(); }
		public void v(string value) { SetStatus(value); } public string H() { return GetStatus(); }
		public void a(string value) { SetCreatedBy(value); }
		public void T(string value) { SetUpdatedBy(value); }
		public void pm(string value) { SetOwnerId(value); } public string bI() { return GetOwnerId(); }
		public void o(string value) { SetMessage(value); }
		public void py(string value) { SetTargetId(value); }
		public void pv(string value) { SetTriggers(value); } public string bH() { return GetTriggers(); }
		public void pc(string value) { SetUrl(value); } public string l() { return GetUrl(); }
		public void pN(string value) { SetAddress(value); } public string bj() { return GetAddress(); }
		public void pR(string value) { SetPassword(value); } public string bm() { return GetPassword(); }
		public void pw(string value) { SetPermissions(value); } public string GetTags() { return GetPermissions(); }
		public void pi(string value) { SetTargetType(value); }
		public void ps(int value) { SetType(value); } public int bl() { return GetType2(); }
		public void SetResourceType(int value) { SetType(value); } public int GetResourceType() { return GetType2(); }
		public void pa(int value) { SetAccessLevel(value); }
		public void pD(int value) { SetRole(value); } public int GetSyncState() { return GetRole(); }
		public void pl(long value) { SetSize(value); } public long bq() { return GetSize(); }
		public void pj(bool value) { SetIsEmailRequired(value); } public bool bf() { return GetIsEmailRequired(); }
		public void pq(bool value) { SetIsDescriptionRequired(value); }
		public void pU(bool value) { SetIsEnabled(value); } public bool bE() { return GetIsEnabled(); }
		public void po(FileRequestOptions other) { CopyFrom(other); }
	}

	/// <summary>ItemFilter is also the Box metadata item: its resource (item type), scope and template (include and
	/// exclude patterns), key (scope), value, value type (flags: 1 float, 2 enum list), move/copy source (template)
	/// and its pending patch operation (mode, 0 when sent).</summary>
	internal sealed partial class ItemFilter {
		public void e(string value) { SetItemType(value); } public string C() { return GetItemType(); }
		public void K(string value) { SetScope(value); } public string K() { return GetScope(); }
		public void J(string value) { SetValue(value); } public string p() { return GetValue(); }
		public void C(int value) { SetFlags(value); } public int T() { return GetFlags(); }
		public int GetValueType() { return GetFlags(); }
		public string GetPath() { return GetScope(); }
		public string GetFrom() { return GetTemplate(); }
		public int GetOperation() { return GetMode(); }
		public void SetState(int value) { SetMode(value); }
	}

	/// <summary>TransferState is also the Box user (GET /users/me): IUserInfoSink's setters on its fields (address in
	/// path, created time in localPath, login in name, enterprise id in hash, id, modified time in status, name in url,
	/// phone in etag, tags in error; max upload size, space amount and used in size, total and offset; role in kind,
	/// status in attempts). U() starts over; S() is the AccountMaxFileSize setting.</summary>
	internal sealed partial class TransferState : IUserInfoSink {
		public void U(string value) { SetPath(value); }
		public void b(string value) { SetLocalPath(value); }
		public void T(string value) { SetName(value); }
		public void l(string value) { SetHash(value); }
		public void r(string value) { SetId(value); }
		public void v(long value) { SetSize(value); }
		public void I(string value) { SetStatus(value); }
		public void a(string value) { SetUrl(value); }
		public void x(string value) { SetEtag(value); }
		public void W(int value) { SetKind(value); }
		public void H(int value) { SetAttempts(value); }
		public void K(string value) { SetError(value); }
		public void Y(long value) { SetTotal(value); }
		public void J(long value) { SetOffset(value); }
		public void U() { Reset(); }
		public long S() { return GetSize(); }
	}
}
