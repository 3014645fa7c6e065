/*
 * Holds metadata for one chunk as five text buffers, an index, a count and a last-chunk flag,
 * exposed through getter and setter pairs that do no validation.
 */
using System;

namespace CloudStorage
{
	internal sealed class ChunkInfo
		: System.ICloneable
	{
		private TextBuffer2 name = new TextBuffer2();
		private TextBuffer2 hash = new TextBuffer2();
		private TextBuffer2 mime = new TextBuffer2();
		private TextBuffer2 checksum = new TextBuffer2();
		private TextBuffer2 location = new TextBuffer2();
		private bool isLast;
		private int chunkIndex;
		private int chunkCount;
		/// <summary>
		/// The constructor calls Reset, so a new instance matches a reset one: every text is empty,
		/// both integers are 0 and isLast is false.
		/// </summary>
		public ChunkInfo()
		{
			Reset();
		}

		public void Reset()
		{
			isLast = false;
			chunkIndex = 0;
			chunkCount = 0;
			name.Clear();
			hash.Clear();
			mime.Clear();
			checksum.Clear();
			location.Clear();
		}

		public bool IsLast()
		{
			return isLast;
		}

		public void SetIsLast(bool value)
		{
			isLast = value;
		}

		public string GetName()
		{
			return name.GetText();
		}

		public void SetName(string value)
		{
			name.Set(value);
		}

		public string GetHash()
		{
			return hash.GetText();
		}

		public void SetHash(string value)
		{
			hash.Set(value);
		}

		public string GetMime()
		{
			return mime.GetText();
		}

		public void SetMime(string value)
		{
			mime.Set(value);
		}

		public string GetChecksum()
		{
			return checksum.GetText();
		}

		public void SetChecksum(string value)
		{
			checksum.Set(value);
		}

		public int GetChunkIndex()
		{
			return chunkIndex;
		}

		public void SetChunkIndex(int value)
		{
			chunkIndex = value;
		}

		public string GetLocation()
		{
			return location.GetText();
		}

		public void SetLocation(string value)
		{
			location.Set(value);
		}

		public int GetChunkCount()
		{
			return chunkCount;
		}

		public void SetChunkCount(int value)
		{
			chunkCount = value;
		}

		/// <summary>
		/// MemberwiseClone copies only the references to the five TextBuffer2 fields. The clone and
		/// the original therefore share those buffers, and a Set call through either one acts on
		/// the same buffer object.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
