using System;
using System.Collections.Generic;

namespace CloudStorage {
	/// <summary>The sync family's base of copyable records: Clone gives a member-wise copy unless overridden.</summary>
	internal abstract class CloneableBase : ICloneable {
		public virtual object Clone() { return MemberwiseClone(); }
	}

	/// <summary>A list of longs (the per-type quotas of ContentSummary2).</summary>
	internal sealed class LongList {
		private readonly List<long> items = new List<long>();

		public void Py(long value) { items.Add(value); }
		public long PA(int index) { return items[index]; }
		public int b() { return items.Count; }
		public void U() { items.Clear(); }
	}
}
