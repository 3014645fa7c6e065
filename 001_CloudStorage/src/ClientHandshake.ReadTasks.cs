/*
 * Handles incoming TLS/SSL records and buffers outgoing bytes. FragmentReadTask takes each record,
 * replaces it with its decrypted form once the read side is encrypted, parses the five-byte header
 * and dispatches on content type to the handshake, alert, change-cipher-spec or application-data
 * path. RecordDecryptStateMachine rebuilds a plain record from either an AEAD suite or a
 * MAC-plus-padding suite, checking length, padding and MAC first. When a write accepts only part
 * of its bytes, the rest stays in bva, and the next BufferCopyStateMachine or
 * PendingFlushStateMachine call sends it before anything newer, so byte order is kept.
 */
namespace CloudStorage {
	internal sealed partial class ClientHandshake : HandshakeBase {
		async System.Threading.Tasks.Task FragmentReadTask(ByteReader record) {
			ByteReader fragment = record;
			ByteReader buffer = new ByteReader();
			// When buo is 20 the bytes skip record parsing entirely and go straight out through j.
			if (this.buo == 20) {
				await this.j(fragment.GetArray(), 0, fragment.GetLength());
				return;
			}
			byte type = fragment.GetByteAt(0);
			if (this.bum != null && this.bum.ReadsEncrypted()) {
				// Records that are not type 23 stay unencrypted when bvp is set; otherwise every
				// record is decrypted. With bvk set, the raw ciphertext is copied first so
				// LogRecord can show it next to the plain form.
				if (!this.bvp || type == 23) {
					if (this.bvk) {
						buffer.Write(record.ToArray());
					}
					fragment = await this.jw(fragment);
				}
			}
			int limit = this.bum != null ? this.bum.Version : (this.bun != null ? this.bun.Version : this.CO());
			int index = 0;
			// Bytes held in bvb are joined to this record's payload, with the 5-byte header
			// skipped, and treated as one handshake record whose length is the whole joined array.
			// bvb is then cleared so it is used only once.
			if (this.bvb != null) {
				byte[] bytes = HostNameMatcher.Concat(this.bvb, fragment.CopyFrom(5));
				fragment = new ByteReader(bytes);
				type = 22;
				index = bytes.Length;
				this.bvb = null;
			} else {
				type = fragment.ReadUInt8();
				limit = fragment.ReadInt16();
				index = fragment.ReadInt16();
			}
			if (this.bvk) {
				this.LogRecord(fragment, buffer.GetLength() > 0 ? buffer : null, false);
			}
			switch (type) {
			case 22:
				await this.M(fragment, index);
				break;
			case 21:
				await this.jn(fragment);
				break;
			case 20:
				if (!this.buk && this.bun.MasterSecret == null) {
					await this.IV("ChangeCipherSpec");
				}
				this.pe();
				break;
			case 23:
				await this.h(fragment, index);
				break;
			default:
				// Only when buo is 2 does an unknown type go to jp, with the original record
				// rather than the decrypted one; in any other state it is an error.
				if (this.buo == 2) {
					await this.jp(record);
				} else {
					throw new ApiException(278, "SSL data packet with unknown Content Type");
				}
				break;
			}
		}
		async System.Threading.Tasks.Task Ssl2HandshakeStateMachine(ByteReader record) {
			record.Rewind();
			// The mask clears the top bit of the two-byte length, so a header of 0x80 0x2E yields
			// 46.
			int length = record.ReadInt16() & 32767;
			byte messageType = record.ReadUInt8();
			// Only message type 1 is accepted; any other type ends the connection with this error.
			if (messageType != 1) {
				throw new ApiException(278, "SSL 2.0 not supported");
			}
			this.bup = new ByteReader();
			this.j(messageType, record, 2, length);
			await this.Ij(record);
		}
		async System.Threading.Tasks.Task<ByteReader> RecordDecryptStateMachine(ByteReader input) {
			ByteReader output = new ByteReader();
			byte contentType = input.ReadUInt8();
			short version = input.ReadInt16();
			int length = input.ReadInt16();
			if (this.bum.ReadState.Suite.IsAead()) {
				ByteReader nonce = new ByteReader();
				ByteReader additionalData = new ByteReader();
				byte[] encrypted = CharsetHolder.awa;
				byte[] tag = CharsetHolder.awa;
				// With bvp set, the nonce comes from the static IV and the record sequence number,
				// and the additional data is the five header bytes. The ciphertext is everything
				// after the header except the trailing tag.
				if (this.bvp) {
					if (length <= this.bum.ReadState.Suite.GetTagLength()) {
						await this.cM(2, 50);
						throw new ApiException(286, "AEAD encrypted packet is too short.");
					}
					byte[] iv = this.bum.ReadState.GetStaticIv();
					long sequence = this.bum.ReadState.NextSequence();
					nonce.Write(this.L(iv, sequence));
					encrypted = input.ReadBytes(input.GetRemaining() - this.bum.ReadState.Suite.GetTagLength());
					tag = input.ReadBytes(this.bum.ReadState.Suite.GetTagLength());
					additionalData.WriteByte(contentType);
					additionalData.WriteInt16(version);
					additionalData.WriteUInt16(length);
				} else {
					// Otherwise the record carries an 8-byte explicit nonce after the header. For
					// length 40 and a 16-byte tag, dataLength is 40 - 8 - 16 = 16, and that value
					// goes into the additional data in place of the record length.
					if (length < 8 + this.bum.ReadState.Suite.GetTagLength()) {
						await this.cM(2, 50);
						throw new ApiException(286, "AEAD encrypted packet is too short.");
					}
					long sequence = this.bum.ReadState.NextSequence();
					byte[] explicitNonce = input.ReadBytes(8);
					int dataLength = length - 8 - this.bum.ReadState.Suite.GetTagLength();
					nonce.Write(this.bum.ReadState.Suite.GetImplicitIv());
					nonce.Write(explicitNonce);
					additionalData.WriteUInt64(sequence);
					additionalData.WriteByte(contentType);
					additionalData.WriteInt16(version);
					additionalData.WriteUInt16(dataLength);
					encrypted = input.ReadBytes(dataLength);
					tag = input.ReadBytes(this.bum.ReadState.Suite.GetTagLength());
				}
				try {
					this.bum.ReadState.Suite.SetAeadInputs(nonce.ToArray(), additionalData.ToArray(), tag);
					if (this.bvj) {
						this.cQ("AEAD decrypt Nonce", nonce.ToArray());
						this.cQ("AEAD decrypt additional_data", additionalData.ToArray());
						this.cQ("AEAD decrypt tag", tag);
						this.cQ("AEAD encrypt Key", this.bum.ReadState.Suite.GetCipherKey());
						this.cQ("AEAD encrypted data", encrypted);
					}
					byte[] plain = this.bum.ReadState.Suite.Decrypt(encrypted);
					this.cQ("PlainText from Decrypted", plain);
					// Trailing zero bytes are padding, and the last nonzero byte is the real
					// content type. For plain ending 41 42 17 00 00, padding is 2, the type is 17,
					// and only 41 42 is kept.
					if (this.bvp) {
						int padding = 0;
						for (int i = plain.Length - 1; i >= 0; i--) {
							if (plain[i] != 0) {
								break;
							}
							padding++;
						}
						byte realContentType = plain[plain.Length - padding - 1];
						if (this.bvj) {
							this.LogMessage(string.Concat("Data realContentType:", realContentType.ToString()));
						}
						plain = StringUtil2.Copy(plain, 0, plain.Length - padding - 1);
						output.WriteByte(realContentType);
					} else {
						output.WriteByte(contentType);
					}
					output.WriteInt16(version);
					this.cQ("AEAD decrypted plaintext", plain);
					output.WriteUInt16(plain.Length);
					output.Write(plain);
				} catch (System.Exception exception) {
					if (this.bvj) {
						this.LogMessage(string.Concat("AEAD decrypt failed. (", ApiException.ErrorMessage(exception), ")"));
					}
					await this.cM(2, 20);
					throw new ApiException(286, "AEAD decrypt failed.");
				}
			} else {
				output.WriteByte(contentType);
				output.WriteInt16(version);
				byte[] encrypted = input.ReadBytes(length);
				this.cQ("Encrypted data", encrypted);
				byte[] decrypted = this.bum.ReadState.Suite.Decrypt(encrypted);
				this.cQ("Decrypted data", decrypted);
				int total = decrypted.Length;
				int paddingLength = 0;
				int start = 0;
				int macLength = this.bum.ReadState.Suite.GetMacLength();
				bool paddingValid = true;
				if (!this.bum.ReadState.Suite.IsStreamCipher()) {
					if (this.bum.HasExplicitIv()) {
						start += this.bum.ReadState.Suite.GetIvLength();
					}
					if (total < start + macLength + 1) {
						await this.cM(2, 20);
						throw new ApiException(286, "Invalid padding found in encrypted packet");
					}
					// The last byte is the padding length. If it is too large for the record, it
					// is flagged and treated as 0 so the MAC is still computed and the failure
					// comes later.
					paddingLength = decrypted[total - 1] & 255;
					if (paddingLength >= total - macLength - start) {
						paddingValid = false;
						paddingLength = 0;
					}
				} else if (total < start + macLength) {
					await this.cM(2, 20);
					throw new ApiException(286, "Invalid MAC found in encrypted packet");
				}
				// Example: total 64, MAC 20, padding 3 and a 16-byte explicit IV gives dataEnd =
				// 64 - 20 - 4 = 40, so the data is bytes 16 to 39 (24 bytes).
				int dataEnd = total - macLength - (this.bum.ReadState.Suite.IsStreamCipher() ? 0 : paddingLength + 1);
				long sequence = this.bum.ReadState.NextSequence();
				byte[] mac = this.Q(this.bum.ReadState, decrypted, start, dataEnd - start, sequence, contentType);
				int difference = 0;
				if (!this.bum.ReadState.Suite.IsStreamCipher() && this.bum.IsTls10To12()) {
					// The mask (i - paddingLength - 1) >> 31 is all ones for i <= paddingLength
					// and 0 otherwise. For paddingLength 3, only the last three bytes before the
					// length byte are checked, and each must equal 3. Mismatches are ORed together
					// and the loop never stops early.
					for (int i = 1; i <= 255 && i < total; i++) {
						int inPadding = (i - paddingLength - 1) >> 31;
						difference |= ((decrypted[total - 1 - i] ^ paddingLength) & 255) & inPadding;
					}
				}
				for (int i = 0; i < macLength; i++) {
					difference |= decrypted[dataEnd + i] ^ mac[i];
				}
				// The non-short-circuit | is used so both checks are evaluated, and a padding
				// fault and a MAC fault end in the same error.
				if (!paddingValid | difference != 0) {
					await this.cM(2, 20);
					throw new ApiException(286, "Invalid MAC found in encrypted packet");
				}
				output.WriteUInt16(dataEnd - start);
				output.Write(decrypted, start, dataEnd - start);
			}
			output.Rewind();
			return output;
		}
		async System.Threading.Tasks.Task FragmentSendStateMachine(ByteReader input) {
			int offset = 0;
			bool more = true;
			// Y is called with the running offset until it returns null or an empty fragment, and
			// each non-empty fragment goes to ju in order.
			while (more) {
				ByteReader fragment = this.Y(input, offset);
				if (fragment != null && fragment.GetLength() != 0) {
					offset += fragment.GetLength();
					await this.ju(fragment);
				} else {
					more = false;
				}
			}
		}
		async System.Threading.Tasks.Task BufferCopyStateMachine(ByteReader buffer, int count) {
			if (this.bwb == null) {
				return;
			}
			int written = 0;
			int offset = buffer.GetPosition();
			byte[] bytes = buffer.GetArray();
			// Older pending bytes must go out first. If they still do not all go, the new bytes
			// are appended behind the remainder and nothing new is written.
			if (this.bva != null) {
				written = await this.j(this.bva, 0, this.bva.Length);
				if (written < this.bva.Length) {
					ByteReader pending = new ByteReader(this.bva.Length - written + count);
					pending.Write(this.bva, written, this.bva.Length - written);
					pending.Write(bytes, offset, count);
					this.bva = pending.GetArray();
					return;
				}
			}
			written = await this.j(bytes, offset, count);
			// Whatever j did not take is copied into bva for the next call, and bva is cleared
			// once everything is written.
			if (written < count) {
				this.bva = StringUtil2.Copy(bytes, offset + written, count - written);
			} else {
				this.bva = null;
			}
		}
		async System.Threading.Tasks.Task<int> RecordReadStateMachine(byte[] buffer, int offset, int length) {
			// With no bwb, the full length is reported as handled.
			if (this.bwb == null) {
				return length;
			}
			return await this.bwb.V(buffer, offset, length);
		}
		async System.Threading.Tasks.Task PendingFlushStateMachine() {
			if (this.bwb != null && this.bva != null) {
				int written = await this.j(this.bva, 0, this.bva.Length);
				// Bytes left after a partial write are kept for the next flush.
				if (written < this.bva.Length) {
					this.bva = StringUtil2.Copy(this.bva, written, this.bva.Length - written);
				} else {
					this.bva = null;
				}
			}
		}
		async System.Threading.Tasks.Task AlertHandlingStateMachine(ByteReader input) {
			byte level = input.ReadUInt8();
			byte description = input.ReadUInt8();
			string alertName = HostNameMatcher.AlertName(description, this.bvp);
			// With bvp set, description 1 is passed to jT before the other checks.
			if (this.bvp && description == 1) {
				this.jT(input);
			}
			// For description 0, J is called at most once, because buo is already 20 after the
			// first time. An ApiException from J is ignored so the state is still set.
			if (description == 0) {
				await this.pO();
				this.ReportSslStatus("Received ALERT_CLOSE_NOTIFY, closing SSL connection");
				if (this.buo != 20) {
					try {
						await this.J();
					} catch (ApiException) {
					}
				}
				this.buo = 20;
			} else if (level == 2) {
				await this.jH(new ApiException(286, string.Concat("Received fatal alert: ", alertName)));
			} else {
				this.ReportSslStatus(string.Concat("Warning Alert: ", alertName));
			}
		}
	}
}
