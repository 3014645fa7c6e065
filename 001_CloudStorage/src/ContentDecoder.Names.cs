using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>The short names under which HttpRequestSender reaches the response decoder and the request compressor.</summary>
	internal sealed partial class ContentDecoder {
		public void v() { Reset(); }
		/// <summary>The content encoding being decoded (null: the body is not encoded).</summary>
		public string M() { return GetEncoding(); }
		public bool g(byte[] data, int offset, int count) { return TryDecode(data, offset, count); }
		public byte[] a() { return GetDecodedBytes(); }
		public int l() { return GetDecodedLength(); }
		public byte[] I() { return GetDecodedBuffer(); }
		public IAuthMethod S() { return GetCompressedStream(); }
		public Task<IAuthMethod> C(byte[] data, IAuthMethod source) { return CompressAsync(data, source); }
		/// <summary>UsePlatformDeflate: inflate with the platform's DeflateStream.</summary>
		public bool e() { return IsRawDeflate(); }
		public void C(bool value) { SetRawDeflate(value); }
		/// <summary>CompressHTTPRequest: the request body is sent gzip-compressed.</summary>
		public bool J() { return IsDone(); }
		public bool IsEnabled() { return IsDone(); }
		public void U(bool value) { SetDone(value); }
	}
}
