/*
 * Supplies an AES algorithm object and the transforms it hands out. AesCipher keeps the mode,
 * padding and feedback settings. Each CreateEncryptor or CreateDecryptor call builds a new
 * transform from those settings and the given key and IV. Mode 7 goes to AesKeyWrapTransform, and
 * every other mode goes to AesEncryptTransform or AesDecryptTransform. Those two expand the key
 * once in their constructors with AesBlockCipher.ExpandKey. They then pass one block at a time,
 * held in their base class's buffer, to AesBlockCipher.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System.Security.Cryptography;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal class AesCipher : BlockCipherAlgorithm{
		/// <summary>
		/// Allowed keys are 128, 192 and 256 bits (128 to 256 in steps of 64), and the block is
		/// fixed at 128 bits. The defaults are a 256-bit key, CBC mode and no padding.
		/// </summary>
		public AesCipher() {
			this.LegalKeySizesValue=new KeySizes[]{new KeySizes(128,256,64)};
			this.LegalBlockSizesValue=new KeySizes[]{new KeySizes(128,128,0)};
			this.BlockSizeValue=128;
			this.FeedbackSizeValue=128;
			this.KeySizeValue=256;
			this.ModeValue=System.Security.Cryptography.CipherMode.CBC;
			this.PaddingValue=System.Security.Cryptography.PaddingMode.None;
		} 
		/// <summary>
		/// Key length follows the current KeySizeValue: 256 bits gives 32 random bytes and 128 bits
		/// gives 16.
		/// </summary>
		public override void GenerateKey() {
			this.SetKeyBytes(HashFactory.RandomBytes(KeySizeValue/8));
		} 
		public override void GenerateIV() {
			SetIVBytes(HashFactory.RandomBytes(BlockSizeValue/8));
		} 
		public override ICryptoTransform CreateDecryptor(byte[] key,byte[] iv) {
			// Mode 7 uses AesKeyWrapTransform, built from the key alone, so the IV is not passed.
			if (this.ModeValue==(System.Security.Cryptography.CipherMode)7) {
				return new AesKeyWrapTransform(key,false);
			} else {
				return new AesDecryptTransform(key,iv,this.ModeValue,this.PaddingValue,this.FeedbackSizeValue);
			}
		} 
		public override ICryptoTransform CreateEncryptor(byte[] key,byte[] iv) {
			if (this.ModeValue==(System.Security.Cryptography.CipherMode)7) {
				return new AesKeyWrapTransform(key,true);
			} else {
				return new AesEncryptTransform(key,iv,this.ModeValue,this.PaddingValue,this.FeedbackSizeValue);
			}
		} 
	}
	[ComVisible(false)]
	internal sealed class AesEncryptTransform : EncryptingBlockTransform{
		internal AesEncryptTransform(byte[] key,byte[] iv,System.Security.Cryptography.CipherMode mode,System.Security.Cryptography.PaddingMode padding,int feedbackSize) : base(iv,16,16,mode,padding,feedbackSize) {
			// ExpandKey fills roundKeys with the encryption schedule and returns the round count,
			// which replaces the initial 10; the second array is thrown away. The 64 words hold
			// the 60 that a 256-bit key needs.
			this.rounds=AesBlockCipher.ExpandKey(key,0,key.Length,this.roundKeys,new uint[64]);
			this.canTransformMultiple=true;
			this.canReuse=true;
		} 
		protected override void EncryptBlock() {
			AesBlockCipher.EncryptBlock(this.block,this.roundKeys,this.rounds);
		} 
		private uint[] roundKeys=new uint[64];
		private int rounds=10;
	}   
	[ComVisible(false)]
	internal sealed class AesDecryptTransform : DecryptingBlockTransform{
		internal AesDecryptTransform(byte[] key,byte[] iv,System.Security.Cryptography.CipherMode mode,System.Security.Cryptography.PaddingMode padding,int feedbackSize) : base(iv,16,16,mode,padding,feedbackSize) {
			// In CFB and OFB decryption reuses the encryptor's schedule and AesBlockCipher.EncryptBlock, since those
			// modes only run the cipher forward, and mode 6 is treated the same. Other modes take
			// the schedule from AesBlockCipher.ExpandKey's second array.
			if (this.mode==System.Security.Cryptography.CipherMode.CFB || this.mode==System.Security.Cryptography.CipherMode.OFB || this.mode==(System.Security.Cryptography.CipherMode)6) { 
				this.rounds=AesBlockCipher.ExpandKey(key,0,key.Length,this.roundKeys,new uint[64]); 
			} else { 
				this.rounds=AesBlockCipher.ExpandKey(key,0,key.Length,new uint[64],this.roundKeys); 
			}
			this.canTransformMultiple=true;
			this.canReuse=true; 
		}
		protected override void DecryptBlock() {
			// This must test the same modes as the constructor. roundKeys holds the encryption
			// schedule exactly when this branch is taken, so changing one test without the other
			// would pair a schedule with the wrong block routine.
			if (this.mode==System.Security.Cryptography.CipherMode.CFB || this.mode==System.Security.Cryptography.CipherMode.OFB || this.mode==(System.Security.Cryptography.CipherMode)6) { 
				AesBlockCipher.EncryptBlock(this.block,this.roundKeys,this.rounds); 
			} else { 
				AesBlockCipher.DecryptBlock(this.block,this.roundKeys,this.rounds); 
			}
		}
		private uint[] roundKeys=new uint[64];
		private int rounds=10;
	}
}
