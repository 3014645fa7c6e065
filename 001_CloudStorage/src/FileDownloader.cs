/*
 * Checks the download settings, joins the remote file and folder into one remote path, and hands
 * the download to the client chosen by serviceProvider. Each check throws ApiException before any
 * client is touched, so a rejected call reaches no client. Every branch first gives its client the
 * caller's output stream and then starts the download. Three branches also split the path into a
 * container and an object name, and set the container on the client before downloading.
 */
using System.Threading.Tasks;

namespace CloudStorage {
    internal sealed partial class FileDownloader : IConnectionSettings, IDownloadable, ICloudClient {
        public async Task DownloadAsync() {
            TextBuffer2 remotePath = new TextBuffer2();
            // A remote file name is required whatever the output target is.
            if (remoteFile.GetLength() == 0) throw new ApiException(604, "Please specify a remote file for download.");
            // The data needs somewhere to go: an in-memory buffer, a local file name or a caller
            // stream. The call throws only when all three are absent.
            if (!downloadToBuffer && localFile.GetSize() == 0 && downloadStream == null) throw new ApiException(611, "Please specify a local file for download");
            // A fresh download with startByte 0 will not replace an existing local file unless
            // overwrite is set. For example, startByte 0 with an existing localFile and overwrite
            // false throws 608.
            if (startByte == 0 && localFile.GetSize() > 0 && FileExists(localFile) && !overwrite) throw new ApiException(608, "LocalFile already exists and Overwrite is False.");
            // Resuming from a byte offset needs saved resume info, a resume token, a resume file,
            // or a local file already on disk to continue.
            if (startByte > 0 && resumeInfo.GetLength() == 0 && resumeToken.GetLength() == 0 && resumeFile.GetLength() == 0 && !FileExists(localFile)) throw new ApiException(611, "Local file does not exist and StartByte > 0.");

            // remotePath receives the combined path that every branch downloads from.
            CombinePath(remoteFile.GetValue(), remoteFolder.GetValue(), remotePath);
            // A serviceProvider value with no case here, such as 5, leaves the switch without
            // downloading and without throwing.
            switch (serviceProvider) {
                case 0: {
                    TextBuffer2 container = new TextBuffer2();
                    TextBuffer2 objectName = new TextBuffer2();
                    // downloadStream may be null here when a buffer or local file is the target,
                    // which the earlier check allows. It is set before DownloadFileAsync so the
                    // download uses it.
                    await service0Client.SetOutputStream(downloadStream);
                    // This provider addresses objects by container plus name. The container is
                    // checked before it is set on the client, and only the object name goes to the
                    // download call.
                    TransferBase.SplitPath(remotePath.GetValue(), container, objectName, true);
                    ValidateContainer(container);
                    service0Client.SetContainer(container.GetValue());
                    await service0Client.DownloadFileAsync(objectName.GetValue());
                    break;
                }
                case 1:
                    await service1Client.SetOutputStream(downloadStream);
                    await service1Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 2:
                    await service2Client.SetOutputStream(downloadStream);
                    await service2Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 3:
                    await service3Client.SetOutputStream(downloadStream);
                    await service3Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 4:
                    // The cast makes this call go to SetOutputStream as TransferBase declares it,
                    // not to a member of the same name on the client's own type.
                    await ((TransferBase)service4Client).SetOutputStream(downloadStream);
                    await service4Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 6:
                    await service6Client.SetOutputStream(downloadStream);
                    await service6Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 7: {
                    TextBuffer2 container = new TextBuffer2();
                    TextBuffer2 objectName = new TextBuffer2();
                    await service7Client.SetOutputStream(downloadStream);
                    // This uses the same container and object-name split and check as the first
                    // branch.
                    TransferBase.SplitPath(remotePath.GetValue(), container, objectName, true);
                    ValidateContainer(container);
                    service7Client.SetContainer(container.GetValue());
                    await service7Client.DownloadFileAsync(objectName.GetValue());
                    break;
                }
                case 8: {
                    TextBuffer2 container = new TextBuffer2();
                    TextBuffer2 objectName = new TextBuffer2();
                    await service8Client.SetOutputStream(downloadStream);
                    TransferBase.SplitPath(remotePath.GetValue(), container, objectName, true);
                    ValidateContainer(container);
                    service8Client.SetContainer(container.GetValue());
                    await service8Client.DownloadFileAsync(objectName.GetValue());
                    break;
                }
                case 9:
                    await service9Client.SetOutputStream(downloadStream);
                    await service9Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 10:
                    await service10Client.SetOutputStream(downloadStream);
                    await service10Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 11:
                    await service11Client.SetOutputStream(downloadStream);
                    await service11Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 12:
                    await service12Client.SetOutputStream(downloadStream);
                    await service12Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 13:
                    await service13Client.SetOutputStream(downloadStream);
                    await service13Client.DownloadFileAsync(remotePath.GetValue());
                    break;
                case 14:
                    await service14Client.SetOutputStream(downloadStream);
                    await service14Client.DownloadFileAsync(remotePath.GetValue());
                    break;
            }
        }
    }
}
