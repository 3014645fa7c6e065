using System;
using System.Threading.Tasks;

// Seam for part Q (issue 19): only the members of Http3Connection that HttpRequestSender calls, so that the
// HTTP stack builds before the QUIC core (Http3Connection.cs, Http3Connection.Names.cs) comes in. Part Q replaces
// this file with the real class; delete it then (duplicate members break the build).
namespace CloudStorage {
	internal sealed partial class Http3Connection {
		public Http3Connection(HttpRequestSender requestSender) { throw new NotImplementedException(); } // body: part Q
		public void CreateTransport() { throw new NotImplementedException(); } // body: part Q
		public void Detach() { throw new NotImplementedException(); } // body: part Q
		public bool IsConnected() { throw new NotImplementedException(); } // body: part Q
		public Task r(bool open) { throw new NotImplementedException(); } // body: part Q
		public Task l() { throw new NotImplementedException(); } // body: part Q
		public string M() { throw new NotImplementedException(); } // body: part Q
		public Task<ObjectList2> x(string scheme, string method, string path) { throw new NotImplementedException(); } // body: part Q
		public long S() { throw new NotImplementedException(); } // body: part Q
		public Task I(long streamId, ObjectList2 headers, bool endStream) { throw new NotImplementedException(); } // body: part Q
		public Task M(long streamId, IAuthMethod body, bool closeBody) { throw new NotImplementedException(); } // body: part Q
		public void n() { throw new NotImplementedException(); } // body: part Q
		public Task W(long streamId) { throw new NotImplementedException(); } // body: part Q
		public Task I() { throw new NotImplementedException(); } // body: part Q
		public Task J() { throw new NotImplementedException(); } // body: part Q
		public bool e() { throw new NotImplementedException(); } // body: part Q
		public void K(bool value) { throw new NotImplementedException(); } // body: part Q
		public Task<string> D(CommandRequest request) { throw new NotImplementedException(); } // body: part Q
	}
}
