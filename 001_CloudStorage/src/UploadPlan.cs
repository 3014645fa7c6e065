/*
 * Groups ten text settings with an index, a finished flag, a size and an attempt count. There are
 * two copy paths. Clone returns a shallow copy that shares the text buffers. CopyFrom writes
 * another plan's values into this instance's own buffers through the setters.
 */
using System;

namespace CloudStorage
{
	internal sealed partial class UploadPlan
		: System.ICloneable
	{
		private TextBuffer2 title = new TextBuffer2();
		private TextBuffer2 kind = new TextBuffer2();
		private TextBuffer2 description = new TextBuffer2();
		private TextBuffer2 folder = new TextBuffer2();
		private TextBuffer2 prefix = new TextBuffer2();
		private TextBuffer2 suffix = new TextBuffer2();
		private TextBuffer2 format = new TextBuffer2();
		private TextBuffer2 body = new TextBuffer2();
		private TextBuffer2 footer = new TextBuffer2();
		private TextBuffer2 link = new TextBuffer2();
		/// <summary>
		/// index, size and attempts take whatever the setters receive; nothing here keeps attempts
		/// non-negative or size within a bound.
		/// </summary>
		private int index;
		private bool finished;
		private long size;
		private int attempts;
		public UploadPlan()
		{
			Reset();
		}

		/// <summary>
		/// Resets all fourteen fields: the four scalars go to 0 or false and the ten texts are
		/// cleared.
		/// </summary>
		public void Reset()
		{
			index = 0;
			finished = false;
			size = 0L;
			attempts = 0;
			title.Clear();
			kind.Clear();
			description.Clear();
			folder.Clear();
			prefix.Clear();
			suffix.Clear();
			format.Clear();
			body.Clear();
			footer.Clear();
			link.Clear();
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

		public bool IsFinished()
		{
			return finished;
		}

		public void SetFinished(bool value)
		{
			finished = value;
		}

		public string GetKind()
		{
			return kind.GetText();
		}

		public void SetKind(string value)
		{
			kind.Set(value);
		}

		public string GetDescription()
		{
			return description.GetText();
		}

		public void SetDescription(string value)
		{
			description.Set(value);
		}

		public string GetFolder()
		{
			return folder.GetText();
		}

		public void SetFolder(string value)
		{
			folder.Set(value);
		}

		public string GetPrefix()
		{
			return prefix.GetText();
		}

		public void SetPrefix(string value)
		{
			prefix.Set(value);
		}

		public string GetSuffix()
		{
			return suffix.GetText();
		}

		public void SetSuffix(string value)
		{
			suffix.Set(value);
		}

		public string GetFormat()
		{
			return format.GetText();
		}

		public void SetFormat(string value)
		{
			format.Set(value);
		}

		public string GetBody()
		{
			return body.GetText();
		}

		public void SetBody(string value)
		{
			body.Set(value);
		}

		public string GetFooter()
		{
			return footer.GetText();
		}

		public void SetFooter(string value)
		{
			footer.Set(value);
		}

		public string GetLink()
		{
			return link.GetText();
		}

		public void SetLink(string value)
		{
			link.Set(value);
		}

		public long GetSize()
		{
			return size;
		}

		public void SetSize(long value)
		{
			size = value;
		}

		public int GetAttempts()
		{
			return attempts;
		}

		public void SetAttempts(int value)
		{
			attempts = value;
		}

		/// <summary>
		/// After this call, SetTitle or any other text setter on the clone reaches the same buffer
		/// the original uses. CopyFrom on a fresh instance gives a copy with its own buffers.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}

		/// <summary>
		/// Copies all fourteen values, reading texts as strings through the getters so this plan
		/// keeps its own buffers. A null argument throws NullReferenceException on the first getter
		/// call.
		/// </summary>
		public void CopyFrom(UploadPlan other)
		{
			SetIndex(other.GetIndex());
			SetTitle(other.GetTitle());
			SetFinished(other.IsFinished());
			SetKind(other.GetKind());
			SetDescription(other.GetDescription());
			SetFolder(other.GetFolder());
			SetPrefix(other.GetPrefix());
			SetSuffix(other.GetSuffix());
			SetFormat(other.GetFormat());
			SetBody(other.GetBody());
			SetFooter(other.GetFooter());
			SetLink(other.GetLink());
			SetSize(other.GetSize());
			SetAttempts(other.GetAttempts());
		}
	}
}
