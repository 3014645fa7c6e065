using System;
using System.Threading.Tasks;

namespace CloudStorage
{
	internal partial class ChatSession : IConnectionSettings, ICloudClient
	{
        private async Task OnConnectedAsync(ApiException error)
        {
            // When a current-session marker is set and differs from the one CollectionUtil.i()
            // returns, this callback belongs to a superseded session; the error goes to eventPoster and no
            // state or handler is touched.
            if (this.syncContext != null && CollectionUtil.CurrentContext() != this.syncContext)
            {
                this.eventPoster.U(error);
                this.Xo();
                return;
            }

            // U is 2 only after a connect with no error, and 0 otherwise; firewallData is told true exactly
            // when U is 2.
            this.U = (error == null) ? 2 : 0;
            if (this.firewallData != null)
                this.firewallData.SetConnected(this.U == 2);

            if (error != null)
                await this.NotifyMessageAsync(error.GetCode(), error.GetMessage());
            else
            {
                // The success message is always sent before any update notice, and the update only
                // follows when Qm() holds.
                await this.NotifyMessageAsync(0, "OK");
                if (this.Qm())
                    await this.NotifyUpdateAsync();
            }
        }

        private async Task NotifyMessageAsync(int code, string text)
        {
            if (this.sessionListener != null)
                this.sessionListener.n(code, text);
        }

        private async Task NotifyStatusAsync(int code, string text)
        {
            if (this.sessionListener != null)
                this.sessionListener.C(code, text);
        }

        private async Task OnDisconnectedAsync(ApiException error)
        {
            if (this.syncContext != null && CollectionUtil.CurrentContext() != this.syncContext)
            {
                this.eventPoster.b(error);
                this.Xo();
                return;
            }

            // Both biq and U are cleared on every current disconnect, whether or not an error came
            // with it.
            this.biq = 0;

            this.U = 0;
            if (this.firewallData != null)
                this.firewallData.SetConnected(false);

            this.T("Remote host disconnected.", error);

            // A disconnect reports through C rather than n, with code 0 and "OK" when there is no
            // error.
            if (error != null)
                await this.NotifyStatusAsync(error.GetCode(), error.GetMessage());
            else
                await this.NotifyStatusAsync(0, "OK");
        }

        private async Task NotifyUpdateAsync()
        {
            if (this.sessionListener != null)
                this.sessionListener.u();
        }

        private async Task SendBytesAsync(byte[] data, bool isReliable)
        {
            if (this.sessionListener != null)
                this.sessionListener.q(data, isReliable);
        }


        private async Task HandleDataAsync(int count, byte[] data)
        {
        }
    }
}
