/*
 * Hosts the web share page in a WPF dialog. The constructor attaches to an optional native parent,
 * loads the markup and fills the view model from its resources. When the window is created, the
 * client's access token is refreshed, and only after that succeeds does the web view navigate to
 * the share URL on the UI thread. A navigation to a #close fragment ends the dialog with true and
 * cancel ends it with false. Closing cancels a pending refresh and waits behind a progress form
 * before disposing.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using Microsoft.Win32;
using Elnerex.IO.Utilities;
using Elnerex.UI.Controls;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.Wildcat.RestClient.InnovationCloud;
using Elnerex.Wildcat.RestClient.Properties;
using Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud;
using Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI;
using Elnerex.Wildcat.RestClient.Utils;
using MessageBox = System.Windows.MessageBox;
using MessageBoxButton = System.Windows.MessageBoxButton;
using MessageBoxImage = System.Windows.MessageBoxImage;
using MessageBoxOptions = System.Windows.MessageBoxOptions;
using MessageBoxResult = System.Windows.MessageBoxResult;
using Window = System.Windows.Window;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    /// <summary>
    /// Interaction logic for ShareFileWindow.xaml
    /// </summary>
    public partial class ShareFileWindow 
        : Window
    {
        private WindowInteropHelper WindowInterop { get; set; }

        /// <summary>
        /// The instance is the one declared as the "ViewModel" resource in the markup, so it is
        /// read only after InitializeComponent.
        /// </summary>
        private ShareFileViewModel ViewModel => (ShareFileViewModel)Resources["ViewModel"];

        private const string c_blankUri = "about:blank";

        static ShareFileWindow()
        {
            UIUtilities.InitializeWpfUi();
        }

        /// <summary>
        /// Cancels the refresh continuation when the window closes; disposed in OnClosed.
        /// </summary>
        private CancellationTokenSource m_cts = new CancellationTokenSource();
        /// <summary>
        /// Set in OnCreated; stays null if the window closes before it is created.
        /// </summary>
        private Task m_initTask;

        public ShareFileWindow(
            string fileId, 
            IDesktopServerClient desktopClient,
            string lang,
            IntPtr parentHwnd = default)
        {
            WindowInterop = new WindowInteropHelper(this);

            if (parentHwnd != IntPtr.Zero)
            {
                WindowInterop.Owner = parentHwnd;
                Appearence.CenterInOwner(this, parentHwnd);
            }

            InitializeComponent();

            // These run after InitializeComponent because the view model lives in the markup
            // resources; each assignment also raises a ShareUri change.
            ViewModel.FileId = fileId;
            ViewModel.Lang = lang;
            ViewModel.DesktopServerClient = desktopClient;
        }
       
        /// <summary>
        /// Runs once the native window exists. The continuation uses OnlyOnRanToCompletion, so a
        /// failed or cancelled refresh never navigates. Dispatcher.Invoke at Send priority moves
        /// the navigation onto the UI thread, because the continuation may run on another thread.
        /// </summary>
        private void OnCreated(object sender, EventArgs e)
        {
            // The same token guards both the continuation and the dispatcher call, so cancelling
            // from OnClosed can stop navigation at either stage.
            var token = m_cts.Token;
            // Update access token to be sure that it is not expired.
            // Token is expiring without us knowing, so we need to to refresh the token ourself.
            m_initTask = ViewModel.DesktopServerClient.RefreshAccessTokenAsync(token).ContinueWith(
                _ => Dispatcher.Invoke(
                    () => WebView.Navigate(ViewModel.ShareUri),
                    DispatcherPriority.Send,
                    token),
                token,
                TaskContinuationOptions.OnlyOnRanToCompletion,
                TaskScheduler.Current);
        }

        private void OnNavigated(Uri uri, bool isSuccess, int httpStatusCode)
        {
        }

        /// <summary>
        /// Called before each navigation. A URL fragment of #close is treated as the signal to
        /// finish, so that navigation is cancelled, loading is stopped and the dialog closes with
        /// true.
        /// </summary>
        private void OnNavigating(Uri uri, out bool cancel)
        {
            cancel = false;

            // Fragment includes the leading '#' and the match ignores case, so
            // ".../index.html#Close" matches.
            if (uri.Fragment?.Equals("#close", StringComparison.OrdinalIgnoreCase) == true)
            {
                cancel = true;

                WebView.Stop();
                // Setting DialogResult closes a window shown with ShowDialog.
                DialogResult = true;
            }
        }

        private void OnCancel(object sender, EventArgs e)
        {
            DialogResult = false;
        }

        /// <summary>
        /// If the refresh task is still running, it is cancelled and a modal progress form holds
        /// here until that task ends. A task that was never started or has already completed goes
        /// straight to disposal.
        /// </summary>
        private void OnClosed(object sender, EventArgs e)
        {
            if (!(m_initTask?.IsCompleted ?? true))
            {
                try
                {
                    m_cts.Cancel();
                    // Sets up the context that the Post call below uses to close the progress
                    // form.
                    RestSyncronizationContext.SetSynchronizationContext();
                    using (var progress = new ProgressForm(Properties.Resources.WaitLabel, RemoteUIUtils.LoginVisibilityDelay))
                    {
                        // A plain ContinueWith runs after success, failure or cancellation, so the
                        // form's close is requested however the refresh ends.
                        m_initTask.ContinueWith(
                            (t) => RestSyncronizationContext.Post(
                                (_) => progress?.Close(),
                                null));
                        // Blocks until the continuation closes the form, with this window's native
                        // handle as owner.
                        progress.ShowDialog(new Win32Window(WindowInterop.Handle));
                    }
                }
                catch { /* Progress form disposed or closed */ }
            }

            // The token source and the web view are released last, after any pending refresh has
            // been waited for.
            m_cts.Dispose();
            (WebView as IDisposable)?.Dispose();
        }

        private bool IsNavigationCodeSucceeded(Uri uri,  int httpStatusCode)
        {
            if (httpStatusCode > 0 && httpStatusCode < 399)
            {
                return true;
            }

            switch (httpStatusCode)
            {
                case 401:
                case 403:
                case 511:   
                    return true;

                default:
                     return false;
            }
        }
    }
}
