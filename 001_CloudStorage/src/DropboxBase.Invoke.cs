/*
 * Builds and sends requests to the Dropbox HTTP API for listing shared links, copying, restoring a
 * revision, revoking a shared link, creating a folder and sending a caller-chosen request. Most
 * runners first check their arguments through ValidateResource, which fills a TextBuffer2 with the
 * value to send. The JSON body runs through the shared jsonWriter after ResetRequest, and the send
 * goes through SendCommandAsync or SendRequestAsync2. Values are then read back from the response
 * with SelectPath and ReadText. The sharedLinksCursor and skipContentType fields carry state
 * between the request setup and the send.
 */
namespace CloudStorage {
    using System;
    using System.Threading.Tasks;

    ///<slimdocExclude>
    internal partial class DropboxFolderLister {

        ///<slimdocExclude>
        private async Task PendingResourceStateMachine(string Path) {
            TextBuffer2 paramsBuilder = new TextBuffer2();
            this.ValidateResource("Resource", Path, true, true, true, false, true, paramsBuilder);

            this.ResetRequest();

            // A stored cursor takes priority over the path, so a call made while a cursor is held
            // fetches the next page instead of starting over.
            if ((this.sharedLinksCursor.GetLength() > 0))
            {
                await this.jsonWriter.WriteStartObjectAsync();
                await this.WriteStringAsync("cursor", this.sharedLinksCursor.GetText());
                await this.jsonWriter.WriteEndObjectAsync();
            }
            else if ((paramsBuilder.GetLength() > 0))
            {
                await this.jsonWriter.WriteStartObjectAsync();
                await this.WriteStringAsync("path", paramsBuilder.GetText());
                await this.jsonWriter.WriteEndObjectAsync();
            }
            else
            {
                // With neither a cursor nor a path, no JSON object is written and the content type
                // is skipped.
                this.skipContentType = true;
            }
            await this.SendCommandAsync("https://api.dropboxapi.com/2/sharing/list_shared_links", 2, this.jsonWriter.ToJson());
            // The cursor still holds the value used for this request, because it is only replaced
            // at the end. Earlier results are kept only when AccumulatePages is on and this was a
            // continuation call; otherwise the list restarts.
            if (!((this.AccumulatePages && (this.sharedLinksCursor.GetLength() != 0))))
            {
                this.sharedLinks.Clear();
            }
            await this.ParseSharedLinksAsync();

            // The && stops ReadBool from running when has_more is absent from the response.
            bool IsShared = (await this.SelectPathAsync("/json/has_more") && this.ReadBool());

            if (IsShared)
            {
                IsShared = await this.SelectPathAsync("/json/cursor");
            }

            // An empty marker when there are no more pages sends the next call back to the path
            // branch above.
            this.SetSharedLinksMarker((IsShared ? this.ReadText() : ""));
        }

        ///<slimdocExclude>
        private async Task CopyResourceRunner(string FromPath, string ToPath) {
            TextBuffer2 fromBuilder = new TextBuffer2();
            TextBuffer2 toBuilder = new TextBuffer2();
            this.ValidateResource("FromResource", FromPath, true, false, true, false, false, fromBuilder);
            this.ValidateResource("ToResourcePath", ToPath, true, true, this.autoRename, false, false, toBuilder);

            await this.MoveOrCopyAsync(fromBuilder.GetText(), toBuilder.GetText(), false);
        }

        ///<slimdocExclude>
        private async Task<string> RevisionLookupRunner(string Revision, string Path) {
            TextBuffer2 idBuilder = new TextBuffer2();
            TextBuffer2 pathBuilder = new TextBuffer2();
            this.ValidateResource("Revision", Revision, false, false, false, true, false, idBuilder);
            this.ValidateResource("ToResourcePath", Path, true, false, false, false, false, pathBuilder);

            // The revision text is normalized before it is written into the request.
            idBuilder.Normalize(4);

            this.ResetRequest();
            await this.jsonWriter.WriteStartObjectAsync();
            await this.WriteStringAsync("rev", idBuilder.GetText());
            await this.WriteStringAsync("path", pathBuilder.GetText());
            await this.jsonWriter.WriteEndObjectAsync();

            await this.SendCommandAsync("https://api.dropboxapi.com/2/files/restore", 2, this.jsonWriter.ToJson());
            // The restored entry's id is read from the response and returned.
            this.SelectPath("/json/id");
            return this.ReadText();
        }

        ///<slimdocExclude>
        private async Task RevokeSharedLinkRunner(string Url) {
            this.CheckNotEmpty(Url, "Invalid value provided for SharedLink.");

            this.ResetRequest();
            await this.jsonWriter.WriteStartObjectAsync();
            await this.WriteStringAsync("url", Url);
            await this.jsonWriter.WriteEndObjectAsync();

            await this.SendRequestAsync2("https://api.dropboxapi.com/2/sharing/revoke_shared_link", 2, this.jsonWriter.ToJson(), false);
        }

        ///<slimdocExclude>
        private async Task CreateFolderRunner(string FolderPath, string Token) {
            TextBuffer2 resourceBuilder = new TextBuffer2();
            this.ValidateResource("FolderResource", FolderPath, true, true, true, false, true, resourceBuilder);

            await this.RunFolderOperationAsync(3, resourceBuilder.GetText(), Token);
        }

        ///<slimdocExclude>
        private async Task SendRequestRunner(string Method, string RequestPath, string AccessToken) {
            int httpMethod = 0;
            httpMethod = this.ParseHttpMethod(Method, 2);

            if (!((httpMethod == 1 || httpMethod == 2)))
            {
                throw new ApiException(202, "HttpMethod must be GET or POST.");
            }

            if (this.LengthOf(RequestPath) == 0)
            {
                throw new ApiException(202, "RequestPath must not be empty.");
            }

            TextBuffer2 urlBuilder = new TextBuffer2();
            urlBuilder.SetText("https://api.dropboxapi.com/2");
            // Indexing the first character is only reached after the empty check above. A path
            // such as "users/get" gets a '/' inserted after the base, while "/users/get" is
            // appended as is.
            if (!(RequestPath[0] == '/'))
            {
                urlBuilder.AppendChar('/');
            }
            urlBuilder.AppendText(RequestPath);

            if (this.LengthOf(AccessToken) == 0)
                this.skipContentType = true;

            this.BeginTransferCore(false, -1, false);
            await this.SendRequestAsync2(urlBuilder.GetText(), httpMethod, AccessToken, false);
            await this.StartUploadAsync(this.responseTarget, false);
            // A response body is read into a new buffer only when ShouldReadBody reports one.
            if (this.ShouldReadBody())
            {
                TextBuffer2 bodyBuilder = new TextBuffer2();
                this.ReadBodyText(bodyBuilder);
                await this.SendBodyAsync(bodyBuilder);
            }
        }
    }
}
