/*
 * Builds the tokens of an NTLM exchange as base64. D picks the message: the negotiate message when
 * there is no challenge, or else the NTLMv2 authenticate message for the server's challenge. Each
 * call overwrites authInfo with the step it took, and GetNtlmInfo reads that back for the log.
 * NtlmAuthenticate reads the challenge and hashes the password with the managed Md4 and HMACMD5.
 * It lays out the answer with the little-endian writers below.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	// The NTLM and Negotiate tokens of HTTP and proxy authentication (HttpRequestSender's schemes 4 and 5).
	// Negotiate without Kerberos falls back to NTLM, whose messages it carries as they are.
	internal partial class ChatSession {
		/// <summary>
		/// The next token (base64) of an NTLM or Negotiate exchange for user ("DOMAIN\user" or "user@domain") and
		/// password: without a challenge the negotiate message, else the NTLMv2 answer to the server's challenge
		/// message (base64). target is the service principal or host; it goes into the log only.
		/// </summary>
		internal string D(string scheme, string user, string password, string target, string challenge) {
			// A null or empty challenge means the first leg, so user and password are not read at
			// all.
			if (string.IsNullOrEmpty(challenge)) {
				authInfo = scheme + ": negotiate message for " + target + ".";
				return Convert.ToBase64String(NtlmNegotiate());
			}
			string domain = "";
			user = user ?? "";
			int slash = user.IndexOf('\\');
			int at = user.IndexOf('@');
			// A backslash wins over '@': "DOM\bob@x" gives domain "DOM" and user "bob@x", while
			// "bob@corp" gives domain "corp" and user "bob". A name with neither keeps an empty
			// domain.
			if (slash >= 0) {
				domain = user.Substring(0, slash);
				user = user.Substring(slash + 1);
			}
			else if (at >= 0) {
				domain = user.Substring(at + 1);
				user = user.Substring(0, at);
			}
			authInfo = scheme + ": authenticating as " + (domain.Length > 0 ? domain + "\\" : "") + user + " to " + target + ".";
			// Convert.FromBase64String throws a FormatException on a challenge that is not valid
			// base64. A null password is hashed as the empty string.
			return Convert.ToBase64String(NtlmAuthenticate(Convert.FromBase64String(challenge), domain, user, password ?? ""));
		}

		private string authInfo = "";
		/// <summary>The last NTLM/Negotiate step, for the log.</summary>
		internal string GetNtlmInfo() { return authInfo; }

		// Unicode, request target, NTLM, always sign, extended session security, 128 and 56 bit.
		private const uint NtlmFlags = 0x00000001 | 0x00000004 | 0x00000200 | 0x00008000 | 0x00080000 | 0x20000000 | 0x80000000;

		private static byte[] NtlmNegotiate() {
			byte[] message = new byte[32];
			NtlmHeader(message, 1);
			WriteUInt32(message, 12, NtlmFlags);
			return message;
		}

		private static byte[] NtlmAuthenticate(byte[] challenge, string domain, string user, string password) {
			// A challenge must have at least 32 bytes, the seven-byte signature at the start and
			// message type 2 at offset 8. Anything else throws ApiException 202.
			if (challenge.Length < 32 || Encoding.ASCII.GetString(challenge, 0, 7) != "NTLMSSP" || BitConverter.ToUInt32(challenge, 8) != 2)
				throw new ApiException(202, "Invalid NTLM challenge.");
			byte[] serverChallenge = new byte[8];
			Buffer.BlockCopy(challenge, 24, serverChallenge, 0, 8);
			byte[] targetInfo = new byte[0];
			// The target info buffer is described by its length at 40 and offset at 44. It is
			// copied only when the message reaches 48 bytes and the buffer lies inside the
			// message; otherwise the blob carries none.
			if (challenge.Length >= 48) {
				int length = BitConverter.ToUInt16(challenge, 40);
				int offset = (int)BitConverter.ToUInt32(challenge, 44);
				if (length > 0 && offset + length <= challenge.Length) {
					targetInfo = new byte[length];
					Buffer.BlockCopy(challenge, offset, targetInfo, 0, length);
				}
			}
			byte[] ntHash = Md4(Encoding.Unicode.GetBytes(password));
			byte[] ntowf;
			// Only the user name is upper-cased before it joins the domain, and the domain goes in
			// as typed.
			using (HMACMD5 hmac = new HMACMD5(ntHash)) ntowf = hmac.ComputeHash(Encoding.Unicode.GetBytes(user.ToUpperInvariant() + domain));
			byte[] clientChallenge = new byte[8];
			using (RandomNumberGenerator random = RandomNumberGenerator.Create()) random.GetBytes(clientChallenge);
			// Blob layout: bytes 0 and 1 set to 1, the UTC FILETIME at 8, the client challenge at
			// 16, target info from 28, then 4 zero bytes. With 10 bytes of target info it is 28 +
			// 10 + 4 = 42 bytes.
			byte[] blob = new byte[28 + targetInfo.Length + 4];
			blob[0] = 1;
			blob[1] = 1;
			Buffer.BlockCopy(BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc()), 0, blob, 8, 8);
			Buffer.BlockCopy(clientChallenge, 0, blob, 16, 8);
			Buffer.BlockCopy(targetInfo, 0, blob, 28, targetInfo.Length);
			byte[] ntResponse, lmResponse;
			using (HMACMD5 hmac = new HMACMD5(ntowf)) {
				// The NT response is this 16-byte proof followed by the blob. The LM response is a
				// second HMAC over both challenges plus the client challenge, 24 bytes in all.
				byte[] proof = hmac.ComputeHash(Concat(serverChallenge, blob));
				ntResponse = Concat(proof, blob);
				lmResponse = Concat(hmac.ComputeHash(Concat(serverChallenge, clientChallenge)), clientChallenge);
			}
			byte[] domainBytes = Encoding.Unicode.GetBytes(domain);
			byte[] userBytes = Encoding.Unicode.GetBytes(user);
			byte[] hostBytes = Encoding.Unicode.GetBytes(Environment.MachineName);
			byte[][] fields = { lmResponse, ntResponse, domainBytes, userBytes, hostBytes, new byte[0] };
			// The 64-byte header is the 12 bytes of signature and type, six 8-byte field
			// descriptors ending at 60, and the flags at 60. The payload starts right after, in
			// field order.
			int total = 64;
			foreach (byte[] field in fields) total += field.Length;
			byte[] message = new byte[total];
			NtlmHeader(message, 3);
			int position = 64;
			for (int index = 0; index < fields.Length; index++) {
				// Descriptor i holds length, length again, then offset; the domain (i = 2) sits at
				// 28.
				int at = 12 + index * 8;
				WriteUInt16(message, at, fields[index].Length);
				WriteUInt16(message, at + 2, fields[index].Length);
				WriteUInt32(message, at + 4, (uint)position);
				Buffer.BlockCopy(fields[index], 0, message, position, fields[index].Length);
				position += fields[index].Length;
			}
			WriteUInt32(message, 60, NtlmFlags);
			return message;
		}

		private static void NtlmHeader(byte[] message, uint type) {
			// The eighth byte of the signature stays zero only because each caller passes a
			// freshly allocated array.
			Encoding.ASCII.GetBytes("NTLMSSP").CopyTo(message, 0);
			WriteUInt32(message, 8, type);
		}

		private static void WriteUInt16(byte[] data, int offset, int value) {
			data[offset] = (byte)value;
			data[offset + 1] = (byte)(value >> 8);
		}

		private static void WriteUInt32(byte[] data, int offset, uint value) {
			for (int index = 0; index < 4; index++) data[offset + index] = (byte)(value >> (8 * index));
		}

		private static byte[] Concat(byte[] first, byte[] second) {
			byte[] result = new byte[first.Length + second.Length];
			Buffer.BlockCopy(first, 0, result, 0, first.Length);
			Buffer.BlockCopy(second, 0, result, first.Length, second.Length);
			return result;
		}

		/// <summary>MD4 (RFC 1320), the NT hash of the password; .NET has no MD4.</summary>
		private static byte[] Md4(byte[] input) {
			// Room for the 0x80 byte and the 8-byte bit length, rounded to 64: 3 bytes pad to 64,
			// 55 to 64, 56 to 128.
			int padded = ((input.Length + 8) / 64 + 1) * 64;
			byte[] data = new byte[padded];
			Buffer.BlockCopy(input, 0, data, 0, input.Length);
			data[input.Length] = 0x80;
			ulong bits = (ulong)input.Length * 8;
			for (int index = 0; index < 8; index++) data[padded - 8 + index] = (byte)(bits >> (8 * index));
			uint a = 0x67452301, b = 0xefcdab89, c = 0x98badcfe, d = 0x10325476;
			uint[] x = new uint[16];
			for (int block = 0; block < padded; block += 64) {
				for (int index = 0; index < 16; index++) x[index] = BitConverter.ToUInt32(data, block + index * 4);
				uint aa = a, bb = b, cc = c, dd = d;
				int[] s1 = { 3, 7, 11, 19 }, s2 = { 3, 5, 9, 13 }, s3 = { 3, 9, 11, 15 };
				int[] order3 = { 0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15 };
				for (int i = 0; i < 16; i++) {
					uint f = (b & c) | (~b & d);
					uint t = Rotate(a + f + x[i], s1[i % 4]);
					a = d; d = c; c = b; b = t;
				}
				for (int i = 0; i < 16; i++) {
					uint g = (b & c) | (b & d) | (c & d);
					// Round 2 reads x by columns: i = 1 uses x[4], i = 4 uses x[1].
					uint t = Rotate(a + g + x[(i % 4) * 4 + i / 4] + 0x5a827999, s2[i % 4]);
					a = d; d = c; c = b; b = t;
				}
				for (int i = 0; i < 16; i++) {
					uint h = b ^ c ^ d;
					uint t = Rotate(a + h + x[order3[i]] + 0x6ed9eba1, s3[i % 4]);
					a = d; d = c; c = b; b = t;
				}
				a += aa; b += bb; c += cc; d += dd;
			}
			byte[] digest = new byte[16];
			WriteUInt32(digest, 0, a);
			WriteUInt32(digest, 4, b);
			WriteUInt32(digest, 8, c);
			WriteUInt32(digest, 12, d);
			return digest;
		}

		/// <summary>
		/// Shifts here are 3 to 19, never 0 or 32.
		/// </summary>
		private static uint Rotate(uint value, int shift) { return (value << shift) | (value >> (32 - shift)); }
	}
}
