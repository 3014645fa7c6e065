using System;

namespace CloudStorage
{
	/// <summary>
	/// Mutable record of one upload: text fields, byte position, totals and retry count.
	/// </summary>
	internal sealed partial class UploadState
		: System.ICloneable
	{
		private TextBuffer2 path = new TextBuffer2();
		private TextBuffer2 name = new TextBuffer2();
		private TextBuffer2 url = new TextBuffer2();
		private TextBuffer2 revision = new TextBuffer2();
		private TextBuffer2 checksum = new TextBuffer2();
		private TextBuffer2 etag = new TextBuffer2();
		private TextBuffer2 folder = new TextBuffer2();
		private TextBuffer2 mode = new TextBuffer2();
		private TextBuffer2 owner = new TextBuffer2();
		private TextBuffer2 tag = new TextBuffer2();
		private TextBuffer2 label = new TextBuffer2();
		private TextBuffer2 sessionId = new TextBuffer2();
		private long position;
		private long totalBytes;
		private long chunkSize;
		private int retryCount;
		private long timestamp;
		public UploadState()
		{
			// Every field starts at zero or empty, the same state Reset gives.
			Reset();
		}

		/// <summary>
		/// Clears every field so one instance can serve the next upload.
		/// </summary>
		public void Reset()
		{
			position = 0L;
			totalBytes = 0L;
			chunkSize = 0L;
			retryCount = 0;
			timestamp = 0L;
			path.D();
			name.D();
			url.D();
			revision.D();
			checksum.D();
			etag.D();
			folder.D();
			mode.D();
			owner.D();
			tag.D();
			label.D();
			sessionId.D();
		}

		public string GetPath()
		{
			return path.K();
		}

		public void SetPath(string value)
		{
			path.S(value);
		}

		public string GetName()
		{
			return name.K();
		}

		public void SetName(string value)
		{
			name.S(value);
		}

		public string GetUrl()
		{
			return url.K();
		}

		public void SetUrl(string value)
		{
			url.S(value);
		}

		public string GetRevision()
		{
			return revision.K();
		}

		public void SetRevision(string value)
		{
			revision.S(value);
		}

		public string GetChecksum()
		{
			return checksum.K();
		}

		public void SetChecksum(string value)
		{
			checksum.S(value);
		}

		public string GetEtag()
		{
			return etag.K();
		}

		public void SetEtag(string value)
		{
			etag.S(value);
		}

		public string GetFolder()
		{
			return folder.K();
		}

		public void SetFolder(string value)
		{
			folder.S(value);
		}

		public string GetMode()
		{
			return mode.K();
		}

		public void SetMode(string value)
		{
			mode.S(value);
		}

		public string GetOwner()
		{
			return owner.K();
		}

		public void SetOwner(string value)
		{
			owner.S(value);
		}

		public string GetTag()
		{
			return tag.K();
		}

		public void SetTag(string value)
		{
			tag.S(value);
		}

		public string GetLabel()
		{
			return label.K();
		}

		public void SetLabel(string value)
		{
			label.S(value);
		}

		public string GetSessionId()
		{
			return sessionId.K();
		}

		public void SetSessionId(string value)
		{
			sessionId.S(value);
		}

		public long GetPosition()
		{
			return position;
		}

		public void SetPosition(long value)
		{
			position = value;
		}

		public long GetTotalBytes()
		{
			return totalBytes;
		}

		public void SetTotalBytes(long value)
		{
			totalBytes = value;
		}

		public long GetChunkSize()
		{
			return chunkSize;
		}

		public void SetChunkSize(long value)
		{
			chunkSize = value;
		}

		public int GetRetryCount()
		{
			return retryCount;
		}

		public void SetRetryCount(int value)
		{
			retryCount = value;
		}

		public long GetTimestamp()
		{
			return timestamp;
		}

		public void SetTimestamp(long value)
		{
			timestamp = value;
		}

		/// <summary>
		/// MemberwiseClone copies the references to the text buffers, so a clone and its source
		/// share them and a setter on one is seen by the other.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
