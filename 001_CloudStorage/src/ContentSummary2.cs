/*
 * Holds the counts, lengths and quotas of a directory summary, plus three parallel lists of
 * per-type quota, type name and consumed space that AddTypeQuota grows in step. A cursor,
 * typeIndex, selects which entry GetTypeQuota, GetTypeName and GetTypeConsumed report. While it is
 * -1 they return -1, an empty string and 0. Reset restores these defaults, with both quotas at -1
 * and all counts at 0.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
namespace CloudStorage {
	//! A class to store content summary.
	/*!
	This class encapsulates a content summary for a WebHDFS client.
	*/
	internal sealed class ContentSummary2 : ICloneable {
		#region Internal Fields
		private long directoryCount; // Directory count.
		private long fileCount; // File count.
		private long quota; // Quota.
		private long length; // Length.
		private long spaceQuota; // Space quota.
		private long spaceConsumed; // Space consumed.
		/// <summary>
		/// Cursor into the three type lists, where -1 means none is selected. SetTypeIndex ignores
		/// values outside -1 to GetTypeCount()-1; for example, with two entries a value of 2 is
		/// ignored and the old index stays.
		/// </summary>
		private int typeIndex;
		private LongList typeQuotas = new LongList(); // TypeQuotas
		private StringList typeNames = new StringList();
		private LongList typeConsumed = new LongList();
		#endregion
		#region Constructors
		public ContentSummary2() {
			this.Reset();
		}
		#endregion
		#region Internal Methods
		public void Reset() {
			directoryCount = 0L;
			fileCount = 0L;
			quota = -1L;
			length = 0L;
			spaceQuota = -1L;
			spaceConsumed = 0L;
			typeIndex = -1;
			typeNames.Clear();
			typeQuotas.U();
			typeConsumed.U();
		}
		/// <summary>
		/// All three lists are appended together so that one index addresses the same entry in
		/// each. The cursor does not move.
		/// </summary>
		internal void AddTypeQuota(long typeQuota, string typeName, long consumed) {
			typeQuotas.Py(typeQuota);
			typeNames.Add(typeName);
			typeConsumed.Py(consumed);
		}
		#endregion
		#region Properties
		public long GetDirectoryCount() { return directoryCount; }
		public void SetDirectoryCount(long value) { directoryCount = value; }
		public long GetFileCount() { return fileCount; }
		public void SetFileCount(long value) { fileCount = value; }
		public long GetQuota() { return quota; }
		public void SetQuota(long value) { quota = value; }
		public long GetLength() { return length; }
		public void SetLength(long value) { length = value; }
		public long GetSpaceQuota() { return spaceQuota; }
		public void SetSpaceQuota(long value) { spaceQuota = value; }
		public long GetSpaceConsumed() { return spaceConsumed; }
		public void SetSpaceConsumed(long value) { spaceConsumed = value; }
		public long GetTypeQuota() { return typeIndex > -1 ? typeQuotas.PA(typeIndex) : -1L; }
		public int GetTypeCount() { return typeQuotas.b(); }
		public int GetTypeIndex() { return typeIndex; }
		public void SetTypeIndex(int value) {
			if (value >= -1 && value < GetTypeCount()) typeIndex = value;
		}
		public string GetTypeName() { return typeIndex > -1 ? typeNames.Get(typeIndex) : ""; }
		public long GetTypeConsumed() { return typeIndex > -1 ? typeConsumed.PA(typeIndex) : 0L; }
		#endregion
		#region ICloneable
		/// <summary>
		/// MemberwiseClone copies the list references, so a clone shares its three type lists with
		/// the original, and clearing or appending through either changes the lists of both.
		/// </summary>
		public object Clone() {
			return MemberwiseClone();
		}
		#endregion
	}
}
