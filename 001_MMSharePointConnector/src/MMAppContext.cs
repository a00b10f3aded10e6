using System;
using System.Collections.Generic;
using System.Threading;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector
{
    /// <summary>
    /// Process-wide state for the add-in, reached through Instance and torn down by Dispose.
    /// </summary>
    public class MMAppContext : IDisposable
    {
        private class OpenMapInfo
        {
            internal bool IsRecovering { get; set; }
        }

        private Application _mmApp;

        private MMEventHandlers _eventHandlers;
        private XmlActivityReporter _xmlActivityReporter;
        private NestedLogReporter _nestedLogReporter;
        private SPConnectorBusinessTopic _spaiBusinessTopic;
        private SPDashboardBusinessTopic _spaiDashBusinessTopic;
        private SPLinkedBusinessTopic _spaiLinkedBusinessTopic;
        private MMHelpers.SPAIControlStrips _spControlStrips;
        private MMHelpers.MMEmbeddedBrowser _mmEmbeddedBrowser;
        private SharePointItems.SharePointCache _sharePointCache;

        private IFeedbackManager m_feedbackManager;

        private Dictionary<string, OpenMapInfo> _openMaps = new Dictionary<string, OpenMapInfo>();
        private List<string> _pendingCoeditMaps = new List<string>();
        private List<string> _deletedTopicGuids = new List<string>();

        private NestedActivityReporter _addInReporter;

        // Ensure we only try to initialize the add-in once, for better error handling.
        private bool _addInEnabled = true;

        /// <summary>
        /// Created on first access to the type, which fixes which thread's SynchronizationContext
        /// is captured.
        /// </summary>
        public static MMAppContext Instance { get; } = new MMAppContext();

        private MMAppContext()
        {
            _sharePointCache = new SharePointItems.SharePointCache();
            // Null when the first access is not on a thread with a UI synchronization context.
            SynchronizationContext = SynchronizationContext.Current;
        }

        public Application MMApp
        {
            get { return _mmApp; }
            set { _mmApp = value; }
        }

        /// <summary>
        /// The main UI Thread synchronization context.
        /// </summary>
        public SynchronizationContext SynchronizationContext { get; }

        public bool AddInEnabled
        {
            get { return _addInEnabled; }
            set { _addInEnabled = value; }
        }

        public SPConnectorBusinessTopic SPAIBusinessTopic
        {
            get { return _spaiBusinessTopic; }
            set { _spaiBusinessTopic = value; }
        }

        public SPDashboardBusinessTopic DashboardBusinessTopic
        {
            get { return _spaiDashBusinessTopic; }
            set { _spaiDashBusinessTopic = value; }
        }

        public SPLinkedBusinessTopic LinkedBusinessTopic
        {
            get { return _spaiLinkedBusinessTopic; }
            set { _spaiLinkedBusinessTopic = value; }
        }

        public MMHelpers.SPAIControlStrips SPControlStrips
        {
            get { return _spControlStrips; }
            set { _spControlStrips = value; }
        }

        public MMEventHandlers EventHandlers
        {
            get { return _eventHandlers; }
            set { _eventHandlers = value; }
        }

        public MMHelpers.MMEmbeddedBrowser EmbeddedBrowser
        {
            get { return _mmEmbeddedBrowser; }
            set { _mmEmbeddedBrowser = value; }
        }

        public NestedLogReporter TWSSLogReporter
        {
            get { return _nestedLogReporter; }
            set { _nestedLogReporter = value; }
        }

        public XmlActivityReporter XmlReporter
        {
            get { return _xmlActivityReporter; }
            set { _xmlActivityReporter = value; }
        }

        public NestedActivityReporter AddInReporter
        {
            get { return _addInReporter; }
            set { _addInReporter = value; }
        }

        #region Members related to the management of open MindManager maps

        /// <summary>
        /// Gets a list of coedit maps whose coedit event handling is disabled. We will need to reenable on
        /// transition to Active.
        /// </summary>
        public IEnumerable<string> PendingCoeditMaps
        {
            get { return _pendingCoeditMaps; }
        }

        /// <summary>
        /// Use this list for keeping track of topic guids that have been handed in onDeletedTopics and see if they aren't dependent topics
        /// </summary>
        public List<string> DeletedTopicGuids
        {
            get { return _deletedTopicGuids; }
        }

        public SharePointItems.SharePointCache SPCache
        {
            get { return _sharePointCache; }
        }

        internal IFeedbackManager FeedbackManager
        {
            get
            {
                // Fetched lazily from MMApp on first use; throws if MMApp is not yet set.
                if (m_feedbackManager == null)
                {
                    m_feedbackManager = Instance.MMApp.FeedbackManager;
                }

                return m_feedbackManager;
            }
        }

        #endregion // end of Members related to the management of open MindManager maps

        internal OptionPane OptionPane { get; set; }

        #region IDisposable Implementation

        public void Dispose()
        {
            try
            {
                // Event handlers are removed first so no application events reach components while
                // they are being disconnected.
                cleanUpEventHandlers();
                cleanupSPCBusinessTopics();
                cleanupDashboardBusinessTopics();
                cleanupResultBusinessTopics();
                // The Disconnect calls in these helpers take _mmApp, so they run before the
                // application object is released below.
                cleanupSPControlStrips();
                cleanupEmbeddedBrowser();

                // Released before MMApp since the feedback manager was obtained from it; if either
                // throws, the fields below are not cleared.
                ComUtilities.Release(m_feedbackManager);
                ComUtilities.Release(_mmApp);

                m_feedbackManager = null;
                _openMaps.Clear();
                _pendingCoeditMaps.Clear();
                _mmApp = null;
                _addInReporter = null;
                OptionPane = null;
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error disposing the MMAppContext object");
            }
        }

        /// <summary>
        /// Registers a Map as existing within the addin.  Keys are based off the Map.Path.
        /// </summary>
        public bool AddOpenMap(string mapIdentifier, bool forRecovery)
        {
            // A second registration of the same identifier is ignored and keeps its original
            // recovery flag.
            bool addedToOpenMapCollection = !_openMaps.ContainsKey(mapIdentifier);
            if (addedToOpenMapCollection)
            {
                _openMaps.Add(mapIdentifier, new OpenMapInfo { IsRecovering = forRecovery });
            }
            return addedToOpenMapCollection;
        }

        public void RemoveOpenMap(string mapIdentifier)
        {
            // Closing a map also drops any pending coedit entry, so the two collections do not
            // drift apart.
            RemovePendingCoeditMap(mapIdentifier);
            _openMaps.Remove(mapIdentifier);
        }

        public bool SetMapRecovered(string mapIdentifier)
        {
            OpenMapInfo info;
            bool mapFound = _openMaps.TryGetValue(mapIdentifier, out info);
            if (mapFound)
            {
                info.IsRecovering = false;
            }

            return mapFound;
        }

        public bool IsMapRecovering(string mapIdentifier)
        {
            OpenMapInfo info;
            // Unknown maps count as not recovering.
            return
                _openMaps.TryGetValue(mapIdentifier, out info) &&
                info.IsRecovering;
        }

        /// <summary>
        /// Keeps track of any coedit maps that may exist in Transition mode.
        /// </summary>
        /// <param name="mapIdentifier"></param>
        /// <returns>True if it was successfully added.</returns>
        public bool AddPendingCoeditMap(string mapIdentifier)
        {
            // List lookup keeps each identifier at most once.
            bool addedToPendingCoeditMaps = !_pendingCoeditMaps.Contains(mapIdentifier);
            if (addedToPendingCoeditMaps)
            {
                _pendingCoeditMaps.Add(mapIdentifier);
            }
            return addedToPendingCoeditMaps;
        }

        public void RemovePendingCoeditMap(string mapIdentifier)
        {
            _pendingCoeditMaps.Remove(mapIdentifier);
        }

        #endregion

        #region Cleanup

        private void cleanupEmbeddedBrowser()
        {
            try
            {
                if (_mmEmbeddedBrowser != null)
                {
                    _mmEmbeddedBrowser.Dispose();
                }
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error cleaning up MM Embedded Browser.");
            }
        }

        private void cleanUpEventHandlers()
        {
            try
            {
                if (_eventHandlers != null)
                {
                    _eventHandlers.CleanUp();
                    _eventHandlers = null;
                }
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error cleaning up event handlers from context object.");
            }
        }

        private void cleanupSPCBusinessTopics()
        {
            try
            {
                if (_spaiBusinessTopic != null)
                {
                    // The Business Topic has some pointers back to the master Add-In so we need to either release / dispose of that
                    // or reduce it to a null pointer
                    _spaiBusinessTopic.Disconnect(_mmApp);

                    // Cleared even though Dispose is called on the singleton, so a repeated
                    // Dispose skips the Disconnect.
                    _spaiBusinessTopic = null;
                }
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error cleaning up SharePoint Business Topics.");
            }
        }

        private void cleanupDashboardBusinessTopics()
        {
            try
            {
                if (_spaiDashBusinessTopic != null)
                {
                    // The Business Topic has some pointers back to the master Add-In so we need to either release / dispose of that
                    // or reduce it to a null pointer
                    _spaiDashBusinessTopic.Disconnect(_mmApp);

                    _spaiDashBusinessTopic = null;
                }
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error cleaning up SharePoint Business Topics.");
            }
        }

        private void cleanupResultBusinessTopics()
        {
            try
            {
                if (_spaiLinkedBusinessTopic != null)
                {
                    // The Business Topic has some pointers back to the master Add-In so we need to either release / dispose of that
                    // or reduce it to a null pointer
                    _spaiLinkedBusinessTopic.Disconnect(_mmApp);

                    _spaiLinkedBusinessTopic = null;
                }
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error cleaning up SharePoint Business Topics.");
            }
        }

        private void cleanupSPControlStrips()
        {
            try
            {
                if (_spControlStrips != null)
                {
                    // The Control Strip has some pointers back to the master Add-In so we need to either release / dispose of that
                    // or reduce it to a null pointer
                    _spControlStrips.Disconnect(_mmApp);

                    _spControlStrips = null;
                }
            }
            catch (System.Exception ex)
            {
                Logging.LogException(ex, "Error cleaning up SP Control Strips.");
            }
        }

        #endregion // end of Cleanup
    }
}
