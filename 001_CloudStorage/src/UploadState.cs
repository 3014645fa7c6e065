/*
 * Records the progress of one upload. It holds twelve texts, including path, revision, checksum,
 * etag and session id, plus the byte position, total size, chunk size, retry count and a
 * timestamp. Values are only stored and returned; Reset zeroes them and Clone gives a shallow
 * copy.
 */
using System;

namespace CloudStorage
{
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
		/// <summary>
		/// position, totalBytes and chunkSize are longs. Nothing here keeps position at or below
		/// totalBytes, or chunkSize above 0: position 5000 with totalBytes 4096 is stored as it is.
		/// </summary>
		private long position;
		private long totalBytes;
		private long chunkSize;
		private int retryCount;
		/// <summary>
		/// timestamp is a plain long whose unit this class does not fix; it is 0 after Reset.
		/// </summary>
		private long timestamp;
		public UploadState()
		{
			Reset();
		}

		/// <summary>
		/// Every scalar returns to 0 and all twelve texts are cleared, so no session id, etag or
		/// checksum survives from a previous upload.
		/// </summary>
		public void Reset()
		{
			position = 0L;
			totalBytes = 0L;
			chunkSize = 0L;
			retryCount = 0;
			timestamp = 0L;
			path.Clear();
			name.Clear();
			url.Clear();
			revision.Clear();
			checksum.Clear();
			etag.Clear();
			folder.Clear();
			mode.Clear();
			owner.Clear();
			tag.Clear();
			label.Clear();
			sessionId.Clear();
		}

		public string GetPath()
		{
			return path.GetText();
		}

		public void SetPath(string value)
		{
			path.Set(value);
		}

		public string GetName()
		{
			return name.GetText();
		}

		public void SetName(string value)
		{
			name.Set(value);
		}

		public string GetUrl()
		{
			return url.GetText();
		}

		public void SetUrl(string value)
		{
			url.Set(value);
		}

		public string GetRevision()
		{
			return revision.GetText();
		}

		public void SetRevision(string value)
		{
			revision.Set(value);
		}

		public string GetChecksum()
		{
			return checksum.GetText();
		}

		public void SetChecksum(string value)
		{
			checksum.Set(value);
		}

		public string GetEtag()
		{
			return etag.GetText();
		}

		public void SetEtag(string value)
		{
			etag.Set(value);
		}

		public string GetFolder()
		{
			return folder.GetText();
		}

		public void SetFolder(string value)
		{
			folder.Set(value);
		}

		public string GetMode()
		{
			return mode.GetText();
		}

		public void SetMode(string value)
		{
			mode.Set(value);
		}

		public string GetOwner()
		{
			return owner.GetText();
		}

		public void SetOwner(string value)
		{
			owner.Set(value);
		}

		public string GetTag()
		{
			return tag.GetText();
		}

		public void SetTag(string value)
		{
			tag.Set(value);
		}

		public string GetLabel()
		{
			return label.GetText();
		}

		public void SetLabel(string value)
		{
			label.Set(value);
		}

		public string GetSessionId()
		{
			return sessionId.GetText();
		}

		public void SetSessionId(string value)
		{
			sessionId.Set(value);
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
			// Stores the value without recomputing position or chunkSize.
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
			// Accepts any int; no maximum retry count is applied here.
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
		/// The copy's scalars are independent values, but its twelve TextBuffer2 fields are the
		/// same objects as this instance's. A SetPath or SetSessionId on either one reaches the
		/// shared buffer.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
