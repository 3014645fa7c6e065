using System;
using System.Threading.Tasks;

// Shared contracts of part AH (issue 17) whose base, TransferBase, is still out of the build: this
// file is left out with it (CloudStorage.csproj) and comes in with TransferBase.cs. Bodies that
// still throw are filled by part AH.
namespace CloudStorage {
	/// <summary>Base of the JSON service clients (B2, Google Drive, OneDrive, Dropbox, ShareFile, Box, HDFS).</summary>
	internal abstract class ClientBase : TransferBase {
		protected ClientBase(object owner, object config) : base(owner, config) {
		}

		// TransferBase's abstract steps, shared by the JSON clients.
		protected internal override Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task ReportErrorAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task SendBodyAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)

		// Steps that the clients override.
		protected internal virtual Task ApplyQueryAsync(TextBuffer2 query) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task AuthorizeAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task ConnectAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task DownloadAsync(ByteBuffer2 chunk, long rangeEnd) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual string dy() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task ExecuteRequestAsync(TextBuffer2 request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ExecuteRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void GB(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual string GetAccessToken() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void SetAccessToken(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual int GetAuthMechanism() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> GetConfigValueAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task HandleRemoteErrorAsync(TextBuffer2 response) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task ParseResponseAsync(TextBuffer2 response) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ProcessRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual Task ReinitializeAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void Reset() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The clients override a protected ResetState; HttpRequestSender's public one stays as it is.</summary>
		protected internal new virtual void ResetState() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void ResetTransfer() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void ResetTransferState() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task UploadChunkAsync(ByteBuffer2 chunk, long offset) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task UploadFragmentAsync(string path, int offset, byte[] buffer, int count, bool isLast) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task WriteBytesAsync(string url, int method, byte[] data, int length, bool retry) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task WriteChunkAsync(ByteBuffer2 chunk, long offset) { throw new NotImplementedException(); } // body: part AH (issue 17)

		// Shared helpers that the clients call.
		public void @in(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task AuthorizeAccountAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public int C() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ClearError() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON property of a type.</summary>
		public Task f(string name, string value, int type) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON number property.</summary>
		public Task f(string name, long value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task<string> G(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void GN(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string GetResponseText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON string property.</summary>
		public Task i(string name, string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The value at the selected JSON path.</summary>
		public string I() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ih(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ir(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void K() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LW(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LX(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void m(string name, object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Writes a JSON bool property.</summary>
		public Task R(string name, bool value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string ReadStringValue() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ResetJsonWriter() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ResetRequest() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool S() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void SelectPath(string path) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task<string> SendRequestBodyAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void SetJsonPath(string path) { SelectPath(path); }
		public bool ShouldReadBody() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task StartAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void v(string path) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task WriteStringPropertyAsync(string name, object value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The number value at the selected JSON path.</summary>
		public long Z() { throw new NotImplementedException(); } // body: part AH (issue 17)
	}

	/// <summary>Base of the XML service clients (Azure Blob, Azure File).</summary>
	internal abstract partial class XmlResponseBase : TransferBase {
		protected XmlResponseBase(object owner, object config) : base(owner, config) {
		}

		protected internal override Task SendChunkAsync(string command, int expectedCode, byte[] data, int length, bool flag) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal override Task ReportErrorAsync(TextBuffer2 body) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>Reads an answer's body as the XML document that the clients select values from.</summary>
		protected internal override async Task SendBodyAsync(TextBuffer2 body) { iev.p(body.K()); await iev.b(); }

		protected internal virtual void CheckServerError() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task CreateBlobAsync() { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual Task<string> ExecuteRequestAsync(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual string GetLastRequestText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public virtual void SetLastRequestText(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		protected internal virtual void ResetRequest() { throw new NotImplementedException(); } // body: part AH (issue 17)

		/// <summary>The number of child elements of the selected element.</summary>
		public int C() { return iev.Count(); }
		/// <summary>Reads the value at an XML path of the response; false when absent.</summary>
		public Task<bool> C(string path, TextBuffer2 value) {
			if (!iev.Select(path)) return Task.FromResult(false);
			value.S(iev.Text());
			return Task.FromResult(true);
		}
		public void GB(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public int GetNodeCount() { return iev.Count(); }
		public string GetNodeText() { return iev.Text(); }
		public void GN(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool HasResponseText() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void ih(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LW(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public void LX(string value) { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The name of the selected element.</summary>
		public string q() { return iev.Name(); }
		/// <summary>Selects the element at a path ("/EnumerationResults/Blobs"); error 102 when there is none.</summary>
		public void U(string path) { SelectOrFail(path); }
		/// <summary>Selects a path under the index-th child (one-based) of the element at path.</summary>
		public void U(string path, int index, string subPath) { SelectOrFail(path + "/[" + index + "]" + subPath); }
		/// <summary>The selected element's text as a number.</summary>
		public long Z() { return g(); }
	}

	/// <summary>OAuth state of a service client: token, expiry, refresh and the OAuth config requests.</summary>
	internal sealed class OAuthAuthorizer {
		public OAuthAuthorizer(object owner, object config, TransferBase client) {
			// body: part AH (issue 17)
		}

		/// <summary>Sets the client id, secret and token URL.</summary>
		public void g(string clientId, string clientSecret, string url) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string GetAuthorizationValue() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public string GetUserId() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public OAuthConfig H() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool IsExpired() { throw new NotImplementedException(); } // body: part AH (issue 17)
		/// <summary>The token is still valid (ItemSyncClient refreshes when it is not).</summary>
		public bool I() { return !IsExpired(); }
		public bool IsEnabled() { throw new NotImplementedException(); } // body: part AH (issue 17)
		public bool x() { return IsEnabled(); }
		/// <summary>The authorization value (the callers use it where the others call GetAuthorizationValue).</summary>
		public string M() { return GetAuthorizationValue(); }
		/// <summary>True when the config request is one of the OAuth settings.</summary>
		public bool r(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task<string> p(CommandRequest request) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task RefreshAsync(bool force) { throw new NotImplementedException(); } // body: part AH (issue 17)
		public Task v(bool force) { return RefreshAsync(force); }
	}
}
