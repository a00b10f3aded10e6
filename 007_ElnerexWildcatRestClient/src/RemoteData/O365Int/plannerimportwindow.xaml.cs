/*
 * The Planner import dialog and the dialog service its view model calls back into. Each
 * constructor builds a PlannerImportViewModel, initializes it with the client (and optionally an
 * existing query) and this window, and then wires it up in Init. The view model drives user
 * prompts through the public methods, each opening a modal child window owned by this one, and
 * closes the dialog by raising RequestCloseDialog. Closing the window by other means is sent
 * through the view model's cancel command.
 */
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using Wpf.Ui.Controls;

using ViewModels = Elnerex.Wildcat.RestClient.RemoteData.O365Int.PlannerImportViewModel;
using Strings = Elnerex.Wildcat.RestClient.Properties.Resources;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// PlannerImportWindow embodies the 'Import Plans' dialog box 
    /// and related functionality.
    /// </summary>
    public partial class PlannerImportWindow : BaseWindow, IBaseImportDialogService<PlannerQuery>, IBaseDialogService
    {
        #region Construction 
        public PlannerImportWindow(IPlannerDataClient client) : base(client.Host.HostHWND)
        {
            // The view model gets this window as its dialog service before Init, so its prompts
            // have a window to use.
            PlannerImportViewModel viewModel = new PlannerImportViewModel();
            viewModel.Initialize(client, this);
            Init(viewModel);
        }
        public PlannerImportWindow(IPlannerDataClient client, PlannerQuery query) : base(client.Host.HostHWND)
        {
            PlannerImportViewModel viewModel = new PlannerImportViewModel();
            viewModel.Initialize(client, query, this);
            Init(viewModel);
        }

        #endregion Construction 
        #region public properties 
        public PlannerImportViewModel ViewModel { get; private set; }
        #endregion properties
        #region public methods 
        public void ShowErrorMessage (string message, Exception e = null)
        {
            // The error box uses CancelText null in place of the "Cancel" default and the Caution
            // appearance. Details shows the exception message, or null when no exception is given.
            PlannerConfirmationWindow errorWindow = new PlannerConfirmationWindow
            {
                Owner = this,
                Title = Strings.PlannerImportTitle,
                Message = message,
                Details = e?.Message,
                CancelText = null,
                ConfirmText = Strings.OkCommand,
                ConfirmAppearence = ControlAppearance.Caution
            };
            errorWindow.ShowDialog();
        }
        /// <summary>
        /// Create a new query with a default but unique name.
        /// </summary>
        public PlannerQuery CreateNewQuery()
        {
            // Find a default new query name that doesn't collide with an existing name.
            String name = StringUtilities.BuildUniqueName(Strings.QueryNameFormat,
                            ViewModel.Queries.Select(q => q.Model.Name), 1);
            return new PlannerQuery { Name = name };
        }
        /// <summary>
        /// UI for renaming a query.
        /// </summary>
        /// <param name="query">The query to be renamed.</param>
        /// <returns>True if the query was successfully renamed. False otherwise.</returns>
        public bool RenameQuery(PlannerQuery query)
        {
            var plannerImage = (ImageSource)Resources["PlannerDrawingImage"];
            // The rename dialog receives the current query models alongside the query being
            // renamed.
            List<PlannerQuery> queries = ViewModel.Queries.Select(q => q.Model).ToList();
            Window dialog = new BaseRenameQueryWindow(query, queries, plannerImage, Strings.PlannerImportTitle)
            {
                Owner = this
            };
            return dialog.ShowDialog() == true;
        }
        public bool RenameConnection()
        {
            var plannerImage = (ImageSource)Resources["PlannerDrawingImage"];
            Window dialog = new BaseRenameConnectionWindow(ViewModel.Client, plannerImage)
            {
                Owner = this
            };
            return dialog.ShowDialog() == true;
        }
        public bool ConfirmationQueryDelete(PlannerQuery query)
        {
            PlannerConfirmationWindow window = new PlannerConfirmationWindow
            {
                Owner = this,
                Title = Strings.PlannerImportTitle,
                Message = Strings.DeleteQueryMessage,
                Details = string.Format(Strings.DeleteQueryDetailsFormat, query.Name),
                ConfirmText = Strings.DeleteCommand,
                ConfirmAppearence = ControlAppearance.Danger,
                CancelText = Strings.CancelCommand
            };
            return window.ShowDialog() == true;
        }
        public bool ConfirmationSaveQueryChanges(PlannerQuery query)
        {
            // No ConfirmAppearence is set here, so the save prompt uses the Primary default.
            PlannerConfirmationWindow window = new PlannerConfirmationWindow
            {
                Owner = this,
                Title = Strings.PlannerImportTitle,
                Message = Strings.SaveModifiedQuery,
                Details = string.Format(Strings.SaveModifiedQueryDetailsFormat, query.Name),
                ConfirmText = Strings.SaveCommand,
                CancelText = Strings.CancelCommand
            };
            return window.ShowDialog() == true;
        }
        public bool ConfirmationConnectionDelete()
        {
            PlannerConfirmationWindow window = new PlannerConfirmationWindow
            {
                Owner = this,
                Title = Strings.PlannerImportTitle,
                Message = Strings.DeleteConnectionMessage,
                Details = string.Format(Strings.DeleteConnectionDetailsFormat, ViewModel.ConnectionName, ViewModel.Queries.Count),
                ConfirmText = Strings.DeleteCommand,
                ConfirmAppearence = ControlAppearance.Danger,
                CancelText = Strings.CancelCommand
            };
            return window.ShowDialog() == true;
        }
        #endregion public methods 
        #region Event handling 
        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            // Assigning DialogResult closes the modal window with the result the view model chose.
            DialogResult = e.DialogResult;
        }

        private void OnClosing(object sender, CancelEventArgs e)
        {
            // No DialogResult means the window is being closed some other way than through the
            // view model. The cancel command then runs if it can; if it cannot, the close is
            // blocked.
            if (!DialogResult.HasValue)
            {
                if (ViewModel.CancelCommand.CanExecute(sender))
                {
                    ViewModel.CancelCommand.Execute(sender);
                }
                else
                {
                    e.Cancel = true;
                }
            }
        }
        
        private void OnMaxItemCountFocusLost(object sender, RoutedEventArgs e)
        {
            // When the max item count box is left empty, its text is reset from the current
            // query's MaxItemCount. A null formatter or null count leaves it empty.
            if (sender is NumberBox box && string.IsNullOrEmpty(box.Text))
            {
                int? count = ViewModel.CurrentQuery?.Model?.Options.MaxItemCount;
                box.Text = box.NumberFormatter?.FormatInt(count) ?? string.Empty;
            }
        }
        #endregion Event handling
        #region private methods 
        private void Init(PlannerImportViewModel viewModel)
        {
            ViewModel = viewModel;
            // The close handler is subscribed before InitializeComponent, so a close request
            // raised while the window is being built is still handled.
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            // although initialized and already bound to the constructed 'ViewModel' above
            // there are certain actions that can cause the binding to be lost.
            InitializeComponent();
            // now bind it again
            // The view model model keeper needs to explicitly set its model
            // for proper data binding.
            PlannerImportViewModelKeeper vmKeeper = (PlannerImportViewModelKeeper)Resources["ModelKeeper"];
            // The ModelKeeper resource needs its model set by hand, and DataContext is set again
            // after InitializeComponent, so bindings point at this view model.
            vmKeeper.Model = ViewModel;
            DataContext = ViewModel;
        }
        #endregion private methods
    }
}
