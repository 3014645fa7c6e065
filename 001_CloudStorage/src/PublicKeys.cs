using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>A big-endian unsigned number of a key (modulus, exponent, DSA parameter).</summary>
	internal sealed class KeyNumber {
		private readonly byte[] magnitude;
		public KeyNumber(byte[] value) {
			int i = 0;
			while (i < value.Length - 1 && value[i] == 0) i++;
			magnitude = new byte[value.Length - i];
			Array.Copy(value, i, magnitude, 0, magnitude.Length);
		}
		/// <summary>The number in SSH mpint form (a leading zero when the top bit is set).</summary>
		public byte[] Mpint() {
			if (magnitude.Length > 0 && (magnitude[0] & 0x80) != 0) {
				byte[] r = new byte[magnitude.Length + 1];
				Array.Copy(magnitude, 0, r, 1, magnitude.Length);
				return r;
			}
			return (byte[])magnitude.Clone();
		}
		/// <summary>The unsigned magnitude.</summary>
		public byte[] Bytes() { return (byte[])magnitude.Clone(); }
	}

	/// <summary>The public key of a certificate (SubjectPublicKeyInfo), by algorithm.</summary>
	internal abstract class PublicKeyInfo {
		/// <summary>The encoded SubjectPublicKeyInfo.</summary>
		public byte[] Encoded;
		/// <summary>The key size in bits.</summary>
		public abstract int KeyBits();

		public static PublicKeyInfo FromSpki(Asn1Node spki) {
			Asn1Node alg = spki.Child(0);
			string oid = alg.Child(0).DottedOid();
			byte[] bits = spki.Child(1).ContentFrom(1);
			PublicKeyInfo key;
			if (oid == "1.2.840.113549.1.1.1") {
				Asn1Node rsa = new Asn1Node(bits);
				key = new RsaPublicKey(new KeyNumber(rsa.Child(0).ContentFrom(0)), new KeyNumber(rsa.Child(1).ContentFrom(0)));
			} else if (oid == "1.2.840.10040.4.1") {
				Asn1Node p = alg.Child(1);
				key = new DsaPublicKey(new DsaParameterSet(new KeyNumber(p.Child(0).ContentFrom(0)), new KeyNumber(p.Child(1).ContentFrom(0)), new KeyNumber(p.Child(2).ContentFrom(0))),
					new KeyNumber(new Asn1Node(bits).ContentFrom(0)));
			} else if (oid == "1.2.840.10045.2.1") {
				key = new EcPublicKey(alg.Child(1).DottedOid(), bits);
			} else if (oid == "1.3.101.112" || oid == "1.3.101.113") {
				key = new EdPublicKey(oid == "1.3.101.112" ? 3 : 4, bits);
			} else {
				key = new OtherPublicKey(bits.Length * 8);
			}
			key.Encoded = spki.Der;
			return key;
		}
	}

	internal sealed class OtherPublicKey : PublicKeyInfo {
		private readonly int bits;
		public OtherPublicKey(int bits) { this.bits = bits; }
		public override int KeyBits() { return bits; }
	}

	internal sealed class RsaPublicKey : PublicKeyInfo {
		private readonly KeyNumber modulus, exponent;
		public RsaPublicKey(KeyNumber modulus, KeyNumber exponent) { this.modulus = modulus; this.exponent = exponent; }
		/// <summary>The public exponent.</summary>
		public KeyNumber Exponent() { return exponent; }
		/// <summary>The modulus.</summary>
		public KeyNumber Modulus() { return modulus; }
		public override int KeyBits() { byte[] m = modulus.Bytes(); int b = m.Length * 8; for (int v = m[0]; v < 0x80 && b > 0; v <<= 1) b--; return b; }
		public RSAParameters Parameters() { return new RSAParameters { Modulus = modulus.Bytes(), Exponent = exponent.Bytes() }; }
		/// <summary>Verifies a PKCS#1 v1.5 signature over data with the named hash.</summary>
		public bool Verify(byte[] data, byte[] signature, string hash) {
			using (var rsa = new RSACryptoServiceProvider()) {
				rsa.ImportParameters(Parameters());
				return rsa.VerifyData(data, hash, signature);
			}
		}
		/// <summary>Encrypts data with PKCS#1 v1.5 padding (the TLS RSA key exchange).</summary>
		public byte[] Encrypt(byte[] data) {
			using (var rsa = new RSACryptoServiceProvider()) {
				rsa.ImportParameters(Parameters());
				return rsa.Encrypt(data, false);
			}
		}
	}

	/// <summary>The DSA domain parameters p, q, g.</summary>
	internal sealed class DsaParameterSet {
		private readonly KeyNumber p, q, g;
		public DsaParameterSet(KeyNumber p, KeyNumber q, KeyNumber g) { this.p = p; this.q = q; this.g = g; }
		public KeyNumber P() { return p; }
		public KeyNumber Q() { return q; }
		public KeyNumber G() { return g; }
	}

	internal sealed class DsaPublicKey : PublicKeyInfo {
		private readonly DsaParameterSet parameters;
		private readonly KeyNumber y;
		public DsaPublicKey(DsaParameterSet parameters, KeyNumber y) { this.parameters = parameters; this.y = y; }
		public DsaParameterSet Parameters() { return parameters; }
		public KeyNumber Y() { return y; }
		public override int KeyBits() { return parameters.P().Bytes().Length * 8; }
	}

	/// <summary>A point of an elliptic curve: X and Y.</summary>
	internal sealed class EcPoint {
		private readonly byte[] x, y;
		public EcPoint(byte[] x, byte[] y) { this.x = x; this.y = y; }
		public byte[] X() { return x; }
		public byte[] Y() { return y; }
	}

	internal sealed class EcPublicKey : PublicKeyInfo {
		private readonly string curve;
		private readonly EcPoint point;
		public EcPublicKey(string curveOid, byte[] encodedPoint) {
			curve = curveOid;
			int n = (encodedPoint.Length - 1) / 2;
			byte[] x = new byte[n], y = new byte[n];
			Array.Copy(encodedPoint, 1, x, 0, n);
			Array.Copy(encodedPoint, 1 + n, y, 0, n);
			point = new EcPoint(x, y);
		}
		/// <summary>The curve's OID.</summary>
		public string CurveOid() { return curve; }
		public EcPoint Point() { return point; }
		public override int KeyBits() { return EcCurveHelper.Size(EcCurveHelper.CurveId(curve)) * 8; }
	}

	/// <summary>An EdDSA curve: Id() is its id (3 Ed25519, 4 Ed448).</summary>
	internal sealed class EdCurve {
		private readonly int id;
		public EdCurve(int id) { this.id = id; }
		public int Id() { return id; }
	}

	internal sealed class EdPublicKey : PublicKeyInfo {
		private readonly EdCurve curve;
		private readonly byte[] key;
		public EdPublicKey(int curveId, byte[] key) { curve = new EdCurve(curveId); this.key = key; }
		public EdCurve Curve() { return curve; }
		public byte[] Key() { return key; }
		public override int KeyBits() { return curve.Id() == 3 ? 256 : 456; }
	}

	/// <summary>The named elliptic curves: ids 1 P-256, 2 P-384, 3 P-521.</summary>
	internal static class EcCurveHelper {
		public static int CurveId(string oid) {
			switch (oid) {
			case "1.2.840.10045.3.1.7": return 1;
			case "1.3.132.0.34": return 2;
			case "1.3.132.0.35": return 3;
			default: throw new ApiException(280, "Unsupported elliptic curve: " + oid);
			}
		}
		/// <summary>The SSH name of a curve.</summary>
		public static string SshName(int id) { return id == 1 ? "nistp256" : id == 2 ? "nistp384" : "nistp521"; }
		public static int Size(int id) { return id == 1 ? 32 : id == 2 ? 48 : 66; }
		/// <summary>A coordinate without its leading zeros.</summary>
		public static byte[] TrimLeadingZeros(byte[] value) { return new KeyNumber(value).Bytes(); }
	}

	/// <summary>An SSH public key blob: curve, EC point (X, Y) or EdDSA key.</summary>
	internal sealed class SshKeyBlob {
		public int CurveId;
		public byte[] X, Y, EdKey;
		/// <summary>The coordinate size of the curve.</summary>
		public int CoordinateSize() { return EcCurveHelper.Size(CurveId); }
		/// <summary>A value left-padded with zeros to size bytes.</summary>
		public static byte[] PadLeft(byte[] value, int size) {
			if (value.Length >= size) return value;
			byte[] r = new byte[size];
			Array.Copy(value, 0, r, size - value.Length, value.Length);
			return r;
		}
		/// <summary>The EC point, uncompressed (or compressed when asked).</summary>
		public byte[] EncodePoint(bool compressed) {
			if (compressed) return Asn1Node.Concat(new byte[] { (byte)(2 + (Y[Y.Length - 1] & 1)) }, X);
			return Asn1Node.Concat(new byte[] { 4 }, X, Y);
		}
	}

	/// <summary>SSH and TLS wire data: written as length-prefixed strings and numbers (fG, fv), or read back in
	/// network order (C loads, n/D/I read 1, 2 and 3 bytes, fj reads bytes, o is the position).</summary>
	internal sealed class SshWriter {
		private readonly MemoryStream buffer = new MemoryStream();
		private byte[] input = Constants.NoBytes;
		private int position;
		/// <summary>Writes a string.</summary>
		public void fG(string text) { fv(Encoding.UTF8.GetBytes(text ?? "")); }
		/// <summary>Writes a byte string.</summary>
		public void fv(byte[] data) { WriteUInt32(data.Length); buffer.Write(data, 0, data.Length); }
		private void WriteUInt32(int value) { buffer.WriteByte((byte)(value >> 24)); buffer.WriteByte((byte)(value >> 16)); buffer.WriteByte((byte)(value >> 8)); buffer.WriteByte((byte)value); }
		/// <summary>The length written.</summary>
		public int S() { return (int)buffer.Length; }
		/// <summary>The bytes written.</summary>
		public byte[] K() { return buffer.ToArray(); }

		/// <summary>Loads data to read.</summary>
		public void C(byte[] data) { input = data ?? Constants.NoBytes; position = 0; }
		private void Need(int count) { if (count < 0 || position + count > input.Length) throw new ApiException(-1, "Read past the end of the data."); }
		public int n() { Need(1); return input[position++]; }
		public int D() { Need(2); int r = input[position] << 8 | input[position + 1]; position += 2; return r; }
		public int I() { Need(3); int r = input[position] << 16 | input[position + 1] << 8 | input[position + 2]; position += 3; return r; }
		public byte[] fj(int count) { Need(count); byte[] r = new byte[count]; Array.Copy(input, position, r, 0, count); position += count; return r; }
		/// <summary>The read position.</summary>
		public int o() { return position; }
	}
}
