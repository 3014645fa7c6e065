using System;

// The WebHDFS records of WebHdfsFileSystem: a FileStatus object of the
// GETFILESTATUS / LISTSTATUS answers and the ContentSummary of GETCONTENTSUMMARY, filled field by
// field from the JSON and handed on to the ResourceList event.
namespace CloudStorage {
	/// <summary>One file or folder: the fields of a WebHDFS FileStatus JSON object, its name
	/// (pathSuffix, or the last segment of the path asked for) and its full path.</summary>
	internal sealed class FileStatus {
		private long accessTime;
		private long blockSize;
		private long childrenNum;
		private string group = "";
		private long modificationTime;
		private string name = "";
		private string owner = "";
		private string permission = "";
		private int replication;
		private long length;
		private string symlink = "";
		private int type;
		private string path = "";
		private string parent = "";

		/// <summary>accessTime (ms since 1970).</summary>
		public void e(long value) { accessTime = value; }
		public long K() { return accessTime; }
		/// <summary>blockSize.</summary>
		public void K(long value) { blockSize = value; }
		/// <summary>childrenNum.</summary>
		public void p(long value) { childrenNum = value; }
		/// <summary>group.</summary>
		public void C(string value) { group = value ?? ""; }
		public string a() { return group; }
		/// <summary>modificationTime (ms since 1970).</summary>
		public void T(long value) { modificationTime = value; }
		public long b() { return modificationTime; }
		/// <summary>The name: pathSuffix, or the last segment of the path asked for.</summary>
		public void H(string value) { name = value ?? ""; }
		public string I() { return name; }
		/// <summary>owner.</summary>
		public void r(string value) { owner = value ?? ""; }
		public string W() { return owner; }
		/// <summary>permission (octal string).</summary>
		public void U(string value) { permission = value ?? ""; }
		public string r() { return permission; }
		/// <summary>replication.</summary>
		public void S(int value) { replication = value; }
		public int H() { return replication; }
		/// <summary>length in bytes.</summary>
		public void q(long value) { length = value; }
		public long v() { return length; }
		/// <summary>symlink target.</summary>
		public void Z(string value) { symlink = value ?? ""; }
		/// <summary>type: 0 file, 1 directory, 2 symlink.</summary>
		public void eX(int value) { type = value; }
		public int J() { return type; }
		/// <summary>The full path asked for (GETFILESTATUS).</summary>
		public void W(string value) { path = value ?? ""; }
		/// <summary>The folder listed (LISTSTATUS), ending in '/': the path is the folder and the name.</summary>
		public void J(string value) { parent = value ?? ""; }
		/// <summary>The full path: the one asked for, else the listed folder and the name.</summary>
		public string x() { return path.Length > 0 ? path : parent + name; }

		/// <summary>Takes every field of another status (a cached one).</summary>
		public void ee(FileStatus other) {
			accessTime = other.accessTime;
			blockSize = other.blockSize;
			childrenNum = other.childrenNum;
			group = other.group;
			modificationTime = other.modificationTime;
			name = other.name;
			owner = other.owner;
			permission = other.permission;
			replication = other.replication;
			length = other.length;
			symlink = other.symlink;
			type = other.type;
			path = other.path;
			parent = other.parent;
		}
	}

	/// <summary>The ContentSummary of a folder: counts, quotas and space, and the typeQuota entries.</summary>
	internal sealed class ContentSummary {
		private long directoryCount;
		private long fileCount;
		private long quota;
		private long length;
		private long spaceQuota;
		private long spaceConsumed;
		private readonly ObjectList2 typeQuotas = new ObjectList2();

		/// <summary>Clears every value.</summary>
		public void C() {
			directoryCount = fileCount = length = spaceConsumed = 0;
			quota = spaceQuota = -1;
			typeQuotas.Clear();
		}
		/// <summary>directoryCount.</summary>
		public void J(long value) { directoryCount = value; }
		/// <summary>fileCount.</summary>
		public void C(long value) { fileCount = value; }
		/// <summary>quota (-1: none).</summary>
		public void q(long value) { quota = value; }
		/// <summary>length (bytes of the content).</summary>
		public void D(long value) { length = value; }
		/// <summary>spaceQuota (-1: none).</summary>
		public void r(long value) { spaceQuota = value; }
		/// <summary>spaceConsumed.</summary>
		public void e(long value) { spaceConsumed = value; }
		/// <summary>Adds a typeQuota entry: storage type, its quota and the space it consumes.</summary>
		public void R(long typeQuota, string storageType, long consumed) {
			typeQuotas.Add(new object[] { storageType, typeQuota, consumed });
		}
	}
}
