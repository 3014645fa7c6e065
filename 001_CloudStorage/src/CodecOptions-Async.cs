/*
 * Implements the asynchronous stream codecs of a partial class: Base64 and Base32 decoding, Base32
 * encoding, URL percent encoding and decoding, ISO-2022-JP conversion in both directions, and
 * uuencoding. Each method pulls bytes from a ByteStream named Input, or a given source, and writes
 * the transformed bytes to Output or a given sink. Most of them call UpdateProgress after each
 * read. The URL-decode and ISO-2022-JP methods first gather the whole input in a ByteBuffer3 and
 * convert it in one pass at the end; the others work in fixed-size groups or buffers.
 */
using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal sealed partial class CodecOptions : IConnectionSettings
	{
		private async Task FlushAsync()
		{
			await ProcessAsync(Input, Output, false);
		}

		/// <summary>
		/// Assembles four 6-bit values per quad and writes one to three bytes per quad. When Final
		/// is false, a partial quad at end of input is dropped and no padding is made. Example:
		/// values 19, 22, 4 plus one pad give DecodedCount 2, writing (19&lt;&lt;2 | 22&gt;&gt;4) =
		/// 77, then ((22&lt;&lt;4 | 4&gt;&gt;2) &amp; 255) = 97.
		/// </summary>
		private async Task Base64DecodeAsync(ByteStream Source, ByteStream Sink, bool Final)
		{
			sbyte[] Quad = new sbyte[4];
			byte[] InputBuffer = new byte[65536];
			int InputIndex = 0;
			int InputCount = 0;
			while (true)
			{
				int QuadFill = 0;
				while (QuadFill < 4)
				{
					if (InputIndex >= InputCount)
					{
						InputIndex = 0;
						int ReadCount = await Source.ReadAsync(InputBuffer);
						InputCount = ReadCount;
					}
					// Progress is reported only when decoding the class's own Input into Output,
					// not for other stream pairs.
					if (ReferenceEquals(Source, Input) && ReferenceEquals(Sink, Output))
						UpdateProgress();
					if (InputCount <= 0)
					{
						if (!Final || QuadFill == 0)
							return;
						// The value 99 marks a missing position; the count of bytes written later
						// depends only on whether Quad[2] and Quad[3] hold it.
						while (QuadFill < 4)
							Quad[QuadFill++] = 99;
						break;
					}
					int CurrentValue = InputBuffer[InputIndex++];
					if (CurrentValue < Base64DecodeLimit && Base64DecodeTable[CurrentValue] >= 0)
					{
						Quad[QuadFill++] = Base64DecodeTable[CurrentValue];
					}
					else if (Final && (CurrentValue == 45 || CurrentValue == 95))
					{
						if (CurrentValue == 45)
							Quad[QuadFill++] = 62;
						else
							Quad[QuadFill++] = 63;
					}
					else if (IsStrict() && CurrentValue != 13 && CurrentValue != 10 && CurrentValue != 32 && CurrentValue != 9)
					{
						throw new ApiException(26, "Invalid character in base64 data.");
					}
				}
				int DecodedCount = Quad[3] == 99 ? (Quad[2] == 99 ? 1 : 2) : 3;
				switch (DecodedCount)
				{
					case 1:
						Sink.Write((Quad[0] << 2 | Quad[1] >> 4) & 255);
						break;
					case 2:
						Sink.Write((Quad[0] << 2 | Quad[1] >> 4) & 255);
						Sink.Write((Quad[1] << 4 | Quad[2] >> 2) & 255);
						break;
					case 3:
						Sink.Write((Quad[0] << 2 | Quad[1] >> 4) & 255);
						Sink.Write((Quad[1] << 4 | Quad[2] >> 2) & 255);
						Sink.Write((Quad[2] << 6 | (byte)Quad[3]) & 255);
						break;
				}
				if (InputCount < 0)
					return;
			}
		}

		/// <summary>
		/// Reads up to five bytes per step and writes eight characters, padding with '=' for short
		/// groups. For example, one byte 0xFF yields indexes 31 and 28 followed by six '='. The
		/// Base32Hex variant shifts every index by 32 into the second half of EncodeAlphabet.
		/// </summary>
		private async Task Base32EncodeAsync()
		{
			byte[] Group = new byte[5];
			int AlphabetOffset = UseBase32Hex() ? 32 : 0;
			while (true)
			{
				int ReadCount = await Input.ReadAsync(Group);
				UpdateProgress();
				switch (ReadCount)
				{
					case -1:
						return;
					case 1:
						Output.Write(EncodeAlphabet[(Group[0] >> 3 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[0] << 2 & 28) + AlphabetOffset]);
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						break;
					case 2:
						Output.Write(EncodeAlphabet[(Group[0] >> 3 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[0] << 2 & 28) + (Group[1] >> 6 & 3) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] >> 1 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] << 4 & 16) + AlphabetOffset]);
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						break;
					case 3:
						Output.Write(EncodeAlphabet[(Group[0] >> 3 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[0] << 2 & 28) + (Group[1] >> 6 & 3) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] >> 1 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] << 4 & 16) + (Group[2] >> 4 & 15) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[2] << 1 & 30) + AlphabetOffset]);
						Output.Write('=');
						Output.Write('=');
						Output.Write('=');
						break;
					case 4:
						Output.Write(EncodeAlphabet[(Group[0] >> 3 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[0] << 2 & 28) + (Group[1] >> 6 & 3) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] >> 1 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] << 4 & 16) + (Group[2] >> 4 & 15) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[2] << 1 & 30) + (Group[3] >> 7 & 1) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[3] >> 2 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[3] << 3 & 24) + AlphabetOffset]);
						Output.Write('=');
						break;
					case 5:
						Output.Write(EncodeAlphabet[(Group[0] >> 3 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[0] << 2 & 28) + (Group[1] >> 6 & 3) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] >> 1 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[1] << 4 & 16) + (Group[2] >> 4 & 15) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[2] << 1 & 30) + (Group[3] >> 7 & 1) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[3] >> 2 & 31) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[3] << 3 & 24) + (Group[4] >> 5 & 7) + AlphabetOffset]);
						Output.Write(EncodeAlphabet[(Group[4] & 31) + AlphabetOffset]);
						break;
				}
			}
		}

		/// <summary>
		/// Collects eight 5-bit values per group and writes as many bytes as the count of real,
		/// unpadded values allows. Input bytes whose table entry is negative are skipped without
		/// error. The hex alphabet is looked up in the table half starting at 128.
		/// </summary>
		private async Task Base32DecodeAsync()
		{
			sbyte[] Group = new sbyte[8];
			int AlphabetOffset = UseBase32Hex() ? 128 : 0;
			byte[] InputBuffer = new byte[65536];
			int InputIndex = 0;
			int InputCount = 0;
			while (true)
			{
				int GroupFill = 0;
				while (GroupFill < 8)
				{
					if (InputIndex >= InputCount)
					{
						InputIndex = 0;
						int ReadCount = await Input.ReadAsync(InputBuffer);
						InputCount = ReadCount;
					}
					UpdateProgress();
					// A group cut short by end of input is filled with 99 so its bytes are still written.
					if (InputCount <= 0)
					{
						if (GroupFill == 0)
							return;
						while (GroupFill < 8)
							Group[GroupFill++] = 99;
						break;
					}
					int CurrentValue = InputBuffer[InputIndex++];
					if (CurrentValue < Base32TableSize / 2 && Base32DecodeTable[CurrentValue + AlphabetOffset] >= 0)
						Group[GroupFill++] = Base32DecodeTable[AlphabetOffset + CurrentValue];
				}
				// Trailing 99 markers are counted off. For example, four real values and four
				// markers give GroupLength 4, so two bytes are written. Lengths 1, 3 and 6 match
				// no case and write nothing.
				int GroupLength = 8;
				while (Group[GroupLength - 1] == 99)
					GroupLength--;
				switch (GroupLength)
				{
					case 2:
						Output.Write((Group[0] << 3 | Group[1] >> 2) & 255);
						break;
					case 4:
						Output.Write((Group[0] << 3 | Group[1] >> 2) & 255);
						Output.Write((Group[1] << 6 | Group[2] << 1 | Group[3] >> 4) & 255);
						break;
					case 5:
						Output.Write((Group[0] << 3 | Group[1] >> 2) & 255);
						Output.Write((Group[1] << 6 | Group[2] << 1 | Group[3] >> 4) & 255);
						Output.Write((Group[3] << 4 | Group[4] >> 1) & 255);
						break;
					case 7:
						Output.Write((Group[0] << 3 | Group[1] >> 2) & 255);
						Output.Write((Group[1] << 6 | Group[2] << 1 | Group[3] >> 4) & 255);
						Output.Write((Group[3] << 4 | Group[4] >> 1) & 255);
						Output.Write((Group[4] << 7 | Group[5] << 2 | Group[6] >> 3) & 255);
						break;
					case 8:
						Output.Write((Group[0] << 3 | Group[1] >> 2) & 255);
						Output.Write((Group[1] << 6 | Group[2] << 1 | Group[3] >> 4) & 255);
						Output.Write((Group[3] << 4 | Group[4] >> 1) & 255);
						Output.Write((Group[4] << 7 | Group[5] << 2 | Group[6] >> 3) & 255);
						Output.Write((Group[6] << 5 | (byte)Group[7]) & 255);
						break;
				}
				if (InputCount <= 0)
					return;
			}
		}

		/// <summary>
		/// Builds a per-call copy of the safe-character table, indexed from space (32), and widens
		/// it with ExtraSafeChars. Extra characters outside 32..127 are ignored.
		/// </summary>
		private async Task UrlEncodeAsync()
		{
			bool[] SafeTable = new bool[UrlSafeChars.Length];
			Array.Copy(UrlSafeChars, 0, SafeTable, 0, SafeTable.Length);
			for (int Index = 0; Index < ExtraSafeChars.Length; Index++)
			{
				char CurrentChar = ExtraSafeChars[Index];
				if (CurrentChar >= ' ' && CurrentChar < 128)
					SafeTable[CurrentChar - 32] = true;
			}
			char[] HexDigits = UpperCaseHex ? UpperHexDigits : LowerHexDigits;
			byte[] Buffer = new byte[4096];
			byte[] EscapeBuffer = new byte[3];
			// Byte 37 is '%', so each escape is '%' plus two hex digits; for example, byte 0x2F
			// with UpperCaseHex gives "%2F".
			EscapeBuffer[0] = 37;
			while (true)
			{
				int ReadResult = await Input.ReadAsync(Buffer, 0, Buffer.Length);
				int BufferCount = ReadResult;
				if (BufferCount <= 0)
					break;
				for (int BufferIndex = 0; BufferIndex < BufferCount; BufferIndex++)
				{
					byte CurrentByte = Buffer[BufferIndex];
					if (CurrentByte >= 32 && CurrentByte < 128 && SafeTable[CurrentByte - 32])
					{
						Output.Write(CurrentByte);
					}
					else
					{
						EscapeBuffer[1] = (byte)HexDigits[CurrentByte >> 4 & 15];
						EscapeBuffer[2] = (byte)HexDigits[CurrentByte & 15];
						await Output.WriteAsync(EscapeBuffer, 0, 3);
					}
				}
				UpdateProgress();
			}
		}

		/// <summary>
		/// Buffers the whole input before decoding, because an escape's hex digits may be split
		/// across reads.
		/// </summary>
		private async Task UrlDecodeAsync()
		{
			ByteBuffer3 Converter = new ByteBuffer3();
			byte[] Buffer = new byte[1000];
			int ByteCount;
			while ((ByteCount = await Input.ReadAsync(Buffer)) != -1)
			{
				UpdateProgress();
				Converter.Append(Buffer, 0, ByteCount);
			}
			string Text = StringUtil2.GetRawString(Converter.ToArray());
			for (int Position = 0; Position < Text.Length; Position++)
			{
				char Current = Text[Position];
				int Code = Current;
				if (Current == '%')
				{
					try
					{
						// On success the two hex digits are consumed; for example, "%41" writes 65
						// and moves Position past "41".
						Code = int.Parse(Text.Substring(Position + 1, 2), NumberStyles.HexNumber);
						Position += 2;
					}
					catch (Exception)
					{
						// a malformed escape is written as it stands
					}
				}
				else if (Current == '+')
				{
					Code = 32;
				}
				Output.Write(Code);
			}
		}

		/// <summary>
		/// The whole input is buffered first, since the text conversion works on the complete
		/// string rather than on chunks.
		/// </summary>
		private async Task ToIso2022JpAsync()
		{
			ByteBuffer3 Converter = new ByteBuffer3();
			byte[] Buffer = new byte[1000];
			int ReadCount;
			while ((ReadCount = await Input.ReadAsync(Buffer)) != -1)
			{
				UpdateProgress();
				Converter.Append(Buffer, 0, ReadCount);
			}
			Output.Write(StringUtil2.GetEncodedBytes(StringUtil2.GetString(Converter.ToArray()), "ISO-2022-JP"));
		}

		private async Task FromIso2022JpAsync()
		{
			ByteBuffer3 Converter = new ByteBuffer3();
			byte[] Buffer = new byte[1000];
			int ReadCount;
			while ((ReadCount = await Input.ReadAsync(Buffer)) != -1)
			{
				UpdateProgress();
				Converter.Append(Buffer, 0, ReadCount);
			}
			Output.Write(StringUtil2.GetRawBytes(StringUtil2.DecodeBytes(Converter.ToArray(), "ISO-2022-JP")));
		}

		/// <summary>
		/// Uuencodes in lines of at most 45 input bytes, each prefixed by a length character of
		/// count+32; 45 bytes give a length character of 77 and 60 data characters. Zero 6-bit
		/// values are written as 96 instead of 32.
		/// </summary>
		private async Task UuEncodeAsync()
		{
			Output.Write(StringUtil2.GetRawBytes("begin " + UuMode + " " + UuFileName + "\r\n"));
			int InputLength;
			while ((InputLength = await Input.ReadAsync(UuInput, 0, 45)) != -1)
			{
				UpdateProgress();
				// Zeroing the two bytes after the data makes the final triple of a short line read
				// zeros rather than leftovers from the previous line.
				UuInput[InputLength] = UuInput[InputLength + 1] = 0;
				UuLine[0] = (byte)(InputLength + 32);
				UuIndex = 0;
				UuLineLength = 1;
				for (; UuIndex < InputLength; UuIndex += 3)
				{
					int CurrentBits = UuInput[UuIndex] >> 2;
					UuLine[UuLineLength++] = (byte)(CurrentBits == 0 ? 96 : CurrentBits + 32);
					CurrentBits = (UuInput[UuIndex] & 3) << 4 | (UuInput[UuIndex + 1] & 255) >> 4;
					UuLine[UuLineLength++] = (byte)(CurrentBits == 0 ? 96 : CurrentBits + 32);
					CurrentBits = (UuInput[UuIndex + 1] & 15) << 2 | (UuInput[UuIndex + 2] & 255) >> 6;
					UuLine[UuLineLength++] = (byte)(CurrentBits == 0 ? 96 : CurrentBits + 32);
					CurrentBits = UuInput[UuIndex + 2] & 63;
					UuLine[UuLineLength++] = (byte)(CurrentBits == 0 ? 96 : CurrentBits + 32);
				}
				UuLine[UuLineLength++] = 13;
				UuLine[UuLineLength++] = 10;
				await Output.WriteAsync(UuLine, 0, UuLineLength);
			}
			// A line holding only the 96 character marks a zero-length line before the closing
			// "end".
			Output.Write(StringUtil2.GetRawBytes("`\r\nend\r\n"));
		}
	}
}
