/*
 * Argument classes for the Azureblob error, metadata, prefix, progress, SSL and transfer events.
 * Each exposes read-only properties over internal underscore fields that the library fills, so a
 * handler cannot change what it receives. Each also carries Charset, which only CertEncoded and
 * Text use, to turn their byte arrays into strings.
 */
namespace nsoftware.@async.CloudStorage {
	using System;
	using global::CloudStorage;

	public class AzureblobErrorEventArgs : EventArgs {
		public int ErrorCode { get { return _ErrorCode; } }
		public string Description { get { return _Description; } }

		internal string Charset;
		internal int _ErrorCode;
		internal string _Description;
	}

	public class AzureblobMetadataListEventArgs : EventArgs {
		public string Container { get { return _Container; } }
		public string Blob { get { return _Blob; } }
		public string Snapshot { get { return _Snapshot; } }
		public string Name { get { return _Name; } }
		public string Value { get { return _Value; } }

		internal string Charset;
		internal string _Container;
		internal string _Blob;
		internal string _Snapshot;
		internal string _Name;
		internal string _Value;
	}

	public class AzureblobPrefixListEventArgs : EventArgs {
		public string Prefix { get { return _Prefix; } }

		internal string Charset;
		internal string _Prefix;
	}

	public class AzureblobProgressEventArgs : EventArgs {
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

	public class AzureblobSSLServerAuthenticationEventArgs : EventArgs {
		/// <summary>
		/// Decodes the raw bytes with Charset on every read. CertEncodedB gives the same
		/// certificate bytes without conversion.
		/// </summary>
		public string CertEncoded { get { return ByteEncoder.GetString(_CertEncodedB, Charset); } }
		public byte[] CertEncodedB { get { return _CertEncodedB; } }
		public string CertSubject { get { return _CertSubject; } }
		public string CertIssuer { get { return _CertIssuer; } }
		public string Status { get { return _Status; } }
		/// <summary>
		/// The only settable member in this file, so a handler can record whether the server
		/// certificate is accepted. It starts at whatever value _Accept was given.
		/// </summary>
		public bool Accept { get { return _Accept; } set { _Accept = value; } }

		internal string Charset;
		internal byte[] _CertEncodedB;
		internal string _CertSubject;
		internal string _CertIssuer;
		internal string _Status;
		internal bool _Accept;
	}

	public class AzureblobSSLStatusEventArgs : EventArgs {
		public string Message { get { return _Message; } }

		internal string Charset;
		internal string _Message;
	}

	public class AzureblobStartTransferEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }

		internal string Charset;
		internal int _Direction;
	}

	public class AzureblobTransferEventArgs : EventArgs {
		public int Direction { get { return _Direction; } }
		public long BytesTransferred { get { return _BytesTransferred; } }
		public int PercentDone { get { return _PercentDone; } }
		public byte[] TextB { get { return _TextB; } }
		/// <summary>
		/// Like CertEncoded, this decodes _TextB with Charset on each read. TextB returns the bytes
		/// as they are, which suits binary data.
		/// </summary>
		public string Text { get { return ByteEncoder.GetString(_TextB, Charset); } }

		internal string Charset;
		internal int _Direction;
		internal long _BytesTransferred;
		internal int _PercentDone;
		internal byte[] _TextB;
	}
}
