using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>An X.509 certificate (a server's, or the one the component presents or accepts).</summary>
	public class Certificate {
		private readonly CertificateHandle handle;

		internal Certificate(CertificateHandle handle) { this.handle = handle; }
		/// <summary>A certificate from its encoded (DER or PEM) bytes.</summary>
		public Certificate(byte[] encoded) { handle = new CertificateHandle(encoded); }

		internal CertificateHandle Unwrap() { return handle; }
	}
}
