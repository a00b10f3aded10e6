/*
 * Hosts the SendTopicsViewModel and serves as its dialog service, handling site login and the
 * add-new-site prompt. A one-slot semaphore is taken in the constructor and released in OnLoaded,
 * so LoginAsync waits until the window handle exists and can be passed to authentication as the
 * owner window. Closing by the title bar or a keyboard shortcut goes through the view model's
 * cancel command, or is refused when that command cannot run. After close, the view model and the
 * semaphore are disposed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

using MMSharePointConnector.UI_Components.View_Models;

using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;

using O365Comm.Utilities;
using MMSharePointConnector.Properties;
using static O365Comm.Connectors.List;
using MMSharePointConnector.UI_Components.Controls;
using Win32Window = DraraVan.Utilities.Win32Window;

namespace MMSharePointConnector.UI_Components.Windows
{
    /// <summary>
    /// Interaction logic for SendTopicsWindow.xaml
    /// </summary>
    public partial class SendTopicsWindow : BaseWindow, ISPConnectorDialogService
    {
        /// <summary>
        /// Created with a count of one, so only one LoginAsync at a time holds it, and none before
        /// OnLoaded.
        /// </summary>
        private SemaphoreSlim m_busySemaphore = new SemaphoreSlim(1);

        internal SendTopicsViewModel ViewModel { get; }

        /// <summary>
        /// Class constructor
        /// </summary>
        public SendTopicsWindow(IEnumerable<ListTypes> listTypes, IntPtr parentHwnd, bool useMsListsIcon = true) : base(parentHwnd)
        {
            InitializeComponent();
            InitializeResources(useMsListsIcon);
            
            // Just lock semaphore without waiting - will be released on OnLoaded
            _ = m_busySemaphore.Wait(0);      

            // Passes this window as the dialog service, which is how the view model reaches
            // LoginAsync and ShowAddNewSiteWindow.
            ViewModel = new SendTopicsViewModel(listTypes, this, new SPConnector.SPConnector());
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            DataContext = ViewModel;
        }

        private System.Windows.Forms.IWin32Window Win32Window { get; set; }

        public async Task<bool> LoginAsync(SiteConnectionViewModel scvm, bool assignName, IEnumerable<string> existingNames, CancellationToken cancellationToken)
        {
            bool result = false;
            bool lockSuccessful = false;
            try
            {
                // If the 20-second wait times out, lockSuccessful stays false and authentication
                // still runs, without the lock.
                lockSuccessful = await m_busySemaphore.WaitAsync(TimeSpan.FromSeconds(20), cancellationToken);
                result = await scvm.AuthenticateAsync(assignName, existingNames, cancellationToken, Win32Window);
            }
            catch (OperationCanceledException) 
            {
                // Cancellation is rethrown to the caller; any other exception is only logged, and
                // false is returned.
                throw;
            }
            catch (Exception e)
            {
                Logging.LogException(e, "LoginAsync");
            }
            finally
            {
                // Releases only a slot this call acquired, so the count never rises above one.
                if (lockSuccessful)
                    _ = m_busySemaphore.Release();
            }

            return result;
        }

        public bool ShowAddNewSiteWindow(out string siteUrl)
        {
            var dialog = new AddNewSite { Owner = this };
            var res = dialog.ShowDialog();
            // A cancelled dialog, or one closed without a result, yields false and a null URL.
            siteUrl = res.GetValueOrDefault() ? dialog.SiteUrl : null;
            return res.GetValueOrDefault();
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The handle exists only once the window has loaded, and releasing here lets any
            // pending LoginAsync continue.
            Win32Window = new Win32Window(WindowInterop.Handle);
            _ = m_busySemaphore.Release();
        }

        private void OnClosing(object sender, CancelEventArgs e)
        {
            // A null DialogResult means the view model did not request this close.
            if (DialogResult == null)
            {
                // Execute OnClosing only if the window is closed in an unconventional way (via close button or keyboard shortcut)
                // Otherwise we assume the respective command should have been executed properly     
                // This OnClosing method also prevents execution of the cancel command in those cases  
                if (ViewModel.CancelCommand.CanExecute(e))
                    ViewModel.CancelCommand.Execute(e);
                else
                    e.Cancel = true;
            }
        }

        private void OnClosed(object sender, EventArgs e)
        {
            // Runs after closing, so nothing below may use the view model or the semaphore again.
            ViewModel.Dispose();
            m_busySemaphore.Dispose();
        }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }

        private void OnMenuButtonClick(object sender, RoutedEventArgs e)
        {
            // Opens the button's context menu on a normal click, anchored to the button.
            if (sender is Button button && button.ContextMenu != null)
            {
                button.ContextMenu.PlacementTarget = button;
                button.ContextMenu.IsOpen = true;
            }
        }

        private void InitializeResources(bool useMsListsIcon)
        {
            // Set dialog icon
            try
            {
                // Any failure to load the icon is swallowed, leaving the default icon; the title
                // is still set.
                var iconPath = MMUtils.GetCmdImagePath(useMsListsIcon ? Properties.Resources.Cmd_Ms_Lists_MainButton_Title : Properties.Resources.Cmd_Sharepoint_Documents_MainButton_Title, true);
                Icon = new BitmapImage(new Uri(iconPath, UriKind.Absolute));
            } catch (Exception) { }

            Title = useMsListsIcon ? Properties.Resources.Dialog_CreateItem_TitleSendToMsList : Properties.Resources.Dialog_CreateItem_TitleSendTo;
        }
    }
}
