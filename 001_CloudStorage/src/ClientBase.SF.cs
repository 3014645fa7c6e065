namespace CloudStorage {
	/// <summary>ClientBase's names that the JSON clients call and the contracts do not hold yet (part SF, pending for part AH).</summary>
	internal abstract partial class ClientBase {
		/// <summary>Ends a request: its headers and parameters are dropped (the clients call it once an answer is read).</summary>
		public void GE() { ResetRequest(); }
	}
}
