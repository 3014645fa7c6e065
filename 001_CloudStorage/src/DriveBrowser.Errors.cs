/*
 * Turns an error response body into an ApiException. The body is parsed as JSON to build "Server
 * Error [code]: text", or "Server Error: text" when no code is found. Code 603 is thrown when the
 * message mentions an access or authentication failure, otherwise code 600.
 */
using System;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage
{
  internal partial class DriveBrowser : ClientBase, IRemoteItem, ICertificateHolder, ICloudClient
  {
    private async Task ThrowServerErrorAsync(TextBuffer2 response)
    {
      TextBuffer2 message = new TextBuffer2();
      this.ClearResponse();
      try
      {
        this.JsonDocument.Load(response.GetText());
        await this.JsonDocument.ParseAsync();
        message.Set("Server Error");
        if (await this.TrySelectAsync("/json/error/code"))
          message.AppendFormat(" [%s]: ", new object[1]
          {
            this.GetResponseText()
          });
        else
          message.Append(": ");
        this.JsonDocument.SelectPath("/json/error/message");
        message.Append(this.JsonDocument.GetText());
      }
      catch (Exception ex)
      {
        // On any parse or lookup failure, the raw body is appended after whatever prefix was
        // already built.
        message.Append(response.GetText());
      }
      if (!message.Contains("accessDenied") && !message.Contains("unauthenticated") && !message.Contains("Unauthorized"))
        throw new ApiException(600, message.GetText());
      throw new ApiException(603, message.GetText());
    }
  }
}
