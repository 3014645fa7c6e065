using System;

namespace CloudStorage
{
	/// <summary>
	/// Small entry with path, title, token, hint and a numeric status.
	/// </summary>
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
			this.path.S(path);
			this.title.S(title);
			this.token.S(token);
			this.hint.S(hint);
			this.status = status;
		}

		public UploadEntry()
		{
			Reset();
		}

		public void Reset()
		{
			path.D();
			title.D();
			token.D();
			hint.D();
			status = 0;
		}

		public string GetPath()
		{
			return path.K();
		}

		public string GetTitle()
		{
			return title.K();
		}

		public string GetToken()
		{
			return token.K();
		}

		public string GetHint()
		{
			return hint.K();
		}

		public int GetStatus()
		{
			return status;
		}

		public void SetPath(string value)
		{
			path.S(value);
		}

		public void SetTitle(string value)
		{
			title.S(value);
		}

		public void SetToken(string value)
		{
			token.S(value);
		}

		public void SetHint(string value)
		{
			hint.S(value);
		}

		public void SetStatus(int value)
		{
			status = value;
		}

		/// <summary>
		/// Builds a new entry from the current values, so the clone does not share text buffers
		/// with the source.
		/// </summary>
		public object Clone()
		{
			return new UploadEntry(path.K(), title.K(), token.K(), hint.K(), status);
		}
	}
}
