namespace nsoftware.async.CloudStorage {
	/// <summary>The SSL/TLS implementation: automatic (the platform's where it has one), the platform's, or the library's own.</summary>
	public enum S3SSLProviders { sslpAutomatic = 0, sslpPlatform = 1, sslpInternal = 2 }

	public enum Amazons3SSLProviders { sslpAutomatic = 0, sslpPlatform = 1, sslpInternal = 2 }

	/// <summary>The S3-compatible service that the S3 component talks to; each has its own endpoint (S3RestClient.ServiceUrl).</summary>
	public enum S3ServiceProviders { spAmazonS3 = 0, spDigitalOcean = 1, spGoogleStorage = 2, spWasabi = 3, spBackblazeB2 = 4 }

	/// <summary>The cipher of the component's file encryption (TransferBase's algorithm numbers).</summary>
	public enum AzureblobEncryptionAlgorithms { eaAES = 0, eaBlowfish = 1, eaCAST = 2, eaDES = 3, eaIDEA = 4, eaRC2 = 5, eaRC4 = 6, eaTEA = 7, eaTripleDES = 8, eaTwofish = 9, eaRijndael = 10, eaChaCha = 11, eaXSalsa20 = 12 }

	public enum SharefileEncryptionAlgorithms { eaAES = 0, eaBlowfish = 1, eaCAST = 2, eaDES = 3, eaIDEA = 4, eaRC2 = 5, eaRC4 = 6, eaTEA = 7, eaTripleDES = 8, eaTwofish = 9, eaRijndael = 10, eaChaCha = 11, eaXSalsa20 = 12 }
}
