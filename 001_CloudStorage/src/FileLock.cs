/*
 * Holds lock details: owner, key and name texts, a locked flag and four long positions, all behind
 * getters and setters.
 */
using System;

namespace CloudStorage
{
	internal sealed partial class FileLock
		: System.ICloneable
	{
		private TextBuffer2 owner = new TextBuffer2();
		private TextBuffer2 key = new TextBuffer2();
		private TextBuffer2 name = new TextBuffer2();
		private bool locked;
		private long offset;
		private long length;
		private long limit;
		private long cursor;
		public FileLock()
		{
			Reset();
		}

		public void Reset()
		{
			locked = false;
			// The chained assignment sets cursor, offset, length and limit to -1, not 0, so after
			// construction or Reset each of GetOffset, GetLength, GetLimit and GetCursor returns
			// -1.
			cursor = offset = length = limit = -1L;
			owner.Clear();
			key.Clear();
			name.Clear();
		}

		public bool IsLocked()
		{
			return locked;
		}

		public void SetLocked(bool value)
		{
			locked = value;
		}

		public long GetOffset()
		{
			return offset;
		}

		public void SetOffset(long value)
		{
			offset = value;
		}

		public string GetOwner()
		{
			return owner.GetText();
		}

		public void SetOwner(string value)
		{
			owner.Set(value);
		}

		public string GetKey()
		{
			return key.GetText();
		}

		public void SetKey(string value)
		{
			key.Set(value);
		}

		public string GetName()
		{
			return name.GetText();
		}

		public void SetName(string value)
		{
			name.Set(value);
		}

		public long GetLength()
		{
			return length;
		}

		public void SetLength(long value)
		{
			length = value;
		}

		public long GetLimit()
		{
			return limit;
		}

		public void SetLimit(long value)
		{
			limit = value;
		}

		public long GetCursor()
		{
			return cursor;
		}

		public void SetCursor(long value)
		{
			cursor = value;
		}

		/// <summary>
		/// The clone shares the three TextBuffer2 objects; the flag and the four longs are copied
		/// by value.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
