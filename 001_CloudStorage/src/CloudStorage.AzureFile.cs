/*
 * Wraps a FileShareService so each operation takes a single remote path. Each public method splits
 * the path with TransferBase.SplitPath into a directory part and a final name. It then sets the
 * base class's directory path and calls one base operation on that name. The base calls act on
 * whatever directory path was set just before them, so the set-then-call order inside each method
 * matters. Most methods reject an empty directory part with ApiException 604, and
 * CreateDirectoryAsync2 lists shares instead.
 */
using System;
using System.IO;
using System.Threading.Tasks;

namespace CloudStorage
{
    /// <summary>
    /// The cStorage class implements a Azure File storage service client.
    /// </summary>
    internal sealed class AzureFileStore : FileShareService
    {
        /// <summary>
        /// True only while ExistsAsync is awaiting its property lookup; it is reset after the
        /// lookup returns or throws ApiException.
        /// </summary>
        public bool IsFlagged;

        public AzureFileStore(object ab, object ad) : base(ab, ad)
        {
            this.IsFlagged = false;
        }

        /// <summary>
        /// Tests existence by probing: if GetFilePropertiesAsync completes, the item exists. Any
        /// ApiException counts as absent, while other exception types propagate to the caller.
        /// </summary>
        private async System.Threading.Tasks.Task<bool> ExistsAsync(string path)
        {
            bool exists = false;
            this.IsFlagged = true;
            try
            {
                await this.GetFilePropertiesAsync(path);
                exists = true;
            }
            catch (ApiException)
            {
            }
            this.IsFlagged = false;
            return exists;
        }

        /// <summary>
        /// Throws code 604 before SetDirectoryPath runs, so a rejected path leaves the previously
        /// set directory path unchanged.
        /// </summary>
        private void SetRemoteDirectory(TextBuffer2 directory)
        {
            if (directory.Length() == 0)
            {
                throw new ApiException(604, "RemotePath must be specified.");
            }
            this.SetDirectoryPath(directory.GetText());
        }

        /// <summary>
        /// Deletes the specified file from the server.
        /// </summary>
        /// <param name="path">Either an absolute path or path relative to the current remote folder of the file.</param>
        public async System.Threading.Tasks.Task SetAccountName(string path)
        {
            TextBuffer2 directory = new TextBuffer2();
            TextBuffer2 fileName = new TextBuffer2();
            TransferBase.SplitPath(path, directory, fileName, true);
            this.SetRemoteDirectory(directory);
            if (fileName.Length() == 0)
            {
                throw new ApiException(604, "Invalid file name.");
            }
            // Whatever the method's name, this deletes the file named by the last path segment,
            // inside the directory set above.
            await this.DeleteFileAsync(fileName.GetText());
        }

        /// <param name="path">Either an absolute path or path relative to the current remote folder of the file.</param>
        public async System.Threading.Tasks.Task CreateDirectoryAsync(string path)
        {
            TextBuffer2 directory = new TextBuffer2();
            TextBuffer2 fileName = new TextBuffer2();
            TransferBase.SplitPath(path, directory, fileName, true);
            this.SetRemoteDirectory(directory);
            if (fileName.Length() == 0)
            {
                throw new ApiException(604, "Invalid file name.");
            }
            // This passes the final name to DownloadFileAsync rather than creating anything.
            await this.DownloadFileAsync(fileName.GetText());
        }

        public async System.Threading.Tasks.Task CreateDirectoryAsync2(string path)
        {
            TextBuffer2 directory = new TextBuffer2();
            TextBuffer2 fileName = new TextBuffer2();
            TransferBase.SplitPath(path, directory, fileName, true);
            // An empty directory part means share level, so the loop calls ListSharesAsync
            // repeatedly while GetNextMarker yields a value whose GetLength is above zero.
            if (directory.Length() == 0)
            {
                do
                {
                    await this.ListSharesAsync();
                }
                while (GetLength(this.GetNextMarker()) > 0);
            }
            else
            {
                // The 604 guard is not needed here because this branch only runs when the
                // directory part is non-empty. Paging uses GetMarker rather than GetNextMarker.
                this.SetDirectoryPath(directory.GetText());
                do
                {
                    await this.ListDirectoryAsync(fileName.GetText());
                }
                while (GetLength(this.GetMarker()) > 0);
            }
        }

        public async System.Threading.Tasks.Task LoadNameAsync(string remotePath)
        {
            TextBuffer2 directory = new TextBuffer2();
            TextBuffer2 fileName = new TextBuffer2();
            TransferBase.SplitPath(remotePath, directory, fileName, true);
            this.SetRemoteDirectory(directory);
            // With no final name, the call goes to CreateShareAsync. The base. prefix below is
            // required because this class declares its own CreateDirectoryAsync(string), which a
            // plain call would reach instead.
            if (fileName.Length() == 0)
            {
                await this.CreateShareAsync();
            }
            else
            {
                await base.CreateDirectoryAsync(fileName.GetText());
            }
        }

        /// <param name="path">Either an absolute path or path relative to current folder path of the remote item.</param>
        public async System.Threading.Tasks.Task DeleteDirectoryAsync(string path)
        {
            TextBuffer2 directory = new TextBuffer2();
            TextBuffer2 fileName = new TextBuffer2();
            TransferBase.SplitPath(path, directory, fileName, true);
            this.SetRemoteDirectory(directory);
            // Same split as LoadNameAsync: no final name means DeleteShareAsync. The base. prefix
            // avoids calling this method itself again.
            if (fileName.Length() == 0)
            {
                await this.DeleteShareAsync();
            }
            else
            {
                await base.DeleteDirectoryAsync(fileName.GetText());
            }
        }

        public async System.Threading.Tasks.Task SetPrefix(string localFile)
        {
            TextBuffer2 directory = new TextBuffer2();
            TextBuffer2 fileName = new TextBuffer2();
            TransferBase.SplitPath(localFile, directory, fileName, true);
            this.SetRemoteDirectory(directory);
            if (fileName.Length() == 0)
            {
                throw new ApiException(604, "Cannot upload files to the root of an AzureFile account.");
            }
            // An existing item is deleted first when Overwrite is set; otherwise the method throws
            // 608 and RenameFileAsync is never reached.
            if (await this.ExistsAsync(fileName.GetText()))
            {
                if (this.Overwrite)
                {
                    await this.DeleteFileAsync(fileName.GetText());
                }
                else
                {
                    throw new ApiException(608, "Item with the same name already exists.");
                }
            }
            await this.RenameFileAsync(fileName.GetText());
        }
    }
}
