/*
 * Holds the plain data of Glacier listings: a sink with one callback per listed job, part, vault
 * or multipart upload, a holder for a vault's notification settings, and one mutable item class
 * per listing kind. Each callback's parameters match its item class's fields one for one, in type
 * and meaning, so one callback's arguments fill one item. The item classes only store values;
 * nothing here checks, converts or does I/O.
 */
namespace CloudStorage {
	/// <summary>Receives GlacierRequest's list events, one per item parsed.</summary>
	internal interface GlacierEventSink {
		/// <summary>
		/// The fifteen arguments are the fifteen fields of JobItem. Both sizes are long, so
		/// archives and inventories over 2,147,483,647 bytes fit.
		/// </summary>
		void FireJobList(int action, string archiveId, long archiveSize, string archiveTreeHash, bool completed, string completionDate, string creationDate, string description, string jobId, string treeHash, string snsTopic, int statusCode, string statusMessage, string vaultArn, long inventorySize);
		/// <summary>
		/// These are the fields of PartItem. rangeStart and size are long, matching PartItem.
		/// </summary>
		void FirePartList(string archiveDescription, string creationDate, string uploadId, long rangeStart, long size, string treeHash, string vaultArn);
		/// <summary>
		/// These are the fields of VaultItem, with name going into vaultName. archiveCount is an
		/// int and size a long.
		/// </summary>
		void FireVaultList(string name, string vaultArn, string creationDate, string lastInventoryDate, int archiveCount, long size);
		/// <summary>
		/// size is an int here because it fills UploadItem's partSize. Part sizes above
		/// int.MaxValue cannot be passed.
		/// </summary>
		void FireMultipartUploadList(string archiveDescription, string creationDate, string uploadId, string vaultArn, int size);
	}

	/// <summary>A vault's notification settings: the SNS topic and which events (0 both, 1 archive, 2 inventory).</summary>
	internal sealed class NotificationConfig2 {
		/// <summary>
		/// Starts as "", and SetSnsTopic turns null into "", so GetSnsTopic never returns null.
		/// </summary>
		private string snsTopic = "";
		/// <summary>
		/// Stored as given: SetEvents accepts any int, not only the three codes.
		/// </summary>
		private int events;
		/// <summary>
		/// Puts the object back in the state of a new instance, so one object can be reused.
		/// </summary>
		public void Reset() { snsTopic = ""; events = 0; }
		public string GetSnsTopic() { return snsTopic; }
		public void SetSnsTopic(string value) { snsTopic = value ?? ""; }
		public int GetEvents() { return events; }
		public void SetEvents(int value) { events = value; }
	}

	/// <summary>A Glacier job as listed.</summary>
	internal sealed class JobItem {
		private int action, statusCode;
		/// <summary>
		/// All strings start as "", so the getters of a new item return "". The setters store the
		/// value as given, null included, unlike NotificationConfig2.
		/// </summary>
		private string archiveId = "", archiveTreeHash = "", completionDate = "", creationDate = "", description = "", jobId = "", treeHash = "", snsTopic = "", statusMessage = "", vaultArn = "";
		/// <summary>
		/// Zero until set. The sizes are long, so they match FireJobList's arguments.
		/// </summary>
		private long archiveSize, inventorySize;
		private bool completed;
		/// <summary>
		/// Each get/set pair reads or replaces exactly one field, with no checking.
		/// </summary>
		public int GetAction() { return action; } public void SetAction(int v) { action = v; }
		public string GetArchiveId() { return archiveId; } public void SetArchiveId(string v) { archiveId = v; }
		public long GetArchiveSize() { return archiveSize; } public void SetArchiveSize(long v) { archiveSize = v; }
		public string GetArchiveTreeHash() { return archiveTreeHash; } public void SetArchiveTreeHash(string v) { archiveTreeHash = v; }
		public bool GetCompleted() { return completed; } public void SetCompleted(bool v) { completed = v; }
		public string GetCompletionDate() { return completionDate; } public void SetCompletionDate(string v) { completionDate = v; }
		public string GetCreationDate() { return creationDate; } public void SetCreationDate(string v) { creationDate = v; }
		public string GetDescription() { return description; } public void SetDescription(string v) { description = v; }
		public long GetInventorySize() { return inventorySize; } public void SetInventorySize(long v) { inventorySize = v; }
		public string GetJobId() { return jobId; } public void SetJobId(string v) { jobId = v; }
		public string GetSnsTopic() { return snsTopic; } public void SetSnsTopic(string v) { snsTopic = v; }
		public int GetStatusCode() { return statusCode; } public void SetStatusCode(int v) { statusCode = v; }
		public string GetStatusMessage() { return statusMessage; } public void SetStatusMessage(string v) { statusMessage = v; }
		public string GetTreeHash() { return treeHash; } public void SetTreeHash(string v) { treeHash = v; }
		public string GetVaultArn() { return vaultArn; } public void SetVaultArn(string v) { vaultArn = v; }
	}

	/// <summary>A multipart upload as listed.</summary>
	internal sealed class UploadItem {
		private string archiveDescription = "", creationDate = "", uploadId = "", vaultArn = "";
		/// <summary>
		/// An int, as FireMultipartUploadList passes it. It is 0 until set.
		/// </summary>
		private int partSize;
		public string GetArchiveDescription() { return archiveDescription; } public void SetArchiveDescription(string v) { archiveDescription = v; }
		public string GetCreationDate() { return creationDate; } public void SetCreationDate(string v) { creationDate = v; }
		public int GetPartSize() { return partSize; } public void SetPartSize(int v) { partSize = v; }
		public string GetUploadId() { return uploadId; } public void SetUploadId(string v) { uploadId = v; }
		public string GetVaultArn() { return vaultArn; } public void SetVaultArn(string v) { vaultArn = v; }
	}

	/// <summary>A part of a multipart upload as listed.</summary>
	internal sealed class PartItem {
		private string archiveDescription = "", creationDate = "", uploadId = "", treeHash = "", vaultArn = "";
		/// <summary>
		/// Both are 0 until set, and both are long, as FirePartList passes them.
		/// </summary>
		private long rangeStart, size;
		public string GetArchiveDescription() { return archiveDescription; } public void SetArchiveDescription(string v) { archiveDescription = v; }
		public string GetCreationDate() { return creationDate; } public void SetCreationDate(string v) { creationDate = v; }
		public long GetRangeStart() { return rangeStart; } public void SetRangeStart(long v) { rangeStart = v; }
		public long GetSize() { return size; } public void SetSize(long v) { size = v; }
		public string GetTreeHash() { return treeHash; } public void SetTreeHash(string v) { treeHash = v; }
		public string GetUploadId() { return uploadId; } public void SetUploadId(string v) { uploadId = v; }
		public string GetVaultArn() { return vaultArn; } public void SetVaultArn(string v) { vaultArn = v; }
	}

	/// <summary>A vault as listed.</summary>
	internal sealed class VaultItem {
		/// <summary>
		/// All start as ""; the setters store null as given.
		/// </summary>
		private string vaultName = "", vaultArn = "", creationDate = "", lastInventoryDate = "";
		/// <summary>
		/// archiveCount is an int and size a long, the same types FireVaultList passes; both are 0
		/// for a new item.
		/// </summary>
		private int archiveCount;
		private long size;
		public string GetVaultName() { return vaultName; } public void SetVaultName(string v) { vaultName = v; }
		public string GetVaultArn() { return vaultArn; } public void SetVaultArn(string v) { vaultArn = v; }
		public string GetCreationDate() { return creationDate; } public void SetCreationDate(string v) { creationDate = v; }
		public string GetLastInventoryDate() { return lastInventoryDate; } public void SetLastInventoryDate(string v) { lastInventoryDate = v; }
		public int GetArchiveCount() { return archiveCount; } public void SetArchiveCount(int v) { archiveCount = v; }
		public long GetSize() { return size; } public void SetSize(long v) { size = v; }
	}
}
