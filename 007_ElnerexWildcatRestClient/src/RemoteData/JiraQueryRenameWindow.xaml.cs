/*
 * Rename dialog for a query. It hands the view model the query, the other queries and itself as
 * dialog service, and closes with whatever result the model requests.
 */
using System.Collections.Generic;
using Elnerex.UI.WPF.ViewModels;
using Strings = Elnerex.Wildcat.RestClient.Properties.Resources;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Renames a query of the import dialog; the name must differ from the other queries'.
    /// </summary>
    public partial class JiraQueryRenameWindow : Elnerex.UI.WPF.Controls.BaseWindow
    {
        public JiraQueryRenameWindow(JiraQuery query, IEnumerable<JiraQuery> queries, nint hostHwnd) : base(hostHwnd)
        {
            InitializeComponent();
            Title = Strings.JiraTitle;
            RenameButton.Content = Strings.RenameCommand;
            CancelButton.Content = Strings.CancelCommand;

            ViewModel.DialogService = this;
            ViewModel.Queries = queries;
            ViewModel.Query = query;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
        }

        public JiraQueryRenameViewModel ViewModel => (JiraQueryRenameViewModel)Resources["ViewModel"];

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            // Setting DialogResult closes the modal dialog; ShowQueryRenameWindow reads it as
            // whether the rename was confirmed.
            DialogResult = e.DialogResult;
        }
    }
}
