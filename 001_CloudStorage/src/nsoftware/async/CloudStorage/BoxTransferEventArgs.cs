/*
 * Carries values for a transfer event: read-only properties expose direction, byte count, percent
 * done and raw bytes, which code in the same assembly fills through internal fields.
 */
namespace nsoftware.@async.CloudStorage {
	using System;
	using global::CloudStorage;

    public class BoxTransferEventArgs : EventArgs {
        public int Direction {
        	get { return _Direction; }
        }
        
        public long BytesTransferred {
        	get { return _BytesTransferred; }
        }
        
        public int PercentDone {
        	get { return _PercentDone; }
        }
        
        public byte[] TextB {
        	get { return _TextB; }
        }
        /// <summary>
        /// Decoded from TextB with Charset on every read, so it follows any later change to either
        /// field.
        /// </summary>
        public string Text {
        	get{ return ByteEncoder.GetString( TextB, Charset); }
        }

        internal string Charset;        
        internal int _Direction;
        internal long _BytesTransferred;
        internal int _PercentDone;
        internal byte[] _TextB;
        
		public BoxTransferEventArgs() : base() {
        }
    }

}
