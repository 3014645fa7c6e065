using System;

namespace CloudStorage
{
	/// <summary>
	/// Metadata for one file or folder entry; kind and count are plain numbers whose meaning is set
	/// by the caller.
	/// </summary>
	internal sealed class FileEntry2
		: System.ICloneable
	{
		private TextBuffer2 id = new TextBuffer2();
		private TextBuffer2 name = new TextBuffer2();
		private TextBuffer2 pathLower = new TextBuffer2();
		private TextBuffer2 pathDisplay = new TextBuffer2();
		private TextBuffer2 contentHash = new TextBuffer2();
		private TextBuffer2 rev = new TextBuffer2();
		private TextBuffer2 serverModified = new TextBuffer2();
		private TextBuffer2 clientModified = new TextBuffer2();
		private TextBuffer2 mediaInfo = new TextBuffer2();
		private TextBuffer2 sharing = new TextBuffer2();
		private int kind;
		private int count;
		private bool shared;
		private long bytes;
		private long timestamp;
		/// <summary>
		/// Fills every field directly without Reset; each text value is stored through its buffer's
		/// setter.
		/// </summary>
		public FileEntry2(int kind, string id, long timestamp, string name, bool shared, string pathLower, string pathDisplay, string contentHash, string rev, string serverModified, string clientModified, int count, string mediaInfo, string sharing, long bytes)
		{
			this.id.S(id);
			this.name.S(name);
			this.pathLower.S(pathLower);
			this.pathDisplay.S(pathDisplay);
			this.contentHash.S(contentHash);
			this.rev.S(rev);
			this.serverModified.S(serverModified);
			this.clientModified.S(clientModified);
			this.mediaInfo.S(mediaInfo);
			this.sharing.S(sharing);
			this.count = count;
			this.kind = kind;
			this.shared = shared;
			this.bytes = bytes;
			this.timestamp = timestamp;
		}

		/// <summary>
		/// An empty entry, with every field cleared by Reset.
		/// </summary>
		public FileEntry2()
		{
			Reset();
		}

		public void Reset()
		{
			id.D();
			name.D();
			pathLower.D();
			pathDisplay.D();
			contentHash.D();
			rev.D();
			serverModified.D();
			clientModified.D();
			mediaInfo.D();
			sharing.D();
			kind = 0;
			count = 0;
			shared = false;
			bytes = 0L;
			timestamp = 0L;
		}

		public string q() { return GetName(); }
		public string S() { return GetPathDisplay(); }
		public string g() { return GetRev(); }
		public string K() { return GetServerModified(); }
		public int Z() { return GetCount(); }
		public string W() { return GetMediaInfo(); }

		public string GetId()
		{
			return id.K();
		}

		public string GetName()
		{
			return name.K();
		}

		public string GetPathLower()
		{
			return pathLower.K();
		}

		public string GetPathDisplay()
		{
			return pathDisplay.K();
		}

		public string GetContentHash()
		{
			return contentHash.K();
		}

		public string GetRev()
		{
			return rev.K();
		}

		public string GetServerModified()
		{
			return serverModified.K();
		}

		public string GetClientModified()
		{
			return clientModified.K();
		}

		public string GetMediaInfo()
		{
			return mediaInfo.K();
		}

		public string GetSharing()
		{
			return sharing.K();
		}

		public int GetCount()
		{
			return count;
		}

		public int GetKind()
		{
			return kind;
		}

		public bool IsShared()
		{
			return shared;
		}

		public long GetBytes()
		{
			return bytes;
		}

		public long GetTimestamp()
		{
			return timestamp;
		}

		public void SetId(string value)
		{
			id.S(value);
		}

		public void SetName(string value)
		{
			name.S(value);
		}

		public void SetPathLower(string value)
		{
			pathLower.S(value);
		}

		public void SetPathDisplay(string value)
		{
			pathDisplay.S(value);
		}

		public void SetContentHash(string value)
		{
			contentHash.S(value);
		}

		public void SetRev(string value)
		{
			rev.S(value);
		}

		public void SetServerModified(string value)
		{
			serverModified.S(value);
		}

		public void SetClientModified(string value)
		{
			clientModified.S(value);
		}

		public void SetMediaInfo(string value)
		{
			mediaInfo.S(value);
		}

		public void SetSharing(string value)
		{
			sharing.S(value);
		}

		public void SetCount(int value)
		{
			count = value;
		}

		public void SetKind(int value)
		{
			kind = value;
		}

		public void SetShared(bool value)
		{
			shared = value;
		}

		public void SetBytes(long value)
		{
			bytes = value;
		}

		public void SetTimestamp(long value)
		{
			timestamp = value;
		}

		/// <summary>
		/// Deep copy: it builds a new entry from the current values, so unlike the records above,
		/// the clone has its own buffers.
		/// </summary>
		public object Clone()
		{
			return new FileEntry2(kind, id.K(), timestamp, name.K(), shared, pathLower.K(), pathDisplay.K(), contentHash.K(), rev.K(), serverModified.K(), clientModified.K(), count, mediaInfo.K(), sharing.K(), bytes);
		}
	}
}
