/*
 * Runs several asynchronous steps of a TLS/SSL client handshake as explicit state machines nested
 * in ClientHandshake, and wraps a native credentials handle. Each machine does its synchronous
 * work on the first MoveNext, then starts a send or alert task. If that task is still pending, the
 * machine stores the awaiter, records the resume point in State and returns; the builder calls
 * MoveNext again later, and the machine reloads the awaiter and continues. On completion or
 * exception, State becomes -2, buffers are cleared and the builder gets the result.
 * CredentialsHandle frees its SecHandle at most once and compares a stored configuration with
 * given values.
 */
namespace CloudStorage {
  internal sealed partial class ClientHandshake : HandshakeBase {
    private sealed partial class EcdhClientKeyExchangeMachine:System.Runtime.CompilerServices.IAsyncStateMachine {
      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
        int i=State;
        try {
          System.Runtime.CompilerServices.TaskAwaiter awaiter;
          if(i!=0) {
            // A new key pair must exist before the public key or the pre-master secret can be
            // read, so this call comes first.
            Owner.bun.KeyAgreement.GenerateKeyPair();
            // Index is reused to hold the key length, which WriteUInt8 writes as a single byte.
            // For example, a 65-byte key is written as the byte 65 followed by the 65 key bytes.
            Bytes=Owner.bun.KeyAgreement.GetPublicKey();Index=Bytes.Length;
            KeyExchangeWriter=Owner.ja(16);
            KeyExchangeWriter.WriteUInt8(Index);KeyExchangeWriter.Write(Bytes);
            // If the send task has already finished, control falls through to GetResult without
            // suspending.
            awaiter=Owner.jQ(KeyExchangeWriter).GetAwaiter();
            if(!awaiter.IsCompleted) {
              // State 0 marks the only resume point. The awaiter is kept in a field because the
              // local variable does not survive the return.
              State=i=0;
              Awaiter=awaiter;ClientHandshake.EcdhClientKeyExchangeMachine machine=this;
              Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter,ClientHandshake.EcdhClientKeyExchangeMachine>(ref awaiter,ref machine);return;
            }
          }else {
            // Resume path: the stored awaiter is restored and the field is cleared. State -1 stops
            // a further MoveNext from taking this branch again.
            awaiter=Awaiter;Awaiter=default(System.Runtime.CompilerServices.TaskAwaiter);State=i=-1;
          }
          // GetResult rethrows any failure from the send, and the catch block turns it into a
          // faulted task.
          awaiter.GetResult();
          Owner.ReportSslStatus("ClientKeyExchange message with Elliptic Curve Diffie-Hellman public key sent");
          // The value from GetPreMasterSecret() is passed to Iy unchanged here, while the DH path passes it
          // through CryptoUtils.StripLeadingZeros first.
          Buffer=Owner.bun.KeyAgreement.GetPreMasterSecret();
          Owner.Iy(Buffer);
          Owner.Ia(Buffer);
        }catch(System.Exception ex) {State=-2;Bytes=null;KeyExchangeWriter=null;Buffer=null;Builder.SetException(ex);return;}
        State=-2;Bytes=null;KeyExchangeWriter=null;Buffer=null;Builder.SetResult();
      }
      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {}
    }
    /// <summary>
    /// Sends a Diffie-Hellman key share behind a two-byte length prefix, then passes the pre-master
    /// secret to Iy and Ia.
    /// </summary>
    private sealed class DhClientKeyExchangeMachine:System.Runtime.CompilerServices.IAsyncStateMachine {
      public int State;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
      public ClientHandshake Owner;
      private byte[] PublicKey;
      private ByteReader KeyExchangeWriter;
      private byte[] PreMasterSecret;
      /// <summary>
      /// Holds the pending send while the machine is suspended at State 0.
      /// </summary>
      private System.Runtime.CompilerServices.TaskAwaiter PendingAwaiter;
      public DhClientKeyExchangeMachine() {}
      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
        int i=State;
        try {
          System.Runtime.CompilerServices.TaskAwaiter awaiter;
          if(i!=0) {
            Owner.bun.KeyAgreement.GenerateKeyPair();
            PublicKey=Owner.bun.KeyAgreement.GetKeyShare();
            KeyExchangeWriter=Owner.ja(16);
            // A key share of odd length loses its first byte. For example, a 129-byte share is
            // written as length 128 followed by bytes 1 to 128, while a 128-byte share is written
            // whole with length 128.
            if((PublicKey.Length&1)!=0) {
              KeyExchangeWriter.WriteUInt16(PublicKey.Length-1);
              KeyExchangeWriter.Write(PublicKey,1,PublicKey.Length-1);
            }else {
              KeyExchangeWriter.WriteUInt16(PublicKey.Length);
              KeyExchangeWriter.Write(PublicKey);
            }
            awaiter=Owner.jQ(KeyExchangeWriter).GetAwaiter();
            if(!awaiter.IsCompleted) {
              State=i=0;
              PendingAwaiter=awaiter;ClientHandshake.DhClientKeyExchangeMachine machine=this;
              Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter,ClientHandshake.DhClientKeyExchangeMachine>(ref awaiter,ref machine);return;
            }
          }else {
            // Resumes after the send, the same way as the elliptic-curve machine.
            awaiter=PendingAwaiter;PendingAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter);State=i=-1;
          }
          awaiter.GetResult();
          Owner.ReportSslStatus("ClientKeyExchange message with Diffie-Hellman public key sent");
          PreMasterSecret=Owner.bun.KeyAgreement.GetPreMasterSecret();
          // Only Iy gets the stripped copy; Ia below receives the original array.
          Owner.Iy(CryptoUtils.StripLeadingZeros(PreMasterSecret));
          Owner.Ia(PreMasterSecret);
        }catch(System.Exception ex) {State=-2;PublicKey=null;KeyExchangeWriter=null;PreMasterSecret=null;Builder.SetException(ex);return;}
        State=-2;PublicKey=null;KeyExchangeWriter=null;PreMasterSecret=null;Builder.SetResult();
      }
      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {}
    }
    /// <summary>
    /// Signs the handshake transcript with the local certificate's key and sends the signature,
    /// prefixed by an algorithm identifier when the mode needs one.
    /// </summary>
    private sealed class CertificateVerifyMachine:System.Runtime.CompilerServices.IAsyncStateMachine {
      public int State;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
      public ClientHandshake Owner;
      private ByteReader SignatureWriter;
      private byte[] HandshakeMessages;
      private byte[] ToVerify;
      private byte[] Signature;
      /// <summary>
      /// UseRsa and HashName are only used to build the algorithm identifier when IsTls12() holds.
      /// </summary>
      private bool UseRsa;
      private string HashName;
      private System.Runtime.CompilerServices.TaskAwaiter PendingAwaiter;
      public CertificateVerifyMachine() {}
      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
        int i=this.State;
        try {
          // The body runs only on resume (State 0) or when Owner.bur is non-null. Otherwise the
          // machine completes at once without sending anything.
          if(i==0||Owner.bur!=null) {
            System.Runtime.CompilerServices.TaskAwaiter awaiter;
            if(i!=0) {
              SignatureWriter=Owner.ja(15);
              // The bytes returned by pt() are the input to every hash branch below.
              HandshakeMessages=Owner.pt();
              Owner.cQ("Calc certificate verify, hsMessages:",HandshakeMessages);
              ToVerify=null;
              // The hash that gets signed depends on the mode: R over the handshake messages when
              // IsSsl3() holds, BuildCertificateVerifyContent when IsTls13() holds, and otherwise HashTranscript when KeyType() is 1 or SHA-1 when it is
              // not.
              if(Owner.bun.IsSsl3()) {
                // The SSL3 branch passes null as the first argument, together with the master
                // secret.
                ToVerify=Owner.R(null, Owner.bun.MasterSecret,HandshakeMessages);
              }else {
                if(Owner.bun.IsTls13()) {
                  ToVerify=Owner.bun.BuildCertificateVerifyContent(HandshakeMessages,true);
                }else {ToVerify=Owner.bun.LocalCertificate.KeyType()==1?Owner.bun.HashTranscript(HandshakeMessages):HashFactory.CreateHash("SHA1").ComputeHash(HandshakeMessages);}
              }
              Owner.cQ("Calc certificate verify, toVerify:",ToVerify);
              // The signature covers whichever value ToVerify received above.
              this.Signature=Owner.bun.Sign(ToVerify);
              Owner.cQ("Calc certificate verify, signature:",this.Signature);
              // When IsTls12() holds, the signature is preceded by an algorithm identifier. SHA-1 is
              // the default; sha256 and sha384 are chosen by PrfHashId values 1 and 2, but only with
              // RSA. DSA always uses sha1.
              if(Owner.bun.IsTls12()) {
                UseRsa=Owner.bun.LocalCertificate.KeyType()==1;
                HashName="sha1";
                // Worked cases: an RSA key with PrfHashId 2 yields "sha384-rsa"; a DSA key with
                // PrfHashId 1 still yields "sha1-dsa".
                if(UseRsa&&Owner.bun.PrfHashId==1)HashName="sha256";
                if(UseRsa&&Owner.bun.PrfHashId==2)HashName="sha384";
                // The combined name is passed to IO, and IO's return value is what gets written
                // ahead of the signature.
                SignatureWriter.Write(ClientHandshake.IO(string.Concat(HashName,UseRsa?"-rsa":"-dsa")));
                HashName=null;
              }else if(Owner.bun.IsTls13()) {SignatureWriter.WriteUInt16(Owner.bun.LocalSignatureScheme);}
              // The signature always follows as a two-byte length and then its bytes.
              SignatureWriter.WriteUInt16(this.Signature.Length);
              SignatureWriter.Write(this.Signature);
              awaiter=Owner.jQ(SignatureWriter).GetAwaiter();
              if(!awaiter.IsCompleted) {
                this.State=i=0;
                PendingAwaiter=awaiter;ClientHandshake.CertificateVerifyMachine machine=this;
                Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter,ClientHandshake.CertificateVerifyMachine>(ref awaiter,ref machine);return;
              }
            }else {
              awaiter=PendingAwaiter;PendingAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter);this.State=i=-1;
            }
            awaiter.GetResult();
          }
        }catch(System.Exception ex) {this.State=-2;SignatureWriter=null;HandshakeMessages=null;ToVerify=null;this.Signature=null;Builder.SetException(ex);return;}
        this.State=-2;SignatureWriter=null;HandshakeMessages=null;ToVerify=null;this.Signature=null;Builder.SetResult();
      }
      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {}
    }
    /// <summary>
    /// Validates the peer's certificate chain and returns true, or throws ApiException 280 after
    /// sending an alert.
    /// </summary>
    private sealed class ValidateCertificateMachine:System.Runtime.CompilerServices.IAsyncStateMachine {
      public int State;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<bool> Builder;
      public CertificateHandle CertificateChain;
      public ObjectList2 Certificates;
      public ClientHandshake Owner;
      /// <summary>
      /// These one-element arrays act as output slots that VerifyChainAsync fills with an error
      /// status and a message.
      /// </summary>
      private string[] ErrorStatus;
      private string[] Messages;
      private ObjectList2 ParsedCertificates;
      private string CertificatePem;
      /// <summary>
      /// A nonzero value here only turns on logging of a successful revocation check.
      /// </summary>
      private int CheckRevocation;
      private uint ResultCode;
      private string Party;
      private bool IsValid;
      private int Index;
      private uint AwaitedResult;
      private string ErrorMessage;
      private System.Runtime.CompilerServices.TaskAwaiter<uint> ResultAwaiter;
      private System.Runtime.CompilerServices.TaskAwaiter PendingAwaiter;
      public ValidateCertificateMachine() {}
      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
        int i=State;
        bool result;
        try {
          System.Runtime.CompilerServices.TaskAwaiter alertAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter);
          ClientHandshake.ValidateCertificateMachine machine;
          if(i!=1) {
            System.Runtime.CompilerServices.TaskAwaiter<uint> resultAwaiter;
            if(i!=0) {
              ErrorStatus=new string[1];this.Messages=new string[1];
              ParsedCertificates=new ObjectList2();CertificatePem="";
              // Each DER certificate is converted to PEM text, kept in ParsedCertificates and
              // joined with CRLF. For example, two certificates give "PEM1\r\nPEM2".
              for(this.Index=0;this.Index<this.Certificates.Count;this.Index++) {
                if(CertificatePem.Length>0) {CertificatePem+="\r\n";}
                // Every entry must be a byte array. Any other type throws InvalidCastException,
                // which the catch block places on the task.
                ParsedCertificates.Add(StringUtil2.GetString(StringUtil2.DerToPem((byte[])this.Certificates[this.Index], "CERTIFICATE")));
                CertificatePem+=(string)ParsedCertificates[this.Index];
              }
              CheckRevocation=Owner.bvo.Checks();
              // The host name is passed only on the server side and only while bit 31 of bvc is
              // clear; bvd is passed only on the server side when IsTls12() holds. Otherwise empty
              // strings are passed.
              resultAwaiter=ChainValidator.VerifyChainAsync(CertificateChain,ParsedCertificates,Owner.bvm,Owner.bvx,Owner.bvc,!(!Owner.buk||(Owner.bvc&2147483648L)!=0L)?Owner.bux:"",!(!Owner.buk||!Owner.bun.IsTls12())?Owner.bvd:"",ErrorStatus,this.Messages,CheckRevocation,Owner.bwe).GetAwaiter();
              if(!resultAwaiter.IsCompleted) {
                State=i=0;
                ResultAwaiter=resultAwaiter;machine=this;
                Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter<uint>,ClientHandshake.ValidateCertificateMachine>(ref resultAwaiter,ref machine);return;
              }
            }else {
              resultAwaiter=ResultAwaiter;ResultAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter<uint>);State=i=-1;
            }
            AwaitedResult=resultAwaiter.GetResult();
            ResultCode=AwaitedResult;
            // Success is logged only when revocation checking was requested and the result equals
            // ChainOk.
            if(CheckRevocation!=0&&ResultCode==HostNameMatcher.ChainOk)Owner.ReportSslStatus("OCSP/CRL check OK.");
            // A non-empty error status raises an alert but does not stop validation.
            if(!StringUtil2.IsNullOrEmpty(ErrorStatus[0])) {
              Owner.RaiseAlert(280,ErrorStatus[0]);
            }
            // Result code 280 throws at once, before the g or m decision is reached.
            if(ResultCode==280u) {
              Owner.ReportSslStatus(this.Messages[0]);
              throw new ApiException(280,this.Messages[0]);
            }
            // buk chooses whose certificate is being checked. That label appears in every message
            // that follows.
            Party=Owner.buk?"Server":"Client";
            // Any result other than ChainOk is reported as an error. It does not throw here, because g
            // or m below makes the final accept or reject decision.
            if(!(ResultCode==HostNameMatcher.ChainOk)) {
              // The message reads "Error verifying Server certificate: " or "Error verifying
              // Client certificate: ", followed by the code formatted by FormatHex and the
              // validator's message.
              ErrorMessage=string.Concat(new string[] {"Error verifying ",Party," certificate: ",StringUtil2.FormatHex(ResultCode, 4,true)," ",this.Messages[0]});
              Owner.ReportSslStatus(ErrorMessage);
              Owner.RaiseAlert(280,ErrorMessage);
              ErrorMessage=null;
            }
            this.IsValid=false;
            // Both g and m receive the joined PEM bytes, the chain handle, the result code and the
            // first message.
            if(Owner.buk)this.IsValid=Owner.g(StringUtil2.RawBytes(CertificatePem),CertificateChain,ResultCode,this.Messages[0]);else this.IsValid=Owner.m(StringUtil2.RawBytes(CertificatePem),CertificateChain,ResultCode,this.Messages[0]);
            if(!this.IsValid) {
              // On rejection, the cM(2,46) task is awaited before throwing, so it finishes before
              // the exception surfaces.
              alertAwaiter=Owner.cM(2,46).GetAwaiter();
              if(!alertAwaiter.IsCompleted) {
                State=i=1;
                this.PendingAwaiter=alertAwaiter;machine=this;
                Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter,ClientHandshake.ValidateCertificateMachine>(ref alertAwaiter,ref machine);return;
              }
            }
          }else {
            alertAwaiter=this.PendingAwaiter;this.PendingAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter);State=i=-1;
          }
          // IsValid is a field, so after resuming at State 1 it still holds false and this throw
          // is reached.
          if(!this.IsValid) {
            alertAwaiter.GetResult();
            Owner.ReportSslStatus(string.Concat(Party," certificate validation failed. Aborting connection..."));
            throw new ApiException(280,string.Concat(Party," certificate validation failed. Connection aborted."));
          }
          // true is the only value that can reach this point, because every rejection path throws
          // first.
          result=this.IsValid;
        }catch(System.Exception ex) {
          State=-2;ErrorStatus=null;this.Messages=null;ParsedCertificates=null;CertificatePem=null;Party=null;Builder.SetException(ex);
          return;
        }
        State=-2;ErrorStatus=null;this.Messages=null;ParsedCertificates=null;CertificatePem=null;Party=null;Builder.SetResult(result);
      }
      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {}
    }
    /// <summary>
    /// Hashes the client random, server random and input, then checks the signature read from
    /// Source. A failed check awaits cM(1,40) and throws ApiException 276.
    /// </summary>
    private sealed class VerifyKeyExchangeMachine:System.Runtime.CompilerServices.IAsyncStateMachine {
      public int State;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder Builder;
      public byte[] Input;
      public ByteReader Source;
      public string HashName;
      /// <summary>
      /// Passed unchanged to VerifyKeyExchangeSignature.
      /// </summary>
      public bool IsAlternateMode;
      public ClientHandshake Owner;
      private byte[] Digest;
      private System.Security.Cryptography.HashAlgorithm Hasher;
      private byte[] Signature;
      private System.Runtime.CompilerServices.TaskAwaiter PendingAwaiter;
      public VerifyKeyExchangeMachine() {}
      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
        int i=this.State;
        try {
          // verified is a local variable and starts as false on every call. A resume only happens
          // after a failed check, so the resumed path correctly takes the throw below.
          bool verified=false;
          System.Runtime.CompilerServices.TaskAwaiter awaiter=default(System.Runtime.CompilerServices.TaskAwaiter);
          if(i!=0) {
            // The input is combined with the ClientRandom and ServerRandom values before hashing. The signature is
            // then read as a length-prefixed block from Source.
            this.Digest=HostNameMatcher.Concat(this.Owner.bun.ClientRandom,this.Owner.bun.ServerRandom,Input);
            // The hash algorithm is whatever jG returns for HashName.
            Hasher=this.Owner.jG(HashName);
            this.Digest=Hasher.ComputeHash(this.Digest);
            // The signature length is read as a two-byte value first. For example, a prefix of
            // 0x0100 reads 256 signature bytes.
            this.Signature=Source.ReadBytes(Source.ReadInt16());
            verified=this.Owner.bun.VerifyKeyExchangeSignature(this.Digest,this.Signature,HashName,IsAlternateMode);
            if(!verified) {
              awaiter=this.Owner.cM(1,40).GetAwaiter();
              if(!awaiter.IsCompleted) {
                this.State=i=0;
                PendingAwaiter=awaiter;ClientHandshake.VerifyKeyExchangeMachine machine=this;
                Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter,ClientHandshake.VerifyKeyExchangeMachine>(ref awaiter,ref machine);return;
              }
            }
          }else {
            awaiter=PendingAwaiter;PendingAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter);this.State=i=-1;
          }
          if(!verified) {
            awaiter.GetResult();
            // The exception is thrown only after the task from cM(1,40) completes.
            throw new ApiException(276,"Failed to verify key exchange signature");
          }
        }catch(System.Exception ex) {
          this.State=-2;this.Digest=null;Hasher=null;this.Signature=null;Builder.SetException(ex);
          return;
        }
        this.State=-2;this.Digest=null;Hasher=null;this.Signature=null;Builder.SetResult();
      }
      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {}
    }
    /// <summary>
    /// Lowers a requested protocol version to the highest one the enabled checks allow. It returns
    /// the result, or throws after awaiting cM(2,40).
    /// </summary>
    private sealed class NegotiateVersionMachine:System.Runtime.CompilerServices.IAsyncStateMachine {
      public int State;
      public System.Runtime.CompilerServices.AsyncTaskMethodBuilder<short> Builder;
      public short Version;
      public ClientHandshake Owner;
      private System.Runtime.CompilerServices.TaskAwaiter PendingAwaiter;
      public NegotiateVersionMachine() {}
      void System.Runtime.CompilerServices.IAsyncStateMachine.MoveNext() {
        int i=State;
        short result;
        try {
          System.Runtime.CompilerServices.TaskAwaiter awaiter=default(System.Runtime.CompilerServices.TaskAwaiter);
          // On a fresh run, failure starts as the incoming State, which is not 0 or 1. After a
          // resume, the saved State tells which of the two errors to throw.
          int failure=i;
          if(i!=0&&i!=1) {
            // Versions below 768 are rejected outright with no alert.
            if(this.Version<768)throw new ApiException(278,"SSL 2.0 not supported");
            // Worked case: a request of 771 where W() and U() are false but e() is true drops to
            // 770 at the next check and stays there. If q() is false as well, and so is e(), the
            // cascade ends at 768.
            if(this.Version>771)this.Version=771;
            if(this.Version>770&&!Owner.W()&&!Owner.U())this.Version=770;
            if(this.Version>769&&!Owner.e()&&!Owner.W()&&!Owner.U())this.Version=769;
            if(this.Version>768&&!Owner.q()&&!Owner.e()&&!Owner.W()&&!Owner.U())this.Version=768;
            // 768 is an error when C() is false. Any other version is an error only when it is
            // below Ce().
            if(this.Version==768&&!Owner.C())failure=0;
            else if(this.Version<Owner.Ce())failure=1;
            if(failure==0||failure==1) {
              awaiter=Owner.cM(2,40).GetAwaiter();
              if(!awaiter.IsCompleted) {
                // The failure kind is saved in State so the resumed call throws the matching
                // exception.
                State=i=failure;
                PendingAwaiter=awaiter;ClientHandshake.NegotiateVersionMachine machine=this;
                this.Builder.AwaitUnsafeOnCompleted<System.Runtime.CompilerServices.TaskAwaiter,ClientHandshake.NegotiateVersionMachine>(ref awaiter,ref machine);return;
              }
            }
          }else {
            awaiter=PendingAwaiter;PendingAwaiter=default(System.Runtime.CompilerServices.TaskAwaiter);State=i=-1;
          }
          if(failure==0) {
            awaiter.GetResult();
            throw new ApiException(276,"Client wants SSL3 protocol and it's disabled, or both SSL3 and TLS1 are disabled");
          }
          if(failure==1) {
            awaiter.GetResult();
            throw new ApiException(276,string.Concat("Client wants ",Owner.Iu(this.Version)," protocol, but the lowest enabled protocol is ",Owner.Iu(Owner.Ce())));
          }
          result=this.Version;
        }catch(System.Exception ex) {State=-2;this.Builder.SetException(ex);return;}
        State=-2;this.Builder.SetResult(result);
      }
      void System.Runtime.CompilerServices.IAsyncStateMachine.SetStateMachine(System.Runtime.CompilerServices.IAsyncStateMachine stateMachine) {}
    }
  }
  /// <summary>
  /// Owns a SecHandle and remembers the parameters set by Configure, so that MatchesConfiguration
  /// can test them later.
  /// </summary>
  internal sealed class CredentialsHandle:System.IDisposable {
    private int protocols;
    private bool client;
    private bool verify;
    private bool wantCertificate;
    private int storeType;
    private string certificateName;
    private string store;
    private nint certContext;
    private nsoftware.Sys.Internal.Public.SecHandle handle=null;
    private bool disposed=false;
    public CredentialsHandle(nsoftware.Sys.Internal.Public.SecHandle handle) {
      this.handle=handle;
    }
    /// <summary>
    /// The finalizer takes the same release path with disposing false. The handle is freed there
    /// too, because no managed objects are involved.
    /// </summary>
    ~CredentialsHandle() {
      Dispose(false);
    }
    public nsoftware.Sys.Internal.Public.SecHandle GetHandle() {
      return this.handle;
    }
    public void Dispose() {
      Dispose(true);
      // Finalization is suppressed so that the handle is not released a second time by the
      // finalizer.
      System.GC.SuppressFinalize(this);
    }
    private void Dispose(bool disposing) {
      // The disposed flag and the null check make FreeCredentialsHandle run at most once. Its
      // exceptions are swallowed, and the handle is cleared in every case.
      if(!disposed&& handle != null) {
        try {
          try {
            nsoftware.Sys.Internal.Public.SecurityBase.FreeCredentialsHandle(this.handle);
          }catch {}
        }finally {
          this.handle=null;
        }
      }
      // The flag is set even when no handle was present, so a later call does nothing.
      disposed=true;
    }
    /// <summary>
    /// Two instances are equal only when both hold a handle and both dwLower and dwUpper match. A
    /// disposed instance is not equal even to itself.
    /// </summary>
    public override bool Equals(object obj) {
      if(obj==null||!(obj is CredentialsHandle))return false;
      else {
        CredentialsHandle other=obj as CredentialsHandle;
        if(handle == null || other.GetHandle() == null)return false;
        else return this.handle.dwLower==other.GetHandle().dwLower&&this.handle.dwUpper==other.GetHandle().dwUpper;
      }
    }
    public override int GetHashCode() {
      return base.GetHashCode();
    }
    /// <summary>
    /// The eight arguments are stored in order as protocols, client, verify, wantCertificate,
    /// storeType, certificateName, store and certContext.
    /// </summary>
    public void Configure(int code,bool first,bool second,bool third,int value,string text1,string text2,nint ptr) {
      protocols=code;client=first;this.verify=second;this.wantCertificate=third;storeType=value;certificateName=text1;store=text2;certContext=ptr;
    }
    /// <summary>
    /// Strings are compared with Equals, and two nulls count as a match. For example, a stored
    /// certificateName of null matches text1 null but not text1 "", and every field must match for
    /// true.
    /// </summary>
    public bool MatchesConfiguration(int code,bool first,bool second,bool third,int value,string text1,string text2,System.IntPtr ptr) {
      return protocols==code&&client==first&&this.verify==second&&this.wantCertificate==third&&storeType==value&&((object)certificateName==null&&(object)text1==null||(object)certificateName!=null&&certificateName.Equals(text1))&&((object)store==null&&(object)text2==null||(object)store!=null&&store.Equals(text2))&&certContext==ptr;
    }
  }
}
