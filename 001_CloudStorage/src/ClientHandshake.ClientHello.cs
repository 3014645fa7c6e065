/*
 * Parses a ClientHello on the server side of a TLS handshake and settles the protocol version,
 * cipher suite, signature scheme, key-exchange group and session ID, storing them on bun. Fields
 * are read in wire order: legacy version, 32-byte random, session ID, cipher suites, compression
 * methods, then extensions, whose types and payloads go into two parallel lists that a second pass
 * handles by type. Client groups are matched against the comma-separated names in bvs and B. In
 * the TLS 1.3 path, a missing key share for an agreed group leads to SendHelloRetryRequest, which
 * sets bun.HelloRetried so the next ClientHello reuses bun and cannot cause another retry.
 */
using System;

namespace CloudStorage {
	internal sealed partial class ClientHandshake : HandshakeBase {
		internal async System.Threading.Tasks.Task ProcessClientHello(ByteReader Reader, int NamedGroup) {
			ReportSslStatus("ClientHello message received");
			// When buo is 10 and K() is false, the message is answered with cM(1, 100) and nothing
			// is parsed.
			if (buo == 10 && !K()) {
				ReportSslStatus("Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
				await cM(1, 100);
				return;
			}
			if (buo != 10 && buo != 2) {
				await IV("ClientHello");
			}
			ReportSslStatus(Cf());
			// After a HelloRetryRequest, bun is kept for the second ClientHello so that
			// HelloRetried stays true. This is what stops the key-share step below from sending a
			// second retry; any other case starts from a fresh Cd().
			if (bvp && bun != null && bun.HelloRetried) {
			} else {
				bun = Cd();
			}
			short SelectedId = Reader.ReadInt16();
			// OfferedVersion keeps the raw legacy version field, while bun.Version holds what Ip
			// returned. A supported_versions extension (type 43) can overwrite bun.Version later.
			bun.OfferedVersion = SelectedId;
			short KeyShareResult = await Ip(SelectedId);
			SelectedId = KeyShareResult;
			bun.Version = SelectedId;
			bun.ClientRandom = Reader.ReadBytes(32);
			byte[] SessionId = Reader.ReadBytes(Reader.ReadUInt8());
			SessionTicket ResumedSession = IL(SessionId);
			if (ResumedSession != null)
				ReportSslStatus("Resuming previous SSL session.");
			// The list length is in bytes and each suite takes two, so a length of 6 gives 3
			// suites. The mask turns the signed read into an unsigned code: 0xC02B reads as -16341
			// and becomes 49195.
			int PairCount = Reader.ReadInt16() / 2;
			int[] OfferedCipherSuites = new int[PairCount];
			for (int OfferedIndex = 0; OfferedIndex < PairCount; OfferedIndex++) {
				OfferedCipherSuites[OfferedIndex] = (Reader.ReadInt16() & 0xFFFF);
			}
			ReportSslStatus(In(OfferedCipherSuites));
			byte[] CompressionMethods = Reader.ReadBytes(Reader.ReadUInt8());
			// Only method 0 (null compression) is accepted. If it is absent, or the list is empty,
			// CompressionMethod stays -1 and the handshake fails with an ApiException.
			int CompressionMethod = -1;
			for (int CompressionIndex = 0; CompressionIndex < CompressionMethods.Length; CompressionIndex++) {
				if (CompressionMethods[CompressionIndex] == 0) {
					CompressionMethod = CompressionMethods[CompressionIndex];
					break;
				}
			}
			if (CompressionMethod != 0) {
				await cM(2, 40);
				throw new ApiException(278, "Could not agree on a compression method");
			}
			ObjectList2 Extensions = new ObjectList2();
			ObjectList2 ExtensionData = new ObjectList2();
			// The extension block is taken to be every remaining byte, so the count returned by e
			// must cover all of them; otherwise c(50, ...) is awaited.
			int ExtensionsLength = Reader.GetRemaining();
			if (ExtensionsLength > 0) {
				int ExtensionsRead = ClientHandshake.e(Reader, 2, 2, 2, Extensions, ExtensionData);
				if (ExtensionsRead != ExtensionsLength) {
					await c(50, "Invalid Extensions.");
				}
			}
			ObjectList2 ClientGroups = new ObjectList2();
			ObjectList2 ClientKeyShares = new ObjectList2();
			ObjectList2 MatchedGroups = new ObjectList2();
			ObjectList2 MatchedPeerGroups = new ObjectList2();
			ObjectList2 SignatureAlgorithms = new ObjectList2();
			Exception PendingException = null;
			// Extensions and ExtensionData are parallel: entry i of one is a type code and entry i
			// of the other is that extension's payload. Types without a case are ignored.
			for (int ExtensionIndex = 0; ExtensionIndex < Extensions.Count; ExtensionIndex++) {
				int ExtensionType = (int)Extensions[ExtensionIndex];
				byte[] ExtensionBytes = (byte[])ExtensionData[ExtensionIndex];
				int CurrentExtension = ExtensionType;
				switch (CurrentExtension) {
					case 43: {
						ObjectList2 SupportedGroupList = new ObjectList2();
						ClientHandshake.O(new ByteReader(ExtensionBytes), 1, 2, SupportedGroupList);
						// The client's versions are tried in the client's order, and the break
						// leaves this loop at the first one that does not throw. An exception from
						// Ip is kept in PendingException and the next entry is tried. The Ip call
						// is skipped for a TLS 1.3 version when U() holds. bvp records whether the
						// chosen version is TLS 1.3.
						for (int GroupIndex = 0; GroupIndex < SupportedGroupList.Count; GroupIndex++) {
							int GroupCode = (int)SupportedGroupList[GroupIndex];
							SelectedId = (short)(GroupCode & 0xFFFF);
							try {
								if (!(CryptoUtils.IsTls13Version(SelectedId) && U())) {
									short NegotiatedVersion = await Ip(SelectedId);
									SelectedId = NegotiatedVersion;
								}
								bvp = CryptoUtils.IsTls13Version(SelectedId);
								bun.Version = SelectedId;
								break;
							}
							catch (Exception ex) {
								PendingException = ex;
							}
						}
						break;
					}
					case 10: {
						ObjectList2 SupportedGroups = new ObjectList2();
						int SupportedGroupsRead = ClientHandshake.O(new ByteReader(ExtensionBytes), 2, 2, SupportedGroups);
						if (SupportedGroupsRead != ExtensionBytes.Length) {
							await c(50, "Invalid EXT_SUPPORTED_GROUPS");
						}
						string[] ConfiguredGroupNames = StringUtil2.SplitBy(bvs, ",", true, false);
						string[] ConfiguredCipherNames = StringUtil2.SplitBy(B, ",", true, false);
						// Each client group is checked against two configured lists. A match with
						// a name in bvs goes to MatchedGroups, which the TLS 1.3 path uses. A
						// match with a name in B goes to MatchedPeerGroups, used for
						// elliptic-curve suites in older versions. Both keep the client's order:
						// if the client offers codes X then Y and bvs names only Y, MatchedGroups
						// is [Y].
						for (int GroupLoopIndex = 0; GroupLoopIndex < SupportedGroups.Count; GroupLoopIndex++) {
							int ClientGroup = (int)SupportedGroups[GroupLoopIndex];
							for (int ConfiguredGroupIndex = 0; ConfiguredGroupIndex < ConfiguredGroupNames.Length; ConfiguredGroupIndex++) {
								int ConfiguredGroupCode = HostNameMatcher.GroupCode(ConfiguredGroupNames[ConfiguredGroupIndex]);
								if (ConfiguredGroupCode == ClientGroup) {
									MatchedGroups.Add(ClientGroup);
									break;
								}
							}
							for (int CipherLoopIndex = 0; CipherLoopIndex < ConfiguredCipherNames.Length; CipherLoopIndex++) {
								int ConfiguredCode = HostNameMatcher.GroupCode(ConfiguredCipherNames[CipherLoopIndex]);
								if (ConfiguredCode == ClientGroup) {
									MatchedPeerGroups.Add(ClientGroup);
									break;
								}
							}
						}
						break;
					}
					case 51: {
						ByteReader KeyShareReader = new ByteReader(ExtensionBytes);
						// Groups and key-share bytes come out as parallel lists, so
						// ClientGroups[i] names the group of ClientKeyShares[i].
						int KeyShareRead = ClientHandshake.e(KeyShareReader, 2, 2, 2, ClientGroups, ClientKeyShares);
						if (KeyShareRead != ExtensionBytes.Length) {
							await c(50, "Invalid EXT_KEY_SHARE");
						}
						break;
					}
					case 45: {
						ByteReader PskModesReader = new ByteReader(ExtensionBytes);
						// Only the structure is checked: the count byte must account for every
						// byte that follows. For example, payload [1, 1] reads one mode and leaves
						// 0 bytes.
						int PskModeCount = PskModesReader.ReadUInt8();
						while (PskModeCount > 0) {
							int PskMode = PskModesReader.ReadUInt8();
							PskModeCount--;
						}
						if (PskModesReader.GetRemaining() != 0) {
							await c(50, "Invalid EXT_PSK_KEY_EXCHANGE_MODES");
						}
						break;
					}
					// Types 0 and 16 are accepted without any processing.
					case 0:
					case 16:
						break;
					case 13: {
						int SignatureAlgorithmsRead = ClientHandshake.O(new ByteReader(ExtensionBytes), 2, 2, SignatureAlgorithms);
						if (SignatureAlgorithmsRead != ExtensionBytes.Length) {
							await c(50, "Invalid EXT_SIG_ALG");
						}
						break;
					}
				}
				ExtensionBytes = null;
			}
			string SupportedCipherNames = "";
			string SignatureNames = "";
			// Suites whose name starts with "Unknown" are left out of the comma-separated list
			// handed to v.
			for (int NameIndex = 0; NameIndex < OfferedCipherSuites.Length; NameIndex++) {
				string CipherName = CipherSuiteNames.GetNameOrCode(OfferedCipherSuites[NameIndex]);
				if (!CipherName.StartsWith("Unknown", StringComparison.Ordinal)) {
					if (SupportedCipherNames.Length > 0)
						SupportedCipherNames += ",";
					SupportedCipherNames += CipherName;
					CipherName = null;
				}
			}
			for (int SignatureIndex = 0; SignatureIndex < SignatureAlgorithms.Count; SignatureIndex++) {
				string SignatureName = HostNameMatcher.SchemeName((int)SignatureAlgorithms[SignatureIndex]);
				// A scheme is left out of SignatureNames when SchemeName gives back only its
				// number as text.
				if (!SignatureName.Equals((int)SignatureAlgorithms[SignatureIndex] + "")) {
					if (SignatureNames.Length > 0)
						SignatureNames += ",";
					SignatureNames += SignatureName;
					SignatureName = null;
				}
			}
			// Each one-element array carries one current certificate value, so that a different
			// value placed in it afterwards can be detected. The arrays go to v in the same order
			// the CertificateHandle constructor takes them: StoreType, StoreData as UTF-8 text,
			// StorePassword, SubjectName.
			string CertificateHash = StringUtil2.GetUtf8String(bur.StoreData());
			int[] CertificateTypes = new int[]
			{
				bur.StoreType()
			};
			string[] CertificateNames = new string[]
			{
				CertificateHash
			};
			string[] CertificateSubjects = new string[]
			{
				bur.StorePassword()
			};
			string[] CertificateKeys = new string[]
			{
				bur.SubjectName()
			};
			v(SupportedCipherNames, SignatureNames, CertificateTypes, CertificateNames, CertificateSubjects, CertificateKeys);
			// bur is rebuilt only when all three strings are non-null and at least one of the four
			// values differs from what bur held before.
			if (CertificateNames[0] != null && CertificateSubjects[0] != null && CertificateKeys[0] != null && (CertificateTypes[0] != bur.StoreType() || !CertificateNames[0].Equals(CertificateHash) || !CertificateSubjects[0].Equals(bur.StorePassword()) || !CertificateKeys[0].Equals(bur.SubjectName()))) {
				bur = new CertificateHandle(CertificateTypes[0], CertificateNames[0], CertificateSubjects[0], CertificateKeys[0]);
				bun.LocalCertificate = bur;
				ReportSslStatus("The certificate is changed in the event SSLConnectionRequest.");
			}
			int ServerSignatureScheme = 0;
			if (SignatureAlgorithms.Count != 0) {
				ObjectList2 ServerSignatureList = ClientHandshake.I(bur, bvr);
				// The client's order decides. With client schemes [A, B, C] and server schemes [C,
				// B], A has no match and B is chosen, and the same value is stored as both the
				// peer and the local scheme.
				for (int ServerSignatureIndex = 0; ServerSignatureIndex < SignatureAlgorithms.Count; ServerSignatureIndex++) {
					int ClientSignatureScheme = (int)SignatureAlgorithms[ServerSignatureIndex];
					for (int ServerSignatureInnerIndex = 0; ServerSignatureInnerIndex < ServerSignatureList.Count; ServerSignatureInnerIndex++) {
						if (ClientSignatureScheme == (int)ServerSignatureList[ServerSignatureInnerIndex]) {
							bun.PeerSignatureScheme = ClientSignatureScheme;
							ServerSignatureScheme = ClientSignatureScheme;
							break;
						}
					}
					if (ServerSignatureScheme != 0) {
						bun.LocalSignatureScheme = ServerSignatureScheme;
						break;
					}
				}
				if (bvj) {
					LogMessage("Selected Tls13_PeerSignatureScheme:" + HostNameMatcher.SchemeName(bun.PeerSignatureScheme));
					LogMessage("Selected Tls13_OurSignatureScheme:" + HostNameMatcher.SchemeName(bun.LocalSignatureScheme));
				}
				ServerSignatureList = null;
			}
			// When buw is 12288, any negotiated version that is not TLS 1.3 ends the handshake.
			if (buw == 12288 && !bvp) {
				await cM(2, 40);
				throw new ApiException(278, "Could not agree on tls version. Only tls 1.3 is accepted.");
			}
			if (bvp && ServerSignatureScheme == 0) {
				await c(40, "Cannot find a matching signature scheme.");
			}
			// The group list passed in depends on the path: MatchedGroups for TLS 1.3,
			// MatchedPeerGroups otherwise.
			CipherSuiteNames CipherSuite = CipherSuiteNames.ChooseServerSuite(OfferedCipherSuites, bur, bvp ? MatchedGroups : MatchedPeerGroups, buz, buq, bvg, bvp, CO());
			if (CipherSuite == null) {
				await cM(2, 40);
				throw new ApiException(278, "Could not agree on a cipher suite");
			}
			// A TLS 1.3 negotiation continues only if the chosen suite's minimum version is 772.
			// Otherwise bvp is cleared and the version drops to that minimum.
			if (bvp && CipherSuite.GetMinVersion() != 772) {
				bvp = false;
				SelectedId = (short)(CipherSuite.GetMinVersion() & 0xFFFF);
				bun.Version = SelectedId;
			}
			ReportSslStatus(IS(SelectedId));
			ReportSslStatus("Selected Cipher Suite: " + CipherSuite);
			// For the older versions 771 and 770, a fixed marker is copied into the last bytes of
			// bun.ServerRandom. This happens only when U() holds and the selected version is not one
			// CryptoUtils.IsTls13Version accepts.
			if (U() && !CryptoUtils.IsTls13Version(SelectedId) && !bvp) {
				byte[] CipherKeyMaterial = null;
				if (SelectedId == 771) {
					CipherKeyMaterial = HostNameMatcher.DowngradeToTls12;
				} else if (SelectedId == 770) {
					CipherKeyMaterial = HostNameMatcher.DowngradeToTls11;
				}
				if (CipherKeyMaterial != null) {
					// The marker is right-aligned. For example, with a 32-byte ServerRandom and an 8-byte
					// marker, bytes 24 to 31 are overwritten.
					Array.Copy(CipherKeyMaterial, 0, bun.ServerRandom, bun.ServerRandom.Length - CipherKeyMaterial.Length, CipherKeyMaterial.Length);
				}
				CipherKeyMaterial = null;
			}
			if (bvp) {
				byte[] SelectedKeyShare = null;
				int SelectedGroup = 0;
				if (MatchedGroups.Count == 0) {
					await cM(2, 40);
					throw new ApiException(278, "Could not agree on a group");
				}
				// Key shares are scanned in the client's order, and the first one whose group is
				// also in MatchedGroups is used.
				for (int GroupLoopIndex2 = 0; GroupLoopIndex2 < ClientKeyShares.Count; GroupLoopIndex2++) {
					int GroupCandidate = (int)ClientGroups[GroupLoopIndex2];
					for (int CandidateLoopIndex = 0; CandidateLoopIndex < MatchedGroups.Count; CandidateLoopIndex++) {
						if ((int)MatchedGroups[CandidateLoopIndex] == GroupCandidate) {
							SelectedKeyShare = (byte[])ClientKeyShares[GroupLoopIndex2];
							SelectedGroup = GroupCandidate;
							break;
						}
					}
					if (SelectedKeyShare != null)
						break;
				}
				ReportSslStatus("Selected Group: " + HostNameMatcher.GroupName(SelectedGroup));
				if (SelectedKeyShare == null) {
					// If no key share fits but a group was agreed, and no retry has happened yet,
					// a HelloRetryRequest asks for MatchedGroups[0], the first agreed group in the
					// client's order. After a retry, the same lack of a key share leads to c(50,
					// ...).
					if (MatchedGroups.Count > 0 && !bun.HelloRetried) {
						bun.SessionId = SessionId;
						bun.ReadState.SelectSuiteOf(CipherSuite);
						bun.ReadState.SetCompression(CompressionMethod);
						bun.SetPrfHashId();
						// The transcript held in bup is replaced by a synthetic entry: type 254, a
						// three-byte length whose top two bytes are zero, then the hash of the
						// earlier messages. TLS 1.3 requires this before a HelloRetryRequest.
						byte[] KeyShareBytes = bun.HashTranscript(bup.GetArray());
						bup.ResetBuffer();
						bup.WriteUInt8(254);
						bup.Write(new byte[2]);
						bup.WriteUInt8(KeyShareBytes.Length);
						bup.Write(KeyShareBytes);
						await SendHelloRetryRequest(bun, CipherSuite.GetCode(), (int)MatchedGroups[0]);
						return;
					}
					await c(50, "Invalid key share for DHE group.");
				}
				HandshakeHashContext KeyShareState;
				// When fx(SelectedGroup) is true, an ECDH context is made and a new key pair is
				// generated. Otherwise a DH context is set to the named group. In both cases the
				// client's share becomes the peer key.
				if (ClientHandshake.fx(SelectedGroup)) {
					KeyShareState = HandshakeHashContext.CreateEcdh();
					EcdhKeyExchange KeyExchange = (EcdhKeyExchange)KeyShareState;
					KeyExchange.SelectGroup(SelectedGroup, true);
					KeyExchange.NewKeyPair();
					KeyExchange = null;
				} else {
					KeyShareState = HandshakeHashContext.CreateDh();
					KeyShareState.UseNamedGroup(false, SelectedGroup, true);
				}
				bun.KeyAgreement = KeyShareState;
				cQ("selectedKeyShare", SelectedKeyShare);
				bun.KeyAgreement.SetPeerKey(SelectedKeyShare);
				SelectedKeyShare = null;
				KeyShareState = null;
			} else if (CipherSuite.IsEllipticCurve()) {
				int ServerGroup;
				// Suites for which IsFixedEllipticCurve() holds take the group from the certificate's own key. Other
				// suites use the first group shared with the client.
				if (CipherSuite.IsFixedEllipticCurve()) {
					ServerGroup = EcdhKeyExchange.GroupOfCurve(((CertificateWrapper)ChainValidator.EcKeyOf(bur)).CurveCode);
				} else if (MatchedPeerGroups.Count == 0) {
					await cM(2, 40);
					throw new ApiException(278, "Could not agree on a group");
				}
				else {
					ServerGroup = (int)MatchedPeerGroups[0];
				}
				ReportSslStatus("Selected Group: " + HostNameMatcher.GroupName(ServerGroup));
				// Unlike the TLS 1.3 path, only the group is selected here, and no key pair is
				// generated.
				HandshakeHashContext ServerKeyExchange = HandshakeHashContext.CreateEcdh();
				((EcdhKeyExchange)ServerKeyExchange).SelectGroup(ServerGroup, false);
				bun.KeyAgreement = ServerKeyExchange;
				ServerKeyExchange = null;
			}
			// A new session ID from CB() is used only for pre-1.3 handshakes that are not
			// resuming. In the other cases the client's session ID is echoed back.
			if (!bvp && ResumedSession == null) {
				SessionId = CB();
			}
			bun.SessionId = SessionId;
			// Read and write states get the same suite and compression before SetPrfHashId, and
			// If(ResumedSession) runs last.
			bun.ReadState.SelectSuiteOf(CipherSuite);
			bun.ReadState.SetCompression(CompressionMethod);
			bun.WriteState.SelectSuiteOf(CipherSuite);
			bun.WriteState.SetCompression(CompressionMethod);
			bun.SetPrfHashId();
			await If(ResumedSession);
		}
		/// <summary>
		/// GroupCode receives the chosen cipher suite's code and is written in the cipher-suite
		/// position. KeyShareGroup is the group the client is asked to send a key share for.
		/// </summary>
		private async System.Threading.Tasks.Task SendHelloRetryRequest(CryptoUtils Handshake, int GroupCode, int KeyShareGroup) {
			ByteReader Request = null;
			Request = ja(2);
			// Legacy version 771 and the fixed HelloRetryRequest random come first, followed by
			// the echoed session ID, the suite and the compression method.
			Request.WriteUInt16(771);
			Request.Write(HostNameMatcher.HelloRetryRequestRandom);
			Request.WriteUInt8(Handshake.SessionId.Length);
			Request.Write(Handshake.SessionId);
			Request.WriteUInt16(GroupCode);
			Request.WriteUInt8(Handshake.ReadState.GetCompression());
			ByteReader Extensions = new ByteReader();
			// There are two extensions, each with a 2-byte payload: key share (51) naming the
			// requested group, and supported versions (43) carrying Handshake.Version. Their
			// combined length goes in front of them.
			Extensions.WriteUInt16(51);
			Extensions.WriteUInt16(2);
			Extensions.WriteUInt16(KeyShareGroup);
			Extensions.WriteUInt16(43);
			Extensions.WriteUInt16(2);
			Extensions.WriteInt16(Handshake.Version);
			Request.WriteUInt16(Extensions.GetLength());
			Request.Write(Extensions.ToArray());
			await jQ(Request);
			ReportSslStatus("HelloRetryRequest message sent");
			// Setting HelloRetried is what makes the next ClientHello keep this state and refuse a
			// second retry.
			Handshake.HelloRetried = true;
		}
	}
}
