/*
 * Builds and reads IRemoteRequestHost objects, which carry the cancellation token used by remote
 * requests, and wraps a client host's window handle for use as a dialog owner. The extension
 * methods accept a null host and then give no window or CancellationToken.None.
 */
using System.Threading;
using System.Windows.Forms;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public static class RemoteRequestHost
    {
        public static IRemoteRequestHost CreateHost(CancellationToken? cancellationToken = null)
        {
            // A null token becomes CancellationToken.None, so the host never reports a missing
            // token.
            return new RequestHost()
            {
                CancellationToken = cancellationToken ?? CancellationToken.None
            };
        }

        /// <summary>
        /// One shared instance, created once, whose token can never be cancelled.
        /// </summary>
        public static IRemoteRequestHost Empty { get; } = CreateHost();

        private class RequestHost : IRemoteRequestHost
        {
            public CancellationToken CancellationToken { get; set; }
        }

        public static IWin32Window GetHostWindow(this IRemoteFileClientHost host)
        {
            if (host == null) return null;
            // Wraps the host's window handle in a Win32Window.
            return new Win32Window(host.HostHWND);
        }

        public static CancellationToken GetCancellationToken(this IRemoteRequestHost host)
        {
            if (host == null)
            {
                return CancellationToken.None;
            }
            return host.CancellationToken;
        }
    }
}
