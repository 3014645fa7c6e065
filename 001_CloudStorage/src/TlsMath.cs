/*
 * Supplies the number-theoretic primitives that the managed TLS code builds its key exchanges and
 * signatures on. TlsMath converts between unsigned big-endian byte strings and BigInteger, and
 * gives modular reduction, inversion, random scalars and a primality test. EcCurve, X25519,
 * RsaMath and Ffdhe all rest on these helpers. EcCurve works in Jacobian coordinates and converts
 * to affine only at the end, X25519 runs a Montgomery ladder, RsaMath pads and applies raw RSA,
 * and Ffdhe derives each prime from its formula and caches it.
 */
using System;
using System.Numerics;
using System.Security.Cryptography;

namespace CloudStorage {
	/// <summary>MD5 and SHA-1 of the same data side by side (36 bytes), the handshake hash of TLS 1.0 and 1.1.</summary>
	internal sealed class Md5Sha1Hash : HashAlgorithm {
		/// <summary>
		/// Both digests see every block in the same order, so the result equals running MD5 and
		/// SHA-1 on the data separately.
		/// </summary>
		private readonly HashAlgorithm md5 = MD5.Create(), sha1 = SHA1.Create();
		/// <summary>
		/// 288 bits is 16 bytes of MD5 plus 20 bytes of SHA-1.
		/// </summary>
		public Md5Sha1Hash() { HashSizeValue = 288; }
		public override void Initialize() { md5.Initialize(); sha1.Initialize(); }
		protected override void HashCore(byte[] array, int ibStart, int cbSize) {
			md5.TransformBlock(array, ibStart, cbSize, null, 0);
			sha1.TransformBlock(array, ibStart, cbSize, null, 0);
		}
		protected override byte[] HashFinal() {
			// An empty final block closes each inner hash so that its Hash property can be read.
			md5.TransformFinalBlock(new byte[0], 0, 0);
			sha1.TransformFinalBlock(new byte[0], 0, 0);
			return Asn1Node.Concat(md5.Hash, sha1.Hash);
		}
	}

	/// <summary>Big-number helpers of the managed TLS code: unsigned big-endian bytes to and from BigInteger, random scalars.</summary>
	internal static class TlsMath {
		public static BigInteger Num(byte[] bigEndian) {
			// One extra zero byte at the high end keeps the value non-negative: { 0x80 } gives
			// 128, not -128.
			byte[] le = new byte[bigEndian.Length + 1];
			for (int i = 0; i < bigEndian.Length; i++) le[i] = bigEndian[bigEndian.Length - 1 - i];
			return new BigInteger(le);
		}
		public static BigInteger Hex(string hex) { return Num(StringUtil2.FromHex(hex)); }
		/// <summary>The number as exactly size big-endian bytes (size 0: as few as needed).</summary>
		public static byte[] Bytes(BigInteger v, int size) {
			// ToByteArray is little-endian two's complement and may carry a zero sign byte, which
			// the loop below trims.
			byte[] le = v.ToByteArray();
			int len = le.Length;
			while (len > 1 && le[len - 1] == 0) len--;
			if (size == 0) size = len;
			byte[] r = new byte[size];
			// The low bytes are written right-aligned, so a shorter value gets leading zeros and a
			// longer one loses its high bytes. For example, 256 with size 4 gives 00 00 01 00, and
			// with size 0 it gives 01 00.
			for (int i = 0; i < len && i < size; i++) r[size - 1 - i] = le[i];
			return r;
		}
		/// <summary>
		/// C#'s % keeps the sign of the dividend, so -3 mod 7 is first -3 and is then corrected to
		/// 4.
		/// </summary>
		public static BigInteger Mod(BigInteger a, BigInteger m) { BigInteger r = a % m; return r.Sign < 0 ? r + m : r; }
		/// <summary>
		/// Uses Fermat inversion, a^(m-2) mod m, which is an inverse only when m is prime.
		/// </summary>
		public static BigInteger Inverse(BigInteger a, BigInteger m) { return BigInteger.ModPow(Mod(a, m), m - 2, m); }
		/// <summary>A random number in [1, max).</summary>
		public static BigInteger Random(BigInteger max) {
			// Eight spare random bytes keep the reduction below close to uniform, and zeroing the
			// top byte keeps the BigInteger non-negative.
			byte[] b = new byte[max.ToByteArray().Length + 8];
			using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(b);
			b[b.Length - 1] = 0;
			// Reducing mod max - 1 and adding 1 maps into 1 .. max - 1, so zero is never returned.
			return Mod(new BigInteger(b), max - 1) + 1;
		}
		/// <summary>A probable-prime test (Miller-Rabin, fixed bases).</summary>
		public static bool IsProbablePrime(BigInteger n) {
			if (n < 2) return false;
			// Small primes are answered directly and their multiples rejected before the costlier
			// test.
			foreach (int sp in new[] { 2, 3, 5, 7, 11, 13, 17, 19, 23, 29, 31, 37 }) { if (n == sp) return true; if (n % sp == 0) return false; }
			BigInteger d = n - 1; int s = 0;
			// Writes n - 1 as d * 2^s with d odd; for n = 61 that is 60 = 15 * 2^2.
			while (d.IsEven) { d >>= 1; s++; }
			foreach (int a in new[] { 2, 3, 5, 7, 11, 13 }) {
				BigInteger x = BigInteger.ModPow(a, d, n);
				if (x == 1 || x == n - 1) continue;
				bool composite = true;
				// Squaring up to s - 1 more times must reach n - 1 for n to stay a probable prime
				// under this base.
				for (int r = 1; r < s && composite; r++) { x = BigInteger.ModPow(x, 2, n); if (x == n - 1) composite = false; }
				if (composite) return false;
			}
			return true;
		}
	}

	/// <summary>A short-Weierstrass curve y^2 = x^3 - 3x + b over a prime field (NIST P-256, P-384, P-521): point
	/// arithmetic, ECDH and ECDSA.</summary>
	internal sealed class EcCurve {
		public readonly BigInteger P, B, N, Gx, Gy;
		public readonly int Size, Group;
		public readonly string Oid;
		private EcCurve(int group, string oid, string p, string b, string gx, string gy, string n) {
			Group = group; Oid = oid; P = TlsMath.Hex(p); B = TlsMath.Hex(b); Gx = TlsMath.Hex(gx); Gy = TlsMath.Hex(gy); N = TlsMath.Hex(n);
			// Size is the field's byte length, taken from the hex length of p and rounded up for
			// an odd digit count.
			Size = (p.Length + 1) / 2;
			// The generator must satisfy the curve equation, which catches a mistyped constant.
			if (!OnCurve(Gx, Gy)) throw new ApiException(278, "Invalid curve parameters.");
		}
		/// <summary>
		/// Each curve is built on its first request and then reused from these fields.
		/// </summary>
		private static EcCurve p256, p384, p521;
		public static EcCurve ForGroup(int group) {
			switch (group) {
			case 23: return p256 ?? (p256 = new EcCurve(23, "1.2.840.10045.3.1.7",
				"FFFFFFFF00000001000000000000000000000000FFFFFFFFFFFFFFFFFFFFFFFF",
				"5AC635D8AA3A93E7B3EBBD55769886BC651D06B0CC53B0F63BCE3C3E27D2604B",
				"6B17D1F2E12C4247F8BCE6E563A440F277037D812DEB33A0F4A13945D898C296",
				"4FE342E2FE1A7F9B8EE7EB4A7C0F9E162BCE33576B315ECECBB6406837BF51F5",
				"FFFFFFFF00000000FFFFFFFFFFFFFFFFBCE6FAADA7179E84F3B9CAC2FC632551"));
			case 24: return p384 ?? (p384 = new EcCurve(24, "1.3.132.0.34",
				"FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFEFFFFFFFF0000000000000000FFFFFFFF",
				"B3312FA7E23EE7E4988E056BE3F82D19181D9C6EFE8141120314088F5013875AC656398D8A2ED19D2A85C8EDD3EC2AEF",
				"AA87CA22BE8B05378EB1C71EF320AD746E1D3B628BA79B9859F741E082542A385502F25DBF55296C3A545E3872760AB7",
				"3617DE4A96262C6F5D9E98BF9292DC29F8F41DBD289A147CE9DA3113B5F0B8C00A60B1CE1D7E819D7A431D7C90EA0E5F",
				"FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFC7634D81F4372DDF581A0DB248B0A77AECEC196ACCC52973"));
			case 25: return p521 ?? (p521 = new EcCurve(25, "1.3.132.0.35",
				"01FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF",
				"0051953EB9618E1C9A1F929A21A0B68540EEA2DA725B99B315F3B8B489918EF109E156193951EC7E937B1652C0BD3BB1BF073573DF883D2C34F1EF451FD46B503F00",
				"00C6858E06B70404E9CD9E3ECB662395B4429C648139053FB521F828AF606B4D3DBAA14B5E77EFE75928FE1DC127A2FFA8DE3348B3C1856A429BF97E7E31C2E5BD66",
				"011839296A789A3BC0045C8A5FB42C7D1BD998F54449579B446817AFBD17273E662C97EE72995EF42640C550B9013FAD0761353C7086A272C24088BE94769FD16650",
				"01FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFA51868783BF2F966B7FCC0148F709A5D03BB5C9B8899C47AEBB6FB71E91386409"));
			default: throw new ApiException(278, "Unsupported elliptic curve group: " + group);
			}
		}
		/// <summary>
		/// An unknown OID falls through to group 0, which ForGroup rejects with ApiException 278.
		/// </summary>
		public static EcCurve ForOid(string oid) { return ForGroup(oid == "1.3.132.0.34" ? 24 : oid == "1.3.132.0.35" ? 25 : oid == "1.2.840.10045.3.1.7" ? 23 : 0); }

		/// <summary>
		/// Checks the equation with a = -3, reduced mod P.
		/// </summary>
		public bool OnCurve(BigInteger x, BigInteger y) { return TlsMath.Mod(y * y - (x * x * x - 3 * x + B), P).IsZero; }

		// Jacobian coordinates (X, Y, Z); Z = 0 is the point at infinity.
		private BigInteger[] Double(BigInteger[] q) {
			// Doubling infinity, or a point with y = 0, gives infinity.
			if (q[2].IsZero || q[1].IsZero) return new[] { BigInteger.One, BigInteger.One, BigInteger.Zero };
			BigInteger z2 = q[2] * q[2] % P, y2 = q[1] * q[1] % P;
			// With a = -3, the slope term 3X^2 + aZ^4 factors as 3(X - Z^2)(X + Z^2).
			BigInteger m = TlsMath.Mod(3 * (q[0] - z2) * (q[0] + z2), P);
			BigInteger s = 4 * q[0] * y2 % P;
			BigInteger x3 = TlsMath.Mod(m * m - 2 * s, P);
			BigInteger y3 = TlsMath.Mod(m * (s - x3) - 8 * y2 * y2, P);
			// The new Z is 2YZ; the affine point is (X / Z^2, Y / Z^3).
			return new[] { x3, y3, 2 * q[1] * q[2] % P };
		}
		private BigInteger[] Add(BigInteger[] a, BigInteger[] b) {
			if (a[2].IsZero) return b;
			if (b[2].IsZero) return a;
			BigInteger z1s = a[2] * a[2] % P, z2s = b[2] * b[2] % P;
			BigInteger u1 = a[0] * z2s % P, u2 = b[0] * z1s % P;
			BigInteger s1 = a[1] * z2s % P * b[2] % P, s2 = b[1] * z1s % P * a[2] % P;
			BigInteger h = TlsMath.Mod(u2 - u1, P), r = TlsMath.Mod(s2 - s1, P);
			// Equal x with equal y means both inputs are the same point, so it doubles. Equal x
			// with different y means the points cancel to infinity.
			if (h.IsZero) return r.IsZero ? Double(a) : new[] { BigInteger.One, BigInteger.One, BigInteger.Zero };
			BigInteger h2 = h * h % P, h3 = h2 * h % P;
			BigInteger x3 = TlsMath.Mod(r * r - h3 - 2 * u1 * h2, P);
			BigInteger y3 = TlsMath.Mod(r * (u1 * h2 - x3) - s1 * h3, P);
			return new[] { x3, y3, h * a[2] % P * b[2] % P };
		}
		/// <summary>k times the point (x, y), in affine coordinates (null for infinity).</summary>
		public BigInteger[] Multiply(BigInteger k, BigInteger x, BigInteger y) {
			// r starts at infinity, and q is the input point lifted with Z = 1.
			BigInteger[] r = { BigInteger.One, BigInteger.One, BigInteger.Zero }, q = { x, y, BigInteger.One };
			// Left-to-right double-and-add, starting a bit above the top bit of k. The extra high
			// iterations only double infinity, and k = 0 leaves r at infinity.
			for (int i = (int)Math.Ceiling(BigInteger.Log(k + 1, 2)) + 1; i >= 0; i--) {
				r = Double(r);
				if (!((k >> i) & 1).IsZero) r = Add(r, q);
			}
			// Returns null when the product is infinity, for example when k is 0.
			return Affine(r);
		}
		private BigInteger[] Affine(BigInteger[] q) {
			if (q[2].IsZero) return null;
			BigInteger zi = TlsMath.Inverse(q[2], P), zi2 = zi * zi % P;
			// A single Fermat inverse of Z gives both the Z^2 and Z^3 divisions.
			return new[] { q[0] * zi2 % P, q[1] * zi2 % P * zi % P };
		}
		/// <summary>
		/// Adds two affine points, with null standing for infinity on either side and in the
		/// result.
		/// </summary>
		public BigInteger[] Sum(BigInteger[] a, BigInteger[] b) {
			if (a == null) return b;
			if (b == null) return a;
			return Affine(Add(new[] { a[0], a[1], BigInteger.One }, new[] { b[0], b[1], BigInteger.One }));
		}
		/// <summary>An uncompressed point (04 || X || Y).</summary>
		public byte[] Encode(BigInteger[] pt) { return Asn1Node.Concat(new byte[] { 4 }, TlsMath.Bytes(pt[0], Size), TlsMath.Bytes(pt[1], Size)); }
		public BigInteger[] Decode(byte[] data) {
			// Only the uncompressed form of exactly 1 + 2 * Size bytes is accepted, and the point
			// must lie on the curve.
			if (data == null || data.Length != 1 + 2 * Size || data[0] != 4) throw new ApiException(276, "Invalid elliptic curve point.");
			byte[] x = new byte[Size], y = new byte[Size];
			Array.Copy(data, 1, x, 0, Size); Array.Copy(data, 1 + Size, y, 0, Size);
			BigInteger[] pt = { TlsMath.Num(x), TlsMath.Num(y) };
			if (!OnCurve(pt[0], pt[1])) throw new ApiException(276, "Elliptic curve point is not on the curve.");
			return pt;
		}
		private BigInteger HashToInt(byte[] hash) {
			BigInteger e = TlsMath.Num(hash);
			// nBits is N's bit length. A longer hash keeps only its leftmost nBits bits, so a
			// 48-byte hash against a 256-bit order is shifted right by 128.
			int nBits = (int)Math.Ceiling(BigInteger.Log(N, 2));
			if (hash.Length * 8 > nBits) e >>= hash.Length * 8 - nBits;
			return e;
		}
		/// <summary>Verifies a DER ECDSA signature (SEQUENCE { r, s }) over a hash with the public point.</summary>
		public bool Verify(byte[] hash, byte[] derSignature, BigInteger[] publicPoint) {
			Asn1Node sig = new Asn1Node(derSignature);
			// The signature is parsed as a DER SEQUENCE whose first two children are the INTEGERs
			// r and s.
			BigInteger r = TlsMath.Num(sig.Child(0).ContentFrom(0)), s = TlsMath.Num(sig.Child(1).ContentFrom(0));
			// Values outside 1 .. N - 1 fail before any point arithmetic.
			if (r <= 0 || r >= N || s <= 0 || s >= N) return false;
			BigInteger w = TlsMath.Inverse(s, N), e = HashToInt(hash);
			// Computes u1 = e / s and u2 = r / s mod N. The signature holds when the x of u1 G +
			// u2 Q, reduced mod N, equals r.
			BigInteger[] pt = Sum(Multiply(e * w % N, Gx, Gy), Multiply(r * w % N, publicPoint[0], publicPoint[1]));
			return pt != null && TlsMath.Mod(pt[0], N) == r;
		}
		/// <summary>A DER ECDSA signature over a hash with the private scalar.</summary>
		public byte[] Sign(byte[] hash, BigInteger d) {
			BigInteger e = HashToInt(hash);
			while (true) {
				// Each attempt draws a fresh random nonce k in 1 .. N - 1. An r or s of zero would
				// give an invalid signature, so the loop draws again.
				BigInteger k = TlsMath.Random(N);
				BigInteger r = TlsMath.Mod(Multiply(k, Gx, Gy)[0], N);
				if (r.IsZero) continue;
				// Computes s = k^-1 (e + r d) mod N.
				BigInteger s = TlsMath.Mod(TlsMath.Inverse(k, N) * (e + r * d), N);
				if (s.IsZero) continue;
				// r and s are written as minimal big-endian bytes, passed through KeyNumber's
				// Mpint, and wrapped as INTEGER (tag 2) items inside a SEQUENCE.
				return Asn1Node.Sequence(Asn1Node.Encode(2, new KeyNumber(TlsMath.Bytes(r, 0)).Mpint()), Asn1Node.Encode(2, new KeyNumber(TlsMath.Bytes(s, 0)).Mpint()));
			}
		}
	}

	/// <summary>X25519 (RFC 7748) on little-endian 32-byte strings.</summary>
	internal static class X25519 {
		private static readonly BigInteger Prime = BigInteger.Pow(2, 255) - 19;
		public static byte[] Multiply(byte[] scalar, byte[] u) {
			byte[] k = (byte[])scalar.Clone();
			// Clamping clears the three low bits and the top bit and sets bit 254 of the scalar,
			// as RFC 7748 prescribes.
			k[0] &= 248; k[31] &= 127; k[31] |= 64;
			// The top bit of u is ignored; working on copies leaves the caller's arrays unchanged.
			byte[] uu = (byte[])u.Clone(); uu[31] &= 127;
			// A zero byte is appended so the little-endian bytes read as non-negative. x2/z2 start
			// at infinity and x3/z3 at u.
			BigInteger x1 = new BigInteger(Asn1Node.Concat(uu, new byte[1])), x2 = 1, z2 = 0, x3 = x1, z3 = 1;
			BigInteger kk = new BigInteger(Asn1Node.Concat(k, new byte[1]));
			int swap = 0;
			// Montgomery ladder over bits 254 down to 0. The two working points are swapped when
			// the current bit differs from the previous one, so a single step form serves both bit
			// values.
			for (int t = 254; t >= 0; t--) {
				int bit = (int)((kk >> t) & 1);
				swap ^= bit;
				if (swap == 1) { BigInteger tmp = x2; x2 = x3; x3 = tmp; tmp = z2; z2 = z3; z3 = tmp; }
				swap = bit;
				BigInteger a = x2 + z2, aa = a * a % Prime, b = TlsMath.Mod(x2 - z2, Prime), bb = b * b % Prime, e = TlsMath.Mod(aa - bb, Prime);
				BigInteger c = x3 + z3, d = TlsMath.Mod(x3 - z3, Prime), da = d * a % Prime, cb = c * b % Prime;
				x3 = BigInteger.ModPow(da + cb, 2, Prime);
				z3 = x1 * BigInteger.ModPow(TlsMath.Mod(da - cb, Prime), 2, Prime) % Prime;
				x2 = aa * bb % Prime;
				// 121665 is the a24 constant of the RFC 7748 ladder step.
				z2 = e * (aa + 121665 * e) % Prime;
			}
			// A last pending swap means the result is held in x3/z3.
			if (swap == 1) { x2 = x3; z2 = z3; }
			// Computes the affine u = x2 / z2 mod p through Fermat inversion; z2 = 0 gives 0.
			BigInteger res = x2 * BigInteger.ModPow(z2, Prime - 2, Prime) % Prime;
			byte[] le = res.ToByteArray();
			byte[] r = new byte[32];
			// The output is little-endian and padded with zeros to 32 bytes; a sign byte beyond 32
			// is dropped.
			Array.Copy(le, r, Math.Min(32, le.Length));
			return r;
		}
		public static readonly byte[] BasePoint = Base();
		/// <summary>
		/// The RFC 7748 base point, u = 9.
		/// </summary>
		private static byte[] Base() { byte[] b = new byte[32]; b[0] = 9; return b; }
	}

	/// <summary>RSA operations on raw parameters: PKCS#1 v1.5 and PSS signatures (any hash, and TLS's MD5+SHA-1), and PKCS#1 v1.5 encryption.</summary>
	internal static class RsaMath {
		/// <summary>
		/// Raw RSA with the public exponent: m^e mod n, with the data read as an unsigned
		/// big-endian number.
		/// </summary>
		private static BigInteger PublicOp(RSAParameters key, byte[] data) { return BigInteger.ModPow(TlsMath.Num(data), TlsMath.Num(key.Exponent), TlsMath.Num(key.Modulus)); }
		private static byte[] PrivateOp(RSAParameters key, BigInteger m) {
			BigInteger n = TlsMath.Num(key.Modulus);
			// The private operation uses D directly and returns exactly as many bytes as Len
			// gives, keeping leading zeros.
			return TlsMath.Bytes(BigInteger.ModPow(m, TlsMath.Num(key.D), n), new KeyNumber(key.Modulus).Bytes().Length);
		}
		private static int Len(RSAParameters key) { return new KeyNumber(key.Modulus).Bytes().Length; }
		/// <summary>The DigestInfo prefix of a hash (empty for MD5SHA1).</summary>
		private static byte[] DigestInfo(string hash) {
			// Names are matched in upper case with hyphens removed, so "sha-256" and "SHA256"
			// agree. An unknown name gets an empty prefix, as MD5SHA1 does, which leaves the bare
			// hash.
			switch (hash.ToUpperInvariant().Replace("-", "")) {
			case "MD5": return StringUtil2.FromHex("3020300c06082a864886f70d020505000410");
			case "SHA1": return StringUtil2.FromHex("3021300906052b0e03021a05000414");
			case "SHA224": return StringUtil2.FromHex("302d300d06096086480165030402040500041c");
			case "SHA256": return StringUtil2.FromHex("3031300d060960864801650304020105000420");
			case "SHA384": return StringUtil2.FromHex("3041300d060960864801650304020205000430");
			case "SHA512": return StringUtil2.FromHex("3051300d060960864801650304020305000440");
			default: return Constants.NoBytes;
			}
		}
		private static byte[] Pad1(byte[] content, int len) {
			byte[] em = new byte[len];
			em[1] = 1;
			// Builds 00 01 FF..FF 00 followed by the content. For a 256-byte key and 51-byte
			// content, bytes 2-203 are FF, byte 204 stays 00, and the content fills bytes 205-255.
			for (int i = 2; i < len - content.Length - 1; i++) em[i] = 0xff;
			Array.Copy(content, 0, em, len - content.Length, content.Length);
			return em;
		}
		public static bool VerifyPkcs1(RSAParameters key, byte[] hash, string hashName, byte[] signature) {
			byte[] em = TlsMath.Bytes(PublicOp(key, signature), Len(key));
			// The recovered block must equal the rebuilt padding byte for byte, so any difference
			// in prefix, hash or length fails.
			return StringUtil2.BytesEqual(em, Pad1(Asn1Node.Concat(DigestInfo(hashName), hash), Len(key)));
		}
		public static byte[] SignPkcs1(RSAParameters key, byte[] hash, string hashName) {
			return PrivateOp(key, TlsMath.Num(Pad1(Asn1Node.Concat(DigestInfo(hashName), hash), Len(key))));
		}
		private static byte[] Mgf1(string hash, byte[] seed, int len) {
			var ms = new System.IO.MemoryStream();
			// The counter c is appended as 4 big-endian bytes. Whole hash blocks are written until
			// len is reached, and the result is then cut to len.
			for (int c = 0; ms.Length < len; c++) ms.Write(HashFactory.CreateHash(hash).ComputeHash(Asn1Node.Concat(seed, StringUtil2.ToBigEndian(c, 4))), 0, HashFactory.CreateHash(hash).HashSize / 8);
			byte[] r = new byte[len]; Array.Copy(ms.ToArray(), r, len); return r;
		}
		/// <summary>Verifies an RSASSA-PSS signature (MGF1 with the same hash, salt as long as the hash).</summary>
		public static bool VerifyPss(RSAParameters key, byte[] hash, string hashName, byte[] signature) {
			// emLen is ceil((modBits - 1) / 8). A 2048-bit modulus gives 256; with SHA-256 the
			// 223-byte masked DB then holds 190 zero bytes, a 01 at index 190, and the 32-byte
			// salt after it.
			int modBits = (int)Math.Ceiling(BigInteger.Log(TlsMath.Num(key.Modulus), 2)), emLen = (modBits - 1 + 7) / 8, hLen = hash.Length;
			byte[] em = TlsMath.Bytes(PublicOp(key, signature), emLen);
			if (em[emLen - 1] != 0xbc) return false;
			byte[] masked = new byte[emLen - hLen - 1], h = new byte[hLen];
			Array.Copy(em, masked, masked.Length); Array.Copy(em, masked.Length, h, 0, hLen);
			byte[] db = Mgf1(hashName, h, masked.Length);
			for (int i = 0; i < db.Length; i++) db[i] ^= masked[i];
			// Clears the top 8 * emLen - (modBits - 1) bits, which are not part of the encoding (1
			// bit for a 2048-bit key).
			db[0] &= (byte)(0xff >> (8 * emLen - (modBits - 1)));
			int ps = emLen - 2 * hLen - 2;
			for (int i = 0; i < ps; i++) if (db[i] != 0) return false;
			if (db[ps] != 1) return false;
			byte[] salt = new byte[hLen]; Array.Copy(db, db.Length - hLen, salt, 0, hLen);
			// The salt is taken as long as the hash, and H must equal Hash(eight zero bytes ||
			// mHash || salt).
			byte[] check = HashFactory.CreateHash(hashName).ComputeHash(Asn1Node.Concat(new byte[8], hash, salt));
			return StringUtil2.BytesEqual(check, h);
		}
		public static byte[] SignPss(RSAParameters key, byte[] hash, string hashName) {
			int modBits = (int)Math.Ceiling(BigInteger.Log(TlsMath.Num(key.Modulus), 2)), emLen = (modBits - 1 + 7) / 8, hLen = hash.Length;
			byte[] salt = HashFactory.RandomBytes(hLen);
			byte[] h = HashFactory.CreateHash(hashName).ComputeHash(Asn1Node.Concat(new byte[8], hash, salt));
			// The DB is zeros, then a 01 separator, then the salt; it is masked with MGF1 of H.
			byte[] db = new byte[emLen - hLen - 1];
			db[emLen - 2 * hLen - 2] = 1;
			Array.Copy(salt, 0, db, db.Length - hLen, hLen);
			byte[] mask = Mgf1(hashName, h, db.Length);
			for (int i = 0; i < db.Length; i++) db[i] ^= mask[i];
			db[0] &= (byte)(0xff >> (8 * emLen - (modBits - 1)));
			// EM is maskedDB || H || 0xbc.
			return PrivateOp(key, TlsMath.Num(Asn1Node.Concat(db, h, new byte[] { 0xbc })));
		}
		/// <summary>PKCS#1 v1.5 encryption with the public key.</summary>
		public static byte[] Encrypt(RSAParameters key, byte[] data) {
			int len = Len(key);
			byte[] em = new byte[len];
			em[1] = 2;
			// The padding length is the modulus length minus the data length minus 3, so a 48-byte
			// secret under a 256-byte key gets 205 bytes.
			byte[] ps = new byte[len - data.Length - 3];
			// Each padding byte is redrawn until it is non-zero, so the first zero after 00 02
			// marks where the data starts.
			using (var rng = RandomNumberGenerator.Create()) for (int i = 0; i < ps.Length; i++) { byte[] one = new byte[1]; do rng.GetBytes(one); while (one[0] == 0); ps[i] = one[0]; }
			Array.Copy(ps, 0, em, 2, ps.Length);
			Array.Copy(data, 0, em, len - data.Length, data.Length);
			return TlsMath.Bytes(PublicOp(key, em), len);
		}
		/// <summary>PKCS#1 v1.5 decryption with the private key (an empty result when the padding is wrong).</summary>
		public static byte[] Decrypt(RSAParameters key, byte[] data) {
			byte[] em = PrivateOp(key, TlsMath.Num(data));
			// Bad padding gives an empty array rather than an error. DecryptPreMaster then
			// replaces any result that is not 48 bytes long with random bytes.
			if (em[0] != 0 || em[1] != 2) return Constants.NoBytes;
			int i = 2;
			while (i < em.Length && em[i] != 0) i++;
			// A block with no zero separator also counts as bad padding.
			if (i >= em.Length) return Constants.NoBytes;
			byte[] r = new byte[em.Length - i - 1];
			Array.Copy(em, i + 1, r, 0, r.Length);
			return r;
		}
	}

	/// <summary>The finite-field Diffie-Hellman groups of RFC 7919 (ffdhe2048 ... ffdhe8192), built from their definition
	/// p = 2^b - 2^(b-64) + ([2^(b-130) e] + X) * 2^64 - 1 and checked to be prime.</summary>
	internal static class Ffdhe {
		private static readonly System.Collections.Generic.Dictionary<int, BigInteger> Cache = new System.Collections.Generic.Dictionary<int, BigInteger>();
		public static BigInteger Prime(int group) {
			// Lookup and construction run under one lock, so each group's prime is built once and
			// shared.
			lock (Cache) {
				BigInteger p;
				if (Cache.TryGetValue(group, out p)) return p;
				int bits; long x;
				switch (group) {
				// Codes 256 to 260 select the 2048-bit through 8192-bit groups.
				case 256: bits = 2048; x = 560316; break;
				case 257: bits = 3072; x = 2625351; break;
				case 258: bits = 4096; x = 5736041; break;
				case 259: bits = 6144; x = 15705020; break;
				case 260: bits = 8192; x = 10965728; break;
				default: throw new ApiException(278, "Unsupported finite field group: " + group);
				}
				// e * 2^(bits-130), from the series sum 1/k!, with guard bits
				int prec = bits + 64;
				BigInteger scale = BigInteger.One << prec, sum = 0, term = scale;
				// term runs through 2^prec / k! with truncating division, so sum is e * 2^prec
				// minus a small rounding error; the loop ends once term reaches zero.
				for (int k = 1; !term.IsZero; k++) { sum += term; term /= k; }
				// Scales down to e * 2^(bits - 130). For 2048 bits that is a right shift by 2112 -
				// 1918 = 194, and the 64 guard bits absorb the truncation error.
				BigInteger eScaled = sum >> (prec - (bits - 130));
				p = (BigInteger.One << bits) - (BigInteger.One << (bits - 64)) + ((eScaled + x) << 64) - 1;
				// A result that fails the Miller-Rabin test throws ApiException 278 and is not
				// cached.
				if (!TlsMath.IsProbablePrime(p)) throw new ApiException(278, "Finite field group parameters are not valid: " + group);
				Cache[group] = p;
				return p;
			}
		}
	}
}
