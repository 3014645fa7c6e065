/*
 * Builds and sends the client's metadata, item-lookup and ranged-download requests through the
 * shared jsonWriter, JSON selection and header state that the rest of the client keeps.
 * MetadataGetAsync fills in a default scope and template and hands off to MetadataUpdateAsync.
 * MetadataUpdateAsync walks metadataItems, writes each item as a JSON Patch operation through
 * ApplyPatchAsync or as a name/value pair through WriteItemValueAsync, sends the body and then
 * resets the sent items' state. The content type and extra headers are changed for a single
 * request and restored in finally blocks, so they are reset even when the request throws.
 */
namespace CloudStorage
{
	using System;
	using System.Threading.Tasks;

	internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient
	{
		internal async Task MetadataGetAsync(string resourceId, string scope, string template)
		{
			CheckValidResourceId("ResourceId", resourceId, true, true, false);

			// An empty scope or template falls back to global/properties, which
			// MetadataUpdateAsync treats as the case that skips value-type checks, and the patch
			// form is always used.
			await MetadataUpdateAsync(resourceId,
				StringLength(scope) > 0 ? scope : "global",
				StringLength(template) > 0 ? template : "properties",
				true);
		}

		internal async Task ReadResourceAsync(string resourceId)
		{
			CheckValidResourceId("ResourceId", resourceId, true, true, true);

			// An empty resource id is looked up as "d:0", and a missing item raises ApiException
			// 604 before anything is loaded.
			FileRequestOptions item = FindItem(StringLength(resourceId) > 0 ? resourceId : "d:0");
			if (item == null)
			{
				TextBuffer2 error = new TextBuffer2();
				error.MakeString("Could not find an item in the Resource");
				error.Append("s collection property");
				error.Append(" with the specified resource Id.");
				throw new ApiException(604, error.AsString());
			}

			await LoadItemAsync(item, false);

			// only files carry the extra download details
			if (item.GetResourceType() != 0)
			{
				return;
			}

			// For type 0 only, the JSON under /json is read into a fresh body, which is then sent
			// as a second item request.
			FileRequestOptions body = new FileRequestOptions();
			await ReadJsonIntoAsync("/json", body);
			await SendItemRequestAsync(body, true);
		}

		internal async Task<string> GetFileIdAsync(string fileName, string parentId)
		{
			CheckNotEmpty(fileName, "FileName must be specified when calling this method.");
			CheckValidResourceId("ParentId", parentId, false, true, true);

			FileRequestOptions body = new FileRequestOptions();
			body.SetName(fileName);
			// Without a parent id the request goes to "d:0", and the file id is read from this
			// request's response.
			body.SetParentId(StringLength(parentId) > 0 ? parentId : "d:0");

			await SendItemRequestAsync(body, false);

			string fileId = await ReadFileIdAsync(true);
			return fileId;
		}

		internal async Task ApplyPatchAsync(ItemFilter item, bool recursive)
		{
			TextBuffer2 message = new TextBuffer2();

			await jsonWriter.BeginObjectAsync();

			GetOperationName(item.GetOperation(), message);
			await WritePropertyAsync("op", message.AsString());

			// Both path and from are written as "/" followed by the escaped value.
			message.MakeString("/");
			message.Append(EscapeJsonPointer(item.GetPath()));
			await WritePropertyAsync("path", message.AsString());

			int operationKind = item.GetOperation();
			// Operations 1, 2 and 6 carry a value, and 3 and 4 carry a from pointer; any other
			// operation is written with op and path only.
			switch (operationKind)
			{
				case 1:
				case 2:
				case 6:
					await jsonWriter.WriteNameAsync("value");
					await WriteItemValueAsync(item, recursive);
					break;
				case 3:
				case 4:
					message.MakeString("/");
					message.Append(EscapeJsonPointer(item.GetFrom()));
					await WritePropertyAsync("from", message.AsString());
					break;
			}

			await jsonWriter.EndObjectAsync();
		}

		internal async Task WriteItemValueAsync(ItemFilter item, bool skipCheck)
		{
			// With checks on, a type-2 value is split on commas, so "4,7" is written as a
			// two-element array; MetadataUpdateAsync turns checks off for global/properties.
			if (!skipCheck && item.GetValueType() == 2)
			{
				StringList2 idList = new StringList2();
				ParseValues(item.GetValue(), ",", idList);
				await WriteArrayAsync("", idList, 2);
			}
			else
			{
				// 3 is passed only for type-1 values when checks apply, and every other case
				// passes 2.
				int depth = !skipCheck && item.GetValueType() == 1 ? 3 : 2;
				await jsonWriter.WriteValueAsync(item.GetValue(), depth);
			}
		}

		internal async Task UpdatePagingAsync(TextBuffer2 message)
		{
			message.Clear();

			// Paging needs total_count, limit and an integer offset; if any is missing, the
			// message stays empty after the Clear.
			bool hasTotal = await HasJsonValueAsync("/json/total_count");
			if (hasTotal)
			{
				hasTotal = await HasJsonValueAsync("/json/limit");
			}

			bool hasLimit = hasTotal;
			if (hasLimit)
			{
				hasLimit = await HasJsonIntegerAsync("/json/offset");
			}

			if (hasLimit)
			{
				// This read comes before any SelectJsonPath call, so it uses the selection that
				// the offset check left. Example: offset 100, limit 50 and total_count 300 give
				// 150, but offset 250 gives 300, which is not below the total, so nothing is
				// written.
				int limit = GetJsonInt();
				SelectJsonPath("/json/limit");
				limit += GetJsonInt();
				SelectJsonPath("/json/total_count");
				if (limit > 0 && limit < GetJsonInt())
				{
					message.AppendInt(limit);
				}
			}
		}

		internal async Task MetadataUpdateAsync(string resourceId, string scope, string template, bool isJson)
		{
			TextBuffer2 message = new TextBuffer2();
			// isProperties is passed on as skipCheck, so the values of global/properties bypass
			// value-type handling.
			bool isProperties = CompareText("global", scope) == 0 && CompareText("properties", template) == 0;

			BuildUrl("/metadata", resourceId, message);
			message.AppendFormat("/%s/%s", new object[] { scope, template });
			PrepareRequest();

			IndexList indices = new IndexList();

			if (isJson)
			{
				await jsonWriter.BeginArrayAsync();
			}
			else
			{
				await jsonWriter.BeginObjectAsync();
			}

			// The itemIds entries serve as indices into metadataItems, because they are stored in
			// indices and later used to index that list.
			if (isJson && itemIds.Length() > 0)
			{
				StringList2 idList = new StringList2();
				ParseValues(itemIds.AsString(), ",", idList);

				for (int fileIndex = 0; fileIndex < idList.Count(); fileIndex++)
				{
					int fileId = idList.GetInt(fileIndex);
					ItemFilter item = GetMetadataItem(fileId, resourceId, scope, template, true);
					if (item != null)
					{
						await ApplyPatchAsync(item, isProperties);
						indices.Add(fileId);
					}
				}
			}
			else
			{
				for (int itemIndex = 0; itemIndex < metadataItems.Count; itemIndex++)
				{
					ItemFilter currentItem = GetMetadataItem(itemIndex, resourceId, scope, template, isJson);
					if (currentItem == null)
					{
						continue;
					}

					if (isJson)
					{
						await ApplyPatchAsync(currentItem, isProperties);
					}
					else
					{
						await jsonWriter.WriteNameAsync(currentItem.GetPath());
						await WriteItemValueAsync(currentItem, isProperties);
					}
					indices.Add(itemIndex);
				}
			}

			if (isJson)
			{
				await jsonWriter.EndArrayAsync();
			}
			else
			{
				await jsonWriter.EndObjectAsync();
			}

			// A patch array with no operations raises ApiException 701 before anything is sent.
			if (CompareText("[]", jsonWriter.GetText()) == 0)
			{
				throw new ApiException(701, "No valid metadata item modification operations to send.");
			}

			TextBuffer2 patchBody = new TextBuffer2();
			// The current content type is saved so that the finally block can restore it after the
			// patch content type is set.
			patchBody.MakeString(GetContentType());
			try
			{
				if (isJson)
				{
					SetContentType("application/json-patch+json");
				}

				await SendCommandAsync(message.AsString(), isJson ? 5 : 2, jsonWriter.GetText());

				// Items are reset to state 0 only after SendCommandAsync returns, so if it throws
				// their states stay as they were.
				for (int patchIndex = 0; patchIndex < indices.Count(); patchIndex++)
				{
					((ItemFilter)metadataItems[indices.Get(patchIndex)]).SetState(0);
				}
			}
			finally
			{
				SetContentType(patchBody.AsString());
			}
		}

		internal async Task DownloadRangeAsync(string url, bool resume, long length)
		{
			TextBuffer2 requestHeaders = new TextBuffer2();
			TextBuffer2 headerBuffer = new TextBuffer2();
			headerBuffer.MakeString(GetOtherHeaders());

			try
			{
				ResumeIfNeeded(resume);
				// A start byte above zero adds an open-ended range: 1024 gives "Range:
				// bytes=1024-", placed after a CRLF if the existing headers lack one.
				if (StartByte > 0L)
				{
					requestHeaders.MakeString(GetOtherHeaders());
					if (requestHeaders.Length() > 0 && !requestHeaders.EndsWith("\r\n"))
					{
						requestHeaders.Append("\r\n");
					}
					requestHeaders.Append("Range: bytes=");
					requestHeaders.AppendNumber(StartByte);
					requestHeaders.Append("-\r\n");
					SetOtherHeaders(requestHeaders.AsString());
				}

				isDownload = true;
				BeginTransferAt(resume, length);
				await SendRequestAsync2(url, 1, "", false);
			}
			finally
			{
				// The header buffer holds the other headers as they were before the request, so
				// this restores their earlier value.
				SetOtherHeaders(headerBuffer.AsString());
				FinishTransfer();
			}

			// This runs only after the headers are restored and the transfer has finished, and it
			// is skipped when the request throws.
			await StartUploadAsync(transferStream, resume);
		}
	}
}
