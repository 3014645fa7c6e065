using System.IO;
using System.Security.Cryptography;

namespace CloudStorage {
	/// <summary>A write stream that passes the bytes written to it through a cipher transform (the
	/// decryptor of an encrypted download) into the caller's stream; closing it writes the final
	/// block. The caller's stream is left open.</summary>
	internal sealed class CryptoWrapperStream : IAuthMethod {
		private readonly IAuthMethod target;
		private readonly System.Security.Cryptography.CryptoStream crypto;
		private bool finished;

		public CryptoWrapperStream(IAuthMethod target, ICryptoTransform transform) {
			this.target = target;
			crypto = new System.Security.Cryptography.CryptoStream(target, transform, CryptoStreamMode.Write);
		}

		public override bool CanRead { get { return false; } }

		public override void Write(byte[] buffer, int offset, int count) {
			crypto.Write(buffer, offset, count);
		}

		public override void WriteByte(byte value) {
			crypto.WriteByte(value);
		}

		public override void Flush() {
			target.Flush();
		}

		/// <summary>Writes the final (padded) block once.</summary>
		public void FinishBlock() {
			if (finished) return;
			finished = true;
			crypto.FlushFinalBlock();
			target.Flush();
		}

		protected override void Dispose(bool disposing) {
			if (disposing) FinishBlock();
			base.Dispose(disposing);
		}
	}
}
