using System;
using System.ComponentModel;
using System.Windows;

using MMSharePointConnector.UI_Components.View_Models;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;

namespace MMSharePointConnector.UI_Components.Windows
{
    /// <summary>
    /// Interaction logic for ProgressWindow.xaml
    /// </summary>
    public partial class ProgressWindow : BaseWindow
    {
        /// <summary>
        /// Class constructor
        /// </summary>
        public ProgressWindow(IProgressViewModel progressViewModel, System.IntPtr parentHwnd = default) : base(parentHwnd)
        {
            // The view model is given this window as its dialog service before the close handler
            // and DataContext are set, so bindings see a fully wired model.
            InitializeComponent();
            ProgressViewModel = progressViewModel;
            // Use this dialog as view for ViewModel dialog service
            ProgressViewModel.DialogService = this; 
            ProgressViewModel.RequestCloseDialog += OnRequestCloseWindow;
            DataContext = ProgressViewModel;
        }
        private IProgressViewModel ProgressViewModel { get; }

        /// <summary>
        /// The task starts only once the window is shown, so the progress bar is visible while it
        /// runs.
        /// </summary>
        private async void OnLoadedAsync(object sender, RoutedEventArgs e)
        {
            await ProgressViewModel.StartAsync();
        }

        private void OnClosing(object sender, CancelEventArgs e)
        {
            if (DialogResult == null)
            {
                // Execute OnClosing only if the window is closed in an unconventional way (via close button or keyboard shortcut)
                // Otherwise we assume the respective command should have been executed properly     
                // This method also prevents execution of the cancel command in those cases              
                ProgressViewModel.CloseCommand?.Execute(e);
            }
        }

        /// <summary>
        /// Setting DialogResult closes the modal window; OnClosing then sees a non-null result and
        /// skips CloseCommand.
        /// </summary>
        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }
    }
}
