using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace CloudStorage {
	/// <summary>
	/// The QUIC transport parameters of one side (RFC 9000, section 18): idle timeout (MaxIdleTimeout, ms), connection data limit
	/// (MaxData), bidirectional and unidirectional stream limits (MaxStreamsBidi, MaxStreamsUni), ACK delay exponent (AckDelayExponent), max ACK delay (MaxAckDelay, ms),
	/// the initial data limit of each stream (StreamData) and the initial source connection id (InitialSourceConnectionId); Encode and
	/// Decode give their TLS extension form.
	/// </summary>
	internal sealed class TransportParameters {
		public int MaxIdleTimeout = 30000;
		public long MaxData = 1048576;
		public long MaxStreamsUni = 100;
		public int MaxStreamsBidi = 100;
		public int AckDelayExponent = 3;
		public int MaxAckDelay = 25;
		public long StreamData = 262144;
		/// <summary>The peer's initial data limit of the unidirectional streams this side opens.</summary>
		public long StreamDataUni = 262144;
		public byte[] InitialSourceConnectionId = new byte[0];

		/// <summary>The quic_transport_parameters extension value.</summary>
		public byte[] Encode() {
			PacketBuffer2 output = new PacketBuffer2();
			Put(output, 0x01, MaxIdleTimeout);
			Put(output, 0x04, MaxData);
			Put(output, 0x05, StreamData);
			Put(output, 0x06, StreamData);
			Put(output, 0x07, StreamData);
			Put(output, 0x08, MaxStreamsBidi);
			Put(output, 0x09, MaxStreamsUni);
			Put(output, 0x0a, AckDelayExponent);
			Put(output, 0x0b, MaxAckDelay);
			output.WriteVarInt(0x0f);
			output.WriteBytesWithLength(InitialSourceConnectionId);
			return output.ToArray();
		}

		/// <summary>Reads the peer's quic_transport_parameters extension value (absent ones are 0, as RFC 9000 says,
		/// but the ACK delay exponent 3 and max ACK delay 25).</summary>
		public static TransportParameters Decode(byte[] data) {
			TransportParameters result = new TransportParameters { MaxIdleTimeout = 0, MaxData = 0, MaxStreamsUni = 0, MaxStreamsBidi = 0, StreamData = 0, StreamDataUni = 0 };
			PacketBuffer2 input = new PacketBuffer2(data);
			while (input.GetRemaining() > 0) {
				long id = input.ReadVarInt();
				int length = (int)input.ReadVarInt();
				byte[] value = input.ReadBytes(length);
				PacketBuffer2 field = new PacketBuffer2(value);
				switch (id) {
					case 0x01: result.MaxIdleTimeout = (int)field.ReadVarInt(); break;
					case 0x04: result.MaxData = field.ReadVarInt(); break;
					// initial_max_stream_data_bidi_remote: the peer's limit for the streams this side opens.
					case 0x06: result.StreamData = field.ReadVarInt(); break;
					case 0x07: result.StreamDataUni = field.ReadVarInt(); break;
					case 0x08: result.MaxStreamsBidi = (int)field.ReadVarInt(); break;
					case 0x09: result.MaxStreamsUni = field.ReadVarInt(); break;
					case 0x0a: result.AckDelayExponent = (int)field.ReadVarInt(); break;
					case 0x0b: result.MaxAckDelay = (int)field.ReadVarInt(); break;
					case 0x0f: result.InitialSourceConnectionId = value; break;
				}
			}
			return result;
		}

		public override string ToString() {
			return "IdleTimeout: " + MaxIdleTimeout + ", MaxData: " + MaxData + ", MaxStreamData: " + StreamData + ", MaxStreamsBidi: " + MaxStreamsBidi + ", MaxStreamsUni: " + MaxStreamsUni + ", AckDelayExponent: " + AckDelayExponent + ", MaxAckDelay: " + MaxAckDelay;
		}

		private static void Put(PacketBuffer2 output, int id, long value) {
			output.WriteVarInt(id);
			output.WriteVarInt(PacketBuffer2.GetVarIntLength(value));
			output.WriteVarInt(value);
		}
	}

	/// <summary>The connection ids of a QUIC client: its own (GetLocalId), the server's (GetRemoteId, first a random one, then the one
	/// the server chose), the original destination id (GetOriginalId) and the spare ids the server issued.</summary>
	internal sealed class ConnectionIdSource {
		private readonly byte[] local = Random(8);
		private readonly byte[] original = Random(8);
		private byte[] remote;
		private readonly SortedDictionary<long, byte[]> spare = new SortedDictionary<long, byte[]>();

		public ConnectionIdSource() { remote = original; }

		public byte[] GetLocalId() { return local; }
		public byte[] GetRemoteId() { return remote; }
		public byte[] GetOriginalId() { return original; }
		/// <summary>The server's source id (from its Initial or Retry packet) becomes the destination id.</summary>
		public void SetRemoteId(byte[] id) { if (id != null && id.Length > 0) remote = id; }
		/// <summary>A NEW_CONNECTION_ID from the server.</summary>
		public void AddSpareId(byte[] id, long sequence) { spare[sequence] = id; }

		private static byte[] Random(int length) {
			byte[] id = new byte[length];
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(id);
			return id;
		}
	}

	/// <summary>CONNECTION_CLOSE (28: a transport error with the frame type that caused it, 29: an application error).</summary>
	internal sealed class ConnectionError : Frame2 {
		/// <summary>The error code.</summary>
		public long ErrorCode;
		/// <summary>The reason phrase (UTF-8).</summary>
		public byte[] Reason = new byte[0];
		public long ErrorFrameType;

		public ConnectionError(int type) { frameType = type; }
		public ConnectionError(int type, long code, string reason, int errorFrameType) {
			frameType = type;
			ErrorCode = code;
			Reason = Encoding.UTF8.GetBytes(reason ?? "");
			ErrorFrameType = errorFrameType;
		}

		/// <summary>The reason phrase.</summary>
		public string GetReason() { return Encoding.UTF8.GetString(Reason); }
		public override bool IsAckEliciting() { return false; }

		public override void ReadFrom(PacketBuffer2 a) {
			ErrorCode = a.ReadVarInt();
			if (frameType == 28) ErrorFrameType = a.ReadVarInt();
			long length = a.ReadVarInt();
			if (length < 0 || length > a.GetRemaining()) throw new ApiException(-1, "Failed to decode CONNECTION_CLOSE frame.");
			Reason = a.ReadBytes((int)length);
		}

		public override void WriteTo(PacketBuffer2 a) {
			a.WriteUInt8(frameType);
			a.WriteVarInt(ErrorCode);
			if (frameType == 28) a.WriteVarInt(ErrorFrameType);
			a.WriteBytesWithLength(Reason);
		}

		public override string ToString() { return "CONNECTION_CLOSE: (Error: " + ErrorCode + ", Reason: " + GetReason() + ")"; }
	}

	/// <summary>HANDSHAKE_DONE (server to client: the handshake is confirmed).</summary>
	internal sealed class HandshakeDoneFrame : Frame2 {
		public HandshakeDoneFrame() { frameType = 30; }
		public override void WriteTo(PacketBuffer2 a) { a.WriteUInt8(30); }
		public override string ToString() { return "HANDSHAKE_DONE"; }
	}
}
