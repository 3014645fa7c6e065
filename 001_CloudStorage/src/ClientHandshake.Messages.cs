/*
 * Splits incoming handshake bytes into messages, each with a one-byte type and a three-byte
 * big-endian length, and passes each complete message to jz. jz switches on the type and runs that
 * message's handler. ProcessHandshakeRecord walks a reader that holds Offset bytes of a record and
 * keeps a trailing partial message in bvb. ProcessHandshakeData prepends the bytes left over in
 * bul from the previous call and keeps the new remainder there. t checks a HELLO_RETRY_REQUEST's
 * selected group against a fixed list, and b decides whether to answer a renegotiation request.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage
{
  internal sealed partial class ClientHandshake : HandshakeBase
  {
    /// <summary>
    /// Offset is the number of record bytes still unread in Input. Each message spans its body
    /// length plus the 4 header bytes: a header length of 40 gives 44, and with Offset 100 that
    /// leaves 56 for the next pass.
    /// </summary>
    internal async Task ProcessHandshakeRecord(ByteReader Input, int Offset)
    {
      while (Offset > 0)
      {
        int recordPosition = Input.GetPosition();
        int recordLength = Input.GetUInt24At(recordPosition + 1);
        int chunkLength = recordLength + 4;
        if (chunkLength == Offset)
        {
          // An exact fit is parsed straight from Input without copying it.
          await jz(Input);
          bvb = null;
          Offset -= chunkLength;
        }
        else if (chunkLength < Offset)
        {
          // Copying gives the handler a reader holding only this message's bytes.
          ByteReader chunk = new ByteReader(Input.ReadBytes(chunkLength));
          await jz(chunk);
          bvb = null;
          Offset -= chunkLength;
        }
        else
        {
          // A message that runs past the record is saved from its header onward, and setting
          // Offset to zero ends the loop.
          bvb = Input.CopyFrom(recordPosition);
          Offset = 0;
        }
      }
    }

    /// <summary>
    /// With 3 leftover bytes in bul and a 10-byte payload, the working buffer holds 13 bytes, with
    /// the leftover first.
    /// </summary>
    internal async Task ProcessHandshakeData(byte[] payload)
    {
      int prefixLength = bul != null ? bul.Length : 0;
      ByteReader buffer = new ByteReader(prefixLength + payload.Length);
      if (prefixLength > 0)
        buffer.Write(bul);
      buffer.Write(payload);
      buffer.Rewind();
      // The loop needs the 4-byte header before it reads a length. A buffer holding exactly a
      // header is a message with an empty body and is handled like any other.
      while (buffer.GetRemaining() >= 4)
      {
        // The length is peeked from the three bytes after the type byte without moving the
        // position. For example, bytes 00 01 02 give 258, so 262 bytes are needed.
        int messageLength = StringUtil2.ReadBigEndian(buffer.CopyRange(buffer.GetPosition() + 1, 3), 0, 3);
        // An incomplete message stays in the buffer and waits for more data.
        if (buffer.GetRemaining() < messageLength + 4)
          break;
        ByteReader chunk = new ByteReader(buffer.ReadBytes(messageLength + 4));
        await jz(chunk);
      }
      // Whatever is unread, possibly nothing, becomes the prefix for the next call.
      bul = buffer.ReadBytes(buffer.GetRemaining());
    }

    /// <summary>
    /// A second HELLO_RETRY_REQUEST on the same bun is passed to c with code 10.
    /// </summary>
    internal async Task t(ByteReader buffer, int messageLength)
    {
      if (bun.HelloRetried)
        await c(10, "HELLO_RETRY_REQUEST can only be sent once.");
      bun.HelloRetried = true;
      int suiteId = buffer.ReadInt16();
      // The count starts at 2 for the suite field. The total must equal the body length: if e
      // reports 8, the body must be 10.
      int extensionsLength = 2;
      ObjectList2 extensionTypes = new ObjectList2();
      ObjectList2 extensionData = new ObjectList2();
      extensionsLength += ClientHandshake.e(buffer, 2, 2, 2, extensionTypes, extensionData);
      if (extensionsLength != messageLength)
        await c(50, "Invalid length of HELLO_RETRY_REQUEST");
      int groupId = 0;
      for (int index = 0; index < extensionTypes.Count; index++)
      {
        int extensionType = (int) extensionTypes[index];
        // Extension 51 is key_share in TLS 1.3. Its first two bytes are read big-endian, so 01 02
        // gives 258.
        if (extensionType == 51)
        {
          byte[] groupBytes = (byte[]) extensionData[index];
          groupId = groupBytes[0] & 0xFF;
          groupId <<= 8;
          groupId |= groupBytes[1] & 0xFF;
          break;
        }
      }
      // Zero means no extension 51 was present.
      if (groupId == 0)
        await c(50, "Cannot find group id in HELLO_RETRY_REQUEST");
      bool groupFound = false;
      // The group is accepted only if one of these names maps to it through
      // HostNameMatcher.GroupCode.
      string[] groupNames = StringUtil2.SplitBy("ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192", ",", true, false);
      for (int nameIndex = 0; nameIndex < groupNames.Length; nameIndex++)
      {
        string groupName = groupNames[nameIndex];
        int namedGroupId = HostNameMatcher.GroupCode(groupName);
        if (namedGroupId == groupId)
        {
          groupFound = true;
          break;
        }
      }
      if (!groupFound)
        await c(50, "Cannot find a matching group id in HELLO_RETRY_REQUEST, the selected groupid is: " + groupId.ToString());
      bun.RetryGroup = groupId;
      await pI();
    }

    /// <summary>
    /// bodyEnd is the whole message's span measured from startPosition, which j and cQ use. The
    /// type numbers follow TLS handshake numbering, as the logged names show.
    /// </summary>
    internal async Task jz(ByteReader buffer)
    {
      int startPosition = buffer.GetPosition();
      byte messageType = buffer.ReadUInt8();
      int bodyLength = buffer.ReadUInt24();
      int bodyEnd = bodyLength + 4;
      switch (messageType)
      {
        case 0:
          await b(buffer, bodyLength);
          break;
        case 1:
          // bup is replaced with a fresh reader, except when bvp is set and bun has already
          // retried.
          if (!(bvp && bun != null && bun.HelloRetried))
            bup = new ByteReader();
          j(messageType, buffer, startPosition, bodyEnd);
          if (bvj)
            cQ("ClientHello", buffer.CopyRange(startPosition, bodyEnd));
          await Q(buffer, bodyLength);
          break;
        case 2:
          if (bvj)
            cQ("ServerHello", buffer.CopyRange(startPosition, bodyEnd));
          j(messageType, buffer, startPosition, bodyEnd);
          await x(buffer, bodyLength);
          break;
        case 4:
          if (bvj)
            cQ("NEW_SESSION_TICKET", buffer.CopyRange(startPosition, bodyEnd));
          // jL returns the bytes it consumed, which must match the declared body length.
          int parsedLength = jL(buffer);
          if (parsedLength != bodyLength)
            await c(50, "Invalid NEW_SESSION_TICKET length.");
          break;
        case 6:
          if (bvj)
            cQ("Tls_1_3_HELLO_RETRY_REQUEST", buffer.CopyRange(startPosition, bodyEnd));
          j(messageType, buffer, startPosition, bodyEnd);
          await t(buffer, bodyLength);
          break;
        case 8:
          if (bvj)
            cQ("EncryptedExtensions", buffer.CopyRange(startPosition, bodyEnd));
          j(messageType, buffer, startPosition, bodyEnd);
          int encryptedLength = await jB(buffer);
          if (encryptedLength != bodyLength)
            await c(50, "Invalid Encrypted Extensions length.");
          break;
        case 11:
          if (bvj)
            cQ("CERTIFICATE", buffer.CopyRange(startPosition, bodyEnd));
          j(messageType, buffer, startPosition, bodyEnd);
          await g(buffer, bodyLength);
          break;
        case 12:
          j(messageType, buffer, startPosition, bodyEnd);
          await a(buffer, bodyLength);
          break;
        case 13:
          j(messageType, buffer, startPosition, bodyEnd);
          if (bvp)
            await W(buffer, bodyLength);
          else
            await z(buffer, bodyLength);
          break;
        case 14:
          j(messageType, buffer, startPosition, bodyEnd);
          await IR(bodyLength);
          break;
        case 15:
          if (bvj)
            cQ("CERTIFICATE_VERIFY", buffer.CopyRange(startPosition, bodyEnd));
          // For types 15 and 20, the handler runs before j, while the other types call j first.
          await e(buffer, bodyLength);
          j(messageType, buffer, startPosition, bodyEnd);
          break;
        case 16:
          j(messageType, buffer, startPosition, bodyEnd);
          await cU(buffer, bodyLength);
          IC(bun);
          break;
        case 20:
          if (bvj)
            cQ("FINISHED", buffer.CopyRange(startPosition, bodyEnd));
          await cL(buffer, bodyLength);
          j(messageType, buffer, startPosition, bodyEnd);
          if (bvp)
          {
            if (bun.IsClient)
            {
              Ix(false);
              if (bun.CertificateRequested)
              {
                await pX();
                await Cq();
              }
              await IH(bun);
            }
            IE(bun);
          }
          else if (buk && l || !buk && !l)
          {
            // This branch runs when buk and l are both true or both false.
            await pr();
            await IH(bun);
          }
          // pW runs after every FINISHED message, whichever branch was taken.
          await pW();
          break;
        default:
          // Unknown types are only reported.
          ReportSslStatus("Unexpected Handshake message: " + messageType.ToString());
          break;
      }
    }

    /// <summary>
    /// The second argument is unused. The method acts only when buo is 10. If K returns false, cM
    /// is called with 1 and 100, which the status text names as a no-renegotiation alert. Otherwise
    /// pI runs.
    /// </summary>
    internal async Task b(ByteReader buffer, int reserved)
    {
      ReportSslStatus("HelloRequest message received; server wants to renegotiate connection");
      if (buo == 10)
      {
        if (!K())
        {
          ReportSslStatus("Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
          await cM(1, 100);
        }
        else
        {
          await pI();
        }
      }
    }
  }
}
