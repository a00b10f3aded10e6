namespace MMSharePointConnector.UI_Components.View_Models
{
    #region - Using Directives -

    using Data;
    using Elnerex.UI.WPF.ViewModels;
    using O365Comm.Connectors;
    using SiteConnections;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.Serialization;

    #endregion Using Directives

    /// <summary>
    /// Represents the View Model for the <see cref="SyncDefinition"/> that defines the synchronization
    /// details between one or more SP Lists and the current MindManager Map.
    /// </summary>
    /// <remarks>This class is, in essence, a wrapper for the <see cref="SyncDefinition"/> object, which defines
    /// the one-to-one or one-to-many mapping between the Site-List-View's set of list items (i.e. the data to be
    /// synchronized) and the topics that represent those items in MindManager. In addition to providing
    /// data bindings that are WPF-friendly, it also serves as the basis for the communication between
    /// the WPF controls and MindManager Add-In.</remarks>
    public class QueryViewModel : ObservableModel
    {
        #region - Constructors -

        /// <summary>
        /// Creates an instance of a new View Model, which wraps it's own <see cref="SyncDefinition"/>.
        /// </summary>
        internal QueryViewModel()
        {
            // A new wrapper starts with an empty query that is not attached to the definition
            // until SetQuery is called.
            m_syncDefinition = new SyncDefinition(SyncDefinitionType.SharePointList);
            m_query = new Query();
        }

        /// <summary>
        /// Creates an instance of a new View Model, which wraps the provided <see cref="SyncDefinition"/>.
        /// </summary>
        /// <param name="syncDefinition">The object to wrap.</param>
        internal QueryViewModel(SyncDefinition syncDefinition)
        {
            m_syncDefinition = syncDefinition ?? new SyncDefinition(SyncDefinitionType.SharePointList);
            // The query is taken from the definition when it has one; otherwise a fresh empty
            // query is used.
            m_query = m_syncDefinition.GetQuery() ?? new Query();
            // IsMultilistQuery is derived here only once; later changes to the list views do not
            // update it.
            IsMultilistQuery = (m_syncDefinition.SiteListViews?.Count() ?? 0) > 1;
        }

        /// <summary>
        /// Creates a new instance of the <see cref="SyncDefinition"/> class using the provided information,
        /// and asserts that it is valid.
        /// </summary>
        /// <param name="name">Name to assign to the query.</param>
        /// <param name="listViews">SharePoint Site-List-View information for the list to sync with
        /// the current MindManager Map.</param>
        /// <param name="query">Query to use to synchronize the specified MindMaps</param>
        /// <param name="filterType">Defines the type of query filter that was used to build the current SP-Query.</param>
        /// <remarks>This constructor should only be used internally and specifically for the purposes of constructing a
        /// temporary object. The <see cref="SyncDefinition"/> used here will never be saved or be persistent in any way,
        /// and it will not cause a save of any other object.</remarks>
        internal QueryViewModel(string name, IEnumerable<SPSiteListView> listViews, Query query, QueryFilterType filterType)
        {
            // Name and FilterType are assigned after the definition exists because both setters
            // write straight into it.
            m_syncDefinition = new SyncDefinition(SyncDefinitionType.SharePointList);
            m_query = query ?? new Query();
            Name = name ?? string.Empty;
            FilterType = filterType;

            // Why set the SiteConnections first before the ListViews?
            // If vice versa, the site connections will get recalculated
            // when assigning the ListViews, and adding again here will generate
            // set errors due to the duplicated sites.
            var siteConnections = listViews
                .Select(lv => lv.SiteConnection)
                .Distinct(SPSiteConnectionByUrlEqualityComparer.Instance);

            // The order matters here: AddRange does not assign the SiteListViews property, so the
            // setter path that recomputes connections is not taken.
            m_syncDefinition.SiteConnections.AddSiteConnections(siteConnections, false);
            m_syncDefinition.SiteListViews.AddRange(listViews);
            m_syncDefinition.SetQuery(m_query);
            // The result of validation is discarded; only its side effect on the definition is
            // wanted.
            Validate(out _);
            IsMultilistQuery = (m_syncDefinition.SiteListViews?.Count() ?? 0) > 1;
        }

        #endregion Constructors

        #region - Public Properties -

        /// <summary>
        /// Represents the GUID of the query. This is not serialized with the current state of data in the query.
        /// </summary>
        [IgnoreDataMember]
        public string Id
        {
            get { return m_guid; }
            private set
            {
                // A null or empty ID is ignored, so the query always keeps an ID once it has one.
                if (m_guid != value && !string.IsNullOrEmpty(value))
                {
                    m_guid = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Represents the display name of the query. Usually given or derived by the user.
        /// </summary>
        [DataMember(Name = "name")]
        public string Name
        {
            get { return m_syncDefinition.DisplayName; }
            set
            {
                if (m_syncDefinition.DisplayName != value)
                {
                    m_syncDefinition.DisplayName = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Determines the type of query filter that was used to build the current SP-Query.
        /// Default value is <see cref="QueryFilterType.All"/>.
        /// </summary>
        [DataMember(Name = "filterType")]
        public QueryFilterType FilterType
        {
            get
            {
                var queryFilterType = m_syncDefinition.QueryFilterType;
                // Any stored value other than the three known types reads back as All. The setter
                // still stores and compares against the raw value.
                switch (queryFilterType)
                {
                    case QueryFilterType.All:
                    case QueryFilterType.MsLists:
                    case QueryFilterType.Documents:
                        break;
                    default:
                        queryFilterType = QueryFilterType.All;
                        break;
                }

                return queryFilterType;
            }
            set
            {
                if (value != m_syncDefinition.QueryFilterType)
                {
                    m_syncDefinition.QueryFilterType = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Represents the associated SharePoint site connections used by this query.
        /// </summary>
        public IEnumerable<SPSiteConnection> SiteConnections
        {
            get { return m_syncDefinition.SiteConnections.Items; }
            set
            {
                // The check is order-insensitive, so reordering the same connections causes no
                // reset.
                if (!Elnerex.EnumerableEqualityUtilities.UnorderedEquals(value, m_syncDefinition.SiteConnections.Items, null, true))
                {
                    m_syncDefinition.SiteConnections.Clear();
                    m_syncDefinition.SiteConnections.AddSiteConnections(value ?? Enumerable.Empty<SPSiteConnection>(), false);
                    // Replacing the connections can remove list views whose sites are gone, so
                    // QueryListViews is raised only when that happened.
                    bool isChanged = m_syncDefinition.ValidateSiteListViews(false);
                    NotifyPropertyChanged();
                    if (isChanged)
                        NotifyPropertyChanged(nameof(QueryListViews));
                }
            }
        }

        /// <summary>
        /// Represents the Site-List-View for the list that's queried when SharePoint is connected by this query.
        /// </summary>
        /// <remarks>This collection will initially default to an empty enumeration, and never <see langword="null"/>.</remarks>
        public IEnumerable<SPSiteListView> QueryListViews
        {
            get { return m_syncDefinition.SiteListViews ?? Enumerable.Empty<SPSiteListView>(); }
            private set
            {
                // Likewise, the list views are compared without regard to order, and only a real
                // change rewrites the connections through Validate.
                if (!Elnerex.EnumerableEqualityUtilities.UnorderedEquals(QueryListViews, value, null, true))
                {
                    m_syncDefinition.SiteListViews = new List<SPSiteListView>(value ?? Enumerable.Empty<SPSiteListView>());
                    Validate(out bool isChanged);
                    NotifyPropertyChanged();
                    if (isChanged)
                        NotifyPropertyChanged(nameof(SiteConnections));
                }
            }
        }

        /// <summary>
        /// Represents the MindManager sync criteria.
        /// </summary>
        /// <remarks>This collection will initially default to an empty enumeration, and never <see langword="null"/>.</remarks>
        public IEnumerable<Predicate> Predicates
        {
            // Only conditions joined by And or Or are exposed as predicates; conditions with any
            // other conjunction are left out.
            get { return m_query.Conditions.Where((c) => c.Conjunction == Query.Conjunctions.And || c.Conjunction == Query.Conjunctions.Or).Select(c => c.Predicate).ToList(); }
            set
            {
                if (!Elnerex.EnumerableEqualityUtilities.Equals(Predicates, value, null, true))
                {
                    // All predicates are removed first, so assigning null leaves the query with no
                    // predicates.
                    m_query.RemoveAllPredicates();
                    if (value != null)
                        Elnerex.LinqExtensions.ForEach(value, (predicate) => SPUtils.AddPredicate(m_query, predicate));

                    // The query is written back to the definition after every change so the two
                    // stay in step.
                    m_syncDefinition.SetQuery(m_query);
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Determines whether the <see cref="QueryViewModel"/> has more than one list specified.
        /// </summary>
        /// <remarks>
        /// This value for this property must be explicitly set in the implementing view or view model when
        /// adding or removing from within a particular collection, and is not otherwise observable within
        /// this VM instance. Do not bind directly to this property, as it's not part of a stable contract.
        /// </remarks>
        public bool IsMultilistQuery
        {
            get => m_isMultilist;
            set
            {
                if (m_isMultilist != value)
                {
                    m_isMultilist = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Determines whether the <see cref="QueryViewModel"/> contains any <see cref="SPSiteListView"/> objects.
        /// </summary>
        /// <remarks>
        /// This value for this property must be explicitly set in the implementing view or view model when
        /// adding or removing from within a particular collection, and is not otherwise observable within
        /// this VM instance. Do not bind directly to this property, as it's not part of a stable contract.
        /// </remarks>
        public bool IsEmpty => !QueryListViews.Any();

        #endregion Public Properties

        #region - Internal Properties -

        /// <summary>
        /// Represents the wrapped version of the object that synchonizes SharePoint data with representations of that data in MindManager.
        /// </summary>
        internal SyncDefinition SyncDefinition => m_syncDefinition;

        /// <summary>
        /// Represents the conditions of the query.
        /// </summary>
        internal IEnumerable<Condition> Conditions => m_query.Conditions;

        #endregion Internal Properties

        #region - Internal Methods -

        internal bool Validate(out bool isChanged) => m_syncDefinition.ValidateSiteConnections(out isChanged);

        internal void SetMappedLists(IEnumerable<ListMappingViewModel> mappedLists)
        {
            // This assignment runs before the type calculation below, which filters against
            // QueryListViews and so needs the new views in place.
            QueryListViews = mappedLists.Select(ml => ml.SiteListView);

            // The object types are the distinct list types of the mapped lists whose list still
            // resolves. Lists that no longer resolve add nothing.
            var objects = new List<List.ListTypes>(
                            mappedLists.Where(ml => QueryListViews.Any(lv => SPUtils.AreIdsEqual(lv.ListID, ml.ListID)))
                                .Select(ml => ml.CurrentList)
                                .Where(l => l != default(List))
                                .Select(l => l.ListType)
                                .Distinct()
                                );
            m_syncDefinition.ObjectTypes = objects;
        }

        internal void RenewId() => Id = Utils.GenerateGuid();

        #endregion Internal Methods

        #region - Private Fields -

        private bool m_isMultilist;
        private readonly SyncDefinition m_syncDefinition;
        /// <summary>
        /// Every instance gets a fresh ID on creation; RenewId replaces it.
        /// </summary>
        private string m_guid = Utils.GenerateGuid();
        private Query m_query;

        #endregion Private Fields
    }
}
