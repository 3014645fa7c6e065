/*
 * Holds the data of Sharefile events as internal fields, which the component fills through object
 * initializers, behind read-only public properties. Where a value arrives as bytes, a string
 * property decodes it with ByteEncoder and the args' Charset on each read. Alongside it sits a
 * property that returns the bytes themselves.
 */
namespace nsoftware.@async.CloudStorage {
	using System;
	using global::CloudStorage;

	/// <summary>
	/// Filled by FireError, which sets only the code and the description.
	/// </summary>
	public class SharefileErrorEventArgs : EventArgs {
		public int ErrorCode { get { return _ErrorCode; } }
		public string Description { get { return _Description; } }

		internal string Charset;
		internal int _ErrorCode;
		internal string _Description;
	}

	public class SharefileProgressEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }
		public long BytesTransferred { get { return _BytesTransferred; } }
		public long TotalBytes { get { return _TotalBytes; } }
		public int PercentDone { get { return _PercentDone; } }

		internal string Charset;
		internal int _Direction;
		internal long _BytesTransferred;
		internal long _TotalBytes;
		internal int _PercentDone;
	}

	/// <summary>
	/// CertEncoded decodes _CertEncodedB with Charset on every read. CertEncodedB returns the
	/// stored array itself, not a copy, so changing its contents changes what later reads see.
	/// </summary>
	public class SharefileSSLServerAuthenticationEventArgs : EventArgs {
		public string CertEncoded { get { return ByteEncoder.GetString(_CertEncodedB, Charset); } }
		public byte[] CertEncodedB { get { return _CertEncodedB; } }
		public string CertSubject { get { return _CertSubject; } }
		public string CertIssuer { get { return _CertIssuer; } }
		public string Status { get { return _Status; } }
		/// <summary>
		/// The only writable property among these args; a handler sets it to give its answer.
		/// </summary>
		public bool Accept { get { return _Accept; } set { _Accept = value; } }

		internal string Charset;
		internal byte[] _CertEncodedB;
		internal string _CertSubject;
		internal string _CertIssuer;
		internal string _Status;
		internal bool _Accept;
	}

	public class SharefileSSLStatusEventArgs : EventArgs {
		public string Message { get { return _Message; } }

		internal string Charset;
		internal string _Message;
	}

	public class SharefileStartTransferEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }

		internal string Charset;
		internal int _Direction;
	}

	public class SharefileTransferEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }
		public long BytesTransferred { get { return _BytesTransferred; } }
		public int PercentDone { get { return _PercentDone; } }
		public byte[] TextB { get { return _TextB; } }
		/// <summary>
		/// Decodes _TextB with Charset on each read; TextB gives the raw bytes.
		/// </summary>
		public string Text { get { return ByteEncoder.GetString(_TextB, Charset); } }

		internal string Charset;
		internal int _Direction;
		internal long _BytesTransferred;
		internal int _PercentDone;
		internal byte[] _TextB;
	}

	public class SharefileUserListEventArgs : EventArgs {
		public string Id { get { return _Id; } }
		public string FirstName { get { return _FirstName; } }
		public string LastName { get { return _LastName; } }
		public string Company { get { return _Company; } }
		public string Email { get { return _Email; } }
		public string CreationDate { get { return _CreationDate; } }

		internal string Charset;
		internal string _Id;
		internal string _FirstName;
		internal string _LastName;
		internal string _Company;
		internal string _Email;
		internal string _CreationDate;
	}
}
