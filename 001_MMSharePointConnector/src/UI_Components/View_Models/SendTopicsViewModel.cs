/*
 * Drives a dialog where the user picks a SharePoint site connection, one of its lists, and which
 * list fields feed which MindManager topic fields. Stored connections become
 * SiteConnectionViewModel items; mapping a site, either through SelectedSite or through a site's
 * IsMapped flag, makes OnSiteConnectionPropertyChanged log in through DialogService and load that
 * site's lists into AvailableLists. Setting CurrentList raises a property change that
 * OnPropertyChanged turns into LoadFieldMappings, which fetches the list schema through
 * SPConnector and fills FieldMappings and FilteredFieldMappings. All async work shares one
 * cancellation source and brackets itself with BeginAsyncTask/EndAsyncTask, which drive IsBusy.
 * Done and Cancel end the dialog by raising RequestCloseDialog with true or false.
 */
using Elnerex;
using Elnerex.MindManager;
using Elnerex.RemoteData;
using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.ViewModels;
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.SPConnector;
using MMSharePointConnector.Utilities;
using Newtonsoft.Json;
using O365Comm.Connectors;
using static O365Comm.Connectors.List;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Input;
using System.ComponentModel;

namespace MMSharePointConnector.UI_Components.View_Models
{
    /// <summary>
    /// IsBusy, BeginAsyncTask and EndAsyncTask come from the ObservableAsyncModel base; every async
    /// path here pairs the begin and end calls in try/finally so the busy state returns to idle
    /// even on failure or cancellation.
    /// </summary>
    internal class SendTopicsViewModel : ObservableAsyncModel, IDialogResultViewModel, IDisposable
    {
        /// <summary>
        /// Holds the top-level stored connections. It is replaced only through the SiteConnections
        /// setter (or once in InitializeCollections), which moves the item and collection event
        /// subscriptions from the old instance to the new one.
        /// </summary>
        private ObservableCollection<SiteConnectionViewModel> m_availableSiteConnections;
        /// <summary>
        /// The site chosen in the UI. Assigning it through the property also maps that site, which
        /// starts login and list loading.
        /// </summary>
        private SiteConnectionViewModel m_selectedSite;
        private ListMappingViewModel m_currentMSList;
        /// <summary>
        /// True only while the IsAllFieldsSelected setter pushes one value onto every item. Each
        /// item change would otherwise make UpdateIsAllFieldsSelected recompute the tri-state in
        /// the middle of the loop.
        /// </summary>
        private bool m_isUpdatingAllFieldsSelection = false;
        /// <summary>
        /// True only inside the restore block of DoOpenSettingsCommand. While it is set, the
        /// SelectedSite setter keeps the current list and field mappings instead of clearing them.
        /// </summary>
        private bool m_isRestoringStateAfterOptionsDialog = false;
        /// <summary>
        /// Set from the mapped site's IsAuthenticated after each login attempt. It is reset to
        /// false whenever another site gets mapped.
        /// </summary>
        private bool m_currentSiteConnectionFailed = false;
        /// <summary>
        /// Mirrors CurrentList != null and is kept current by OnPropertyChanged; the Done command
        /// is enabled only while it is true.
        /// </summary>
        private bool m_hasSelectedList = false;
        /// <summary>
        /// Keeps CancelCommand disabled while DoCancelCommand waits for background work, so a
        /// second cancel cannot start during that wait.
        /// </summary>
        private bool m_isCancelling = false;
        /// <summary>
        /// Each LoadFieldMappings call increments this and keeps its own copy; after the await, a
        /// load whose copy no longer matches drops its result. Example: list A starts load 1, the
        /// user picks list B, which starts load 2; when A's fetch finishes, 1 != 2, so A's fields
        /// are never shown.
        /// </summary>
        private int m_fieldMappingsLoadVersion = 0;
        private ObservableCollection<SiteConnectionViewModel> m_allSites = new ObservableCollection<SiteConnectionViewModel>();
        private ObservableCollection<ListMappingViewModel> m_availableLists = new ObservableCollection<ListMappingViewModel>();
        private ObservableCollection<FieldMappingItemViewModel> m_fieldMappings = new ObservableCollection<FieldMappingItemViewModel>();
        private bool? m_isAllFieldsSelected = false;
        /// <summary>
        /// One token source is shared by every async operation. Done and Cancel cancel it, and
        /// StopAndWaitBackgroundTasks swaps in a fresh one. Dispose sets it to null, so nothing may
        /// read CancellationToken after disposal.
        /// </summary>
        private CancellationTokenSource m_cancellationSource = new CancellationTokenSource();
        /// <summary>
        /// Sources placed here are disposed, and removed, the next time IsBusy turns false.
        /// TryRemove makes sure each one is disposed only once.
        /// </summary>
        private ConcurrentDictionary<CancellationTokenSource, bool> m_tokensToDispose = new ConcurrentDictionary<CancellationTokenSource, bool>();

        // Site connections together with their sub sites
        private IEnumerable<SiteConnectionViewModel> SiteConnectionsWithSubsites => SiteConnectionViewModel.GetSiteConnectionsWithSubSites(SiteConnections).ToList();


        //-----------------------------------------------------------------------

        internal SendTopicsViewModel(IEnumerable<ListTypes> listTypes, ISPConnectorDialogService dialogService, ISPConnector spReader)
        {
            // Keeps its own list of the allowed list types. GetListsFiltered uses that list to
            // decide which SharePoint lists are offered.
            ListTypes = new List<ListTypes>(listTypes);
            DialogService = dialogService;
            SPConnector = spReader;
            
            // Subscribe to property changes for auto-filtering
            this.PropertyChanged += OnPropertyChanged;
            
            // Must run after SPConnector is assigned, because LoadSiteConnections passes
            // SPConnector into every SiteConnectionViewModel it creates. The commands are built
            // last.
            InitializeCollections();
            InitializeCommands();
        }

        //-----------------------------------------------------------------------

        internal bool IncludeSubTopics { get; private set; }

        //-----------------------------------------------------------------------

        public ObservableCollection<SiteConnectionViewModel> SiteConnections
        {
            get
            {
                return m_availableSiteConnections;
            }
            private set
            {
                // Compares by site URL and ignores order, and a null collection counts as empty.
                // Example: replacing [A, B] with [B, A] is a no-op, so the old instances and their
                // subscriptions stay in place even if the new collection holds different objects.
                if (new EnumerableEqualityComparer<SiteConnectionViewModel>()
                {
                    ItemComparer = SiteConnectionViewModelByUrlEqualityComparer.Instance,
                    UnorderedEquality = true,
                    CountNullAsEmptyCollection = true
                }.Equals(m_availableSiteConnections, value) == false)
                {
                    // Detaches from the old collection before swapping, so its items no longer
                    // drive OnSiteConnectionPropertyChanged. A null value becomes an empty
                    // collection, so the subscriptions and later readers never see null.
                    UnsubscribeCollectionChangedEvent(m_availableSiteConnections);
                    UnsubscribeInternalElementsChanged(m_availableSiteConnections, OnSiteConnectionPropertyChanged);
                    m_availableSiteConnections = value ?? new ObservableCollection<SiteConnectionViewModel>();
                    SubscribeInternalElementsChanged(m_availableSiteConnections, OnSiteConnectionPropertyChanged);
                    SubscribeCollectionChangedEvent(m_availableSiteConnections);
                    
                    NotifyPropertyChanged(nameof(SiteConnections));
                }
            }
        }

        //-----------------------------------------------------------------------

        public bool HasMappedSiteConnection
        {
            // Computed on every read from the flattened site tree. Nothing here raises a change
            // notification for it, so bindings refresh only when they read it again.
            get { return GetMappedSiteConnections().Any(); }
        }

        //-----------------------------------------------------------------------

        public ObservableCollection<SiteConnectionViewModel> AllSites
        {
	        // A flat copy of the top-level SiteConnections, without subsites, rebuilt by
	        // UpdateAllSitesCollection. Each rebuild is a new instance, so the reference check
	        // always lets the notification through.
	        get { return m_allSites; }
	        private set
	        {
		        if (Equals(m_allSites, value))
			        return;
		        m_allSites = value;
		        NotifyPropertyChanged(nameof(AllSites));
	        }
        }

        /// <summary>
        /// The order of work matters here. First the notifications go out, then the list is cleared
        /// (CurrentList = null also clears fields through its setter), then CurrentSiteConnection
        /// maps the site. Mapping flips IsMapped, and OnSiteConnectionPropertyChanged reacts by
        /// logging in and loading lists. Choosing the site that is already mapped leaves the
        /// mapping unchanged, so its lists are not reloaded.
        /// </summary>
        public SiteConnectionViewModel SelectedSite
        {
	        get { return m_selectedSite; }
	        set
	        {
		        if (Equals(m_selectedSite, value))
			        return;
		        m_selectedSite = value;
		        NotifyPropertyChanged(nameof(SelectedSite));
		        NotifyPropertyChanged(nameof(HasCurrentSite));
		        
		        // Only clear list and field mappings if we're not restoring state
		        // This prevents clearing during options dialog reopening
		        if (!m_isRestoringStateAfterOptionsDialog)
		        {
		            // Clear list and field mappings when site changes
		            CurrentList = null;
		            // Also needed when CurrentList was already null, because the CurrentList
		            // setter returns early on an unchanged value and so would not clear anything.
		            FieldMappings.Clear();
		        }
		        
		        if (value != null)
		        {
			        // Automatically switch lists when site is selected
			        CurrentSiteConnection = value;
		        }
		        else
		        {
			        // A null selection empties the list choices but does not unmap the previously
			        // mapped site.
			        AvailableLists.Clear();
		        }
	        }
        }
        
        // Quick filter text for Field Mappings list
        private string m_fieldMappingsQuickFilterText = string.Empty;
        /// <summary>
        /// Each new value rebuilds FilteredFieldMappings at once. Assigning the same text does
        /// nothing.
        /// </summary>
        public string FieldMappingsQuickFilterText
        {
            get { return m_fieldMappingsQuickFilterText; }
            set
            {
                if (Equals(m_fieldMappingsQuickFilterText, value))
                    return;
                m_fieldMappingsQuickFilterText = value;
                NotifyPropertyChanged(nameof(FieldMappingsQuickFilterText));
                UpdateFilteredFieldMappings();
            }
        }

        // Filtered field mappings for the UI display (based on quick filter)
        private ObservableCollection<FieldMappingItemViewModel> m_filteredFieldMappings = new ObservableCollection<FieldMappingItemViewModel>();
        /// <summary>
        /// Rebuilt as a new collection on each filter pass rather than edited in place, apart from
        /// the Clear calls in the list and load paths.
        /// </summary>
        public ObservableCollection<FieldMappingItemViewModel> FilteredFieldMappings
        {
            get { return m_filteredFieldMappings; }
            private set
            {
                if (Equals(m_filteredFieldMappings, value))
                    return;
                m_filteredFieldMappings = value;
                NotifyPropertyChanged(nameof(FilteredFieldMappings));
            }
        }

        public bool HasCurrentSite
        {
	        get { return SelectedSite != null; }
        }

        //-----------------------------------------------------------------------

        public bool HasCurrentList
        {
            get { return CurrentList != null; }
        }

        //-----------------------------------------------------------------------

        public ObservableCollection<FieldMappingItemViewModel> FieldMappings
        {
            get { return m_fieldMappings; }
            private set
            {
                if (Equals(m_fieldMappings, value))
                    return;
                m_fieldMappings = value;
                NotifyPropertyChanged(nameof(FieldMappings));
            }
        }

        //-----------------------------------------------------------------------

        public IEnumerable<FieldMappingItemViewModel> SelectedFieldMappings
        {
            get { return FieldMappings.Where(fm => fm.IsSelected); }
        }

        //-----------------------------------------------------------------------

        public bool? IsAllFieldsSelected
        {
            // Mirrors a three-state CheckBox. Clicking an indeterminate box makes the binding send
            // true, and the setter turns that into false, so a click from the mixed state clears
            // every field. Example: stored null, incoming true → stored false → all items
            // unselected. A null value is stored but changes no items.
            get { return m_isAllFieldsSelected; }
            set
            {
                // Convert nullable bool state like the WPF CheckBox
                bool? transformedState = value;
                if (m_isAllFieldsSelected == null && value == true)
                    transformedState = false;
                
                if (m_isAllFieldsSelected == transformedState)
                    return;
                
                m_isAllFieldsSelected = transformedState;
                NotifyPropertyChanged(nameof(IsAllFieldsSelected));
                
                // Apply to all field mappings
                if (transformedState.HasValue)
                {
                    // While the flag is set, each item change still reaches
                    // OnFieldMappingPropertyChanged. UpdateIsAllFieldsSelected returns early
                    // there, but UpdateFilteredFieldMappings still runs for every item.
                    m_isUpdatingAllFieldsSelection = true;
                    try
                    {
                        var newValue = transformedState.Value;
                        foreach (var fieldMapping in FieldMappings)
                        {
                            fieldMapping.IsSelected = newValue;
                        }
                    }
                    finally
                    {
                        m_isUpdatingAllFieldsSelection = false;
                    }
                }
            }
        }

        //-----------------------------------------------------------------------

        SiteConnectionViewModel CurrentSiteConnection
	    {
            get { return GetMappedSiteConnections().FirstOrDefault(); }
            set
	        {
                if (Equals(CurrentSiteConnection, value))
                    return;

                GetMappedSiteConnections().ForEach(sc => { if (!Equals(sc, value)) { sc.IsMapped = false; } });
                if (value != null)
                {
	                value.IsMapped = true;
                }
	        }
	    }

        /// <summary>
        /// The UI reads this to tell the user that the mapped site could not be authenticated. Only
        /// UpdateSiteConnectionAuthentificationState and the IsMapped handler write it.
        /// </summary>
        public bool CurrentSiteConnectionFailed
	    {
            get { return m_currentSiteConnectionFailed; }
            private set
	        {
                if (Equals(m_currentSiteConnectionFailed, value))
                    return;
                m_currentSiteConnectionFailed = value;
	            NotifyPropertyChanged(nameof(CurrentSiteConnectionFailed));
            }
	    }

        /// <summary>
        /// If the new set holds the same items in any order, nothing changes, including
        /// CurrentList. Otherwise the backing field for CurrentList is assigned directly, skipping
        /// its setter, so other lists' IsMapped flags are not touched. The CurrentList notification
        /// still reaches OnPropertyChanged, which updates HasSelectedList and reloads field
        /// mappings.
        /// </summary>
        public ObservableCollection<ListMappingViewModel> AvailableLists
        {
	        get { return m_availableLists; }
	        set
	        {
		        if (!EnumerableEqualityUtilities.UnorderedEquals(m_availableLists, value))
		        {
			        m_availableLists = value ?? new ObservableCollection<ListMappingViewModel>();
			        
			        // Find the mapped list, if any
                    ListMappingViewModel mappedList = m_availableLists.FirstOrDefault(l => l.IsMapped);
                    
			        if (mappedList != null)
			        {
				        // If a list is already mapped, automatically make it the CurrentList
				        m_currentMSList = mappedList;
			        }
			        else
			        {
				        // No mapped list, so no CurrentList - stays null until user selects one
				        m_currentMSList = null;
			        }
			        
			        NotifyPropertyChanged(nameof(AvailableLists));
                    // This raise starts LoadFieldMappings through OnPropertyChanged even when the
                    // current list stays null, and the load then clears the field collections.
                    NotifyPropertyChanged(nameof(CurrentList));
		        }
	        }
        }

        /// <summary>
        /// Setting a list unmaps every entry in AvailableLists and maps only the new one, which
        /// keeps a single mapped list. The field schema is not loaded here; the CurrentList
        /// notification at the end hands that work to LoadFieldMappings through OnPropertyChanged.
        /// A list outside AvailableLists is still mapped.
        /// </summary>
        public ListMappingViewModel CurrentList
        {
            get { return m_currentMSList; }
            set
            {
                if (Equals(m_currentMSList, value))
                    return;

                Logging.Log($"CurrentList setter: Changing from '{m_currentMSList?.ListName ?? "null"}' to '{value?.ListName ?? "null"}'");

                // unmap all other lists - since only one list can be selected
                AvailableLists.ForEach(l => l.IsMapped = false);
                m_currentMSList = value;
                if (value != null)
                {
                    value.IsMapped = true;
                    Logging.Log($"CurrentList setter: Mapped list '{value.ListName}' (ID: {value.CurrentList?.ID})");
                }
                else
                {
                    Logging.Log($"CurrentList setter: Clearing field mappings (value is null)");
                    FieldMappings.Clear();
                    FilteredFieldMappings.Clear();
                }
                NotifyPropertyChanged(nameof(CurrentList));
                NotifyPropertyChanged(nameof(HasCurrentList));
            }
        }

        /// <summary>
        /// Has a public setter, but OnPropertyChanged keeps it in step with CurrentList, and
        /// CanDoneCommand reads it.
        /// </summary>
        public bool HasSelectedList
        {
            get { return m_hasSelectedList; }
            set
            {
                if (Equals(m_hasSelectedList, value))
                    return;
                m_hasSelectedList = value;
                NotifyPropertyChanged(nameof(HasSelectedList));
            }
        }

        //-----------------------------------------------------------------------

        CancellationToken CancellationToken
        {
	        // Reads the current source on every access. After StopAndWaitBackgroundTasks swaps the
	        // source, new operations get a fresh token, while operations already running keep the
	        // old, cancelled one.
	        get { return m_cancellationSource.Token; }
        }

        //-----------------------------------------------------------------------

        List<ListTypes> ListTypes { get; }
        /// <summary>
        /// Handles login prompts, message boxes and the add-site window for every site operation in
        /// this class.
        /// </summary>
        ISPConnectorDialogService DialogService { get; }

        //-----------------------------------------------------------------------

        ISPConnector SPConnector { get; }

        //-----------------------------------------------------------------------

        public ICommand SpecifyTopicsCommand { get; private set; }
        /// <summary>
        /// Done is enabled only while the model is idle and a list is chosen. Cancel, AddNewSite
        /// and ResetFieldMappings also get predicates; the other commands are built with an action
        /// only.
        /// </summary>
        public ICommand DoneCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }
        public ICommand AddNewSiteCommand { get; private set; }
        public ICommand AddNewSiteWithPromptCommand { get; private set; }
        public ICommand OpenSettingsCommand { get; private set; }
        public ICommand TryReconnectCommand { get; private set; }
        public ICommand ResetFieldMappingsCommand { get; private set; }

        //-----------------------------------------------------------------------

        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        /// <summary>
        /// Assigns the field directly instead of going through the SiteConnections setter. An empty
        /// loaded collection would compare equal to the null field there, and the setter would then
        /// leave the field null.
        /// </summary>
        private void InitializeCollections()
        {
            m_availableSiteConnections = LoadSiteConnections();
            SubscribeInternalElementsChanged(m_availableSiteConnections, OnSiteConnectionPropertyChanged);
            SubscribeCollectionChangedEvent(m_availableSiteConnections);
            UpdateAllSitesCollection();
        }

        /// <summary>
        /// Copies only the top-level connections. It is called after every change to
        /// SiteConnections or to a site's subsites, so AllSites follows them.
        /// </summary>
        private void UpdateAllSitesCollection()
        {
            var all = new ObservableCollection<SiteConnectionViewModel>();
            foreach (var site in SiteConnections)
                all.Add(site);
            AllSites = all;
        }

        //-----------------------------------------------------------------------

        private async void LoadFieldMappings()
        {
            // Async void, started from OnPropertyChanged on each CurrentList notification. The
            // version is bumped before the null check, so even a cleared list invalidates a fetch
            // still running for the previous list.
            var loadVersion = ++m_fieldMappingsLoadVersion;
            // A missing list wrapper, or a wrapper without a SharePoint list, leaves both
            // collections and the filter empty.
            if (CurrentList?.CurrentList == null)
            {
                Logging.Log("LoadFieldMappings: CurrentList or CurrentList.CurrentList is null");
                FieldMappings.Clear();
                FilteredFieldMappings.Clear();
                // Setting the text to empty rebuilds the filtered view only when the text was not
                // already empty.
                FieldMappingsQuickFilterText = string.Empty;
                return;
            }

            // Clear existing field mappings and filter before loading new ones
            FieldMappings.Clear();
            // Clearing before the fetch keeps the previous list's fields from being shown while
            // the new schema loads.
            FilteredFieldMappings.Clear();
            FieldMappingsQuickFilterText = string.Empty;

            try
            {
                var spList = CurrentList.CurrentList;
                Logging.Log($"LoadFieldMappings: Loading fields for list '{spList.DisplayName}' (ID: {spList.ID})");

                // Load full field schema using SPConnector
                // This populates list.FieldSwitches with ALL available fields
                BeginAsyncTask();
                // Uses the shared token, so Done or Cancel abort the fetch; that ends in the
                // OperationCanceledException handler below with the collections left empty.
                try
                {
                    // This call fills spList's FieldSwitches, Schema and DefaultView, which
                    // everything below reads. Nothing below is valid before it completes.
                    await SPConnector.GetListInfoAsync(spList, CancellationToken);
                    Logging.Log($"LoadFieldMappings: GetListInfoAsync completed for '{spList.DisplayName}'");
                }
                finally
                {
                    EndAsyncTask();
                }

                // A newer load has started meanwhile, so this result is stale and discarded
                if (loadVersion != m_fieldMappingsLoadVersion)
                {
                    Logging.Log($"LoadFieldMappings: Discarding stale result for '{spList.DisplayName}'");
                    return;
                }

                // Get the set of field internal names that are in the default view
                var viewFieldNames = new HashSet<string>(
                    spList.DefaultView?.VisibleFieldNames ?? Enumerable.Empty<string>(),
                    StringComparer.OrdinalIgnoreCase);
                // Name matching in the view set ignores case. A list without a default view gives
                // an empty set, so every field then starts unchecked.
                Logging.Log($"LoadFieldMappings: Default view has {viewFieldNames.Count} visible fields");

                // A null FieldSwitches leaves FieldMappings empty, and only a log entry records
                // it.
                var fieldSwitches = spList.FieldSwitches;
                if (fieldSwitches != null)
                {
                    Logging.Log($"LoadFieldMappings: Found {fieldSwitches.Count} field switches");

                    // Collect fields into two separate lists: fields in view and fields not in view
                    var fieldsInView = new List<FieldMappingItemViewModel>();
                    var fieldsNotInView = new List<FieldMappingItemViewModel>();
                    // Case-insensitive, so the first occurrence wins. Example: if "Title" and then
                    // "title" both appear, only "Title" becomes a row.
                    var processedFieldNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                    // Process fields from FieldSwitches (populated by GetListInfoAsync with full schema)
                    foreach (var fieldSwitch in fieldSwitches)
                    {
                        var spFieldDisplayName = fieldSwitch.DisplayName;
                        var spFieldName = fieldSwitch.SPName;  // SPName is internal name

                        // Skip if we've already processed this field (avoid duplicates)
                        if (processedFieldNames.Contains(spFieldName))
                        {
                            Logging.Log($"LoadFieldMappings: Skipping duplicate field '{spFieldDisplayName}' (InternalName: {spFieldName})");
                            continue;
                        }
                        processedFieldNames.Add(spFieldName);

                        Logging.Log($"LoadFieldMappings: Processing field '{spFieldDisplayName}' (InternalName: {spFieldName})");

                        // Get field from schema for available fields
                        if (spList.Schema != null && spList.Schema.TryGetValue(spFieldName, out var spField))
                        {
                            // Fields without a Schema entry are skipped, so FieldMappings can hold
                            // fewer rows than FieldSwitches. This lookup uses Schema's own key
                            // comparison, not the case-insensitive set above.
                            var availableFields = SPMappingUtilities.GetAvailableTopicFields(spField, spList);
                            
                            // Determine if this field is checked by default:
                            // - Fields in the default view are checked
                            // - Fields not in the default view are unchecked
                            var isVisibleInView = viewFieldNames.Contains(spFieldName);
                            var shouldBeCheckedByDefault = isVisibleInView;
                            

                            // Get semantically correct mapping type based on actual field type
                            var defaultMapping = SPMappingUtilities.GetDefaultMappingType(
                                spField, spList, allowExclusiveTopicField: true);
                            
                            // The item is fully initialised before the PropertyChanged
                            // subscription below, so setting IsSelected here does not run
                            // OnFieldMappingPropertyChanged. SharePointFieldType is the runtime
                            // type name of the schema object.
                            var fieldMapping = new FieldMappingItemViewModel
                            {
                                IsSelected = shouldBeCheckedByDefault,  // Fields in view are checked
                                SharePointFieldName = spFieldDisplayName,
                                SharePointFieldInternalName = spFieldName,
                                SharePointFieldType = spField?.GetType()?.Name ?? "Unknown",
                                AvailableMindManagerFields = new ObservableCollection<TopicField>(availableFields),
                                MindManagerField = defaultMapping // Semantically correct default from field type
                            };

                            Logging.Log($"LoadFieldMappings: Field '{spFieldDisplayName}' - InView: {shouldBeCheckedByDefault}, Default mapping: {Converters.TopicFieldConverter.Convert(defaultMapping)}");
                            // From now on, each IsSelected change on this row updates the
                            // tri-state box and the filtered view.
                            fieldMapping.PropertyChanged += OnFieldMappingPropertyChanged;
                            
                            // Separate fields into different lists based on visibility in view
                            if (shouldBeCheckedByDefault)
                            {
                                fieldsInView.Add(fieldMapping);
                            }
                            else
                            {
                                fieldsNotInView.Add(fieldMapping);
                            }
                        }
                        else
                        {
                            Logging.Log($"LoadFieldMappings: Could not find schema column for '{spFieldName}', skipping");
                        }
                    }

                    // Add fields from view first (checked fields), then non-view fields (unchecked fields)
                    foreach (var field in fieldsInView)
                    {
                        // Rows are added to the existing collection rather than replacing it, so
                        // bindings to FieldMappings stay attached. Checked in-view fields come
                        // first; within each group the FieldSwitches order is kept.
                        FieldMappings.Add(field);
                    }
                    foreach (var field in fieldsNotInView)
                    {
                        FieldMappings.Add(field);
                    }

                    Logging.Log($"LoadFieldMappings: View fields (checked): {fieldsInView.Count}, Non-view fields (unchecked): {fieldsNotInView.Count}");
                    
                    // Recomputed once after all rows are in, because the rows were added before
                    // any handler could report them. The filter text was emptied above, so the
                    // filtered view now matches the full list.
                    UpdateIsAllFieldsSelected();
                    UpdateFilteredFieldMappings();
                    Logging.Log($"LoadFieldMappings: Completed. Total unique fields in FieldMappings: {FieldMappings.Count}");
                }
                else
                {
                    Logging.Log($"LoadFieldMappings: fieldSwitches is null after GetListInfoAsync");
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation and other errors leave the cleared collections empty.
                // HasCurrentList is still re-announced below.
                Logging.Log("LoadFieldMappings: Operation cancelled");
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error loading field mappings");
            }

            // Reached on every path except the empty-list return and the stale-result return.
            NotifyPropertyChanged(nameof(HasCurrentList));
        }

        /// <summary>
        /// Matching is a case-insensitive substring test on the SharePoint display name or the
        /// MindManager field name. Empty or whitespace text shows every row. Example: "date"
        /// matches "Due Date". The result is a copy, so later edits to FieldMappings show up only
        /// after the next rebuild.
        /// </summary>
        private void UpdateFilteredFieldMappings()
        {
            IEnumerable<FieldMappingItemViewModel> filtered;
            
            if (string.IsNullOrWhiteSpace(FieldMappingsQuickFilterText))
            {
                filtered = FieldMappings;
            }
            else
            {
                var searchText = FieldMappingsQuickFilterText.ToLower();
                filtered = FieldMappings.Where(fm => 
                    fm.SharePointFieldName.ToLower().Contains(searchText) ||
                    (fm.MindManagerFieldName?.ToLower().Contains(searchText) ?? false));
            }
            
            FilteredFieldMappings = new ObservableCollection<FieldMappingItemViewModel>(filtered);
        }

        /// <summary>
        /// Determines if a field should be selected by default based on SharePoint field name
        /// </summary>
        private bool IsDefaultSelectedField(string spInternalName)
        {
            // The name is lowercased before lookup, so "Title" and "TITLE" both match. A null name
            // yields false, because the array holds no null.
            return new[] { "title", "startdate", "duedate", "priority", "assignedto", "resource", 
                          "percentcomplete", "progress", "completed" }
                .Contains(spInternalName?.ToLower());
        }

        /// <summary>
        /// Infers the SharePoint field type from common SharePoint internal names
        /// </summary>
        /// <param name="spInternalName">SharePoint internal name</param>
        /// <returns>Inferred SharePoint field type name</returns>
        private string InferFieldType(string spInternalName)
        {
            // The lowercased name picks the type. Names not listed, and null, fall through to
            // "Text"; for example "status" yields "Boolean" and "created" yields "DateTime".
            switch (spInternalName?.ToLowerInvariant())
            {
                case "startdate":
                case "duedate":
                case "created":
                case "modified":
                    return "DateTime";
                case "priority":
                case "progress":
                case "percentcomplete":
                    return "Number";
                case "completed":
                case "status":
                    return "Boolean";
                case "title":
                case "assignedto":
                case "body":
                case "description":
                default:
                    return "Text";
            }
        }

        /// <summary>
        /// Commands built with a second argument get an enable check that bindings can query; the
        /// others can always run.
        /// </summary>
        private void InitializeCommands()
        {
            SpecifyTopicsCommand = new RelayCommand(DoSpecifyTopicsToSendCommand);
            DoneCommand = new RelayCommand(DoDoneCommand, CanDoneCommand);
            CancelCommand = new RelayCommand(DoCancelCommand, CanCancelCommand);
            AddNewSiteCommand = new RelayCommand(DoAddNewSiteCommand, CanAddNewSiteCommand);
            AddNewSiteWithPromptCommand = new RelayCommand(DoAddNewSiteWithPromptCommand);
            OpenSettingsCommand = new RelayCommand(DoOpenSettingsCommand);
            TryReconnectCommand = new RelayCommand(DoTryReconnectCommand);
            ResetFieldMappingsCommand = new RelayCommand(DoResetFieldMappingsCommand, CanResetFieldMappingsCommand);
        }

        //-----------------------------------------------------------------------

        ObservableCollection<SiteConnectionViewModel> LoadSiteConnections()
        {
            // Load the stored site connections
            var sites = new ObservableCollection<SiteConnectionViewModel>();
            
            // Creates one view model per stored connection. All of them use SPConnector and may
            // start as dummy connections until a login succeeds.
            foreach (var connection in AppSiteConnections.Connections.Items)
            {
                var siteConnectionVM = new SiteConnectionViewModel(connection, SPConnector, allowUseDummyConnection: true);
                
                sites.Add(siteConnectionVM);
            }
            
            return sites;
        }

        //-----------------------------------------------------------------------
        // Reload site connections from file (for settings dialog refresh)
        //-----------------------------------------------------------------------
        
        void ReloadSiteConnections(bool preserveCurrentSelections)
        {
            // Remember current state
            var currentSubSites = SiteConnectionsWithSubsites.ToList();
            // Existing view models are matched by URL across both top-level sites and subsites and
            // then reused, so their login state and loaded data carry over. A stored connection
            // that matches a subsite's view model puts that same instance at the top level.
            var newSiteConnections = new ObservableCollection<SiteConnectionViewModel>();
            
            // First add all existing site connections from the file
            foreach (var connection in AppSiteConnections.Connections.Items)
            {
                // Check if this connection already exists in current list
                var existingSite = currentSubSites.FirstOrDefault(sc =>
                    SPSiteConnectionByUrlEqualityComparer.Instance.Equals(connection, sc.SiteConnection));
                
                // Use existing ViewModel if available, otherwise create new
                var site = existingSite ?? new SiteConnectionViewModel(connection, SPConnector, allowUseDummyConnection: true);
                newSiteConnections.Add(site);
            }
            
            // If preserving current selections, also ensure currently selected sites are still in the list
            if (preserveCurrentSelections)
            {
                // Keeps the selected site even if it was removed from the store in settings, so
                // the selection can be restored afterwards. The match compares URLs.
                var currentSelectedSite = SelectedSite;
                
                // Add current selected site if not already in list
                if (currentSelectedSite != null && 
                    !newSiteConnections.Contains(currentSelectedSite, SiteConnectionViewModelByUrlEqualityComparer.Instance))
                {
                    newSiteConnections.Add(currentSelectedSite);
                }
            }
            
            // Goes through the setter, so a reload that yields the same URLs in any order keeps
            // the existing collection and its subscriptions.
            SiteConnections = newSiteConnections;
            
            // Update AllSites collection for quick filtering
            UpdateAllSitesCollection();
        }

        //-----------------------------------------------------------------------

        IEnumerable<SiteConnectionViewModel> GetMappedSiteConnections()
        {
            // A lazy filter over one snapshot of the tree. Each caller's enumeration sees the
            // IsMapped flags as they are at that moment.
            return SiteConnectionsWithSubsites.Where(sc => sc.IsMapped);
        }

        //-----------------------------------------------------------------------

        void UpdateSiteConnectionAuthentificationState(SiteConnectionViewModel scvm)
        {
            // membership check shows if the scvm is the site selected for mapping
            if (ReferenceEquals(scvm, CurrentSiteConnection))
            {
                // Only the currently mapped site may change the failure flag. A null scvm matches
                // only when no site is mapped, and then the flag is set to false.
                CurrentSiteConnectionFailed = scvm?.IsAuthenticated == false;
            }
        }

        //-----------------------------------------------------------------------

        void SubscribeInternalElementsChanged(IEnumerable<INotifyPropertyChanged> elements, PropertyChangedEventHandler handler)
        {
            // Null-tolerant, so callers can pass event item lists that may be missing.
            if (elements != null)
            {
                elements.ForEach(e => e.PropertyChanged += handler);
            }
        }

        //-----------------------------------------------------------------------

        void UnsubscribeInternalElementsChanged(IEnumerable<INotifyPropertyChanged> elements, PropertyChangedEventHandler handler)
        {
            // Must receive the same handler that was subscribed, or the items keep raising into
            // this model.
            if (elements != null)
            {
                elements.ForEach(e => e.PropertyChanged -= handler);
            }
        }

        //-----------------------------------------------------------------------

        void SubscribeCollectionChangedEvent(System.Collections.Specialized.INotifyCollectionChanged collection)
        {
            // Every collection shares one handler, OnInternalCollectionChanged, which reacts only
            // to the current SiteConnections collection.
            if (collection != null)
            {
                collection.CollectionChanged += OnInternalCollectionChanged;
            }
        }

        //-----------------------------------------------------------------------

        void UnsubscribeCollectionChangedEvent(System.Collections.Specialized.INotifyCollectionChanged collection)
        {
            if (collection != null)
            {
                collection.CollectionChanged -= OnInternalCollectionChanged;
            }
        }

        //-----------------------------------------------------------------------

        IEnumerable<List> GetListsFiltered(SiteConnectionViewModel scvm)
        {
            // A lazy iterator: it reads the site's lists only when GetListsInfoAsync enumerates
            // it, and skips hidden lists and lists whose type is not in ListTypes. An empty
            // ListTypes yields no lists.
            foreach (var spList in scvm.SiteConnection.GetSite().Lists)
            {
                if (!spList.Hidden && ListTypes.Contains(spList.ListType))
                {
                    yield return spList;
                }
            }
        }

        //-----------------------------------------------------------------------

	    async Task<bool> ReadSiteInfoAsync(SiteConnectionViewModel scvm, bool assignName, CancellationToken cancellationToken)
	    {
		    // Returns true only if login succeeds and any needed refresh of stale site info
		    // succeeds. Cancellation and errors both give false.
		    var res = false;
		    try
		    {
			    // Sits inside the try, so the EndAsyncTask in finally always has a matching begin.
			    BeginAsyncTask();
			    // Names of all other top-level sites, compared by SiteConnection reference,
			    // computed lazily when the dialog service enumerates them.
			    var siteTitlesSet = this.SiteConnections.Where(sc => sc.SiteConnection != scvm.SiteConnection).Select(sc => sc.DisplayName);
			    res = await DialogService.LoginAsync(scvm, assignName, siteTitlesSet, cancellationToken); //'siteTitlesSet' only used if 'assignName' == 'true'
			    // Site info is reread only after a successful login, and only when the view model
			    // reports it stale.
			    if (res && scvm.IsSiteInfoStale())
			    {
				    res = await scvm.ReadSiteInfoAsync(true, cancellationToken);
			    }
		    }
		    catch(OperationCanceledException)
		    {
			    // user canceled the operation
		    }
		    catch (Exception ex)
		    {
			    Logging.LogException(ex, "ReadSiteInfoAsync");
			    res = false;
		    }
		    finally
		    {
			    EndAsyncTask();
			    // Runs on every outcome, including cancellation, so the failure banner follows the
			    // latest login result of the mapped site.
			    UpdateSiteConnectionAuthentificationState(scvm);
		    }
		    return res;
	    }

        //-----------------------------------------------------------------------

	    async Task<bool> LoadListsInfoAsync(SiteConnectionViewModel scvm, CancellationToken token)
	    {
		    var res = false;
		    try
		    {
			    // Only list metadata is fetched here; GetListInfoAsync loads each list's full
			    // schema later, once a list is chosen.
			    BeginAsyncTask();

			    // read metadata only, all other values are read on demand
			    var listMetadata = await scvm.GetListsInfoAsync(GetListsFiltered(scvm), token);

			    // pack retrieved metadata into type-safe wrappers
			    var availLists = new ObservableCollection<ListMappingViewModel>(listMetadata.Select(l => new ListMappingViewModel(scvm.SiteConnection, l, null)));
			    // If the user mapped another site while this fetch ran, the result is dropped and
			    // the visible lists stay as they are. The return value still reports whether the
			    // site has lists.
			    if (ReferenceEquals(scvm, CurrentSiteConnection))
			    {
				    // Checked before touching the UI collections, so a cancelled load changes
				    // nothing.
				    token.ThrowIfCancellationRequested();
				    // Clearing first unmaps the old list and empties the field rows. The
				    // AvailableLists setter then adopts any list already marked mapped.
				    CurrentList = null;
				    AvailableLists = availLists;
				    // Field mappings will be loaded automatically when CurrentList is set
			    }
			    // True only when at least one visible list of an allowed type exists.
			    res = listMetadata.Any();
		    }
		    catch(OperationCanceledException)
		    {
			    // user canceled the operation
		    }
		    catch (Exception ex)
		    {
			    Logging.LogException(ex, "ReadSiteInfoAsync");
			    res = false;
		    }
		    finally
		    {
			    EndAsyncTask();
		    }
		    return res;
	    }

        //-----------------------------------------------------------------------

        async Task StopAndWaitBackgroundTasks(TimeSpan timeout)
        {
            // process background tasks while busy
	        if (IsBusy)
	        {
		        // Completed by the handler below when IsBusy turns false. The wait gives up after
		        // the timeout, for example 2 seconds when called from Cancel.
		        var completition = new TaskCompletionSource<bool>();
		        var busyMessages = new PropertyChangedEventHandler((s, e) => { if (e.PropertyName == nameof(IsBusy) && IsBusy == false) { completition.SetResult(true); } });
		        try
		        {
			        PropertyChanged += busyMessages;
			        // Cancels only when work is in progress. When idle, the old source is neither
			        // cancelled nor replaced.
			        m_cancellationSource.Cancel();
			        await Task.WhenAny(completition.Task, Task.Delay(timeout));
		        }
		        finally
		        {
			        PropertyChanged -= busyMessages;
			        // Swapped in finally, so later operations get a live token even if waiting
			        // failed.
			        m_cancellationSource = new CancellationTokenSource();
		        }
	        }
	    }

        //-----------------------------------------------------------------------

        void DoSpecifyTopicsToSendCommand(object obj)
        {
            // Only a bool parameter changes IncludeSubTopics; anything else is ignored.
            if (obj is bool v)
            {
                IncludeSubTopics = v;
            }
        }

        #region DoneCommand
        //--------------------

        bool CanDoneCommand(object c)
        {
	        return IsBusy == false && HasSelectedList;
        }

        //--------------------

        void DoDoneCommand(object obj)
        {
	        // Cancels pending loads before closing with a positive result. The source is not
	        // replaced, so the CancellationToken property returns a cancelled token from then on.
	        m_cancellationSource.Cancel();
	        RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(true));
        }

        #endregion

        #region CancelCommand
        //--------------------

        bool CanCancelCommand(object c)
        {
            return m_isCancelling == false;
        }

        //--------------------

        async void DoCancelCommand(object obj)
        {
	        // When this runs from a window-closing event, Cancel is set to true before the first
	        // await, which holds the close back. The dialog is then closed through
	        // RequestCloseDialog with false once background work has stopped or the timeout has
	        // passed.
	        try
	        {
                m_isCancelling = true;
                var cancelEvent = obj as System.ComponentModel.CancelEventArgs;
                if (cancelEvent != null)
                    cancelEvent.Cancel = true;
                await StopAndWaitBackgroundTasks(TimeSpan.FromSeconds(2));
                if (cancelEvent != null)
                    cancelEvent.Cancel = false;
                RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(false));
	        }
	        finally
	        {
                // Resets in finally so Cancel becomes available again even if waiting or closing
                // throws.
                m_isCancelling = false;
	        }
        }
        #endregion

        #region AddNewSiteCommands
        //--------------------

        bool CanAddNewSiteCommand(object obj)
        {
            // Silent validation, so the enable check shows no messages while the user types.
            return SPSiteConnections.IsValidUrl(obj as string, silent: true);
        }

        //--------------------

        async void DoAddNewSiteCommand(object obj)
        {
            var siteUrl = obj as string;
            if (!CanAddNewSiteCommand(siteUrl)) return;

            try
            {
                // check if we have a site connection in our active list
                var scvm = SiteConnectionViewModel.FindSiteConnection(this.SiteConnections, siteUrl);
                // A URL not in the active list gets a new view model with an empty display name. A
                // URL already shown and also in the store triggers the duplicate message and
                // stops. A URL shown but not stored goes on with its existing view model.
                if (scvm == null)
                {
                    // brand new path
                    scvm = new SiteConnectionViewModel(new SPSiteConnection(string.Empty, siteUrl), SPConnector);
                }
                else
                {
                    // check if we have the same site URL in the store (loaded earlier)
                    var existingConnection = AppSiteConnections.Connections.GetSiteConnectionByUrl(siteUrl);
                    if (existingConnection != null)
                    {
                        // back path (they have to delete the existing SP connection if they want to re-login from the new machine again)
                        await DialogService?.ShowMessageBoxAsync(
                            string.Format(MMSharePointConnector.Properties.Resources.MsgDuplicateUrlsFormat, existingConnection.DisplayName),
                            Utils.GetAppName(), MessageBoxButton.OK);
                        return;
                    }
                }

                // assignName lets the login dialog name the site, using the existing names to
                // avoid clashes, and it runs on the current shared token.
                var authenticated = await DialogService?.LoginAsync(scvm, assignName: true, existingNames: this.SiteConnections.Select(sc => sc.DisplayName), m_cancellationSource.Token);
                // A failed login is not final: answering Yes to the prompt treats the site as
                // usable anyway.
                if (!authenticated)
                {
	                // Ask user if they want to list as a planner site even though they are unable to verify it.
	                authenticated = (await DialogService?.ShowMessageBoxAsync(MMSharePointConnector.Properties.Resources.Msg_AddNonAuthenticatedSite, Utils.GetAppName(), MessageBoxButton.YesNo) == MessageBoxResult.Yes);
                }

                if (authenticated)
                {
	                // if we could not load the site yet, assign title from the URL
	                if (string.IsNullOrEmpty(scvm.DisplayName))
	                {
		                // Only fills an empty name, so a name given at login is kept.
		                scvm.SiteConnection.DisplayName = scvm.SiteUrl;
	                }

	                // The connection is persisted only when the store accepts it. A rejection
	                // turns the outcome into not added, so the view model never joins the list.
	                if (AppSiteConnections.Connections.AddSiteConnection(scvm.SiteConnection))
	                {
		                AppSiteConnections.Store();
	                }
	                else
	                {
		                authenticated = false;
	                }
                }

                if (authenticated)
                {
	                // The site is added before it is mapped. The collection change subscribes
	                // OnSiteConnectionPropertyChanged to it first, so mapping it next starts login
	                // and list loading.
	                this.SiteConnections.Add(scvm);
	                CurrentSiteConnection = scvm;
                }
            }
            catch(OperationCanceledException)
            {
                // user canceled the operation
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "DoAddNewSiteCommand");
            }
        }

        //--------------------

        async void DoAddNewSiteWithPromptCommand(object obj)
        {
            // Proceeds only when the window confirms and returns a non-empty URL.
            if ((DialogService?.ShowAddNewSiteWindow(out var siteUrl) ?? false) && !string.IsNullOrEmpty(siteUrl))
            {
                await DoAddNewSiteWorker(siteUrl);
            }
        }

        //--------------------

        async Task DoAddNewSiteWorker(string siteUrl)
        {
            // Same steps as DoAddNewSiteCommand, but returns a Task so the prompt command can
            // await it.
            if (!CanAddNewSiteCommand(siteUrl)) return;

            try
            {
                // check if we have a site connection in our active list
                var scvm = SiteConnectionViewModel.FindSiteConnection(this.SiteConnections, siteUrl);
                // Same three cases: a new URL creates a view model, a shown and stored URL shows
                // the duplicate message, and a shown but unstored URL reuses its view model.
                if (scvm == null)
                {
                    // brand new path
                    scvm = new SiteConnectionViewModel(new SPSiteConnection(string.Empty, siteUrl), SPConnector);
                }
                else
                {
                    // check if we have the same site URL in the store (loaded earlier)
                    var existingConnection = AppSiteConnections.Connections.GetSiteConnectionByUrl(siteUrl);
                    if (existingConnection != null)
                    {
                        // back path (they have to delete the existing SP connection if they want to re-login from the new machine again)
                        await DialogService?.ShowMessageBoxAsync(
                            string.Format(MMSharePointConnector.Properties.Resources.MsgDuplicateUrlsFormat, existingConnection.DisplayName),
                            Utils.GetAppName(), MessageBoxButton.OK);
                        return;
                    }
                }

                // A failed login falls back to the Yes/No prompt below.
                var authenticated = await DialogService?.LoginAsync(scvm, assignName: true, existingNames: this.SiteConnections.Select(sc => sc.DisplayName), m_cancellationSource.Token);
                if (!authenticated)
                {
	                // Ask user if they want to list as a planner site even though they are unable to verify it.
	                authenticated = (await DialogService?.ShowMessageBoxAsync(MMSharePointConnector.Properties.Resources.Msg_AddNonAuthenticatedSite, Utils.GetAppName(), MessageBoxButton.YesNo) == MessageBoxResult.Yes);
                }

                if (authenticated)
                {
	                // if we could not load the site yet, assign title from the URL
	                if (string.IsNullOrEmpty(scvm.DisplayName))
	                {
		                scvm.SiteConnection.DisplayName = scvm.SiteUrl;
	                }

	                // The store may reject the connection; only an accepted one is saved and then
	                // shown and mapped.
	                if (AppSiteConnections.Connections.AddSiteConnection(scvm.SiteConnection))
	                {
		                AppSiteConnections.Store();
	                }
	                else
	                {
		                authenticated = false;
	                }
                }

                if (authenticated)
                {
	                // Added before mapping so its IsMapped change reaches
	                // OnSiteConnectionPropertyChanged.
	                this.SiteConnections.Add(scvm);
	                CurrentSiteConnection = scvm;
                }
            }
            catch(OperationCanceledException)
            {
                // user canceled the operation
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "DoAddNewSiteWorker");
            }
        }
        #endregion

        #region OpenSettingsCommands
        //--------------------

        async void DoOpenSettingsCommand(object obj)
        {
            // MindManager connectors should use natively hosted option pane instead of default options dialog
            var optionPane = MMAppContext.Instance.OptionPane;
            // Without an option pane the command does nothing.
            if (optionPane != null)
            {
                // Remember current state of connections and mappings before showing options dialog
                var previousSelectedSite = SelectedSite;
                // The selections are captured as plain values, because the reload and the list
                // reload replace the row instances. Rows are matched back later by internal name.
                var previousCurrentList = CurrentList;
                // Create a list of (fieldInternalName, isSelected, mindManagerField) tuples for restoration
                var previousFieldMappings = FieldMappings.Select(fm => new
                {
                    fm.SharePointFieldInternalName,
                    fm.IsSelected,
                    fm.MindManagerField
                }).ToList();
                
                // The reload runs once Show returns, so it picks up connections changed in the
                // settings.
                optionPane.Show();
                
                // Reload site connections from file to reflect changes made in settings
                ReloadSiteConnections(preserveCurrentSelections: true);
                
                // Restore previous selections on the new ViewModel instances after reload
                if (previousSelectedSite != null)
                {
                    // Find the equivalent site in the reloaded collection
                    var restoredSite = AllSites.FirstOrDefault(s => ReferenceEquals(s, previousSelectedSite))
                        ?? AllSites.FirstOrDefault(s => s.SiteUrl == previousSelectedSite.SiteUrl);
                    
                    // The site is matched by reference first, then by exact URL string. Nothing is
                    // restored if neither lookup finds it.
                    if (restoredSite != null)
                    {
                        // Temporarily disable auto-clearing on site selection
                        m_isRestoringStateAfterOptionsDialog = true;
                        try
                        {
                            // The restore flag keeps the setter from clearing the list and rows.
                            // Mapping may still start an asynchronous list load for this site.
                            SelectedSite = restoredSite;
                            
                            // Wait for the site to load its lists (AvailableLists is populated asynchronously)
                            var maxWaitTime = 5000; // 5 seconds max wait
                            var waitedTime = 0;
                            // Polls every 100 ms for up to 5000 ms, at most 50 rounds. If the
                            // lists were already loaded, the loop exits at once.
                            while (waitedTime < maxWaitTime && AvailableLists.Count == 0)
                            {
                                await Task.Delay(100);
                                waitedTime += 100;
                            }
                            
                            // Find and restore the previously selected list
                            if (previousCurrentList != null && AvailableLists.Count > 0)
                            {
                                // Lists are matched by ListID, because the list view models can be
                                // new instances.
                                var restoredList = AvailableLists.FirstOrDefault(l => 
                                    l.ListID == previousCurrentList.ListID);
                                
                                if (restoredList != null)
                                {
                                    // Starts LoadFieldMappings through OnPropertyChanged. The
                                    // second poll then waits, again up to 5 seconds, for rows to
                                    // appear.
                                    CurrentList = restoredList;
                                    
                                    // Wait for field mappings to be populated from the list schema
                                    waitedTime = 0;
                                    while (waitedTime < maxWaitTime && FieldMappings.Count == 0)
                                    {
                                        await Task.Delay(100);
                                        waitedTime += 100;
                                    }
                                    
                                    // Restore field mapping selections
                                    if (previousFieldMappings.Count > 0 && FieldMappings.Count > 0)
                                    {
                                        // Saved values are applied by internal name. Rows with no
                                        // saved entry keep their defaults, and saved entries with
                                        // no row are ignored.
                                        foreach (var savedMapping in previousFieldMappings)
                                        {
                                            // Find matching field by internal name (most reliable identifier)
                                            var currentField = FieldMappings.FirstOrDefault(fm => 
                                                fm.SharePointFieldInternalName == savedMapping.SharePointFieldInternalName);
                                            
                                            if (currentField != null)
                                            {
                                                currentField.IsSelected = savedMapping.IsSelected;
                                                currentField.MindManagerField = savedMapping.MindManagerField;
                                            }
                                        }
                                        
                                        // Each IsSelected change above already updated the
                                        // tri-state once; this call settles it on the final state.
                                        UpdateIsAllFieldsSelected();
                                    }
                                }
                            }
                        }
                        finally
                        {
                            // Cleared in finally, so later site selections clear lists and rows
                            // normally again.
                            m_isRestoringStateAfterOptionsDialog = false;
                        }
                    }
                }
                
                return;
            }
        }
        #endregion

        #region TryReconnectCommand
        //--------------------

        async void DoTryReconnectCommand(object obj)
        {
	        // Does nothing when no site is mapped. Lists are reloaded only after the login
	        // succeeds.
	        var scvm = this.CurrentSiteConnection;
	        var res = scvm != null;

	        if (res) res = await ReadSiteInfoAsync(scvm, assignName: false, CancellationToken);
	        if (res) await LoadListsInfoAsync(scvm, CancellationToken);
        }
        #endregion

        #region ResetFieldMappingsCommand
        //--------------------

        void DoResetFieldMappingsCommand(object obj)
        {
            // Restores the same defaults LoadFieldMappings uses: rows in the default view are
            // checked, and each mapping follows its schema type. Without a current list the view
            // set is empty, so every row is unchecked and mapped to the text property.
            try
            {
                Logging.Log("Resetting field mappings to default");

                // Get the view fields from the list
                var spList = CurrentList?.CurrentList;
                var viewFieldNames = new HashSet<string>(
                    spList?.DefaultView?.VisibleFieldNames ?? Enumerable.Empty<string>(),
                    StringComparer.OrdinalIgnoreCase);

                int viewFieldCount = 0;
                int nonViewFieldCount = 0;

                foreach (var fieldMapping in FieldMappings)
                {
                    // Check if this field is in the default view
                    var isInView = viewFieldNames.Contains(fieldMapping.SharePointFieldInternalName);

                    // Set selection based on view membership
                    fieldMapping.IsSelected = isInView;

                    if (isInView)
                    {
                        viewFieldCount++;
                    }
                    else
                    {
                        nonViewFieldCount++;
                    }

                    // Reset MindManager field to semantically correct default based on SharePoint field type
                    TopicField resetMapping = TopicField.PropertyText; // Fallback
                    // Rows whose internal name is missing from the schema keep the PropertyText
                    // fallback.
                    if (spList?.Schema != null && spList.Schema.TryGetValue(fieldMapping.SharePointFieldInternalName, out var spField))
                    {
                        // Get semantically correct mapping based on actual field type
                        resetMapping = SPMappingUtilities.GetDefaultMappingType(
                            spField, spList, allowExclusiveTopicField: true);
                        Logging.Log($"Reset: Field '{fieldMapping.SharePointFieldName}' → '{Converters.TopicFieldConverter.Convert(resetMapping)}'");
                    }
                    else
                    {
                        Logging.Log($"Reset: Field '{fieldMapping.SharePointFieldName}' → Default (Text Property)");
                    }
                    
                    fieldMapping.MindManagerField = resetMapping;
                }

                // Recomputed once more after all rows have their final state.
                UpdateIsAllFieldsSelected();
                Logging.Log($"Reset complete. View fields kept checked: {viewFieldCount}, Non-view fields unchecked: {nonViewFieldCount}");
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error resetting field mappings");
            }
        }

        bool CanResetFieldMappingsCommand(object obj)
        {
            // Enabled only when there are rows to reset.
            return FieldMappings.Any();
        }
        #endregion

        //-----------------------------------------------------------------------

        void UpdateIsAllFieldsSelected()
        {
            // Skips the recompute while the IsAllFieldsSelected setter is writing all rows.
            if (m_isUpdatingAllFieldsSelection)
                return;
                
            // With no rows, the stored tri-state is left as it was. The field is written directly,
            // skipping the setter, so no rows are touched. Example: 3 rows with 2 selected gives
            // null, the indeterminate state.
            if (FieldMappings.Any())
            {
                var allSelected = FieldMappings.All(fm => fm.IsSelected);
                var noneSelected = FieldMappings.All(fm => !fm.IsSelected);
                
                // Use the same transformation logic as the setter uses to match Checkbox behavior:
                // - If all selected: return true (checkbox shows checked)
                // - If none selected: return false (checkbox shows unchecked)  
                // - If mixed: return null (checkbox shows indeterminate)
                if (allSelected)
                    m_isAllFieldsSelected = true;
                else if (noneSelected)
                    m_isAllFieldsSelected = false;
                else
                    m_isAllFieldsSelected = null;
                    
                NotifyPropertyChanged(nameof(IsAllFieldsSelected));
            }
        }

        //-----------------------------------------------------------------------

        void OnFieldMappingPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only selection changes are handled; other row property changes leave the tri-state
            // and filtered view unchanged.
            if (e.PropertyName == nameof(FieldMappingItemViewModel.IsSelected))
            {
                UpdateIsAllFieldsSelected();
                UpdateFilteredFieldMappings();
            }
        }

        //-----------------------------------------------------------------------

        void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Subscribed in the constructor to this model's own notifications. Every CurrentList
            // raise, from either the CurrentList or the AvailableLists setter, starts a new field
            // load.
            switch (e.PropertyName)
            {
                case nameof(CurrentList):
                    HasSelectedList = CurrentList != null;
                    LoadFieldMappings();
                    break;
                case nameof(IsBusy):
                    if (!IsBusy)
                    {
                        // Iterates over a snapshot of the keys so entries can be removed during
                        // the loop.
                        foreach (var tokenToDispose in m_tokensToDispose.Keys.ToList())
                        {
                            if (m_tokensToDispose.TryRemove(tokenToDispose, out _))
                            {
                                tokenToDispose.Dispose();
                            }
                        }
                    }
                    break;
                default:
                    // Other properties don't need special handling
                    break;
            }
        }

        //-----------------------------------------------------------------------

        async void OnSiteConnectionPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch(e.PropertyName)
            {
                // new site subconnection came online
                case nameof(SiteConnectionViewModel.IsShowSubSites):
                    // Expanding subsites requires a login first. If it fails, the expansion is
                    // undone.
                    var scvm = sender as SiteConnectionViewModel;
                    if (scvm?.IsShowSubSites == true)
                    {
                        if (!await ReadSiteInfoAsync(scvm, assignName: false, CancellationToken))
                        {
                            scvm.IsShowSubSites = false;
                        }
                    }
                    break;
                
                // the site list has changed
                case nameof(SiteConnectionViewModel.SubSiteConnections):
                    // Rebuilds AllSites when a site's subsite set changes.
                    UpdateAllSitesCollection();
                    break;

                // another site subconnection was selected for mapping:  swich lists
                case nameof(SiteConnectionViewModel.IsMapped):
                    var schvm = sender as SiteConnectionViewModel;
                    if (schvm?.IsMapped == true)
                    {
	                    // A dummy site cannot be mapped until a login replaces it. Unmapping it
	                    // raises this handler again, but with IsMapped false, so nothing more
	                    // happens.
	                    if (schvm.IsDummy)
	                    {
                            schvm.IsMapped = false;  //< do not allow mapping of dummy site -- must call login first
	                    }
	                    else
	                    {
		                    // Unmaps all other sites and resets the failure flag before login;
		                    // ReadSiteInfoAsync sets the flag again from the result.
		                    CurrentSiteConnection = schvm;
		                    CurrentSiteConnectionFailed = false;

		                    // Lists are loaded only after a successful login; a failed login
		                    // collapses the subsites.
		                    if (await ReadSiteInfoAsync(schvm, assignName: false, CancellationToken))
		                    {
			                    await LoadListsInfoAsync(schvm, CancellationToken);
		                    }
		                    else
		                    {
			                    schvm.IsShowSubSites = false;
		                    }
	                    }
                    }
                    break;
            }
        }

        //-----------------------------------------------------------------------

        void OnInternalCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            string prop = string.Empty;

            // Only the current SiteConnections collection is handled. Removed items are
            // unsubscribed and added items subscribed, so exactly the listed sites drive
            // OnSiteConnectionPropertyChanged.
            if (sender == this.SiteConnections)
            {
	            UnsubscribeInternalElementsChanged(e.OldItems.ToGenericCollection<INotifyPropertyChanged>(true), OnSiteConnectionPropertyChanged);
	            SubscribeInternalElementsChanged(e.NewItems.ToGenericCollection<INotifyPropertyChanged>(true), OnSiteConnectionPropertyChanged);
                UpdateAllSitesCollection();
	            prop = nameof(SiteConnections);
            }
            
            if (string.IsNullOrEmpty(prop) == false)
            {
                // Re-raising SiteConnections lets bindings that read the property, such as
                // HasMappedSiteConnection, refresh after additions or removals.
                NotifyPropertyChanged(prop);
            }
        }

        //-----------------------------------------------------------------------

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Only the cancellation source is released, and it is set to null. Reading
                // CancellationToken or running Done or Cancel after this is not supported.
                m_cancellationSource.Dispose();
                m_cancellationSource = null;
            }
        }

        //-----------------------------------------------------------------------

        public void Dispose()
        {
            // There is no finalizer, so disposal happens only through this explicit call.
            Dispose(true);
        }

        //-----------------------------------------------------------------------
    }
}
