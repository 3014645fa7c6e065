namespace CloudStorage
{
	internal sealed partial class CodecOptions : IConnectionSettings
	{
		// The tables are shared by every instance, so they are built once: rebuilding them for each new
		// instance cleared them under decoders running on other threads.
		static CodecOptions()
		{
			InitializeTables();
		}

		internal static void InitializeTables()
		{
			const string base64Chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
			const string base32Chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567";
			const string base32HexChars = "0123456789ABCDEFGHIJKLMNOPQRSTUV";

			for (int i = 0; i < base64Chars.Length; i++)
			{
				base64Alphabet[i] = base64Chars[i];
			}

			// 'z' is the highest Base64 character, so clearing up to it covers every entry set
			// below.
			for (int i = 0; i <= 'z'; i++)
			{
				base64Decode[i] = -1;
			}
			for (int i = 0; i < base64Chars.Length; i++)
			{
				base64Decode[base64Chars[i]] = (sbyte)i;
			}
			// 99 marks padding, so decoders can tell it apart from -1, which flags bytes outside
			// the alphabet.
			base64Decode['='] = 99;

			for (int i = 0; i < base32Chars.Length; i++)
			{
				base32Alphabet[i] = base32Chars[i];
				// The hex alphabet starts at offset 32; index 42 holds 'A'.
				base32Alphabet[base32Chars.Length + i] = base32HexChars[i];
			}

			// The first 128 entries decode the standard alphabet, the next 128 the hex alphabet.
			for (int i = 0; i < 256; i++)
			{
				base32Decode[i] = -1;
			}
			for (int i = 0; i < base32Chars.Length; i++)
			{
				base32Decode[base32Chars[i]] = (sbyte)i;
				base32Decode[128 + base32HexChars[i]] = (sbyte)i;
			}
			base32Decode['='] = 99;
			base32Decode[128 + '='] = 99;
		}
	}
}
