namespace CloudStorage {
	/// <summary>A blob's properties, from a blob list or a properties request (ReadBlobProperties): access tier (C /
	/// Title), tier change time (Description), tier inferred (Active), archive status (Author), cache control
	/// (Category), container path (Endpoint), content disposition (Version), encoding (Source), language (Locale),
	/// length (Timestamp), MD5 (Token), content type (Culture), creation time (Subject), ETag (Note), lease locked
	/// (Ready), lease infinite (Closed), lease state (Retries), last modified (Alias), name (Tag), snapshot (Prefix),
	/// blob type (Level), sequence number (Offset), retention days left (Index), soft delete time (Suffix).</summary>
	internal sealed class RequestContext {
		private string title, description, author, category, endpoint, version, source, locale, token, culture;
		private string subject, note, alias, tag, prefix, suffix;
		private bool active, ready, closed;
		private long timestamp, offset;
		private int retries, level, index;

		public RequestContext() { Reset(); }

		public void Reset() {
			title = description = author = category = endpoint = version = source = locale = token = culture = "";
			subject = note = alias = tag = prefix = suffix = "";
			active = ready = closed = false;
			timestamp = offset = 0;
			retries = level = 0;
			index = -1;
		}

		public string C() { return title; }
		public void SetTitle(string value) { title = value ?? ""; }
		public string GetDescription() { return description; }
		public void SetDescription(string value) { description = value ?? ""; }
		public bool IsActive() { return active; }
		public void SetActive(bool value) { active = value; }
		public string GetAuthor() { return author; }
		public void SetAuthor(string value) { author = value ?? ""; }
		public string GetCategory() { return category; }
		public void SetCategory(string value) { category = value ?? ""; }
		public string GetEndpoint() { return endpoint; }
		public void SetEndpoint(string value) { endpoint = value ?? ""; }
		public string GetVersion() { return version; }
		public void SetVersion(string value) { version = value ?? ""; }
		public string GetSource() { return source; }
		public void SetSource(string value) { source = value ?? ""; }
		public string GetLocale() { return locale; }
		public void SetLocale(string value) { locale = value ?? ""; }
		public long GetTimestamp() { return timestamp; }
		public void SetTimestamp(long value) { timestamp = value; }
		public string GetToken() { return token; }
		public void SetToken(string value) { token = value ?? ""; }
		public string GetCulture() { return culture; }
		public void SetCulture(string value) { culture = value ?? ""; }
		public string GetSubject() { return subject; }
		public void SetSubject(string value) { subject = value ?? ""; }
		public string GetNote() { return note; }
		public void SetNote(string value) { note = value ?? ""; }
		public bool IsReady() { return ready; }
		public void SetReady(bool value) { ready = value; }
		public bool IsClosed() { return closed; }
		public void SetClosed(bool value) { closed = value; }
		public int GetRetries() { return retries; }
		public void SetRetries(int value) { retries = value; }
		public string GetAlias() { return alias; }
		public void SetAlias(string value) { alias = value ?? ""; }
		public string GetTag() { return tag; }
		public void SetTag(string value) { tag = value ?? ""; }
		public string GetPrefix() { return prefix; }
		public void SetPrefix(string value) { prefix = value ?? ""; }
		public int GetLevel() { return level; }
		public void SetLevel(int value) { level = value; }
		public long GetOffset() { return offset; }
		public void SetOffset(long value) { offset = value; }
		public int GetIndex() { return index; }
		public void SetIndex(int value) { index = value; }
		public string GetSuffix() { return suffix; }
		public void SetSuffix(string value) { suffix = value ?? ""; }
	}
}
