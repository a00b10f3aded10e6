namespace MMSharePointConnector.UI_Components.View_Models
{
    #region - Using Directives -

    using Data;
    using O365Comm.Connectors;
    using SiteConnections;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.CompilerServices;

    #endregion Using Directives

    /// <summary>
    /// Represents the View Model for the associations between SharePoint Lists and MindManager topics that
    /// define how and when those Lists' data will be synchronized with a MindManager Map.
    /// </summary>
    /// <remarks>This class is, in essence, a wrapper for the <see cref="SPSiteListView"/> class, which defines
    /// the mapping between the Site-List-View of the site's data and the topics in MindManager. In addition to
    /// providing data bindings that are WPF-friendly, it also serves as the basis for the communication between
    /// the WPF controls and MindManager Add-In.</remarks>
    public class ListMappingViewModel : MappableViewModel
    {
        #region - Constructors -

        /// <summary>
        /// Creates an instance that will wrap the pre-exising object.
        /// </summary>
        /// <param name="siteListView">The object to wrap.</param>
        public ListMappingViewModel(SPSiteListView siteListView = null) => m_siteListView = siteListView ?? new SPSiteListView();

        /// <summary>
        /// Creates an instance that will wrap a new instance of the <see cref="SPSiteListView"/> class.
        /// </summary>
        public ListMappingViewModel(SPSiteConnection siteConnection, List spList, string viewId = null)
        {
            // The site connection is set before the list because CurrentList looks the list up
            // through SiteLists, which reads the site from this connection. Without it the lookup
            // finds nothing and CurrentList stays null.
            m_siteListView = new SPSiteListView();
            m_siteListView.SiteConnection = siteConnection;
            CurrentList = spList;

            // A null list leaves both the list and the view empty, so no view is chosen.
            if (spList != default(List))
            {
                // A requested view wins only if it is among the usable views of the list.
                // Otherwise CurrentView stays null and the fallback below chooses one.
                if (!string.IsNullOrEmpty(viewId))
                    CurrentView = ListViews.FirstOrDefault(v => SPUtils.AreIdsEqual(viewId, v.ID));

                // The fallback order is the list's default view, then its all-items view, then the
                // first usable view. Any of these can still be null.
                if (CurrentView == default(View))
                    CurrentView = spList.DefaultView ?? spList.AllItemsView ?? ListViews.FirstOrDefault();
            }
        }

        #endregion Constructors

        #region - Public Properties -
        /// <summary>
        /// Gets the URL of the owning site - useful when displaying the URL in controls.
        /// </summary>
        public string SiteUrl => m_siteListView.SiteUrl;

        /// <summary>
        /// Determines whether there is a valid <see cref="SPSiteConnection"/> related to this instance.
        /// </summary>
        public bool HasSiteConnection => SiteConnection != default(SPSiteConnection);

        /// <summary>
        /// Gets the current site as defined by the <see cref="SPSiteConnection"/>.
        /// </summary>
        public Site CurrentSite
        {
            // The site is fetched from the connection on every read and is not cached here. Each
            // read of SiteLists, CurrentList and ListViews therefore goes back through GetSite.
            get { return SiteConnection?.GetSite(); }
        }

        /// <summary>
        /// Gets the user-friendly name of the site connection - useful when displaying the name in controls.
        /// </summary>
        public string DisplayName => SiteConnection?.DisplayName ?? string.Empty;

        /// <summary>
        /// The MindManager-specific object containing a collection of one or more SharePoint server connections and
        /// the user credentials required to make the connection.
        /// </summary>
        public SPSiteConnection SiteConnection
        {
            get { return m_siteListView.SiteConnection; }
            set
            {
                if (m_siteListView.SiteConnection != value)
                {
                    // HasSiteConnection is raised only when the connection switches between null
                    // and non-null. A swap from one connection to another does not change it.
                    bool isSiteConCacheEmpty = m_siteListView.SiteConnection == default(SPSiteConnection);
                    bool isValueCacheEmpty = value == default(SPSiteConnection);
                    m_siteListView.SiteConnection = value;
                    NotifyPropertyChanged();
                    if (isSiteConCacheEmpty != isValueCacheEmpty)
                        NotifyPropertyChanged(nameof(HasSiteConnection));
                }
            }
        }

        /// <summary>
        /// Gets all of the lists in the <see cref="CurrentSite"/>.
        /// </summary>
        public IEnumerable<List> SiteLists => CurrentSite?.Lists ?? Enumerable.Empty<List>();

        /// <summary>
        /// Gets the <see cref="List"/> that is mapped by this instance.
        /// </summary>
        public List CurrentList
        {
            // CurrentList is not stored. It is resolved each time by matching ListID against the
            // site's lists, so it reads null when the site is missing or no longer holds that
            // list.
            get { return string.IsNullOrEmpty(ListID) ? default(List) : SiteLists.FirstOrDefault(list => SPUtils.AreIdsEqual(ListID, list.ID)); }
            set
            {
                // The comparison is against the resolved list, so assigning a list object that is
                // not in SiteLists is never equal and always rewrites the ID and the name.
                if (CurrentList != value)
                {
                    ListID = value?.ID ?? string.Empty;
                    ListName = value?.DisplayName ?? string.Empty;
                    // ListType and ListTypeDisplayName are derived from CurrentList, so they are
                    // raised together with it.
                    NotifyPropertyChanged(nameof(CurrentList), nameof(ListType), nameof(ListTypeDisplayName));
                }
            }
        }

        /// <summary>
        /// Gets the <see cref="List.ListTypes"/> of the list that is mapped by this instance.
        /// </summary>
        public List.ListTypes ListType => CurrentList?.ListType ?? default(List.ListTypes);

        /// <summary>
        /// Gets the user-friendly String for the list type that is mapped by this instance.
        /// </summary>
        public string ListTypeDisplayName => SPUtils.GetListTypeDisplay(ListType);

        /// <summary>
        /// Gets the views available for the SharePoint List that match the list's type.
        /// </summary>
        public IEnumerable<View> ListViews => GetListViews().ToList();

        /// <summary>
        /// Gets the <see cref="View"/> that is mapped by this instance.
        /// </summary>
        public View CurrentView
        {
            // As with CurrentList, the view is resolved by ID each time, but only among the usable
            // views. A view that was filtered out reads as null even when ViewID is set.
            get { return string.IsNullOrEmpty(ViewID) ? default(View) : ListViews.FirstOrDefault(view => SPUtils.AreIdsEqual(ViewID, view.ID)); }
            set
            {
                if (CurrentView != value)
                {
                    ViewID = value?.ID ?? string.Empty;
                    ViewName = value?.DisplayName ?? string.Empty;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets the GUID of the list that is mapped by this instance.
        /// </summary>
        public string ListID
        {
            get { return m_siteListView.ListID; }
            private set
            {
                // The ID comparison goes through SPUtils.AreIdsEqual rather than plain string
                // equality, so an ID that differs only in the way that function ignores causes no
                // write or notification.
                if (!SPUtils.AreIdsEqual(m_siteListView.ListID, value))
                {
                    m_siteListView.ListID = value;
                    NotifyPropertyChanged();
                    // The name is re-read from the list that resolves from the new ID. When the ID
                    // does not resolve, the name is cleared, and the CurrentList setter then
                    // overwrites it with the assigned list's name.
                    ListName = CurrentList?.DisplayName ?? string.Empty;
                }
            }
        }

        /// <summary>
        /// Gets the display name of the list that is mapped by this instance.
        /// </summary>
        public string ListName
        {
            get { return m_siteListView.ListDisplayName; }
            private set
            {
                // A null name is stored as an empty string, so the stored name is never null once
                // it has been set through here.
                string tempValue = value ?? string.Empty;
                if (m_siteListView.ListDisplayName != tempValue)
                {
                    m_siteListView.ListDisplayName = tempValue;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets the GUID of the list view that is mapped by this instance.
        /// </summary>
        public string ViewID
        {
            get { return m_siteListView.ViewID; }
            private set
            {
                if (!SPUtils.AreIdsEqual(m_siteListView.ViewID, value))
                {
                    m_siteListView.ViewID = value;
                    NotifyPropertyChanged();
                    // This mirrors ListID. The view name is refreshed from the view that resolves
                    // from the new ID.
                    ViewName = CurrentView?.DisplayName ?? string.Empty;
                }
            }
        }

        /// <summary>
        /// Gets the display name of the list view that is mapped by this instance.
        /// </summary>
        public string ViewName
        {
            get { return m_siteListView.ViewDisplayName; }
            private set
            {
                string tempValue = value ?? string.Empty;
                if (m_siteListView.ViewDisplayName != tempValue)
                {
                    m_siteListView.ViewDisplayName = tempValue;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets the mappings between SharePoint and MindManager fields for the results of this query.
        /// </summary>
        public IEnumerable<SPFieldMapping> FieldMappings
        {
            get { return m_siteListView.FieldMappings ?? Enumerable.Empty<SPFieldMapping>(); }
            set
            {
                var tempValue = value ?? Enumerable.Empty<SPFieldMapping>();
                // Comparing before assigning avoids replacing the stored list and raising a
                // notification when the content is unchanged.
                if (!Elnerex.EnumerableEqualityUtilities.Equals(FieldMappings, tempValue, null, true))
                {
                    // The incoming sequence is copied into a new list, so later changes to the
                    // caller's collection do not reach the wrapped object.
                    m_siteListView.FieldMappings = new List<SPFieldMapping>(tempValue ?? Enumerable.Empty<SPFieldMapping>());
                    NotifyPropertyChanged();
                }
            }
        }

        #endregion Public Properties

        #region - Internal Properties -

        internal SPSiteListView SiteListView => m_siteListView;

        #endregion Internal Properties

        #region - Public Methods -

        /// <summary>
        /// This override chains derived notifications. A SiteConnection change also raises SiteUrl
        /// and CurrentSite, and a ListID change also raises ListViews.
        /// </summary>
        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = default(string))
        {
            base.NotifyPropertyChanged(propertyName);
            // Any property name not listed here gets only the base notification.
            switch (propertyName)
            {
                case nameof(SiteConnection):
                    NotifyPropertyChanged(nameof(SiteUrl), nameof(CurrentSite));
                    break;

                case nameof(ListID):
                    NotifyPropertyChanged(nameof(ListViews));
                    break;
            }
        }

        #endregion Public Methods

        #region - Private Methods -

        /// <summary>
        /// The filter runs lazily. ListViews materialises it with ToList on every read, so each
        /// read re-resolves CurrentList.
        /// </summary>
        private IEnumerable<View> GetListViews()
        {
            var currentListCached = CurrentList;
            var listViews = currentListCached?.Views;

            // Only return the views appropriate for the SP list.
            if (listViews != default(IReadOnlyList<View>))
            {
                // The list type is read only once the list and its views are known to be non-null.
                var listType = currentListCached.ListType;
                foreach (var view in listViews)
                {
                    if (SPUtils.IsUsableViewFilter(listType, view))
                    {
                        yield return view;
                    }
                }
            }
        }

        #endregion Private Methods

        #region - Private Fields -

        private SPSiteListView m_siteListView;

        #endregion Private Fields
    }
}
