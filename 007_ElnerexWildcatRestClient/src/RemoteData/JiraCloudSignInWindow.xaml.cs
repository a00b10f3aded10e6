/*
 * Hosts JiraCloudSignInViewModel in a window. It connects the web view's navigations, the site
 * list's Ok, the error pane's Cancel and the model's close request, and starts sign-in when the
 * window is Ready.
 */
using System;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.ViewModels;
using Strings = Elnerex.Wildcat.RestClient.Properties.Resources;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Cloud sign-in (see JiraCloudSignInViewModel); the chosen site and its tokens go to
    /// finishSignIn.
    /// </summary>
    public partial class JiraCloudSignInWindow : Elnerex.UI.WPF.Controls.BaseWindow, IJiraCloudSignInDialogService
    {
        public JiraCloudSignInWindow(JiraDataClient client, nint hostHwnd, JiraDataCenterSignInModel.FinishSignInDelegate finishSignIn) : base(hostHwnd)
        {
            InitializeComponent();
            Title = Strings.JiraSignInTitle;
            Progress.Title = Strings.JiraAuthorizing;

            WebBrowser.OnNavigating += OnWebViewNavigating;
            // The selected site goes through the command, whose check accepts only a JiraResource.
            ResourcesList.Ok += (s, e) => ViewModel.SelectResourceCommand.Execute(ResourcesList.SelectedResource);
            ErrorInfo.Cancel += (s, e) => DialogResult = false;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            ViewModel.PropertyChanged += (s, e) =>
            {
                // The site list receives the sites each time the model replaces Resources.
                if (e.PropertyName == nameof(JiraCloudSignInViewModel.Resources))
                {
                    ResourcesList.AllResources = ViewModel.Resources;
                }
            };
            // The delegate and Initialize are set before Ready fires StartSignIn, which needs the
            // client and this window as the dialog service.
            ViewModel.FinishSignInAsync = finishSignIn;
            ViewModel.Initialize(client, this);
            Ready += (s, e) => ViewModel.StartSignIn();
        }

        public JiraCloudSignInViewModel ViewModel => (JiraCloudSignInViewModel)Resources["ViewModel"];

        public IWebViewService WebView => WebBrowser;

        private void OnWebViewNavigating(Uri uri, out bool cancel)
        {
            // True from the model means this was the redirect, so the web view does not load it.
            cancel = ViewModel.ProcessNavigation(uri);
        }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }
    }
}
