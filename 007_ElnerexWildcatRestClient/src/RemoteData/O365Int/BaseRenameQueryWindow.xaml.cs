/*
 * Hosts a rename dialog for a query. The constructor hands the query, the list of queries, the
 * title and the window itself (as dialog service) to a view model kept in the window's resources.
 * The view model later ends the dialog by raising RequestCloseDialog, and its result becomes the
 * window's DialogResult.
 */
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public partial class BaseRenameQueryWindow : BaseWindow
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="BaseRenameQueryWindow"/> class.
        /// </summary>
        /// <param name="query">The query.</param>
        /// <param name="queries">The queries.</param>
        /// <param name="queryImageSource">The query image source.</param>
        /// <param name="dialogTitle">The dialog title.</param>
        public BaseRenameQueryWindow(IBaseQuery query,
                                     IEnumerable<IBaseQuery> queries,
                                     ImageSource? queryImageSource = null,
                                     string dialogTitle = "")
        {
            // Must run before any ViewModel access, because the XAML load is what places the view
            // model in Resources under the key ViewModel.
            InitializeComponent();

            ViewModel.Query = query;
            ViewModel.Queries = queries;
            ViewModel.DialogService = this;
            ViewModel.DialogTitle = dialogTitle; 
            ViewModel.RequestCloseDialog += OnRequestClodeWindow;

            // With no image given, the view model's image keeps whatever size and margin it
            // already had; a supplied image is shown at 60 by 60.
            if (queryImageSource != null)
            {
                ViewModel.QueryImageSource.Source = queryImageSource;
                ViewModel.QueryImageSource.Height = 60;
                ViewModel.QueryImageSource.Width = 60;
                ViewModel.QueryImageSource.Marging = new Thickness(10, 20, 10, 3);
            }
        }

        public BaseRenameQueryViewModel ViewModel
        {
            get { return (BaseRenameQueryViewModel)this.Resources["ViewModel"]; }
        }

        #region IDialogService Members

        /// <summary>
        /// Setting DialogResult on a window opened with ShowDialog closes it and hands that value
        /// back to the caller.
        /// </summary>
        private void OnRequestClodeWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }

        #endregion
    }
}
