/*
 * Holds one certificate extension as an OID string, its raw value and a critical flag;
 * Certificate2 keeps a list of these and matches them by OID.
 */
namespace CloudStorage
{
	internal class CertExtension : CloneableBase
	{
		private string name = "";
		private byte[] value = new byte[0];
		private bool critical = false;
		public CertExtension() {
		}
		public CertExtension(string oid, byte[] data, bool isCritical)
		{
			name = oid;
			value = data;
			this.critical = isCritical;
		}

		public string GetName() { return name; }
		public byte[] GetValue() { return value; }
		public bool IsCritical() { return this.critical; }
		public void SetValue(byte[] data) { value = ByteArrayHelper.CopyOf(data); }
		public void SetCritical(bool isCritical) { this.critical = isCritical;  }
		public void SetName(string oid) { name = oid; }
		/// <summary>
		/// MemberwiseClone copies references, so a clone shares the value array until SetValue
		/// gives it a fresh copy.
		/// </summary>
		public override object Clone() { return this.MemberwiseClone(); }
	};
}
