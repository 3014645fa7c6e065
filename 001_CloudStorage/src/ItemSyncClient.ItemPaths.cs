/*
 * Fills item and contact records field by field, walks OData-style lists, and drives uploads. The
 * list walkers share one pattern: clear a shared collection, read the list's "odata.count", then
 * pass each element's 1-based path to a per-element handler. CountPartialResultsAsync instead
 * counts a "/json/Results" page and moves the shared searchSkip offset. RunSyncAsync runs an
 * upload, which may first go through an encrypted temporary file. It then resets the shared upload
 * state (chunk, hashes, sizes, flags) so the next transfer starts clean. UpdateChunkProgressAsync
 * sends one chunk and advances StartByte.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using System.Security;

namespace CloudStorage {
	internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient {
		#region Methods (2) 

			// Public Methods (2) 

		public async Task LoadItemPropertiesAsync(string ItemId, ItemDetailWriter Record)
		{
			// Each setter runs only when the awaited check for that field name returns true, so
			// absent fields leave the record untouched rather than writing empty values.
			if (await t(ItemId, "CreatorFirstName")) Record.SetCreatorFirstName(GetResponseText());
			if (await t(ItemId, "CreatorLastName")) Record.SetCreatorLastName(GetResponseText());
			if (await t(ItemId, "CreationDate")) Record.SetCreationDate(GetResponseText());
			if (await t(ItemId, "ItemID")) Record.SetId(GetResponseText());
			if (await t(ItemId, "DisplayName")) Record.SetName(GetResponseText());
			if (await t(ItemId, "Path")) Record.SetPath(GetResponseText());
			if (await t(ItemId, "ItemType")) Record.SetItemType(py(GetResponseText()));
			// Size is read as a long rather than as text, unlike the other fields.
			if (await t(ItemId, "Size")) Record.SetSize(GetResponseLong());
			if (await t(ItemId, "ParentID")) Record.SetParentId(GetResponseText());
		}

		public async Task LoadContactPropertiesAsync(string ItemId, ContactFieldSink Record)
		{
			if (await t(ItemId, "Id")) Record.SetId(GetResponseText());
			if (await t(ItemId, "FirstName")) Record.SetFirstName(GetResponseText());
			if (await t(ItemId, "LastName")) Record.SetLastName(GetResponseText());
			if (await t(ItemId, "Company")) Record.SetCompany(GetResponseText());
			if (await t(ItemId, "Email")) Record.SetEmail(GetResponseText());
			if (await t(ItemId, "CreatedDate")) Record.SetCreationDate(GetResponseText());
		}
		
		#endregion Methods 
		#region Methods (2) 

			// Public Methods (2) 

		public async Task AccumulateItemPathsAsync(string Path)
		{
			TextBuffer2 pathBuilder;
			int index;
 
			// The shared links collection is emptied first so repeated calls do not accumulate
			// entries from earlier lists.
			links.Clear();
			pathBuilder = new TextBuffer2();
			TextBuffer2 countBuffer = new TextBuffer2();

			await ReadJoinedPathAsync(Path, "odata.count", countBuffer);

			// Element indices in these paths are 1-based, so index 0 yields "value/[1]/"; with
			// Path "/json/" the first element path is "/json/value/[1]/". The suffix is appended
			// directly, so Path supplies its own trailing separator.
			for (index = 0; index < countBuffer.ToLong(); ++index)
			{
				pathBuilder.Set(Path);
				pathBuilder.Append("value/[");
				pathBuilder.AppendInt(index + 1);
				pathBuilder.Append("]/");
				await m(pathBuilder.GetText(), true);
			}
		}

		public async Task CollectItemPathsAsync(string Path)
		{
			int index;
			TextBuffer2 pathBuilder;

			items.Clear();
			pathBuilder = new TextBuffer2();
			TextBuffer2 countBuffer = new TextBuffer2();

			await ReadJoinedPathAsync(Path, "odata.count", countBuffer);

			for (index = 0; index < countBuffer.ToLong(); ++index)
			{
				pathBuilder.Set(Path);
				pathBuilder.Append("value/[");
				pathBuilder.AppendInt(index + 1);
				pathBuilder.Append("]/");
				await pW(pathBuilder.GetText());
			}
		}

		#endregion
		#region Methods (3) 

			// Private Methods (3) 

		async Task CountPartialResultsAsync()
		{
			int index;
			int resultCount;
			TextBuffer2 pathBuilder;

			items.Clear();
			pathBuilder = new TextBuffer2();

			// this is the number of items in the result page
			SelectPath("/json/Results");
			// The page size comes from the child count of Results, not from an odata.count value.
			resultCount = GetChildCount();

			// advance the search offset while partial results remain, otherwise reset it
			SelectPath("/json/PartialResults");
			if (IsSelectedTrue())
			{
				// For example, searchSkip 20 with a page of 10 results becomes 30, so the next
				// request skips what was already returned.
				searchSkip = searchSkip + resultCount;
			}
			else
			{
				searchSkip = 0;
			}

			// iterate over the items in the result page
			for (index = 0; index < resultCount; ++index)
			{
				// build the path of the current result item and process it
				pathBuilder.Set("/json/");
				pathBuilder.Append("Results/[");
				pathBuilder.AppendInt(index + 1);
				pathBuilder.Append("]/");
				await pI(pathBuilder.GetText());
			}
		}

		async Task PageItemPathsAsync(string Path)
		{
			TextBuffer2 pathBuilder;
			int index;

			// Same walk as AccumulateItemPathsAsync, but it clears userList and hands each element
			// to pU.
			userList.Clear();
			pathBuilder = new TextBuffer2();
			TextBuffer2 countBuffer = new TextBuffer2();

			await ReadJoinedPathAsync(Path, "odata.count", countBuffer);

			for (index = 0; index < countBuffer.ToLong(); ++index)
			{
				pathBuilder.Set(Path);
				pathBuilder.Append("value/[");
				pathBuilder.AppendInt(index + 1);
				pathBuilder.Append("]/");
				await pU(pathBuilder.GetText());
			}
		}

		async Task BatchItemPathsAsync(string Path)
		{
			TextBuffer2 pathBuilder;
			int index;

			esv.Clear();
			pathBuilder = new TextBuffer2();
			TextBuffer2 countBuffer = new TextBuffer2();

			await ReadJoinedPathAsync(Path, "odata.count", countBuffer);

			for (index = 0; index < countBuffer.ToLong(); ++index)
			{
				pathBuilder.Set(Path);
				pathBuilder.Append("value/[");
				pathBuilder.AppendInt(index + 1);
				pathBuilder.Append("]/");
				await pA(pathBuilder.GetText());
			}
		}
		#endregion Methods 
		#region Methods (2) 

			// Private Methods (2) 

		async Task RunSyncAsync()
		{
			bool flushed;
			bool hasPendingData;

			// Auto-close with StartByte above zero means a transfer is being resumed, so the
			// existing temporary file is reused instead of regenerated.
			hasPendingData = AutoCloseFlag && StartByte > 0;
			fileSize = GetUploadSize(bodyBuffer);

			flushed = false;
			if (fileSize > 0 && IsEncryptionConfigured())
			{
				// prepare the temporary file unless a transfer is being resumed
				if (!hasPendingData)
				{
					GenerateTempPath(encryptedPath);

					await ProcessFileAsync(encryptedPath.GetText(), true, bodyBuffer, UploadStream);
				}
				flushed = true;

				// use the size of the temporary file
				fileSize = GetFileSize(encryptedPath.GetText());
			}

			ClearLogs();

			LogRequestResponse = true;
			try
			{
				// Command 7 is issued only at the start of a transfer; resumed transfers skip it.
				if (StartByte == 0)
				{
					await ExecuteCommandAsync(7);
				}

				if (AutoCloseFlag)
				{
					// The whole-file hash is computed only if it has not been filled already, such
					// as by an earlier partial run.
					if (fileHash.Length() == 0)
						L(null, encryptedPath.GetText(), fileHash);
					await TransferFileAsync(fileSize, bodyBuffer, encryptedPath.GetText());
				}
				else
				{
					await ExecuteCommandAsync(8);
				}
			}
			finally
			{
				// The finally block always turns request/response logging back off, even when a
				// command throws.
				if (!AutoCloseFlag) EndProgress();
				LogRequestResponse = false;        
			}  

			// remove the temporary file if one was used
			if (flushed)
			{
				// The temporary file is deleted only when one was created or reused above.
				DeleteFileQuietly(encryptedPath.GetText());
				encryptedPath.Clear();
			}

			ResetRequestState();

			chunk.Reset();
			chunkHash.Clear();
			fileHash.Clear();

			uploadFinished = false;

			fileSize = 0;
		}

		async Task UpdateChunkProgressAsync(ByteBuffer2 Chunk, long TotalLength)
		{
			// For example, StartByte 8192 with FragmentBufferSize 4096 gives chunk index 2.
			chunkIndex = (int)(StartByte / FragmentBufferSize);
			// With TotalLength 10000 and StartByte 8192, 1808 bytes remain, which is no more than
			// 4096, so this chunk is marked as the last.
			if (TotalLength - StartByte <= FragmentBufferSize)
			{
				uploadFinished = true;
			}
			L(Chunk, "", chunkHash);
			chunk.Load(Chunk.GetBytes());
			await ExecuteCommandAsync(8);
			// StartByte advances only after command 8 completes, so the next call computes the
			// following chunk index.
			StartByte += Chunk.GetLength();
		}
		#endregion Methods 
	}
}
