using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>One GeneralName of a certificate extension; Text is its text (DNS name, e-mail, URI, IP), null for other kinds.</summary>
	internal sealed class GeneralName {
		public string Text;
		public int Kind = -1;
		/// <summary>Parses an encoded GeneralName.</summary>
		public void Parse(byte[] encoded) {
			Asn1Node node = new Asn1Node(encoded);
			Kind = node.Tag() & 0x1f;
			switch (Kind) {
			case 1: case 2: case 6: Text = Encoding.ASCII.GetString(node.ContentFrom(0)); break;
			case 7:
				byte[] ip = node.ContentFrom(0);
				Text = ip.Length == 4 || ip.Length == 16 ? new System.Net.IPAddress(ip).ToString() : null;
				break;
			default: Text = null; break;
			}
		}
		public byte[] Encode() {
			if (Kind == 7) return Asn1Node.Encode(0x87, System.Net.IPAddress.Parse(Text).GetAddressBytes());
			return Asn1Node.Encode(0x80 | Kind, Encoding.ASCII.GetBytes(Text ?? ""));
		}
		public string Label() { return Kind == 1 ? "EMAIL" : Kind == 6 ? "URI" : Kind == 7 ? "IP" : "DNS"; }
	}

	/// <summary>The GeneralNames of a subjectAltName extension.</summary>
	internal sealed class AltNameList {
		private readonly List<GeneralName> names = new List<GeneralName>();
		public void Parse(byte[] value) {
			Asn1Node seq = new Asn1Node(value);
			for (int i = 0; i < seq.ChildCount(); i++) {
				var name = new GeneralName();
				name.Parse(seq.Child(i).Der);
				names.Add(name);
			}
		}
		public int Count() { return names.Count; }
		public GeneralName At(int index) { return names[index]; }
		public void Add(GeneralName name) { names.Add(name); }
		/// <summary>The encoded extension value.</summary>
		public byte[] Encode() {
			var parts = new List<byte[]>();
			foreach (GeneralName n in names) parts.Add(n.Encode());
			return Asn1Node.Sequence(parts.ToArray());
		}
	}

	/// <summary>The BIT STRING of a keyUsage extension; Bytes holds its bytes.</summary>
	internal sealed class KeyUsageBitString {
		public byte[] Bytes = Constants.NoBytes;
		public void Parse(byte[] value) { Bytes = new Asn1Node(value).ContentFrom(1); }
		public byte[] Encode() {
			int last = Bytes.Length;
			while (last > 0 && Bytes[last - 1] == 0) last--;
			byte[] bits = new byte[last];
			Array.Copy(Bytes, bits, last);
			int unused = 0;
			if (last > 0) for (int b = bits[last - 1]; (b & 1) == 0; b >>= 1) unused++;
			return Asn1Node.Encode(3, Asn1Node.Concat(new[] { (byte)unused }, bits));
		}
	}

	/// <summary>Certificate text helpers of the sync family: names, usages, PEM splitting, key XML.</summary>
	internal static class CertHelper {
		/// <summary>The export format of a certificate's bytes (1: XML key text, else the encoded certificate).</summary>
		public static int ExportFormat = 0;

		/// <summary>An AltNameList from "DNS:a, IP:1.2.3.4, EMAIL:x@y" (no prefix: a DNS name, or an e-mail with '@').</summary>
		public static AltNameList ParseAltNames(string names) {
			var list = new AltNameList();
			foreach (string part in (names ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)) {
				string s = part.Trim();
				if (s.Length == 0) continue;
				var name = new GeneralName { Kind = s.IndexOf('@') > 0 ? 1 : 2, Text = s };
				int colon = s.IndexOf(':');
				if (colon > 0) {
					string kind = s.Substring(0, colon).Trim().ToUpperInvariant();
					int k = kind == "IP" ? 7 : kind == "EMAIL" ? 1 : kind == "URI" ? 6 : kind == "DNS" ? 2 : -1;
					if (k > 0) { name.Kind = k; name.Text = s.Substring(colon + 1).Trim(); }
				}
				list.Add(name);
			}
			return list;
		}

		/// <summary>A subjectAltName value as "DNS:a, IP:b" text.</summary>
		public static string AltNamesText(byte[] value) {
			var list = new AltNameList();
			list.Parse(value);
			var parts = new List<string>();
			for (int i = 0; i < list.Count(); i++) if (list.At(i).Text != null) parts.Add(list.At(i).Label() + ":" + list.At(i).Text);
			return string.Join(", ", parts.ToArray());
		}

		/// <summary>The names of the key usage bits.</summary>
		public static string KeyUsageText(int bits) {
			var parts = new List<string>();
			for (int i = 0; i < Certificate2.KeyUsageBits.Length; i++) if ((bits & Certificate2.KeyUsageBits[i]) != 0) parts.Add(Certificate2.KeyUsageNames[i]);
			return string.Join(", ", parts.ToArray());
		}
		/// <summary>The key usage bits of names.</summary>
		public static int KeyUsageFlags(string names) {
			int bits = 0;
			foreach (string part in (names ?? "").Split(','))
				for (int i = 0; i < Certificate2.KeyUsageNames.Length; i++)
					if (string.Equals(part.Trim(), Certificate2.KeyUsageNames[i], StringComparison.OrdinalIgnoreCase)) bits |= Certificate2.KeyUsageBits[i];
			return bits;
		}
		/// <summary>An extendedKeyUsage value as comma-separated OIDs.</summary>
		public static string ExtendedKeyUsageText(byte[] value) {
			if (value == null || value.Length == 0) return "";
			Asn1Node seq = new Asn1Node(value);
			var parts = new List<string>();
			for (int i = 0; i < seq.ChildCount(); i++) parts.Add(seq.Child(i).DottedOid());
			return string.Join(", ", parts.ToArray());
		}
		/// <summary>An extendedKeyUsage value from comma-separated OIDs.</summary>
		public static byte[] EncodeExtendedKeyUsage(string usage) {
			var parts = new List<byte[]>();
			foreach (string oid in (usage ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)) parts.Add(Asn1Node.Oid(oid.Trim()));
			return Asn1Node.Sequence(parts.ToArray());
		}

		/// <summary>The PEM certificates of a text, each with its BEGIN/END lines.</summary>
		public static string[] SplitPem(string text) {
			var certs = new List<string>();
			const string begin = "-----BEGIN CERTIFICATE-----", end = "-----END CERTIFICATE-----";
			int pos = 0;
			while ((pos = (text ?? "").IndexOf(begin, pos, StringComparison.Ordinal)) >= 0) {
				int stop = text.IndexOf(end, pos, StringComparison.Ordinal);
				if (stop < 0) break;
				certs.Add(text.Substring(pos, stop + end.Length - pos));
				pos = stop + end.Length;
			}
			return certs.ToArray();
		}

		/// <summary>Adds the certificates of a PEM text, issued from the given one onwards, to chain.</summary>
		public static void AddPemChain(Certificate2 certificate, string pem, ObjectList chain) {
			foreach (string one in SplitPem(pem)) chain.Add(new Certificate2(9, one, "", "*"));
		}

		/// <summary>Verifies a certificate and its chain (PEM certificates) as ChainValidator.Verify does.</summary>
		public static uint Verify(Certificate2 certificate, ObjectList chain, string trusted, string usage, int flags, string expectedHost, string allowedAlgorithms, string[] messages, string[] errors, int options) {
			var handle = new CertificateHandle(certificate.GetRawBytes());
			var list = new ObjectList2();
			foreach (object item in chain) list.Add(item is Certificate2 ? StringUtil2.GetString(StringUtil2.DerToPem(((Certificate2)item).GetRawBytes(), "CERTIFICATE")) : item);
			return ChainValidator.Verify(handle, list, trusted, usage, flags, expectedHost, allowedAlgorithms, messages, errors, options);
		}

		/// <summary>The certificate's key as .NET key XML (with the private part when asked and held).</summary>
		public static string KeyXml(Certificate2 certificate, bool includePrivate) {
			if (includePrivate) {
				PrivateKeyInfo key = certificate.GetPrivateKey();
				if (key != null && key.Rsa.HasValue) using (var rsa = new RSACryptoServiceProvider()) { rsa.ImportParameters(key.Rsa.Value); return rsa.ToXmlString(true); }
			}
			RsaPublicKey pub = certificate.GetPublicKey() as RsaPublicKey;
			if (pub == null) return "";
			using (var rsa = new RSACryptoServiceProvider()) { rsa.ImportParameters(pub.Parameters()); return rsa.ToXmlString(false); }
		}
	}
}
