using System;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// Key and IV from a password, as OpenSSL's EVP_BytesToKey makes them (EncryptionPasswordKDF 0): blocks of
	/// MD5(previous block + password + salt), each hashed again count-1 times, until key and IV are filled.
	/// </summary>
	internal sealed class KeyDerivation {
		private byte[] password = new byte[0];
		private byte[] salt = new byte[0];

		/// <summary>The password (raw chars, one byte each).</summary>
		public void SetPassword(string value) { password = TextFormat.RawBytes(value ?? ""); }
		/// <summary>An 8-byte salt (none by default).</summary>
		public void SetSalt(byte[] value) { salt = value ?? new byte[0]; }

		/// <summary>Fills key and iv; count is the number of MD5 rounds per block, salted adds the salt.</summary>
		public void Derive(int count, byte[] key, byte[] iv, bool salted) {
			int needed = key.Length + iv.Length;
			byte[] output = new byte[needed];
			byte[] previous = new byte[0];
			int filled = 0;
			using (MD5 md5 = MD5.Create()) {
				while (filled < needed) {
					byte[] input = new byte[previous.Length + password.Length + (salted ? salt.Length : 0)];
					Buffer.BlockCopy(previous, 0, input, 0, previous.Length);
					Buffer.BlockCopy(password, 0, input, previous.Length, password.Length);
					if (salted) Buffer.BlockCopy(salt, 0, input, previous.Length + password.Length, salt.Length);
					byte[] block = md5.ComputeHash(input);
					for (int round = 1; round < Math.Max(1, count); round++) block = md5.ComputeHash(block);
					int take = Math.Min(block.Length, needed - filled);
					Buffer.BlockCopy(block, 0, output, filled, take);
					filled += take;
					previous = block;
				}
			}
			Buffer.BlockCopy(output, 0, key, 0, key.Length);
			Buffer.BlockCopy(output, key.Length, iv, 0, iv.Length);
		}
	}
}
