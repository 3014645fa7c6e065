/*
 * Builds and sends handshake messages as hand-written async state machines nested in
 * ClientHandshake. Each MoveNext does all of its work on the first call: it writes a body into a
 * ByteReader and awaits one call, jQ for bodies started by ja and x for the alert and the
 * single-byte message. If that task has not finished, the machine saves the awaiter, stores a
 * resume number in State and returns, and Builder calls MoveNext again later. On resume it only
 * calls GetResult and runs its tail code. The two flight machines only pick an Owner method by the
 * suite's key-exchange kind and await it.
 */
using System;
namespace CloudStorage {
	internal sealed partial class ClientHandshake : HandshakeBase {
		/// <summary>
		/// Writes a two-byte body, Level then Description, each as one byte through WriteUInt8, and
		/// passes it to x together with 21 and a record version.
		/// </summary>
		private sealed class SendAlert : System.Runtime.CompilerServices.IAsyncStateMachine {
			/// <summary>
			/// Any value other than 0 runs from the start, 0 means resume after the saved awaiter,
			/// and -2 is stored once the machine has finished, on both the success path and the
			/// fault path.
			/// </summary>
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public int Level;
			public int Description;
			public ClientHandshake Owner;
			private ByteReader Message;
			private short RecordVersion;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// The capacity of 2 matches the two single-byte fields written next.
						Message = new ByteReader(2);
						Message.WriteUInt8(Level);
						Message.WriteUInt8(Description);
						// The version is taken from bun when it is set and from bum otherwise, so
						// an alert can still go out while bun is null. If both are null, the
						// access throws and the catch faults the task.
						RecordVersion = Owner.bun != null ? Owner.bun.Version : Owner.bum.Version;
						awaiter = Owner.x(21, RecordVersion, Message).GetAwaiter();
						// If x has already completed, the machine runs straight on to GetResult
						// without yielding. Otherwise it records state 0 and the awaiter, so the
						// next MoveNext takes the resume branch.
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendAlert self = this;
							this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendAlert>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					// GetResult rethrows any failure from x, and the catch below turns it into a
					// faulted task.
					awaiter.GetResult();
				} catch (System.Exception ex) {
					this.State = -2;
					// The buffer reference is dropped on both exits, so the finished machine no
					// longer holds the body.
					Message = null;
					this.Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Message = null;
				this.Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendServerHelloFlight : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private int FlightType;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					ClientHandshake.SendServerHelloFlight self;
					if (state != 0 && state != 1 && state != 2) {
						// The kind comes from the read-state suite. Kinds 5 to 10 await pg; kinds
						// 11, 12 and 15 await pN; kind 2 awaits pL only for export suites. Every
						// other kind completes without awaiting anything.
						FlightType = Owner.bun.ReadState.Suite.GetKeyExchangeKind();
						switch (FlightType) {
						case 5:
						case 6:
						case 7:
						case 8:
						case 9:
						case 10:
							awaiter = Owner.pg().GetAwaiter();
							if (!awaiter.IsCompleted) {
								// Each branch stores its own resume number, 1, 2 or 0. The resume
								// branch treats them all alike: it takes the saved awaiter and
								// calls GetResult.
								state = this.State = 1;
								Awaiter = awaiter;
								self = this;
								Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendServerHelloFlight>(ref awaiter, ref self);
								return;
							}
							awaiter.GetResult();
							break;
						case 11:
						case 12:
						case 15:
							awaiter = Owner.pN().GetAwaiter();
							if (!awaiter.IsCompleted) {
								state = this.State = 2;
								Awaiter = awaiter;
								self = this;
								Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendServerHelloFlight>(ref awaiter, ref self);
								return;
							}
							awaiter.GetResult();
							break;
						case 2:
							// For kind 2 on a suite where IsExportSuite is false, nothing is
							// awaited and the switch just breaks.
							if (Owner.bun.IsExportSuite()) {
								awaiter = Owner.pL().GetAwaiter();
								if (!awaiter.IsCompleted) {
									state = this.State = 0;
									Awaiter = awaiter;
									self = this;
									Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendServerHelloFlight>(ref awaiter, ref self);
									return;
								}
								awaiter.GetResult();
							}
							break;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
						// Resuming after any of the three awaits ends here and then falls through
						// to SetResult.
						awaiter.GetResult();
					}
				} catch (System.Exception ex) {
					this.State = -2;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendCertificateRequestBody : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private ByteReader Message;
			private int SigAlgsLength;
			private ByteReader ListMessage;
			private string[] AlgorithmNames;
			private int Index;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// The body starts from ja(13). The length of bun.CertificateRequestContext
						// goes in as one byte, 0 when it is null, and the context bytes follow
						// only when that length is non-zero. SigAlgsLength holds this context
						// length.
						Message = this.Owner.ja(13);
						this.SigAlgsLength = this.Owner.bun.CertificateRequestContext != null ? this.Owner.bun.CertificateRequestContext.Length : 0;
						Message.WriteUInt8(this.SigAlgsLength);
						if (this.SigAlgsLength > 0) Message.Write(this.Owner.bun.CertificateRequestContext);
						// The list is built in its own buffer first, so that its total length is
						// known before it is prefixed in Message.
						ListMessage = new ByteReader();
						ListMessage.WriteUInt16(13);
						AlgorithmNames = StringUtil2.SplitBy(this.Owner.bvr, ",", true, false);
						// With N names split from bvr, the code writes N*2+2 and then N*2 ahead of
						// the N two-byte codes. For N = 3 that is 8, then 6, then six code bytes,
						// so ListMessage totals 2+2+2+6 = 12 bytes including the leading 13.
						ListMessage.WriteUInt16(AlgorithmNames.Length * 2 + 2);
						ListMessage.WriteUInt16(AlgorithmNames.Length * 2);
						Index = 0;
						for (; Index < AlgorithmNames.Length; Index++) {
							// Each name is turned into a 16-bit value by
							// HostNameMatcher.SchemeCode.
							ListMessage.WriteUInt16(HostNameMatcher.SchemeCode(AlgorithmNames[Index]));
						}
						// Message gets the 2-byte length of ListMessage, 12 in the example above,
						// followed by ListMessage's bytes.
						Message.WriteUInt16(ListMessage.GetLength());
						Message.Write(ListMessage.ToArray());
						awaiter = this.Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendCertificateRequestBody self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendCertificateRequestBody>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					// The status line is reported only after the awaited jQ call has completed
					// without throwing.
					this.Owner.ReportSslStatus("CertificateRequest message sent");
				} catch (System.Exception ex) {
					this.State = -2;
					Message = null;
					ListMessage = null;
					AlgorithmNames = null;
					this.Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Message = null;
				ListMessage = null;
				AlgorithmNames = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendDhKeyExchange : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private HandshakeHashContext HashContext;
			private byte[] Prime;
			private byte[] Generator;
			private byte[] PublicKey;
			private ByteReader ParamsMessage;
			private byte[] ParamsBytes;
			private ByteReader Message;
			private bool UseMd5Sha1;
			private string HashName;
			private byte[] Signature;
			private string SigHashName;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// A fresh context is created on every call and given the suite's IsExport
						// result and bvh through UseNamedGroup.
						this.HashContext = HandshakeHashContext.CreateDh();
						this.HashContext.UseNamedGroup(Owner.bun.ReadState.Suite.IsExport(), Owner.bvh, false);
						// The prime and the public key have their leading zero bytes stripped
						// before their lengths are taken. The generator is written exactly as
						// returned.
						Prime = CryptoUtils.StripLeadingZeros(this.HashContext.GetPrime());
						Generator = this.HashContext.GetGenerator();
						PublicKey = CryptoUtils.StripLeadingZeros(this.HashContext.GetPublicKey());
						// The capacity is the three values plus 6 for their three 2-byte length
						// prefixes. A 256-byte prime, a 1-byte generator and a 256-byte key give
						// 519.
						ParamsMessage = new ByteReader(Prime.Length + Generator.Length + PublicKey.Length + 6);
						ParamsMessage.WriteUInt16(Prime.Length);
						ParamsMessage.Write(Prime);
						ParamsMessage.WriteUInt16(Generator.Length);
						ParamsMessage.Write(Generator);
						ParamsMessage.WriteUInt16(PublicKey.Length);
						ParamsMessage.Write(PublicKey);
						// ParamsBytes is kept because the same bytes are written into Message and
						// also passed to ct, whose result becomes Signature.
						ParamsBytes = ParamsMessage.ToArray();
						Message = Owner.ja(12);
						Message.Write(ParamsBytes);
						// Suites for which IsAnonymous holds send the parameters unsigned.
						if (!Owner.bun.ReadState.Suite.IsAnonymous()) {
							// UseMd5Sha1 follows UsesRsaAuthentication: MD5SHA1 for
							// RSA-authenticated suites, SHA1 otherwise. These are the names ct
							// receives when IsTls12 is false.
							UseMd5Sha1 = Owner.bun.ReadState.Suite.UsesRsaAuthentication();
							HashName = UseMd5Sha1 ? "MD5SHA1" : "SHA1";
							// When IsTls12 holds, a signature-algorithm identifier goes before the
							// signature. sha256 or sha384 replaces sha1 only for RSA-signed
							// suites, where iio is 1 or 2. DSA suites always use sha1.
							if (Owner.bun.IsTls12()) {
								SigHashName = "sha1";
								if (UseMd5Sha1 && Owner.bun.PrfHashId == 1) {
									SigHashName = "sha256";
									HashName = "SHA256";
								}
								if (UseMd5Sha1 && Owner.bun.PrfHashId == 2) {
									SigHashName = "sha384";
									HashName = "SHA384";
								}
								// The identifier string, such as "sha256-rsa" or "sha1-dsa", goes
								// through IO, and the bytes it returns are written as they are.
								Message.Write(ClientHandshake.IO(string.Concat(SigHashName, UseMd5Sha1 ? "-rsa" : "-dsa")));
								SigHashName = null;
							}
							// The signature follows the identifier behind a 2-byte length.
							Signature = Owner.ct(ParamsBytes, HashName);
							Message.WriteUInt16(Signature.Length);
							Message.Write(Signature);
							HashName = null;
							Signature = null;
						}
						// The context is stored on bun before the await. It is therefore in place
						// once the message is handed to jQ, and it stays there after this machine
						// clears its own reference.
						Owner.bun.KeyAgreement = this.HashContext;
						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendDhKeyExchange self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendDhKeyExchange>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					Owner.ReportSslStatus("ServerKeyExchange message with Diffie-Hellman keys sent");
				} catch (System.Exception ex) {
					this.State = -2;
					this.HashContext = null;
					Prime = null;
					Generator = null;
					PublicKey = null;
					ParamsMessage = null;
					ParamsBytes = null;
					Message = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				this.HashContext = null;
				Prime = null;
				Generator = null;
				PublicKey = null;
				ParamsMessage = null;
				ParamsBytes = null;
				Message = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendRsaKeyExchange : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private System.Security.Cryptography.RSAParameters RsaParams;
			private byte[] Modulus;
			private byte[] Exponent;
			private ByteReader ParamsMessage;
			private byte[] ParamsBytes;
			private ByteReader Message;
			private bool UseMd5Sha1;
			private string HashName;
			private byte[] Signature;
			private string SigHashName;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// The key from CreateExportRsaKey is stored on bun through
						// SetTemporaryRsaKey before the message is built, so bun keeps it even if
						// a later step throws.
						RsaParams = CryptoUtils.CreateExportRsaKey();
						Modulus = CryptoUtils.StripLeadingZeros(RsaParams.Modulus);
						Exponent = CryptoUtils.StripLeadingZeros(RsaParams.Exponent);
						Owner.bun.SetTemporaryRsaKey(RsaParams);
						// The capacity is modulus plus exponent plus 4 for two 2-byte length
						// prefixes. A 64-byte modulus and a 3-byte exponent give 71.
						ParamsMessage = new ByteReader(Modulus.Length + Exponent.Length + 4);
						ParamsMessage.WriteUInt16(Modulus.Length);
						ParamsMessage.Write(Modulus);
						ParamsMessage.WriteUInt16(Exponent.Length);
						ParamsMessage.Write(Exponent);
						ParamsBytes = ParamsMessage.ToArray();
						Message = Owner.ja(12);
						Message.Write(ParamsBytes);
						// There is no IsAnonymous check here, unlike the DH and ECDH senders, so
						// this body is always followed by a signature.
						UseMd5Sha1 = Owner.bun.ReadState.Suite.UsesRsaAuthentication();
						HashName = UseMd5Sha1 ? "MD5SHA1" : "SHA1";
						// Traced: an RSA suite under IsTls12 with PrfHashId 2 writes the bytes for
						// "sha384-rsa" and signs with "SHA384". A non-RSA suite writes "sha1-dsa"
						// and signs with "SHA1". Without IsTls12, no identifier is written and
						// HashName stays MD5SHA1 or SHA1.
						if (Owner.bun.IsTls12()) {
							SigHashName = "sha1";
							if (UseMd5Sha1 && Owner.bun.PrfHashId == 1) {
								SigHashName = "sha256";
								HashName = "SHA256";
							}
							if (UseMd5Sha1 && Owner.bun.PrfHashId == 2) {
								SigHashName = "sha384";
								HashName = "SHA384";
							}
							Message.Write(ClientHandshake.IO(string.Concat(SigHashName, UseMd5Sha1 ? "-rsa" : "-dsa")));
							SigHashName = null;
						}
						// The ct result is written behind a 2-byte length, in the same layout as
						// the DH sender.
						Signature = Owner.ct(ParamsBytes, HashName);
						Message.WriteUInt16(Signature.Length);
						Message.Write(Signature);
						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendRsaKeyExchange self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendRsaKeyExchange>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					Owner.ReportSslStatus("ServerKeyExchange message with ephemeral RSA keys sent");
				} catch (System.Exception ex) {
					this.State = -2;
					RsaParams = default(System.Security.Cryptography.RSAParameters);
					Modulus = null;
					Exponent = null;
					ParamsMessage = null;
					ParamsBytes = null;
					Message = null;
					HashName = null;
					Signature = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				RsaParams = default(System.Security.Cryptography.RSAParameters);
				Modulus = null;
				Exponent = null;
				ParamsMessage = null;
				ParamsBytes = null;
				Message = null;
				HashName = null;
				Signature = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed partial class KeyExchangeMessageBuilder : System.Runtime.CompilerServices.IAsyncStateMachine {
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// The body starts from ja(13) with the fixed bytes 2, 1, 2. Under IsTls12,
						// the bytes IO returns for "sha256-rsa,sha1-dsa" follow with a 2-byte
						// length.
						Message = Owner.ja(13);
						Message.WriteUInt8(2);
						Message.WriteUInt8(1);
						Message.WriteUInt8(2);
						if (Owner.bun.IsTls12()) {
							Bytes = ClientHandshake.IO("sha256-rsa,sha1-dsa");
							Message.WriteUInt16(Bytes.Length);
							Message.Write(Bytes);
							Bytes = null;
						}

						// CA names come from a new ChainVerifier's RootNames. Each entry is cast
						// to byte[], so an element of any other type throws and faults the task.
						CaSource = new ChainVerifier();
						CaList = CaSource.RootNames();
						// The list length is not yet known, so a 2-byte zero is reserved at
						// LengthOffset and patched with SetUInt16At after the loop.
						LengthOffset = Message.GetPosition();
						Message.WriteUInt16(0);
						TotalLength = 0;
						Index = 0;
						for (; Index < CaList.Count; CaBytes = null, Index++) {
							CaBytes = (byte[])CaList[Index];
							// The loop stops before any entry that would push the body past 0x4000
							// (16384) bytes, counting its 2-byte prefix. At position 16000 a
							// 500-byte name gives 16502, which ends the list and keeps the names
							// already written.
							if (Message.GetPosition() + CaBytes.Length + 2 > 0x4000) {
								Owner.ReportSslStatus("CA certificates list exceeds 16K. The list will be truncated.");
								break;
							}

							Message.WriteUInt16(CaBytes.Length);
							Message.Write(CaBytes);
							// TotalLength adds each name plus its 2-byte prefix, so the patched
							// value matches the bytes written after the placeholder.
							TotalLength += CaBytes.Length + 2;
						}
						Message.SetUInt16At(LengthOffset, TotalLength);
						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.KeyExchangeMessageBuilder self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.KeyExchangeMessageBuilder>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					// buo is set to 3 only once the awaited jQ call has completed.
					Owner.buo = 3;
					Owner.ReportSslStatus("CertificateRequest message sent");
				} catch (System.Exception ex) {
					this.State = -2;
					Message = null;
					CaSource = null;
					CaList = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Message = null;
				CaSource = null;
				CaList = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendChangeCipherSpec : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private ByteReader Message;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// The body is the single byte 1, passed to x with 20 and bun.Version.
						Message = new ByteReader();
						Message.WriteUInt8(1);
						awaiter = this.Owner.x(20, this.Owner.bun.Version, this.Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendChangeCipherSpec self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendChangeCipherSpec>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					// With buk set, bun's session goes into bus with the host from bux. Otherwise
					// the session is passed to IB.
					if (Owner.buk) {
						Owner.bus = Owner.bun.ToSession();
						Owner.bus.SetHost(Owner.bux);
					} else {
						Owner.IB(Owner.bun.ToSession());
					}
					// bum is replaced by bun unless buk is set and bum already exists. In that
					// case bum is kept and only takes over bun's write state below.
					if (!Owner.buk || Owner.bum == null) {
						Owner.bum = Owner.bun;
					}
					// The write state is switched and activated only after x has completed, so it
					// is not yet active while this message is being handled.
					Owner.bum.WriteState = Owner.bun.WriteState;
					Owner.bum.WriteState.Activate();
					Owner.ReportSslStatus("ChangeCipherSpec message sent. Switching write context");
				} catch (System.Exception ex) {
					this.State = -2;
					Message = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Message = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendRsaClientKeyExchange : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private byte[] PreMasterSecret;
			private ByteReader Message;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// This is 48 random bytes whose first two are overwritten by
						// OfferedVersion, high byte first. An offered version of 0x0303 gives 03
						// 03 followed by 46 random bytes.
						PreMasterSecret = HashFactory.RandomBytes(48);
						PreMasterSecret[0] = (byte)(Owner.bun.OfferedVersion >> 8);
						PreMasterSecret[1] = (byte)(Owner.bun.OfferedVersion & 0xFF);
						// Iy receives the secret before it is written into Message, and Ia
						// receives it only after the awaited jQ succeeds. If that call throws, Ia
						// is not reached.
						Owner.Iy(PreMasterSecret);
						Message = Owner.ja(16);
						// WriteEncryptedPreMaster appends to Message from the plain secret held in
						// PreMasterSecret.
						Owner.bun.WriteEncryptedPreMaster(PreMasterSecret, Message);
						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendRsaClientKeyExchange self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendRsaClientKeyExchange>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					Owner.ReportSslStatus("ClientKeyExchange message with encrypted pre-master-secret sent");
					Owner.Ia(PreMasterSecret);
				} catch (System.Exception ex) {
					this.State = -2;
					PreMasterSecret = null;
					Message = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				PreMasterSecret = null;
				Message = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed partial class EcdhClientKeyExchangeMachine : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private byte[] Bytes;
			private int Index;
			private ByteReader KeyExchangeWriter;
			private byte[] Buffer;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
		}
		private sealed class SendKeyExchangeFlight : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private int KeyExchangeType;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0 && state != 1 && state != 2) {
						// This reads the write-state suite, not the read-state suite used by
						// SendServerHelloFlight. Kinds 1 and 2 go to CJ, kinds 11 through 15 go to
						// Cp, and every other kind goes to CC.
						KeyExchangeType = Owner.bun.WriteState.Suite.GetKeyExchangeKind();
						int nextState;
						if (KeyExchangeType == 1 || KeyExchangeType == 2) {
							awaiter = Owner.CJ().GetAwaiter();
							nextState = 0;
						} else if (KeyExchangeType >= 11 && KeyExchangeType <= 15) {
							awaiter = Owner.Cp().GetAwaiter();
							nextState = 1;
						} else {
							awaiter = Owner.CC().GetAwaiter();
							nextState = 2;
						}
						// One yield point serves all three branches. nextState only records which
						// branch was taken, and resuming is the same for each.
						if (!awaiter.IsCompleted) {
							state = this.State = nextState;
							Awaiter = awaiter;
							ClientHandshake.SendKeyExchangeFlight self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendKeyExchangeFlight>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					// IC runs with bun only after the chosen call has completed, whether it
					// completed at once or on resume.
					Owner.IC(Owner.bun);
				} catch (System.Exception ex) {
					this.State = -2;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendFinished : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public CryptoUtils HashSource;
			public ClientHandshake Owner;
			private byte[] VerifyData;
			private ByteReader Message;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// HashSource must be set before the first MoveNext; if it is null, this
						// line throws and faults the task. VerifyData is GetFinishedLabel(true),
						// and f's result is kept in Owner.bvz, so it outlives this machine's
						// cleared fields.
						VerifyData = HashSource.GetFinishedLabel(true);
						Message = Owner.ja(20);
						Owner.bvz = Owner.f(HashSource, VerifyData, true);
						Message.Write(Owner.bvz);
						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendFinished self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendFinished>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					Owner.ReportSslStatus("Finished message sent");
				} catch (System.Exception ex) {
					this.State = -2;
					VerifyData = null;
					Message = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				VerifyData = null;
				Message = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendCertificate : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private ByteReader Message;
			private ByteReader ChainMessage;
			private CertificateHandle[] Chain;
			private ApiException ChainError;
			private int Index;
			private byte[] CertBytes;
			private int ZeroLength;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						Message = Owner.ja(11);
						// When bvp is set, the body starts with a one-byte length of
						// CertificateRequestContext (0 for null) followed by the context. bvp also
						// adds a 2-byte zero after each certificate below.
						if (Owner.bvp) {
							Message.WriteUInt8(Owner.bun.CertificateRequestContext == null ? 0 : Owner.bun.CertificateRequestContext.Length);
							if (Owner.bun.CertificateRequestContext != null) {
								Message.Write(Owner.bun.CertificateRequestContext);
							}
						}

						// With no bur, the chain length is written as a 3-byte zero. The status
						// line is reported only when bun is a client and CertificateRequested
						// holds.
						if (Owner.bur == null) {
							Message.WriteUInt24(0);
							if (Owner.bun.IsClient && Owner.bun.CertificateRequested) {
								Owner.ReportSslStatus("Client certificate is not specified.");
							}
						} else {
							ChainMessage = new ByteReader();
							Chain = null;
							try {
								// If Chain throws ApiException, RaiseAlert is called with 0x117.
								// If RaiseAlert returns, the chain falls back to bur alone.
								Chain = Owner.bur.Chain(Owner.bvl);
							} catch (ApiException error) {
								ChainError = error;
								Owner.RaiseAlert(0x117, "Could not get certificate chain for our certificate");
								Chain = new CertificateHandle[1]
								{
									Owner.bur
								};
							}

							Index = 0;
							for (; Chain != null && Index < Chain.Length; CertBytes = null, Index++) {
								// The loop stops at the last entry of a chain longer than one. A
								// three-entry chain sends entries 0 and 1; a one-entry chain sends
								// entry 0.
								if (Index == Chain.Length - 1 && Index > 0) {
									break;
								}

								CertBytes = Chain[Index].Encoded();
								// Entries whose encoding is null or empty are skipped and get no
								// length prefix.
								if (CertBytes != null && CertBytes.Length != 0) {
									ChainMessage.WriteUInt24(CertBytes.Length);
									ChainMessage.Write(CertBytes);
									if (Owner.bvp) {
										ZeroLength = 0;
										ChainMessage.WriteUInt16(ZeroLength);
									}
								}
							}

							// A 3-byte length is written, then exactly GetLength bytes of GetArray
							// are copied.
							Message.WriteUInt24(ChainMessage.GetLength());
							Message.Write(ChainMessage.GetArray(), 0, ChainMessage.GetLength());
							ChainMessage = null;
							Chain = null;
						}

						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendCertificate self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendCertificate>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					// The status line is reported only when bur was set, since otherwise the list
					// sent was empty.
					if (Owner.bur != null) {
						Owner.ReportSslStatus("Certificate sent to peer");
					}
				} catch (System.Exception ex) {
					this.State = -2;
					Message = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				Message = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
		private sealed class SendEcdhKeyExchange : System.Runtime.CompilerServices.IAsyncStateMachine {
			public int State;
			public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
			public ClientHandshake Owner;
			private EcdhKeyExchange EcdhParams;
			private byte[] PublicKey;
			private ByteReader ParamsMessage;
			private byte[] ParamsBytes;
			private ByteReader Message;
			private string HashName;
			private byte[] Signature;
			private int HashAlg;
			private int SigAlg;
			private System.Runtime.CompilerServices.TaskAwaiter Awaiter;
			void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
				int state = this.State;
				try {
					System.Runtime.CompilerServices.TaskAwaiter awaiter;
					if (state != 0) {
						// bun.KeyAgreement must already hold an EcdhKeyExchange. Any other object
						// makes the cast throw InvalidCastException, and null throws at
						// NewKeyPair; both end in SetException.
						EcdhParams = (EcdhKeyExchange)Owner.bun.KeyAgreement;
						// NewKeyPair runs on every call, so the public key sent is the one made
						// during this call.
						EcdhParams.NewKeyPair();
						PublicKey = EcdhParams.GetPublicKey();
						ParamsMessage = new ByteReader();
						// The parameters are the byte 3, the 2-byte value from GetCurveGroup, and
						// the public key behind a one-byte length.
						ParamsMessage.WriteUInt8(3);
						ParamsMessage.WriteUInt16(EcdhParams.GetCurveGroup());
						ParamsMessage.WriteUInt8(PublicKey.Length);
						ParamsMessage.Write(PublicKey);
						ParamsBytes = ParamsMessage.ToArray();
						Message = Owner.ja(12);
						Message.Write(ParamsBytes);
						// Suites for which IsAnonymous holds skip the signature. Otherwise MD5SHA1 is used
						// unless IsTls12 holds.
						if (!Owner.bun.ReadState.Suite.IsAnonymous()) {
							HashName = "MD5SHA1";
							if (Owner.bun.IsTls12()) {
								// The code pairs PrfHashId 1 with 4 and sha256, PrfHashId 2 with 5
								// and sha384, and any other value with 2 and sha1. SigAlg is 3 for
								// key-exchange kind 11 and 1 otherwise, and both bytes precede the
								// signature.
								if (Owner.bun.PrfHashId == 1) {
									HashAlg = 4;
									HashName = "sha256";
								} else {
									if (Owner.bun.PrfHashId == 2) {
										HashAlg = 5;
										HashName = "sha384";
									} else {
										HashAlg = 2;
										HashName = "sha1";
									}
								}

								if (Owner.bun.ReadState.Suite.GetKeyExchangeKind() == 11) SigAlg = 3; else SigAlg = 1;
								Message.WriteUInt8(HashAlg);
								Message.WriteUInt8(SigAlg);
							}
							// ct signs the same ParamsBytes that were written above, and the
							// result follows behind a 2-byte length.
							Signature = Owner.ct(ParamsBytes, HashName);
							Message.WriteUInt16(Signature.Length);
							Message.Write(Signature);
							HashName = null;
							Signature = null;
						}
						awaiter = Owner.jQ(Message).GetAwaiter();
						if (!awaiter.IsCompleted) {
							state = this.State = 0;
							Awaiter = awaiter;
							ClientHandshake.SendEcdhKeyExchange self = this;
							Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter, ClientHandshake.SendEcdhKeyExchange>(ref awaiter, ref self);
							return;
						}
					} else {
						awaiter = Awaiter;
						Awaiter = default(System.Runtime.CompilerServices.TaskAwaiter);
						state = this.State = -1;
					}
					awaiter.GetResult();
					Owner.ReportSslStatus("ServerKeyExchange message with Elliptic Curve Diffie-Hellman keys sent");
				} catch (System.Exception ex) {
					this.State = -2;
					EcdhParams = null;
					PublicKey = null;
					ParamsMessage = null;
					ParamsBytes = null;
					Message = null;
					Builder.SetException(ex);
					return;
				}
				this.State = -2;
				EcdhParams = null;
				PublicKey = null;
				ParamsMessage = null;
				ParamsBytes = null;
				Message = null;
				Builder.SetResult();
			}
			void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {
			}
		}
	}
}
