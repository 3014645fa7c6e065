/*
 * Builds and sends the request bodies for four storage operations: a JSON update of a resource's
 * name, parent and tags, a JSON shared-link setting, a multipart file upload, and one chunk of an
 * upload session. Each method fills the shared jsonWriter or multipartForm and sets extra headers
 * and the skipQueryParameters field. It then passes the URL, a command code and the body to
 * SendCommandAsync or SendChunkAsync. UploadChunkOperation advances the shared StartByte counter
 * after each send, so chunks must be sent in file order.
 */
using System;
namespace CloudStorage
{
	internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient
	{
	#region Private Methods
		/// <summary>
		/// Writes a JSON object, adding a parent object only when the resolved parent id is
		/// non-empty. When Flag is true, only the name is written. Otherwise it writes name,
		/// description, a tags array built by splitting the tags on commas, and sync_state when the
		/// resource type is 1. The JSON is sent with command code 5 to the resource URL built from
		/// the request id.
		/// </summary>
		private async System.Threading.Tasks.Task ApplyResourceAsync(FileRequestOptions Request, bool Flag)
		{
			TextBuffer2 UrlBuilder;
			TextBuffer2 HeaderBuilder;
			TextBuffer2 BodyBuilder;
			TextBuffer2 DigestBuilder;
			StringList2 Metadata;

			UrlBuilder = new TextBuffer2();
			PrepareJsonBody();
			await jsonWriter.WriteStartObjectAsync();
			UrlBuilder.Set(ResolveParentId(Request.GetParentId()));
			if (UrlBuilder.Length() > 0)
			{
				await jsonWriter.WritePropertyNameAsync("parent");
				await jsonWriter.WriteStartObjectAsync();
				await WriteStringAsync("id", UrlBuilder.GetText());
				await jsonWriter.WriteEndObjectAsync();
			}
			if (Flag)
			{
				await WriteValueAsync("name", Request.GetName(), 2);
			}
			else
			{
				Metadata = new StringList2();
				await WriteStringAsync("name", Request.GetName());
				await WriteStringAsync("description", Request.GetDescription());
				// For example, tags "a,b" become a two-element array.
				ParseValues(Request.GetTags(), ",", Metadata);
				await WriteArrayAsync("tags", Metadata, 2);
				if (Request.GetResourceType() == 1)
				{
					// UrlBuilder is reused here as the output buffer for the formatted sync state.
					FormatSyncState(Request.GetSyncState(), UrlBuilder);
					await WriteValueAsync("sync_state", UrlBuilder.GetText(), 2);
				}
				Metadata = null;
			}
			await jsonWriter.WriteEndObjectAsync();
			HeaderBuilder = new TextBuffer2();
			BodyBuilder = new TextBuffer2();
			DigestBuilder = new TextBuffer2();
			BuildResourceUrl("", Request.GetId(), HeaderBuilder);
			// Saves the current extra headers so the finally block can put them back. Otherwise
			// the If-Match header would stay set for later requests.
			DigestBuilder.Set(GetOtherHeaders());
			if (TextLength(Request.GetEtag()) > 0)
				BodyBuilder.Format("If-Match: %s\r\n", new object[]{Request.GetEtag()});
			try
			{
				skipQueryParameters = true;
				// This replaces the saved extra headers for this one request. It does not add to
				// them.
				SetOtherHeaders(BodyBuilder.GetText());
				AddHeader("fields", fieldList.GetText());
				await SendCommandAsync(HeaderBuilder.GetText(), 5, jsonWriter.ToJson());
			}
			finally
			{
				SetOtherHeaders(DigestBuilder.GetText());
				ResetRequestState();
			}
		}
		private async System.Threading.Tasks.Task SharedLinkOperation(System.String path, bool UseExistingLink)
		{
			TextBuffer2 linkSettings;
			TextBuffer2 linkOptions;

			PrepareJsonBody();
			await jsonWriter.WriteStartObjectAsync();
			// Passing true sends "shared_link": null. Otherwise a link object is built from the
			// client's shared-link fields.
			if (UseExistingLink)
			{
				await WriteNullAsync("shared_link");
			}
			else
			{
				linkOptions = new TextBuffer2();
				FormatAccessLevel(sharedLinkAccess, linkOptions);
				await jsonWriter.WritePropertyNameAsync("shared_link");
				await jsonWriter.WriteStartObjectAsync();
				await WriteStringAsync("access", linkOptions.GetText());
				await WriteValueAsync("unshared_at", sharedLinkUnsharedAt.GetText(), 2);
				// The literal text "null" sends a JSON null password. Any other non-empty text is
				// sent as a string, and empty text leaves the password out.
				if (sharedLinkPassword.EqualsText("null"))
					await WriteNullAsync("password");
				else if (sharedLinkPassword.Length() > 0)
					await WriteStringAsync("password", sharedLinkPassword.GetText());
				// Access level 2 leaves out the permissions object.
				if (sharedLinkAccess != 2)
				{
					await jsonWriter.WritePropertyNameAsync("permissions");
					await jsonWriter.WriteStartObjectAsync();
					await WriteBoolAsync("can_download", sharedLinkCanDownload);
					await jsonWriter.WriteEndObjectAsync();
				}
				await jsonWriter.WriteEndObjectAsync();
				linkOptions = null;
			}
			await jsonWriter.WriteEndObjectAsync();
			linkSettings = new TextBuffer2();
			BuildResourceUrl("", path, linkSettings);
			AddHeader("fields", "shared_link");
			skipQueryParameters = true;
			await SendCommandAsync(linkSettings.GetText(), 5, jsonWriter.ToJson());
		}
		private async System.Threading.Tasks.Task MultipartUploadOperation(System.String remotePath, System.String fileName, System.String revision, TextBuffer2 Attributes, System.String Content)
		{
			TextBuffer2 contentHeaders;
			MultipartContent multipartBody;
			TextBuffer2 partHeaders;
			bool hasStream;
			TextBuffer2 md5Buffer;
			MultipartContent attributesPart;
			TextBuffer2 contentTypeBuffer;
			byte[] chunkBytes;

			contentHeaders = new TextBuffer2();
			// The digest is computed from the Content argument, the same value used as the source
			// file below.
			if (computeContentMd5)
			{
				md5Buffer = new TextBuffer2();
				ComputeDigest(null, Content, false, false, md5Buffer);
				contentHeaders.Format("Content-MD5: %s\r\n", new object[]{md5Buffer.GetText()});
				md5Buffer = null;
			}
			// AppendFormat keeps any Content-MD5 line and adds If-Match after it.
			if (TextLength(revision) > 0)
				contentHeaders.AppendFormat("If-Match: %s\r\n", new object[]{revision});
			await multipartForm.ResetAsync();
			if (Attributes.Length() > 0)
			{
				attributesPart = new MultipartContent();
				attributesPart.SetEncoding(4);
				attributesPart.SetHeaders("Content-Disposition: form-data; name=\"attributes\"\r\nContent-Type: application/json\r\n");
				attributesPart.SetData(Attributes.ToBytes());
				multipartForm.GetParts().Add(attributesPart);
				attributesPart = null;
			}
			multipartBody = new MultipartContent();
			// Picks the file content source in priority order: the Content path, then
			// UploadStream, then the local file store, then the in-memory upload buffer. If none
			// has data, the part carries no source.
			if (TextLength(Content) > 0)
				multipartBody.SetSourceFile(Content);
			else if (this.UploadStream != null)
				multipartBody.SetSourceStream(UploadStream);
			else if (LocalFileStore.Size() > 0)
				multipartBody.SetSourceFile(GetLocalFilePath());
			else if (this.uploadBuffer.GetLength() > 0)
				multipartBody.Data = this.uploadBuffer.GetBytes();
			partHeaders = new TextBuffer2();
			partHeaders.Format("Content-Disposition: form-data; name=\"file\"; filename=\"%s\"\r\nContent-Type: application/octet-stream\r\n", new object[]{fileName});
			multipartBody.SetEncoding(4);
			multipartBody.SetHeaders(partHeaders.GetText());
			this.multipartForm.GetParts().Add(multipartBody);
			hasStream = false;
			try
			{
				// With a temp file path set, the whole form is written to that file and sent from
				// disk, and the file is deleted in finally. Otherwise the form is built in memory
				// and sent as one byte array.
				if (tempFilePath.Length() > 0)
				{
					hasStream = true;
					this.multipartForm.SetOutputFile(tempFilePath.GetText());
					await this.multipartForm.WriteToFileAsync();
					SetUploadFile(tempFilePath.GetText());
				}
				else
				{
					await this.multipartForm.BuildAsync();
				}
				contentTypeBuffer = new TextBuffer2();
				contentTypeBuffer.Format("multipart/form-data; boundary=\"%s\"", new object[]{this.multipartForm.GetBoundary()});
				SetContentType(contentTypeBuffer.GetText());
				SetOtherHeaders(contentHeaders.GetText());
				skipQueryParameters = true;
				if (hasStream)
				{
					// Starts nested progress with the total size of the bytes about to be sent.
					BeginNestedProgress(GetFileSize(tempFilePath.GetText()));
					await SendCommandAsync(remotePath, 2, "");
				}
				else
				{
					chunkBytes = this.multipartForm.ToBytes();
					BeginNestedProgress(chunkBytes.Length);
					await SendChunkAsync(remotePath, 2, chunkBytes, chunkBytes.Length, true);
					chunkBytes = null;
				}
				contentTypeBuffer = null;
			}
			finally
			{
				if (hasStream)
					DeleteFileQuietly(tempFilePath.GetText());
			}
		}
		private async System.Threading.Tasks.Task UploadChunkOperation(ByteBuffer2 Chunk, long TotalSize)
		{
			TextBuffer2 digestBuffer;
			TextBuffer2 rangeHeaders;

			skipQueryParameters = true;
			digestBuffer = new TextBuffer2();
			rangeHeaders = new TextBuffer2();
			ComputeDigest(Chunk, "", false, true, digestBuffer);
			// Example: StartByte 0, a 1000-byte chunk and a total of 5000 give "bytes 0-999/5000".
			rangeHeaders.Format("Content-Range: bytes %lld-%lld/%lld\r\nDigest: sha=%s\r\n", new object[]{StartByte, StartByte + Chunk.GetLength() - 1L, TotalSize, digestBuffer.GetText()});
			SetOtherHeaders(rangeHeaders.GetText());
			SetContentType("application/octet-stream");
			await SendChunkAsync(uploadSessionUrl.GetText(), 5, Chunk.GetBytes(), Chunk.GetLength(), true);
			// Moves StartByte forward so the next chunk starts at 1000. If the send throws,
			// StartByte is not advanced, so the same chunk can be sent again.
			StartByte = StartByte + Chunk.GetLength();
		}
	#endregion
	}
}
