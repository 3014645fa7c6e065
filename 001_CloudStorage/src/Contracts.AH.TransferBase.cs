using System;

// Signature of part AH's TransferBase (TransferBase.cs, still out of the build), written first by part PUB
// (issue 22) so that the public S3 components' `((TransferBase)obj)` casts compile: only the members that the
// async S3 client uses, with TransferBase.cs's own bodies. Delete this file when TransferBase.cs comes in; the
// S3 client (S3RestClient) then gives TransferBase's three abstract steps their S3 bodies.
namespace CloudStorage {
	internal abstract class TransferBase : FormUploader {
		protected internal bool Overwrite;
		protected internal long StartByte;
		private string localFile = "";

		public TransferBase(object owner, object ints) : base(owner, ints) {
		}

		public string GetLocalFile() { return localFile; }
		public void SetLocalFile(string value) { localFile = value ?? ""; }
		public bool GetOverwrite() { return this.Overwrite; }
		public void SetOverwrite(bool value) { this.Overwrite = value; }
		public long GetStartByte() { return StartByte; }
		public void SetStartByte(long value) { StartByte = value < 0 ? 0 : value; }
	}
}
