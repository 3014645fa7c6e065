/*
 * Builds and sends blob storage requests for a container or blob: custom requests, container ACL
 * writes, undelete, property and metadata updates, page blob size and sequence changes, and
 * property reads. Each request method builds the resource URL into a fresh buffer, adds query
 * parameters and request headers from the client's shared state (container, lease id, If-Match
 * value, snapshot, metadata), then sends it with a numeric method code. SetContainerAclAsync
 * serializes the shared signedIdentifiers list, and ParseContainerAclAsync fills that same list
 * from a response, using the same slot for each field.
 */
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class BlobContainerClient : XmlResponseBase, IStorageComponent, ICertificateHolder, ICloudClient
	{
		internal async Task SendCustomRequestAsync(string httpMethod, string blobName, string requestBody)
		{
			// An empty container is allowed only with an empty blob name; a blob name with no
			// container is rejected before any request state is built.
			if (container.GetLength() == 0 && this.GetTextLength(blobName) > 0)
			{
				throw new ApiException(202, "The Container property must be set if Blob is non-empty.");
			}
			// Unrecognized text falls back to code 1, and only codes 1, 2, 3, 5 and 6 pass the
			// check below.
			int method = ParseHttpMethod(httpMethod, 1);
			if (method != 1 && method != 3 && method != 2 && method != 5 && method != 6)
			{
				throw new ApiException(202, "HttpMethod must be GET, HEAD, POST, PUT, or DELETE.");
			}
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), blobName, url);
			// The snapshot parameter only applies to blob-level requests, so container-level calls
			// skip it.
			if (this.GetTextLength(blobName) > 0)
			{
				AddHeaderIfValue("snapshot", snapshot.GetText());
			}
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
			AddRequestHeaderIfNotEmpty("If-Match", ifMatch.GetText());
			BeginTransferCore(false, -1L, false);
			await this.SendRequestAsync2(url.GetText(), method, requestBody, false);
			await StartUploadAsync(transferStream, false);
			// The response body is read and forwarded only when the response carries text.
			if (this.HasResponseText())
			{
				TextBuffer2 body = new TextBuffer2();
				ReadBodyText(body);
				await SendBodyAsync(body);
			}
		}

		internal async Task SetContainerAclAsync(int publicAccess)
		{
			PrepareRequest();
			// The range check runs after PrepareRequest, so an invalid value still throws after
			// the request state has been reset.
			if (publicAccess < 0 || publicAccess > 2)
			{
				throw new ApiException(202, "PublicAccess must be 0, 1, or 2.");
			}
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), "", url);
			AddHeader("restype", "container");
			AddHeader("comp", "acl");
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
			// 0 omits the header, 1 sends "blob" and 2 sends "container".
			if (publicAccess > 0)
			{
				this.AddRequestHeader("x-ms-blob-public-access", (publicAccess != 1) ? "container" : "blob");
			}
			await BeginXmlAsync();
			await xmlWriter.WriteStartElementAsync("SignedIdentifiers", "");
			// An empty list still writes an empty SignedIdentifiers element.
			int index = 0;
			while (index < signedIdentifiers.Count)
			{
				// The slots map as Second = Id, Fourth = Start, First = Expiry, Third =
				// Permission, matching ParseContainerAclAsync.
				TextBundle identifier = (TextBundle)signedIdentifiers[index];
				await xmlWriter.WriteStartElementAsync("SignedIdentifier", "");
				await WriteElementAsync("Id", identifier.GetSecond());
				await xmlWriter.WriteStartElementAsync("AccessPolicy", "");
				await WriteElementAsync("Start", identifier.GetFourth());
				await WriteElementAsync("Expiry", identifier.GetFirst());
				await WriteElementAsync("Permission", identifier.GetThird());
				await xmlWriter.WriteEndElementAsync();
				await xmlWriter.WriteEndElementAsync();
				index++;
			}
			await xmlWriter.WriteEndElementAsync();
			await xmlWriter.WriteEndDocumentAsync();
			await this.SendCommandAsync(url.GetText(), 5, xmlWriter.GetXml());
		}

		internal async Task UndeleteBlobAsync(string blobName)
		{
			PrepareRequest();
			ThrowIfEmpty(blobName, "Blob must be specified when calling this method.", true);
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), blobName, url);
			AddHeader("comp", "undelete");
			await this.SendCommandAsync(url.GetText(), 5, "");
		}

		internal async Task UpdateBlobPropertiesAsync(string blobName)
		{
			PrepareRequest();
			ThrowIfEmpty(blobName, "Blob must be specified when calling this method.", true);
			// The blob must already be in the client's collection, because its stored values
			// supply the property headers below; a missing entry raises error 604.
			RequestContext blob = FindBlob(blobName);
			if (blob == null)
			{
				TextBuffer2 message = new TextBuffer2();
				message.SetText("Could not find an item in the Blob");
				message.AppendText("s collection property");
				message.AppendText(" with the specified blob name.");
				throw new ApiException(604, message.GetText());
			}
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), blobName, url);
			AddHeader("comp", "properties");
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
			AddRequestHeaderIfNotEmpty("If-Match", ifMatch.GetText());
			// Each stored property becomes its own header, and empty values add no header.
			AddRequestHeaderIfNotEmpty("x-ms-blob-cache-control", blob.GetCategory());
			AddRequestHeaderIfNotEmpty("x-ms-blob-content-disposition", blob.GetVersion());
			AddRequestHeaderIfNotEmpty("x-ms-blob-content-encoding", blob.GetSource());
			AddRequestHeaderIfNotEmpty("x-ms-blob-content-language", blob.GetLocale());
			AddRequestHeaderIfNotEmpty("x-ms-blob-content-md5", blob.GetToken());
			AddRequestHeaderIfNotEmpty("x-ms-blob-content-type", blob.GetCulture());
			await this.SendCommandAsync(url.GetText(), 5, "");
		}

		internal async Task SetMetadataAsync(string blobName)
		{
			PrepareRequest();
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), blobName, url);
			// An empty blob name targets the container's metadata by adding restype=container.
			AddHeaderIf(this.GetTextLength(blobName) == 0, "restype", "container");
			AddHeader("comp", "metadata");
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
			AddMetadataHeaders(metadata);
			await this.SendCommandAsync(url.GetText(), 5, "");
		}

		internal async Task UpdatePageBlobPropertiesAsync(string pageBlob, long newSize, int sequenceNumberAction, long newSequenceNumber)
		{
			PrepareRequest();
			ThrowIfEmpty(pageBlob, "PageBlob must be specified when calling this method.", true);
			// -1 leaves the size unchanged. Otherwise the size must be a non-negative multiple of
			// 512: for example, 1024 passes and 1000 fails.
			if (newSize != -1 && (newSize < 0 || newSize % 512 != 0))
			{
				throw new ApiException(202, "NewSize must be -1, or a value that is greater than or equal to 0 and a multiple of 512.");
			}
			if (sequenceNumberAction < 0 || sequenceNumberAction > 3)
			{
				throw new ApiException(202, "SequenceNumAction must be 0, 1, 2, or 3.");
			}
			// Actions 2 and 3 carry an explicit sequence number, so it must be non-negative;
			// actions 0 and 1 ignore the value.
			if (sequenceNumberAction >= 2 && newSequenceNumber < 0)
			{
				throw new ApiException(202, "When SequenceNumAction is 2 or 3, NewSequenceNum must be a value in the range 0 to 2^63 - 1.");
			}
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), pageBlob, url);
			AddHeader("comp", "properties");
			AddRequestHeaderIfNotEmpty("x-ms-lease-id", leaseId.GetText());
			AddRequestHeaderIfNotEmpty("If-Match", ifMatch.GetText());
			if (newSize != -1)
			{
				AddRequestHeaderLong("x-ms-blob-content-length", newSize);
			}
			if (sequenceNumberAction != 0)
			{
				// The action text is written into the shared ExtraBuffer and read right away,
				// before anything else can reuse that buffer.
				FormatSequenceNumberAction(sequenceNumberAction, ExtraBuffer);
				this.AddRequestHeader("x-ms-sequence-number-action", ExtraBuffer.GetText());
				if (sequenceNumberAction >= 2)
				{
					AddRequestHeaderLong("x-ms-blob-sequence-number", newSequenceNumber);
				}
			}
			await this.SendCommandAsync(url.GetText(), 5, "");
		}

		internal async Task GetBlobPropertiesAsync(string blobName, string snapshotId, RequestContext blob)
		{
			TextBuffer2 url = new TextBuffer2();
			BuildResourceUrl(container.GetText(), blobName, url);
			AddHeaderIfValue("snapshot", snapshotId);
			await this.SendCommandAsync(url.GetText(), 3, "");
			// Runs only after the response has arrived, copying its properties into the caller's
			// blob object.
			ReadBlobProperties(blobName, snapshotId, blob);
		}

		internal async Task ParseContainerAclAsync()
		{
			// If there is no SignedIdentifiers root, the list is left unchanged. Otherwise entries
			// are appended without clearing earlier ones.
			if (await SelectNodeAsync("/SignedIdentifiers"))
			{
				int count = this.GetNodeCount();
				// Node indexes are 1-based, so the loop runs from 1 to count inclusive.
				for (int index = 1; index <= count; index++)
				{
					TextBundle identifier = new TextBundle();
					// The Id is read without a presence check, while Expiry, Permission and Start
					// are set only when their nodes exist.
					SelectNode("/SignedIdentifiers", index, "/Id");
					identifier.SetSecond(this.GetNodeText());
					if (await SelectNodeAsync("/SignedIdentifiers", index, "/AccessPolicy/Expiry"))
					{
						identifier.SetFirst(this.GetNodeText());
					}
					if (await SelectNodeAsync("/SignedIdentifiers", index, "/AccessPolicy/Permission"))
					{
						identifier.SetThird(this.GetNodeText());
					}
					if (await SelectNodeAsync("/SignedIdentifiers", index, "/AccessPolicy/Start"))
					{
						identifier.SetFourth(this.GetNodeText());
					}
					signedIdentifiers.Add(identifier);
				}
			}
		}
	}
}
