namespace CloudStorage {
	/// <summary>A metadata name and value of a blob, container, share or file (names without "x-ms-meta-").</summary>
	internal sealed class HeaderEntry {
		private string name = "";
		private string value = "";

		public string GetName() { return name; }
		public void SetName(string text) { name = text ?? ""; }
		public string GetValue() { return value; }
		public void SetValue(string text) { value = text ?? ""; }
	}

	/// <summary>A block of a block list: its id (message) and list type (code: 0 committed, 1 uncommitted, 2 latest).</summary>
	internal sealed class ServiceFault {
		private string message = "";
		private int code;

		public string GetMessage() { return message; }
		public void SetMessage(string text) { message = text ?? ""; }
		public int GetCode() { return code; }
		public void SetCode(int value) { code = value; }
		/// <summary>Writes the block id as the service takes it when block ids are encoded (EncodeBlockIds): base64 of its UTF-8 bytes.</summary>
		public void CopyMessageTo(TextBuffer2 target) { target.Set(System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(message))); }
	}

	/// <summary>A page range of a page blob or a range of an Azure file: start, end, and whether it was cleared.</summary>
	internal sealed class ByteRange {
		private long start;
		private long end;
		private bool cleared;

		public void l(long value) { start = value; }
		public long GetStart() { return start; }
		public void p(long value) { end = value; }
		public long GetEnd() { return end; }
		public void W(bool value) { cleared = value; }
		public bool e() { return cleared; }
	}

	/// <summary>A stored access policy of a container's ACL: First expiry, Second id, Third permission, Fourth start.</summary>
	internal sealed class TextBundle {
		private string first = "", second = "", third = "", fourth = "";

		public string GetFirst() { return first; }
		public void SetFirst(string value) { first = value ?? ""; }
		public string GetSecond() { return second; }
		public void SetSecond(string value) { second = value ?? ""; }
		public string GetThird() { return third; }
		public void SetThird(string value) { third = value ?? ""; }
		public string GetFourth() { return fourth; }
		public void SetFourth(string value) { fourth = value ?? ""; }
	}

	/// <summary>A container: ETag (body), immutability policy (enabled), legal hold (visible), lease locked, lease
	/// infinite (dirty), lease state (priority), last modified (detail), name (summary), public access (weight).</summary>
	internal sealed class ResponseDetails {
		private string body = "", detail = "", summary = "";
		private bool enabled, visible, locked, dirty;
		private int priority, weight;

		public void Reset() {
			body = detail = summary = "";
			enabled = visible = locked = dirty = false;
			priority = weight = 0;
		}
		public string GetBody() { return body; }
		public void SetBody(string value) { body = value ?? ""; }
		public bool IsEnabled() { return enabled; }
		public void SetEnabled(bool value) { enabled = value; }
		public bool IsVisible() { return visible; }
		public void SetVisible(bool value) { visible = value; }
		public bool IsLocked() { return locked; }
		public void SetLocked(bool value) { locked = value; }
		public bool IsDirty() { return dirty; }
		public void SetDirty(bool value) { dirty = value; }
		public int GetPriority() { return priority; }
		public void SetPriority(int value) { priority = value; }
		public string GetDetail() { return detail; }
		public void SetDetail(string value) { detail = value ?? ""; }
		public string GetSummary() { return summary; }
		public void SetSummary(string value) { summary = value ?? ""; }
		public int GetWeight() { return weight; }
		public void SetWeight(int value) { weight = value; }
	}

	/// <summary>A file or directory of an Azure file share (setters: I name, x path, S share, U MD5, Y content type,
	/// M ETag, b last modified, g size, e type 0 file / 1 directory). The getters give the ResourceList event's
	/// values in its order: W name, l path, M last modified, S type, x ETag, Y size, b share.</summary>
	internal sealed class FileEntry {
		private string name = "", path = "", share = "", md5 = "", contentType = "", eTag = "", lastModified = "";
		private long size;
		private int type;

		public void I(string value) { name = value ?? ""; }
		public string W() { return name; }
		public void x(string value) { path = value ?? ""; }
		public string l() { return path; }
		public void S(string value) { share = value ?? ""; }
		public string b() { return share; }
		public void U(string value) { md5 = value ?? ""; }
		public string GetContentMD5() { return md5; }
		public void Y(string value) { contentType = value ?? ""; }
		public string GetContentType() { return contentType; }
		public void M(string value) { eTag = value ?? ""; }
		public string GetETag() { return eTag; }
		public void b(string value) { lastModified = value ?? ""; }
		public string M() { return lastModified; }
		public void g(long value) { size = value; }
		public long Y() { return size; }
		public void e(int value) { type = value; }
		public int S() { return type; }
		public string x() { return eTag; }
	}

	/// <summary>An Azure file share (setters: C ETag, l last modified, v name, I quota, T usage). The getters give the
	/// ShareList event's values in its order: q name, C last modified, p ETag, e quota.</summary>
	internal sealed class ShareEntry {
		private string name = "", eTag = "", lastModified = "";
		private long quota, usage;

		public void v(string value) { name = value ?? ""; }
		public string q() { return name; }
		public void C(string value) { eTag = value ?? ""; }
		public string p() { return eTag; }
		public void l(string value) { lastModified = value ?? ""; }
		public string C() { return lastModified; }
		public void I(long value) { quota = value; }
		public int e() { return (int)quota; }
		public void T(long value) { usage = value; }
		public long GetUsage() { return usage; }
	}
}
