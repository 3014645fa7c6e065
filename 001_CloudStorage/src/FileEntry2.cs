/*
 * Stores one listing entry: ten texts, a kind, a count, a shared flag, a byte size and a
 * timestamp. An entry is filled either at once by the full constructor or field by field through
 * the setters. Clone rebuilds the entry through that constructor, so a copy gets its own buffers
 * instead of sharing them. The single-letter methods forward to named getters.
 */
using System;

namespace CloudStorage
{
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
		/// <summary>
		/// After Reset, kind and count are 0, and bytes and timestamp are 0L; no range is enforced
		/// on any of them.
		/// </summary>
		private int kind;
		private int count;
		private bool shared;
		private long bytes;
		private long timestamp;
		/// <summary>
		/// The parameter order differs from the field order (kind, id, timestamp, name, shared, and
		/// so on). Callers and Clone must pass arguments in exactly this sequence. Reset is not
		/// called here because the field initializers already supply the buffers.
		/// </summary>
		public FileEntry2(int kind, string id, long timestamp, string name, bool shared, string pathLower, string pathDisplay, string contentHash, string rev, string serverModified, string clientModified, int count, string mediaInfo, string sharing, long bytes)
		{
			this.id.Set(id);
			this.name.Set(name);
			this.pathLower.Set(pathLower);
			this.pathDisplay.Set(pathDisplay);
			this.contentHash.Set(contentHash);
			this.rev.Set(rev);
			this.serverModified.Set(serverModified);
			this.clientModified.Set(clientModified);
			this.mediaInfo.Set(mediaInfo);
			this.sharing.Set(sharing);
			this.count = count;
			this.kind = kind;
			this.shared = shared;
			this.bytes = bytes;
			this.timestamp = timestamp;
		}

		/// <summary>
		/// The parameterless form gets empty texts, zeros and shared set to false from Reset.
		/// </summary>
		public FileEntry2()
		{
			Reset();
		}

		public void Reset()
		{
			id.Clear();
			name.Clear();
			pathLower.Clear();
			pathDisplay.Clear();
			contentHash.Clear();
			rev.Clear();
			serverModified.Clear();
			clientModified.Clear();
			mediaInfo.Clear();
			sharing.Clear();
			kind = 0;
			count = 0;
			shared = false;
			bytes = 0L;
			timestamp = 0L;
		}

		/// <summary>
		/// These six methods return the same values as GetName, GetPathDisplay, GetRev,
		/// GetServerModified, GetCount and GetMediaInfo, in that order.
		/// </summary>
		public string q() { return GetName(); }
		public string S() { return GetPathDisplay(); }
		public string g() { return GetRev(); }
		public string K() { return GetServerModified(); }
		public int Z() { return GetCount(); }
		public string W() { return GetMediaInfo(); }

		public string GetId()
		{
			return id.GetText();
		}

		public string GetName()
		{
			return name.GetText();
		}

		public string GetPathLower()
		{
			return pathLower.GetText();
		}

		public string GetPathDisplay()
		{
			return pathDisplay.GetText();
		}

		public string GetContentHash()
		{
			return contentHash.GetText();
		}

		public string GetRev()
		{
			return rev.GetText();
		}

		public string GetServerModified()
		{
			return serverModified.GetText();
		}

		public string GetClientModified()
		{
			return clientModified.GetText();
		}

		public string GetMediaInfo()
		{
			return mediaInfo.GetText();
		}

		public string GetSharing()
		{
			return sharing.GetText();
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
			id.Set(value);
		}

		public void SetName(string value)
		{
			name.Set(value);
		}

		public void SetPathLower(string value)
		{
			pathLower.Set(value);
		}

		public void SetPathDisplay(string value)
		{
			pathDisplay.Set(value);
		}

		public void SetContentHash(string value)
		{
			contentHash.Set(value);
		}

		public void SetRev(string value)
		{
			rev.Set(value);
		}

		public void SetServerModified(string value)
		{
			serverModified.Set(value);
		}

		public void SetClientModified(string value)
		{
			clientModified.Set(value);
		}

		public void SetMediaInfo(string value)
		{
			mediaInfo.Set(value);
		}

		public void SetSharing(string value)
		{
			sharing.Set(value);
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
		/// Each text is read with GetText and passed to the full constructor, so the clone holds
		/// its own TextBuffer2 objects. A field added to the class must also be added here, to the
		/// constructor and to Reset.
		/// </summary>
		public object Clone()
		{
			return new FileEntry2(kind, id.GetText(), timestamp, name.GetText(), shared, pathLower.GetText(), pathDisplay.GetText(), contentHash.GetText(), rev.GetText(), serverModified.GetText(), clientModified.GetText(), count, mediaInfo.GetText(), sharing.GetText(), bytes);
		}
	}
}
