/*
 * Sign-in dialog service that exposes an IWebViewService through WebView.
 */
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IJiraCloudSignInDialogService : IDialogService
    {
        IWebViewService WebView { get; }
    }
}
