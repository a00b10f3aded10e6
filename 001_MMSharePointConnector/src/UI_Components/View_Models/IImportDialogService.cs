/*
 * Declares dialog services for view models. The connector service adds site login and an add-site
 * prompt. The import service adds renaming a query and asking for confirmation, and each of these
 * reports its result as a bool.
 */
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.SPConnector;
using Elnerex.UI.WPF;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Wpf.Ui.Controls;

namespace MMSharePointConnector.UI_Components.View_Models
{
    public interface ISPConnectorDialogService : IDialogService
    {
        Task<bool> LoginAsync(SiteConnectionViewModel scvm, bool assignName, IEnumerable<string> existingNames, CancellationToken cancellationToken);

        bool ShowAddNewSiteWindow(out string siteUrl);
    }

    public interface IImportDialogService : ISPConnectorDialogService
    {
        bool ShowRenameQueryWindow(QueryViewModel query, IEnumerable<string> existingNames);

        /// <summary>
        /// The optional texts and appearance default to null when callers omit them.
        /// </summary>
        bool ShowConfirmationWindow(string message, string details, string confirmText = null, string cancelText = null, ControlAppearance? confirmAppearance = null);
    }
}
