/*
 * Handles named option commands and reads a header line from a stream. ff answers a query with the
 * option's current value as text, or applies a new value and returns an empty string; names it
 * does not know go to the base class. ParseHeaderAsync reads through the 63-byte buffer O in a
 * window that K refills. It finds "begin ", stores the next space-delimited token in gwo, and
 * collects the rest of that line into gwn.
 */
using System;
using System.Threading.Tasks;

#pragma warning disable 1998

namespace CloudStorage {
	internal sealed partial class CodecOptions: IConnectionSettings {
		/// <summary>
		/// Each branch either returns on a query or falls through to the shared empty-string return
		/// after setting the value.
		/// </summary>
		public override async Task<string> ff(CommandRequest arg) {
			string result;

			if (arg.Matches("MaxFileSize")) {
				if (arg.IsQuery()) {
					return this.b().ToString() ?? "";
				}
				this.M(arg.GetLong());
			} else if (arg.Matches("HMACKey")) {
				if (arg.IsQuery()) {
					return this.o();
				}
				this.Y(arg.GetValue());
			} else if (arg.Matches("HMACAlgorithm")) {
				if (arg.IsQuery()) {
					return this.Z();
				}
				this.S(arg.GetValue());
			} else if (arg.Matches("Base64LineLength")) {
				if (arg.IsQuery()) {
					return this.I().ToString() ?? "";
				}
				this.l(arg.GetInt());
			} else if (arg.Matches("Base64LineBreak")) {
				if (arg.IsQuery()) {
					return this.LA().ToString() ?? "";
				}
				this.pb(arg.GetBool());
			} else if (arg.Matches("UseModifiedUTF7")) {
				if (arg.IsQuery()) {
					return this.Ln().ToString() ?? "";
				}
				this.o(arg.GetBool());
			} else if (arg.Matches("UseExtendedHexBase32")) {
				if (arg.IsQuery()) {
					return this.LL().ToString() ?? "";
				}
				this.K(arg.GetBool());
			} else if (arg.Matches("RequireBase64Chars")) {
				if (arg.IsQuery()) {
					return this.Ly().ToString() ?? "";
				}
				this.T(arg.GetBool());
			} else if (arg.Matches("HandleProgress")) {
				if (arg.IsQuery()) {
					return this.gwl.ToString() ?? "";
				}
				this.gwl = arg.GetBool();
			} else if (arg.Matches("URLUnreservedChars")) {
				if (arg.IsQuery()) {
					return this.LX();
				}
				this.pj(arg.GetValue());
			} else if (arg.Matches("EncodeHash")) {
				if (arg.IsQuery()) {
					return this.gxi.ToString() ?? "";
				}
				this.gxi = arg.GetBool();
			} else {

				// Unmatched names are handed to the base implementation, and its result is
				// returned unchanged.
				result = await base.ff(arg);
				return result;
			}

			result = "";
			return result;
		}

		internal async Task ResetAsync() {
			this.gws = null;
			this.L = null;
			this.m = this.gwp = CharsetHolder.awa;
			this.gwq = this.gwr = "";
		}

		internal async Task StepOneAsync() {
			await this.pN(1);
		}

		internal async Task StepTwoAsync() {
			await this.pN(2);
		}

		internal async Task ApplyHandlerAsync(IAuthMethod handler) {
			this.gws = handler;
		}

		internal async Task AssignLinkAsync(IAuthMethod link) {
			this.L = link;
		}

		/// <summary>
		/// Moves count bytes starting at offset to the front of O, then fills up to 63 bytes in
		/// total from the stream. With offset 10 and count 5, bytes 10–14 become 0–4 and up to 58
		/// more are read. If the read returns -1 it counts as zero, so the result holds only the
		/// kept bytes, and callers use that to detect end of input.
		/// </summary>
		private async Task<string> K(int offset, int count) {
			Array.Copy(this.O, offset, this.O, 0, count);
			int readCount = await this.j.ReadBytesAsync(this.O, count, 63 - count);
			if (readCount == -1)
				readCount = 0;
			return StringUtil2.RawText(this.O, 0, readCount + count);
		}

		internal async Task<string> ParseHeaderAsync() {
			TextBuilder lineBuffer = null;
			int step = 1;
			int index;
			int length;
			string text = await this.K(0, 0);
			while (true) {
				switch (step) {
				case 1:
					index = text.IndexOf("begin ", StringComparison.Ordinal);
					if (index == -1) {
						// Keeping the last five characters, one fewer than "begin ", lets a marker
						// that is split across two reads still be found.
						int keep = Math.Min(text.Length, 5);
						text = await this.K(text.Length - keep, keep);
						// Only the kept characters came back, so nothing more was read and there
						// is no header.
						if (text.Length == keep)
							throw new ApiException(1, "Protocol error.");
					} else {
						step = 2;
						length = text.Length - (index + 6);
						// Drops everything up to and including "begin " so the mode token starts
						// at index 0.
						text = await this.K(index + 6, length);
					}
					break;
				case 2:
					index = text.IndexOf(" ", StringComparison.Ordinal);
					if (index == -1) {
						// Keep all of the mode text read so far and read more after it.
						length = text.Length;
						text = await this.K(0, length);
						if (text.Length == length)
							throw new ApiException(1, "Protocol error.");
					} else {
						this.gwo = StringUtil2.Substring(text, 0, index);
						step = 3;
						length = text.Length - (index + 1);
						lineBuffer = new TextBuilder();
						text = await this.K(index + 1, length);
					}
					break;
				case 3:
					index = text.IndexOf("\n", StringComparison.Ordinal);
					if (index == -1) {
						int textLength = text.Length;
						// Holds back the last character so a "\r" just before a newline in the
						// next read stays beside it.
						lineBuffer.Append(StringUtil2.Substring(text, 0, textLength - 1));
						text = await this.K(textLength - 1, 1);
						if (text.Length == 1)
							throw new ApiException(1, "Protocol error.");
					} else {
						length = text.Length - (index + 1);
						// Slides the bytes after the newline to the front of O for later reads;
						// the returned text is not needed.
						await this.K(index + 1, length);
						// When the newline is preceded by "\r", the end index moves back one so
						// the carriage return is left out.
						if (text.IndexOf("\r\n", StringComparison.Ordinal) + 1 == index)
							index--;
						text = lineBuffer.GetText() + StringUtil2.Substring(text, 0, index);
						// If gwn already ends with CharsetHolder.awg, the new line is appended to
						// it; otherwise it replaces gwn.
						if (this.gwn.EndsWith(CharsetHolder.awg, StringComparison.Ordinal))
							this.gwn += text;
						else
							this.gwn = text;
						return this.gwn;
					}
					break;
				}
			}
		}

		internal async Task WaitForBlockAsync(int position) {
			await this.pU(position);
		}
	}
}
