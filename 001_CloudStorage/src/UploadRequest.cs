/*
 * Holds the settings and progress of one request. It has sixteen texts (URL, method, header, body,
 * token, key, secret, region, bucket and others), a position, a retry count, and ready, paused,
 * done and canceled flags, all behind plain accessors. Reset restores the defaults, and Clone
 * makes a shallow copy.
 */
using System;

namespace CloudStorage
{
	internal sealed partial class UploadRequest
		: System.ICloneable
	{
		private TextBuffer2 url = new TextBuffer2();
		private TextBuffer2 method = new TextBuffer2();
		private TextBuffer2 header = new TextBuffer2();
		private TextBuffer2 body = new TextBuffer2();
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
		/// <summary>
		/// error is only stored and read through SetError and GetError; nothing in this class
		/// derives it from the other fields.
		/// </summary>
		private TextBuffer2 error = new TextBuffer2();
		/// <summary>
		/// The four flags are independent. Nothing here stops done and canceled, or paused and
		/// done, from being true together, so keeping them consistent is left to callers.
		/// </summary>
		private bool ready;
		/// <summary>
		/// position is a long, so offsets beyond the int range fit. retryCount is an int with no
		/// upper bound enforced here.
		/// </summary>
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
		/// Restores all twenty-two fields: flags to false, position and retryCount to 0, and every
		/// text cleared. An instance can then be reused for another request without leftover token,
		/// secret or error text.
		/// </summary>
		public void Reset()
		{
			ready = false;
			position = 0L;
			paused = false;
			done = false;
			retryCount = 0;
			canceled = false;
			url.Clear();
			method.Clear();
			header.Clear();
			body.Clear();
			token.Clear();
			key.Clear();
			secret.Clear();
			region.Clear();
			bucket.Clear();
			prefix.Clear();
			suffix.Clear();
			label.Clear();
			note.Clear();
			tag.Clear();
			extra.Clear();
			error.Clear();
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
			return url.GetText();
		}

		public void SetUrl(string value)
		{
			url.Set(value);
		}

		public string GetMethod()
		{
			return method.GetText();
		}

		public void SetMethod(string value)
		{
			method.Set(value);
		}

		public string GetHeader()
		{
			return header.GetText();
		}

		public void SetHeader(string value)
		{
			header.Set(value);
		}

		public string GetBody()
		{
			return body.GetText();
		}

		public void SetBody(string value)
		{
			body.Set(value);
		}

		public string GetToken()
		{
			return token.GetText();
		}

		public void SetToken(string value)
		{
			token.Set(value);
		}

		public string GetKey()
		{
			return key.GetText();
		}

		public void SetKey(string value)
		{
			key.Set(value);
		}

		public string GetSecret()
		{
			return secret.GetText();
		}

		public void SetSecret(string value)
		{
			secret.Set(value);
		}

		public string GetRegion()
		{
			return region.GetText();
		}

		public void SetRegion(string value)
		{
			region.Set(value);
		}

		public string GetBucket()
		{
			return bucket.GetText();
		}

		public void SetBucket(string value)
		{
			bucket.Set(value);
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

		public string GetLabel()
		{
			return label.GetText();
		}

		public void SetLabel(string value)
		{
			label.Set(value);
		}

		public string GetNote()
		{
			return note.GetText();
		}

		public void SetNote(string value)
		{
			note.Set(value);
		}

		public string GetTag()
		{
			return tag.GetText();
		}

		public void SetTag(string value)
		{
			tag.Set(value);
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
			return extra.GetText();
		}

		public void SetExtra(string value)
		{
			extra.Set(value);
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

		/// <summary>
		/// Accepts any int, including negative values; any limit on retries has to be applied by
		/// the caller.
		/// </summary>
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
			return error.GetText();
		}

		public void SetError(string value)
		{
			error.Set(value);
		}

		/// <summary>
		/// MemberwiseClone copies the flags, position and retryCount by value but shares all
		/// sixteen TextBuffer2 objects. Changing the clone's URL, token or error through its
		/// setters therefore acts on the same buffers this instance reads.
		/// </summary>
		public object Clone()
		{
			return MemberwiseClone();
		}
	}
}
