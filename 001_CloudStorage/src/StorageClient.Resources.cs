using System;
using System.Threading.Tasks;

namespace CloudStorage
{
    // Implementation of the cloud resource inquiry, listing, lock,
    // modification and custom request methods
    internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient
    {
        public async Task GetMetadataAsync(string resourceId, string scope, string schema)
        {
            // ResourceId argument must be specified and non NULL...
            ValidateParameter("ResourceId", resourceId, true, true, false);

            // Value for Scope and Schema must either be both set or
            // both empty...
            if ((GetLength(scope) > 0 && GetLength(schema) == 0) || (GetLength(scope) == 0 && GetLength(schema) > 0))
                throw new ApiException(202, "Scope and Schema must be specified together or not at all when calling this method.");

            // We also need to know whether a non-standard Schema is passed...
            bool useStandardSchema = (GetLength(scope) == 0);

            // Create a section to hold our request URL for making an HTTP request...
            TextBuffer2 requestPath = new TextBuffer2();

            // Set parts of the path...
            AppendResourcePath("/metadata", resourceId, requestPath);

            // Because of the check above, a non-standard schema means both Scope and Schema are
            // non-empty, so neither segment is appended empty.
            if (!useStandardSchema)
            {
                requestPath.AppendFormat("/%s/%s", new object[] { scope, schema });
            }

            // If this request throws, the clear below is not reached and the items from the
            // previous call remain.
            await SendRequestAsync(requestPath.ToText()
                , 1
                , ""
                );

            // Clear the metadata items...
            metadataItems.Clear();

            // If standard schema is used, then we need to parse all
            // entries of the response...
            if (useStandardSchema)
            {
                // A standard schema yields a set of entries, while a named scope and schema yields
                // a single entry read at "/json".
                ReadEntriesMetadata();
            }
            else  // Otherwise, read the single entry...
            {
                ReadEntryMetadata("/json");
            }
        }

        public async Task ListResourcesAsync(string fileId)
        {
            // "trash" is matched before ValidateParameter runs, so the literal goes straight to
            // the trash listing and is never checked as a resource id.
            if (CompareText("trash", fileId) == 0)
            {
                await ReadMetadataAsync(2, "d:trash");
            }
            else
            {
                ValidateParameter("ResourceId", fileId, false, true, true);

                // A null or empty id falls back to "d:0". The same fallback is used by
                // ChangeFolderAsync and CopyItemAsync.
                await ReadMetadataAsync(0, (GetLength(fileId) > 0) ? fileId : "d:0");
            }
        }

        public async Task ListFileVersionsAsync(string fileId)
        {
            ValidateParameter("FileId", fileId, true, false, false);

            await ReadMetadataAsync(3, fileId);
        }

        public async Task ListItemsAsync(string resourceId)
        {
            await ReadMetadataAsync(1, resourceId);
        }

        public async Task ResumeListingAsync()
        {
            RequireValue(sessionEndpointsStatus.ToText(), "ResumeURL must be set before calling this method.");

            skipQueryParameters = true;

            await SendRequestAsync(sessionEndpointsStatus.ToText(), 1, "");

            ReadSessionInfo();
        }

        public async Task ChangeFolderAsync(string resourceId)
        {
            ValidateParameter("ResourceId", resourceId, true, true, true);

            // An empty resourceId passes validation here and is replaced by "d:0".
            await SetFolderAsync((GetLength(resourceId) > 0) ? resourceId : "d:0", true);
        }

        // Creates or updates file lock
        public async Task LockFileAsync(string fileId, string expiresAt, bool preventDownload)
        {
            // FileId must be specified and non NULL...
            ValidateParameter("FileId", fileId, true, false, false);

            // Create a section to hold our request for making an HTTP request...
            TextBuffer2 requestPath = new TextBuffer2();

            // Set parts of the path...
            AppendResourcePath("", fileId, requestPath);

            // Create a request body to be converted to JSON...
            ResetJsonWriter();
            // The body nests one object inside another:
            // {"lock":{"type":"lock","expires_at":...,"is_download_prevented":...}}. The two
            // WriteEndObjectAsync calls below close the inner and then the outer object, so
            // dropping either leaves the JSON unbalanced.
            await jsonWriter.WriteStartObjectAsync();
            await jsonWriter.WritePropertyNameAsync("lock");
            await jsonWriter.WriteStartObjectAsync();

            // The type contains the value equal to "lock"...
            await WriteStringPropertyAsync("type", "lock");

            await WriteValuePropertyAsync("expires_at", expiresAt, 2);

            // Attach the value to the JSON...
            await WriteBoolPropertyAsync("is_download_prevented", preventDownload);

            await jsonWriter.WriteEndObjectAsync();
            await jsonWriter.WriteEndObjectAsync();

            await SendRequestAsync(requestPath.ToText(), 5, jsonWriter.GetText());
        }

        // Removes file lock
        public async Task UnlockFileAsync(string fileId)
        {
            // FileId must be specified and non NULL...
            ValidateParameter("FileId", fileId, true, false, false);

            // Create a section to hold our request for making an HTTP request...
            TextBuffer2 request = new TextBuffer2();

            // Set parts of the path...
            AppendResourcePath("", fileId, request);

            // The same method code as locking is used here. Setting "lock" to null in the body is
            // what distinguishes unlocking.
            await SendRequestAsync(request.ToText(), 5, "{\"lock\":null}");
        }

        public async Task CopyItemAsync(string resourceId, string parentId, string name)
        {
            // ResourceId argument must be specified and non NULL...
            ValidateParameter("ResourceId", resourceId, true, true, false);

            // Parent folder/directory argument...
            ValidateParameter("ParentId", parentId, false, true, true);

            FileRequestOptions request = new FileRequestOptions();
            request.SetResourceId(resourceId);
            // The resource type is derived from the id form: 0 when IsFileId accepts it, otherwise
            // 1.
            request.SetResourceType(IsFileId(resourceId) ? 0 : 1);
            request.SetParentId((GetLength(parentId) > 0) ? parentId : "d:0");
            request.SetName(name);

            await ApplyResourceAsync(request, true);
        }

        public async Task MoveItemAsync(string resourceId, string parentId, string name)
        {
            // ResourceId argument must be specified and non NULL...
            ValidateParameter("ResourceId", resourceId, true, true, false);

            // Parent folder/directory argument...
            ValidateParameter("ParentId", parentId, false, true, true);

            // Create a section to hold our request for making an HTTP request...
            TextBuffer2 request = new TextBuffer2();

            // Set parts of the path...
            AppendResourcePath("", resourceId, request);

            // Create a request body to be converted to JSON...
            ResetJsonWriter();
            await jsonWriter.WriteStartObjectAsync();

            await WriteValuePropertyAsync("name", name, 2);

            // The parent object is written only when a parent id is given. With neither name nor
            // parent, the body stays "{}".
            if (GetLength(parentId) > 0)
            {
                await jsonWriter.WritePropertyNameAsync("parent");
                await jsonWriter.WriteStartObjectAsync();
                // The request path takes the id as given, but the body gets it through
                // StripResourcePrefix.
                await WriteStringPropertyAsync("id", StripResourcePrefix(parentId));
                await jsonWriter.WriteEndObjectAsync();
            }

            await jsonWriter.WriteEndObjectAsync();

            // Send an empty body if no changes were made to the resource...
            if (CompareValues("{}", jsonWriter.GetText()) == 0)
            {
                // The writer must be reset before the send below reads jsonWriter.GetText().
                ResetJsonWriter();
                isAuthorized = true;
            }

            await SendRequestAsync(request.ToText()
                , 2
                , jsonWriter.GetText()
                );
        }

        // Promotes the specified version of a file to be the current one
        public async Task RestoreFileAsync(string fileId, string versionId)
        {
            // FileId must be specified and non NULL...
            ValidateParameter("FileId", fileId, true, false, false);

            // VersionId must be specified and non NULL...
            RequireValue(versionId, "VersionId must be specified when calling this method.");

            // Create a section to hold our request for making an HTTP request...
            TextBuffer2 currentRequest = new TextBuffer2();

            // Create JSON section...
            TextBuffer2 bodyRequest = new TextBuffer2();

            // Set parts of the path...
            AppendResourcePath("/versions/current", fileId, currentRequest);

            // Setting versionId information...
            bodyRequest.Format("{\"type\":\"file_version\",\"id\":\"%s\"}", new object[] { versionId });

            await SendRequestAsync(currentRequest.ToText(), 2, bodyRequest.ToText());
        }

        // Sends a custom HTTP request to the server
        public async Task SendCustomRequestAsync(string httpMethod
                , string requestPath
                , string body
                )
        {
            // Unparsed method names fall back to code 1. Only the five codes listed below are let
            // through.
            int methodCode = ParseHttpMethod(httpMethod, 1);

            if (methodCode != 1 && methodCode != 3 && methodCode != 2 && methodCode != 5 && methodCode != 6)
                throw new ApiException(202, "HttpMethod must be GET, HEAD, POST, PUT, or DELETE.");

            // This check must come before the requestPath[0] read below, which would throw on an
            // empty string.
            if (GetLength(requestPath) == 0)
                throw new ApiException(202, "RequestPath must not be empty.");

            TextBuffer2 urlRequest = new TextBuffer2();
            urlRequest.Assign("https://api.box.com/2.0");

            // No separator '/' is needed if the path already starts with one...
            if (requestPath[0] != '/')
            {
                urlRequest.AppendChar('/');
            }
            urlRequest.Append(requestPath);

            if (GetLength(body) == 0)
            {
                isAuthorized = true;
            }

            // This prepares the transfer directly instead of going through SendRequestAsync,
            // because the URL is built in full here.
            PrepareRequest(false, -1L, false);

            await TransferAsync(urlRequest.ToText()
                , methodCode
                , body
                , false
                );

            await ReadResponseAsync(thumbnailBytes, false);

            // Report any returned error...
            if (HasErrorResponse())
            {
                TextBuffer2 headerRequest = new TextBuffer2();
                BuildErrorMessage(headerRequest);
                await ReportErrorAsync(headerRequest);
            }
        }
    }
}
