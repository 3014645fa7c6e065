using System;

namespace CloudStorage
{
	/// <summary>
	/// Mutable record of a planned upload with text parts, position index, size and attempt count.
	/// </summary>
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
		private int index;
		private bool finished;
		private long size;
		private int attempts;
		public UploadPlan()
		{
			Reset();
		}

		/// <summary>
		/// Clears every field back to zero, false or empty.
		/// </summary>
		public void Reset()
		{
			index = 0;
			finished = false;
			size = 0L;
			attempts = 0;
			title.D();
			kind.D();
			description.D();
			folder.D();
			prefix.D();
			suffix.D();
			format.D();
			body.D();
			footer.D();
			link.D();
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
			return title.K();
		}

		public void SetTitle(string value)
		{
			title.S(value);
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
			return kind.K();
		}

		public void SetKind(string value)
		{
			kind.S(value);
		}

		public string GetDescription()
		{
			return description.K();
		}

		public void SetDescription(string value)
		{
			description.S(value);
		}

		public string GetFolder()
		{
			return folder.K();
		}

		public void SetFolder(string value)
		{
			folder.S(value);
		}

		public string GetPrefix()
		{
			return prefix.K();
		}

		public void SetPrefix(string value)
		{
			prefix.S(value);
		}

		public string GetSuffix()
		{
			return suffix.K();
		}

		public void SetSuffix(string value)
		{
			suffix.S(value);
		}

		public string GetFormat()
		{
			return format.K();
		}

		public void SetFormat(string value)
		{
			format.S(value);
		}

		public string GetBody()
		{
			return body.K();
		}

		public void SetBody(string value)
		{
			body.S(value);
		}

		public string GetFooter()
		{
			return footer.K();
		}

		public void SetFooter(string value)
		{
			footer.S(value);
		}

		public string GetLink()
		{
			return link.K();
		}

		public void SetLink(string value)
		{
			link.S(value);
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
		/// Shallow copy: the text buffers are shared with the source; use CopyFrom into a new
		/// instance for separate buffers.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}

		/// <summary>
		/// Copies values field by field through the setters into this object's own buffers, so,
		/// unlike Clone, nothing is shared afterwards.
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
