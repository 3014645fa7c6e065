/*
 * Two wrappers around a List<string>, one with the async family's method names and one with the
 * sync family's. Each stores a null item as "", so reads never return null. Several names call the
 * same List operation, so Count, GetCount, Size, Get and GetItem give identical results. AddItem
 * cuts an item to a given length before adding it.
 */
using System;
using System.Collections.Generic;

namespace CloudStorage {
	/// <summary>The async family's list of strings; AddItem adds an item cut to a given length.</summary>
	internal sealed class StringList2 {
		private readonly List<string> items = new List<string>();

		public void Add(string item) { items.Add(item ?? ""); }
		/// <summary>
		/// A negative length, or one at least the item's length, keeps the whole item: ("abcdef",
		/// 3) stores "abc", and ("abc", 5) or ("abc", -1) stores "abc".
		/// </summary>
		public void AddItem(string item, int length) { item = item ?? ""; items.Add(length >= 0 && length < item.Length ? item.Substring(0, length) : item); }
		public int Count() { return items.Count; }
		public int GetCount() { return items.Count; }
		public string Get(int index) { return items[index]; }
		public string GetItem(int index) { return items[index]; }
		/// <summary>
		/// The item is parsed by TextFormat.ParseLong and then narrowed from long to int.
		/// </summary>
		public int GetInt(int index) { return (int)TextFormat.ParseLong(items[index]); }
		/// <summary>The length of the item at index.</summary>
		public int GetItemLength(int index) { return items[index].Length; }
		public void SetItem(int index, string item) { items[index] = item ?? ""; }
		/// <summary>Grows with empty items or shrinks to count items.</summary>
		public void SetCount(int count) {
			// A negative count clears the list. With 5 items, SetCount(2) removes 3 items starting
			// at index 2, and SetCount(4) on 2 items appends two "".
			if (count < items.Count) items.RemoveRange(Math.Max(0, count), items.Count - Math.Max(0, count));
			while (items.Count < count) items.Add("");
		}
		public void RemoveAt(int index) { items.RemoveAt(index); }
		/// <summary>
		/// This matches exact strings only; because nulls are stored as "", IndexOf(null) finds
		/// nothing and gives -1.
		/// </summary>
		public int IndexOf(string item) { return items.IndexOf(item); }
		public void Clear() { items.Clear(); }
	}

	/// <summary>The sync family's list of strings (with the Java-style names of CloudTransferClient).</summary>
	internal sealed class StringList {
		private readonly List<string> items = new List<string>();

		public void Add(string item) { items.Add(item ?? ""); }
		public void add(string item) { Add(item); }
		public void Insert(int index, string item) { items.Insert(index, item ?? ""); }
		/// <summary>
		/// Uses the same truncation rule as StringList2.AddItem.
		/// </summary>
		public void AddItem(string item, int length) { item = item ?? ""; items.Add(length >= 0 && length < item.Length ? item.Substring(0, length) : item); }
		public void Clear() { items.Clear(); }
		public void clear() { items.Clear(); }
		public int count() { return items.Count; }
		public int GetCount() { return items.Count; }
		public int Size() { return items.Count; }
		public string get(int index) { return items[index]; }
		public string Get(int index) { return items[index]; }
		public string GetItem(int index) { return items[index]; }
		public int GetItemLength(int index) { return items[index].Length; }
		public int GetInt(int index) { return (int)TextFormat.ParseLong(items[index]); }
		public void removeAt(int index) { items.RemoveAt(index); }
	}
}
