using System.Collections.Generic;

namespace CloudStorage {
	/// <summary>A list of indexes (Box: the metadata items a patch request carries).</summary>
	internal sealed class IndexList {
		private readonly List<int> items = new List<int>();
		public void Add(int index) { items.Add(index); }
		public int Count() { return items.Count; }
		public int Get(int position) { return items[position]; }
	}
}
