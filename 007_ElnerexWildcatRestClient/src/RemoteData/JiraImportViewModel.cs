/*
 * Drives the Jira import dialog as a chain of loads. Choosing a filter type reloads the projects
 * or owners, which reloads the filters, which reloads the column mappings. Each step runs inside
 * RunAsync, so the dialog shows busy and a failure becomes an error message. The loaders write the
 * selected project, owner and filter into their backing fields and then call the next loader
 * themselves, so a setter's own reload does not fire a second time. Changes to any mapping row
 * re-run the duplicate check. Done writes the filter and mappings back into CurrentQuery and asks
 * the window to close. Initialize must come before any load, since the loaders call the client it
 * stores.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Input;
using Elnerex.RemoteData;
using Elnerex.UI.WPF.Commands;
using Elnerex.Wildcat.RestClient.Properties;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// View model of the Jira import dialog: the user picks a filter (starred, a project's, own or
    /// another user's), maps the filter's columns to topic fields and sets the options; Done
    /// leaves the result in CurrentQuery.
    /// </summary>
    public class JiraImportViewModel : JiraBaseWindowViewModel
    {
        #region Private members

        /// <summary>
        /// Topic fields that hold one value, so only one Jira field may go to each.
        /// </summary>
        private static readonly TopicField[] c_singleValueTopicFields = new[]
        {
            TopicField.Text, TopicField.Notes, TopicField.Priority, TopicField.StartDate, TopicField.DueDate, TopicField.Resource, TopicField.Icon,
        };

        /// <summary>
        /// Set by Initialize; the loads call it.
        /// </summary>
        private JiraDataClient m_client;
        private IJiraImportDialogService m_dialogService;
        /// <summary>
        /// Holds an empty new query until Initialize replaces it.
        /// </summary>
        private JiraQuery m_currentQuery = JiraQuery.Create(string.Empty);
        private JiraQueryFilterType m_filterType;
        private JiraItem m_selectedProject;
        private JiraAccount m_selectedOwner;
        private JiraItem m_selectedFilter;
        /// <summary>
        /// Column descriptions loaded with the filter sources. LoadMappingsAsync looks each column
        /// up here to get its topic field options. This stays empty when the client returns null.
        /// </summary>
        private IEnumerable<JiraFieldDescription> m_fieldDescriptions = Enumerable.Empty<JiraFieldDescription>();

        #endregion

        public JiraImportViewModel()
        {
            // Done is enabled only while CanDone holds. Cancel closes with false and leaves
            // CurrentQuery as it is.
            DoneCommand = new RelayCommand(DoDone, CanDone);
            CancelCommand = new RelayCommand(_ => RequestClose(false));
            RenameQueryCommand = new RelayCommand(_ => DoRenameQuery());
            RenameSiteCommand = new RelayCommand(_ => DoRenameSite());
        }

        #region Properties

        public JiraDataClient Client => m_client;

        public IJiraImportDialogService DialogService => m_dialogService;

        /// <summary>
        /// The query being edited; after Done it holds the filter, mappings and options chosen.
        /// </summary>
        public JiraQuery CurrentQuery
        {
            get { return m_currentQuery; }
            private set { m_currentQuery = value; NotifyPropertyChanged(); }
        }

        public string SiteName => m_client?.Name ?? string.Empty;

        public IEnumerable<JiraQueryFilterType> FilterTypes { get; } = new[] { JiraQueryFilterType.Starred, JiraQueryFilterType.ProjectFilter, JiraQueryFilterType.OwnedByMe, JiraQueryFilterType.OwnedByOthers };

        public JiraQueryFilterType FilterType
        {
            get { return m_filterType; }
            set
            {
                // Only a real change reloads; assigning the same type again keeps the current
                // lists and selections.
                if (m_filterType != value)
                {
                    m_filterType = value;
                    NotifyPropertyChanged();
                    LoadFilterSourcesAsync();
                }
            }
        }

        public bool IsProjectFilterType => FilterType == JiraQueryFilterType.ProjectFilter;

        public bool IsOwnedByOthersFilterType => FilterType == JiraQueryFilterType.OwnedByOthers;

        public ObservableCollection<JiraItem> Projects { get; } = new ObservableCollection<JiraItem>();

        public JiraItem SelectedProject
        {
            get { return m_selectedProject; }
            // Every assignment, even of the same project, reloads the filters and, through them,
            // the mappings.
            set { m_selectedProject = value; NotifyPropertyChanged(); LoadFiltersAsync(); }
        }

        public ObservableCollection<JiraAccount> Owners { get; } = new ObservableCollection<JiraAccount>();

        public JiraAccount SelectedOwner
        {
            get { return m_selectedOwner; }
            set { m_selectedOwner = value; NotifyPropertyChanged(); LoadFiltersAsync(); }
        }

        public ObservableCollection<JiraItem> Filters { get; } = new ObservableCollection<JiraItem>();

        public JiraItem SelectedFilter
        {
            get { return m_selectedFilter; }
            // Each assignment reloads the mapping rows for the new filter.
            set { m_selectedFilter = value; NotifyPropertyChanged(); LoadMappingsAsync(); }
        }

        public ObservableCollection<JiraQueryFieldMappingViewModel> Mappings { get; } = new ObservableCollection<JiraQueryFieldMappingViewModel>();

        public ObservableCollection<JiraItem> Groups { get; } = new ObservableCollection<JiraItem>();

        /// <summary>
        /// The fields an import can be grouped by.
        /// </summary>
        public IEnumerable<JiraFieldDescription> GroupByFields => m_fieldDescriptions;

        public ICommand DoneCommand { get; }

        public ICommand CancelCommand { get; }

        public ICommand RenameQueryCommand { get; }

        public ICommand RenameSiteCommand { get; }

        #endregion

        #region Methods

        /// <summary>
        /// Starts the dialog on a new query (query null) or a copy of the query to edit.
        /// </summary>
        public void Initialize(JiraDataClient client, JiraQuery query, IJiraImportDialogService dialogService)
        {
            m_client = client;
            m_dialogService = dialogService;
            CurrentQuery = query?.CloneAsJsonObject() ?? JiraQuery.Create(string.Empty);
            // m_filterType is written directly rather than through FilterType, so the setter does
            // not start a second load next to the explicit LoadFilterSourcesAsync below.
            m_filterType = CurrentQuery.Filter.FilterType;
            NotifyPropertyChanged(nameof(SiteName), nameof(FilterType));
            LoadFilterSourcesAsync();
        }

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);
            // Raises the two derived flags whenever FilterType is reported through this method, so
            // views bound to them follow the type.
            if (propertyName == nameof(FilterType))
            {
                NotifyPropertyChanged(nameof(IsProjectFilterType), nameof(IsOwnedByOthersFilterType));
            }
        }

        private async void LoadFilterSourcesAsync()
        {
            await RunAsync(async () =>
            {
                // Both lists are cleared for every type, and only the list the type needs is
                // refilled. Groups is not cleared here.
                Projects.Clear();
                Owners.Clear();
                switch (FilterType)
                {
                    case JiraQueryFilterType.ProjectFilter:
                        AddRange(Projects, await m_client.LoadProjectsAsync());
                        // Prefers the project stored in the query, else the first one listed. For
                        // example, a stored id that is no longer listed falls back to the first
                        // project, and an empty list leaves null.
                        m_selectedProject = Projects.FirstOrDefault(p => p.Id == CurrentQuery.Filter.ProjectId) ?? Projects.FirstOrDefault();
                        NotifyPropertyChanged(nameof(SelectedProject));
                        break;
                    case JiraQueryFilterType.OwnedByOthers:
                        AddRange(Owners, await m_client.LoadUsersAsync());
                        m_selectedOwner = Owners.FirstOrDefault(o => o.Id == CurrentQuery.Filter.OwnerId) ?? Owners.FirstOrDefault();
                        NotifyPropertyChanged(nameof(SelectedOwner));
                        break;
                }
                // Groups load only once per dialog: when the list is already filled, null is
                // passed and AddRange adds nothing.
                AddRange(Groups, Groups.Any() ? null : await m_client.LoadGroupsAsync());
                m_fieldDescriptions = await m_client.LoadAllFieldDescriptionsAsync() ?? Enumerable.Empty<JiraFieldDescription>();
                NotifyPropertyChanged(nameof(GroupByFields));
            });
            // Runs after RunAsync even when the load failed, because RunAsync catches the failure,
            // so the filters load on whatever sources were set.
            LoadFiltersAsync();
        }

        private async void LoadFiltersAsync()
        {
            await RunAsync(async () =>
            {
                Filters.Clear();
                // Stays null for a project or owner type with nothing selected, which leaves
                // Filters empty.
                IEnumerable<JiraItem> filters = null;
                switch (FilterType)
                {
                    case JiraQueryFilterType.Starred:
                        filters = await m_client.LoadStarredFiltersAsync();
                        break;
                    case JiraQueryFilterType.ProjectFilter:
                        filters = SelectedProject == null ? null : await m_client.LoadProjectFiltersAsync(SelectedProject.Id);
                        break;
                    case JiraQueryFilterType.OwnedByMe:
                        filters = await m_client.LoadOwnedByMeFiltersAsync();
                        break;
                    case JiraQueryFilterType.OwnedByOthers:
                        filters = SelectedOwner == null ? null : await m_client.LoadOwnedFiltersAsync(SelectedOwner.Id);
                        break;
                }
                AddRange(Filters, filters);
                // Same fallback as for projects: the query's stored filter, else the first one
                // listed, else null.
                m_selectedFilter = Filters.FirstOrDefault(f => f.Id == CurrentQuery.Filter.FilterId) ?? Filters.FirstOrDefault();
                NotifyPropertyChanged(nameof(SelectedFilter));
            });
            // With a null filter, the mapping load only clears the rows.
            LoadMappingsAsync();
        }

        /// <summary>
        /// One row per column of the filter; a row the query maps keeps its topic field.
        /// </summary>
        private async void LoadMappingsAsync()
        {
            await RunAsync(async () =>
            {
                // Detaches the handler from the old rows before clearing, so rows no longer shown
                // cannot trigger validation.
                Mappings.ToList().ForEach(m => m.PropertyChanged -= OnMappingChanged);
                Mappings.Clear();
                if (SelectedFilter == null)
                {
                    return;
                }
                var columns = await m_client.LoadFilterColumnsAsync(SelectedFilter.Id) ?? Enumerable.Empty<JiraItem>();
                foreach (var column in columns)
                {
                    var description = m_fieldDescriptions.FirstOrDefault(f => f.Id == column.Id);
                    var mapped = CurrentQuery.Mappings.FirstOrDefault(m => m.FieldId == column.Id);
                    // A row is mapped when the query maps its column, or when the query has no
                    // mappings at all, so a new query starts with every column selected.
                    var row = new JiraQueryFieldMappingViewModel
                    {
                        FieldId = column.Id,
                        Name = column.Name,
                        IsMapped = mapped != null || CurrentQuery.Mappings.Count == 0,
                    };
                    // The topic field comes from the query's mapping, then the built-in default
                    // for the column id, then PropertyText. It is set before the handler is
                    // attached, so filling rows does not validate each one.
                    row.TopicField = mapped?.TopicField ?? JiraFieldDescription.GetBuildInTopicFieldDefault(column.Id) ?? TopicField.PropertyText;
                    // A column without a loaded description gets its options from a bare
                    // description that carries only the column id.
                    row.TopicFieldOptions = new ObservableCollection<TopicField>((description ?? new JiraFieldDescription { Id = column.Id }).GetTopicFieldOptions());
                    row.PropertyChanged += OnMappingChanged;
                    Mappings.Add(row);
                }
                // One validation pass runs after all rows exist.
                ValidateMappings();
            });
        }

        private void OnMappingChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only changes that can create or resolve a clash trigger validation.
            if (e.PropertyName == nameof(JiraQueryFieldMappingViewModel.TopicField) || e.PropertyName == nameof(JiraQueryFieldMappingViewModel.IsMapped))
            {
                ValidateMappings();
            }
        }

        /// <summary>
        /// Marks every mapped row whose single-value topic field another mapped row also takes.
        /// </summary>
        private void ValidateMappings()
        {
            // Snapshot of the mapped rows that each row is compared against.
            var mapped = Mappings.Where(m => m.IsMapped).ToList();
            foreach (var row in Mappings)
            {
                // Only a mapped row with a single-value topic field can clash. For example, two
                // mapped rows both set to Priority each get an error naming the other, while two
                // rows set to PropertyText get none.
                var other = row.IsMapped && c_singleValueTopicFields.Contains(row.TopicField)
                    ? mapped.FirstOrDefault(m => m != row && m.TopicField == row.TopicField)
                    : null;
                if (other != null)
                {
                    row.SetError(nameof(TopicField), string.Format(Resources.JiraMutuallyExclusiveTopicFieldErrorFormat, row.Name, other.Name), false);
                }
                else
                {
                    row.ResetError(nameof(TopicField), false);
                }
                // Refreshes the options tooltip of every row, since the error state of any row may
                // have changed.
                row.NotifyPropertyChanged(nameof(JiraQueryFieldMappingViewModel.TopicFieldOptionsTooltip));
            }
        }

        /// <summary>
        /// Done needs no load running, a selected filter, at least one mapped row and no row with
        /// errors.
        /// </summary>
        private bool CanDone(object obj) => !IsBusy && SelectedFilter != null && Mappings.Any(m => m.IsMapped) && !Mappings.Any(m => m.HasErrors());

        private void DoDone(object obj)
        {
            var query = CurrentQuery;
            // A fresh filter object replaces the old one. The project and owner ids are kept only
            // for the filter type that uses them; otherwise they are empty.
            query.Filter = new JiraQueryFilter
            {
                FilterType = FilterType,
                FilterId = SelectedFilter.Id,
                ProjectId = IsProjectFilterType ? SelectedProject?.Id ?? string.Empty : string.Empty,
                OwnerId = IsOwnedByOthersFilterType ? SelectedOwner?.Id ?? string.Empty : string.Empty,
            };
            // Only mapped rows are stored, each as a new mapping with its field id and topic
            // field. Options is not changed here.
            query.Mappings = Mappings.Where(m => m.IsMapped).Select(m => new JiraQueryFieldMapping { FieldId = m.FieldId, TopicField = m.TopicField }).ToList();
            // A blank query name takes the filter's name.
            if (string.IsNullOrWhiteSpace(query.Name))
            {
                query.Name = SelectedFilter.Name;
            }
            RequestClose(true);
        }

        private void DoRenameQuery()
        {
            // The rename dialog gets the site's queries to check the name against. Only a
            // confirmed rename refreshes the CurrentQuery bindings, and without a dialog service
            // nothing happens.
            if (m_dialogService?.ShowQueryRenameWindow(CurrentQuery, m_client.Queries) == true)
            {
                NotifyPropertyChanged(nameof(CurrentQuery));
            }
        }

        private void DoRenameSite()
        {
            // SiteName is refreshed only when the rename was confirmed.
            if (m_dialogService?.ShowSiteRenameWindow(m_client) == true)
            {
                NotifyPropertyChanged(nameof(SiteName));
            }
        }

        /// <summary>
        /// Runs a load while the dialog shows busy; a failure is shown to the user.
        /// </summary>
        private async Task RunAsync(Func<Task> load)
        {
            try
            {
                // The using block disposes the guard whether the load finishes or throws.
                using (MakeAsyncTaskGuard())
                {
                    await load();
                }
            }
            catch (Exception e)
            {
                // Failures are swallowed; without a dialog service they are not shown at all, and
                // callers carry on after a failed load.
                if (m_dialogService != null)
                {
                    await m_dialogService.ShowErrorMessageAsync(Resources.JiraConnectionErrorLabel, e);
                }
            }
        }

        private static void AddRange<T>(ObservableCollection<T> collection, IEnumerable<T> items)
        {
            // A null sequence adds nothing, so callers can pass a load result or null directly.
            foreach (var item in items ?? Enumerable.Empty<T>())
            {
                collection.Add(item);
            }
        }

        #endregion
    }
}
