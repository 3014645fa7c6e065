using System;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>Hash and HMAC objects by name ("MD5", "SHA1"/"SHA-1", "SHA-256", "HMACSHA256"...), and random bytes.</summary>
	internal static class HashFactory {
		static string Plain(string name) { return (name ?? "").Replace("-", "").Replace("_", "").ToUpperInvariant(); }

		public static HashAlgorithm CreateHash(string name) {
			string n = Plain(name);
			if (n.StartsWith("HMAC")) return CreateHmac(n);
			if (n == "MD5SHA1") return new Md5Sha1Hash();
			HashAlgorithm h = HashAlgorithm.Create(n);
			if (h == null) throw new ApiException(2, "Unsupported hash algorithm: " + name);
			return h;
		}
		public static HashAlgorithm CreateHashAlgorithm(string name) { return CreateHash(name); }
		public static HashAlgorithm GetHashAlgorithm(string name) { return CreateHash(name); }

		public static KeyedHashAlgorithm CreateHmac(string name) {
			string n = Plain(name);
			if (!n.StartsWith("HMAC")) n = "HMAC" + n;
			KeyedHashAlgorithm h = KeyedHashAlgorithm.Create(n);
			if (h == null) throw new ApiException(2, "Unsupported HMAC algorithm: " + name);
			return h;
		}
		public static KeyedHashAlgorithm CreateKeyedHash(string name) { return CreateHmac(name); }
		public static void SetKey(KeyedHashAlgorithm hmac, byte[] key) { hmac.Key = key; }
		public static void SetHmacKey(KeyedHashAlgorithm hmac, byte[] key) { hmac.Key = key; }

		/// <summary>Ends a hash fed through TransformBlock and gives its value.</summary>
		public static byte[] FinishHash(HashAlgorithm hash) { hash.TransformFinalBlock(new byte[0], 0, 0); return hash.Hash; }
		public static byte[] HMAC(string name, byte[] key, byte[] data) {
			using (KeyedHashAlgorithm h = CreateHmac(name)) { h.Key = key; return h.ComputeHash(data); }
		}
		/// <summary>count random bytes.</summary>
		public static byte[] RandomBytes(int count) {
			byte[] r = new byte[count];
			using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(r);
			return r;
		}
	}

	/// <summary>CRC-32 (IEEE, as zip and yEnc use it), fed a byte at a time.</summary>
	internal sealed class Crc32 {
		static readonly uint[] Table = MakeTable();
		uint crc = 0xFFFFFFFF;

		static uint[] MakeTable() {
			uint[] t = new uint[256];
			for (uint i = 0; i < 256; i++) {
				uint c = i;
				for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
				t[i] = c;
			}
			return t;
		}
		public void Update(int b) { crc = Table[(crc ^ (uint)b) & 0xFF] ^ (crc >> 8); }
		/// <summary>The CRC of the bytes so far.</summary>
		public long GetValue() { return ~crc & 0xFFFFFFFFL; }
	}

	/// <summary>The sync family's byte collector of the text codec.</summary>
	internal sealed class ByteComparer : ByteArrayBuilder {
		public void Od(int b) { AppendByte((byte)b); }
		public void OG(byte[] bytes) { Append(bytes); }
		public void q(byte[] bytes, int offset, int length) { Append(bytes, offset, length); }
		public int GetCount() { return count; }
		public byte[] ToArray() { return Copy(); }
		/// <summary>The bytes as chars one for one.</summary>
		public string ToRawString() { return TextFormat.Raw(data, 0, count); }
		public void Clear() { count = 0; }
		public static bool BytesEqual(byte[] a, byte[] b) { return ByteBuffer3.BytesEqual(a, b); }
	}

	/// <summary>An HTTP header of the async family: a name and a value (continuation lines are appended).</summary>
	internal sealed class MetadataEntry {
		private readonly string name;
		private string value;

		public MetadataEntry(string name, string value) { this.name = name ?? ""; this.value = value ?? ""; }
		public string GetName() { return name; }
		public string J() { return name; }
		public string GetValue() { return value; }
		public string p() { return value; }
		public void SetValue(string text) { value = text ?? ""; }
		public void AppendValue(string text) { value += text; }
		/// <summary>True when the name matches pattern (case-insensitive; '*' matches any run of chars).</summary>
		public bool NameMatches(string pattern) {
			string rx = "^" + System.Text.RegularExpressions.Regex.Escape((pattern ?? "").Trim()).Replace("\\*", ".*") + "$";
			return System.Text.RegularExpressions.Regex.IsMatch(name, rx, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
		}
	}
}
