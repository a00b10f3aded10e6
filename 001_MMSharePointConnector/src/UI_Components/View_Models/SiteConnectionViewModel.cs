/*
 * Presents one SharePoint site connection to the UI along with a tree of child view models for its
 * subsites. Reads and authentication go through the wrapped SPSiteConnection and the ISPConnector
 * given at construction; a successful site read stamps LastInfoUpdate and, when asked, rebuilds
 * the subsite collection from the site's subsites. The view model subscribes to its subsite
 * collection and to each child and passes child property changes on, so subscriptions must follow
 * every swap or edit of that collection. Until subsites are read, a placeholder child named with
 * the retrieving-subsites text can fill the list, and it short-circuits every read.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace MMSharePointConnector.UI_Components.View_Models
{
    using O365Comm.Connectors;
    using System.Collections.Specialized;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Threading.Tasks;
    using MMSharePointConnector.Properties;
    using MMSharePointConnector.SiteConnections;
    using Elnerex;
    using System.Windows.Forms;
    using MMSharePointConnector.SPConnector;

    /// <summary>
    /// Wraps a <see cref="SPSiteConnection"/> to extend and customize its functionality for use in the UI.
    /// </summary>
    public class SiteConnectionViewModel : MappableViewModel
    {
        // Instance Fields
        private readonly SPSiteConnection m_siteConnection;

        // Constructors
        internal SiteConnectionViewModel(SPSiteConnection connection, ISPConnector spConnector, bool allowUseDummyConnection = false)
        {
            // A null connection is replaced by an empty SPSiteConnection, so the property getters
            // below never see null.
            m_siteConnection = connection ?? new SPSiteConnection();
            SpConnector = spConnector;

            // Must run before the placeholder is added: that Add raises CollectionChanged, which
            // subscribes this view model to the placeholder's property changes.
            InitializeCollections();

            // A new view model has LastInfoUpdate at DateTime.MinValue and no subsites, so when
            // allowed, every non-placeholder connection starts with the placeholder child.
            if (allowUseDummyConnection)
                AddDummySiteConnectionIfNeeded();
        }

        // Public Properties

        /// <summary>
        /// A string that represents the name displayed for this connection or site.
        /// </summary>
        public string DisplayName => m_siteConnection.DisplayName;

        /// <summary>
        /// A string that represents the URL for the site.
        /// </summary>
        public string SiteUrl => m_siteConnection.SiteUrl;

        /// <summary>
        /// Determines if this site has been authenticated with its SharePoint connection.
        /// </summary>
        public bool IsAuthenticated => m_siteConnection.IsAuthenticated;

        /// <summary>
        /// Indicates whether or not the subsites of this connection should be displayed.
        /// </summary>
        public bool IsShowSubSites
        {
            get => m_isShowSubSites;
            set
            {
                if (m_isShowSubSites != value)
                {
                    m_isShowSubSites = value;
                    NotifyPropertyChanged();
                }
            }
        }
        private bool m_isShowSubSites = false;

        /// <summary>
        /// Gets or sets a collection of the SharePoint sub-site connections of the current SharePoint site connection.
        /// </summary>
        public ObservableCollection<SiteConnectionViewModel> SubSiteConnections
        {
            get => m_subSiteConnections;
            set
            {
                // A replacement holding the same site URLs, compared by
                // SiteConnectionViewModelByUrlEqualityComparer, is ignored, keeping the current
                // collection and its subscriptions.
                if (EnumerableEqualityUtilities.UnorderedEquals(m_subSiteConnections, value, SiteConnectionViewModelByUrlEqualityComparer.Instance, true))
                    return;

                // Handlers leave the old collection and its items first, so these stop passing
                // events on once replaced.
                UnsubscribeInternalElementsChanged(m_subSiteConnections, OnSubSiteConnectionPropertyChanged);
                UnsubscribeCollectionChangedEvent(m_subSiteConnections);

                // Null clears the existing collection in place instead of storing null, so the
                // property never returns null; the clear happens while the collection is
                // unsubscribed.
                if (value != null)
                    m_subSiteConnections = value;
                else
                    m_subSiteConnections.Clear();

                SubscribeCollectionChangedEvent(m_subSiteConnections);
                SubscribeInternalElementsChanged(m_subSiteConnections, OnSubSiteConnectionPropertyChanged);
                NotifyPropertyChanged();
            }
        }
        private ObservableCollection<SiteConnectionViewModel> m_subSiteConnections = new ObservableCollection<SiteConnectionViewModel>();

        /// <summary>
        /// Walks the whole subsite tree depth first and copies the mapped ones into a list, so
        /// callers get a snapshot that later collection edits do not change.
        /// </summary>
        internal IEnumerable<SiteConnectionViewModel> AllMappedSubSiteConnections
            => GetSiteConnectionsWithSubSites(SubSiteConnections).Where(sc => sc.IsMapped).ToList();

        /// <summary>
        /// The placeholder is recognised only by its display name, so any connection whose name
        /// equals the retrieving-subsites text counts as one.
        /// </summary>
        internal bool IsDummy => m_siteConnection.DisplayName == Resources.ActivityText_RetrievingSubsites;

        #region Friend Properties
        internal SPSiteConnection SiteConnection => m_siteConnection;
        #endregion Friend Properties

        #region Private Properties
        private SiteConnectionViewModel DummySiteConnection
        {
            get
            {
                // Created once per view model on first use, with no connector and no placeholder
                // of its own, since the constructor default disallows one.
                if (m_dummySiteConnection == null)
                {
                    var sc = new SPSiteConnection(Resources.ActivityText_RetrievingSubsites, string.Empty);
                    m_dummySiteConnection = new SiteConnectionViewModel(sc, null);
                }
                return m_dummySiteConnection;
            }
        }
        private SiteConnectionViewModel m_dummySiteConnection = null;

        private ISPConnector SpConnector { get; }
        #endregion Private Properties

        public async Task<bool> AuthenticateAsync(bool assignName, IEnumerable<string> existingNames, CancellationToken cancellationToken, IWin32Window parentWindow)
        {
            if (IsDummy)
                return false;

            // The flag is read before and after so a change notification goes out only when
            // authentication flipped the state.
            var wasAuthenticated = IsAuthenticated;
            var result = await m_siteConnection.AuthenticateAsync(assignName, existingNames, cancellationToken, parentWindow);
            var isAuthenticated = IsAuthenticated;
            if (wasAuthenticated != isAuthenticated)
                NotifyPropertyChanged(nameof(IsAuthenticated));
            return result;
        }

        public async Task<bool> ReadSiteInfoAsync(bool readSubSites, CancellationToken cancellationToken)
        {
            var result = false;

            if (IsDummy)
                return result;

            try
            {
                result = await SpConnector.ReadSiteInfoAsync(m_siteConnection, readSubSites, cancellationToken);
                // Success stamps the current time; failure resets to MinValue so IsSiteInfoStale
                // reports stale at once.
                LastInfoUpdate = result ? DateTime.Now : DateTime.MinValue;
                // Subsites are rebuilt only after a successful read that asked for them;
                // LoadSubsites logs its own failures and its result is not passed on.
                if (result && readSubSites)
                    LoadSubsites();
            }
            catch (OperationCanceledException)
            {
                // Cancellation propagates to the caller, while any other error is logged and
                // reported as false.
                throw;
            }
            catch (Exception e)
            {
                Logging.LogException(e, nameof(ReadSiteInfoAsync));
                LastInfoUpdate = DateTime.MinValue;
            }

            return result;
        }

        public async Task<bool> GetListInfoAsync(List spList, CancellationToken cancellationToken)
        {
            var result = false;

            if (IsDummy)
                return result;

            try
            {
                // Cancellation propagates; other failures are logged and give false.
                result = await SpConnector.GetListInfoAsync(spList, cancellationToken);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                Logging.LogException(e, nameof(GetListInfoAsync));
            }

            return result;
        }

        /// <summary>
        /// Gets the properties of the specified lists, returning a new list that contains all the properties for the lists that were able to be obtained.
        /// </summary>
        public async Task<List<List>> GetListsInfoAsync(IEnumerable<List> spLists, CancellationToken cancellationToken)
        {
            // Stays null for a placeholder or after a logged failure, while cancellation still
            // propagates.
            List<List> result = null;

            if (IsDummy)
                return result;

            try
            {
                result = await SpConnector.GetListsInfoAsync(spLists, cancellationToken);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                Logging.LogException(e, nameof(GetListInfoAsync));
            }

            return result;
        }

        public bool IsSiteInfoStale()
        {
            return IsSiteInfoStale(SiteInfoFreshnessTimeOut);
        }

        public bool IsSiteInfoStale(TimeSpan freshnessTimeout)
        {
            // The comparison is strict: with the 60 second default, info read at 10:00:00 is fresh
            // at 10:01:00 and stale at 10:01:01, and an unset MinValue is stale.
            return DateTime.Now - LastInfoUpdate > freshnessTimeout;
        }

        private static readonly TimeSpan SiteInfoFreshnessTimeOut = TimeSpan.FromSeconds(60);

        /// <summary>
        /// The date and time that this site connection's info was last obtained from SharePoint.
        /// </summary>
        internal DateTime LastInfoUpdate { get; set; } = DateTime.MinValue;

        /// <summary>
        /// Lazily yields a pre-order walk: each connection, then all of its descendants, before its
        /// next sibling; placeholder children are included.
        /// </summary>
        public static IEnumerable<SiteConnectionViewModel> GetSiteConnectionsWithSubSites(IEnumerable<SiteConnectionViewModel> siteConnections)
        {
            foreach (var siteConnection in siteConnections)
            {
                yield return siteConnection;

                foreach (var subSite in GetSiteConnectionsWithSubSites(siteConnection.SubSiteConnections))
                {
                    yield return subSite;
                }
            }
        }

        public static SiteConnectionViewModel FindSiteConnection(IEnumerable<SiteConnectionViewModel> siteConnections, string siteUrl)
        {
            SiteConnectionViewModel matchingSiteConnection = null;

            foreach (var siteConnection in siteConnections)
            {
                // A URL match ends the search; otherwise only a connection whose URL is a
                // case-insensitive prefix of siteUrl is searched further, e.g. one at /sites/a is
                // descended into when looking for /sites/a/b.
                if (Utils.AreSiteUrlsEqual(siteConnection.SiteUrl, siteUrl))
                {
                    matchingSiteConnection = siteConnection;
                    break;
                }
                else if (siteUrl.StartsWith(siteConnection.SiteUrl, StringComparison.InvariantCultureIgnoreCase))
                {
                    matchingSiteConnection = FindSiteConnection(siteConnection.SubSiteConnections, siteUrl);
                    // A failed descent leaves matchingSiteConnection null and the loop moves on to
                    // later siblings.
                    if (matchingSiteConnection != null)
                        break;
                }
            }

            return matchingSiteConnection;
        }

        private void OnInternalCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Only events from the current subsite collection are handled, so late events from a
            // replaced collection are ignored.
            if (ReferenceEquals(sender, SubSiteConnections))
            {
                // Removed items lose the handler and added items gain it; the subscribe helpers
                // accept a null list.
                var oldItems = e.OldItems.ToGenericCollection<INotifyPropertyChanged>(true);
                UnsubscribeInternalElementsChanged(oldItems, OnSubSiteConnectionPropertyChanged);

                var newItems = e.NewItems.ToGenericCollection<INotifyPropertyChanged>(true);
                SubscribeInternalElementsChanged(newItems, OnSubSiteConnectionPropertyChanged);

                // Raised for the collection as a whole so bindings on SubSiteConnections refresh
                // after any add, remove or move.
                NotifyPropertyChanged(nameof(SubSiteConnections));
            }
        }

        private void OnSubSiteConnectionPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Hands the child's own sender and arguments to FirePropertyChangedEvent rather than
            // raising a change for a property of this view model.
            FirePropertyChangedEvent(sender, e);
        }

        private void SubscribeCollectionChangedEvent(INotifyCollectionChanged collection)
        {
            if (collection != null)
                collection.CollectionChanged += OnInternalCollectionChanged;
        }

        private void UnsubscribeCollectionChangedEvent(INotifyCollectionChanged collection)
        {
            if (collection != null)
                collection.CollectionChanged -= OnInternalCollectionChanged;
        }

        private void SubscribeInternalElementsChanged(IEnumerable<INotifyPropertyChanged> elements, PropertyChangedEventHandler handler)
        {
            elements?.ForEach(e => e.PropertyChanged += handler);
        }

        private void UnsubscribeInternalElementsChanged(IEnumerable<INotifyPropertyChanged> elements, PropertyChangedEventHandler handler)
        {
            elements?.ForEach(e => e.PropertyChanged -= handler);
        }

        private void InitializeCollections()
        {
            SubscribeCollectionChangedEvent(m_subSiteConnections);
        }

        private bool LoadSubsites()
        {
            var result = true;

            try
            {
                // Each subsite reuses the app's saved connection for its URL when one exists,
                // otherwise wraps a new one, and allows a placeholder so its own subsites show as
                // retrieving until read.
                var subSites = m_siteConnection.GetSite().SubSites
                    .Select(sub => new SiteConnectionViewModel(
                        AppSiteConnections.Connections.GetSiteConnectionByUrl(SPUtils.GetSiteUriString(sub)) ?? new SPSiteConnection(sub),
                        SpConnector,
                        true));

                // The collection constructor enumerates the lazy Select here, inside the try, so
                // errors from GetSite or from creating children are caught; assigning through the
                // property wires the events.
                SubSiteConnections = new ObservableCollection<SiteConnectionViewModel>(subSites);
            }
            catch (Exception e)
            {
                result = false;
                Logging.LogException(e, nameof(LoadSubsites));
            }

            return result;
        }

        private void AddDummySiteConnectionIfNeeded()
        {
            // The placeholder is added only while info is stale, the list is empty and this view
            // model is not itself a placeholder, which keeps placeholders from nesting.
            if (IsSiteInfoStale() &&
                !SubSiteConnections.Any() &&
                !IsDummy)
            {
                SubSiteConnections.Add(DummySiteConnection);
            }
        }
    }

    /// <summary>
    /// Treats two view models as equal when their wrapped connections have equal site URLs,
    /// deferring both Equals and GetHashCode to the SPSiteConnection comparer so the two stay
    /// consistent.
    /// </summary>
    public class SiteConnectionViewModelByUrlEqualityComparer : IEqualityComparer<SiteConnectionViewModel>
    {
        public static SiteConnectionViewModelByUrlEqualityComparer Instance { get; } = new SiteConnectionViewModelByUrlEqualityComparer();

        private SiteConnectionViewModelByUrlEqualityComparer()
        { }

        public bool Equals(SiteConnectionViewModel x, SiteConnectionViewModel y)
        {
            return SPSiteConnectionByUrlEqualityComparer.Instance.Equals(x.SiteConnection, y.SiteConnection);
        }

        public int GetHashCode(SiteConnectionViewModel scvm)
        {
            return SPSiteConnectionByUrlEqualityComparer.Instance.GetHashCode(scvm.SiteConnection);
        }
    }
}
