using System;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace CloudStorage
{
  internal partial class DriveBrowser : ClientBase, IRemoteItem, ICertificateHolder, ICloudClient
  {
    /// <summary>
    /// Always ends by throwing ApiException; it never returns normally.
    /// </summary>
    private async Task ThrowServerErrorAsync(TextBuffer2 response)
    {
      TextBuffer2 message = new TextBuffer2();
      this.r();
      try
      {
        this.due.p(response.K());
        await this.due.LP();
        message.S("Server Error");
        if (await this.l("/json/error/code"))
          message.M(" [%s]: ", new object[1]
          {
            (object) this.I()
          });
        else
          message.v(": ");
        this.due.C("/json/error/message");
        message.v(this.due.Y());
      }
      catch (Exception ex)
      {
        message.n(response.r());
      }
      // Access failures map to code 603 and everything else to 600, so callers can tell them
      // apart.
      if (!message.eJ("accessDenied") && !message.eJ("unauthenticated") && !message.eJ("Unauthorized"))
        throw new ApiException(600, message.K());
      throw new ApiException(603, message.K());
    }
  }
}
