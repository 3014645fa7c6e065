using System;
using System.Collections.Generic;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// A QUIC packet (RFC 9000, section 17) with its frames: the long header packets (Initial, 0-RTT, Handshake,
	/// Retry, Version Negotiation) and the short header 1-RTT packet. WriteProtected writes one protected (RFC 9001, section 5:
	/// AES-GCM payload, AES header protection) into a datagram, ReadProtected reads and unprotects the next one.
	/// The packet number is always written in 4 bytes.
	/// </summary>
	internal abstract class QuicPacket {
		protected long packetNumber = -1;
		protected ObjectList2 frames = new ObjectList2();
		protected byte[] destinationId = new byte[0];
		/// <summary>The bytes this packet took in its datagram when it was last written.</summary>
		protected internal int encodedLength;

		/// <summary>Sets the packet number (a resent packet gets a new one).</summary>
		public void SetPacketNumber(long number) { packetNumber = number; }
		public long GetPacketNumber() { return packetNumber; }
		public ObjectList2 GetFrames() { return frames; }
		public void AddFrame(Frame2 frame) { frames.Add(frame); }
		public int GetFrameCount() { return frames.Count; }
		public int GetEncodedLength() { return encodedLength; }
		/// <summary>The packet number space: 0 Initial, 1 Handshake, 2 application data, -1 none.</summary>
		public abstract int GetPacketNumberSpace();
		/// <summary>The name of the packet type.</summary>
		public abstract string GetTypeName();

		/// <summary>True when a frame asks for an acknowledgement.</summary>
		public bool IsAckEliciting() {
			for (int i = 0; i < frames.Count; i++) if (((Frame2)frames[i]).IsAckEliciting()) return true;
			return false;
		}

		/// <summary>True when the packet counts as in flight (ack-eliciting or padded).</summary>
		public bool IsInFlight() {
			if (IsAckEliciting()) return true;
			for (int i = 0; i < frames.Count; i++) if (frames[i] is PaddingFrame2) return true;
			return false;
		}

		/// <summary>The first header bytes up to the packet number (unprotected).</summary>
		protected abstract void WriteHeader(PacketBuffer2 output, TlsSession tls, int payloadLength);
		/// <summary>The keys that protect the packet as this side sends it.</summary>
		protected abstract PacketKeys GetWriteKeys(TlsSession tls);

		/// <summary>Writes the protected packet into output.</summary>
		public virtual void WriteProtected(PacketBuffer2 output, TlsSession tls) {
			PacketBuffer2 payload = new PacketBuffer2();
			for (int i = 0; i < frames.Count; i++) ((Frame2)frames[i]).WriteTo(payload);
			byte[] plain = payload.ToArray();
			PacketKeys keys = GetWriteKeys(tls);
			if (keys == null) throw new ApiException(-1, "No keys to protect the " + GetTypeName() + " packet.");
			int start = output.GetLength();
			WriteHeader(output, tls, PacketNumberLength + plain.Length + 16);
			int pnOffset = output.GetLength();
			output.WriteInt32((int)packetNumber);
			byte[] header = output.CopyRange(start, output.GetLength() - start);
			output.Write(keys.Seal(packetNumber, header, plain));
			keys.ProtectHeader(output.GetArray(), start, pnOffset, PacketNumberLength);
			encodedLength = output.GetLength() - start;
		}

		public const int PacketNumberLength = 4;

		/// <summary>The type of the next packet in reader, without reading it: its first byte, masked to the long
		/// header type (0xC0 Initial, 0xD0 0-RTT, 0xE0 Handshake, 0xF0 Retry) or 0x40 for a short header.</summary>
		public static int PeekType(PacketBuffer2 reader) {
			int first = reader.GetByteAt(reader.GetPosition());
			return (first & 0x80) != 0 ? first & 0xF0 : 0x40;
		}

		/// <summary>Reads and unprotects the next packet of the datagram in reader.</summary>
		public static QuicPacket ReadProtected(PacketBuffer2 reader, TlsSession tls) {
			int start = reader.GetPosition();
			int first = reader.ReadUInt8();
			if ((first & 0x80) == 0) {
				OneRttPacket shortPacket = new OneRttPacket();
				shortPacket.destinationId = reader.ReadBytes(tls.LocalIdLength);
				shortPacket.Open(reader, tls, start, reader.GetLength(), tls.GetReadKeys(2));
				return shortPacket;
			}
			int version = (int)reader.ReadBigEndian(4);
			byte[] destination = reader.ReadBytes(reader.ReadUInt8());
			byte[] source = reader.ReadBytes(reader.ReadUInt8());
			if (version == 0) {
				VersionNegotiationPacket negotiation = new VersionNegotiationPacket();
				negotiation.destinationId = destination;
				negotiation.SetSourceConnectionId(source);
				while (reader.GetRemaining() >= 4) negotiation.Versions.Add((int)reader.ReadBigEndian(4));
				return negotiation;
			}
			int type = (first & 0x30) >> 4;
			if (type == 3) {
				RetryPacket retry = new RetryPacket();
				retry.destinationId = destination;
				retry.SetSourceConnectionId(source);
				retry.SetVersion(version);
				byte[] rest = reader.ReadRest();
				if (rest.Length < 16) throw new ApiException(-1, "Failed to decode RETRY packet.");
				retry.Token = StringUtil2.Copy(rest, 0, rest.Length - 16);
				retry.Tag = StringUtil2.Copy(rest, rest.Length - 16, 16);
				retry.Pseudo = StringUtil2.Copy(reader.GetArray(), start, reader.GetLength() - start - 16);
				tls.OnRetry(retry);
				return retry;
			}
			LongHeaderPacket packet;
			if (type == 0) packet = new InitialPacket();
			else if (type == 1) packet = new ZeroRttPacket();
			else packet = new HandshakePacket();
			packet.destinationId = destination;
			packet.SetSourceConnectionId(source);
			packet.SetVersion(version);
			if (type == 0) ((InitialPacket)packet).Token = reader.ReadBytes((int)reader.ReadVarInt());
			long length = reader.ReadVarInt();
			if (length < 0 || length > reader.GetRemaining()) throw new ApiException(-1, "Failed to decode the packet length.");
			packet.Open(reader, tls, start, reader.GetPosition() + (int)length, tls.GetReadKeys(packet.GetPacketNumberSpace()));
			return packet;
		}

		/// <summary>Removes header protection, decrypts the payload that ends at end and reads its frames.</summary>
		protected void Open(PacketBuffer2 reader, TlsSession tls, int start, int end, PacketKeys keys) {
			if (keys == null) throw new ApiException(-1, "No keys to decrypt the " + GetTypeName() + " packet.");
			int pnOffset = reader.GetPosition();
			if (end - pnOffset < 20) throw new ApiException(-1, "The " + GetTypeName() + " packet is too short.");
			byte[] data = StringUtil2.Copy(reader.GetArray(), start, end - start);
			int pnLength = keys.UnprotectHeader(data, 0, pnOffset - start);
			long truncated = 0;
			for (int i = 0; i < pnLength; i++) truncated = truncated << 8 | data[pnOffset - start + i];
			packetNumber = DecodePacketNumber(tls.GetLargestReceived(GetPacketNumberSpace()), truncated, pnLength * 8);
			int headerLength = pnOffset - start + pnLength;
			byte[] header = StringUtil2.Copy(data, 0, headerLength);
			byte[] sealedData = StringUtil2.Copy(data, headerLength, data.Length - headerLength);
			byte[] plain = keys.Open(packetNumber, header, sealedData);
			frames = Frame2.ParseFrames(plain);
			encodedLength = end - start;
			reader.SetPosition(end);
		}

		/// <summary>RFC 9000, appendix A.3.</summary>
		public static long DecodePacketNumber(long largest, long truncated, int bits) {
			long expected = largest + 1;
			long window = 1L << bits;
			long half = window / 2;
			long candidate = (expected & ~(window - 1)) | truncated;
			if (candidate <= expected - half && candidate < (1L << 62) - window) return candidate + window;
			if (candidate > expected + half && candidate >= window) return candidate - window;
			return candidate;
		}

		public override string ToString() {
			StringBuilder text = new StringBuilder(GetTypeName() + " (PkNum: " + packetNumber + ", DCID: " + PacketHeaderFactory.ToHex(destinationId) + ") [");
			for (int i = 0; i < frames.Count; i++) text.Append((i > 0 ? ", " : "") + frames[i]);
			return text.Append("]").ToString();
		}
	}

	/// <summary>A long header packet: version, destination and source connection ids.</summary>
	internal abstract class LongHeaderPacket : QuicPacket {
		protected int version = 1;
		protected byte[] sourceId = new byte[0];
		protected abstract int TypeBits { get; }

		public void SetVersion(long value) { version = (int)value; }
		public int GetVersion() { return version; }
		public void SetSourceConnectionId(byte[] id) { sourceId = id ?? new byte[0]; }
		public void SetDestinationConnectionId(byte[] id) { destinationId = id ?? new byte[0]; }
		/// <summary>The source connection id.</summary>
		public byte[] GetSourceConnectionId() { return sourceId; }
		/// <summary>The destination connection id.</summary>
		public byte[] GetDestinationConnectionId() { return destinationId; }

		protected virtual void WriteToken(PacketBuffer2 output, TlsSession tls) { }

		protected override void WriteHeader(PacketBuffer2 output, TlsSession tls, int payloadLength) {
			output.WriteUInt8(0xC0 | TypeBits << 4 | (PacketNumberLength - 1));
			output.WriteInt32(version);
			output.WriteUInt8(destinationId.Length);
			output.Write(destinationId);
			output.WriteUInt8(sourceId.Length);
			output.Write(sourceId);
			WriteToken(output, tls);
			output.WriteVarInt(payloadLength);
		}
	}

	internal sealed class InitialPacket : LongHeaderPacket {
		public byte[] Token = new byte[0];
		protected override int TypeBits { get { return 0; } }
		public override int GetPacketNumberSpace() { return 0; }
		public override string GetTypeName() { return "Initial"; }
		/// <summary>The version (after a Retry, the Retry's).</summary>
		public void SetRetryVersion(int value) { version = value; }
		/// <summary>The token of the server's Retry goes in every later Initial.</summary>
		protected override void WriteToken(PacketBuffer2 output, TlsSession tls) { output.WriteBytesWithLength(tls.GetRetryToken()); }
		protected override PacketKeys GetWriteKeys(TlsSession tls) { return tls.GetWriteKeys(0); }
	}

	internal sealed class HandshakePacket : LongHeaderPacket {
		protected override int TypeBits { get { return 2; } }
		public override int GetPacketNumberSpace() { return 1; }
		public override string GetTypeName() { return "Handshake"; }
		protected override PacketKeys GetWriteKeys(TlsSession tls) { return tls.GetWriteKeys(1); }
	}

	/// <summary>0-RTT: this client sends none; a received one is read with the application keys.</summary>
	internal sealed class ZeroRttPacket : LongHeaderPacket {
		protected override int TypeBits { get { return 1; } }
		public override int GetPacketNumberSpace() { return 2; }
		public override string GetTypeName() { return "0-RTT"; }
		protected override PacketKeys GetWriteKeys(TlsSession tls) { return null; }
	}

	/// <summary>Retry (RFC 9000 17.2.5): the server's new connection id, token and integrity tag.</summary>
	internal sealed class RetryPacket : LongHeaderPacket {
		public byte[] Token = new byte[0];
		public byte[] Tag = new byte[0];
		/// <summary>The packet as received, without its tag (the end of the Retry pseudo-packet).</summary>
		public byte[] Pseudo = new byte[0];
		protected override int TypeBits { get { return 3; } }
		public override int GetPacketNumberSpace() { return -1; }
		public override string GetTypeName() { return "Retry"; }
		public byte[] GetToken() { return Token; }
		public byte[] GetTag() { return Tag; }
		public byte[] GetSourceId() { return sourceId; }
		protected override PacketKeys GetWriteKeys(TlsSession tls) { return null; }
		public override void WriteProtected(PacketBuffer2 output, TlsSession tls) { throw new ApiException(-1, "A client sends no Retry packet."); }
	}

	internal sealed class VersionNegotiationPacket : LongHeaderPacket {
		public List<int> Versions = new List<int>();
		protected override int TypeBits { get { return 0; } }
		public override int GetPacketNumberSpace() { return -1; }
		public override string GetTypeName() { return "VersionNegotiation"; }
		protected override PacketKeys GetWriteKeys(TlsSession tls) { return null; }
		public override void WriteProtected(PacketBuffer2 output, TlsSession tls) { throw new ApiException(-1, "A client sends no Version Negotiation packet."); }
	}

	/// <summary>The short header packet of the application data space.</summary>
	internal sealed class OneRttPacket : QuicPacket {
		public override int GetPacketNumberSpace() { return 2; }
		public override string GetTypeName() { return "1-RTT"; }
		/// <summary>The destination connection id.</summary>
		public void SetDestinationConnectionId(byte[] id) { destinationId = id ?? new byte[0]; }
		protected override void WriteHeader(PacketBuffer2 output, TlsSession tls, int payloadLength) {
			output.WriteUInt8(0x40 | (PacketNumberLength - 1));
			output.Write(destinationId);
		}
		protected override PacketKeys GetWriteKeys(TlsSession tls) { return tls.GetWriteKeys(2); }
	}

	/// <summary>The AEAD and header protection keys of one packet number space and direction (RFC 9001 5.1).</summary>
	internal sealed class PacketKeys {
		private readonly GcmCipher aead;
		private readonly byte[] iv;
		private readonly System.Security.Cryptography.ICryptoTransform headerCipher;

		public PacketKeys(string hash, byte[] secret, int keyLength) {
			aead = new GcmCipher(CipherSuiteNames.HkdfExpandLabel(hash, secret, Encoding.ASCII.GetBytes("quic key"), CharsetHolder.Empty, keyLength, 0));
			iv = CipherSuiteNames.HkdfExpandLabel(hash, secret, Encoding.ASCII.GetBytes("quic iv"), CharsetHolder.Empty, 12, 0);
			byte[] hp = CipherSuiteNames.HkdfExpandLabel(hash, secret, Encoding.ASCII.GetBytes("quic hp"), CharsetHolder.Empty, keyLength, 0);
			var aes = System.Security.Cryptography.Aes.Create();
			aes.Mode = System.Security.Cryptography.CipherMode.ECB;
			aes.Padding = System.Security.Cryptography.PaddingMode.None;
			aes.Key = hp;
			headerCipher = aes.CreateEncryptor();
		}

		private byte[] Nonce(long packetNumber) {
			byte[] nonce = (byte[])iv.Clone();
			for (int i = 0; i < 8; i++) nonce[11 - i] ^= (byte)(packetNumber >> (8 * i));
			return nonce;
		}

		public byte[] Seal(long packetNumber, byte[] header, byte[] plain) { return aead.Encrypt(Nonce(packetNumber), header, plain); }

		public byte[] Open(long packetNumber, byte[] header, byte[] sealedData) {
			if (sealedData.Length < 16) throw new ApiException(-1, "The packet payload is too short.");
			byte[] body = StringUtil2.Copy(sealedData, 0, sealedData.Length - 16);
			byte[] tag = StringUtil2.Copy(sealedData, sealedData.Length - 16, 16);
			try {
				return aead.Decrypt(Nonce(packetNumber), header, body, tag);
			}
			catch (System.Security.Cryptography.CryptographicException) {
				throw new ApiException(-1, "Failed to decrypt the packet.");
			}
		}

		private byte[] Mask(byte[] data, int sampleOffset) {
			byte[] mask = new byte[16];
			headerCipher.TransformBlock(data, sampleOffset, 16, mask, 0);
			return mask;
		}

		/// <summary>Masks the first byte and the packet number of a packet written at start.</summary>
		public void ProtectHeader(byte[] data, int start, int pnOffset, int pnLength) {
			byte[] mask = Mask(data, pnOffset + 4);
			data[start] ^= (byte)(mask[0] & ((data[start] & 0x80) != 0 ? 0x0F : 0x1F));
			for (int i = 0; i < pnLength; i++) data[pnOffset + i] ^= mask[1 + i];
		}

		/// <summary>Unmasks the first byte and the packet number in place; gives the packet number length.</summary>
		public int UnprotectHeader(byte[] data, int start, int pnOffset) {
			byte[] mask = Mask(data, pnOffset + 4);
			data[start] ^= (byte)(mask[0] & ((data[start] & 0x80) != 0 ? 0x0F : 0x1F));
			int pnLength = (data[start] & 0x03) + 1;
			for (int i = 0; i < pnLength; i++) data[pnOffset + i] ^= mask[1 + i];
			return pnLength;
		}
	}

	/// <summary>The text form of ids and tokens in the logs.</summary>
	internal static class PacketHeaderFactory {
		public static string ToHex(byte[] data) {
			if (data == null) return "";
			StringBuilder text = new StringBuilder(data.Length * 2);
			foreach (byte value in data) text.Append(value.ToString("x2"));
			return text.ToString();
		}
	}

	/// <summary>A sent packet kept for loss detection: number, send time, size, ack-eliciting,
	/// in flight.</summary>
	internal sealed class SentPacketInfo {
		internal long packetNumber;
		internal long timeSent;
		internal int size;
		internal bool ackEliciting;
		internal bool inFlight;
		private readonly QuicPacket packet;

		public SentPacketInfo(QuicPacket packet, long sentTime) {
			this.packet = packet;
			packetNumber = packet.GetPacketNumber();
			timeSent = sentTime;
			size = packet.GetEncodedLength();
			ackEliciting = packet.IsAckEliciting();
			inFlight = packet.IsInFlight();
		}

		public QuicPacket GetPacket() { return packet; }
		/// <summary>True in the application data space, where the peer's ACK delay counts (RFC 9002 5.3).</summary>
		public bool IsApplicationData() { return packet.GetPacketNumberSpace() == 2; }
	}

	/// <summary>The CRYPTO data of one packet number space, reassembled in order.</summary>
	internal sealed class CryptoStream {
		private long delivered;
		private readonly SortedDictionary<long, byte[]> pending = new SortedDictionary<long, byte[]>();
		private readonly System.IO.MemoryStream ready = new System.IO.MemoryStream();

		/// <summary>Takes a CRYPTO frame's data: -1 when all of it came before, 1 when it lies beyond a gap
		/// (kept for later), 0 when it continues the stream (ReadAvailable() then gives the new bytes).</summary>
		public int Receive(long offset, byte[] data) {
			if (offset + data.Length <= delivered) return -1;
			if (offset > delivered) {
				pending[offset] = data;
				return 1;
			}
			Append(offset, data);
			bool more = true;
			while (more) {
				more = false;
				foreach (KeyValuePair<long, byte[]> entry in pending) {
					if (entry.Key > delivered) break;
					pending.Remove(entry.Key);
					if (entry.Key + entry.Value.Length > delivered) Append(entry.Key, entry.Value);
					more = true;
					break;
				}
			}
			return 0;
		}

		private void Append(long offset, byte[] data) {
			int skip = (int)(delivered - offset);
			ready.Write(data, skip, data.Length - skip);
			delivered += data.Length - skip;
		}

		/// <summary>The bytes that came in order since the last call.</summary>
		public byte[] ReadAvailable() {
			byte[] data = ready.ToArray();
			ready.SetLength(0);
			return data;
		}

		/// <summary>The number of bytes delivered in order so far.</summary>
		public long GetDeliveredLength() { return delivered; }

		public void Reset() {
			delivered = 0;
			pending.Clear();
			ready.SetLength(0);
		}
	}
}
