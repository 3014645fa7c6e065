namespace CloudStorage {
	/// <summary>TransferBase's request header list under the name the clients use.</summary>
	internal abstract partial class TransferBase {
		/// <summary>The request's HTTP headers (AddRequestHeader).</summary>
		protected internal ObjectList2 ico { get { return RequestHeaders; } }
	}
}
