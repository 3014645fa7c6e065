namespace CloudStorage {
	/// <summary>ClientBase's names that the B2 client calls and the contracts do not hold yet.</summary>
	internal abstract partial class ClientBase {
		/// <summary>The name of the selected JSON value (a field name).</summary>
		protected internal string GetSelectedName() { return ResponseJson.Current == null ? "" : ResponseJson.Current.GetName(); }
	}
}
