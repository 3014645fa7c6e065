/*
 * Adapts the library's ObjectList2 to IList<T> so that public Collection<T> types can expose it.
 * Also defines the header, query parameter and S3 result types kept in such lists. ListView
 * converts through two delegates: wrap on every read, unwrap on every write or lookup. The Header
 * and QueryParam wrappers hold library objects. S3Object and S3Part are stored directly, so their
 * lists only cast.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>A public view of a component's internal list: each item is wrapped on the way out and unwrapped
	/// on the way in; a read-only view (a call's results) refuses changes.</summary>
	internal sealed class ListView<T> : IList<T> {
		private readonly ObjectList2 items;
		private readonly bool readOnly;
		private readonly Func<object, T> wrap;
		private readonly Func<T, object> unwrap;

		public ListView(ObjectList2 items, bool readOnly, Func<object, T> wrap, Func<T, object> unwrap) {
			this.items = items; this.readOnly = readOnly; this.wrap = wrap; this.unwrap = unwrap;
		}

		/// <summary>
		/// Called before each change. Collection&lt;T&gt; also checks IsReadOnly before its own
		/// Add, Insert, Remove, Clear and indexer set, so writes to a read-only view fail with
		/// NotSupportedException either way.
		/// </summary>
		private void CheckWritable() { if (readOnly) throw new NotSupportedException("The list is read-only."); }
		/// <summary>
		/// Each get wraps afresh, so reading one index twice yields two distinct wrapper objects.
		/// </summary>
		public T this[int index] { get { return wrap(items[index]); } set { CheckWritable(); items[index] = unwrap(value); } }
		public int Count { get { return items.Count; } }
		public bool IsReadOnly { get { return readOnly; } }
		/// <summary>
		/// Collection&lt;T&gt;.Add goes through Insert at the end rather than through this method.
		/// Both paths store the unwrapped item.
		/// </summary>
		public void Add(T item) { CheckWritable(); items.Add(unwrap(item)); }
		public void Clear() { CheckWritable(); items.Clear(); }
		public bool Contains(T item) { return IndexOf(item) >= 0; }
		public void CopyTo(T[] array, int index) { for (int i = 0; i < items.Count; i++) array[index + i] = this[i]; }
		/// <summary>
		/// Searches by the unwrapped library object rather than by the wrapper, since every read
		/// creates a new wrapper.
		/// </summary>
		public int IndexOf(T item) { return items.IndexOf(unwrap(item)); }
		/// <summary>
		/// ObjectList2.Insert takes the item before the index, the reverse of
		/// IList&lt;T&gt;.Insert.
		/// </summary>
		public void Insert(int index, T item) { CheckWritable(); items.Insert(unwrap(item), index); }
		/// <summary>
		/// On a read-only view, a missing item returns false without throwing. A found item reaches
		/// RemoveAt, which throws.
		/// </summary>
		public bool Remove(T item) { int i = IndexOf(item); if (i >= 0) RemoveAt(i); return i >= 0; }
		public void RemoveAt(int index) { CheckWritable(); items.RemoveAt(index); }
		/// <summary>
		/// Reads Count on each step and wraps each item only as it is yielded.
		/// </summary>
		public IEnumerator<T> GetEnumerator() { for (int i = 0; i < items.Count; i++) yield return this[i]; }
		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
	}

	/// <summary>A name and value: an HTTP header of a response.</summary>
	public class Header {
		internal readonly global::CloudStorage.Header item;
		internal Header(global::CloudStorage.Header item) { this.item = item; }
		/// <summary>
		/// Field and Value have no setters, so the pair is fixed when the header is built.
		/// </summary>
		public Header(string field, string value) : this(new global::CloudStorage.Header(field, value)) { }
		public string Field { get { return item.GetName(); } }
		public string Value { get { return item.GetValue(); } }
	}

	public class HeaderList : Collection<Header> {
		internal HeaderList(ObjectList2 items, bool readOnly)
			: base(new ListView<Header>(items, readOnly, o => new Header((global::CloudStorage.Header)o), h => h.item)) { }
	}

	/// <summary>A query parameter that the component adds to its requests.</summary>
	public class QueryParam {
		internal readonly global::CloudStorage.QueryParam item;
		internal QueryParam(global::CloudStorage.QueryParam item) { this.item = item; }
		public QueryParam(string name, string value) : this(new global::CloudStorage.QueryParam(name, value)) { }
		public string Name { get { return item.GetName(); } set { item.SetName(value); } }
		public string Value { get { return item.GetValue(); } set { item.SetValue(value); } }
	}

	public class QueryParamList : Collection<QueryParam> {
		internal QueryParamList(ObjectList2 items, bool readOnly)
			: base(new ListView<QueryParam>(items, readOnly, o => new QueryParam((global::CloudStorage.QueryParam)o), q => q.item)) { }
	}

	public class S3QueryParamList : Collection<QueryParam> {
		internal S3QueryParamList(ObjectList2 items, bool readOnly)
			: base(new ListView<QueryParam>(items, readOnly, o => new QueryParam((global::CloudStorage.QueryParam)o), q => q.item)) { }
	}

	/// <summary>An object of a bucket (ListObjects), or a multipart upload in progress (ListMultipartUploads: UploadId set).</summary>
	public class S3Object {
		public string ObjectName { get; internal set; } = "";
		public long Size { get; internal set; }
		public string LastModified { get; internal set; } = "";
		public string ETag { get; internal set; } = "";
		public string StorageClass { get; internal set; } = "";
		public string OwnerId { get; internal set; } = "";
		public string OwnerDisplayName { get; internal set; } = "";
		public string UploadId { get; internal set; } = "";
	}

	public class S3ObjectList : Collection<S3Object> {
		/// <summary>
		/// S3Object is stored as is, so wrap is a cast and unwrap returns the same object.
		/// </summary>
		internal S3ObjectList(ObjectList2 items, bool readOnly) : base(new ListView<S3Object>(items, readOnly, o => (S3Object)o, o => o)) { }
	}

	/// <summary>A part of a multipart upload.</summary>
	public class S3Part {
		public int PartNumber { get; internal set; }
		public long Size { get; internal set; }
		public string ETag { get; internal set; } = "";
		public string LastModified { get; internal set; } = "";
	}

	public class S3PartList : Collection<S3Part> {
		/// <summary>
		/// Same pass-through as S3ObjectList: parts are stored and returned without a wrapper.
		/// </summary>
		internal S3PartList(ObjectList2 items, bool readOnly) : base(new ListView<S3Part>(items, readOnly, o => (S3Part)o, p => p)) { }
	}
}
