using System;
using System.Numerics;

namespace CloudStorage {
	/// <summary>A key exchange of a TLS handshake (named group or server-sent DH parameters): our key pair, the peer's
	/// public key and the shared secret. CreateEcdh() makes an elliptic-curve one, CreateDh() a named finite-field one, CreateServerDh() one on
	/// parameters the server sends.</summary>
	internal abstract class HandshakeHashContext {
		protected int group;
		protected byte[] secret;
		public static HandshakeHashContext CreateEcdh() { return new EcdhKeyExchange(); }
		public static HandshakeHashContext CreateDh() { return new DhKeyExchange(); }
		public static HandshakeHashContext CreateServerDh() { return new DhKeyExchange(); }

		/// <summary>The group id.</summary>
		public int GetGroup() { return group; }
		/// <summary>Generates our key pair.</summary>
		public abstract void GenerateKeyPair();
		/// <summary>Our public key as the handshake sends it (GetKeyShare: TLS 1.3 key share and DH ClientKeyExchange; GetPublicKey: ServerKeyExchange and ECDH ClientKeyExchange).</summary>
		public abstract byte[] GetKeyShare();
		public abstract byte[] GetPublicKey();
		/// <summary>Takes the peer's public key.</summary>
		public abstract void SetPeerKey(byte[] peerKey);
		protected abstract byte[] Agree();
		/// <summary>Computes the shared secret (TLS 1.3) and returns it (GetSecret).</summary>
		public bool ComputeSecret() { secret = Agree(); return true; }
		public byte[] GetSecret() { return secret ?? (secret = Agree()); }
		/// <summary>The shared secret (the pre-master secret).</summary>
		public byte[] GetPreMasterSecret() { return GetSecret(); }
		/// <summary>The strength in bits.</summary>
		public abstract int Bits();

		// Finite-field parameters (prime p, generator r); other key exchanges have none.
		public virtual void SetPrime(byte[] prime) { throw new ApiException(276, "Not a finite-field key exchange."); }
		public virtual void SetGenerator(byte[] generator) { throw new ApiException(276, "Not a finite-field key exchange."); }
		public virtual byte[] GetPrime() { throw new ApiException(276, "Not a finite-field key exchange."); }
		public virtual byte[] GetGenerator() { throw new ApiException(276, "Not a finite-field key exchange."); }
		/// <summary>Sets up a finite-field exchange on a named group (256..260) or on the group of that many bits, with a new key pair.</summary>
		public virtual void UseNamedGroup(bool export, int groupOrBits, bool tls13) { throw new ApiException(276, "Not a finite-field key exchange."); }
	}

	/// <summary>The key-share view of a key exchange (TLS 1.3 ClientHello).</summary>
	internal abstract class KeyExchange : HandshakeHashContext {
		public static new KeyExchange CreateEcdh() { return new EcdhKeyExchange(); }
		public static new KeyExchange CreateServerDh() { return new DhKeyExchange(); }
	}

	/// <summary>An elliptic-curve group's setup: SelectGroup(group) chooses it, NewKeyPair() makes our key pair, UseStaticKey(key) takes a certificate's key.</summary>
	internal interface IKeyExchange {
		void SelectGroup(int group, bool generate);
		void NewKeyPair();
		void UseStaticKey(ServerKey key);
	}

	/// <summary>ECDH on secp256r1/384r1/521r1 (23, 24, 25) and X25519 (29).</summary>
	internal sealed class EcdhKeyExchange : KeyExchange, IKeyExchange {
		private EcCurve curve;
		private BigInteger privateKey;
		private BigInteger[] publicPoint, peerPoint;
		private byte[] xPrivate, xPublic, xPeer;

		/// <summary>The group of a certificate key's curve code (0 P-256, 1 P-384, 2 P-521).</summary>
		public static int GroupOfCurve(int curveCode) { return curveCode == 1 ? 24 : curveCode == 2 ? 25 : 23; }
		public void SelectGroup(int groupId, bool generate) {
			group = groupId;
			if (groupId != 29) curve = EcCurve.ForGroup(groupId);
			if (generate) NewKeyPair();
		}
		/// <summary>The group id (named curve).</summary>
		public int GetCurveGroup() { return group; }
		/// <summary>Takes the peer's static key from its certificate (fixed ECDH).</summary>
		public void UsePeerCertificate(CertificateWrapper certificate) {
			SelectGroup(GroupOfCurve(certificate.CurveCode), false);
			peerPoint = certificate.Point;
		}
		public void NewKeyPair() {
			if (group == 29) { xPrivate = HashFactory.RandomBytes(32); xPublic = X25519.Multiply(xPrivate, X25519.BasePoint); return; }
			if (curve == null) throw new ApiException(276, "Unsupported group for ECDH: " + group);
			privateKey = TlsMath.Random(curve.N);
			publicPoint = curve.Multiply(privateKey, curve.Gx, curve.Gy);
		}
		/// <summary>Takes our static key from our certificate (fixed ECDH).</summary>
		public void UseStaticKey(ServerKey key) {
			SelectGroup(GroupOfCurve(key.CurveCode), false);
			privateKey = key.Scalar;
			publicPoint = key.Point;
		}
		public override void GenerateKeyPair() { if (xPublic == null && publicPoint == null) NewKeyPair(); }
		public override byte[] GetPublicKey() { return group == 29 ? xPublic : curve.Encode(publicPoint); }
		public override byte[] GetKeyShare() { return GetPublicKey(); }
		public override void SetPeerKey(byte[] peerKey) {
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
		public override void SetPrime(byte[] p) { prime = TlsMath.Num(p); }
		public override void SetGenerator(byte[] g) { generator = TlsMath.Num(g); }
		public override byte[] GetPrime() { return TlsMath.Bytes(prime, 0); }
		public override byte[] GetGenerator() { return TlsMath.Bytes(generator, 0); }
		private int Size() { return TlsMath.Bytes(prime, 0).Length; }
		public override void UseNamedGroup(bool export, int groupOrBits, bool tls13) {
			int g = groupOrBits >= 256 && groupOrBits <= 260 ? groupOrBits : groupOrBits <= 2048 ? 256 : groupOrBits <= 3072 ? 257 : groupOrBits <= 4096 ? 258 : groupOrBits <= 6144 ? 259 : 260;
			group = g;
			prime = Ffdhe.Prime(g);
			generator = 2;
			padded = tls13;
			GenerateKeyPair();
		}
		public override void GenerateKeyPair() {
			privateKey = TlsMath.Random(BigInteger.Min(prime - 1, BigInteger.One << 512));
			publicKey = BigInteger.ModPow(generator, privateKey, prime);
		}
		public override byte[] GetKeyShare() { return TlsMath.Bytes(publicKey, Size()); }
		public override byte[] GetPublicKey() { return TlsMath.Bytes(publicKey, 0); }
		public override void SetPeerKey(byte[] peerKey) {
			peer = TlsMath.Num(peerKey);
			if (peer <= 1 || peer >= prime - 1) throw new ApiException(276, "Invalid Diffie-Hellman public key.");
		}
		protected override byte[] Agree() {
			if (publicKey.IsZero) GenerateKeyPair();
			return TlsMath.Bytes(BigInteger.ModPow(peer, privateKey, prime), Size());
		}
		public override int Bits() { return Size() * 8; }
	}

	/// <summary>A certificate's elliptic-curve or EdDSA key as the handshake uses it: CurveCode is its curve
	/// (0 P-256, 1 P-384, 2 P-521, 3 Ed25519, 4 Ed448).</summary>
	internal class ServerKey {
		public int CurveCode;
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
				w.CurveCode = curve.Group - 23;
				w.Point = new[] { TlsMath.Num(ec.Point().X()), TlsMath.Num(ec.Point().Y()) };
				PrivateKeyInfo priv = certificate.Entry().PrivateKey;
				if (priv != null && priv.IsEc()) w.Scalar = TlsContext.EcScalar(priv);
			} else if (ed != null) {
				w.CurveCode = ed.Curve().Id();
			} else throw new ApiException(276, "The certificate has no elliptic-curve key.");
			return w;
		}
	}
}
