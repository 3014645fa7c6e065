using System;
using System.Collections;

namespace CloudStorage {
	/// <summary>The async family's object list (also used as a stack: Push pushes, Peek peeks, RemoveAt(Count - 1) pops, IsEmpty tests for empty).</summary>
	internal sealed class ObjectList2 : IEnumerable {
		private readonly ArrayList items = new ArrayList();

		public int Count { get { return items.Count; } }
		public object this[int index] { get { return items[index]; } set { items[index] = value; } }
		public IEnumerator GetEnumerator() { return items.GetEnumerator(); }

		public void Add(object item) { items.Add(item); }
		public void Push(object item) { items.Add(item); }
		public object GetAt(int index) { return items[index]; }
		/// <summary>Inserts item at index.</summary>
		public void Insert(object item, int index) { items.Insert(index, item); }
		/// <summary>Replaces the item at index.</summary>
		public void SetAt(object item, int index) { items[index] = item; }
		public void RemoveAt(int index) { items.RemoveAt(index); }
		public void Remove(object item) { items.Remove(item); }
		public int IndexOf(object item) { return items.IndexOf(item); }
		public void Clear() { items.Clear(); }
		/// <summary>True when the list is empty.</summary>
		public bool IsEmpty() { return items.Count == 0; }
		/// <summary>The last item (null when empty).</summary>
		public object Peek() {
			return items.Count == 0 ? null : items[items.Count - 1];
		}
		public int GetCount() { return items.Count; }
		public object ItemAt(int index) { return items[index]; }
	}

	/// <summary>The sync family's object list (also a stack: Push pushes, Peek peeks, IsEmpty tests for empty).</summary>
	internal sealed class ObjectList : IEnumerable {
		private readonly ArrayList items = new ArrayList();

		public int Count { get { return items.Count; } }
		public object this[int index] { get { return items[index]; } set { items[index] = value; } }
		public IEnumerator GetEnumerator() { return items.GetEnumerator(); }

		public void Add(object item) { items.Add(item); }
		public void Push(object item) { items.Add(item); }
		public void Insert(object item, int index) { items.Insert(index, item); }
		public void RemoveAt(int index) { items.RemoveAt(index); }
		public void RemoveItemAt(int index) { items.RemoveAt(index); }
		public void Clear() { items.Clear(); }
		public bool IsEmpty() { return items.Count == 0; }
		/// <summary>The last item (null when empty); MarkupReader peeks its element stack with it, then removes with RemoveItemAt.</summary>
		public object Peek() { return items.Count == 0 ? null : items[items.Count - 1]; }
		public Array ToArray(Type type) { return items.ToArray(type); }
	}
}
