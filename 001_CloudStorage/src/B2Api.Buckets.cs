/*
 * Adds bucket, key, large-file and raw-request operations to the B2 client. Most methods await pd,
 * validate required ids, put an operation name into a TextBuffer2 through W, write either simple
 * fields or a JSON body between dud.Lq and dud.LE, and then await T with that request text.
 * UpdateBucketAsync can return before any of this, and SendRequestAsync skips pd and sends through
 * p instead.
 */
using System;
using System.Threading.Tasks;
namespace CloudStorage {
 internal partial class B2Api : ClientBase , IUploadSource , ICertificateHolder , ICloudClient {
  public async Task ListBucketsAsync() {
   await pd();
   TextBuffer2 request = new TextBuffer2();
   W("b2_list_buckets",request);
   jR("accountId",cwb.e());
   jM("bucketId",cwb.M());
   // The list calls pass 1 and an empty string to T, while the JSON-body calls pass 2 and dud.r().
   await T(request.GetText(),1,"");
   cwd.Clear();
   await Q(cws,false);
  }
  private async Task ListKeysAsync() {
   await pd();
   TextBuffer2 request = new TextBuffer2();
   W("b2_list_keys",request);
   jR("accountId",cwb.e());
   r(cwt!=-1,"maxKeyCount",cwt);
   jM("startApplicationKeyId",cwi.GetText());
   await T(request.GetText(),1,"");
   // Earlier results in cwc are kept only when iby is set and a continuation id is in cwi, so
   // paged results can build up across calls.
   if(!iby||cwi.Length()==0)cwc.Clear();
   await pY();
   // cwi holds the next start id, which is fed back as startApplicationKeyId above; clearing it
   // when absent makes the next call start from the first key.
   bool hasMore = await a("/json/nextApplicationKeyId",true,cwi);
   if(!hasMore)cwi.Clear();
  }
  internal async Task<string> StartLargeFileAsync(string bucketId,string fileName) {
   await pd();
   W(bucketId,"BucketId must be specified when calling this method.",true);
   W(fileName,"FileName must be specified when calling this method.",true);
   TextBuffer2 request = new TextBuffer2();
   W("b2_start_large_file",request);
   this.StartNewRequest();
   await dud.Lq();
   await this.WriteJsonStringAsync("bucketId",bucketId);
   await this.WriteJsonStringAsync("fileName",fileName);
   // An empty cwl falls back to the "b2/x-auto" content type.
   await this.WriteJsonStringAsync("contentType",(cwl.Length()>0?cwl.GetText():"b2/x-auto"));
   await g("fileInfo",false);
   await dud.LE();
   await T(request.GetText(),2,dud.r());
   // The returned text is the new file's fileId from the response JSON.
   this.SelectPath("/json/fileId");
   return GetResponseText();
  }
  internal async Task UpdateBucketAsync(string bucketId,string bucketType,bool includeBucketInfo) {
   // With no bucket type and no bucket info there is nothing to change, so no request is sent.
   if(GetLength(bucketType)==0&&!includeBucketInfo)return;
   await pd();
   W(bucketId,"BucketId must be specified when calling this method.",true);
   TextBuffer2 request = new TextBuffer2();
   W("b2_update_bucket",request);
   this.StartNewRequest();
   await dud.Lq();
   await this.WriteJsonStringAsync("accountId",cwb.e());
   await this.WriteJsonStringAsync("bucketId",bucketId);
   await WriteJsonPropertyAsync("bucketType",bucketType,2);
   if (includeBucketInfo) {
    await g("bucketInfo",true);
   }
   // ifRevisionIs is written only when cwr has text, and it is sent as a number.
   if(cwr.Length()>0) {
    await this.WriteJsonValueAsync("ifRevisionIs",cwr.ToLong());
   }
   await dud.LE();
   await T(request.GetText(),2,dud.r());
  }
  internal async Task ListNamesAsync(string bucketId) {
   await pd();
   W(bucketId,"BucketId must be specified when calling this method.",true);
   await L(0,bucketId);
  }
  internal async Task ListVersionsAsync(string bucketId) {
   await pd();
   W(bucketId,"BucketId must be specified when calling this method.",true);
   await L(2,bucketId);
  }
  internal async Task ListUnfinishedFilesAsync(string bucketId) {
   await pd();
   W(bucketId,"BucketId must be specified when calling this method.",true);
   await L(1,bucketId);
  }
  internal async Task ListLargeFilePartsAsync(string multipartFileId) {
   await pd();
   W(multipartFileId,"MultipartFileId must be specified when calling this method.",true);
   await p(multipartFileId,cwu,true,E,cwv);
  }
  internal async Task SendRequestAsync(string httpMethodName,string operation,string authToken) {
   int httpMethod = x(httpMethodName,1);
   // Only method codes 1, 2 and 3 pass; any other name throws ApiException 202.
   if(httpMethod!=1&&httpMethod!=3&&!(httpMethod==2))throw new ApiException(202,"HttpMethod must be GET, HEAD, or POST.");
   jy(operation,"Operation must be specified when calling this method.");
   TextBuffer2 request = new TextBuffer2();
   W(operation,request);
   U(false,-1,false);
   await p(request.GetText(),httpMethod,authToken,false);
   await a(cwp,false);
   // A second request is built and sent only when the response check is true.
   if(this.IsResponseTrue()){
    TextBuffer2 secondRequest = new TextBuffer2();
    ce(secondRequest);
    await Gs(secondRequest);
   }
  }
 }
}
