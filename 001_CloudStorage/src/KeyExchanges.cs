using System;
using System.Numerics;

namespace CloudStorage {
	/// <summary>A key exchange of a TLS handshake (named group or server-sent DH parameters): our key pair, the peer's
	/// public key and the shared secret. W() makes an elliptic-curve one, g() a named finite-field one, H() one on
	/// parameters the server sends.</summary>
	internal abstract class HandshakeHashContext {
		protected int group;
		protected byte[] secret;
		public static HandshakeHashContext W() { return new EcdhKeyExchange(); }
		public static HandshakeHashContext g() { return new DhKeyExchange(); }
		public static HandshakeHashContext H() { return new DhKeyExchange(); }

		/// <summary>The group id.</summary>
		public int v() { return group; }
		/// <summary>Generates our key pair.</summary>
		public abstract void K();
		/// <summary>Our public key as the handshake sends it (ut: TLS 1.3 key share and DH ClientKeyExchange; uc: ServerKeyExchange and ECDH ClientKeyExchange).</summary>
		public abstract byte[] ut();
		public abstract byte[] uc();
		/// <summary>Takes the peer's public key.</summary>
		public abstract void uj(byte[] peerKey);
		protected abstract byte[] Agree();
		/// <summary>Computes the shared secret (TLS 1.3) and returns it (uX).</summary>
		public bool uE() { secret = Agree(); return true; }
		public byte[] uX() { return secret ?? (secret = Agree()); }
		/// <summary>The shared secret (the pre-master secret).</summary>
		public byte[] uQ() { return uX(); }
		/// <summary>The strength in bits.</summary>
		public abstract int Bits();

		// Finite-field parameters (prime p, generator r); other key exchanges have none.
		public virtual void e(byte[] prime) { throw new ApiException(276, "Not a finite-field key exchange."); }
		public virtual void v(byte[] generator) { throw new ApiException(276, "Not a finite-field key exchange."); }
		public virtual byte[] p() { throw new ApiException(276, "Not a finite-field key exchange."); }
		public virtual byte[] r() { throw new ApiException(276, "Not a finite-field key exchange."); }
		/// <summary>Sets up a finite-field exchange on a named group (256..260) or on the group of that many bits, with a new key pair.</summary>
		public virtual void l(bool export, int groupOrBits, bool tls13) { throw new ApiException(276, "Not a finite-field key exchange."); }
	}

	/// <summary>The key-share view of a key exchange (TLS 1.3 ClientHello).</summary>
	internal abstract class KeyExchange : HandshakeHashContext {
		public static new KeyExchange W() { return new EcdhKeyExchange(); }
		public static new KeyExchange H() { return new DhKeyExchange(); }
	}

	/// <summary>An elliptic-curve group's setup: C(group) chooses it, n() makes our key pair, n(key) takes a certificate's key.</summary>
	internal interface IKeyExchange {
		void C(int group, bool generate);
		void n();
		void n(ServerKey key);
	}

	/// <summary>ECDH on secp256r1/384r1/521r1 (23, 24, 25) and X25519 (29).</summary>
	internal sealed class EcdhKeyExchange : KeyExchange, IKeyExchange {
		private EcCurve curve;
		private BigInteger privateKey;
		private BigInteger[] publicPoint, peerPoint;
		private byte[] xPrivate, xPublic, xPeer;

		/// <summary>The group of a certificate key's curve code (0 P-256, 1 P-384, 2 P-521).</summary>
		public static int K(int curveCode) { return curveCode == 1 ? 24 : curveCode == 2 ? 25 : 23; }
		public void C(int groupId, bool generate) {
			group = groupId;
			if (groupId != 29) curve = EcCurve.ForGroup(groupId);
			if (generate) n();
		}
		/// <summary>The group id (named curve).</summary>
		public int D() { return group; }
		/// <summary>Takes the peer's static key from its certificate (fixed ECDH).</summary>
		public void D(CertificateWrapper certificate) {
			C(K(certificate.fco), false);
			peerPoint = certificate.Point;
		}
		public void n() {
			if (group == 29) { xPrivate = HashFactory.mm(32); xPublic = X25519.Multiply(xPrivate, X25519.BasePoint); return; }
			if (curve == null) throw new ApiException(276, "Unsupported group for ECDH: " + group);
			privateKey = TlsMath.Random(curve.N);
			publicPoint = curve.Multiply(privateKey, curve.Gx, curve.Gy);
		}
		/// <summary>Takes our static key from our certificate (fixed ECDH).</summary>
		public void n(ServerKey key) {
			C(K(key.fco), false);
			privateKey = key.Scalar;
			publicPoint = key.Point;
		}
		public override void K() { if (xPublic == null && publicPoint == null) n(); }
		public override byte[] uc() { return group == 29 ? xPublic : curve.Encode(publicPoint); }
		public override byte[] ut() { return uc(); }
		public override void uj(byte[] peerKey) {
			if (group == 29) { if (peerKey == null || peerKey.Length != 32) throw new ApiException(276, "Invalid X25519 public key."); xPeer = peerKey; }
			else peerPoint = curve.Decode(peerKey);
		}
		protected override byte[] Agree() {
			if (group == 29) {
				byte[] s = X25519.Multiply(xPrivate, xPeer);
				bool zero = true;
				foreach (byte b in s) if (b != 0) zero = false;
				if (zero) throw new ApiException(276, "Invalid X25519 shared secret.");
				return s;
			}
			if (peerPoint == null) throw new ApiException(276, "No peer key for ECDH.");
			BigInteger[] shared = curve.Multiply(privateKey, peerPoint[0], peerPoint[1]);
			if (shared == null) throw new ApiException(276, "Invalid ECDH shared secret.");
			return TlsMath.Bytes(shared[0], curve.Size);
		}
		public override int Bits() { return group == 29 ? 255 : curve.Size * 8 > 512 ? 521 : curve.Size * 8; }
	}

	/// <summary>Finite-field Diffie-Hellman: an RFC 7919 group, or the prime and generator a server sends.</summary>
	internal sealed class DhKeyExchange : KeyExchange {
		private BigInteger prime, generator = 2, privateKey, publicKey, peer;
		private bool padded;
		public override void e(byte[] p) { prime = TlsMath.Num(p); }
		public override void v(byte[] g) { generator = TlsMath.Num(g); }
		public override byte[] p() { return TlsMath.Bytes(prime, 0); }
		public override byte[] r() { return TlsMath.Bytes(generator, 0); }
		private int Size() { return TlsMath.Bytes(prime, 0).Length; }
		public override void l(bool export, int groupOrBits, bool tls13) {
			int g = groupOrBits >= 256 && groupOrBits <= 260 ? groupOrBits : groupOrBits <= 2048 ? 256 : groupOrBits <= 3072 ? 257 : groupOrBits <= 4096 ? 258 : groupOrBits <= 6144 ? 259 : 260;
			group = g;
			prime = Ffdhe.Prime(g);
			generator = 2;
			padded = tls13;
			K();
		}
		public override void K() {
			privateKey = TlsMath.Random(BigInteger.Min(prime - 1, BigInteger.One << 512));
			publicKey = BigInteger.ModPow(generator, privateKey, prime);
		}
		public override byte[] ut() { return TlsMath.Bytes(publicKey, Size()); }
		public override byte[] uc() { return TlsMath.Bytes(publicKey, 0); }
		public override void uj(byte[] peerKey) {
			peer = TlsMath.Num(peerKey);
			if (peer <= 1 || peer >= prime - 1) throw new ApiException(276, "Invalid Diffie-Hellman public key.");
		}
		protected override byte[] Agree() {
			if (publicKey.IsZero) K();
			return TlsMath.Bytes(BigInteger.ModPow(peer, privateKey, prime), Size());
		}
		public override int Bits() { return Size() * 8; }
	}

	/// <summary>A certificate's elliptic-curve or EdDSA key as the handshake uses it: fco is its curve
	/// (0 P-256, 1 P-384, 2 P-521, 3 Ed25519, 4 Ed448).</summary>
	internal class ServerKey {
		public int fco;
		public BigInteger[] Point;
		public BigInteger Scalar;
	}

	/// <summary>A peer certificate's key (the same view as ServerKey).</summary>
	internal sealed class CertificateWrapper : ServerKey {
		public static CertificateWrapper Of(CertificateHandle certificate) {
			PublicKeyInfo key = certificate == null || certificate.Entry() == null ? null : certificate.Entry().PublicKey();
			var w = new CertificateWrapper();
			EcPublicKey ec = key as EcPublicKey;
			EdPublicKey ed = key as EdPublicKey;
			if (ec != null) {
				EcCurve curve = EcCurve.ForOid(ec.CurveOid());
				w.fco = curve.Group - 23;
				w.Point = new[] { TlsMath.Num(ec.Point().X()), TlsMath.Num(ec.Point().Y()) };
				PrivateKeyInfo priv = certificate.Entry().PrivateKey;
				if (priv != null && priv.IsEc()) w.Scalar = TlsContext.EcScalar(priv);
			} else if (ed != null) {
				w.fco = ed.Curve().Id();
			} else throw new ApiException(276, "The certificate has no elliptic-curve key.");
			return w;
		}
	}
}
