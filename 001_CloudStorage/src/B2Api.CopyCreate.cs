/*
 * Four async methods each build and send one B2 API request: copying a file, copying a part,
 * creating a key and creating a bucket. Each keeps the same order: await pd, check the required
 * arguments, pass the operation name and a new TextBuffer2 to W, call StartNewRequest, write JSON
 * properties between dud.Lq and dud.LE, pass the request text to T, and then read a reply field by
 * calling SelectPath before GetResponseText.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
    partial class B2Api : ClientBase, IUploadSource, ICertificateHolder, ICloudClient {
        public async Task<string> CopyFileAsync(string sourceFileId, string destinationBucketId, string fileName) {
            await pd();
            W(sourceFileId, "SrcFileId must be specified when calling this method.", true);
            W(fileName, "DestFileName must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            W("b2_copy_file", request);
            StartNewRequest();
            await dud.Lq();
            await WriteJsonStringAsync("sourceFileId", sourceFileId);
            await WriteJsonPropertyAsync("destinationBucketId", destinationBucketId, 2);
            await WriteJsonStringAsync("fileName", fileName);
            await WriteJsonPropertyAsync("range", icg.GetText(), 2);
            // REPLACE is chosen only when cwx is set and at least one of cwl, s or cwf holds
            // something. If cwx is set but all three are empty, or cwx is not set, COPY is written
            // and no contentType or fileInfo is sent.
            if (cwx && (cwl.Length() > 0 || s.Length() > 0 || cwf.Count > 0)) {
                await WriteJsonStringAsync("metadataDirective", "REPLACE");
                // An empty cwl falls back to the literal "b2/x-auto" as the content type.
                await WriteJsonStringAsync("contentType", cwl.Length() > 0 ? cwl.GetText() : "b2/x-auto");
                await g("fileInfo", false);
            } else {
                await WriteJsonStringAsync("metadataDirective", "COPY");
            }
            await dud.LE();
            await T(request.GetText(), 2, dud.r());
            // The returned string is the fileId field of the JSON reply, read after T completes.
            SelectPath("/json/fileId");
            return GetResponseText();
        }
        /// <summary>
        /// Unlike CopyFileAsync, this sends no metadata directive, reads no reply field and returns
        /// nothing. partNumber is written exactly as given, without a range check.
        /// </summary>
        public async Task CopyPartAsync(string sourceFileId, string multipartFileId, int partNumber) {
            await pd();
            W(sourceFileId, "SrcFileId must be specified when calling this method.", true);
            W(multipartFileId, "MultipartFileId must be specified when calling this method.", true);
            TextBuffer2 request = new TextBuffer2();
            W("b2_copy_part", request);
            StartNewRequest();
            await dud.Lq();
            await WriteJsonStringAsync("sourceFileId", sourceFileId);
            await WriteJsonStringAsync("largeFileId", multipartFileId);
            await WriteJsonPropertyAsync("partNumber", partNumber);
            await WriteJsonPropertyAsync("range", icg.GetText(), 2);
            await dud.LE();
            await T(request.GetText(), 2, dud.r());
        }
        public async Task<string> CreateKeyAsync(string keyName, string capabilities, string bucketId, string allowedPrefix, long validDurationInSeconds) {
            await pd();
            jy(keyName, "KeyName must be specified when calling this method.");
            jy(capabilities, "Capabilities cannot be empty.");
            // A prefix without a bucket is rejected with ApiException 202 before any request is
            // built. Omitting both, or giving a bucket without a prefix, passes this check.
            if (GetLength(bucketId) == 0 && GetLength(allowedPrefix) > 0) throw new ApiException(202, "A value must be specified for AllowedBucketId in order to specify a value for AllowedPrefix.");
            TextBuffer2 request = new TextBuffer2();
            StringList2 capabilityList = new StringList2();
            W("b2_create_key", request);
            this.a(capabilities, ",", capabilityList);
            StartNewRequest();
            await dud.Lq();
            await WriteJsonStringAsync("accountId", cwb.e());
            await H("capabilities", capabilityList, 2);
            await WriteJsonStringAsync("keyName", keyName);
            // A zero or negative duration leaves validDurationInSeconds out of the request
            // entirely.
            if (validDurationInSeconds > 0) await WriteJsonValueAsync("validDurationInSeconds", validDurationInSeconds);
            await WriteJsonPropertyAsync("bucketId", bucketId, 2);
            await WriteJsonPropertyAsync("namePrefix", allowedPrefix, 2);
            await dud.LE();
            await T(request.GetText(), 2, dud.r());
            SelectPath("/json/applicationKeyId");
            // The result is the applicationKeyId, a '\n' character, and then the applicationKey.
            // For example, an id of K1 and a key of S1 return "K1\nS1", so a caller must split on
            // the newline to get both parts.
            ics.Set(GetResponseText());
            ics.Append('\n');
            SelectPath("/json/applicationKey");
            ics.Append(GetResponseText());
            return ics.GetText();
        }
        public async Task<string> CreateBucketAsync(string bucketName, string bucketType) {
            await pd();
            W(bucketName, "BucketName must be specified when calling this method.", true);
            // An empty bucketType is replaced with "allPrivate" before it is written.
            if (GetLength(bucketType) == 0) bucketType = "allPrivate";
            TextBuffer2 request = new TextBuffer2();
            W("b2_create_bucket", request);
            StartNewRequest();
            await dud.Lq();
            await WriteJsonStringAsync("accountId", cwb.e());
            await WriteJsonStringAsync("bucketName", bucketName);
            await WriteJsonStringAsync("bucketType", bucketType);
            await g("bucketInfo", false);
            await dud.LE();
            await T(request.GetText(), 2, dud.r());
            // The returned string is the bucketId field of the reply.
            SelectPath("/json/bucketId");
            return GetResponseText();
        }
    }
}
