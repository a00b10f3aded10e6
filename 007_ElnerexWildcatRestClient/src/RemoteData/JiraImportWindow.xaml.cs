/*
 * Hosts the import view model and acts as its dialog service. The constructor creates the model,
 * hooks its close request and initializes it with this window. The model then calls back here for
 * the rename, confirmation and error windows. Setting DialogResult from the close request ends the
 * modal dialog.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using Elnerex.UI.WPF.ViewModels;
using Strings = Elnerex.Wildcat.RestClient.Properties.Resources;
using Wpf.Ui.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// The Jira import dialog: creates a query (new) or edits one (with a query), see
    /// JiraImportViewModel.
    /// </summary>
    public partial class JiraImportWindow : Elnerex.UI.WPF.Controls.BaseWindow, IJiraImportDialogService
    {
        /// <summary>
        /// New-query form: it passes a null query, so the view model starts a fresh query and the
        /// button reads Import.
        /// </summary>
        public JiraImportWindow(JiraDataClient client, nint hostHwnd) : this(client, null, hostHwnd)
        {
        }

        public JiraImportWindow(JiraDataClient client, JiraQuery query, nint hostHwnd) : base(hostHwnd)
        {
            InitializeComponent();
            Title = Strings.JiraImportTitle;
            DoneButton.Content = query == null ? Strings.ImportCommand : Strings.DoneLabel;
            CancelButton.Content = Strings.CancelCommand;
            ListStyleComboBox.ItemsSource = Enum.GetValues(typeof(JiraQueryListStyle));
            LinkStyleComboBox.ItemsSource = Enum.GetValues(typeof(JiraQueryLinkStyle));
            ResourcesComboBox.ItemsSource = Enum.GetValues(typeof(JiraQueryResources));

            ((JiraImportViewModelKeeper)Resources["ViewModelKeeper"]).Model = new JiraImportViewModel();
            // Subscribing before Initialize means the handler is already in place when Initialize
            // starts the first loads.
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            ViewModel.Initialize(client, query, this);
        }

        public JiraImportViewModel ViewModel => ((JiraImportViewModelKeeper)Resources["ViewModelKeeper"]).Model;

        public bool ShowQueryRenameWindow(JiraQuery query, IEnumerable<JiraQuery> queries)
        {
            // A dialog closed without a result counts as not renamed.
            return new JiraQueryRenameWindow(query, queries, WindowInterop.Handle).ShowDialog() ?? false;
        }

        public bool ShowSiteRenameWindow(JiraDataClient site)
        {
            var window = new JiraSiteRenameWindow(site) { Owner = this };
            return window.ShowDialog() ?? false;
        }

        public bool ShowConfirmationWindow(string message, string details, string confirmText = null, string cancelText = null, ControlAppearance? confirmAppearance = null)
        {
            var text = string.IsNullOrEmpty(details) ? message : string.Join("\n", message, details);
            // The message and details go on separate lines, and only Yes returns true.
            return System.Windows.MessageBox.Show(this, text, Title, MessageBoxButton.YesNo) == System.Windows.MessageBoxResult.Yes;
        }

        public Task ShowErrorMessageAsync(string message, Exception e = null)
        {
            return JiraUIUtilities.ShowErrorMessageAsync(this, message, e);
        }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            // Setting DialogResult on a modal WPF window closes it with that result.
            DialogResult = e.DialogResult;
        }
    }
}
