/*
 * Holds a path, title, token, hint and integer status. Unlike the classes that use
 * MemberwiseClone, Clone builds a new instance through the full constructor, so the copy owns
 * separate buffers.
 */
using System;

namespace CloudStorage
{
	internal sealed class UploadEntry
		: System.ICloneable
	{
		private TextBuffer2 path = new TextBuffer2();
		private TextBuffer2 title = new TextBuffer2();
		private TextBuffer2 token = new TextBuffer2();
		private TextBuffer2 hint = new TextBuffer2();
		private int status;
		public UploadEntry(string path, string title, string token, string hint, int status)
		{
			this.path.Set(path);
			this.title.Set(title);
			this.token.Set(token);
			this.hint.Set(hint);
			this.status = status;
		}

		/// <summary>
		/// The empty constructor relies on Reset, which leaves all four texts empty and status at
		/// 0.
		/// </summary>
		public UploadEntry()
		{
			Reset();
		}

		public void Reset()
		{
			path.Clear();
			title.Clear();
			token.Clear();
			hint.Clear();
			status = 0;
		}

		public string GetPath()
		{
			return path.GetText();
		}

		public string GetTitle()
		{
			return title.GetText();
		}

		public string GetToken()
		{
			return token.GetText();
		}

		public string GetHint()
		{
			return hint.GetText();
		}

		public int GetStatus()
		{
			return status;
		}

		public void SetPath(string value)
		{
			path.Set(value);
		}

		public void SetTitle(string value)
		{
			title.Set(value);
		}

		public void SetToken(string value)
		{
			token.Set(value);
		}

		public void SetHint(string value)
		{
			hint.Set(value);
		}

		public void SetStatus(int value)
		{
			status = value;
		}

		public object Clone()
		{
			// Status is passed last to match the constructor signature. A field added to the class
			// must be added both to the constructor and to this call.
			return new UploadEntry(path.GetText(), title.GetText(), token.GetText(), hint.GetText(), status);
		}
	}
}
