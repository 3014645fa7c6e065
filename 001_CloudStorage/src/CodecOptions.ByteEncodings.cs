/*
 * Streaming encoders and decoders that read bytes from Source and write the converted form to
 * OutputStream, covering standard and URL-safe Base64, Base32, percent encoding, ISO-2022-JP
 * conversion, uuencoding, quoted-printable, hex and hashing. Input is pulled through ReadBuffer,
 * ReadUpTo or ReadByte, and output is written through WriteChar, WriteLowByte or Write. Most
 * operations call ReportProgress as input is consumed. Settings come from fields set beforehand by
 * the accessors: autoClose for Base64 line breaks, lastError for extra unescaped characters,
 * isDisposed for uppercase hex and SafeTable for percent encoding. The uuencode and
 * quoted-printable code shares LineBuffer, CurrentBuffer, Buffers, BufferIndex, BeginLine and
 * EndLine as working state.
 */
using System;
using System.IO;
using System.Resources;
using System.Security.Cryptography;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage {
	internal sealed partial class CodecOptions : IConnectionSettings {
		/// <summary>
		/// The break-lines setting is kept in autoClose, which EncodeBase64 and EncodeUrlSafeBase64
		/// pass to WriteBase64 as its breakLines argument.
		/// </summary>
		public bool GetBreakLines() {
			return autoClose;
		}

		public void SetBreakLines(bool value) {
			autoClose = value;
		}

		/// <summary>
		/// Requests no padding, and because urlSafe is true WriteBase64 also writes no line breaks,
		/// whatever autoClose holds.
		/// </summary>
		internal void EncodeUrlSafeBase64() {
			WriteBase64(Source, OutputStream, autoClose, false, true);
		}


		/// <summary>
		/// Standard alphabet with '=' padding, and line breaks when autoClose is set.
		/// </summary>
		internal void EncodeBase64() {
			WriteBase64(Source, OutputStream, autoClose, true, false);
		}


		/// <summary>
		/// Index is a 6-bit value from 0 to 63. In URL-safe mode only 62 and 63 are replaced, by
		/// '-' and '_'; every other index is looked up in base64Alphabet.
		/// </summary>
		private static char GetBase64Char(int index, bool urlSafe) {
			if (urlSafe) {
				if (index == 62)
					return '-';
				if (index == 63)
					return '_';
			}
			return base64Alphabet[index];
		}

		/// <summary>
		/// Reads up to three bytes per pass and turns them into two, three or four symbols; a
		/// ReadBuffer result of -1 ends the loop. Progress is reported only when working on this
		/// object's own Source and OutputStream.
		/// </summary>
		private void WriteBase64(IAuthMethod input, IAuthMethod output, bool breakLines, bool pad, bool urlSafe) {
			byte[] group = new byte[3];
			int count;
			int lineCount = 0;
			while (true) {
				count = input.ReadBuffer(group);
				if (input == Source && output == OutputStream)
					ReportProgress();
				switch (count) {
				case -1:
					return;
				// A single trailing byte gives two symbols. For 0x4D the indices are 0x4D >> 2 =
				// 19 and (0x4D << 4) & 0x30 = 16, followed by "==" when padding.
				case 1:
					output.WriteChar(GetBase64Char((group[0] >> 2) & 0x3f, urlSafe));
					output.WriteChar(GetBase64Char((group[0] << 4) & 0x30, urlSafe));
					if (pad && !urlSafe) {
						output.WriteChar('=');
						output.WriteChar('=');
					}
					break;
				// Two trailing bytes give three symbols plus a single '=' when padding.
				case 2:
					output.WriteChar(GetBase64Char((group[0] >> 2) & 0x3f, urlSafe));
					output.WriteChar(GetBase64Char((((group[0] << 4) & 0x30) + ((group[1] >> 4) & 0xf)), urlSafe));
					output.WriteChar(GetBase64Char((group[1] << 2) & 0x3c, urlSafe));
					if (pad && !urlSafe)
						output.WriteChar('=');

					break;
				// For the bytes 0x4D 0x61 0x6E the four indices come out as 19, 22, 5 and 46.
				case 3:
					output.WriteChar(GetBase64Char((group[0] >> 2) & 0x3f, urlSafe));
					output.WriteChar(GetBase64Char((((group[0] << 4) & 0x30) + ((group[1] >> 4) & 0xf)), urlSafe));
					output.WriteChar(GetBase64Char((((group[1] << 2) & 0x3c) + ((group[2] >> 6) & 0x3)), urlSafe));
					output.WriteChar(GetBase64Char(group[2] & 0x3f, urlSafe));
					break;
				}
				// lineCount grows by four per group, padded or not. A break is written only when
				// the count equals LineLength exactly, which happens when LineLength is a multiple
				// of four.
				if (breakLines && !urlSafe) {
					lineCount += 4;
					if (lineCount == LineLength) {
						output.WriteLowByte(CharsetHolder.awc);
						output.WriteLowByte(CharsetHolder.awd);
						lineCount = 0;
					}
				}
			}
		}


		internal void DecodeUrlSafeBase64() {
			DecodeBase64Core(Source, OutputStream, true);
		}


		internal void DecodeBase64() {
			DecodeBase64Core(Source, OutputStream, false);
		}

		internal async Task DecodeBase64Async() {
			await System.Threading.Tasks.Task.Run(() => this.DecodeBase64());
		}

		/// <summary>
		/// Collects four 6-bit values per group from input read in 64 KiB chunks, then writes one
		/// to three bytes. Characters with no entry in the decode table are skipped, unless
		/// IsPadded() turns them into an error.
		/// </summary>
		private void DecodeBase64Core(IAuthMethod input, IAuthMethod output, bool urlSafe) {
			sbyte[] quad = new sbyte[4];
			int ch, outCount;
			byte[] chunk = new byte[65536];
			int position = 0;
			int available = 0;
			while (true) {
				int filled = 0;
				while (filled < 4) {
					// Refills the chunk once every byte already read has been used.
					if (!(position < available)) {
						position = 0;
						available = input.ReadBuffer(chunk);
					}
					if (input == Source && output == OutputStream)
						ReportProgress();
					// At end of input, a URL-safe group holding at least one symbol is filled out
					// with the marker 99 so that its bytes are still written. In every other case,
					// including a partial standard group, the method returns and the partial group
					// is dropped.
					if (!(available > 0)) {
						if (urlSafe && filled > 0) {
							while (filled < 4)
								quad[filled++] = 99;
							break;
						}
						return;
					}
					ch = chunk[position++];
					if (ch < base64DecodeLength && base64Decode[ch] >= 0) {
						quad[filled++] = base64Decode[ch];
					} else if (urlSafe && (ch == '-' || ch == '_')) {
						if (ch == '-') {
							quad[filled++] = 62;
						} else {
							quad[filled++] = 63;
						}
					} else if (this.IsPadded() && ch != '\r' && ch != '\n' && ch != ' ' && ch != '\t') {
						throw new ApiException(26, "Invalid character in base64 data.");
					}
				}
				// The value 99 marks a missing symbol. For example, the URL-safe input "TQ" at end
				// of input has indices 19 and 16 plus two markers, so outCount is 1 and the byte
				// is (19 << 2) | (16 >> 4) = 0x4D.
				outCount = quad[3] == 99 ? (quad[2] == 99 ? 1 : 2) : 3;
				switch (outCount) {
				case 1:
					output.WriteLowByte(((quad[0] << 2) | (quad[1] >> 4)) & 0xff);
					break;
				case 2:
					output.WriteLowByte(((quad[0] << 2) | (quad[1] >> 4)) & 0xff);
					output.WriteLowByte(((quad[1] << 4) | (quad[2] >> 2)) & 0xff);
					break;
				case 3:
					output.WriteLowByte(((quad[0] << 2) | (quad[1] >> 4)) & 0xff);
					output.WriteLowByte(((quad[1] << 4) | (quad[2] >> 2)) & 0xff);
					output.WriteLowByte(((quad[2] << 6) | quad[3]) & 0xff);
					break;
				}
				// After a padded final group, available is no longer positive. A negative value
				// returns here, and otherwise the next fill reaches end of input and returns.
				if (available < 0)
					return;
			}
		}

		private async Task DecodeBase64CoreAsync(IAuthMethod input, IAuthMethod output, bool urlSafe) {
			await System.Threading.Tasks.Task.Run(() => this.DecodeBase64Core(input, output, urlSafe));
		}

		/// <summary>
		/// Encodes five bytes into eight symbols and pads short groups with '=' up to eight. When
		/// IsTrimming() is true, offset 32 takes symbols from the second 32 entries of
		/// base32Alphabet. No line breaks are written.
		/// </summary>
		internal void EncodeBase32() {
			byte[] group = new byte[5];
			int count = 0;
			int offset = this.IsTrimming() ? 32 : 0;
			while (true) {
				count = Source.ReadBuffer(group);
				ReportProgress();
				switch (count) {
				case -1:
					return;
				// One byte gives two symbols and six '='. For 0xFF the indices are 31 and (0xFF <<
				// 2) & 0x1c = 28.
				case 1:
					OutputStream.WriteChar(base32Alphabet[((group[0] >> 3) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[0] << 2) & 0x1c) + offset]);
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					break;
				case 2:
					OutputStream.WriteChar(base32Alphabet[((group[0] >> 3) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[0] << 2) & 0x1c) + ((group[1] >> 6) & 0x3)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[1] >> 1) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[1] << 4) & 0x10) + offset]);
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					break;
				case 3:
					OutputStream.WriteChar(base32Alphabet[((group[0] >> 3) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[0] << 2) & 0x1c) + ((group[1] >> 6) & 0x3)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[1] >> 1) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[1] << 4) & 0x10) + ((group[2] >> 4) & 0xf)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[2] << 1) & 0x1e) + offset]);
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					OutputStream.WriteChar('=');
					break;
				case 4:
					OutputStream.WriteChar(base32Alphabet[((group[0] >> 3) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[0] << 2) & 0x1c) + ((group[1] >> 6) & 0x3)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[1] >> 1) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[1] << 4) & 0x10) + ((group[2] >> 4) & 0xf)) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[2] << 1) & 0x1e) + ((group[3] >> 7) & 0x1)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[3] >> 2) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[3] << 3) & 0x18) + offset]);
					OutputStream.WriteChar('=');
					break;
				case 5:
					OutputStream.WriteChar(base32Alphabet[((group[0] >> 3) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[0] << 2) & 0x1c) + ((group[1] >> 6) & 0x3)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[1] >> 1) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[1] << 4) & 0x10) + ((group[2] >> 4) & 0xf)) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[2] << 1) & 0x1e) + ((group[3] >> 7) & 0x1)) + offset]);
					OutputStream.WriteChar(base32Alphabet[((group[3] >> 2) & 0x1f) + offset]);
					OutputStream.WriteChar(base32Alphabet[(((group[3] << 3) & 0x18) + ((group[4] >> 5) & 0x7)) + offset]);
					OutputStream.WriteChar(base32Alphabet[(group[4] & 0x1f) + offset]);
					break;
				}
			}
		}

		internal async Task EncodeBase32Async() {
			await this.Base32EncodeAsync();
		}

		/// <summary>
		/// Mirrors EncodeBase32. Offset 128 selects the second half of base32Decode when
		/// IsTrimming() is true, and only input bytes below half the table length are looked up.
		/// Bytes with a negative entry are skipped without error.
		/// </summary>
		internal void DecodeBase32() {
			sbyte[] group = new sbyte[8];
			int offset = this.IsTrimming() ? 128 : 0;
			int ch, symbols;
			byte[] chunk = new byte[65536];
			int position = 0;
			int available = 0;
			while (true) {
				int filled = 0;
				while (filled < 8) {
					if (!(position < available)) {
						position = 0;
						available = Source.ReadBuffer(chunk);
					}
					ReportProgress();
					// Input that ends part way through an 8-symbol group has the group filled
					// with 99 so its bytes are still written.
					if (!(available > 0)) {
						if (filled == 0)
							return;
						while (filled < 8)
							group[filled++] = 99;
						break;
					}
					ch = chunk[position++];
					if (ch < base32DecodeLength / 2 && base32Decode[ch + offset] >= 0)
						group[filled++] = base32Decode[offset + ch];
				}
				// Counts the real symbols by trimming trailing 99 markers. The counts 2, 4, 5, 7
				// and 8 yield 1, 2, 3, 4 and 5 bytes, while 1, 3 or 6 symbols write nothing.
				symbols = 8;
				while (group[symbols - 1] == 99)
					symbols--;
				switch (symbols) {
				case 2:
					OutputStream.WriteLowByte(((group[0] << 3) | (group[1] >> 2)) & 0xff);
					break;
				case 4:
					OutputStream.WriteLowByte(((group[0] << 3) | (group[1] >> 2)) & 0xff);
					OutputStream.WriteLowByte(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
					break;
				case 5:
					OutputStream.WriteLowByte(((group[0] << 3) | (group[1] >> 2)) & 0xff);
					OutputStream.WriteLowByte(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
					OutputStream.WriteLowByte(((group[3] << 4) | (group[4] >> 1)) & 0xff);
					break;
				case 7:
					OutputStream.WriteLowByte(((group[0] << 3) | (group[1] >> 2)) & 0xff);
					OutputStream.WriteLowByte(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
					OutputStream.WriteLowByte(((group[3] << 4) | (group[4] >> 1)) & 0xff);
					OutputStream.WriteLowByte(((group[4] << 7) | (group[5] << 2) | (group[6] >> 3)) & 0xff);
					break;
				case 8:
					OutputStream.WriteLowByte(((group[0] << 3) | (group[1] >> 2)) & 0xff);
					OutputStream.WriteLowByte(((group[1] << 6) | (group[2] << 1) | (group[3] >> 4)) & 0xff);
					OutputStream.WriteLowByte(((group[3] << 4) | (group[4] >> 1)) & 0xff);
					OutputStream.WriteLowByte(((group[4] << 7) | (group[5] << 2) | (group[6] >> 3)) & 0xff);
					OutputStream.WriteLowByte(((group[6] << 5) | group[7]) & 0xff);
					break;
				}
				// A group that was padded at end of input is the last one.
				if (!(available > 0))
					return;
			}
		}
		internal async Task DecodeBase32Async() {
			await this.Base32DecodeAsync();
		}

		/// <summary>
		/// The passthrough characters are stored in lastError, and EncodePercent treats each of
		/// them as safe.
		/// </summary>
		public string GetPassthroughChars() {
			return lastError;
		}

		public void SetPassthroughChars(string value) {
			lastError = value;
		}

		/// <summary>
		/// Only characters from 32 to 127 are tracked, at index ch - 32; other characters are
		/// ignored.
		/// </summary>
		internal void SetSafeChar(char ch, bool safe) {
			if (ch >= ' ' && ch < 128) {
				SafeTable[ch - ' '] = safe;
			}
		}

		/// <summary>
		/// Keeps the array reference itself, so later SetSafeChar calls also change the caller's
		/// array.
		/// </summary>
		internal void SetSafeTable(bool[] table) {
			SafeTable = table;
		}

		internal void EncodePercent() {
			// Works on a copy, so marking the passthrough characters does not alter SafeTable for
			// later calls.
			bool[] safe = new bool[SafeTable.Length];
			Array.Copy(SafeTable, 0, safe, 0, safe.Length);
			for (int i = 0; i < lastError.Length; i++) {
				char ch = lastError[i];
				if (ch >= ' ' && ch < 128) {
					safe[ch - ' '] = true;
				}
			}
			// isDisposed, set through SetUppercase, selects uppercase or lowercase hex digits.
			char[] hexChars = isDisposed ? hexUpperChars : hexLowerChars;
			byte[] chunk = new byte[4096];
			int read;
			byte[] escape = new byte[3];
			escape[0] = (byte)'%';
			while ((read = Source.ReadUpTo(chunk, 0, chunk.Length)) > 0) {
				for (int index = 0; index < read; index++) {
					byte b = chunk[index];
					// Only printable ASCII marked safe is written as is. Any other byte becomes
					// three bytes, for example 0xE9 gives "%E9" or "%e9".
					if (b >= ' ' && b < 128 && safe[b - ' ']) {
						OutputStream.WriteLowByte(b);
					} else {
						escape[1] = (byte)hexChars[(b >> 4) & 0xf];
						escape[2] = (byte)hexChars[b & 0xf];
						OutputStream.Write(escape, 0, 3);
					}
				}
				ReportProgress();
			}
		}

		internal async Task EncodePercentAsync() {
			await this.UrlEncodeAsync();
		}

		/// <summary>
		/// Reads the whole input into memory before decoding, because an escape may span chunk
		/// boundaries.
		/// </summary>
		internal void DecodePercent() {
			ByteBuffer3 collected = new ByteBuffer3();
			byte[] chunk = new byte[1000];
			while (true) {
				int read;
				read = Source.ReadBuffer(chunk);
				if (read == -1)
					break;
				ReportProgress();
				collected.Append(chunk, 0, read);
			}
			string text = StringUtil2.GetString(collected.ToArray());
			for (int index = 0; index < text.Length; index++) {
				char ch = text[index];
				int value = ch;
				// "%" followed by two hex digits becomes that value and skips the digits. If fewer
				// than two characters remain or they are not hex, Substring or int.Parse throws,
				// value stays '%' and the '%' is written as is. For example, "a%20b+c" decodes to
				// "a b c".
				if (ch == '%') {
					try {
						value = int.Parse(text.Substring(index + 1, 2), System.Globalization.NumberStyles.HexNumber);
						index += 2;
					} catch (Exception) {
					}
				} else if (ch == '+') {
					value = ' ';
				}
				OutputStream.WriteLowByte(value);
			}
		}

		internal async Task DecodePercentAsync() {
			await this.UrlDecodeAsync();
		}

		/// <summary>
		/// Reads all input, takes it as UTF-8 text and writes that text converted to ISO-2022-JP
		/// bytes.
		/// </summary>
		internal void WriteIso2022JpText() {
			ByteBuffer3 collected = new ByteBuffer3();
			byte[] chunk = new byte[1000];
			while (true) {
				int read;
				read = Source.ReadBuffer(chunk);
				if (read == -1)
					break;
				ReportProgress();
				collected.Append(chunk, 0, read);
			}
			OutputStream.Write(StringUtil2.ToCharsetBytes(StringUtil2.GetUtf8String(collected.ToArray()), "ISO-2022-JP"));
		}

		internal async Task WriteIso2022JpTextAsync() {
			await this.ToIso2022JpAsync();
		}

		/// <summary>
		/// The reverse of WriteIso2022JpText: reads all input as ISO-2022-JP text and writes it out
		/// through StringUtil2.ToRawBytes.
		/// </summary>
		internal void WriteIso2022JpBytes() {
			ByteBuffer3 collected = new ByteBuffer3();
			byte[] chunk = new byte[1000];
			while (true) {
				int read;
				read = Source.ReadBuffer(chunk);
				if (read == -1)
					break;
				ReportProgress();
				collected.Append(chunk, 0, read);
			}
			OutputStream.Write(StringUtil2.ToRawBytes(StringUtil2.ToText(collected.ToArray(), "ISO-2022-JP")));
		}

		internal async Task WriteIso2022JpBytesAsync() {
			await this.FromIso2022JpAsync();
		}

		/// <summary>
		/// Writes a "begin" header with fileMode and fileName, then one line for each read of up to
		/// 45 bytes, then the "`" line and "end".
		/// </summary>
		internal void WriteUuencoded() {
			OutputStream.Write(StringUtil2.ToRawBytes("begin " + fileMode + " " + fileName + "\r\n"));
			int read;
			while (true) {
				read = Source.ReadUpTo(this.LineBuffer, 0, 45);
				if (read == -1)
					break;
				ReportProgress();
				// Zeroes the two bytes after the data so that a final group of one or two bytes is
				// encoded as if padded with zeros.
				byte[] padTarget = this.LineBuffer;
				int padIndex = read;
				byte[] nextPadTarget = this.LineBuffer;
				int nextPadIndex = read + 1;
				int sextet;
				byte zero = (byte)(sextet = 0);
				nextPadTarget[nextPadIndex] = (byte)sextet;
				padTarget[padIndex] = zero;
				// The line starts with the byte count plus 32, so a full line of 45 bytes starts
				// with 77. With 60 symbols and CRLF, such a line is 63 bytes long.
				CurrentBuffer[0] = (byte)(read + 32);
				BeginLine = 0;
				EndLine = 1;
				for (; BeginLine < read; BeginLine += 3) {
					sextet = this.LineBuffer[BeginLine] >> 2;
					// A sextet of zero is written as 96 (a backtick) rather than 32 (a space).
					CurrentBuffer[EndLine++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					sextet = ((this.LineBuffer[BeginLine] & 3) << 4) | ((this.LineBuffer[BeginLine + 1] & 0xff) >> 4);
					CurrentBuffer[EndLine++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					sextet = ((this.LineBuffer[BeginLine + 1] & 0xf) << 2) | ((this.LineBuffer[BeginLine + 2] & 0xff) >> 6);
					CurrentBuffer[EndLine++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					sextet = this.LineBuffer[BeginLine + 2] & 0x3f;
					CurrentBuffer[EndLine++] = (byte)(sextet == 0 ? 96 : sextet + 32);
				}
				CurrentBuffer[EndLine++] = (byte)'\r';
				CurrentBuffer[EndLine++] = (byte)'\n';
				OutputStream.Write(CurrentBuffer, 0, EndLine);
			}
			OutputStream.Write(StringUtil2.ToRawBytes("`\r\nend\r\n"));
		}

		internal async Task WriteUuencodedAsync() {
			await this.UuEncodeAsync();
		}

		/// <summary>
		/// Decodes from a 63-byte window in LineBuffer. It reads nothing before decoding
		/// LineBuffer[0], so the window must already hold the first bytes.
		/// </summary>
		internal void ReadUuencoded() {
			int count, first, second, third, fourth;
			int firstCount = 32767;
			bool finished = false;
			try {
				while (true) {
					// A line starting with a backtick is the end marker.
					if (this.LineBuffer[0] == '`')
						break;
					count = this.LineBuffer[0] - 32;
					// The first line's count is remembered. A later line with a smaller count
					// marks the data as finished after that line.
					if (count < firstCount) {
						if (firstCount == 32767) {
							firstCount = count;
						} else {
							finished = true;
						}
					}
					BeginLine = 1;
					EndLine = 0;
					// Each four symbols give three bytes, but only count bytes are written, which
					// drops the filler bytes of a final partial group.
					while (EndLine < count) {
						first = this.LineBuffer[BeginLine++];
						first = first == '`' ? 0 : first - 32;
						second = this.LineBuffer[BeginLine++];
						second = second == '`' ? 0 : second - 32;
						CurrentBuffer[EndLine++] = (byte)((first << 2) + (second >> 4));
						third = this.LineBuffer[BeginLine++];
						third = third == '`' ? 0 : third - 32;
						CurrentBuffer[EndLine++] = (byte)((second << 4) + (third >> 2));
						fourth = this.LineBuffer[BeginLine++];
						fourth = fourth == '`' ? 0 : fourth - 32;
						CurrentBuffer[EndLine++] = (byte)((third << 6) + fourth);
					}
					OutputStream.Write(CurrentBuffer, 0, count);
					// Skips an LF or CRLF line ending so that BeginLine points at the next line.
					if (this.LineBuffer[BeginLine] == '\n') {
						BeginLine++;
					} else if (this.LineBuffer[BeginLine] == '\r' && this.LineBuffer[BeginLine + 1] == '\n') {
						BeginLine += 2;
					}
					// Moves the unread rest of the window to the front. Refilling BeginLine bytes
					// at 63 - BeginLine then restores a full 63-byte window.
					if (BeginLine < 63) {
						Array.Copy(this.LineBuffer, BeginLine, this.LineBuffer, 0, 63 - BeginLine);
					}
					int read = Source.ReadUpTo(this.LineBuffer, 63 - BeginLine, BeginLine);
					ReportProgress();
					// A short read is followed by more reads until the window is full or the
					// input ends, so no stale bytes are left in it.
					while (read > 0 && read < BeginLine) {
						BeginLine -= read;
						read = Source.ReadUpTo(this.LineBuffer, 63 - BeginLine, BeginLine);
						ReportProgress();
					}
					// The first empty read sets finished so that the data still in the window can
					// be decoded. A second empty read ends the loop.
					if (!(read > 0)) {
						if (finished)
							break;
						finished = true;
					}
				}
			} catch (Exception) {
				// Any failure while decoding, including an index past the window, is reported as
				// this protocol error.
				throw new ApiException(1, "Protocol error.");
			}
		}
		internal async Task ReadUuencodedAsync() {
			await this.ReadUuencodedMachineAsync();
		}

		/// <summary>
		/// Printable ASCII except '=' (61), plus tab, may be written literally.
		/// </summary>
		private static bool IsQuotedPrintableSafe(int ch) {
			return (ch >= 32 && ch <= 60) || (ch >= 62 && ch <= 126) || ch == '\t';
		}

		/// <summary>
		/// Writes the current line with CRLF and swaps to the other buffer in Buffers, carrying
		/// over any overflow.
		/// </summary>
		private void FlushQuotedPrintableLine() {
			int end = 75;
			BufferIndex = 1 - BufferIndex;
			byte[] next = Buffers[BufferIndex];
			// For an overlong line, the break goes before the first '=' found from index 73 on, so
			// a three-byte escape is not split; otherwise it goes at 75. For example, with EndLine
			// 78 and '=' at 74, four bytes carry over and the line ends in a soft-break '='.
			if (EndLine > 76) {
				for (int i = 73; i < EndLine - 2; i++) {
					if (CurrentBuffer[i] == '=') {
						end = i;
						break;
					}
				}
				EndLine -= end;
				Array.Copy(CurrentBuffer, end, next, 0, EndLine);
				CurrentBuffer[end++] = (byte)'=';
			} else if (EndLine > 0) {
				end = EndLine;
				EndLine = 0;
				byte last = CurrentBuffer[end - 1];
				// A trailing space or tab would be lost at a line end, so it is rewritten as "=20"
				// or "=09".
				if (last == ' ' || last == '\t') {
					CurrentBuffer[end - 1] = (byte)'=';
					CurrentBuffer[end++] = (byte)hexUpperChars[(last >> 4) & 0xf];
					CurrentBuffer[end++] = (byte)hexUpperChars[last & 0xf];
				}
			} else {
				end = 0;
			}
			CurrentBuffer[end++] = (byte)'\r';
			CurrentBuffer[end++] = (byte)'\n';
			OutputStream.Write(CurrentBuffer, 0, end);
			CurrentBuffer = next;
		}
		private async Task FlushQuotedPrintableLineAsync() {
			await this.FlushLineMachineAsync();
		}

		/// <summary>
		/// Encodes the input with CRLF pairs kept as hard line breaks. Every other byte that is not
		/// safe, including a lone CR or LF, becomes =XX.
		/// </summary>
		internal void EncodeQuotedPrintable() {
			int ch = Source.ReadByte();
			int next = '\n';
			EndLine = 0;
			while (ch != -1) {
				if (ch == '\r') {
					// A CR not followed by LF is encoded itself, and the byte read ahead is kept
					// in next so it is handled on the next pass.
					if ((next = Source.ReadByte()) == '\n') {
						ReportProgress();
						FlushQuotedPrintableLine();
						ch = Source.ReadByte();
						ReportProgress();
						continue;
					}
				}
				if (IsQuotedPrintableSafe(ch)) {
					CurrentBuffer[EndLine++] = (byte)ch;
				} else {
					CurrentBuffer[EndLine++] = (byte)'=';
					CurrentBuffer[EndLine++] = (byte)hexUpperChars[(ch >> 4) & 0xf];
					CurrentBuffer[EndLine++] = (byte)hexUpperChars[ch & 0xf];
				}
				// Flushes once the buffered line passes 76 bytes, and the flush splits off the
				// overflow.
				if (EndLine > 76) {
					FlushQuotedPrintableLine();
				}
				if (next == '\n') {
					ch = Source.ReadByte();
				} else {
					ch = next;
				}
				ReportProgress();
				// Resets next to '\n', which means no byte is waiting from a look-ahead.
				next = '\n';
			}
			// The last line is written without a CRLF.
			if (EndLine > 0) {
				OutputStream.Write(CurrentBuffer, 0, EndLine);
			}
		}
		internal async Task EncodeQuotedPrintableAsync() {
			await this.EncodeQuotedPrintableMachineAsync();
		}

		internal void DecodeQuotedPrintable() {
			DecodeQuotedPrintableCore(false);
		}

		internal async Task DecodeQuotedPrintableAsync() {
			await this.DecodeQuotedPrintableMachineAsync(false);
		}

		/// <summary>
		/// Decodes =XX escapes and skips "=" CRLF soft breaks. In lenient mode, bad sequences are
		/// written out as they are instead of throwing error code 1.
		/// </summary>
		internal void DecodeQuotedPrintableCore(bool lenient) {
			int ch;
			byte[] pair = new byte[2];
			while (true) {
				ch = Source.ReadByte();
				if (ch == -1)
					break;
				ReportProgress();
				if (ch == '=') {
					int next = 0;
					// An '=' at the very end of the input is dropped.
					if ((next = Source.ReadByte()) == -1) {
						return;
					}
					ReportProgress();
					// For "==" the two following bytes must be CRLF. The CRLF is skipped, and the
					// byte after it becomes the first of the two characters checked below. In
					// lenient mode a failure writes the bytes read so far and decoding goes on.
					if (next == '=') {
						int read = Source.ReadBuffer(pair);
						ReportProgress();
						try {
							if (!(read == 2)) {
								throw new ApiException(1, "Protocol error.");
							}
							if (pair[0] == '\r' && pair[1] == '\n') {
								if ((next = Source.ReadByte()) == -1) {
									throw new ApiException(1, "Protocol error.");
								}
								ReportProgress();
							} else {
								throw new ApiException(1, "Protocol error.");
							}
						} catch (ApiException ex) {
							if (lenient && ex.GetCode() == 1) {
								OutputStream.WriteLowByte(ch);
								OutputStream.WriteLowByte(next);
								OutputStream.Write(pair, 0, read);
								continue;
							}
							throw ex;
						}
					}
					pair[0] = (byte)next;
					// End of input after one character throws in strict mode. In lenient mode it
					// writes '=' and that character.
					if ((next = Source.ReadByte()) == -1) {
						if (lenient) {
							OutputStream.Write(StringUtil2.RawBytes("="));
							OutputStream.Write(pair, 0, 1);
							return;
						} else {
							throw new ApiException(1, "Protocol error.");
						}
					}
					pair[1] = (byte)next;
					ReportProgress();
					if (pair[0] == '\r' && pair[1] == '\n') {
						continue;
					} else if ((pair[0] >= 48 && pair[0] <= 57 || (pair[0] >= 65 && pair[0] <= 70 || pair[0] >= 97 && pair[0] <= 102)) && ((pair[1] >= 48 && pair[1] <= 57 || (pair[1] >= 65 && pair[1] <= 70 || pair[1] >= 97 && pair[1] <= 102)))) {
						// Hex digits are converted by subtracting 'W' (87) for lowercase, '7' (55)
						// for uppercase and '0' for digits. For example, "=3d" gives 3 and 100 -
						// 87 = 13, so the byte is 0x3D.
						int value = (byte)(((pair[0] - (pair[0] > ('`') ? ('W') : (pair[0] > ('@') ? ('7') : ('0')))) << 4) & 0xf0);
						value |= (byte)((pair[1] - (pair[1] > ('`') ? ('W') : (pair[1] > ('@') ? ('7') : ('0')))) & 0xf);
						OutputStream.WriteLowByte(value);
					} else {
						if (lenient) {
							OutputStream.Write(StringUtil2.RawBytes("="));
							OutputStream.Write(pair);
						} else {
							throw new ApiException(1, "Protocol error.");
						}
					}
				} else {
					OutputStream.WriteLowByte(ch);
				}
			}
		}

		internal async Task DecodeQuotedPrintableCoreAsync(bool lenient) {
			await this.DecodeQuotedPrintableMachineAsync(lenient);
		}

		/// <summary>
		/// Hashes Source.g with the algorithm from HashFactory, then writes the hash as hex when
		/// hashAsHex is set, or as raw bytes otherwise. Any failure is wrapped in ApiException.
		/// </summary>
		internal void WriteHash(string algorithm) {
			try {
				System.Security.Cryptography.HashAlgorithm hasher = HashFactory.CreateHashAlgorithm(algorithm);
				byte[] hash = hasher.ComputeHash(Source.g);
				if (hashAsHex) {
					byte[] hex = HexEncode(hash, isDisposed);
					OutputStream.Write(hex, 0, hex.Length);
				} else {
					OutputStream.Write(hash, 0, hash.Length);
				}
			} catch (Exception ex) {
				throw new ApiException(ex);
			}
		}

		internal async Task WriteHashAsync(string algorithm) {
			await this.WriteHashMachineAsync(algorithm);
		}

		/// <summary>
		/// isDisposed holds the uppercase-hex switch read by EncodePercent, WriteHash and
		/// WriteHexEncoded.
		/// </summary>
		public void SetUppercase(bool value) {
			isDisposed = value;
		}

		private void WriteHexEncoded() {
			try {
				byte[] chunk = new byte[4096]; // raw chunk to be read
				byte[] hex = new byte[chunk.Length * 2]; // output hex characters
				int read = 0;
				// Read raw data and write out all read bytes as hex characters
				while ((read = Source.ReadUpTo(chunk, 0, chunk.Length)) > 0) {
					ReportProgress();
					// read is reused to hold the number of hex characters, which is twice the
					// number of bytes read, so up to 8192 per 4096-byte chunk.
					read = HexEncodeInto(chunk, 0, hex, 0, read, isDisposed);
					OutputStream.Write(hex, 0, read);
				}
			} catch (Exception ex) {
				throw new ApiException(ex);
			}
		}

		private async Task WriteHexEncodedAsync() {
			await this.WriteHexMachineAsync();
		}

		public static byte[] HexEncode(byte[] data, bool uppercase) {
			return HexEncodeRange(data, 0, data.Length, uppercase);
		}

		/// <summary>
		/// Clamps count to the bytes left after offset. For example, HexEncode of {0xAB, 0x01} with
		/// uppercase set gives the bytes of "AB01".
		/// </summary>
		public static byte[] HexEncodeRange(byte[] data, int offset, int count, bool uppercase) {
			if (offset + count > data.Length) {
				count = data.Length - offset; // don't overrun array
			}
			byte[] result = new byte[count * 2]; // output hex characters
			HexEncodeInto(data, offset, result, 0, count, uppercase);
			return result;
		}

		/// <summary>
		/// Clamps count so that neither array is overrun, and returns the number of characters
		/// written. For example, an output of length 5 with count 3 encodes only 2 bytes and
		/// returns 4.
		/// </summary>
		public static int HexEncodeInto(byte[] data, int offset, byte[] output, int outputOffset, int count, bool uppercase) {
			if (offset + count > data.Length) {
				count = data.Length - offset; // don't overrun input array
			}
			if (outputOffset + count * 2 > output.Length) {
				count = (output.Length - outputOffset) / 2; // don't overrun destination array
			}
			// Do the conversion
			char[] chars = uppercase ? hexUpperChars : hexLowerChars;
			for (int end = offset + count; offset < end; offset++) {
				byte b = data[offset];
				output[outputOffset++] = (byte)chars[b >> 4 & 0xf];
				output[outputOffset++] = (byte)chars[b & 0xf];
			}
			return count * 2;
		}

		private void DecodeHexSource() {
			DecodeHexStream(Source, OutputStream, this);
		}

		private async Task DecodeHexSourceAsync() {
			await System.Threading.Tasks.Task.Run(() => this.DecodeHexSource());
		}

		public static byte[] HexDecode(byte[] data) {
			return HexDecodeRange(data, 0, data.Length);
		}

		/// <summary>
		/// Decodes through in-memory source and target objects with no owner, so no progress is
		/// reported. Close errors from the target are ignored.
		/// </summary>
		public static byte[] HexDecodeRange(byte[] data, int offset, int count) {
			ByteArrayTarget target = new ByteArrayTarget();
			ByteArraySource source = new ByteArraySource(data, offset, count);
			try {
				DecodeHexStream(source, target, null);
				return target.r();
			} finally {
				try {
					target.CloseStream();
				} catch (IOException) {
				}
			}
		}

		/// <summary>
		/// Reads up to 4096 characters at a time and writes half as many bytes. Every exception is
		/// rewrapped as ApiException.
		/// </summary>
		public static void DecodeHexStream(IAuthMethod input, IAuthMethod output, CodecOptions owner) {
			try {
				int read = 0;
				byte[] chunk = new byte[4096]; // raw chunk to be read
				byte[] decoded = new byte[chunk.Length / 2]; // output chars
				while ((read = input.ReadBuffer(chunk)) > 0) {
					// Each chunk read must hold an even number of characters, otherwise the data
					// is rejected.
					if (read % 2 != 0) {
						throw new ApiException(1, "Invalid HEX-encoded data.");
					}
					// Progress is reported only when called with an owning CodecOptions, as
					// DecodeHexSource does.
					if (owner != null)
						owner.ReportProgress();
					int written = HexDecodeInto(chunk, 0, decoded, 0, read);
					output.Write(decoded, 0, written);
				}
			} catch (Exception ex) {
				throw new ApiException(ex);
			}
		}

		public async static Task DecodeHexStreamAsync(IAuthMethod input, IAuthMethod output, CodecOptions owner) {
			await DecodeHexMachineAsync(input, output, owner);
		}
	}
}
