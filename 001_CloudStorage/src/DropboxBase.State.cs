/*
 * Runs the long-poll wait for folder changes and uploads a file. LongPollRunner needs
 * nextChangeMarker to be set already and swaps the client timeout in and out around its request.
 * UploadFileRunner works out the write mode from updateRevision, autoRename and Overwrite, then
 * returns the id from the upload response.
 */
namespace CloudStorage {
    using System;
    using System.Threading.Tasks;

    ///<slimdocExclude>
    internal partial class DropboxFolderLister {

        ///<slimdocExclude>
        private async Task<bool> LongPollRunner(int TimeoutSeconds) {
            if ((((TimeoutSeconds < 30) || (TimeoutSeconds > 480))))
            {
                throw new ApiException(202, "Timeout must be a value in the range 30-480 (inclusive).");
            }

            if ((this.nextChangeMarker.GetLength() == 0))
            {
                throw new ApiException(202, "NextChangeMarker must be populated before calling this method.");
            }

            this.ResetRequest();
            await this.jsonWriter.WriteStartObjectAsync();
            await this.WriteStringAsync("cursor", this.nextChangeMarker.GetText());
            await this.WriteIntAsync("timeout", TimeoutSeconds);
            await this.jsonWriter.WriteEndObjectAsync();

            bool changesAvailable = false;

            int savedTimeout = this.GetTimeout();
            try
            {
                // The client timeout is set to 90 seconds past the requested wait, so 480 becomes
                // 570 and the client keeps waiting while the server holds the request. The finally
                // block restores the saved value even if the send throws.
                this.SetTimeout((TimeoutSeconds + 90));
                this.skipAuthorization = true;
                await this.SendCommandAsync("https://notify.dropboxapi.com/2/files/list_folder/longpoll", 2, this.jsonWriter.ToJson());
                bool hasChanges = await this.SelectPathAsync("/json/changes");
                // The result is false when the changes field is missing as well as when it is
                // false.
                changesAvailable = (hasChanges && (this.ReadBool()));
            }
            finally
            {
                this.SetTimeout(savedTimeout);
            }

            return changesAvailable;
        }

        ///<slimdocExclude>
        private async Task<string> UploadFileRunner(string FileName) {
            TextBuffer2 modeBuilder = new TextBuffer2();

            // A non-empty updateRevision selects update whatever the other flags say. Overwrite is
            // chosen only when Overwrite is set and autoRename is off. For example, Overwrite plus
            // autoRename gives add.
            if (this.updateRevision.GetLength() > 0)
            {
                modeBuilder.SetText("update");
            }
            else if (!this.autoRename && this.Overwrite)
            {
                modeBuilder.SetText("overwrite");
            }
            else
            {
                modeBuilder.SetText("add");
            }

            TextBuffer2 resourceBuilder = new TextBuffer2();
            // The fifth argument is true for update and overwrite and false for add.
            this.ValidateResource("NewFileResource", FileName, true, true, !modeBuilder.IsEqual("add"), false, false, resourceBuilder);

            await this.UploadAsync(resourceBuilder.GetText(), modeBuilder.GetText());

            this.SelectPath("/json/id");
            return this.ReadText();
        }
    }
}
