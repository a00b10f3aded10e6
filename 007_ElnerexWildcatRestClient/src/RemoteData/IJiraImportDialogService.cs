/*
 * Dialog calls for the import UI: rename a query against its sibling queries, rename a site, ask
 * for confirmation and show errors. The rename and confirmation calls return a bool.
 */
using Elnerex.UI.WPF;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Wpf.Ui.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Navigation result callback that carries the URI, a success flag and the HTTP status code as
    /// an int.
    /// </summary>
    public delegate void OnNavigatedHandler(Uri uri, bool isSuccess, int httpStatusCode);
    public interface IJiraImportDialogService : IDialogService
    {
        bool ShowQueryRenameWindow(JiraQuery query, IEnumerable<JiraQuery> queries);
        bool ShowSiteRenameWindow(JiraDataClient site);
        /// <summary>
        /// The confirm text, cancel text and confirm appearance are optional and default to null.
        /// </summary>
        bool ShowConfirmationWindow(
            string message,
            string details,
            string confirmText = null,
            string cancelText = null,
            ControlAppearance? confirmAppearance = null);
        Task ShowErrorMessageAsync(string message, Exception e = null);
    }
}
