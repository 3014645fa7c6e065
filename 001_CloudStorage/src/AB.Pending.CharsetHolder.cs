using System;

// Pending for part AB (issue 17): written by part TLSW (issue 18) for CertificateManager; AB's own version replaces it.
namespace CloudStorage {
	internal abstract partial class CharsetHolder {
		/// <summary>The error kept by D(error) until v() throws it (null: none).</summary>
		protected internal Exception awo { get { return pendingError; } }
	}
}
