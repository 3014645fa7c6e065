using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace CloudStorage {
	/// <summary>A DER (ASN.1) element: its tag, its content and, when constructed, its children.</summary>
	internal sealed class Asn1Node {
		private readonly int tag;
		private readonly byte[] content;
		private List<Asn1Node> children;

		/// <summary>The whole encoding of this element (tag, length and content).</summary>
		public byte[] Der;

		public Asn1Node(byte[] data) : this(data, 0, out _) { }

		private Asn1Node(byte[] data, int offset, out int end) {
			if (data == null || data.Length < offset + 2) throw new ApiException(280, "Invalid ASN.1 data.");
			int pos = offset;
			tag = data[pos++];
			int len = data[pos++];
			if ((len & 0x80) != 0) {
				int n = len & 0x7f;
				if (n == 0 || n > 4 || pos + n > data.Length) throw new ApiException(280, "Invalid ASN.1 length.");
				len = 0;
				for (int i = 0; i < n; i++) len = (len << 8) | data[pos++];
			}
			if (len < 0 || pos + len > data.Length) throw new ApiException(280, "Invalid ASN.1 length.");
			content = new byte[len];
			Array.Copy(data, pos, content, 0, len);
			end = pos + len;
			Der = new byte[end - offset];
			Array.Copy(data, offset, Der, 0, Der.Length);
			if ((tag & 0x20) != 0) ParseChildren();
		}

		/// <summary>Parses the children of a constructed element (or of an OCTET/BIT STRING that wraps DER).</summary>
		public void ParseChildren() {
			if (children != null) return;
			var list = new List<Asn1Node>();
			int pos = 0, start = tag == 3 && content.Length > 0 ? 1 : 0;
			pos = start;
			while (pos < content.Length) {
				int end;
				list.Add(new Asn1Node(content, pos, out end));
				pos = end;
			}
			children = list;
		}

		/// <summary>The tag byte.</summary>
		public int Tag() { return tag; }
		/// <summary>The number of children.</summary>
		public int ChildCount() { return children == null ? 0 : children.Count; }
		/// <summary>The child at index.</summary>
		public Asn1Node Child(int index) {
			if (children == null || index >= children.Count) throw new ApiException(280, "Invalid ASN.1 structure.");
			return children[index];
		}
		/// <summary>The content bytes from offset.</summary>
		public byte[] ContentFrom(int offset) {
			byte[] r = new byte[Math.Max(0, content.Length - offset)];
			Array.Copy(content, offset, r, 0, r.Length);
			return r;
		}
		/// <summary>The content of an OBJECT IDENTIFIER as dotted text.</summary>
		public string DottedOid() {
			var sb = new StringBuilder();
			long v = 0;
			for (int i = 0; i < content.Length; i++) {
				v = (v << 7) | (uint)(content[i] & 0x7f);
				if ((content[i] & 0x80) != 0) continue;
				if (sb.Length == 0) sb.Append(v < 80 ? v / 40 : 2).Append('.').Append(v < 80 ? v % 40 : v - 80);
				else sb.Append('.').Append(v);
				v = 0;
			}
			return sb.ToString();
		}
		/// <summary>The content of a string type, or of a time, as text.</summary>
		public string Text() {
			if (tag == 0x1e) return Encoding.BigEndianUnicode.GetString(content);
			if (tag == 0x0c) return Encoding.UTF8.GetString(content);
			return Encoding.GetEncoding("ISO-8859-1").GetString(content);
		}
		/// <summary>A UTCTime or GeneralizedTime as a UTC time.</summary>
		public DateTime Time() {
			string s = Text();
			if (tag == 0x17) {
				int yy = int.Parse(s.Substring(0, 2));
				s = (yy < 50 ? "20" : "19") + s;
			}
			s = s.TrimEnd('Z');
			return new DateTime(int.Parse(s.Substring(0, 4)), int.Parse(s.Substring(4, 2)), int.Parse(s.Substring(6, 2)),
				int.Parse(s.Substring(8, 2)), int.Parse(s.Substring(10, 2)), s.Length >= 14 ? int.Parse(s.Substring(12, 2)) : 0, DateTimeKind.Utc);
		}
		/// <summary>The content of an INTEGER as a number (small values).</summary>
		public long Int() { long r = 0; foreach (byte b in content) r = (r << 8) | b; return r; }

		// ---- DER writing ----
		public static byte[] Encode(int tag, byte[] body) {
			var ms = new MemoryStream();
			ms.WriteByte((byte)tag);
			int len = body.Length;
			if (len < 128) ms.WriteByte((byte)len);
			else if (len < 256) { ms.WriteByte(0x81); ms.WriteByte((byte)len); }
			else if (len < 65536) { ms.WriteByte(0x82); ms.WriteByte((byte)(len >> 8)); ms.WriteByte((byte)len); }
			else { ms.WriteByte(0x83); ms.WriteByte((byte)(len >> 16)); ms.WriteByte((byte)(len >> 8)); ms.WriteByte((byte)len); }
			ms.Write(body, 0, body.Length);
			return ms.ToArray();
		}
		public static byte[] Sequence(params byte[][] items) { return Encode(0x30, Concat(items)); }
		public static byte[] Concat(params byte[][] items) {
			var ms = new MemoryStream();
			foreach (byte[] i in items) ms.Write(i, 0, i.Length);
			return ms.ToArray();
		}
		public static byte[] Oid(string dotted) {
			string[] parts = dotted.Split('.');
			var ms = new MemoryStream();
			ms.WriteByte((byte)(int.Parse(parts[0]) * 40 + int.Parse(parts[1])));
			for (int i = 2; i < parts.Length; i++) {
				long v = long.Parse(parts[i]);
				var stack = new Stack<byte>();
				stack.Push((byte)(v & 0x7f));
				while ((v >>= 7) > 0) stack.Push((byte)(0x80 | (v & 0x7f)));
				while (stack.Count > 0) ms.WriteByte(stack.Pop());
			}
			return Encode(6, ms.ToArray());
		}
	}
}
