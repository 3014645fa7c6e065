/*
 * Implements individual client-side handshake steps and message builders, each called separately
 * and coordinated through shared fields: buo holds a numeric step code, bup accumulates handshake
 * bytes, and bun/bum hold connection parameters. Incoming steps parse a ByteReader and check buo
 * before acting, throwing ApiException when a check fails. Outgoing steps build a ByteReader, send
 * it, and then report status text. After negotiation, the logger step resets that shared state,
 * sets buo to 10 and records the negotiated values in bvy.
 */
using System;
using System.Security.Cryptography;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal sealed partial class ClientHandshake : HandshakeBase
    {
        private async Task RsaKeyExchangeHandler(ByteReader input)
        {
            RSAParameters rsaParams = default(RSAParameters);
            // Position before the modulus length prefix, so the raw length-prefixed modulus and
            // exponent can be copied out below.
            int modulusLength = input.GetPosition();
            // Each value is read as a two-byte length followed by that many bytes.
            rsaParams.Modulus = input.ReadBytes(input.ReadInt16());
            rsaParams.Exponent = input.ReadBytes(input.ReadInt16());
            int exponentLength = input.GetPosition();
            // Copies the modulus and exponent exactly as received, including both length prefixes,
            // so they can be passed on to S.
            byte[] exponentBytes = input.CopyRange(modulusLength, exponentLength - modulusLength);
            // Default before TLS 1.2 is the combined MD5SHA1 hash for RSA-authenticated suites and
            // SHA1 for all others.
            string hashAlgorithm = bun.ReadState.Suite.UsesRsaAuthentication() ? "MD5SHA1" : "SHA1";
            if (bun.IsTls12())
            {
                // TLS 1.2 adds a two-byte algorithm code here, which must be consumed before the
                // signature is read.
                int hashCode = input.ReadInt16();
                if (bun.ReadState.Suite.UsesRsaAuthentication())
                {
                    // For RSA-authenticated suites, the default follows the PRF hash: SHA384 when
                    // PrfHashId is 2, otherwise SHA256.
                    hashAlgorithm = "SHA256";
                    if (bun.PrfHashId == 2)
                    {
                        hashAlgorithm = "SHA384";
                    }
                }
                // With signature algorithms in play, the two-byte code from the peer overrides any
                // default chosen above. Its high byte is the hash (2 = SHA1 up to 6 = SHA512) for
                // any signature byte.
                if ((hashCode >> 8) == 2)
                {
                    hashAlgorithm = "SHA1";
                }
                else if ((hashCode >> 8) == 3)
                {
                    hashAlgorithm = "SHA224";
                }
                else if ((hashCode >> 8) == 4)
                {
                    hashAlgorithm = "SHA256";
                }
                else if ((hashCode >> 8) == 5)
                {
                    hashAlgorithm = "SHA384";
                }
                else if ((hashCode >> 8) == 6)
                {
                    hashAlgorithm = "SHA512";
                }
                else
                {
                    // For an unknown high byte, only a status line is written, and hashAlgorithm
                    // keeps the default chosen above. For example, 0x0401 gives SHA256, while
                    // 0x0701 keeps that default.
                    ReportSslStatus("onServerRSAKeyExchange: Unknown hash algorithm value 0x" + StringUtil2.HexOf(hashCode));
                }
            }
            await S(exponentBytes, input, hashAlgorithm, false);
            // Runs only after S completes, so if S throws, no temporary key is stored.
            bun.SetTemporaryRsaKey(rsaParams);
        }

        private async Task ServerHelloDoneProcessor(int sequence)
        {
            ReportSslStatus("ServerHelloDone message received");
            // Step code 8 is what the Finished and ClientKeyExchange checks below accept.
            buo = 8;
            pd();
            try
            {
                if (bun.CertificateRequested)
                {
                    await pX();
                }
                await pZ();
                if (bun.CertificateRequested)
                {
                    await Cq();
                }
                await pr();
                await IH(bun);
            }
            finally
            {
                // In finally so pB runs even when one of the earlier steps throws.
                await pB();
            }
        }

        private async Task FinishedMessageVerifier(ByteReader input, int verifyLength)
        {
            if (bwf)
            {
                pe();
            }
            // A Finished message is accepted only in step 8. Any other step goes to the
            // unexpected-message path, which always throws.
            if (buo != 8)
            {
                await IV("Finished");
            }
            byte[] theirVerify = input.ReadBytes(verifyLength);
            cQ("theirVerify", theirVerify);
            byte[] label = bum.GetFinishedLabel(false);
            cQ("label", label);
            // The locally computed verify data must match the peer's bytes exactly. Any difference
            // sends an alert and throws code 286.
            byte[] ourVerify = f(bum, label, false);
            cQ("ourVerify", ourVerify);
            if (!StringUtil2.BytesEqual(ourVerify, theirVerify))
            {
                await cM(2, 40);
                throw new ApiException(286, "Could not verify the Finished message received");
            }
            ReportSslStatus("Finished message received and verified successfully");
        }

        private async Task ClientKeyExchangeSender(ByteReader writer, int protocolVersion)
        {
            // Accepts step code 4 or 8. Any other code aborts through the unexpected-message path.
            if (buo != 8 && buo != 4)
            {
                await IV("ClientKeyExchange");
            }
            int messageType = bun.ReadState.Suite.GetKeyExchangeKind();
            // The key exchange kind picks the builder: 1 or 2 goes to cY, 11 through 15 go to IM,
            // and every other value goes to ch.
            if (messageType == 1 || messageType == 2)
            {
                cY(writer, protocolVersion);
            }
            else if (messageType >= 11 && messageType <= 15)
            {
                IM(writer);
            }
            else
            {
                ch(writer, protocolVersion);
            }
        }

        private async Task NegotiatedParamsLogger()
        {
            string summary = "Negotiated SSL parameters:";
            summary += " Protocol: ";
            string protocolName = "";
            short protocolVersion = bum.Version;
            switch (protocolVersion)
            {
                // Cases are the two-byte wire versions 0x0300 through 0x0304. Any other value
                // yields an empty name, which is also what gets stored in bvy.
                case 768:
                    protocolName = "SSL3";
                    break;
                case 769:
                    protocolName = "TLS1";
                    break;
                case 770:
                    protocolName = "TLS1.1";
                    break;
                case 771:
                    protocolName = "TLS1.2";
                    break;
                case 772:
                    protocolName = "TLS1.3";
                    break;
                default:
                    protocolName = "";
                    break;
            }
            summary += protocolName;
            CipherSuiteNames cipher = bum.ReadState.Suite;
            // GetKeyLength() is multiplied by 8, so a 16 from GetKeyLength() is reported as 128.
            summary = summary + " Cipher: " + cipher.GetCipherName() + " Cipher strength: " + (cipher.GetKeyLength() * 8).ToString();
            if (!cipher.IsAead())
            {
                summary = summary + " Hash: " + cipher.GetMacHash();
                // Unlike cipher strength, the MAC length goes through ToHexPadded with width 4
                // instead of decimal text.
                summary = summary + " Hash Strength: " + StringUtil2.ToHexPadded(cipher.GetMacLength(), 4);
            }
            string keyExchangeName = "";
            // When bvp is set, the group name comes from the key agreement, not from the suite,
            // and both signature schemes are added, with 0 shown as "None".
            if (bvp)
            {
                keyExchangeName = HostNameMatcher.GroupName(bum.KeyAgreement.GetGroup());
            }
            else
            {
                keyExchangeName = cipher.GetKeyExchangeName();
            }
            summary = summary + " Key exchange: " + keyExchangeName + " Key exchange strength: " + bum.GetKeyExchangeBits().ToString();
            if (bvp)
            {
                summary = summary + " Local Signature scheme: " + (bum.LocalSignatureScheme == 0 ? "None" : HostNameMatcher.SchemeName(bum.LocalSignatureScheme));
                summary = summary + " Remote Signature scheme: " + (bum.PeerSignatureScheme == 0 ? "None" : HostNameMatcher.SchemeName(bum.PeerSignatureScheme));
            }
            // Stores the same values shown in the summary in bvy under fixed keys, so callers can
            // read them without parsing the text.
            CollectionUtil.Store(bvy, "SSLNegotiatedVersion", protocolName);
            CollectionUtil.Store(bvy, "SSLNegotiatedCipher", cipher.GetCipherName());
            CollectionUtil.Store(bvy, "SSLNegotiatedCipherSuite", cipher.GetSuiteName());
            CollectionUtil.Store(bvy, "SSLNegotiatedKeySize", (cipher.GetKeyLength() * 8).ToString());
            CollectionUtil.Store(bvy, "SSLNegotiatedKeyExchange", keyExchangeName);
            CollectionUtil.Store(bvy, "SSLNegotiatedKeyExchangeSize", bum.GetKeyExchangeBits().ToString());
            ReportSslStatus(summary);
            // Clears the handshake byte buffer and retry flag and sets step code 10 before jy
            // runs.
            bup = null;
            buo = 10;
            bum.HelloRetried = false;
            await jy(null);
        }

        private async Task UnexpectedMessageAborter(string messageName)
        {
            await cM(2, 10);
            ReportSslStatus("Unexpected " + messageName + " message received from peer. Aborting.");
            throw new ApiException(276, messageName);
        }

        private async Task CipherSpecSwitcher()
        {
            // pA runs only when C() is true and U() is false. Every other combination uses pI.
            if (C() && !U())
            {
                await pA();
            }
            else
            {
                await pI();
            }
        }

        private async Task Ssl2ClientHelloSender()
        {
            // Starts a fresh handshake: step 0, a new byte buffer and new parameters from Cd().
            buo = 0;
            bvb = null;
            bup = new ByteReader();
            bun = Cd();
            ByteReader writer = new ByteReader();
            // Two-byte placeholder for the record header, filled in by SetUInt16At once the total
            // length is known.
            writer.WriteUInt16(0);
            writer.WriteByte(1);
            bun.OfferedVersion = CO();
            writer.WriteInt16(bun.OfferedVersion);
            ReportSslStatus(Cf());
            // The suite list is built for the offered version.
            int[] cipherSuites = CipherSuiteNames.GetOfferedSuites(buz, bun.OfferedVersion, bvg, buw, CharsetHolder.awi);
            byte[] random = bun.SessionId;
            if (random == null)
            {
                // CharsetHolder.awa is used when there is no session id.
                random = CharsetHolder.awa;
            }
            // Each suite is written in three bytes, so the length field is three times the count.
            // The challenge length is fixed at 16.
            writer.WriteUInt16(cipherSuites.Length * 3);
            writer.WriteUInt16(random.Length);
            writer.WriteUInt16(16);
            for (int index = 0; index < cipherSuites.Length; index++)
            {
                writer.WriteUInt24(cipherSuites[index]);
            }
            ReportSslStatus(In(cipherSuites));
            writer.Write(random);
            // Zeroes the first 16 bytes of ClientRandom. Only the following 16 bytes go on the
            // wire as the challenge.
            for (int index2 = 0; index2 < 16; index2++)
            {
                bun.ClientRandom[index2] = 0;
            }
            writer.Write(bun.ClientRandom, 16, 16);
            int recordLength = writer.GetLength() - 2;
            // Keeps the low 15 bits and sets the top bit as the two-byte header flag. For example,
            // a 46-byte body becomes 0x802E.
            recordLength = recordLength & 32767 | 32768;
            writer.SetUInt16At(0, recordLength);
            // Copies the message without its two-byte header into bup.
            bup.Write(writer.GetArray(), 2, writer.GetLength() - 2);
            await jK(writer);
            ReportSslStatus("ClientHello (SSL2) message sent");
        }

        private async Task ClientHelloSender()
        {
            buo = 0;
            bvb = null;
            // bup and bun are reused only when bup exists, U() is true, and bun is null or marked
            // as a retried hello. In every other case both are recreated.
            if (!(bup != null && U()) || bun != null && !bun.HelloRetried)
            {
                bup = new ByteReader();
                bun = Cd();
            }
            bun.OfferedVersion = CO();
            // On a retried hello, or when bvp is set, bun.Version is left as it was.
            if (!bvp && !bun.HelloRetried)
            {
                bun.Version = bun.OfferedVersion;
            }
            // When U() is true, the suite list is built for 772, whatever version was offered.
            N = CipherSuiteNames.GetOfferedSuites(buz, U() ? 772 : bun.OfferedVersion, bvg, buw, CharsetHolder.awi);
            ReportSslStatus(Cf());
            ReportSslStatus(In(N));
            ByteReader writer = ph();
            // With bvj set, the encoded hello is dumped before sending, while ServerHello below is
            // dumped after sending.
            if (bvj)
            {
                cQ("ClientHello", writer.ToArray());
            }
            await jQ(writer);
            ReportSslStatus("ClientHello message sent");
        }

        private async Task ServerHelloSender(CryptoUtils parameters)
        {
            bool isTls13 = CryptoUtils.IsTls13Version(parameters.Version);
            ByteReader writer = ja(2);
            if (isTls13)
            {
                // The version field carries 771 for TLS 1.3, and the real version goes into
                // extension 43 further down.
                writer.WriteUInt16(771);
            }
            else
            {
                writer.WriteInt16(parameters.Version);
            }
            writer.Write(parameters.ServerRandom);
            writer.WriteUInt8(parameters.SessionId.Length);
            writer.Write(parameters.SessionId);
            int cipherCode = parameters.ReadState.Suite.GetCode();
            writer.WriteUInt16(cipherCode);
            ByteReader extensions = new ByteReader();
            if (bvp)
            {
                // The compression byte is written in both branches, because it must come right
                // after the cipher code and before any extensions.
                writer.WriteUInt8(parameters.ReadState.GetCompression());
                // Extension 51 carries the key share: a two-byte group, a two-byte length, then
                // the key bytes.
                extensions.WriteUInt16(51);
                ByteReader keyShareWriter = new ByteReader();
                keyShareWriter.WriteUInt16(parameters.KeyAgreement.GetGroup());
                byte[] keyBytes = parameters.KeyAgreement.GetKeyShare();
                keyShareWriter.WriteUInt16(keyBytes.Length);
                keyShareWriter.Write(keyBytes);
                extensions.WriteUInt16(keyShareWriter.GetLength());
                extensions.Write(keyShareWriter.ToArray());
                // The same buffer is reused for the supported-version extension body, so it must
                // be cleared after the key share is copied out.
                keyShareWriter.ResetBuffer();
                keyShareWriter.WriteInt16(parameters.Version);
                extensions.WriteUInt16(43);
                extensions.WriteUInt16(keyShareWriter.GetLength());
                extensions.Write(keyShareWriter.ToArray());
            }
            else
            {
                writer.WriteUInt8(parameters.ReadState.GetCompression());
                if (CipherSuiteNames.IsEllipticCurveCode(cipherCode))
                {
                    ByteReader groupWriter = new ByteReader();
                    for (int groupIndex = 0; groupIndex < buj.Length; groupIndex++)
                    {
                        groupWriter.WriteUInt8(buj[groupIndex]);
                    }
                    // Extension 11 carries the point formats from buj. It is sent only for suites
                    // that IsEllipticCurveCode() accepts.
                    v(extensions, 11, groupWriter.ToArray(), 1);
                }
            }
            int extensionsLength = extensions.GetLength();
            // When no extension was added, the extensions length field is left out entirely.
            if (extensionsLength > 0)
            {
                writer.WriteUInt16(extensionsLength);
                writer.Write(extensions.ToArray());
            }
            await jQ(writer);
            if (bvj)
            {
                cQ("ServerHello", writer.ToArray());
            }
            ReportSslStatus("ServerHello message sent");
        }

        private async Task ServerHelloDoneSender()
        {
            // The message has no body, so only the ja(14) output is sent.
            ByteReader writer = ja(14);
            await jQ(writer);
            ReportSslStatus("ServerHelloDone message sent");
        }
    }
}
