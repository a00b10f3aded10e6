namespace MMSharePointConnector.UI_Components.View_Models
{
    using System;
    using System.Windows.Input;
    using Data;
    using Elnerex.UI.WPF.Commands;
    using Elnerex.UI.WPF.ViewModels;

    /// <summary>
    /// The query window's model: the query being made (a new one of the filter type) or edited (a
    /// map part's definition); OK and Cancel close the window.
    /// </summary>
    public class ImportViewModel : ObservableModel, IDialogResultViewModel
    {
        internal ImportViewModel(QueryFilterType filterType)
        {
            SelectedQuery = new QueryViewModel { FilterType = filterType };
            Mode = ImportMode.NewQuery;
            OkCommand = new RelayCommand(_ => close(true), _ => SelectedQuery.Validate(out bool changed));
            CancelCommand = new RelayCommand(_ => close(false));
        }

        internal ImportViewModel(SyncDefinition syncDefinition)
            : this(syncDefinition.QueryFilterType)
        {
            SelectedQuery = new QueryViewModel(syncDefinition);
            Mode = ImportMode.EditTopicQuery;
        }

        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        public ImportMode Mode { get; }

        public QueryViewModel SelectedQuery { get; }

        public ICommand OkCommand { get; }

        public ICommand CancelCommand { get; }

        private void close(bool confirmed)
        {
            RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(confirmed));
        }
    }
}
