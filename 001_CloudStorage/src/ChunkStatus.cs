/*
 * Carries an index, a total, a validity flag and three texts through getters and setters; nothing
 * here checks that index stays below total.
 */
using System;

namespace CloudStorage
{
	internal sealed class ChunkStatus
		: System.ICloneable
	{
		private TextBuffer2 title = new TextBuffer2();
		private TextBuffer2 subject = new TextBuffer2();
		private TextBuffer2 summary = new TextBuffer2();
		private int index;
		private bool valid;
		private int total;
		public ChunkStatus()
		{
			Reset();
		}

		/// <summary>
		/// The constructor also calls Reset, so a new instance starts with zeros, valid set to
		/// false and empty texts.
		/// </summary>
		public void Reset()
		{
			index = 0;
			valid = false;
			total = 0;
			title.Clear();
			subject.Clear();
			summary.Clear();
		}

		public int GetIndex()
		{
			return index;
		}

		public void SetIndex(int value)
		{
			index = value;
		}

		public string GetTitle()
		{
			return title.GetText();
		}

		public void SetTitle(string value)
		{
			title.Set(value);
		}

		public bool IsValid()
		{
			return valid;
		}

		public void SetValid(bool value)
		{
			valid = value;
		}

		public string GetSubject()
		{
			return subject.GetText();
		}

		public void SetSubject(string value)
		{
			subject.Set(value);
		}

		public string GetSummary()
		{
			return summary.GetText();
		}

		public void SetSummary(string value)
		{
			summary.Set(value);
		}

		public int GetTotal()
		{
			return total;
		}

		public void SetTotal(int value)
		{
			total = value;
		}

		/// <summary>
		/// The clone shares the three TextBuffer2 objects with this instance because
		/// MemberwiseClone copies references only.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
