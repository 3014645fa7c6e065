/*
 * Builds the body for each numbered request, sends HTTP requests by method name, and turns failed
 * responses into ApiException messages. RunRequestAsync picks a body shape from the operation
 * index. It either writes JSON text into a TextBuffer2 that textEncoder encodes, or passes on
 * bytes held in the shared shareBody buffer, which DownloadRangeAsync and BuildShareBody fill.
 * SendRequestAsync sends the request and parses JSON replies. On failure it reads the error body
 * through the shared jsonReader. EscapeJson guards the strings placed into hand-built JSON.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient
    {
        /// <summary>
        /// The index selects the body shape. Any index not listed falls to default, which sets the
        /// encoded text of a buffer that nothing has been appended to. The item, link and
        /// permission locals hold the objects each case reads its fields from.
        /// </summary>
        private async Task RunRequestAsync(int index)
        {
            TextBuffer2 body = new TextBuffer2();
            ItemDetailWriter item = null;
            LinkOptionsData link = null;
            PermissionOptionsData permission = null;
            switch (index)
            {
                case 2:
                    body.Append("{\r\n");
                    body.Append("\"name\":\"");
                    // The folder name is escaped so quotes or backslashes in it cannot end the
                    // JSON string early.
                    body.Append(EscapeJson(folderName.Value()));
                    body.Append("\"\r\n}");
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 4:
                    item = FindItem(itemId.Value());
                    body.Append("{\r\n");
                    body.Append("\"Name\":\"");
                    body.Append(EscapeJson(item.GetName()));
                    body.Append("\",\r\n\"Description\":\"");
                    body.Append(EscapeJson(item.GetDescription()));
                    body.Append("\",\r\n\"ExpirationDate\":\"");
                    // The expiration date and parent id are appended without EscapeJson, so they
                    // go into the JSON exactly as returned.
                    body.Append(item.GetExpirationDate());
                    body.Append("\",\r\n\"Parent\":{\r\n \"Id\":\"");
                    body.Append(item.GetParentId());
                    body.Append("\"\r\n}\r\n}");
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 8:
                    // The file contents, or uploadData when present, are loaded into shareBody. No
                    // body is set here if nothing was loaded.
                    await DownloadRangeAsync(fileSize, localFile.Value());
                    if (shareBody.Size() > 0) SetRequestBody(shareBody.GetBytes());
                    break;
                case 10:
                    link = createLinkOptions;
                    // Cases 10, 29, 30 and 31 differ only in the two leading arguments passed to
                    // BuildShareBody with createLinkOptions.
                    BuildShareBody(0, false, link);
                    if (shareBody.Size() > 0) SetRequestBody(shareBody.GetBytes());
                    break;
                case 12:
                    link = FindLink(linkId.Value());
                    body.Append("{\r\n");
                    body.Append("\"Title\":\"");
                    body.Append(EscapeJson(link.GetTitle()));
                    body.Append("\",\r\n\"ShareAccessLevel\":\"");
                    // Write is used for the access level and MaxDownloads. All values stay inside
                    // quotes, so flags go out as JSON strings, for example "IsViewOnly":"true".
                    body.Write(link.GetAccessLevel());
                    body.Append("\",\r\n\"ExpirationDate\":\"");
                    body.Append(link.GetExpirationDate());
                    body.Append("\",\r\n\"IsViewOnly\":\"");
                    body.Append(link.IsViewOnly() ? "true" : "false");
                    body.Append("\",\r\n\"NotifyOnUse\":\"");
                    body.Append(link.NotifyOnUse() ? "true" : "false");
                    body.Append("\",\r\n\"MaxDownloads\":\"");
                    body.Write(link.GetMaxDownloads());
                    body.Append("\"\r\n}");
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 16:
                    // The %s placeholders are filled in order from contact. These values are not
                    // passed through EscapeJson.
                    body.Write("{\r\n\"FirstName\":\"%s\",\r\n\"LastName\":\"%s\",\r\n\"Email\":\"%s\",\r\n\"Company\":\"%s\"}", new object[] { contact.GetFirstName(), contact.GetLastName(), contact.GetEmail(), contact.GetCompany() });
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 18:
                    // jsonWriter is shared state, so it is reset before each object. Only
                    // non-empty fields become properties: with just firstName "Ann" set, the body
                    // is an object holding only FirstName.
                    this.ResetJsonWriter();
                    await jsonWriter.BeginObjectAsync();
                    if (firstName.Length() != 0)
                    {
                        await WritePropertyAsync("FirstName", firstName.Value());
                    }
                    if (lastName.Length() != 0)
                    {
                        await WritePropertyAsync("LastName", lastName.Value());
                    }
                    if (emailAddress.Length() != 0)
                    {
                        await WritePropertyAsync("Email", emailAddress.Value());
                    }
                    if (company.Length() != 0)
                    {
                        await WritePropertyAsync("Company", company.Value());
                    }
                    await jsonWriter.EndObjectAsync();
                    body.Append(jsonWriter.GetOutput());
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 21:
                    permission = newPermission;
                    // true is passed for the newly created permission and false for the existing
                    // one edited in case 22.
                    BuildPermissionBody(body, permission, true);
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 22:
                    // The permission at permissionIndex is cast from the permissions collection,
                    // so the index must be within that collection.
                    permission = (PermissionOptionsData)permissions[permissionIndex];
                    BuildPermissionBody(body, permission, false);
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 26:
                    // Case 26 builds nothing itself and sends whatever shareBody already holds, if
                    // anything.
                    if (shareBody.Size() > 0) SetRequestBody(shareBody.GetBytes());
                    break;
                case 27:
                    body.Append("{\r\n");
                    // Name is written only when fileName is non-empty. Its trailing comma belongs
                    // to Name, so the object stays valid JSON with or without it.
                    if (fileName.Length() > 0)
                    {
                        body.Append("\"Name\":\"");
                        body.Append(EscapeJson(fileName.Value()));
                        body.Append("\",");
                    }
                    body.Append("\r\n\"Parent\":{\r\n \"Id\":\"");
                    body.Append(folderId.Value());
                    body.Append("\"\r\n}\r\n}");
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                case 29:
                    link = createLinkOptions;
                    BuildShareBody(1, false, link);
                    if (shareBody.Size() > 0) SetRequestBody(shareBody.GetBytes());
                    break;
                case 30:
                    link = createLinkOptions;
                    BuildShareBody(0, true, link);
                    if (shareBody.Size() > 0) SetRequestBody(shareBody.GetBytes());
                    break;
                case 31:
                    link = createLinkOptions;
                    BuildShareBody(1, true, link);
                    if (shareBody.Size() > 0) SetRequestBody(shareBody.GetBytes());
                    break;
                case 33:
                    body.Append("[");
                    // Each id is quoted. The last element is closed with "]" instead of a comma,
                    // so ids a and b give ["a","b"].
                    for (int i = 0; i < itemIds.Count(); i++)
                    {
                        body.Append("\"");
                        body.Append(itemIds.Get(i));
                        body.Append("\"");
                        if (!(i == itemIds.Count() - 1))
                        {
                            body.Append(",");
                        }
                        else
                        {
                            body.Append("]");
                        }
                    }
                    // With no ids the loop never runs and no bracket is closed, so it is added
                    // here, giving [].
                    if (itemIds.Count() == 0)
                    {
                        body.Append("]");
                    }
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
                default:
                    SetRequestBody(textEncoder.Encode(body.Value()));
                    break;
            }
        }

        /// <summary>
        /// The method text chooses the send call. PATCH is sent through SendPutAsync with a custom
        /// method override. A method matching none of the names sends nothing, but the response
        /// handling below still runs.
        /// </summary>
        private async Task SendRequestAsync(TextBuffer2 method, string path)
        {
            TextBuffer2 contentType = new TextBuffer2();
            TextBuffer2 body = new TextBuffer2();
            try
            {
                if (method.Matches("GET"))
                {
                    await this.SendGetAsync(path);
                }
                else if (method.Matches("POST"))
                {
                    await this.SendPostAsync(path);
                }
                else if (method.Matches("PUT"))
                {
                    await this.SendPutAsync(path);
                }
                else if (method.Matches("DELETE"))
                {
                    await SendDeleteAsync(path);
                }
                else if (method.Matches("HEAD"))
                {
                    await SendHeadAsync(path);
                }
                else if (method.Matches("PATCH"))
                {
                    SetCustomMethod("PATCH");
                    await this.SendPutAsync(path);
                }
            }
            catch (ApiException ex)
            {
                // On an ApiException the response body is read and turned into a message before
                // anything is rethrown.
                TextBuffer2 message = new TextBuffer2();
                this.ClearError();
                ReadResponseBody(body);
                contentType.Assign(GetResponseContentType());
                if (body.Length() != 0)
                {
                    // For JSON errors, code and message are joined with a colon: code "404" and
                    // message "Not found" give "404:Not found". Non-JSON bodies are used as the
                    // message unchanged.
                    if (contentType.Contains("application/json"))
                    {
                        jsonReader.SetInput(body.Value());
                        await jsonReader.ParseAsync();
                        TextBuffer2 code = new TextBuffer2();
                        jsonReader.SetXPath("/json/code");
                        code.Assign(jsonReader.GetXText());
                        if (code.Length() > 0)
                        {
                            message.Assign(code.Value());
                            message.AppendChar(':');
                        }
                        code.Clear();
                        jsonReader.SetXPath("/json/message");
                        message.Append(jsonReader.GetXText());
                    }
                    else
                    {
                        message.Assign(body.Value());
                    }
                }
                // With no usable message the original exception is rethrown. Otherwise a new
                // ApiException with status 600 carries the built text.
                if (message.Length() == 0)
                {
                    throw ex;
                }
                throw new ApiException(600, message.Value());
            }
            finally
            {
                // The override is cleared on every exit path, so a later PUT is not sent as PATCH.
                SetCustomMethod("");
            }
            // On success the body is read and parsed only when the content type mentions
            // application/json. Other responses are left unparsed.
            contentType.Assign(GetResponseContentType());
            if (contentType.Contains("application/json"))
            {
                ReadResponseBody(body);
                await ParseResponseAsync(body);
            }
            // The response is cleared unless keepResponse asks for it to be kept.
            if (!keepResponse) ResetResponse();
            FinishRequest();
        }

        /// <summary>
        /// shareBody is reset first, so it ends up empty when no data is found. uploadData takes
        /// precedence: when it holds bytes, the path and length are ignored.
        /// </summary>
        private async Task DownloadRangeAsync(long length, string path)
        {
            shareBody.Reset();
            if (uploadData.Size() > 0)
            {
                shareBody.Load(uploadData.GetBytes());
                return;
            }
            // The transfer size is set before loading the file at path. Its bytes reach shareBody
            // through bodyBuffer only when LoadFileAsync reports success.
            SetTransferSize(length);
            bool loaded = await LoadFileAsync(path);
            if (loaded)
            {
                shareBody.Load(bodyBuffer.GetBytes());
            }
        }

        /// <summary>
        /// The two parts are joined with no separator to form a single key, which is then read into
        /// output.
        /// </summary>
        private async Task ReadCombinedAsync(string first, string second, TextBuffer2 output)
        {
            TextBuffer2 combined = new TextBuffer2();
            combined.Append(first);
            combined.Append(second);
            await ReadToBufferAsync(combined.Value(), output);
        }

        private async Task ReadToBufferAsync(string key, TextBuffer2 output)
        {
            // output is cleared first, so a key that TryReadAsync reports missing leaves it empty
            // rather than holding an earlier value.
            output.Clear();
            bool exists = await TryReadAsync(key);
            if (exists)
            {
                output.Assign(this.GetResponseText());
            }
        }

        internal static string EscapeJson(string value)
        {
            if (value == null) return value;
            StringBuilder sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                if (c == '"' || c == '\\') sb.Append('\\').Append(c);
                else if (c < ' ') sb.Append("\\u").Append(((int)c).ToString("x4"));
                else sb.Append(c);
            }
            return sb.ToString();
        }
    }
}
