/*
 * Implements AES and the usual block-cipher modes in managed code. BlockCipherAlgorithm stores the
 * key and IV and limits the mode number. BlockModeTransform drives ECB, CBC, CFB, OFB and a
 * counter mode, with padding, over a one-block Cipher/Forward pair. The encrypting and decrypting
 * subclasses bind that pair to EncryptBlock or DecryptBlock. AesBlockCipher supplies the key
 * schedule and single-block rounds, which AesKeyWrapTransform reuses for RFC 3394 key wrap. A
 * BlockModeTransform carries chaining state across TransformBlock calls and resets it only in
 * TransformFinalBlock, so each message must end with that call.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace CloudStorage {
	/// <summary>The managed block cipher base of AesCipher: key (SetKeyBytes) and IV (SetIVBytes) setters over SymmetricAlgorithm.</summary>
	internal abstract class BlockCipherAlgorithm : SymmetricAlgorithm {
		/// <summary>Sets the key.</summary>
		protected void SetKeyBytes(byte[] key) { KeyValue = key; KeySizeValue = key.Length * 8; }
		/// <summary>Sets the IV.</summary>
		protected void SetIVBytes(byte[] iv) { IVValue = iv; }
		/// <summary>The mode: the framework's modes, 6 (counter) and 7 (key wrap).</summary>
		public override CipherMode Mode {
			get { return ModeValue; }
			// Values 1 to 5 are the framework's CipherMode members; 6 and 7 lie outside the enum
			// and are accepted here by number.
			set { if ((int)value < 1 || (int)value > 7) throw new CryptographicException("Specified cipher mode is not valid for this algorithm."); ModeValue = value; }
		}
	}

	/// <summary>A block cipher transform in a mode (ECB, CBC, CFB, OFB, 6: CTR) with padding. block is the block the
	/// cipher works on in place; canTransformMultiple and canReuse are the multiple-block and reuse flags.</summary>
	internal abstract class BlockModeTransform : ICryptoTransform {
		protected internal readonly CipherMode mode;
		protected internal byte[] block;
		protected internal bool canTransformMultiple, canReuse;
		private readonly PaddingMode padding;
		/// <summary>
		/// unit is the number of bytes handled per step: the CFB feedback size in bytes (at least
		/// 1), otherwise the block size. For a 16-byte block, 8-bit CFB gives 1 and 128-bit CFB
		/// gives 16.
		/// </summary>
		private readonly int blockSize, unit;
		private readonly byte[] iv;
		/// <summary>
		/// register is the chaining value: the previous ciphertext in CBC, the shift register in
		/// CFB, the fed-back output in OFB, the counter in mode 6.
		/// </summary>
		private byte[] register;
		/// <summary>
		/// Counts the bytes of the current keystream block already used; equal to blockSize means a
		/// fresh block is due.
		/// </summary>
		private int keystreamUsed;
		private readonly bool encrypting;
		/// <summary>
		/// On padded decryption the last input block is kept here between calls, because only
		/// TransformFinalBlock can strip its padding.
		/// </summary>
		private byte[] held;

		protected BlockModeTransform(byte[] iv, int inputBlockSize, int outputBlockSize, CipherMode mode, PaddingMode padding, int feedbackSize, bool encrypting) {
			this.mode = mode;
			this.padding = padding;
			blockSize = inputBlockSize;
			this.encrypting = encrypting;
			unit = mode == CipherMode.CFB ? Math.Max(1, feedbackSize / 8) : blockSize;
			// The IV is kept so that Reset can restore the starting register after every message.
			this.iv = iv == null ? new byte[blockSize] : (byte[])iv.Clone();
			block = new byte[blockSize];
			Reset();
		}
		private void Reset() { register = (byte[])iv.Clone(); keystreamUsed = blockSize; held = null; }

		/// <summary>Runs the cipher on block in its own direction.</summary>
		protected abstract void Cipher();
		/// <summary>Runs the forward (encrypting) cipher on block.</summary>
		protected abstract void Forward();

		/// <summary>
		/// Both sizes report unit, so CFB with 8-bit feedback is fed one byte at a time.
		/// </summary>
		public int InputBlockSize { get { return unit; } }
		public int OutputBlockSize { get { return unit; } }
		public bool CanTransformMultipleBlocks { get { return canTransformMultiple; } }
		public bool CanReuseTransform { get { return canReuse; } }
		public void Dispose() { Array.Clear(block, 0, block.Length); }

		/// <summary>
		/// OFB and mode 6 are stream modes whose output is as long as the input, so padding is
		/// never added or removed for them.
		/// </summary>
		private bool Padded() { return padding != PaddingMode.None && mode != CipherMode.OFB && (int)mode != 6; }

		private void Process(byte[] input, int offset, int count, Stream output) {
			for (int i = 0; i < count;) {
				switch (mode) {
				case CipherMode.ECB:
				case CipherMode.CBC: {
					Array.Copy(input, offset + i, block, 0, blockSize);
					// In CBC decryption the ciphertext block becomes the next register, so it is
					// copied before Cipher overwrites block.
					byte[] saved = (byte[])block.Clone();
					// CBC encryption XORs the plaintext with the register before the cipher runs;
					// decryption XORs after it.
					if (mode == CipherMode.CBC && encrypting) for (int k = 0; k < blockSize; k++) block[k] ^= register[k];
					Cipher();
					if (mode == CipherMode.CBC) {
						if (encrypting) register = (byte[])block.Clone();
						else { for (int k = 0; k < blockSize; k++) block[k] ^= register[k]; register = saved; }
					}
					output.Write(block, 0, blockSize);
					i += blockSize;
					break;
				}
				case CipherMode.CFB: {
					// CFB runs the cipher forward on the register in both directions and XORs the
					// result with the data.
					Array.Copy(register, block, blockSize);
					Forward();
					byte[] outUnit = new byte[unit];
					// Bounded by count so that a short final unit only XORs the bytes present.
					for (int k = 0; k < unit && i + k < count; k++) outUnit[k] = (byte)(input[offset + i + k] ^ block[k]);
					// The register is always fed ciphertext: the output when encrypting, the input
					// when decrypting.
					byte[] cipherUnit = encrypting ? outUnit : Slice(input, offset + i, unit);
					// Shifts the register left by unit bytes and appends the ciphertext unit. With
					// a 16-byte block and a unit of 1, byte 0 drops out and the new byte lands at
					// 15.
					Array.Copy(register, unit, register, 0, blockSize - unit);
					Array.Copy(cipherUnit, 0, register, blockSize - unit, unit);
					int n = Math.Min(unit, count - i);
					output.Write(outUnit, 0, n);
					i += n;
					break;
				}
				default: { // OFB and CTR (6): a keystream from the register
					if (keystreamUsed == blockSize) {
						Array.Copy(register, block, blockSize);
						Forward();
						// OFB feeds the enciphered block back. Mode 6 instead increments the
						// register as a big-endian counter, carrying left while a byte wraps to 0,
						// so ...00 FF becomes ...01 00.
						if (mode == CipherMode.OFB) register = (byte[])block.Clone();
						else for (int k = blockSize - 1; k >= 0 && ++register[k] == 0; k--) { }
						keystreamUsed = 0;
					}
					output.WriteByte((byte)(input[offset + i] ^ block[keystreamUsed++]));
					i++;
					break;
				}
				}
			}
		}
		private static byte[] Slice(byte[] data, int offset, int count) {
			byte[] r = new byte[count];
			// Copies only what is left in data and leaves the rest zero, so a short final CFB unit
			// can be sliced.
			Array.Copy(data, offset, r, 0, Math.Min(count, data.Length - offset));
			return r;
		}

		public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset) {
			var ms = new MemoryStream();
			if (!encrypting && Padded()) {
				// The last block is held back: it may carry the padding.
				byte[] all = held == null ? Slice(inputBuffer, inputOffset, inputCount) : Concat(held, Slice(inputBuffer, inputOffset, inputCount));
				// Output lags input by one block. For example, 48 input bytes with nothing held
				// yield 32 output bytes, and the last 16 wait in held.
				held = Slice(all, all.Length - blockSize, blockSize);
				Process(all, 0, all.Length - blockSize, ms);
			} else Process(inputBuffer, inputOffset, inputCount, ms);
			byte[] r = ms.ToArray();
			Array.Copy(r, 0, outputBuffer, outputOffset, r.Length);
			// The return value is the number of bytes written, which can differ from inputCount.
			return r.Length;
		}

		public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount) {
			var ms = new MemoryStream();
			byte[] data = Slice(inputBuffer, inputOffset, inputCount);
			if (encrypting && Padded()) {
				// pad is always between 1 and blockSize: 5 bytes of data get 11 pad bytes, and 16
				// bytes get a whole extra 16-byte block.
				int pad = blockSize - data.Length % blockSize;
				byte[] p = new byte[pad];
				if (padding == PaddingMode.PKCS7) for (int k = 0; k < pad; k++) p[k] = (byte)pad;
				else if (padding == PaddingMode.ANSIX923) p[pad - 1] = (byte)pad;
				else if (padding == PaddingMode.ISO10126) { RandomNumberGenerator.Create().GetBytes(p); p[pad - 1] = (byte)pad; }
				else if (padding == PaddingMode.Zeros && data.Length % blockSize == 0) p = new byte[0];
				data = Concat(data, p);
			} else if (!encrypting && Padded() && held != null) data = Concat(held, data);
			// ECB and CBC only work on whole blocks; the other modes take any length.
			if ((mode == CipherMode.ECB || mode == CipherMode.CBC) && data.Length % blockSize != 0) throw new CryptographicException("The data length is not a multiple of the block size.");
			Process(data, 0, data.Length, ms);
			byte[] r = ms.ToArray();
			// The last byte gives the pad length. PKCS7 also checks every pad byte, while ANSIX923
			// and ISO10126 read only the last one. Zeros padding is left in place because its
			// length cannot be read back.
			if (!encrypting && Padded() && r.Length > 0 && padding != PaddingMode.Zeros) {
				int pad = r[r.Length - 1];
				if (pad < 1 || pad > blockSize) throw new CryptographicException("Invalid padding.");
				if (padding == PaddingMode.PKCS7) for (int k = r.Length - pad; k < r.Length; k++) if (r[k] != pad) throw new CryptographicException("Invalid padding.");
				r = Slice(r, 0, r.Length - pad);
			}
			// Resetting lets the same transform start a new message from the IV.
			Reset();
			return r;
		}
		private static byte[] Concat(byte[] a, byte[] b) { byte[] r = new byte[a.Length + b.Length]; Array.Copy(a, r, a.Length); Array.Copy(b, 0, r, a.Length, b.Length); return r; }
	}

	/// <summary>The encrypting transform base: EncryptBlock() enciphers block.</summary>
	internal abstract class EncryptingBlockTransform : BlockModeTransform {
		protected EncryptingBlockTransform(byte[] iv, int inputBlockSize, int outputBlockSize, CipherMode mode, PaddingMode padding, int feedbackSize)
			: base(iv, inputBlockSize, outputBlockSize, mode, padding, feedbackSize, true) { }
		protected abstract void EncryptBlock();
		protected override void Cipher() { EncryptBlock(); }
		protected override void Forward() { EncryptBlock(); }
	}

	/// <summary>The decrypting transform base: DecryptBlock() deciphers block (in CFB, OFB and CTR it runs the cipher forward).</summary>
	internal abstract class DecryptingBlockTransform : BlockModeTransform {
		protected DecryptingBlockTransform(byte[] iv, int inputBlockSize, int outputBlockSize, CipherMode mode, PaddingMode padding, int feedbackSize)
			: base(iv, inputBlockSize, outputBlockSize, mode, padding, feedbackSize, false) { }
		protected abstract void DecryptBlock();
		protected override void Cipher() { DecryptBlock(); }
		protected override void Forward() { DecryptBlock(); }
	}

	/// <summary>The AES block cipher (FIPS 197): key schedules (ExpandKey), and one block enciphered (EncryptBlock) or deciphered (DecryptBlock) in place.</summary>
	internal static class AesBlockCipher {
		private static readonly byte[] Sbox = new byte[256], InvSbox = new byte[256];
		/// <summary>
		/// p visits each nonzero byte once before it returns to 1, and q tracks the inverse of p.
		/// The S-box entry for p is an affine transform of q. Zero has no inverse, so its entries
		/// are set after the loop.
		/// </summary>
		static AesBlockCipher() {
			byte p = 1, q = 1;
			do {
				p = (byte)(p ^ (p << 1) ^ ((p & 0x80) != 0 ? 0x1b : 0));
				q ^= (byte)(q << 1); q ^= (byte)(q << 2); q ^= (byte)(q << 4);
				if ((q & 0x80) != 0) q ^= 0x09;
				byte x = (byte)(q ^ Rot(q, 1) ^ Rot(q, 2) ^ Rot(q, 3) ^ Rot(q, 4) ^ 0x63);
				Sbox[p] = x; InvSbox[x] = p;
			} while (p != 1);
			Sbox[0] = 0x63; InvSbox[0x63] = 0;
		}
		private static byte Rot(byte v, int s) { return (byte)((v << s) | (v >> (8 - s))); }
		/// <summary>
		/// Shift-and-add multiplication in the AES field; the loop ends once b has no bits left, at
		/// most eight passes.
		/// </summary>
		private static byte Mul(byte a, byte b) {
			byte r = 0;
			while (b != 0) { if ((b & 1) != 0) r ^= a; a = (byte)((a << 1) ^ ((a & 0x80) != 0 ? 0x1b : 0)); b >>= 1; }
			return r;
		}

		/// <summary>Expands key[offset, offset+length) into the encryption and decryption round keys (4 words a round); returns the rounds.</summary>
		public static int ExpandKey(byte[] key, int offset, int length, uint[] encKeys, uint[] decKeys) {
			int nk = length / 4;
			if (length != 16 && length != 24 && length != 32) throw new CryptographicException("Invalid AES key size.");
			// rounds is 10, 12 or 14 for 16-, 24- or 32-byte keys; a 16-byte key gives 44 words.
			int rounds = nk + 6, total = 4 * (rounds + 1);
			uint[] w = new uint[total];
			for (int i = 0; i < nk; i++) w[i] = (uint)(key[offset + 4 * i] << 24 | key[offset + 4 * i + 1] << 16 | key[offset + 4 * i + 2] << 8 | key[offset + 4 * i + 3]);
			uint rcon = 1;
			for (int i = nk; i < total; i++) {
				uint t = w[i - 1];
				// Every nk-th word is rotated, substituted and XORed with the round constant,
				// which is doubled in the field each time.
				if (i % nk == 0) { t = SubWord((t << 8) | (t >> 24)) ^ (rcon << 24); rcon = Mul((byte)rcon, 2); }
				else if (nk > 6 && i % nk == 4) t = SubWord(t);
				w[i] = w[i - nk] ^ t;
			}
			Array.Copy(w, encKeys, total);
			// Decryption keys are just the round keys in reverse order. That works because
			// DecryptBlock adds each key before InvMixColumns rather than after.
			for (int r = 0; r <= rounds; r++) Array.Copy(w, 4 * (rounds - r), decKeys, 4 * r, 4);
			return rounds;
		}
		private static uint SubWord(uint t) { return (uint)(Sbox[t >> 24] << 24 | Sbox[(t >> 16) & 255] << 16 | Sbox[(t >> 8) & 255] << 8 | Sbox[t & 255]); }
		private static void AddRoundKey(byte[] s, uint[] k, int r) {
			// The state is column-major: column c is s[4c..4c+3], loaded from the key word
			// big-endian.
			for (int c = 0; c < 4; c++) { uint w = k[4 * r + c]; s[4 * c] ^= (byte)(w >> 24); s[4 * c + 1] ^= (byte)(w >> 16); s[4 * c + 2] ^= (byte)(w >> 8); s[4 * c + 3] ^= (byte)w; }
		}

		/// <summary>Enciphers the 16-byte block in place.</summary>
		public static void EncryptBlock(byte[] s, uint[] keys, int rounds) {
			AddRoundKey(s, keys, 0);
			for (int r = 1; r <= rounds; r++) {
				for (int i = 0; i < 16; i++) s[i] = Sbox[s[i]];
				byte[] t = (byte[])s.Clone();
				// ShiftRows: row r of the state moves left by r columns. The final round skips
				// MixColumns.
				for (int c = 0; c < 4; c++) for (int row = 0; row < 4; row++) s[4 * c + row] = t[4 * ((c + row) % 4) + row];
				if (r != rounds) for (int c = 0; c < 4; c++) {
					byte a0 = s[4 * c], a1 = s[4 * c + 1], a2 = s[4 * c + 2], a3 = s[4 * c + 3];
					s[4 * c] = (byte)(Mul(a0, 2) ^ Mul(a1, 3) ^ a2 ^ a3);
					s[4 * c + 1] = (byte)(a0 ^ Mul(a1, 2) ^ Mul(a2, 3) ^ a3);
					s[4 * c + 2] = (byte)(a0 ^ a1 ^ Mul(a2, 2) ^ Mul(a3, 3));
					s[4 * c + 3] = (byte)(Mul(a0, 3) ^ a1 ^ a2 ^ Mul(a3, 2));
				}
				AddRoundKey(s, keys, r);
			}
		}

		/// <summary>Deciphers the 16-byte block in place with the decryption round keys (the encryption keys in reverse round order).</summary>
		public static void DecryptBlock(byte[] s, uint[] keys, int rounds) {
			AddRoundKey(s, keys, 0);
			for (int r = 1; r <= rounds; r++) {
				byte[] t = (byte[])s.Clone();
				// Inverse ShiftRows: the same index mapping as in EncryptBlock, with source and
				// destination swapped.
				for (int c = 0; c < 4; c++) for (int row = 0; row < 4; row++) s[4 * ((c + row) % 4) + row] = t[4 * c + row];
				for (int i = 0; i < 16; i++) s[i] = InvSbox[s[i]];
				AddRoundKey(s, keys, r);
				if (r != rounds) for (int c = 0; c < 4; c++) {
					byte a0 = s[4 * c], a1 = s[4 * c + 1], a2 = s[4 * c + 2], a3 = s[4 * c + 3];
					s[4 * c] = (byte)(Mul(a0, 14) ^ Mul(a1, 11) ^ Mul(a2, 13) ^ Mul(a3, 9));
					s[4 * c + 1] = (byte)(Mul(a0, 9) ^ Mul(a1, 14) ^ Mul(a2, 11) ^ Mul(a3, 13));
					s[4 * c + 2] = (byte)(Mul(a0, 13) ^ Mul(a1, 9) ^ Mul(a2, 14) ^ Mul(a3, 11));
					s[4 * c + 3] = (byte)(Mul(a0, 11) ^ Mul(a1, 13) ^ Mul(a2, 9) ^ Mul(a3, 14));
				}
			}
		}
	}

	/// <summary>AES key wrap (RFC 3394), AesCipher's mode 7: wraps (encrypt) or unwraps a key with the key-encryption key.</summary>
	internal sealed class AesKeyWrapTransform : ICryptoTransform {
		/// <summary>
		/// 64 words cover the 60 that a 32-byte key needs.
		/// </summary>
		private readonly uint[] encKeys = new uint[64], decKeys = new uint[64];
		private readonly int rounds;
		private readonly bool wrap;
		public AesKeyWrapTransform(byte[] key, bool encrypt) { rounds = AesBlockCipher.ExpandKey(key, 0, key.Length, encKeys, decKeys); wrap = encrypt; }
		public int InputBlockSize { get { return 8; } }
		public int OutputBlockSize { get { return 8; } }
		public bool CanTransformMultipleBlocks { get { return false; } }
		public bool CanReuseTransform { get { return true; } }
		public void Dispose() { }
		public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset) {
			// Delegates to TransformFinalBlock, so each call wraps or unwraps one whole key on its
			// own.
			byte[] r = TransformFinalBlock(inputBuffer, inputOffset, inputCount);
			Array.Copy(r, 0, outputBuffer, outputOffset, r.Length);
			return r.Length;
		}
		public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount) {
			// Input must be whole 8-byte blocks: at least two to wrap, and at least three to
			// unwrap (the check value plus two).
			if (inputCount % 8 != 0 || inputCount < (wrap ? 16 : 24)) throw new CryptographicException("Invalid key wrap data length.");
			int n = wrap ? inputCount / 8 : inputCount / 8 - 1;
			byte[] a = new byte[8];
			byte[][] r = new byte[n][];
			byte[] b = new byte[16];
			if (wrap) {
				for (int i = 0; i < 8; i++) a[i] = 0xA6;
				for (int i = 0; i < n; i++) { r[i] = new byte[8]; Array.Copy(inputBuffer, inputOffset + 8 * i, r[i], 0, 8); }
				for (int j = 0; j < 6; j++) for (int i = 0; i < n; i++) {
					Array.Copy(a, b, 8); Array.Copy(r[i], 0, b, 8, 8);
					AesBlockCipher.EncryptBlock(b, encKeys, rounds);
					// t runs from 1 to 6n and is XORed big-endian into A; for n = 2, pass j = 0
					// uses 1 and 2, and pass j = 5 uses 11 and 12.
					long t = (long)n * j + i + 1;
					Array.Copy(b, a, 8);
					for (int k = 0; k < 8; k++) a[7 - k] ^= (byte)(t >> (8 * k));
					Array.Copy(b, 8, r[i], 0, 8);
				}
				byte[] outData = new byte[8 * (n + 1)];
				Array.Copy(a, outData, 8);
				for (int i = 0; i < n; i++) Array.Copy(r[i], 0, outData, 8 * (i + 1), 8);
				return outData;
			}
			Array.Copy(inputBuffer, inputOffset, a, 0, 8);
			for (int i = 0; i < n; i++) { r[i] = new byte[8]; Array.Copy(inputBuffer, inputOffset + 8 * (i + 1), r[i], 0, 8); }
			// Unwrapping replays the same steps backwards with the same t values, removing t
			// before each decryption.
			for (int j = 5; j >= 0; j--) for (int i = n - 1; i >= 0; i--) {
				long t = (long)n * j + i + 1;
				for (int k = 0; k < 8; k++) a[7 - k] ^= (byte)(t >> (8 * k));
				Array.Copy(a, b, 8); Array.Copy(r[i], 0, b, 8, 8);
				AesBlockCipher.DecryptBlock(b, decKeys, rounds);
				Array.Copy(b, a, 8);
				Array.Copy(b, 8, r[i], 0, 8);
			}
			// After unwrapping, A must equal the initial value set when wrapping; anything else
			// means a wrong key or altered data.
			for (int i = 0; i < 8; i++) if (a[i] != 0xA6) throw new CryptographicException("Key unwrap integrity check failed.");
			byte[] plain = new byte[8 * n];
			for (int i = 0; i < n; i++) Array.Copy(r[i], 0, plain, 8 * i, 8);
			return plain;
		}
	}
}
