/*
 * Shows the Data Center sign-in window. It labels the controls, sends close requests and the error
 * pane's Cancel to DialogResult, and, when the model starts in the web view state, opens the
 * authorization page once Ready. Navigations that TryReadRedirect accepts are not loaded: a code
 * goes to TokenCodeCommand and an error to ErrorStateCommand.
 */
using System;
using Elnerex.UI.WPF.ViewModels;
using Strings = Elnerex.Wildcat.RestClient.Properties.Resources;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Data Center sign-in: the site URL and the application link's client id and secret, then
    /// the site's authorization page; the code it redirects with is exchanged for tokens by
    /// JiraDataCenterSignInModel, which hands them to finishSignIn.
    /// </summary>
    public partial class JiraDataCenterSignInWindow : Elnerex.UI.WPF.Controls.BaseWindow, IJiraDataCenterSignInDialogService
    {
        public JiraDataCenterSignInWindow(JiraDataClient client, nint hostHwnd, JiraDataCenterSignInModel.FinishSignInDelegate finishSignIn) : base(hostHwnd)
        {
            InitializeComponent();
            Title = Strings.JiraSignInTitle;
            SitePathLabel.Text = Strings.JiraSitePathLabel;
            ClientIdLabel.Text = Strings.JiraClientIdLabel;
            ClientSecretLabel.Text = Strings.JiraClientSecretLabel;
            ApplyButton.Content = Strings.OkCommand;
            CancelButton.Content = Strings.CancelCommand;
            Progress.Title = Strings.JiraAuthorizing;

            WebView.OnNavigating += OnWebViewNavigating;
            ErrorInfo.Cancel += (s, e) => DialogResult = false;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            ViewModel.FinishSignInAsync = finishSignIn;
            ViewModel.Initialize(client, this);
            // Navigation is scheduled only if the model is in the web view state right after
            // Initialize. Otherwise nothing is navigated at Ready.
            if (ViewModel.IsWebViewState)
            {
                Ready += (s, e) => StartSiteNavigation();
            }
        }

        public JiraDataCenterSignInModel ViewModel => ((JiraDataCenterSignInModelKeeper)Resources["ViewModelKeeper"]).Model;

        public void StartSiteNavigation()
        {
            // The site URI is normalized, any trailing slash is trimmed, and "/authorize" is
            // appended. For example, "base/x/" becomes "base/x/authorize". The state code sent
            // here has to match the CurrentStateCode checked on the redirect.
            WebView.Navigate(JiraSignInUtilities.BuildAuthorizeUri(
                new UriBuilder(ViewModel.AuthorizationUri).Uri.AbsoluteUri.TrimEnd('/') + "/authorize",
                ViewModel.ClientId, ViewModel.Scopes, ViewModel.NewStateCode));
        }

        private void OnWebViewNavigating(Uri uri, out bool cancel)
        {
            // True means the uri is the redirect for the current state code. It is then cancelled
            // and handled below instead of loaded.
            cancel = JiraSignInUtilities.TryReadRedirect(uri, ViewModel.CurrentStateCode, out var code, out var error);
            if (cancel)
            {
                if (code != null)
                {
                    ViewModel.TokenCodeCommand.Execute(code);
                }
                else
                {
                    ViewModel.ErrorStateCommand.Execute(error);
                }
            }
        }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }
    }
}
