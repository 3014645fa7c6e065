/*
 * Holds the attributes of one HDFS resource: times, sizes and counts as numbers, an int file type,
 * and six text fields kept in TextBuffer instances that are created once and reused. Setters put
 * text into those buffers and getters read it back. Clone therefore builds a fresh instance and
 * fills it through CopyFrom, so the copy gets its own buffers. ApplyPathSuffix derives the full
 * path from a directory prefix and the stored suffix.
 */
using System;
using System.Runtime.CompilerServices;
namespace CloudStorage {
	//! A class to store status for a resource.
	/*!
	This class encapsulates the attributes and status of a resource in HDFS.
	*/
	internal sealed class FileStatus2 : ICloneable {
		#region Internal Fields
		private long accessTime;
		private long blockSize;
		private long childrenNum;
		private long modificationTime;
		private int replication;
		private long length;
		/// <summary>
		/// Set by the connection's parser from the JSON type field: 1 for DIRECTORY, 2 for SYMLINK
		/// and 0 for anything else. OpenFile refuses resources with type 1.
		/// </summary>
		private int fileType;
		private TextBuffer group = new TextBuffer();
		private TextBuffer pathSuffix = new TextBuffer();
		private TextBuffer owner = new TextBuffer();
		private TextBuffer path = new TextBuffer();
		private TextBuffer permission = new TextBuffer();
		private TextBuffer symlink = new TextBuffer();
		#endregion
		#region Constructors
		public FileStatus2() {
			this.Reset();
		}
		#endregion
		#region Internal Methods
		public void Reset() {
			accessTime = 0L;
			this.blockSize = 0L;
			childrenNum = 0L;
			modificationTime = 0L;
			replication = 0;
			this.length = 0L;
			fileType = 0;
			group.Clear();
			pathSuffix.Clear();
			owner.Clear();
			path.Clear();
			permission.Clear();
			symlink.Clear();
		}
		#endregion
		#region Properties
		public long GetAccessTime() { return accessTime; }
		public void SetAccessTime(long value) { accessTime = value; }
		public long GetBlockSize() { return this.blockSize; }
		public void SetBlockSize(long value) { this.blockSize = value; }
		public long GetChildrenNum() { return childrenNum; }
		public void SetChildrenNum(long value) { childrenNum = value; }
		public string GetGroup() { return group.GetText(); }
		public void SetGroup(string value) { group.Set(value); }
		public long GetModificationTime() { return modificationTime; }
		public void SetModificationTime(long value) { modificationTime = value; }
		public string GetPathSuffix() { return pathSuffix.GetText(); }
		public void SetPathSuffix(string value) { pathSuffix.Set(value); }
		public string GetOwner() { return owner.GetText(); }
		public void SetOwner(string value) { owner.Set(value); }
		public string GetPath() { return path.GetText(); }
		public void SetPath(string value) { path.Set(value); }
		/// <summary>
		/// When no suffix is stored, path is left as it was. Otherwise path becomes the prefix
		/// followed by the suffix; for example, prefix "/data/" and suffix "a.txt" give
		/// "/data/a.txt". The prefix must already end in a slash, which ParseFileStatuses ensures.
		/// </summary>
		internal void ApplyPathSuffix(string prefix) {
			if (this.pathSuffix.Length() == 0) return;
			path.Set(prefix);
			path.Append(this.pathSuffix.GetText());
		}
		public string GetPermission() { return permission.GetText(); }
		public void SetPermission(string value) { permission.Set(value); }
		public int GetReplication() { return replication; }
		public void SetReplication(int value) { replication = value; }
		public long GetLength() { return this.length; }
		public void SetLength(long value) { this.length = value; }
		public string GetSymlink() { return symlink.GetText(); }
		public void SetSymlink(string value) { symlink.Set(value); }
		public int GetFileType() { return fileType; }
		public void SetFileType(int value) { fileType = value; }
		#endregion
		#region ICloneable
		public object Clone() {
			FileStatus2 copy = new FileStatus2();
			copy.CopyFrom(this);
			return copy;
		}
		#endregion
		/// <summary>
		/// Every field is copied through the setters, path and suffix included. LookupFileStatus
		/// uses this to fill a caller's instance from a cached entry without sending a request.
		/// </summary>
		public void CopyFrom(FileStatus2 source) {
			this.SetAccessTime(source.GetAccessTime());
			this.SetBlockSize(source.GetBlockSize());
			this.SetChildrenNum(source.GetChildrenNum());
			this.SetGroup(source.GetGroup());
			this.SetModificationTime(source.GetModificationTime());
			this.SetPathSuffix(source.GetPathSuffix());
			this.SetOwner(source.GetOwner());
			this.SetPath(source.GetPath());
			this.SetPermission(source.GetPermission());
			this.SetReplication(source.GetReplication());
			this.SetLength(source.GetLength());
			this.SetSymlink(source.GetSymlink());
			this.SetFileType(source.GetFileType());
		}
	}
}
