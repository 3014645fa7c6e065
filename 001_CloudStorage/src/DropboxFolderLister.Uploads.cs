/*
 * Sends upload requests to the Dropbox content endpoints. SessionUploadAsync makes one request to
 * the single-upload endpoint inside a progress scope. UploadChunkAsync starts or appends to an
 * upload session and advances StartByte. Both go through SendChunkAsync, which temporarily clears
 * auth and content-type settings, sends through SendWithRetryAsync and then restores them.
 * ReportErrorAsync turns an error body into an ApiException.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient
	{
		private async Task SessionUploadAsync(long offset, string filePath)
		{
			try {
				BeginNestedProgress(offset);
				if (await CanSkipUploadAsync(filePath)) {
					await SendChunkAsync("https://content.dropboxapi.com/2/files/upload", 2, content.GetBytes(), content.GetLength(), true);
				} else {
					await SendCommandAsync("https://content.dropboxapi.com/2/files/upload", 2, "");
				}
			} finally {
				// Runs in the finally block, so it pairs with BeginNestedProgress even when the
				// send throws.
				EndProgress();
			}
		}

		private async Task UploadChunkAsync(ByteBuffer2 chunk, long offset)
		{
			// An empty uploadSessionId means no session exists yet. This chunk then goes to the
			// start endpoint without a cursor header, and isLast is passed as true.
			bool isNewSession = uploadSessionId.Length() == 0;
			if (!isNewSession) {
				TextBuffer2 payload = new TextBuffer2();
				try {
					// The cursor offset is StartByte before this chunk is added, which is the
					// number of bytes already sent. After a 4 MiB first chunk, StartByte is
					// 4194304, and the next append sends that value.
					payload.Format("{\"cursor\":{\"session_id\":\"%s\",\"offset\":%lld}}", uploadSessionId.GetText(), StartByte);
					AddHeader("arg", payload.GetText());
				} finally {
					payload = null;
				}
			}
			await SendChunkAsync((isNewSession ? "https://content.dropboxapi.com/2/files/upload_session/start" : "https://content.dropboxapi.com/2/files/upload_session/append_v2"), 2, chunk.GetBytes(), chunk.GetLength(), isNewSession);
			if (isNewSession) {
				// A start response without /json/session_id raises code 600 before StartByte is
				// advanced.
				bool hasSessionId = await TrySelectAsync("/json/session_id");
				if (!(hasSessionId)) {
					throw new ApiException(600, "Failed to create upload session.");
				} else {
					uploadSessionId.Set(GetResponseText());
				}
			}
			StartByte = StartByte + chunk.GetLength();
		}

		/// <summary>
		/// Always throws: code 603 when the built message contains invalid_access_token or
		/// expired_access_token, and 600 otherwise.
		/// </summary>
		private async Task ReportErrorAsync(TextBuffer2 error)
		{
			TextBuffer2 log = new TextBuffer2();
			ClearResponse();
			try {
				JsonDocument.Load(error.GetText());
				await JsonDocument.ParseAsync();
				JsonDocument.SelectPath("/json/error/.tag");
				log.Format("Server Error [%s]", GetResponseText());
				bool isUserMessage = await TrySelectAsync("/json/user_message");
				if (isUserMessage) {
					log.AppendFormat(": %s", GetResponseText());
				} else {
					bool hasSummary = await TrySelectAsync("/json/error_summary");
					if (hasSummary) {
						log.AppendFormat(": %s", GetResponseText());
						log.Append('.');
					}
				}
			} catch (Exception) {
				// If parsing or a path lookup throws, the raw error text is appended to whatever
				// message was already formatted.
				log.Append(error.GetText());
			}
			if ((log.Contains("invalid_access_token")) || (log.Contains("expired_access_token"))) {
				throw new ApiException(603, log.GetText());
			} else {
				throw new ApiException(600, log.GetText());
			}
		}

		protected internal override async Task SendChunkAsync(string path, int total, byte[] data, int count, bool isLast)
		{
			// A negative count means the whole array: -1 with a 10-byte array sends 10 bytes.
			if (count < 0) {
				count = data.Length;
			}
			if ((oauthFlow.x()) && !(skipAuthorization) && (accessToken.Length() == 0)) {
				if (oauthFlow.I()) {
					await oauthFlow.v(false);
				}
				Ql(oauthFlow.M());
			}
			TextBuffer2 argBuilder = new TextBuffer2();
			try {
				TextBuffer2 offsetBuilder = new TextBuffer2();
				try {
					TextBuffer2 tagBuilder = new TextBuffer2();
					try {
						// With skipAuthorization, the value from po() is saved and Ql is cleared
						// for this request. With skipContentType, the content type is saved and
						// cleared. The finally block restores each saved value only when it is
						// non-empty, even if the send throws.
						if (skipAuthorization) {
							offsetBuilder.Set(po());
							Ql("");
						}
						if (skipContentType) {
							tagBuilder.Set(GetRequestContentType());
							SetRequestContentType("");
						}
						BuildRequestUrl(path, argBuilder);
						SetTargetUrl(argBuilder.GetText());
						SetBodyBytes(data, 0, count);
						await SendWithRetryAsync(total, isLast);
					} finally {
						if (offsetBuilder.Length() > 0) {
							Ql(offsetBuilder.GetText());
						}
						if (tagBuilder.Length() > 0) {
							SetRequestContentType(tagBuilder.GetText());
						}
						if (!(LogRequestResponse)) {
							ClearLogs();
						}
						LogTransfer();
						ResetRequestState();
					}
				} finally {
					offsetBuilder = null;
				}
			} finally {
				argBuilder = null;
			}
		}
	}
}
