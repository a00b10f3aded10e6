namespace MMSharePointConnector.UI_Components.View_Models
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using Data;
    using Elnerex.UI.WPF.Commands;
    using Elnerex.UI.WPF.ViewModels;
    using O365Comm.Columns;
    using O365Comm.Connectors;
    using SiteConnections;
    using SPConnector;
    using Utilities;

    /// <summary>
    /// The query window's model: a new query of the filter type, or a map part's query to edit. The user picks a
    /// site and its lists (each with a view and a field mapping) and sets the filters; OK writes them into the query.
    /// </summary>
    public class ImportViewModel : ObservableAsyncModel, IDialogResultViewModel, IListsInfo
    {
        private readonly CancellationTokenSource m_cancellation = new CancellationTokenSource();
        private readonly Dictionary<ListMappingViewModel, ObservableCollection<FieldMappingViewModel>> m_fieldMappings =
            new Dictionary<ListMappingViewModel, ObservableCollection<FieldMappingViewModel>>();
        private SiteConnectionViewModel m_selectedSite;
        private ListMappingViewModel m_selectedList;
        private ListMappingViewModel m_currentMappedList;
        private ObservableCollection<ListMappingViewModel> m_availableLists = new ObservableCollection<ListMappingViewModel>();

        internal ImportViewModel(QueryFilterType filterType, IImportDialogService dialogService, ISPConnector spConnector)
            : this(new QueryViewModel { FilterType = filterType }, ImportMode.NewQuery, dialogService, spConnector)
        {
        }

        /// <summary>Edits the definition in place: its lists, views, field mappings and filters are shown again.</summary>
        internal ImportViewModel(SyncDefinition syncDefinition, IImportDialogService dialogService, ISPConnector spConnector)
            : this(new QueryViewModel(syncDefinition), ImportMode.EditTopicQuery, dialogService, spConnector)
        {
            foreach (SPSiteListView listView in SelectedQuery.QueryListViews)
                MappedLists.Add(new ListMappingViewModel(listView) { IsMapped = true });
            foreach (Predicate predicate in SelectedQuery.Predicates)
                Filters.Add(new FilterViewModel(this, predicate));
            foreach (SPSiteConnection connection in SelectedQuery.SiteConnections)
            {
                if (!SiteConnections.Any(s => Utils.AreSiteUrlsEqual(s.SiteUrl, connection.SiteUrl)))
                    SiteConnections.Add(new SiteConnectionViewModel(connection, SPConnector));
            }
            CurrentMappedList = MappedLists.FirstOrDefault();
            SelectedSite = SiteConnections.FirstOrDefault(s => Utils.AreSiteUrlsEqual(s.SiteUrl, CurrentMappedList?.SiteUrl ?? string.Empty));
        }

        private ImportViewModel(QueryViewModel query, ImportMode mode, IImportDialogService dialogService, ISPConnector spConnector)
        {
            SelectedQuery = query;
            Mode = mode;
            DialogService = dialogService;
            SPConnector = spConnector;
            SiteConnections = new ObservableCollection<SiteConnectionViewModel>(
                AppSiteConnections.Connections.Items.Select(c => new SiteConnectionViewModel(c, spConnector)));
            AddListCommand = new RelayCommand(_ => addList(), _ => SelectedList?.CurrentList != null);
            RemoveListCommand = new RelayCommand(_ => removeList(), _ => CurrentMappedList != null);
            AddFilterCommand = new RelayCommand(_ => Filters.Add(new FilterViewModel(this)), _ => MappedLists.Any());
            RemoveFilterCommand = new RelayCommand(filter => Filters.Remove(filter as FilterViewModel));
            OkCommand = new RelayCommand(_ => ok(), _ => !string.IsNullOrWhiteSpace(SelectedQuery.Name) && MappedLists.Any() && !IsBusy);
            CancelCommand = new RelayCommand(_ => close(false));
        }

        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        public ImportMode Mode { get; }

        public QueryViewModel SelectedQuery { get; }

        public ObservableCollection<SiteConnectionViewModel> SiteConnections { get; }

        /// <summary>The site whose lists are offered; choosing it signs in and reads its lists.</summary>
        public SiteConnectionViewModel SelectedSite
        {
            get { return m_selectedSite; }
            set
            {
                if (m_selectedSite == value)
                    return;
                m_selectedSite = value;
                NotifyPropertyChanged();
                SiteLoading = value == null ? Task.CompletedTask : loadSiteAsync(value);
            }
        }

        /// <summary>The reading of the selected site's lists (done when the lists are offered).</summary>
        internal Task SiteLoading { get; private set; } = Task.CompletedTask;

        /// <summary>The selected site's lists of the query's kind (lists, or document libraries).</summary>
        public ObservableCollection<ListMappingViewModel> AvailableLists
        {
            get { return m_availableLists; }
            private set
            {
                m_availableLists = value;
                NotifyPropertyChanged();
            }
        }

        public ListMappingViewModel SelectedList
        {
            get { return m_selectedList; }
            set
            {
                m_selectedList = value;
                NotifyPropertyChanged();
            }
        }

        /// <summary>The lists of the query, each with its view and field mappings.</summary>
        public ObservableCollection<ListMappingViewModel> MappedLists { get; } = new ObservableCollection<ListMappingViewModel>();

        IEnumerable<ListMappingViewModel> IListsInfo.MappedLists => MappedLists;

        /// <summary>The mapped list whose view and field mappings are shown.</summary>
        public ListMappingViewModel CurrentMappedList
        {
            get { return m_currentMappedList; }
            set
            {
                m_currentMappedList = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged(nameof(FieldMappings));
            }
        }

        public ObservableCollection<FieldMappingViewModel> FieldMappings => fieldMappingsOf(CurrentMappedList);

        /// <summary>The columns of all mapped lists (the first of each name), which the filters offer.</summary>
        public ObservableCollection<BaseColumn> MergedSchema { get; } = new ObservableCollection<BaseColumn>();

        public ObservableCollection<FilterViewModel> Filters { get; } = new ObservableCollection<FilterViewModel>();

        public ICommand AddListCommand { get; }
        public ICommand RemoveListCommand { get; }
        public ICommand AddFilterCommand { get; }
        public ICommand RemoveFilterCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        private IImportDialogService DialogService { get; }

        private ISPConnector SPConnector { get; }

        private async Task loadSiteAsync(SiteConnectionViewModel site)
        {
            BeginAsyncTask();
            try
            {
                var lists = new List<List>();
                if ((site.IsAuthenticated || await DialogService.LoginAsync(site, false, SiteConnections.Select(s => s.DisplayName), m_cancellation.Token))
                    && await site.ReadSiteInfoAsync(false, m_cancellation.Token))
                {
                    lists = await site.GetListsInfoAsync(site.SiteConnection.GetSite().Lists.Where(isOfQueryKind), m_cancellation.Token) ?? lists;
                }
                if (site != m_selectedSite)
                    return;
                AvailableLists = new ObservableCollection<ListMappingViewModel>(lists.Select(l => new ListMappingViewModel(site.SiteConnection, l)));
                SelectedList = AvailableLists.FirstOrDefault();
                updateMergedSchema();
                NotifyPropertyChanged(nameof(FieldMappings));
            }
            catch (OperationCanceledException)
            {
            }
            finally
            {
                EndAsyncTask();
            }
        }

        private bool isOfQueryKind(List list)
        {
            bool isLibrary = list.ListType == List.ListTypes.DocumentLibrary;
            return !list.Hidden && (SelectedQuery.FilterType == QueryFilterType.All || isLibrary == (SelectedQuery.FilterType == QueryFilterType.Documents));
        }

        private void addList()
        {
            var mapped = new ListMappingViewModel(SelectedList.SiteConnection, SelectedList.CurrentList, SelectedList.ViewID) { IsMapped = true };
            MappedLists.Add(mapped);
            CurrentMappedList = mapped;
            if (string.IsNullOrWhiteSpace(SelectedQuery.Name))
                SelectedQuery.Name = mapped.ListName;
            updateMergedSchema();
        }

        private void removeList()
        {
            m_fieldMappings.Remove(CurrentMappedList);
            MappedLists.Remove(CurrentMappedList);
            CurrentMappedList = MappedLists.FirstOrDefault();
            updateMergedSchema();
        }

        /// <summary>The fields a mapped list maps: those the query keeps or, for a new list, its view's columns.</summary>
        private static List<SPFieldMapping> mappedFields(ListMappingViewModel mappedList)
        {
            return mappedList.FieldMappings.Any()
                ? mappedList.FieldMappings.ToList()
                : SPMappingUtilities.CreateMappingForViewColumns(mappedList.CurrentList, mappedList.CurrentView, true).ToList();
        }

        /// <summary>
        /// The field mappings the window shows for a mapped list: its mapped fields, then the list's other columns
        /// unmapped. A change of view maps that view's columns.
        /// </summary>
        private ObservableCollection<FieldMappingViewModel> fieldMappingsOf(ListMappingViewModel mappedList)
        {
            List list = mappedList?.CurrentList;
            if (list?.Schema == null)
                return new ObservableCollection<FieldMappingViewModel>();
            if (!m_fieldMappings.TryGetValue(mappedList, out var fieldMappings))
            {
                List<SPFieldMapping> mapped = mappedFields(mappedList);
                IEnumerable<SPFieldMapping> unmapped = list.Schema.Values
                    .Where(c => !c.Hidden && !c.IsSystemColumn() && !mapped.Any(m => m.InternalName == c.Name))
                    .Select(c => SPMappingUtilities.GetSPFieldMapping(c, list));
                fieldMappings = new ObservableCollection<FieldMappingViewModel>(
                    mapped.Where(m => list.Schema.ContainsKey(m.InternalName)).Select(m => fieldMapping(list, m, true))
                        .Concat(unmapped.Select(m => fieldMapping(list, m, false))));
                m_fieldMappings[mappedList] = fieldMappings;
                mappedList.PropertyChanged += (sender, e) =>
                {
                    if (e.PropertyName != nameof(ListMappingViewModel.CurrentView))
                        return;
                    mappedList.FieldMappings = null;
                    m_fieldMappings.Remove(mappedList);
                    NotifyPropertyChanged(nameof(FieldMappings));
                };
            }
            return fieldMappings;
        }

        private static FieldMappingViewModel fieldMapping(List list, SPFieldMapping mapping, bool isMapped)
        {
            return new FieldMappingViewModel(mapping, SPMappingUtilities.GetAvailableTopicFields(list.Schema[mapping.InternalName], list), isMapped);
        }

        private void updateMergedSchema()
        {
            MergedSchema.Clear();
            foreach (BaseColumn column in MappedLists.Select(l => l.CurrentList).Where(l => l?.Schema != null).SelectMany(l => l.Schema.Values))
            {
                if (!column.Hidden && !MergedSchema.Any(c => c.Name == column.Name))
                    MergedSchema.Add(column);
            }
            NotifyPropertyChanged(nameof(MergedSchema));
            NotifyPropertyChanged(nameof(IListsInfo.MappedLists));
        }

        /// <summary>
        /// Writes the lists (with their views and the fields the window shows mapped, or their mapped fields when it
        /// showed none) and the complete filters into the query.
        /// </summary>
        private void ok()
        {
            foreach (ListMappingViewModel mappedList in MappedLists.Where(l => l.CurrentList?.Schema != null))
            {
                mappedList.FieldMappings = m_fieldMappings.TryGetValue(mappedList, out var shown)
                    ? shown.Where(f => f.IsMapped).Select(f => f.FieldMapping).ToList()
                    : mappedFields(mappedList);
            }
            SelectedQuery.SetMappedLists(MappedLists);
            SelectedQuery.Predicates = Filters.Where(f => f.IsComplited).Select(f => f.ToPredicate()).ToList();
            SelectedQuery.IsMultilistQuery = MappedLists.Count > 1;
            close(true);
        }

        private void close(bool confirmed)
        {
            m_cancellation.Cancel();
            RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(confirmed));
        }
    }
}
