/*
 * Carries a name, a MIME type, an extension, an open flag and a status code behind plain
 * accessors.
 */
using System;

namespace CloudStorage
{
	internal sealed class UploadOptions
		: System.ICloneable
	{
		private TextBuffer2 name = new TextBuffer2();
		private TextBuffer2 mime = new TextBuffer2();
		private TextBuffer2 extension = new TextBuffer2();
		private bool open;
		private int status;
		public UploadOptions()
		{
			Reset();
		}

		/// <summary>
		/// The constructor calls this, so new and reset instances both have open set to false,
		/// status 0 and empty texts.
		/// </summary>
		public void Reset()
		{
			open = false;
			status = 0;
			name.Clear();
			mime.Clear();
			extension.Clear();
		}

		public bool IsOpen()
		{
			return open;
		}

		public void SetOpen(bool value)
		{
			open = value;
		}

		public string GetName()
		{
			return name.GetText();
		}

		public void SetName(string value)
		{
			name.Set(value);
		}

		public string GetMime()
		{
			return mime.GetText();
		}

		public void SetMime(string value)
		{
			mime.Set(value);
		}

		public string GetExtension()
		{
			return extension.GetText();
		}

		public void SetExtension(string value)
		{
			extension.Set(value);
		}

		public int GetStatus()
		{
			return status;
		}

		public void SetStatus(int value)
		{
			status = value;
		}

		/// <summary>
		/// Shallow copy: the clone refers to the same three TextBuffer2 objects as this instance.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
