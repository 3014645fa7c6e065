using System.Collections.Generic;
using System.IO;

namespace CloudStorage {
	/// <summary>DER writer and reader of nested ASN.1 elements: the certificate request's extensions
	/// (CertificateManager) and the SPNEGO tokens of the HTTP stack (HttpRequestSender).
	/// Writing: Open opens an element with a tag, OpenSequence/OpenEntry a SEQUENCE; CloseSequence/Close close the innermost one;
	/// WriteOid writes an OBJECT IDENTIFIER, WriteOctetString an OCTET STRING, WriteBuilder another builder's elements; ToArray closes
	/// what is still open and gives the encoding. Reading: the ctor takes an encoding, Parse parses it,
	/// Child gives a child, IntValue the integer value, Encoded the whole encoding and ContentReader a reader over the content.</summary>
	internal sealed class ExtensionBuilder {
		private readonly byte[] data;
		private Asn1Node node;
		private readonly MemoryStream output = new MemoryStream();
		private readonly Stack<KeyValuePair<int, MemoryStream>> open = new Stack<KeyValuePair<int, MemoryStream>>();

		public ExtensionBuilder() { }
		public ExtensionBuilder(byte[] encoded) { data = encoded ?? Constants.NoBytes; }
		private ExtensionBuilder(Asn1Node parsed) { node = parsed; data = parsed.Der; }

		// ---- writing ----
		private MemoryStream Current() { return open.Count > 0 ? open.Peek().Value : output; }
		private void Write(byte[] encoded) { Current().Write(encoded, 0, encoded.Length); }
		/// <summary>Opens an element with the tag (0x60, 0xA0, ...).</summary>
		public void Open(int tag) { open.Push(new KeyValuePair<int, MemoryStream>(tag, new MemoryStream())); }
		/// <summary>Opens a SEQUENCE.</summary>
		public void OpenSequence() { Open(0x30); }
		/// <summary>Opens the SEQUENCE of an entry.</summary>
		public void OpenEntry() { Open(0x30); }
		/// <summary>Closes the innermost open element.</summary>
		public void Close() {
			if (open.Count == 0) throw new ApiException(280, "No open ASN.1 element to close.");
			KeyValuePair<int, MemoryStream> element = open.Pop();
			Write(Asn1Node.Encode(element.Key, element.Value.ToArray()));
		}
		/// <summary>Closes the innermost SEQUENCE.</summary>
		public void CloseSequence() { Close(); }
		/// <summary>Writes an OBJECT IDENTIFIER.</summary>
		public void WriteOid(string oid) { Write(Asn1Node.Oid(oid)); }
		/// <summary>Writes an OCTET STRING.</summary>
		public void WriteOctetString(byte[] value) { Write(Asn1Node.Encode(4, value ?? Constants.NoBytes)); }
		/// <summary>Writes the elements of another builder.</summary>
		public void WriteBuilder(ExtensionBuilder other) { Write(other.ToArray()); }
		/// <summary>Closes the elements still open and gives the encoding.</summary>
		public byte[] ToArray() {
			while (open.Count > 0) Close();
			return output.ToArray();
		}

		// ---- reading ----
		private Asn1Node Node() {
			if (node == null) Parse();
			return node;
		}
		/// <summary>Parses the encoding given to the ctor.</summary>
		public void Parse() { node = new Asn1Node(data); }
		/// <summary>The child element at index.</summary>
		public ExtensionBuilder Child(int index) { return new ExtensionBuilder(Node().Child(index)); }
		/// <summary>The value of an INTEGER or ENUMERATED element.</summary>
		public int IntValue() { return (int)Node().Int(); }
		/// <summary>The whole encoding of the element (tag, length and content).</summary>
		public byte[] Encoded() { return Node().Der; }
		/// <summary>A reader over the element's content (the DER wrapped in an OCTET STRING); Parse parses it.</summary>
		public ExtensionBuilder ContentReader() { return new ExtensionBuilder(Node().ContentFrom(0)); }
	}
}
