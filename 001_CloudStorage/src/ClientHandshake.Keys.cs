/*
 * Runs the key work of a TLS/SSL handshake and builds the hello message. For TLS 1.3,
 * DeriveHandshakeSecrets runs the HKDF schedule from the key agreement's shared secret and the
 * transcript in HandshakeMessages. For SSL 3.0 to TLS 1.2, an RSA, DH or ECDH ClientKeyExchange
 * becomes a pre-master secret, then a 48-byte master secret, and DeriveKeyBlock splits a PRF key
 * block into keys. SecurityContext is the working state that most methods read and write.
 * PreviousContext takes a copy of it once TLS 1.3 handshake keys exist, and WriteEncryptedRecord
 * and the TLS 1.0-1.2 verify-data path depend on it.
 */
namespace CloudStorage {
    internal sealed partial class ClientHandshake : HandshakeBase {

        /// <summary>
        /// Runs the TLS 1.3 schedule up to handshake traffic keys: early secret, derived secret,
        /// handshake secret from the key-agreement secret, then client and server traffic secrets
        /// bound to the transcript hash. From those it expands record keys, IVs and Finished MAC
        /// keys, extracts the master secret and activates both record states. The transcript hash
        /// covers whatever HandshakeMessages holds at the call, so the messages it must bind have
        /// to be appended first.
        /// </summary>
        private void DeriveHandshakeSecrets() {
            // Psk is cleared first, so the null check below installs the zero block.
            SecurityContext.Psk = null;
            // ComputeSecret is called before GetSecret reads its result.
            SecurityContext.KeyAgreement.ComputeSecret();
            byte[] sharedSecret = SecurityContext.KeyAgreement.GetSecret();
            LogHexDump("dhSecret", sharedSecret);
            SecurityContext.SetPrfHashId();
            // ReadState's suite supplies every hash and length in this method, so it must already
            // be selected.
            CipherSuiteNames suite = SecurityContext.ReadState.Suite;
            // The zero block has hash length, e.g. 32 bytes when GetMacLength() is 32. It stands in for a
            // missing PSK and is also the input for the master-secret extract.
            byte[] zeros = new byte[suite.GetMacLength()];
            if (SecurityContext.Psk == null) {
                SecurityContext.Psk = zeros;
            }
            LogHexDump("PSK", SecurityContext.Psk);
            // The early secret is extracted from Psk and the zero block; apart from logging, its
            // only use is to feed the derived secret below.
            byte[] earlySecret = CipherSuiteNames.HkdfExtract(suite.GetHkdfHash(), SecurityContext.Psk, zeros);
            // Key-log lines are written only when KeyLogFile is non-empty, each tagged with the
            // ClientRandom.
            if (KeyLogFile.Length > 0) AppendToLog("CLIENT_EARLY_TRAFFIC_SECRET", SecurityContext.ClientRandom, earlySecret);
            LogHexDump("Tls13_EarlySecret", earlySecret);
            // emptyHash is the MAC-hash digest of CharsetHolder.awa and is the context for both
            // derived-secret steps, here and for the master secret.
            byte[] emptyHash = HashFactory.CreateHashAlgorithm(suite.GetMacHash()).ComputeHash(CharsetHolder.awa);
            LogHexDump("h0", emptyHash);
            byte[] derivedSecret = earlySecret;
            derivedSecret = CipherSuiteNames.DeriveSecret(suite.GetHkdfHash(), earlySecret, HostNameMatcher.DerivedLabel, emptyHash, HostNameMatcher.LabelPrefixKind);
            LogHexDump("preHandshakeSecret", derivedSecret);
            // The key-agreement secret enters the schedule only at this extract; every key below
            // depends on it.
            byte[] handshakeSecret = CipherSuiteNames.HkdfExtract(suite.GetHkdfHash(), derivedSecret, sharedSecret);
            LogHexDump("Tls13_HandshakeSecret", handshakeSecret);
            // Raw transcript bytes are dumped only when LogHandshakeBytes is set.
            if (LogHandshakeBytes) LogHexDump("h2 bytes:", HandshakeMessages.ToArray());
            // Both traffic secrets use this one hash as context, so both peers must have hashed
            // the same messages for their keys to match.
            byte[] transcriptHash = SecurityContext.HashTranscript(HandshakeMessages.ToArray());
            LogHexDump("h2", transcriptHash);
            // Client and server traffic secrets differ only by label; each later feeds its own
            // key, IV and Finished key.
            ClientHandshakeTrafficSecret = CipherSuiteNames.DeriveSecret(suite.GetHkdfHash(), handshakeSecret, HostNameMatcher.ClientHandshakeTrafficLabel, transcriptHash, HostNameMatcher.LabelPrefixKind);
            if (KeyLogFile.Length > 0) AppendToLog("CLIENT_HANDSHAKE_TRAFFIC_SECRET", SecurityContext.ClientRandom, ClientHandshakeTrafficSecret);
            LogHexDump("Tls13_ClientHandshakeTrafficSecret", ClientHandshakeTrafficSecret);
            ServerHandshakeTrafficSecret = CipherSuiteNames.DeriveSecret(suite.GetHkdfHash(), handshakeSecret, HostNameMatcher.ServerHandshakeTrafficLabel, transcriptHash, HostNameMatcher.LabelPrefixKind);
            if (KeyLogFile.Length > 0) AppendToLog("SERVER_HANDSHAKE_TRAFFIC_SECRET", SecurityContext.ClientRandom, ServerHandshakeTrafficSecret);
            LogHexDump("Tls13_ServerHandshakeTrafficSecret", ServerHandshakeTrafficSecret);
            // Key length comes from GetKeyLength() and IV length from GetIvLength(), both with an empty context.
            byte[] clientKey = CipherSuiteNames.HkdfExpandLabel(suite.GetHkdfHash(), ClientHandshakeTrafficSecret, StringUtil2.RawBytes("key"), CharsetHolder.awa, suite.GetKeyLength(), HostNameMatcher.LabelPrefixKind);
            LogHexDump("Tls13_ClientHandshakeKey", clientKey);
            byte[] clientIv = CipherSuiteNames.HkdfExpandLabel(suite.GetHkdfHash(), ClientHandshakeTrafficSecret, StringUtil2.RawBytes("iv"), CharsetHolder.awa, suite.GetIvLength(), HostNameMatcher.LabelPrefixKind);
            LogHexDump("Tls13_ClientHandshakeIV", clientIv);
            byte[] serverKey = CipherSuiteNames.HkdfExpandLabel(suite.GetHkdfHash(), ServerHandshakeTrafficSecret, StringUtil2.RawBytes("key"), CharsetHolder.awa, suite.GetKeyLength(), HostNameMatcher.LabelPrefixKind);
            LogHexDump("Tls13_ServerHandshakeKey", serverKey);
            byte[] serverIv = CipherSuiteNames.HkdfExpandLabel(suite.GetHkdfHash(), ServerHandshakeTrafficSecret, StringUtil2.RawBytes("iv"), CharsetHolder.awa, suite.GetIvLength(), HostNameMatcher.LabelPrefixKind);
            LogHexDump("Tls13_ServerHandshakeIV", serverIv);
            // The master-secret chain repeats the derived step, this time from the handshake
            // secret, and then extracts with the zero block; the result is stored on
            // SecurityContext and not used further here.
            byte[] masterDerived = CipherSuiteNames.DeriveSecret(suite.GetHkdfHash(), handshakeSecret, HostNameMatcher.DerivedLabel, emptyHash, HostNameMatcher.LabelPrefixKind);
            SecurityContext.MasterSecret = CipherSuiteNames.HkdfExtract(suite.GetHkdfHash(), masterDerived, zeros);
            LogHexDump("MasterSecret", SecurityContext.MasterSecret);
            // Keys and IVs are installed before the states are activated at the end.
            SecurityContext.SetClientKey(clientKey, clientIv);
            SecurityContext.SetServerKey(serverKey, serverIv);
            // Finished keys are MAC-length expansions of each traffic secret under FinishedLabel,
            // handed to SecurityContext together by SetMacKeys.
            byte[] clientFinishedKey = CipherSuiteNames.HkdfExpandLabel(suite.GetHkdfHash(), ClientHandshakeTrafficSecret, HostNameMatcher.FinishedLabel, CharsetHolder.awa, suite.GetMacLength(), HostNameMatcher.LabelPrefixKind);
            LogHexDump("client_finished_key", clientFinishedKey);
            byte[] serverFinishedKey = CipherSuiteNames.HkdfExpandLabel(suite.GetHkdfHash(), ServerHandshakeTrafficSecret, HostNameMatcher.FinishedLabel, CharsetHolder.awa, suite.GetMacLength(), HostNameMatcher.LabelPrefixKind);
            LogHexDump("server_finished_key", serverFinishedKey);
            SecurityContext.SetMacKeys(clientFinishedKey, serverFinishedKey);
            // The IVs are passed twice: once with the keys and once as static IVs.
            SecurityContext.SetStaticIvs(clientIv, serverIv);
            // Both record states are activated only after keys, MAC keys and static IVs are all in
            // place.
            SecurityContext.ReadState.Activate();
            SecurityContext.WriteState.Activate();
            // On first use PreviousContext becomes the same object as SecurityContext; later it
            // takes a copy through CopyFrom, so code reading PreviousContext, such as
            // WriteEncryptedRecord, sees the new keys.
            if (PreviousContext == null) PreviousContext = SecurityContext; else PreviousContext.CopyFrom(SecurityContext);
        }

        /// <summary>
        /// Walks length bytes of extensions, each with a two-byte type and a two-byte length. Only
        /// type 16 (ALPN) is parsed: a two-byte list length, then names with one-byte lengths.
        /// Other types are skipped whole. Example: 00 10 00 05 00 03 02 'h' '2' adds "h2" (list 3 -
        /// 3 = 0) and length drops by 9.
        /// </summary>
        private void ParseApplicationProtocols(ByteReader reader, int length) {
            while (length > 0) {
                int extensionType = reader.ReadInt16();
                int extensionLength = reader.ReadInt16();
                switch (extensionType) {
                case 16:
                    {
                        int listLength = reader.ReadInt16();
                        while (listLength > 0) {
                            int nameLength = reader.ReadUInt8();
                            // Names are appended rather than replaced, so names already in
                            // NegotiatedProtocol stay and new ones follow after a comma.
                            if (NegotiatedProtocol.Length > 0) NegotiatedProtocol += ",";
                            NegotiatedProtocol += StringUtil2.GetString(reader.ReadBytes(nameLength));
                            listLength -= nameLength + 1;
                        }
                        break;
                    }
                default:
                    {
                        reader.ReadBytes(extensionLength);
                        break;
                    }
                }
                // Four header bytes plus the body are subtracted; for type 16 this relies on the
                // list filling exactly extensionLength, since the reader position is not checked
                // against it.
                length -= 4 + extensionLength;
            }
        }

        /// <summary>
        /// Peeks for the supported_versions (43) extension. From the current position it skips a
        /// field with a one-byte length, a two-byte value and a one-byte value, then scans the
        /// extension block if more than two bytes remain. On type 43 it stores the body's first
        /// two-byte value in version[0] and returns true. No block, no 43 or any exception gives
        /// false, and finally rewinds the reader so the caller can parse the same bytes again.
        /// </summary>
        private bool TryReadSelectedVersion(ByteReader reader, int[] version) {
            int position = reader.GetPosition();
            try {
                reader.ReadBytes(reader.ReadUInt8());
                reader.ReadInt16();
                reader.ReadUInt8();
                if (reader.GetRemaining() > 2) {
                    int extensionsLength = reader.ReadInt16();
                    // end is an absolute position, so the scan stops at the block's end even when
                    // more data follows.
                    int end = extensionsLength + reader.GetPosition();
                    while (reader.GetPosition() < end) {
                        int extensionType = reader.ReadInt16();
                        int extensionLength = reader.ReadInt16();
                        if (extensionType == 43) {
                            version[0] = reader.ReadInt16();
                            return true;
                        }
                        reader.ReadBytes(extensionLength);
                    }
                }
                return false;
            }
            catch (System.Exception) {
                return false;
            }
            finally {
                reader.SetPosition(position);
            }
        }

        /// <summary>
        /// Decrypts the RSA-encrypted pre-master secret and checks its first two bytes against
        /// OfferedVersion. A mismatch does not fail the call: 48 fresh random bytes take the place
        /// of the secret and the master secret is derived just the same.
        /// </summary>
        private void ProcessRsaClientKeyExchange(ByteReader reader, int length) {
            this.ReportSslStatus("ClientKeyExchange message with rsa encrypted pre-master-secret received");
            int encryptedLength = length;
            // When SecurityContext.IsTls10To12() holds, the ciphertext carries a two-byte length prefix.
            // Otherwise the whole body of length bytes is the ciphertext.
            if (SecurityContext.IsTls10To12()) {
                encryptedLength = reader.ReadInt16();
            }
            byte[] encrypted = reader.ReadBytes(encryptedLength);
            byte[] preMasterSecret = SecurityContext.DecryptPreMaster(encrypted);
            // The expected bytes come from OfferedVersion. For 771 (0x0303), both majorVersion and
            // minorVersion are 3.
            short majorVersion = (byte) (SecurityContext.OfferedVersion >> 8);
            short minorVersion = (byte) (SecurityContext.OfferedVersion & 255);
            // Example: with OfferedVersion 771, a decrypted secret that starts 03 03 is kept and
            // one that starts 03 01 is replaced.
            if (preMasterSecret[0] != majorVersion || !(preMasterSecret[1] == minorVersion)) { preMasterSecret = HashFactory.RandomBytes(48); this.ReportSslStatus("Failed to decrypt Client RSA pre-master-secret, generating new random one"); }
            this.SetMasterSecret(preMasterSecret);
            // The pre-master buffer is cleared once the master secret has been set.
            ClearBuffer(preMasterSecret);
        }

        /// <summary>
        /// Reads the peer's DH public key behind a two-byte length and sets it on KeyAgreement. An
        /// empty key throws 276 when there is no peer certificate and 278 otherwise. The pre-master
        /// secret goes through TlsContext.StripLeadingZeros before master-secret derivation, and
        /// the buffer returned by GetPreMasterSecret is cleared afterwards.
        /// </summary>
        private void ProcessDhClientKeyExchange(ByteReader reader, int length) {
            this.ReportSslStatus("ClientKeyExchange with client's diffie-hellman public key received");
            byte[] publicKey = reader.ReadBytes(reader.ReadInt16());
            if (publicKey.Length != 0) {
                SecurityContext.KeyAgreement.SetPeerKey(publicKey);
            }
            else {
                if (SecurityContext.PeerCertificate == null) throw new ApiException(276, "Client has no certificate and didn't provide DH keys");
                throw new ApiException(278, "Certificates with Fixed Diffie-Hellman keys not supported at this time");
            }
            byte[] preMasterSecret = SecurityContext.KeyAgreement.GetPreMasterSecret();
            this.SetMasterSecret(TlsContext.StripLeadingZeros(preMasterSecret));
            ClearBuffer(preMasterSecret);
        }

        /// <summary>
        /// Same flow as the DH case, but with a one-byte length prefix and no stripping of leading
        /// zeros. For key exchange kinds 13 and 14, KeyAgreement is given the EC key taken from
        /// Certificate through UseStaticKey before the pre-master secret is read.
        /// </summary>
        private void ProcessEcdhClientKeyExchange(ByteReader reader) {
            this.ReportSslStatus("ClientKeyExchange with client's Elliptic Curve Diffie-Hellman public key received");
            // A zero length yields an empty key, which reaches the throws below.
            int keyLength = reader.ReadUInt8() & 255;
            byte[] publicKey = reader.ReadBytes(keyLength);
            if (publicKey.Length != 0) {
                SecurityContext.KeyAgreement.SetPeerKey(publicKey);
            }
            else {
                if (SecurityContext.PeerCertificate == null) throw new ApiException(276, "Client has no certificate and didn't provide ECDH keys");
                throw new ApiException(278, "Certificates with Fixed Elliptic Curve Diffie-Hellman keys not supported at this time");
            }
            byte[] preMasterSecret;
            if (SecurityContext.ReadState.Suite.GetKeyExchangeKind() == 14 || SecurityContext.ReadState.Suite.GetKeyExchangeKind() == 13) {
                ServerKey serverKey = ChainValidator.EcKeyOf(Certificate);
                ((IKeyExchange) (object) (SecurityContext.KeyAgreement)).UseStaticKey(serverKey);
            }
            preMasterSecret = SecurityContext.KeyAgreement.GetPreMasterSecret();
            this.SetMasterSecret(preMasterSecret);
            ClearBuffer(preMasterSecret);
        }

        /// <summary>
        /// Writes the hello body into the record from CreateEmptyRecord(1). The order is: two-byte
        /// OfferedVersion, ClientRandom, session id behind a one-byte length (0 when SessionId is
        /// null), the suites behind a two-byte byte count, a compression list holding the single
        /// method 0, and the extensions behind a two-byte length. With 3 suites the suite list is
        /// 00 06 plus 6 bytes. The extension length is written even when it is 0.
        /// </summary>
        private ByteReader BuildClientHello() {
            ByteReader hello = this.CreateEmptyRecord(1);
            hello.WriteInt16(SecurityContext.OfferedVersion);
            hello.Write(SecurityContext.ClientRandom);
            if (SecurityContext.SessionId != null) {
                hello.WriteUInt8(SecurityContext.SessionId.Length);
                hello.Write(SecurityContext.SessionId);
            }
            else {
                hello.WriteUInt8(0);
            }
            hello.WriteUInt16(this.CipherSuites.Length * 2);
            for (int index = 0; index < this.CipherSuites.Length; index++) {
                hello.WriteUInt16(this.CipherSuites[index]);
            }
            hello.WriteUInt8(1);
            hello.WriteUInt8(0);
            ByteReader extensions = this.BuildExtensions();
            hello.WriteUInt16(extensions.GetLength());
            if (extensions.GetLength() > 0) {
                hello.Write(extensions.ToArray());
            }
            return hello;
        }

        /// <summary>
        /// Writes type, an outer length of data.Length + lengthSize, an inner length of one or two
        /// bytes, then data. Example: type 43 with data 03 04 03 03 and lengthSize 1 gives 00 2B 00
        /// 05 04 03 04 03 03. Callers here pass only 1 or 2.
        /// </summary>
        private void WriteExtension(ByteReader output, int type, byte[] data, int lengthSize) {
            output.WriteUInt16(type);
            output.WriteUInt16(data.Length + lengthSize);
            if (lengthSize == 1) {
                output.WriteUInt8(data.Length);
            }
            else {
                output.WriteUInt16(data.Length);
            }
            output.Write(data);
        }

        /// <summary>
        /// Assembles the extensions block. With the version flag set it writes supported_versions
        /// (43), supported_groups (10) and key_share (51) from KeyExchangeGroups, a cookie (44) on
        /// a retry, psk modes (45) and signature_algorithms (13) from SignatureAlgorithms.
        /// Otherwise it writes legacy groups, point formats (11) and legacy signature algorithms.
        /// Server name, ALPN, renegotiation info, QUIC parameters and ExtraExtensions follow on
        /// their own conditions. SupportedVersions, KeyShareGroupIds and KeyExchanges are refilled
        /// as side effects.
        /// </summary>
        private ByteReader BuildExtensions() {
            ByteReader extensions = new ByteReader();
            if (IsVersionFlagSet()) {
                ByteReader versions = new ByteReader();
                // SupportedVersions is rebuilt in the same order as the wire list, with 772 always
                // first and 771 down to 768 added by flag.
                SupportedVersions.Clear();
                versions.WriteUInt16(772);
                SupportedVersions.Add(772);
                if (this.IsSignatureFlagSet()) {
                    versions.WriteUInt16(771);
                    SupportedVersions.Add(771);
                }
                if (this.IsHashFlagSet()) {
                    versions.WriteUInt16(770);
                    SupportedVersions.Add(770);
                }
                if (this.IsCipherFlagSet()) {
                    versions.WriteUInt16(769);
                    SupportedVersions.Add(769);
                }
                if (this.IsKeyExchangeFlagSet()) {
                    versions.WriteUInt16(768);
                    SupportedVersions.Add(768);
                }
                this.WriteExtension(extensions, 43, versions.ToArray(), 1);
                ByteReader groups = new ByteReader(), keyShares = new ByteReader();
                // Each comma-separated name becomes a two-byte code through
                // HostNameMatcher.GroupCode.
                string[] groupNames = StringUtil2.SplitBy(KeyExchangeGroups, ",", true, false);
                // Both lists are rebuilt on every call, so a retried hello drops the key objects
                // made for the first one.
                KeyExchanges.Clear();
                KeyShareGroupIds.Clear();
                for (int index = 0; index < groupNames.Length; index++) {
                    string groupName = groupNames[index];
                    int groupId = HostNameMatcher.GroupCode(groupName);
                    // KeyShareGroupIds gets every group the loop reaches, not only those that are
                    // sent a share.
                    KeyShareGroupIds.Add(groupId);
                    groups.WriteUInt16(groupId);
                    bool sendShare = PreferredKeyGroups.Contains(groupName);
                    // With iiw set, PreferredKeyGroups is ignored and only the group equal to
                    // SecurityContext.RetryGroup gets a key share.
                    if (SecurityContext.HelloRetried) {
                        sendShare = groupId == SecurityContext.RetryGroup;
                    }
                    if (sendShare) {
                        KeyExchange keyExchange; IKeyExchange ecdh;
                        // Groups accepted by IsSupportedNamedGroup get a fresh ECDH key pair; any
                        // other group is set up as a named-group DH exchange through
                        // CreateServerDh.
                        if (IsSupportedNamedGroup(groupId)) {
                            keyExchange = KeyExchange.CreateEcdh();
                            ecdh = (IKeyExchange) (object) keyExchange;
                            ecdh.SelectGroup(groupId, true);
                            ecdh.NewKeyPair();
                        } else {
                            keyExchange = KeyExchange.CreateServerDh();
                            keyExchange.UseNamedGroup(false, groupId, true);
                        }
                        // KeyExchanges keeps the key objects in the same order as the key_share
                        // entries, each entry being a group id, a two-byte length and the public
                        // key.
                        KeyExchanges.Add(keyExchange);
                        keyShares.WriteUInt16(groupId);
                        byte[] publicKey = keyExchange.GetKeyShare();
                        keyShares.WriteUInt16(publicKey.Length);
                        keyShares.Write(publicKey);
                        LogHexDump("send keyshare pbk", publicKey);
                        // On a retry the loop stops after the first share, so groups listed after
                        // the retry group are left out of both supported_groups and
                        // KeyShareGroupIds.
                        if (SecurityContext.HelloRetried) {
                            break;
                        }
                    }
                }
                this.WriteExtension(extensions, 10, groups.ToArray(), 2);
                this.WriteExtension(extensions, 51, keyShares.ToArray(), 2);
                // 44 is sent only with iiw set and SecurityContext.RetryCookie present, as raw bytes behind
                // a two-byte length.
                if (IsVersionFlagSet() && SecurityContext.HelloRetried && SecurityContext.RetryCookie != null) {
                    this.WriteExtension(extensions, 44, SecurityContext.RetryCookie, 2);
                }
                ByteReader pskModes = new ByteReader();
                // The modes list holds the single entry 1.
                pskModes.WriteUInt8(1);
                this.WriteExtension(extensions, 45, pskModes.ToArray(), 1);
            }
            // server_name is encoded by hand: type 0, extension length host+5, list length host+3,
            // name type 0, then a two-byte host length and the host bytes. For a 4-byte host the
            // lengths are 9, 7 and 4. Empty names and IP addresses send nothing.
            if (!StringUtil2.IsNullOrEmpty(ServerName) && !IsIpAddress(ServerName)) {
                byte[] hostBytes = StringUtil2.GetBytes(ServerName);
                extensions.WriteUInt16(0);
                extensions.WriteUInt16(hostBytes.Length + 1 + 2 + 2);
                extensions.WriteUInt16(hostBytes.Length + 1 + 2);
                extensions.WriteUInt8(0);
                extensions.WriteUInt16(hostBytes.Length);
                extensions.Write(hostBytes);
            }
            // With the version flag set, each scheme name in SignatureAlgorithms becomes a
            // two-byte code through SchemeCode.
            if (IsVersionFlagSet()) {
                ByteReader schemes = new ByteReader();
                string[] schemeNames = StringUtil2.SplitBy(SignatureAlgorithms, ",", true, false);
                for (int index = 0; index < schemeNames.Length; index++) {
                    schemes.WriteUInt16(HostNameMatcher.SchemeCode(schemeNames[index]));
                }
                this.WriteExtension(extensions, 13, schemes.ToArray(), 2);
            }
            else {
                // Without the version flag, groups from SupportedGroups and point formats are sent
                // only when some offered suite uses elliptic curves. One buffer serves both,
                // emptied by ResetBuffer in between.
                bool hasEccSuites = CipherSuiteNames.AnyEllipticCurve(this.CipherSuites);
                if (hasEccSuites) {
                    ByteReader curves = new ByteReader();
                    string[] curveNames = StringUtil2.SplitBy(SupportedGroups, ",", true, false);
                    for (int index = 0; index < curveNames.Length; index++) {
                        int curveId = HostNameMatcher.GroupCode(curveNames[index]);
                        curves.WriteUInt16(curveId);
                    }
                    this.WriteExtension(extensions, 10, curves.ToArray(), 2);
                    curves.ResetBuffer();
                    for (int index = 0; index < ClientHandshake.PointFormats.Length; index++) {
                        curves.WriteUInt8(ClientHandshake.PointFormats[index]);
                    }
                    this.WriteExtension(extensions, 11, curves.ToArray(), 1);
                }
                // Legacy signature algorithms go out only with the 771 flag set and a non-empty
                // result from ParseSignatureAlgorithmList, which supplies the list body.
                if (this.IsSignatureFlagSet() && !StringUtil2.IsNullOrEmpty(SignatureAlgorithmsLegacy)) {
                    byte[] algorithms = ParseSignatureAlgorithmList(SignatureAlgorithmsLegacy);
                    if (algorithms.Length != 0) {
                        extensions.WriteUInt16(13);
                        extensions.WriteUInt16(algorithms.Length + 2);
                        extensions.WriteUInt16(algorithms.Length);
                        extensions.Write(algorithms);
                    }
                }
            }
            // Names longer than 255 characters are skipped; each other name gets a one-byte length
            // and its raw bytes. Example: "h2,http/1.1" gives a 12-byte list (3 + 9), so the
            // extension length is 14 and the list length is 12.
            if (!StringUtil2.IsNullOrEmpty(ApplicationProtocols)) {
                string[] protocols = StringUtil2.Split(ApplicationProtocols, ",");
                if (protocols.Length != 0) {
                    ByteReader protocolList = new ByteReader();
                    for (int index = 0; index < protocols.Length; index++) {
                        if (protocols[index].Length > 255) {
                            continue;
                        }
                        protocolList.WriteByte((byte) (protocols[index].Length & 255));
                        protocolList.Write(StringUtil2.RawBytes(protocols[index]));
                    }
                    byte[] protocolBytes = protocolList.ToArray();
                    extensions.WriteUInt16(16);
                    extensions.WriteUInt16(protocolBytes.Length + 2);
                    extensions.WriteUInt16(protocolBytes.Length);
                    extensions.Write(protocolBytes);
                }
            }
            // Renegotiation info (65281) is written only into hellos that do not offer TLS 1.3,
            // with a one-byte length before RenegotiationInfo.
            if (SendRenegotiationInfo && !IsVersionFlagSet()) {
                this.WriteExtension(extensions, 65281, RenegotiationInfo, 1);
            }
            // Parameters (57) get only the extension length, with no inner length prefix.
            if (SendExtraExtension && QuicTransportParameters != null) {
                extensions.WriteUInt16(57);
                extensions.WriteUInt16(QuicTransportParameters.Length);
                extensions.Write(QuicTransportParameters);
            }
            // ExtraExtensions is appended as it stands, so it must already hold complete
            // type-length-value entries.
            if (ExtraExtensions != null && ExtraExtensions.Length != 0) extensions.Write(ExtraExtensions);
            return extensions;
        }

        /// <summary>
        /// Reinstalls saved traffic keys on context. Both suites are first re-selected by their own
        /// codes, then client and server keys and static IVs are set and both states are activated,
        /// the same closing order DeriveHandshakeSecrets uses.
        /// </summary>
        private void RestoreHandshakeState(TlsContext context) {
            context.ReadState.SelectSuite(context.ReadState.Suite.GetCode());
            context.WriteState.SelectSuite(context.WriteState.Suite.GetCode());
            context.SetClientKey(context.ClientTrafficKey, context.ClientTrafficIv);
            context.SetServerKey(context.ServerTrafficKey, context.ServerTrafficIv);
            context.SetStaticIvs(context.ClientTrafficIv, context.ServerTrafficIv);
            context.ReadState.Activate();
            context.WriteState.Activate();
        }

        private byte[] GetHandshakeBytes() {
            return HandshakeMessages.ToArray();
        }

        /// <summary>
        /// Produces Finished verify data over HandshakeMessages. senderLabel is used only on the
        /// SSL 3.0 and TLS 1.0-1.2 paths, and fromClient only on the TLS 1.3 path, where it picks
        /// the suite whose Finished key MACs the hash.
        /// </summary>
        private byte[] ComputeVerifyData(TlsContext context, byte[] senderLabel, bool fromClient) {
            byte[] masterSecret = context.MasterSecret;
            byte[] messages = GetHandshakeBytes();
            LogHexDump("masterSecret", masterSecret);
            LogHexDump("data for hsMessages", messages);
            // Three paths: a combined MD5/SHA-1 digest, a value from the sending side's suite over
            // the transcript hash, or PreviousContext.ComputeVerifyData over the transcript hash.
            if (context.IsSsl3()) {
                return ComputeMd5Sha1Prf(senderLabel, masterSecret, messages);
            }
            else if (context.IsTls13()) {
                byte[] hash = context.HashTranscript(messages);
                LogHexDump("hash", hash);
                CipherSuiteNames macSuite = context.GetFinishedSuite(fromClient);
                LogHexDump("cipher hmac base key", macSuite.GetMacKey());
                return macSuite.ComputeMac(hash);
            }
            else {
                byte[] digest = context.HashTranscript(messages);
                CipherSuiteNames suite = context.WriteState.Suite;
                // If c has no suite yet, the iir suite supplies GetPrfHash().
                if (suite == null) suite = context.ReadState.Suite;
                // This path goes through PreviousContext rather than context, so PreviousContext
                // must be set before it runs.
                return PreviousContext.ComputeVerifyData(masterSecret, senderLabel, digest, suite.GetPrfHash());
            }
        }

        /// <summary>
        /// Computes SSL 3.0 style Finished data. data is messages, then sender when it is not null,
        /// then the master secret. For each of MD5 and SHA-1, an inner hash covers data plus the
        /// first pad, and an outer hash covers the master secret, the second pad and the inner
        /// hash. The 16-byte MD5 and 20-byte SHA-1 results are joined into 36 bytes.
        /// </summary>
        private byte[] ComputeMd5Sha1Prf(byte[] sender, byte[] masterSecret, byte[] messages) {
            System.Security.Cryptography.HashAlgorithm md5 = HashFactory.CreateHash("MD5");
            System.Security.Cryptography.HashAlgorithm sha1 = HashFactory.CreateHash("SHA1");
            ByteReader data = new ByteReader();
            data.Write(messages);
            if (sender != null) {
                data.Write(sender);
            }
            data.Write(masterSecret);
            byte[] md5Hash = this.HashWithSeed(md5, masterSecret, CipherSuiteNames.Md5Pad2, HashWithFinal(md5, data.ToArray(), CipherSuiteNames.Md5Pad1));
            byte[] sha1Hash = this.HashWithSeed(sha1, masterSecret, CipherSuiteNames.Sha1Pad2, HashWithFinal(sha1, data.ToArray(), CipherSuiteNames.Sha1Pad1));
            return HostNameMatcher.Concat(md5Hash, sha1Hash);
        }

        /// <summary>
        /// Derives the 48-byte master secret: TLS 1.0-1.2 uses the labelled seed, any other version
        /// the bare randoms. When KeyLogFile is set, a CLIENT_RANDOM line records it. Callers clear
        /// their pre-master buffer afterwards.
        /// </summary>
        private void SetMasterSecret(byte[] preMasterSecret) {
            LogHexDump("pre-master-secret", preMasterSecret);
            SecurityContext.MasterSecret = SecurityContext.IsTls10To12() ? ComputeExtendedMasterSecret(preMasterSecret) : this.ComputeMasterSecret(preMasterSecret);
            if (KeyLogFile.Length > 0) AppendToLog("CLIENT_RANDOM", SecurityContext.ClientRandom, SecurityContext.MasterSecret);
            LogHexDump("master-secret", SecurityContext.MasterSecret);
            this.ReportSslStatus("Master Secret Key generated");
        }

        /// <summary>
        /// seed is MasterSecretLabel, then ClientRandom, then ServerRandom; with 32-byte randoms
        /// that is the label length plus 64 bytes.
        /// </summary>
        private byte[] ComputeExtendedMasterSecret(byte[] preMasterSecret) {
            byte[] label = HostNameMatcher.MasterSecretLabel;
            byte[] clientRandom = SecurityContext.ClientRandom;
            LogHexDump("client-random", clientRandom);
            byte[] serverRandom = SecurityContext.ServerRandom;
            LogHexDump("server-random", serverRandom);
            byte[] seed = HostNameMatcher.Concat(label, clientRandom, serverRandom);
            return SecurityContext.ComputePrfFromSeed(preMasterSecret, seed, 48);
        }

        /// <summary>
        /// There is no label here: the seed is only the two randoms, client first, so 64 bytes with
        /// 32-byte randoms.
        /// </summary>
        private byte[] ComputeMasterSecret(byte[] preMasterSecret) {
            byte[] clientRandom = SecurityContext.ClientRandom;
            LogHexDump("client-random", clientRandom);
            byte[] serverRandom = SecurityContext.ServerRandom;
            LogHexDump("server-random", serverRandom);
            byte[] seed = HostNameMatcher.Concat(clientRandom, serverRandom);
            return SecurityContext.ComputePrfFromSeed(preMasterSecret, seed, 48);
        }

        /// <summary>
        /// Hashes data, then final. Initialize clears any state left from earlier use of the same
        /// object, and ComputeMd5Sha1Prf reuses each algorithm object twice.
        /// </summary>
        private byte[] HashWithFinal(System.Security.Cryptography.HashAlgorithm hash, byte[] data, byte[] final) {
            hash.Initialize();
            hash.TransformBlock(data, 0, data.Length, data, 0);
            hash.TransformFinalBlock(final, 0, final.Length);
            return HashFactory.FinishHash(hash);
        }

        /// <summary>
        /// Works like HashWithFinal, with seed hashed between data and final.
        /// </summary>
        private byte[] HashWithSeed(System.Security.Cryptography.HashAlgorithm hash, byte[] data, byte[] seed, byte[] final) {
            hash.Initialize();
            hash.TransformBlock(data, 0, data.Length, data, 0);
            hash.TransformBlock(seed, 0, seed.Length, seed, 0);
            hash.TransformFinalBlock(final, 0, final.Length);
            return HashFactory.FinishHash(hash);
        }

        /// <summary>
        /// Session values are applied after PreviousContext's, so a resumable session for
        /// ServerName wins. Only the local random is filled: ClientRandom on a client, ServerRandom on a server.
        /// </summary>
        private TlsContext CreateContext() {
            TlsContext context = new TlsContext();
            context.ReadState.SetProtection(EnableRecordProtection);
            context.WriteState.SetProtection(EnableRecordProtection);
            context.IsClient = IsClient;
            // Version always starts at 769 here.
            context.Version = 769;
            context.LocalCertificate = Certificate;
            // PeerCertificate comes only from PreviousContext; a resumable Session replaces
            // SessionId and MasterSecret but not this.
            if (PreviousContext != null) {
                context.SessionId = PreviousContext.SessionId;
                context.PeerCertificate = PreviousContext.PeerCertificate;
                context.MasterSecret = PreviousContext.MasterSecret;
            }
            if (Session != null && Session.CanResume()) {
                if (CanResumeSession && Session.IsForHost(ServerName)) {
                    context.SessionId = Session.GetId();
                    context.MasterSecret = Session.GetMasterSecret();
                    this.ReportSslStatus("Resuming previous SSL session.");
                }
            }
            // The random is four bytes of whole seconds from MonotonicClock (5,250 ms gives 5)
            // plus 28 random bytes, 32 in all.
            ByteReader random = new ByteReader();
            random.WriteUInt32(MonotonicClock.NowMilliseconds() / 1000L);
            random.WriteRandom(28);
            if (IsClient) {
                context.ClientRandom = random.ToArray();
            }
            else {
                context.ServerRandom = random.ToArray();
            }
            return context;
        }

        /// <summary>
        /// Splits a PRF key block into keys for each direction. The seed puts the server random
        /// first, the reverse of master-secret derivation, and SSL 3.0 uses CharsetHolder.awa as
        /// the label. AEAD suites take 2*(key length+4) bytes: with a 16-byte key, 40 bytes split
        /// into client key, server key and two 4-byte static IVs, and the keys are set with
        /// CharsetHolder.awa as their IV.
        /// </summary>
        private void DeriveKeyBlock(TlsContext context) {
            byte[] masterSecret = context.MasterSecret;
            CipherSuiteNames suite = context.ReadState.Suite;
            byte[] label = context.IsSsl3() ? CharsetHolder.awa : HostNameMatcher.KeyExpansionLabel;
            byte[] seed = HostNameMatcher.Concat(context.ServerRandom, context.ClientRandom);
            if (suite.IsAead()) {
                byte[] keyBlock = context.ComputePrf(masterSecret, label, seed, 2 * (suite.GetKeyLength() + 4));
                LogHexDump("Key Block", keyBlock);
                ByteReader reader = new ByteReader(keyBlock);
                byte[] clientKey = reader.ReadBytes(suite.GetKeyLength());
                byte[] serverKey = reader.ReadBytes(suite.GetKeyLength());
                byte[] clientIv = reader.ReadBytes(4);
                byte[] serverIv = reader.ReadBytes(4);
                context.SetClientKey(clientKey, CharsetHolder.awa);
                context.SetServerKey(serverKey, CharsetHolder.awa);
                context.SetStaticIvs(clientIv, serverIv);
            }
            else {
                // Non-AEAD suites draw a fixed 256 bytes and read MAC keys, then cipher keys, then
                // IVs from the front; 20-byte MACs, 16-byte keys and 16-byte IVs use 104 of them.
                byte[] keyBlock = context.ComputePrf(masterSecret, label, seed, 256);
                LogHexDump("Key Block", keyBlock);
                ByteReader reader = new ByteReader(keyBlock);
                byte[] clientMacKey = reader.ReadBytes(suite.GetMacLength());
                LogHexDump("Client MAC Key", clientMacKey);
                byte[] serverMacKey = reader.ReadBytes(suite.GetMacLength());
                LogHexDump("Server MAC Key", serverMacKey);
                byte[] clientKey = reader.ReadBytes(suite.GetKeyLength());
                byte[] serverKey = reader.ReadBytes(suite.GetKeyLength());
                // When IsExport() holds, final keys of length GetExportKeyLength() are re-derived with the client random
                // first. The IVs then come from a separate 2*GetIvLength() block, not from the key block.
                if (suite.IsExport()) {
                    seed = HostNameMatcher.Concat(context.ClientRandom, context.ServerRandom);
                    clientKey = context.ComputePrf(clientKey, HostNameMatcher.ClientWriteKeyLabel, seed, suite.GetExportKeyLength());
                    serverKey = context.ComputePrf(serverKey, HostNameMatcher.ServerWriteKeyLabel, seed, suite.GetExportKeyLength());
                    reader = new ByteReader(context.ComputePrf(CharsetHolder.awa, HostNameMatcher.IvBlockLabel, seed, 2 * suite.GetIvLength()));
                }
                byte[] clientIv = reader.ReadBytes(suite.GetIvLength());
                byte[] serverIv = reader.ReadBytes(suite.GetIvLength());
                LogHexDump("Client Encryption Key", clientKey);
                LogHexDump("Server Encryption Key", serverKey);
                LogHexDump("Client IV", clientIv);
                LogHexDump("server IV", serverIv);
                context.SetMacKeys(clientMacKey, serverMacKey);
                context.SetClientKey(clientKey, clientIv);
                context.SetServerKey(serverKey, serverIv);
            }
        }

        /// <summary>
        /// Versions 768 to 771 each need their own flag. With the version flag set, 771 is accepted
        /// regardless, plus whatever TlsContext.IsTls13Version accepts.
        /// </summary>
        private bool IsVersionSupported(short version) {
            // The per-version checks run first, so a matching flag returns true before the version
            // flag is consulted.
            if (version == 768 && this.IsKeyExchangeFlagSet()) return true;
            if (version == 769 && this.IsCipherFlagSet()) return true;
            if (version == 770 && this.IsHashFlagSet()) return true;
            if (version == 771 && this.IsSignatureFlagSet()) return true;
            if (IsVersionFlagSet()) {
                return TlsContext.IsTls13Version(version) || version == 771;
            }
            return false;
        }

        /// <summary>
        /// Protects data with PreviousContext's write state, not SecurityContext's, using the given
        /// sequence number and content type, and appends the protected record to output.
        /// </summary>
        private void WriteEncryptedRecord(byte[] data, ByteReader output, long sequence, byte contentType) {
            byte[] record = ProtectRecord(PreviousContext.WriteState, data, 0, data.Length, sequence, contentType);
            output.Write(record);
        }
    }
}
