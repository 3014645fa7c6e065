/*
 * Parses and checks the peer's TLS/SSL handshake messages: certificates, the signature over the
 * handshake transcript, key-exchange parameters and certificate requests. Each handler first
 * checks that buo holds the step it expects and awaits IV with the message name if not; several
 * handlers then advance buo. That sequencing links the handlers: OnCertificateRequest13 leaves 3,
 * which OnCertificate accepts when bvp is set, and OnCertificate leaves 4, which
 * OnCertificateVerify requires before setting 8. Results are stored on bun (PeerCertificate,
 * KeyAgreement, signature schemes, CertificateRequested) for later steps.
 */
using System;
using System.Security.Cryptography;

namespace CloudStorage
{
    internal sealed partial class ClientHandshake : HandshakeBase
    {
        public async global::System.Threading.Tasks.Task OnCertificate(ByteReader reader, int startIndex)
        {
            ReportSslStatus("Certificate message received");

            // Accepted steps: with bvp set, buo must be 3 or 31; otherwise it must be 1 when buk
            // is set and 3 when it is not.
            if (bvp)
            {
                if (buo != 3 && buo != 31)
                    await IV("Certificate");
            }
            else if (buk && buo != 1 || !buk && buo != 3)
            {
                await IV("Certificate");
            }

            int bytesRead = 0;
            if (bvp)
            {
                // With bvp set, a one-byte length and that many bytes come before the certificate
                // list, so they are read first to reach the list.
                int entryCount = reader.ReadUInt8();
                bytesRead++;
                byte[] keyData = reader.ReadBytes(entryCount);
                bytesRead += entryCount;
            }
            ObjectList2 certificateList = new ObjectList2();
            // The list is a 24-bit total length followed by entries, each a 24-bit length plus
            // certificate bytes; consumed counts both. For example, one 500-byte certificate gives
            // totalLength 503.
            int totalLength = reader.ReadUInt24();
            bytesRead += 3;
            int consumed = 0;
            while (consumed < totalLength)
            {
                int certLength = reader.ReadUInt24();
                consumed += 3;
                // A zero-length entry adds only its 3 length bytes to consumed and adds no
                // certificate.
                if (certLength > 0)
                {
                    byte[] certBytes = reader.ReadBytes(certLength);
                    certificateList.Add(certBytes);
                    consumed += certLength;
                    if (bvp)
                    {
                        // With bvp set, each certificate is followed by a 16-bit length and an
                        // extension block. The byte count e returns must equal that length, or c
                        // is awaited with 50.
                        int contentLength = reader.ReadInt16();
                        consumed += 2;
                        if (contentLength > 0)
                        {
                            ObjectList2 extensionList = new ObjectList2();
                            ObjectList2 extensionData = new ObjectList2();
                            int extensionsLength = e(reader, 2, 2, 2, extensionList, extensionData);
                            consumed += extensionsLength;
                            if (contentLength != extensionsLength)
                                await c(50, "Invalid contentLen");
                        }
                    }
                    // When S() returns false the loop stops after this entry, so any later entries
                    // are neither read nor added to the list.
                    if (S())
                        certBytes = null;
                    else
                        break;
                }
            }
            // Only the first entry, the end-entity certificate, becomes PeerCertificate; the full list still
            // goes to cP for chain processing.
            if (certificateList.Count > 0)
                bun.PeerCertificate = new CertificateHandle((byte[])certificateList[0]);
            // The error is raised only when no certificate was parsed, buk is not set and buq is
            // set; otherwise an empty list still goes on to cP.
            if (bun.PeerCertificate == null && !buk && buq)
                throw new ApiException(276, "Client did not send any certificates and SSLAuthenticateClients is true");
            await cP(bun.PeerCertificate, certificateList);
            // For key-exchange kinds 13 and 14 the peer's key comes from its certificate.
            // OnServerKeyExchange rejects these kinds for that reason, and the ECDH context built
            // here becomes bun.KeyAgreement.
            if (bun.ReadState.Suite.GetKeyExchangeKind() == 13 || bun.ReadState.Suite.GetKeyExchangeKind() == 14)
            {
                HandshakeHashContext keyHolder = HandshakeHashContext.CreateEcdh();
                // The cast through object is checked at run time and throws InvalidCastException
                // if CreateEcdh returned another type.
                EcdhKeyExchange keyParams = (EcdhKeyExchange)(object)keyHolder;
                CertificateWrapper certWrapper = (CertificateWrapper)ChainValidator.EcKeyOf(bun.PeerCertificate);
                keyParams.UsePeerCertificate(certWrapper);
                bun.KeyAgreement = keyHolder;
                keyHolder = null;
                keyParams = null;
                certWrapper = null;
            }
            // When buk is set and bvp is not, buo is left unchanged.
            if (!buk || bvp)
                buo = 4;
        }

        public async global::System.Threading.Tasks.Task OnCertificateVerify(ByteReader reader, int sequence)
        {
            ReportSslStatus("CertificateVerify message received");
            // OnCertificateVerify is reached correctly only after OnCertificate has set buo to 4.
            if (buo != 4)
                await IV("CertificateVerify");
            string sigAlgName = "";
            // TLS 1.2 and 1.3 put a 16-bit signature scheme before the signature. TLS 1.3 keeps it
            // on bun, and TLS 1.2 turns it into a hash name through IT.
            if (bun.IsTls12() || bun.IsTls13())
            {
                int sigScheme = reader.ReadInt16();
                if (bun.IsTls13())
                    bun.PeerSignatureScheme = sigScheme;
                else
                    sigAlgName = IT(sigScheme);
                if (bvj)
                    LogMessage("CertificateVerify SignatureScheme:" + HostNameMatcher.SchemeName(sigScheme));
            }
            // The signature is read as a 16-bit length followed by that many bytes.
            byte[] signature = reader.ReadBytes(reader.ReadInt16());
            cQ("signature", signature);
            byte[] handshakeData = pt();
            cQ("data for h2 : hsMessages", handshakeData);
            // When no hash name has been chosen yet, it comes from the key type. KeyType 1 gives
            // MD5SHA1, or SHA256 or SHA384 when PrfHashId is 1 or 2; any other key type gives
            // SHA1.
            bool isRsa = bun.PeerCertificate.KeyType() == 1;
            if (sigAlgName.Length == 0)
            {
                sigAlgName = (isRsa ? "MD5SHA1" : "SHA1");
                if (isRsa && bun.PrfHashId == 1)
                    sigAlgName = "SHA256";
                if (isRsa && bun.PrfHashId == 2)
                    sigAlgName = "SHA384";
            }
            byte[] toVerify = null;
            // Here R builds the input from MasterSecret and the transcript. It is not logged, unlike the
            // hashed forms.
            if (bun.IsSsl3())
            {
                toVerify = R(null, bun.MasterSecret, handshakeData);
            }
            else
            {
                if (bun.IsTls13())
                {
                    // With IsTls13 the scheme stored above names the algorithm and replaces any
                    // sigAlgName chosen from the fallback.
                    sigAlgName = HostNameMatcher.SchemeHash(bun.PeerSignatureScheme);
                    toVerify = bun.BuildCertificateVerifyContent(handshakeData, false);
                }
                else
                {
                    // Versions other than SSL 3 and TLS 1.3 hash the transcript with the named
                    // algorithm. That digest, not the raw transcript, is what gets verified.
                    var hashAlgorithm = HashFactory.CreateHash(sigAlgName);
                    toVerify = hashAlgorithm.ComputeHash(handshakeData);
                }
                cQ("toVerify", toVerify);
            }
            // A failed check reports the status and throws 276, and buo stays at 4.
            if (!bun.VerifyCertificateVerify(toVerify, signature, sigAlgName))
            {
                ReportSslStatus("Could not validate client certificate verify message");
                throw new ApiException(276, "Could not verify certificate verify signature");
            }
            buo = 8;
        }

        public async global::System.Threading.Tasks.Task OnServerKeyExchange(ByteReader reader, int index)
        {
            ReportSslStatus("ServerKeyExchange message received");

            // ServerKeyExchange is accepted only while buo is 1.
            if (buo != 1)
                await IV("ServerKeyExchange");

            int keyExchangeType = bun.ReadState.Suite.GetKeyExchangeKind();
            // Kinds 1 and 2 go to cf, kinds 11, 12 and 15 go to cj, and any kind not listed goes
            // to cc. Kinds 13 and 14 are rejected because OnCertificate already took their key
            // from the certificate.
            switch (keyExchangeType)
            {
                case 1:
                case 2:
                    await cf(reader, index);
                    break;
                case 11:
                case 12:
                case 15:
                    await cj(reader, index);
                    break;
                case 13:
                case 14:
                    await IV("ServerKeyExchange");
                    break;
                default:
                    await cc(reader, index);
                    break;
            }
        }

        public async global::System.Threading.Tasks.Task OnCertificateRequest13(ByteReader reader, int remainingLength)
        {
            ReportSslStatus("CertificateRequest message received");
            // The TLS 1.3 form is accepted only while buo is 31. On success it sets buo to 3,
            // which OnCertificate accepts when bvp is set.
            if (buo != 31)
            {
                await IV("CertificateRequest");
            }
            // Despite its name, this first byte is the length of the request context. The context
            // bytes are stored on bun, and remainingLength drops by 1 plus that length.
            byte extensionsLength = reader.ReadUInt8();
            remainingLength--;
            bun.CertificateRequestContext = reader.ReadBytes(extensionsLength);
            remainingLength -= extensionsLength;
            ByteReader extensionReader = new ByteReader();
            while (remainingLength > 0)
            {
                // Each entry is read as a 16-bit length and that many bytes, so remainingLength
                // drops by 2 plus the length. For example, 10 remaining and a 6-byte entry leave
                // 2. A negative result means an entry ran past the message, so c is awaited with
                // 40 and parsing stops.
                int extensionDataLength = reader.ReadInt16();
                extensionReader.SetBuffer(reader.ReadBytes(extensionDataLength));
                remainingLength = remainingLength - 2 - extensionDataLength;
                if (remainingLength < 0)
                {
                    await c(40, "Failed to parse the extensions of CertificateRequest.");
                    return;
                }
                // The first 16 bits inside the entry are taken as its type; only type 13 is parsed
                // and any other type is only logged.
                int schemeListLength = extensionReader.ReadInt16();
                int extensionType = schemeListLength;
                if (extensionType == 13)
                {
                    // The 16-bit list length must equal the bytes left in the entry exactly, or c
                    // is awaited with 40.
                    if (extensionReader.ReadInt16() != extensionReader.GetRemaining())
                    {
                        await c(40, "Invalid signature schemes: bad length.");
                        return;
                    }
                    ObjectList2 supportedSchemes = new ObjectList2();
                    O(extensionReader, 2, 2, supportedSchemes);
                    ObjectList2 ourSchemes = I(bur, bvr);
                    if (ourSchemes.Count == 0)
                    {
                        await c(40, "Invalid signature schemes: " + bvr);
                    }
                    int selectedScheme = 0;
                    // The first peer scheme, in the peer's order, that appears anywhere in
                    // ourSchemes wins. For example, peer [5, 9] and ours [9, 5] selects 5. Zero
                    // marks "none yet", so a scheme of value 0 can never be chosen.
                    for (int outerIndex = 0; outerIndex < supportedSchemes.Count; outerIndex++)
                    {
                        int peerScheme = (int)supportedSchemes[outerIndex];
                        for (int innerIndex = 0; innerIndex < ourSchemes.Count; innerIndex++)
                        {
                            if (peerScheme == (int)ourSchemes[innerIndex])
                            {
                                selectedScheme = peerScheme;
                                break;
                            }
                        }
                        if (selectedScheme > 0)
                        {
                            break;
                        }
                    }
                    // If nothing matched, c is awaited with 109. Execution continues when that
                    // call returns, so 0 would then be stored as LocalSignatureScheme.
                    if (selectedScheme == 0)
                    {
                        await c(109, "No matching signature scheme.");
                    }
                    if (bvj)
                        LogMessage("Selected Tls13_OurSignatureScheme:" + HostNameMatcher.SchemeName(selectedScheme));
                    bun.LocalSignatureScheme = selectedScheme;
                }
                else
                {
                    ReportSslStatus("Unknown extention \"" + schemeListLength + "\" in the CertificateRequest, ignore it.");
                }
            }
            buo = 3;
            bun.CertificateRequested = true;
        }

        public async global::System.Threading.Tasks.Task OnCertificateRequest(ByteReader reader, int index)
        {
            ReportSslStatus("CertificateRequest message received");
            // The older CertificateRequest is accepted only while buo is 1 and leaves buo
            // unchanged.
            if (buo != 1)
            {
                await IV("CertificateRequest");
            }

            // A one-byte count is followed by that many one-byte values and a 16-bit-length block.
            // They are read only to advance the reader, and only CertificateRequested is recorded.
            int count = reader.ReadUInt8() & 65535;
            int[] schemes = new int[count];
            for (int schemeIndex = 0; schemeIndex < count; schemeIndex++)
            {
                schemes[schemeIndex] = reader.ReadUInt8();
            }
            int extensionLength = reader.ReadInt16();
            reader.ReadBytes(extensionLength);
            bun.CertificateRequested = true;
        }

        public async global::System.Threading.Tasks.Task OnServerEcdhKeyExchange(ByteReader reader, int index)
        {
            HandshakeHashContext group = HandshakeHashContext.CreateEcdh();
            // The start position is saved so the raw parameter bytes can be copied after parsing.
            int startPosition = reader.GetPosition();
            byte curveType = reader.ReadUInt8();
            // Only curve type 3 is accepted: a 16-bit group id followed by a point with a one-byte
            // length. Any other type throws before KeyAgreement is set.
            if (curveType == 3)
            {
                int namedCurve = reader.ReadInt16() & 65535;
                ReportSslStatus("Selected Group: " + HostNameMatcher.GroupName(namedCurve));
                byte[] pointBytes = reader.ReadBytes(reader.ReadUInt8() & 255);
                EcdhKeyExchange ecParams = (EcdhKeyExchange)(object)group;
                // The group is selected before the peer's point is stored.
                ecParams.SelectGroup(namedCurve, false);
                ecParams.SetPeerKey(pointBytes);
                pointBytes = null;
                ecParams = null;
            }
            else
            {
                throw new ApiException("Unsupported curve type: " + curveType);
            }
            int endPosition = reader.GetPosition();
            int length = endPosition - startPosition;
            // The copy spans from the curve type byte to the end of the point. It is passed to S
            // together with the reader, which now sits after the parameters.
            byte[] publicKey = reader.CopyRange(startPosition, length);
            // Anonymous suites read nothing further, and their parameters are kept without a
            // signature check.
            if (!bun.ReadState.Suite.IsAnonymous())
            {
                bool useSha2 = false;
                string hashName = bun.ReadState.Suite.UsesRsaAuthentication() ? "MD5SHA1" : "SHA1";
                if (bun.IsTls12())
                {
                    int hashValue = reader.ReadUInt8();
                    // The two bytes form a 16-bit code. For example, 8 then 4 gives 8 << 8 | 4 =
                    // 2052, which selects SHA256 and sets useSha2. A high byte of 2 to 6 picks the
                    // hash from that byte alone.
                    int sigAlgCode = (hashValue << 8) | reader.ReadUInt8();
                    if (hashValue == 2)
                        hashName = "SHA1";
                    else if (hashValue == 3)
                        hashName = "SHA224";
                    else if (hashValue == 4)
                        hashName = "SHA256";
                    else if (hashValue == 5)
                        hashName = "SHA384";
                    else if (hashValue == 6)
                        hashName = "SHA512";
                    else if (sigAlgCode == 2052 || sigAlgCode == 2057)
                    {
                        hashName = "SHA256";
                        useSha2 = true;
                    }
                    else if (sigAlgCode == 2053 || sigAlgCode == 2058)
                    {
                        hashName = "SHA384";
                        useSha2 = true;
                    }
                    else if (sigAlgCode == 2054 || sigAlgCode == 2059)
                    {
                        hashName = "SHA512";
                        useSha2 = true;
                    }
                    else
                    {
                        // An unknown code is only logged, so the hash chosen from the suite
                        // (MD5SHA1 or SHA1) is used.
                        ReportSslStatus("onServerECDHKeyExchange: Unknown hash algorithm value 0x" + StringUtil2.HexOf(sigAlgCode));
                    }
                }
                await S(publicKey, reader, hashName, useSha2);
                hashName = null;
            }
            // KeyAgreement is set only after parsing and the S call have completed.
            bun.KeyAgreement = group;
        }

        public async global::System.Threading.Tasks.Task OnServerDhKeyExchange(ByteReader reader, int index)
        {
            HandshakeHashContext dhParams = HandshakeHashContext.CreateServerDh();
            int startPosition = reader.GetPosition();
            // Prime, generator and peer public value each come as a 16-bit length followed by
            // bytes, in that order.
            dhParams.SetPrime(reader.ReadBytes(reader.ReadInt16()));
            dhParams.SetGenerator(reader.ReadBytes(reader.ReadInt16()));
            dhParams.SetPeerKey(reader.ReadBytes(reader.ReadInt16()));
            // Unless bvg is set, a prime under 1024 bits is rejected. For example, a 96-byte prime
            // is 768 bits, while 128 bytes (1024 bits) passes. cM(2, 47) is awaited before the
            // exception is thrown.
            if (!bvg && dhParams.GetPrime().Length * 8 < 1024)
            {
                await cM(2, 47);
                throw new ApiException(286, "Received a weak ephemeral Diffie-Hellman key (less than 1024 bits) in Server Key Exchange handshake message.");
            }
            int endPosition = reader.GetPosition();
            int length = endPosition - startPosition;
            // Despite its name, this holds the copied parameter bytes (prime, generator and public
            // value), not a signature.
            byte[] signature = reader.CopyRange(startPosition, length);
            if (!bun.ReadState.Suite.IsAnonymous())
            {
                string hashName = bun.ReadState.Suite.UsesRsaAuthentication() ? "MD5SHA1" : "SHA1";
                if (bun.IsTls12())
                {
                    int hashCode = reader.ReadInt16();
                    // Under TLS 1.2, suites using RSA authentication start from SHA256, or SHA384
                    // when PrfHashId is 2. The hash byte that follows can then override that
                    // choice.
                    if (bun.ReadState.Suite.UsesRsaAuthentication())
                    {
                        hashName = "SHA256";
                        if (bun.PrfHashId == 2)
                            hashName = "SHA384";
                    }
                    // 16-bit hash/signature pairs: the high byte is the hash (2 = SHA1 up to 6 =
                    // SHA512) for any signature byte. Other values only log and keep the hash chosen above.
                    if ((hashCode >> 8) == 2)
                        hashName = "SHA1";
                    else if ((hashCode >> 8) == 3)
                        hashName = "SHA224";
                    else if ((hashCode >> 8) == 4)
                        hashName = "SHA256";
                    else if ((hashCode >> 8) == 5)
                        hashName = "SHA384";
                    else if ((hashCode >> 8) == 6)
                        hashName = "SHA512";
                    else
                    {
                        ReportSslStatus("onServerDHKeyExchange: Unknown hash algorithm value 0x" + StringUtil2.HexOf(hashCode));
                    }
                }
                await S(signature, reader, hashName, false);
                hashName = null;
            }
            // The DH context becomes KeyAgreement only if the size check and the S call have not
            // thrown.
            bun.KeyAgreement = dhParams;
        }
    }

}
