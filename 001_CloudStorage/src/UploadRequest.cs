using System;

namespace CloudStorage
{
	/// <summary>
	/// Mutable record of one request: target, credentials, body, progress and flags for paused,
	/// done and canceled.
	/// </summary>
	internal sealed partial class UploadRequest
		: System.ICloneable
	{
		private TextBuffer2 url = new TextBuffer2();
		private TextBuffer2 method = new TextBuffer2();
		private TextBuffer2 header = new TextBuffer2();
		private TextBuffer2 body = new TextBuffer2();
		/// <summary>
		/// Token, key and secret are kept as plain text in memory and are shared by any clone.
		/// </summary>
		private TextBuffer2 token = new TextBuffer2();
		private TextBuffer2 key = new TextBuffer2();
		private TextBuffer2 secret = new TextBuffer2();
		private TextBuffer2 region = new TextBuffer2();
		private TextBuffer2 bucket = new TextBuffer2();
		private TextBuffer2 prefix = new TextBuffer2();
		private TextBuffer2 suffix = new TextBuffer2();
		private TextBuffer2 label = new TextBuffer2();
		private TextBuffer2 note = new TextBuffer2();
		private TextBuffer2 tag = new TextBuffer2();
		private TextBuffer2 extra = new TextBuffer2();
		private TextBuffer2 error = new TextBuffer2();
		private bool ready;
		private long position;
		private bool paused;
		private bool done;
		private int retryCount;
		private bool canceled;
		public UploadRequest()
		{
			Reset();
		}

		/// <summary>
		/// Clears every text field, credentials included, and resets progress and all flags so the
		/// instance can be reused for a new request.
		/// </summary>
		public void Reset()
		{
			ready = false;
			position = 0L;
			paused = false;
			done = false;
			retryCount = 0;
			canceled = false;
			url.D();
			method.D();
			header.D();
			body.D();
			token.D();
			key.D();
			secret.D();
			region.D();
			bucket.D();
			prefix.D();
			suffix.D();
			label.D();
			note.D();
			tag.D();
			extra.D();
			error.D();
		}

		public bool IsReady()
		{
			return ready;
		}

		public void SetReady(bool value)
		{
			ready = value;
		}

		public string GetUrl()
		{
			return url.K();
		}

		public void SetUrl(string value)
		{
			url.S(value);
		}

		public string GetMethod()
		{
			return method.K();
		}

		public void SetMethod(string value)
		{
			method.S(value);
		}

		public string GetHeader()
		{
			return header.K();
		}

		public void SetHeader(string value)
		{
			header.S(value);
		}

		public string GetBody()
		{
			return body.K();
		}

		public void SetBody(string value)
		{
			body.S(value);
		}

		public string GetToken()
		{
			return token.K();
		}

		public void SetToken(string value)
		{
			token.S(value);
		}

		public string GetKey()
		{
			return key.K();
		}

		public void SetKey(string value)
		{
			key.S(value);
		}

		public string GetSecret()
		{
			return secret.K();
		}

		public void SetSecret(string value)
		{
			secret.S(value);
		}

		public string GetRegion()
		{
			return region.K();
		}

		public void SetRegion(string value)
		{
			region.S(value);
		}

		public string GetBucket()
		{
			return bucket.K();
		}

		public void SetBucket(string value)
		{
			bucket.S(value);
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

		public string GetLabel()
		{
			return label.K();
		}

		public void SetLabel(string value)
		{
			label.S(value);
		}

		public string GetNote()
		{
			return note.K();
		}

		public void SetNote(string value)
		{
			note.S(value);
		}

		public string GetTag()
		{
			return tag.K();
		}

		public void SetTag(string value)
		{
			tag.S(value);
		}

		public long GetPosition()
		{
			return position;
		}

		public void SetPosition(long value)
		{
			position = value;
		}

		public bool IsPaused()
		{
			return paused;
		}

		public void SetPaused(bool value)
		{
			paused = value;
		}

		public string GetExtra()
		{
			return extra.K();
		}

		public void SetExtra(string value)
		{
			extra.S(value);
		}

		public bool IsDone()
		{
			return done;
		}

		public void SetDone(bool value)
		{
			done = value;
		}

		public int GetRetryCount()
		{
			return retryCount;
		}

		public void SetRetryCount(int value)
		{
			retryCount = value;
		}

		public bool IsCanceled()
		{
			return canceled;
		}

		public void SetCanceled(bool value)
		{
			canceled = value;
		}

		public string GetError()
		{
			return error.K();
		}

		public void SetError(string value)
		{
			error.S(value);
		}

		/// <summary>
		/// MemberwiseClone shares every text buffer, credentials included, so changing one through
		/// a clone also changes the source.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
