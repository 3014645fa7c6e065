/*
 * Holds caption, footer and notes texts with an enabled flag and level, width and height integers,
 * all behind plain accessors.
 */
using System;

namespace CloudStorage
{
	internal sealed partial class UploadWindow
		: System.ICloneable
	{
		private TextBuffer2 caption = new TextBuffer2();
		private TextBuffer2 footer = new TextBuffer2();
		private TextBuffer2 notes = new TextBuffer2();
		private bool enabled;
		private int level;
		private int width;
		private int height;
		public UploadWindow()
		{
			Reset();
		}

		/// <summary>
		/// The constructor calls this, so a new window state is disabled, with level and size at
		/// zero and empty texts.
		/// </summary>
		public void Reset()
		{
			enabled = false;
			level = 0;
			width = 0;
			height = 0;
			caption.Clear();
			footer.Clear();
			notes.Clear();
		}

		public bool GetEnabled()
		{
			return enabled;
		}

		public void SetEnabled(bool value)
		{
			enabled = value;
		}

		public string GetCaption()
		{
			return caption.GetText();
		}

		public void SetCaption(string value)
		{
			caption.Set(value);
		}

		public string GetFooter()
		{
			return footer.GetText();
		}

		public void SetFooter(string value)
		{
			footer.Set(value);
		}

		public string GetNotes()
		{
			return notes.GetText();
		}

		public void SetNotes(string value)
		{
			notes.Set(value);
		}

		public int GetLevel()
		{
			return level;
		}

		public void SetLevel(int value)
		{
			level = value;
		}

		public int GetWidth()
		{
			return width;
		}

		/// <summary>
		/// Width and height accept any int, including 0 or negative values; no bounds are checked.
		/// </summary>
		public void SetWidth(int value)
		{
			width = value;
		}

		public int GetHeight()
		{
			return height;
		}

		public void SetHeight(int value)
		{
			height = value;
		}

		/// <summary>
		/// Shallow copy: the three text buffers are shared with the original, while the flag and
		/// integers are copied by value.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
