namespace nsoftware.async.CloudStorage {
	/// <summary>The SSL/TLS implementation: automatic (the platform's where it has one), the platform's, or the library's own.</summary>
	public enum S3SSLProviders { sslpAutomatic = 0, sslpPlatform = 1, sslpInternal = 2 }

	public enum Amazons3SSLProviders { sslpAutomatic = 0, sslpPlatform = 1, sslpInternal = 2 }

	/// <summary>The S3-compatible service that the S3 component talks to; each has its own endpoint (S3Client.ServiceUrl).</summary>
	public enum S3ServiceProviders { spAmazonS3 = 0, spDigitalOcean = 1, spGoogleStorage = 2, spWasabi = 3, spBackblazeB2 = 4 }
}
