/*
 * Runs one numbered operation from start to finish. It first gets authorization when needed, then
 * builds the URL and HTTP method into local buffers and sends the request. Next it reads the
 * fields that operation needs from the JSON response into client state, such as responseId, the
 * share, link, user and permission lists, or totalBytes. The ics buffer is scratch space, reused
 * for the decoded authorization value and for the file size.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Threading.Tasks;

	internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient{
#pragma warning restore 1591
		public async Task RunCommandAsync(int operation) {
			// These buffers are created fresh on every call, so no URL or method text carries over
			// from a previous operation.
			TextBuffer2 urlBuffer=new TextBuffer2();
			TextBuffer2 methodBuffer=new TextBuffer2();
			// Runs only while authorizationText.Length() is 0, and v(false) is awaited first when I() is false.
			if (oauthHelper.x() && authorizationText.Length()==0) {
				if (!oauthHelper.I()) {
					await oauthHelper.v(false);
				}
				ics.Set(oauthHelper.M());
				ics.UrlDecode();
				ApplyAuthorization(ics.GetText());
			}
			ResetBuffersForStatus(operation);
			BuildUrl(operation,urlBuffer);
			await RunRequestAsync(operation);
			SetHttpMethod(operation,methodBuffer);
			await SendRequestAsync(methodBuffer,urlBuffer.GetText());
			int op=operation;
			switch (op) {
				case 1:
					await ReadToBufferAsync("/json/id",responseId);
					break;
				case 2:
					await ReadToBufferAsync("/json/id",responseId);
					break;
				case 5:
					// Each list is cleared before its response is processed, so entries from an
					// earlier call do not remain.
					shareItems.Clear(); 
					await ProcessSharesAsync("/json/");
					break;
				case 6:
					await ReadTokenAsync("/json/");
					break;
				case 7:
					await ReadToBufferAsync("/json/ChunkUri",fallbackItemId);
					// With streamedUpload set, the same ChunkUri is also stored in resumeUrl.
					if (streamedUpload) {
						await ReadToBufferAsync("/json/ChunkUri",resumeUrl);
					}
					break;
				case 8:
					await ReadToBufferAsync("/json/value/[1]/id",responseId);
					break;
				case 10: case 29: case 30: case 31:
					shareLinks.Clear(); 
					await ProcessLinkAsync("/json/",false);
					await ReadToBufferAsync("/json/Uri",newLinkUri);
					break;
				case 13:
					shareLinks.Clear(); 
					await ProcessLinkAsync("/json/",true);
					break;
				case 14:
					await WriteTokenAsync("/json/");
					break;
				case 15:
					await ReadTokenAsync("/json/");
					break;
				case 16:
					await ReadToBufferAsync("/json/id",responseId);
					break;
				case 19:
					users.Clear();  
					await ProcessUsersAsync("/json/");
					break;
				case 20:
					await ExchangeCodeAsync("/json/");
					break;
				case 23:
					permissionList.Clear();  
					await ProcessEntitiesAsync("/json/");
					break;
				case 24:
					await ClearTokenAsync("/json/");
					break;
				case 25:
					await RefreshSessionAsync();
					break;
				case 28:
					await ReadToBufferAsync("/json/FileSizeBytes",ics);
					// ics is overwritten with the FileSizeBytes text and then parsed. For example,
					// a stored value of 1048576 sets totalBytes to 1048576.
					totalBytes=ics.ToLong();
					break;
				default:
					break;
			} //switch
			// Operations 8 and 9 skip GE(). Every other operation ends with it, including numbers
			// that have no case above.
			if (operation!=9 && operation!=8) GE();
		}

		public async Task AddBlockAsync(string source,int offset,byte[] data,int length,bool commit) {
		}

		public async Task ConvertAddressAsync(TextBuffer2 address) {
		}
	}

}
