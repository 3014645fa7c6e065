/*
 * Builds, frames, encrypts and sends records for the owner ClientHandshake, and parses an
 * extension list it receives; each step is a nested IAsyncStateMachine that its caller drives
 * through an AsyncTaskMethodBuilder. In every machine State is -1 while running, a non-negative
 * number while suspended on an awaiter, and -2 once finished. MoveNext resumes by taking the saved
 * awaiter and continuing down the same path. Data is cut into chunks of at most 16384 bytes,
 * framed with a type, a version and a 16-bit length, and, when the owner's bum reports encrypted
 * writes, handed to jC instead of jK. AeadRecordWriteTask seals a record in that same layout,
 * either with an AEAD suite or with a cipher plus padding. FinishedHashTask appends records to the
 * owner's buy while that buffer exists; PendingWriteTask detaches buy and awaits jK on it, and
 * from then on records go to bwb.d instead.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace CloudStorage
{
  internal sealed partial class ClientHandshake : HandshakeBase
  {
    /// <summary>
    /// When the owner's bwc is non-null, waits for the task from bwb.GB(); otherwise it completes
    /// at once. A failure of that task faults this one through SetException.
    /// </summary>
    private sealed class SessionWaitTask : IAsyncStateMachine
    {
      /// <summary>
      /// Any value other than 0 on entry starts from the top; 0 means a suspended wait on bwb.GB()
      /// is being resumed.
      /// </summary>
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public ClientHandshake Owner;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0)
          {
            // Only the presence of bwc decides whether to wait; the awaited task comes from
            // bwb.GB().
            if (this.Owner.bwc != null)
            {
              awaiter = this.Owner.bwb.GB().GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                // The state and awaiter are stored before AwaitUnsafeOnCompleted so the
                // continuation re-enters MoveNext in the else branch below; returning here leaves
                // the builder's task incomplete.
                this.State = num = 0;
                this.Awaiter = awaiter;
                ClientHandshake.SessionWaitTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.SessionWaitTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
            }
          }
          else
          {
            awaiter = this.Awaiter;
            // The stored awaiter is cleared before GetResult, which rethrows any failure of the
            // awaited task into the catch and so faults this machine.
            this.Awaiter = new TaskAwaiter();
            this.State = num = -1;
            awaiter.GetResult();
          }
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Sends whatever the owner has gathered in buy by awaiting jK on it.
    /// </summary>
    private sealed class PendingWriteTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public ClientHandshake Owner;
      private ByteReader PendingRecord;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0)
          {
            // The buffer moves into PendingRecord and buy is cleared before the await.
            // FinishedHashTask appends to buy only while it is non-null, so later records go
            // through bwb instead of into the buffer now being sent.
            this.PendingRecord = this.Owner.buy;
            this.Owner.buy = null;
            awaiter = this.Owner.jK(this.PendingRecord).GetAwaiter();
            if (!awaiter.IsCompleted)
            {
              this.State = num = 0;
              this.Awaiter = awaiter;
              ClientHandshake.PendingWriteTask stateMachine = this;
              this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.PendingWriteTask>(ref awaiter, ref stateMachine);
              return;
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            this.State = num = -1;
          }
          awaiter.GetResult();
        }
        catch (Exception ex)
        {
          this.State = -2;
          // PendingRecord is dropped on both exits, so the finished machine holds no reference to
          // the sent buffer.
          this.PendingRecord = null;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.PendingRecord = null;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Sends Data[Offset, Offset+Length) in chunks of at most 16384 bytes through J, with 23 and
    /// bum.Version, pausing before each chunk while r() is true. Example: Length 40000 gives chunks
    /// of 16384, 16384 and 7232; Length 0 sends nothing.
    /// </summary>
    private sealed class FragmentWriteTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public byte[] Data;
      public int Offset;
      public int Length;
      /// <summary>
      /// ContentType does not change what J is given; it only chooses what is passed to bwb.yR
      /// after each chunk.
      /// </summary>
      public int ContentType;
      public ClientHandshake Owner;
      /// <summary>
      /// Remaining counts bytes not yet sent; ChunkSize keeps the current chunk's size across
      /// suspensions.
      /// </summary>
      private int Remaining;
      private int ChunkSize;
      private byte[] Chunk;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          // Remaining is set only on a fresh start. On resume, state 0 or 1, the saved value must
          // be kept or bytes already sent would be counted again.
          if (num != 0 && num != 1)
            this.Remaining = this.Length;
          // A num of 0 or 1 forces entry so the suspended iteration finishes before Remaining is
          // tested again.
          while (num == 0 || num == 1 || this.Remaining > 0)
          {
            TaskAwaiter awaiter;
            if (num != 1)
            {
              // ChunkSize is chosen only when a new chunk starts; resuming from the wait (state 0)
              // keeps the size already picked.
              if (num != 0)
                this.ChunkSize = Math.Min(16384, this.Remaining);
              // Each pass awaits one pq() task and then rechecks r(), so the chunk goes out only
              // once r() returns false. On resume from state 0 the condition lets the body pick up
              // the saved awaiter first; num then becomes -1, so the next check calls r() again.
              while (num == 0 || this.Owner.r())
              {
                if (num == 0)
                {
                  awaiter = this.Awaiter;
                  this.Awaiter = new TaskAwaiter();
                  this.State = num = -1;
                }
                else
                {
                  awaiter = this.Owner.pq().GetAwaiter();
                  if (!awaiter.IsCompleted)
                  {
                    this.State = num = 0;
                    this.Awaiter = awaiter;
                    ClientHandshake.FragmentWriteTask stateMachine = this;
                    this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.FragmentWriteTask>(ref awaiter, ref stateMachine);
                    return;
                  }
                }
                awaiter.GetResult();
              }
              // J is handed the caller's array and the current window rather than a copy of the
              // chunk.
              awaiter = this.Owner.J(23, this.Owner.bum.Version, this.Data, this.Offset, this.ChunkSize).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 1;
                this.Awaiter = awaiter;
                ClientHandshake.FragmentWriteTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.FragmentWriteTask>(ref awaiter, ref stateMachine);
                return;
              }
            }
            else
            {
              awaiter = this.Awaiter;
              this.Awaiter = new TaskAwaiter();
              this.State = num = -1;
            }
            awaiter.GetResult();
            // After a chunk is sent, type 2 passes bwb.yR a fresh copy of just that chunk, made by
            // StringUtil2.Copy, and type 3 calls bwb.yR(null) once per chunk. Other types, or a
            // null bwb, skip this step.
            if (this.ContentType == 2 && this.Owner.bwb != null)
            {
              this.Chunk = StringUtil2.Copy(this.Data, this.Offset, this.ChunkSize);
              this.Owner.bwb.yR(this.Chunk);
              this.Chunk = null;
            }
            else if (this.ContentType == 3 && this.Owner.bwb != null)
              this.Owner.bwb.yR(null);
            // Offset and Remaining advance only after the send and the yR step succeed, so a
            // failure leaves them at the failed chunk.
            this.Offset += this.ChunkSize;
            this.Remaining -= this.ChunkSize;
          }
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Sends AlertRecord whole through jK when the owner's bwf is set; otherwise it passes J
    /// AlertLevel, AlertDescription and the record's bytes.
    /// </summary>
    private sealed class AlertSendTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public byte AlertLevel;
      public short AlertDescription;
      public ByteReader AlertRecord;
      public ClientHandshake Owner;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0 && num != 1)
          {
            // Only the jK path logs the record afterwards, and only when bvk is set.
            if (this.Owner.bwf)
            {
              awaiter = this.Owner.jK(this.AlertRecord).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 0;
                this.Awaiter = awaiter;
                ClientHandshake.AlertSendTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.AlertSendTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
              if (this.Owner.bvk)
                this.Owner.LogRecord(this.AlertRecord, null, true);
            }
            else
            {
              // J gets the record's array from index 0 for GetLength() bytes.
              awaiter = this.Owner.J(this.AlertLevel, this.AlertDescription, this.AlertRecord.GetArray(), 0, this.AlertRecord.GetLength()).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 1;
                this.Awaiter = awaiter;
                ClientHandshake.AlertSendTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.AlertSendTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            // num keeps its saved value here, not -1, so the check below can tell that the jK
            // branch (state 0) was suspended and still needs its log entry.
            this.State = -1;
            awaiter.GetResult();
            if (num == 0 && this.Owner.bvk)
              this.Owner.LogRecord(this.AlertRecord, null, true);
          }
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Frames Data[Offset, Offset+Length) as a record: f(ContentType, ProtocolVersion) starts it,
    /// and a 16-bit length and the bytes follow.
    /// </summary>
    private sealed class RecordSendTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public byte ContentType;
      public short ProtocolVersion;
      public byte[] Data;
      public int Offset;
      public int Length;
      public ClientHandshake Owner;
      private ByteReader Record;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0 && num != 1)
          {
            // Under bvp, the version passed in is replaced by 771 for each record built here.
            if (this.Owner.bvp)
              this.ProtocolVersion = 771;
            this.Record = this.Owner.f(this.ContentType, this.ProtocolVersion);
            // The length is a 16-bit field, so it cannot represent more than 65535;
            // FragmentWriteTask keeps its chunks at 16384 or below.
            this.Record.WriteUInt16(this.Length);
            this.Record.Write(this.Data, this.Offset, this.Length);
            // Encryption is chosen per record from bum. A null bum, or WritesEncrypted() false,
            // sends the framed plaintext through jK; otherwise the record goes to jC.
            if (this.Owner.bum != null && this.Owner.bum.WritesEncrypted())
            {
              // Only the encrypted path calls Rewind() before handing the record on.
              // AeadRecordWriteTask reads a record in this layout starting from its type byte,
              // then the version, the length and the payload.
              this.Record.Rewind();
              awaiter = this.Owner.jC(this.Record).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 0;
                this.Awaiter = awaiter;
                ClientHandshake.RecordSendTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.RecordSendTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
            }
            else
            {
              awaiter = this.Owner.jK(this.Record).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 1;
                this.Awaiter = awaiter;
                ClientHandshake.RecordSendTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.RecordSendTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
              if (this.Owner.bvk)
                this.Owner.LogRecord(this.Record, null, true);
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            // num keeps the suspended state, so only a resumed plaintext send (state 1) is logged,
            // which matches the direct path.
            this.State = -1;
            awaiter.GetResult();
            if (num == 1 && this.Owner.bvk)
              this.Owner.LogRecord(this.Record, null, true);
          }
        }
        catch (Exception ex)
        {
          this.State = -2;
          // Record is released on success and on failure alike.
          this.Record = null;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Record = null;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Runs jd on FinishedRecord, writes the record's array into bup, then awaits x with 22,
    /// bun.Version and the record. Because jd runs first, bup receives the record in the state jd
    /// leaves it.
    /// </summary>
    private sealed class FinishedSendTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public ByteReader FinishedRecord;
      public ClientHandshake Owner;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0)
          {
            this.Owner.jd(this.FinishedRecord);
            this.Owner.bup.Write(this.FinishedRecord.GetArray());
            // The version here comes from bun, whereas FragmentWriteTask takes it from bum.
            awaiter = this.Owner.x(22, this.Owner.bun.Version, this.FinishedRecord).GetAwaiter();
            if (!awaiter.IsCompleted)
            {
              this.State = num = 0;
              this.Awaiter = awaiter;
              ClientHandshake.FinishedSendTask stateMachine = this;
              this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.FinishedSendTask>(ref awaiter, ref stateMachine);
              return;
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            this.State = num = -1;
          }
          awaiter.GetResult();
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Awaits cM(2, AlertLevel) and then throws ApiException with Message. The returned task
    /// therefore always ends faulted: with cM's exception if that task fails, or with the
    /// ApiException otherwise.
    /// </summary>
    private sealed class AlertRaiseTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public int AlertLevel;
      public string Message;
      public ClientHandshake Owner;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0)
          {
            awaiter = this.Owner.cM(2, this.AlertLevel).GetAwaiter();
            if (!awaiter.IsCompleted)
            {
              this.State = num = 0;
              this.Awaiter = awaiter;
              ClientHandshake.AlertRaiseTask stateMachine = this;
              this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.AlertRaiseTask>(ref awaiter, ref stateMachine);
              return;
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            this.State = num = -1;
          }
          awaiter.GetResult();
          // The throw lands in the catch below, which is the only way this machine completes; it
          // never calls SetResult.
          throw new ApiException(this.Message);
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Builder.SetException(ex);
        }
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Reads a framed plaintext record from Input (type byte, 16-bit version, 16-bit length,
    /// payload) and writes an encrypted record through jK, using bum's write state. Under bvp, the
    /// inner type is appended to the plaintext, the outer type becomes 23, the nonce comes from L,
    /// and no explicit sequence is sent.
    /// </summary>
    private sealed class AeadRecordWriteTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public ByteReader Input;
      public ClientHandshake Owner;
      /// <summary>
      /// ContentType is the type written to the output header and may be overridden;
      /// InnerContentType keeps the type read from Input, which becomes the byte appended under
      /// bvp.
      /// </summary>
      private byte ContentType;
      private byte InnerContentType;
      private short ProtocolVersion;
      private int Length;
      private ByteReader PlaintextBuffer;
      /// <summary>
      /// BlockSize is the suite's IV length and serves both as the explicit IV size and as the
      /// padding block size.
      /// </summary>
      private int BlockSize;
      private byte[] Payload;
      private ByteReader OutputRecord;
      private int PaddingLength;
      private byte[] PaddedPayload;
      private int PaddingIndex;
      private ByteReader NonceBuffer;
      private ByteReader AdditionalDataBuffer;
      /// <summary>
      /// Only one of AeadSequence and MacSequence is drawn per record, so each record that reaches
      /// encryption advances the write sequence by exactly one.
      /// </summary>
      private long AeadSequence;
      private byte[] EncryptedPayload;
      private byte[] Iv;
      private long MacSequence;
      private byte[] PlainBlock;
      private byte[] EncryptedBlock;
      private byte[] Padding;
      private int Remainder;
      private int PadLength;
      private int PadIndex;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0 && num != 1)
          {
            // The header is read in the order RecordSendTask writes it: type, version, then
            // length.
            this.ContentType = this.Input.ReadUInt8();
            this.InnerContentType = this.ContentType;
            this.ProtocolVersion = this.Input.ReadInt16();
            if (this.Owner.bvp)
              this.ContentType = 23;
            this.Length = this.Input.ReadInt16();
            this.PlaintextBuffer = new ByteReader();
            this.BlockSize = this.Owner.bum.WriteState.Suite.GetIvLength();
            // Payload takes exactly Length bytes after the header; anything after them in Input is
            // not read.
            this.Payload = this.Input.ReadBytes(this.Length);
            if (this.Owner.bvp)
            {
              this.Owner.cQ("AEAD plainText", this.Payload);
              // PaddingLength is fixed at 0, so the loop below never runs and PaddedPayload is
              // Payload plus one byte. Example: a 5-byte payload of type 7 becomes 6 bytes whose
              // last byte is 7.
              this.PaddingLength = 0;
              this.PaddedPayload = new byte[this.Payload.Length + 1 + this.PaddingLength];
              Array.Copy(Payload, 0, PaddedPayload, 0, this.Payload.Length);
              this.PaddedPayload[this.Payload.Length] = this.InnerContentType;
              this.PaddingIndex = 0;
              while (this.PaddingIndex < this.PaddingLength)
                this.PaddedPayload[this.Payload.Length + this.PaddingIndex++ + 1] = 0;
              this.Payload = this.PaddedPayload;
              this.Owner.cQ("AEAD plainTextWithPadding", this.PaddedPayload);
              this.PaddedPayload = null;
            }
            // The header uses ContentType after the bvp override, so under bvp the wire type is 23
            // and the type read from Input travels only inside the encrypted payload.
            this.OutputRecord = this.Owner.f(this.ContentType, this.ProtocolVersion);
            if (this.Owner.bum.WriteState.Suite.IsAead())
            {
              this.NonceBuffer = new ByteReader();
              this.AdditionalDataBuffer = new ByteReader();
              this.AeadSequence = this.Owner.bum.WriteState.NextSequence();
              // In bvp mode the nonce is derived from the static IV and the sequence number, and
              // the additional data is the outer header with the ciphertext length (payload plus
              // tag size GetTagLength()).
              if (this.Owner.bvp)
              {
                this.Iv = this.Owner.bum.WriteState.GetStaticIv();
                this.NonceBuffer.Write(this.Owner.L(this.Iv, this.AeadSequence));
                this.AdditionalDataBuffer.WriteByte(this.ContentType);
                this.AdditionalDataBuffer.WriteInt16(this.ProtocolVersion);
                // Example: a 6-byte padded payload with a 16-byte tag writes 22 here.
                this.AdditionalDataBuffer.WriteUInt16(this.Payload.Length + this.Owner.bum.WriteState.Suite.GetTagLength());
                // Iv is cleared right after use so the machine does not hold on to the static IV.
                this.Iv = null;
              }
              else
              {
                // Without bvp, the nonce is the static IV followed by the 8-byte sequence. The
                // additional data is the sequence, the type, the version and the plaintext Length
                // from the header, without the tag.
                this.NonceBuffer.Write(this.Owner.bum.WriteState.GetStaticIv());
                this.NonceBuffer.WriteUInt64(this.AeadSequence);
                this.AdditionalDataBuffer.WriteUInt64(this.AeadSequence);
                this.AdditionalDataBuffer.WriteByte(this.ContentType);
                this.AdditionalDataBuffer.WriteInt16(this.ProtocolVersion);
                this.AdditionalDataBuffer.WriteUInt16(this.Length);
              }
              // The nonce and additional data must be set on the cipher before Encrypt() encrypts, since
              // that call uses them.
              this.Owner.bum.WriteState.Suite.SetAeadInputs(this.NonceBuffer.ToArray(), this.AdditionalDataBuffer.ToArray(), null);
              if (this.Owner.bvj)
              {
                this.Owner.cQ("AEAD encrypt Nonce", this.NonceBuffer.ToArray());
                this.Owner.cQ("AEAD encrypt additional_data", this.AdditionalDataBuffer.ToArray());
                this.Owner.cQ("AEAD encrypt Key", this.Owner.bum.WriteState.Suite.GetCipherKey());
              }
              this.EncryptedPayload = this.Owner.bum.WriteState.Suite.Encrypt(this.Payload);
              this.Owner.cQ("AEAD encrypted data+tag", this.EncryptedPayload);
              if (this.Owner.bvp)
              {
                // Under bvp, the record length is only the length of Encrypt's output.
                this.OutputRecord.WriteUInt16(this.EncryptedPayload.Length);
                this.OutputRecord.Write(this.EncryptedPayload);
              }
              else
              {
                // Otherwise the 8-byte sequence goes ahead of the ciphertext and is counted in the
                // length. Example: if Encrypt returns 116 bytes, the length field is 124.
                this.OutputRecord.WriteUInt16(8 + this.EncryptedPayload.Length);
                this.OutputRecord.WriteUInt64(this.AeadSequence);
                this.OutputRecord.Write(this.EncryptedPayload);
              }
              awaiter = this.Owner.jK(this.OutputRecord).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 0;
                this.Awaiter = awaiter;
                ClientHandshake.AeadRecordWriteTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.AeadRecordWriteTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
              // Temporaries are cleared here on the direct path and below on the resumed path, so
              // both paths finish in the same state.
              this.NonceBuffer = null;
              this.AdditionalDataBuffer = null;
              this.EncryptedPayload = null;
            }
            else
            {
              // For a non-stream cipher when the session flag HasExplicitIv() is set, a random block of
              // BlockSize bytes is written ahead of the payload; it must come before the payload
              // so it is encrypted as the first block.
              if (!this.Owner.bum.WriteState.Suite.IsStreamCipher() && this.Owner.bum.HasExplicitIv())
              {
                // Padding holds the random IV block here, not record padding.
                this.Padding = HashFactory.RandomBytes(this.BlockSize);
                this.PlaintextBuffer.Write(this.Padding);
                this.Padding = null;
              }
              this.PlaintextBuffer.Write(this.Payload);
              // The sequence is drawn after the payload is written and before H, which gets the
              // payload, the buffer, this sequence and the outer type.
              this.MacSequence = this.Owner.bum.WriteState.NextSequence();
              this.Owner.H(this.Payload, this.PlaintextBuffer, this.MacSequence, this.ContentType);
              // Stream ciphers (IsStreamCipher() true) take no padding; only block ciphers reach the padding
              // step.
              if (!this.Owner.bum.WriteState.Suite.IsStreamCipher())
              {
                // Remainder covers the explicit IV, the payload and whatever H appended, so the
                // padding is computed over all of them. A BlockSize of 0 makes the modulo below
                // throw DivideByZeroException, which faults the task.
                this.Remainder = this.PlaintextBuffer.GetLength();
                // PadLength makes the buffer, plus PadLength pad bytes, plus one length byte, a
                // multiple of BlockSize. With BlockSize 16: Remainder 53 gives 16 - 54 % 16 = 10,
                // and 53 + 10 + 1 = 64. Remainder 47 gives 16, which becomes 0, and 47 + 1 = 48.
                this.PadLength = this.BlockSize - (this.Remainder + 1) % this.BlockSize;
                if (this.PadLength == this.BlockSize)
                  this.PadLength = 0;
                this.PadIndex = 0;
                while (this.PadIndex < this.PadLength)
                {
                  // Each pad byte carries the value PadLength, and the byte written after the loop
                  // repeats it, so PadLength + 1 bytes are added in all.
                  this.PlaintextBuffer.WriteUInt8(this.PadLength);
                  this.PadIndex++;
                }
                this.PlaintextBuffer.WriteUInt8(this.PadLength);
              }
              this.PlainBlock = this.PlaintextBuffer.ToArray();
              this.Owner.cQ("Plain", this.PlainBlock);
              this.EncryptedBlock = this.Owner.bum.WriteState.Suite.Encrypt(this.PlainBlock);
              this.Owner.cQ("Encrypted", this.EncryptedBlock);
              // PlainBlock, explicit IV included, was encrypted as one unit, so the record length
              // is just the encrypted length.
              this.OutputRecord.WriteUInt16(this.EncryptedBlock.Length);
              this.OutputRecord.Write(this.EncryptedBlock);
              awaiter = this.Owner.jK(this.OutputRecord).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 1;
                this.Awaiter = awaiter;
                ClientHandshake.AeadRecordWriteTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.AeadRecordWriteTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
              this.PlainBlock = null;
              this.EncryptedBlock = null;
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            // num keeps the suspended state so the right temporaries are cleared: 0 for the AEAD
            // path, 1 for the cipher path.
            this.State = -1;
            awaiter.GetResult();
            if (num == 0)
            {
              this.NonceBuffer = null;
              this.AdditionalDataBuffer = null;
              this.EncryptedPayload = null;
            }
            else
            {
              this.PlainBlock = null;
              this.EncryptedBlock = null;
            }
          }
          // Logging pairs the original Input with the produced OutputRecord and runs after either
          // path, direct or resumed.
          if (this.Owner.bvk)
            this.Owner.LogRecord(this.Input, this.OutputRecord, true);
        }
        catch (Exception ex)
        {
          // All per-record buffers are dropped on both exits.
          this.State = -2;
          this.PlaintextBuffer = null;
          this.Payload = null;
          this.OutputRecord = null;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.PlaintextBuffer = null;
        this.Payload = null;
        this.OutputRecord = null;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Routes one record: it is appended to buy while that buffer exists, passed to bwb.d when buy
    /// is null and bwb is not, and otherwise left unused.
    /// </summary>
    private sealed class FinishedHashTask : IAsyncStateMachine
    {
      public int State;
      public AsyncTaskMethodBuilder Builder;
      public ByteReader Record;
      public ClientHandshake Owner;
      private byte[] Payload;
      private int Length;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        try
        {
          TaskAwaiter awaiter;
          if (num != 0)
          {
            this.Payload = this.Record.GetArray();
            this.Length = this.Record.GetLength();
            // The buy path finishes without awaiting; the gathered bytes leave only when
            // PendingWriteTask takes buy.
            if (this.Owner.buy != null)
            {
              this.Owner.buy.Write(this.Payload, 0, this.Length);
            }
            else if (this.Owner.bwb != null)
            {
              awaiter = this.Owner.bwb.d(this.Payload, 0, this.Length, 1, this.Length).GetAwaiter();
              if (!awaiter.IsCompleted)
              {
                this.State = num = 0;
                this.Awaiter = awaiter;
                ClientHandshake.FinishedHashTask stateMachine = this;
                this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.FinishedHashTask>(ref awaiter, ref stateMachine);
                return;
              }
              awaiter.GetResult();
            }
          }
          else
          {
            awaiter = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            this.State = num = -1;
            awaiter.GetResult();
          }
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Payload = null;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Payload = null;
        this.Builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

    /// <summary>
    /// Parses a list of extensions prefixed with a 16-bit length, each extension carrying a 16-bit
    /// type and a 16-bit length. Results are stored on the owner, and the task returns the bytes
    /// consumed including the prefix.
    /// </summary>
    private sealed class ExtensionParseTask : IAsyncStateMachine
    {
      public int State;
      /// <summary>
      /// Builder is generic, so the machine's task yields the consumed byte count.
      /// </summary>
      public AsyncTaskMethodBuilder<int> Builder;
      public ByteReader Reader;
      public ClientHandshake Owner;
      private int End;
      private int Offset;
      private int ExtensionType;
      private int Length;
      private int Step;
      private ObjectList2 Extension;
      private int Parsed;
      private int Cursor;
      private int NameLength;
      private TaskAwaiter Awaiter;

      void IAsyncStateMachine.MoveNext()
      {
        int num = this.State;
        int result;
        try
        {
          // States 0 to 6 each mark a suspension on one c(...) call. Every case breaks right after
          // its await, so one resume path, which finishes the await and re-enters the loop, serves
          // them all.
          if (num >= 0 && num <= 6)
          {
            TaskAwaiter resumed = this.Awaiter;
            this.Awaiter = new TaskAwaiter();
            this.State = num = -1;
            resumed.GetResult();
          }
          else
          {
            // End is the list length from the prefix; Offset counts list bytes consumed, headers
            // included.
            this.End = this.Reader.ReadInt16();
            this.Offset = 0;
          }
          while (this.Offset < this.End)
          {
            // The mask keeps the low 16 bits, so the type is read as 0 to 65535 rather than as a
            // negative short.
            this.ExtensionType = this.Reader.ReadInt16() & ushort.MaxValue;
            this.Length = this.Reader.ReadInt16();
            // Offset advances by the 4-byte header plus the declared length before the body is
            // handled, so the loop bound does not depend on how much each case reads.
            this.Offset += 4 + this.Length;
            this.Step = this.ExtensionType;
            TaskAwaiter awaiter;
            switch (this.Step)
            {
              // Type 0 is skipped without calling c.
              case 0:
                this.Reader.Skip(this.Length);
                break;
              case 1:
                this.Reader.Skip(this.Length);
                // Types 1, 14, 15, 19 and 42, and any unlisted type, are skipped and then reported
                // through c with 47 and a message naming the type. Parsing continues once c's task
                // completes; a fault from c ends it.
                awaiter = this.Owner.c(47, "Unsupported extension: EXT_MAX_FRAGMENT_LENGTH").GetAwaiter();
                if (!awaiter.IsCompleted)
                {
                  this.State = num = 0;
                  this.Awaiter = awaiter;
                  ClientHandshake.ExtensionParseTask stateMachine = this;
                  this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                break;
              case 10:
                this.Extension = new ObjectList2();
                // O fills Extension and returns a count; a count other than Length is reported
                // through c with 50. Extension stays on this machine only.
                this.Parsed = ClientHandshake.O(this.Reader, 2, 2, this.Extension);
                if (this.Parsed != this.Length)
                {
                  awaiter = this.Owner.c(50, "Invalid EXT_SUPPORTED_GROUPS size.").GetAwaiter();
                  if (!awaiter.IsCompleted)
                  {
                    this.State = num = 1;
                    this.Awaiter = awaiter;
                    ClientHandshake.ExtensionParseTask stateMachine = this;
                    this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                    return;
                  }
                  awaiter.GetResult();
                }
                break;
              case 14:
                this.Reader.Skip(this.Length);
                awaiter = this.Owner.c(47, "Unsupported extension: EXT_USE_SRTP").GetAwaiter();
                if (!awaiter.IsCompleted)
                {
                  this.State = num = 2;
                  this.Awaiter = awaiter;
                  ClientHandshake.ExtensionParseTask stateMachine = this;
                  this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                break;
              case 15:
                this.Reader.Skip(this.Length);
                awaiter = this.Owner.c(47, "Unsupported extension: EXT_HEARTBEAT").GetAwaiter();
                if (!awaiter.IsCompleted)
                {
                  this.State = num = 3;
                  this.Awaiter = awaiter;
                  ClientHandshake.ExtensionParseTask stateMachine = this;
                  this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                break;
              case 16:
                // The 2-byte inner length is read and discarded. Cursor starts at 2 to account for
                // it, then steps over each one-byte name length and its name.
                this.Reader.ReadInt16();
                this.Cursor = 2;
                // bvf is reset each time this extension is parsed and then filled with the names
                // joined by commas. Example: Length 9 holding names "ab" and "cde" moves Cursor 2
                // → 5 → 9 and gives "ab,cde".
                this.Owner.bvf = "";
                while (this.Cursor < this.Length)
                {
                  this.NameLength = this.Reader.ReadUInt8() & byte.MaxValue;
                  // A zero-length name adds neither a comma nor text but still advances Cursor by
                  // 1.
                  if (this.NameLength > 0 && this.Owner.bvf.Length > 0)
                    this.Owner.bvf += ",";
                  if (this.NameLength > 0)
                    this.Owner.bvf = this.Owner.bvf + StringUtil2.GetString(this.Reader.ReadBytes(this.NameLength));
                  this.Cursor += this.NameLength + 1;
                }
                break;
              case 19:
                this.Reader.Skip(this.Length);
                awaiter = this.Owner.c(47, "Unsupported extension: EXT_CLIENT_CERTIFICATE_TYPE").GetAwaiter();
                if (!awaiter.IsCompleted)
                {
                  this.State = num = 4;
                  this.Awaiter = awaiter;
                  ClientHandshake.ExtensionParseTask stateMachine = this;
                  this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                break;
              case 42:
                this.Reader.Skip(this.Length);
                awaiter = this.Owner.c(47, "Unsupported extension: EXT_EARLY_DATA").GetAwaiter();
                if (!awaiter.IsCompleted)
                {
                  this.State = num = 5;
                  this.Awaiter = awaiter;
                  ClientHandshake.ExtensionParseTask stateMachine = this;
                  this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                break;
              case 57:
                // Type 57's body is kept raw in bwk; a later occurrence in the same list replaces
                // it.
                this.Owner.bwk = this.Reader.ReadBytes(this.Length);
                break;
              default:
                this.Reader.Skip(this.Length);
                awaiter = this.Owner.c(47, "Unsupported extension: " + this.ExtensionType.ToString()).GetAwaiter();
                if (!awaiter.IsCompleted)
                {
                  this.State = num = 6;
                  this.Awaiter = awaiter;
                  ClientHandshake.ExtensionParseTask stateMachine = this;
                  this.Builder.AwaitUnsafeOnCompleted<TaskAwaiter, ClientHandshake.ExtensionParseTask>(ref awaiter, ref stateMachine);
                  return;
                }
                awaiter.GetResult();
                break;
            }
          }
          // buo is set to 31 only after the whole list is processed without a fault.
          this.Owner.buo = 31;
          // The result adds the 2-byte prefix to the bytes consumed. Example: End 10 holding one
          // extension with a 6-byte body gives Offset 10 and a result of 12; an empty list (End 0)
          // returns 2.
          result = this.Offset + 2;
        }
        catch (Exception ex)
        {
          this.State = -2;
          this.Builder.SetException(ex);
          return;
        }
        this.State = -2;
        this.Builder.SetResult(result);
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine i)
      {
      }
    }

  }
}
