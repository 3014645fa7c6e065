namespace CloudStorage {
	/// <summary>The TLS settings of a connection that the public components read and set:
	/// the certificate accepted unconditionally, the client certificate, the TLS implementation, and the server
	/// certificate of the last connection (kept encoded, decoded when read).</summary>
	internal partial class ChatSession {
		private CertificateHandle sslAcceptServerCert, sslCert;
		private int sslProvider;
		protected internal byte[] sslServerCertEncoded;

		public CertificateHandle GetSSLAcceptServerCert() { return sslAcceptServerCert; }
		public void SetSSLAcceptServerCert(CertificateHandle value) { sslAcceptServerCert = value; }
		public CertificateHandle GetSSLCert() { return sslCert; }
		public void SetSSLCert(CertificateHandle value) { sslCert = value; }
		public int GetSSLProvider() { return sslProvider; }
		public void SetSSLProvider(int value) { sslProvider = value; }
		public CertificateHandle GetSSLServerCert() { return sslServerCertEncoded == null ? null : new CertificateHandle(sslServerCertEncoded); }
	}
}
