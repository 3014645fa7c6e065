namespace CloudStorage {
	/// <summary>Receives the list events of the Glacier client: the owner that creates a
	/// GlacierApiClient (the public component) implements it.</summary>
	internal interface ClientListener {
		void FireJobList(int action, string archive, long archiveBytes, string archiveHash, bool completed, string completionDate, string creationDate, string description, string job, string topic, string hash, int statusCode, string statusMessage, string vaultArn, long inventoryBytes);
		void FirePartList(string description, string creationDate, string upload, long length, long start, string hash, string vaultArn);
		void FireVaultList(string creationDate, string inventoryDate, string vaultArn, string name, int archiveCount, long size);
		void FireMultipartUploadList(string description, string creationDate, string upload, string vaultArn, int partSizeMb);
	}

	/// <summary>A Glacier vault as DescribeVault and ListVaults report it.</summary>
	internal sealed class VaultInfo {
		private string creationDate = "";
		private string inventoryDate = "";
		private string vaultArn = "";
		private string name = "";
		private int archiveCount;
		private long size;

		public VaultInfo() { }
		/// <summary>Creation date.</summary>
		public void M(string value) { creationDate = value ?? ""; }
		public string C() { return creationDate; }
		/// <summary>Date of the last inventory.</summary>
		public void b(string value) { inventoryDate = value ?? ""; }
		public string T() { return inventoryDate; }
		/// <summary>Number of archives.</summary>
		public void I(long value) { archiveCount = (int)value; }
		public int H() { return archiveCount; }
		/// <summary>Size in bytes.</summary>
		public void x(long value) { size = value; }
		public long r() { return size; }
		/// <summary>ARN of the vault.</summary>
		public void U(string value) { vaultArn = value ?? ""; }
		public string K() { return vaultArn; }
		/// <summary>Name of the vault.</summary>
		public void Y(string value) { name = value ?? ""; }
		public string p() { return name; }
	}

	/// <summary>A vault's notification configuration: the SNS topic and the events (flags) sent to it.</summary>
	internal sealed class NotificationConfig {
		private string topic = "";
		private int events;

		public NotificationConfig() { }
		/// <summary>SNS topic ARN.</summary>
		public void x(string value) { topic = value ?? ""; }
		public string r() { return topic; }
		/// <summary>The events, as ParseEvents/FormatEvents code them.</summary>
		public void I(int value) { events = value; }
		public int D() { return events; }
		/// <summary>Clears the configuration.</summary>
		public void K() { topic = ""; events = 0; }
	}
}
