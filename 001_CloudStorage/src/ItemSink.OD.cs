namespace CloudStorage {
	/// <summary>ItemSink is also the OneDrive drive item (file or folder) that DriveBrowser reads from Graph: the
	/// names under which it sets the item's fields and reads them for uploads, downloads and the resource list event.
	/// Issuer is the id, certificate the name, subject the path (parent path + name), nonce the parent path,
	/// user name the parent id, password the drive id, scope the description, redirect URI the created time,
	/// audience the modified time, signature and public key the file-system created and modified times, private key
	/// the eTag, salt the MIME type, client secret the web URL; the three hashes are CRC32 (SHA-256 slot), SHA-1
	/// (client id slot) and QuickXor (SHA-512 slot), chosen by the hash algorithm; timestamp is the size, key size the
	/// type (0 file, 1 folder), iterations the child count and the salt flag the deleted mark.</summary>
	internal partial class ItemSink {
		public void H(string v) { SetIssuer(v); } public string g() { return GetIssuer(); }
		public void J(string v) { SetCertificate(v); } public string pp() { return GetCertificate(); }
		public void NU(string v) { SetSubject(v); } public string pd() { return GetSubject(); }
		public void Z(string v) { SetNonce(v); } public string pq() { return GetNonce(); }
		public void S(string v) { SetUserName(v); } public string pC() { return GetUserName(); }
		public void a(string v) { SetPassword(v); }
		public void I(string v) { SetScope(v); } public string I() { return GetScope(); }
		public void r(string v) { SetRedirectUri(v); } public string W() { return GetRedirectUri(); }
		public void Y(string v) { SetAudience(v); } public string pJ() { return GetAudience(); }
		public void b(string v) { SetSignature(v); }
		public void T(string v) { SetPublicKey(v); }
		public void x(string v) { SetPrivateKey(v); } public string K() { return GetPrivateKey(); }
		public void K(string v) { SetSalt(v); }
		public void Nl(string v) { SetClientSecret(v); }
		public void l(string v) { SetSha256Hash(v); }
		public void Nb(string v) { SetClientId(v); }
		public void NN(string v) { SetSha512Hash(v); }
		/// <summary>Chooses the hash r() gives: 0 CRC32, 1 SHA-1, 2 QuickXor.</summary>
		public void W(int v) { SetHashAlgorithm(v); } public string r() { return GetHashValue(); }
		public void Nd(long v) { SetTimestamp(v); } public long pe() { return GetTimestamp(); }
		public void NT(int v) { SetKeySize(v); } public int pf() { return GetKeySize(); }
		public void U(int v) { SetIterations(v); }
		public void v(bool v) { SetUseSalt(v); } public bool U() { return IsUseSalt(); }
	}
}
