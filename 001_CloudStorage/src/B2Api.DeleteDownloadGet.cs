/*
 * Wraps the b2_* service operations for deleting, downloading, hiding and looking up keys, buckets
 * and files. Each method except DownloadFileByName first awaits pd, then checks its arguments, and
 * creates a TextBuffer2 that is handed to W together with the operation name. It then adds fields
 * through jR or jI and sends request.GetText() through T, or through a for downloads. Methods that
 * return or publish data read the response only after T completes, using base.SelectPath and
 * GetResponseText, or by filling the cwe, cwf and cwd collections.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal partial class B2Api : ClientBase, IUploadSource, ICertificateHolder, ICloudClient
    {
        // DeleteKey method of the B2Api class.
        public async Task DeleteKey(String KeyId)
        {
            await pd(); // Async Init block
            W(KeyId, "KeyId must be specified when calling this method.", true);
            TextBuffer2 Request = new TextBuffer2();
            W("b2_delete_key", Request);
            jR("applicationKeyId", KeyId);
            // Nothing is read back from the response, so the task completes once T does, or faults
            // if T throws.
            await T(Request.GetText(), 1, "");
        }

        // DeleteBucket method of the B2Api class.
        public async Task DeleteBucket(String BucketId)
        {
            await pd(); // Async Init block
            W(BucketId, "BucketId must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            W("b2_delete_bucket", request);
            // The account id comes from cwb.e() rather than from a parameter, so the caller
            // supplies only the bucket id.
            jR("accountId", cwb.e());
            jR("bucketId", BucketId);
            await T(request.GetText(), 1, "");
        }

        // deleteFileVersion method of the B2Api class.
        public async Task DeleteFileVersion(String BucketId, String FileName)
        {
            await pd(); // Async Init block
            W(BucketId, "BucketId must be specified when calling this method.", true);
            W(FileName, "FileName must be specified when calling this method.", true);
            try
            {
                // icq is raised before eh and lowered in finally along with GE, so it returns to
                // false even when R or T throws midway.
                icq = true;
                eh();
                StringList2 fileVersions = new StringList2();
                TextBuffer2 request = new TextBuffer2();
                await R(BucketId, FileName, fileVersions);
                W("b2_delete_file_version", request);
                // The loop walks the list from its last entry to its first, so versions go out in
                // the reverse of the order R added them. With three ids the calls use index 2,
                // then 1, then 0. An empty list sends no delete call and returns normally.
                for(int index = fileVersions.Count() - 1; index >= 0; index--)
                {
                    // Both fields are passed to jR again on every pass, before each T call, so
                    // each request carries the current version's fileId.
                    jR("fileName", FileName);
                    jR("fileId", fileVersions.Get(index));
                    await T(request.GetText(), 1, "");
                }
            }
            finally
            {
                icq = false;
                GE();
            }
        }

        // deleteFileVersion method of the B2Api class.
        public async Task DeleteFileVersion(String FileId)
        {
            await pd(); // Async Init block
            W(FileId, "FileId must be specified when calling this method.", true);
            try
            {
                icq = true;
                eh();
                UploadEvents fileInfo = new UploadEvents();
                TextBuffer2 request = new TextBuffer2();
                // The fileName field needs the name that j places in fileInfo, so this lookup has
                // to complete before the fields are written.
                await j(FileId, fileInfo);
                W("b2_delete_file_version", request);
                jR("fileName", fileInfo.F());
                jR("fileId", FileId);
                await T(request.GetText(), 1, "");
            }
            finally
            {
                icq = false;
                GE();
            }
        }

        // downloadFileByName method of the B2Api class.
        public async Task DownloadFileByName(String BucketName, String FileName)
        {
            // DownloadFileByName skips pd and picks its path from which configs are present. If
            // cxf is empty, a token without a URL throws. A URL without a token throws unless cwk
            // or cwj is set, and otherwise calls pW. Neither set calls pW. Both set goes straight
            // on. If cxf is non-empty, only the URL is required.
            if(cxf.Length() == 0)
            {
                if(cwn.Length() > 0 && cwo.Length() == 0) throw new ApiException(202, "The DownloadURL config must be set if the DownloadAuthToken config is set.");
                if(cwn.Length() == 0 && cwo.Length() > 0)
                {
                    if(cwk.Length() == 0 && cwj.Length() == 0) throw new ApiException(202, "The DownloadAuthToken config must be set if the DownloadURL config is set.");
                    await pW();
                }
                if(cwn.Length() == 0 && cwo.Length() == 0)
                {
                    await pW();
                }
            }
            else
            {
                if(cwo.Length() == 0) throw new ApiException(202, "The DownloadURL config cannot be empty; call Authorize() or set it manually.");
            }
            W(BucketName, "BucketName must be specified when calling this method.", true);
            W(FileName, "FileName must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            // For bucket "b" and file "x y", the result is the cwo text, then "/file/b/", then the
            // URL-encoded form of "x y".
            request.Set(cwo.GetText());
            request.Append("/file/");
            request.AppendUrlEncoded(BucketName);
            request.Append('/');
            request.AppendUrlEncoded(FileName);
            if(cwn.Length() > 0) P = 1;
            // The cwn text is used when present, and cxf otherwise. P is set to 1 only in the cwn
            // case.
            await a(request.GetText(), (cwn.Length() > 0) ? cwn.GetText() : cxf.GetText());
        }

        // downloadFileById method of the B2Api class.
        public async Task DownloadFileById(String FileId)
        {
            await pd(); // Async Init block
            W(FileId, "FileId must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            W("b2_download_file_by_id", request);
            jR("fileId", FileId);
            // Unlike the by-name download, this path always passes cxf and never looks at cwn.
            await a(request.GetText(), cxf.GetText());
        }

        // getBucket method of the B2Api class.
        public async Task GetBucket(String BucketId)
        {
            await pd(); // Async Init block
            W(BucketId, "BucketId must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            W("b2_list_buckets", request);
            jR("accountId", cwb.e());
            jR("bucketId", BucketId);
            await T(request.GetText(), 1, "");
            // The list call is filtered by bucketId, so zero children under /json/buckets means
            // the id matched nothing, and that becomes error 600.
            base.SelectPath("/json/buckets");
            if(base.GetChildCount() == 0) throw new ApiException(600, "Server Error [not_found]: Bucket not found.");
            // Both collections are emptied before Q fills them again, so stale entries from an
            // earlier call do not remain.
            cwf.Clear();
            cwd.Clear();
            await Q(true, true);
        }

        // getFileInfo method of the B2Api class.
        public async Task GetFileInfo(String FileId)
        {
            await pd(); // Async Init block
            W(FileId, "FileId must be specified when calling this method.", true);
            UploadEvents fileInfo = new UploadEvents();
            await j(FileId, fileInfo);
            // cwe ends up holding just this one fileInfo, and cwf is cleared before the
            // four-argument j overload fills it from /json/fileInfo.
            cwe.Clear();
            cwe.Add(fileInfo);
            cwf.Clear();
            FireFileList(fileInfo.l(), fileInfo.F(), fileInfo.v(), fileInfo.e(), fileInfo.a(), fileInfo.q(), fileInfo.o(), fileInfo.D(), fileInfo.T());
            j("/json/fileInfo", fileInfo.v(), fileInfo.l(), cwf);
        }

        // getDownloadAuthorization method of the B2Api class.
        public async Task<String> GetDownloadAuthorization(String AllowedBucketId, String AllowedPrefix, int ValidityDuration)
        {
            await pd(); // Async Init block
            jy(AllowedBucketId, "AllowedBucketId must be specified when calling this method.");
            jy(AllowedPrefix, "AllowedPrefix must be specified when calling this method.");
            // 604800 seconds is seven days, so 0 and 604801 are both rejected, while 1 and 604800
            // are accepted.
            if(ValidityDuration < 1 || ValidityDuration > 604800) throw new ApiException(202, "ValidityDuration must be a value in the range 1 to 604800, inclusive");
            TextBuffer2 request = new TextBuffer2();
            W("b2_get_download_authorization", request);
            jR("bucketId", AllowedBucketId);
            jR("fileNamePrefix", AllowedPrefix);
            jI("validDurationInSeconds", ValidityDuration);
            await T(request.GetText(), 1, "");
            base.SelectPath("/json/authorizationToken");
            return GetResponseText();
        }

        /// <summary>
        /// Issues b2_hide_file for the given name and returns the text at /json/fileId, which is
        /// selected only after T completes.
        /// </summary>
        public async Task<String> HideFile(String BucketId, String FileName)
        {
            await pd(); // Async Init block
            W(BucketId, "BucketId must be specified when calling this method.", true);
            W(FileName, "FileName must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            W("b2_hide_file", request);
            jR("bucketId", BucketId);
            jR("fileName", FileName);
            await T(request.GetText(), 1, "");
            base.SelectPath("/json/fileId");
            return GetResponseText();
        }

    }
}
