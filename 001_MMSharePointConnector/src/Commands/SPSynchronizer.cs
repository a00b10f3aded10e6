/*
 * Refreshes a map part from SharePoint by creating one child command per distinct site in the
 * refresh context's sync definition. The child is a site searcher when the definition is a
 * SharePoint search and a site synchronizer otherwise. startExecution defers to the base queue
 * first; addSiteSyncOperations then resolves each site, queues the children keyed by site URI and
 * runs them serially. As each child completes, childCommandCompleted stores its output in sorted
 * lists keyed by that URI, which callers read through SynchronizedListIDs, SPSites and
 * SearchResults.
 */
using System;
using System.Collections.Generic;
using O365Comm.Connectors;
using MMSharePointConnector.Data;
using MMSharePointConnector.ErrorsAndReporting;
using MMSharePointConnector.Properties;
using SP = O365Comm.Connectors;

namespace MMSharePointConnector.Commands
{
    public class SPSynchronizer : SPCommandQueue
    {
        #region Public ennumerations

        public enum RetrieverType
        {
            Unknown, List, Search
        }

        #endregion

        #region private fields

        private MMRefreshContext _refreshContext = null;
        private RetrieverType _retrieverType;
        /// <summary>
        /// Keyed by site URI string, because each child's key is set to that string. Holds the list
        /// IDs that a successful site synchronizer reports.
        /// </summary>
        private SortedList<string, List<string>> _listsSynchronized =
            new SortedList<string, List<string>>();
        /// <summary>
        /// Sites already queued in this run, keyed by URI. A second connection that resolves to the
        /// same site is skipped because of this list.
        /// </summary>
        private SortedList<string, O365Comm.Connectors.Site> _sitesSynchronized =
            new SortedList<string, O365Comm.Connectors.Site>();
        private SortedList<string, SPSiteSearchResults> _searchResults =
            new SortedList<string, SPSiteSearchResults>();

        #endregion

        #region Constructors

        public SPSynchronizer(MMRefreshContext refreshContext,
                              string key, 
                              string mapPartTitle,
                              string reporterKeyPath,
                              ref CommandErrors errors)
            : base(reporterKeyPath, ref errors)
        {
            _logCmdNamd = "ITEMRET";
            _refreshContext = refreshContext;
            // Fixed at construction from the sync definition, though Type can overwrite it later.
            // addSiteSyncOperations reads the definition directly rather than this value.
            _retrieverType = getRetrieverType(refreshContext.SyncDef);
            _key = key;
            _operation = CommandErrors.SPOperation.RetrieveItems;
            _commandName = Utils.StringFormat(Resources.Operation_RefreshMapPart, mapPartTitle);

            _serialExecution = true;
            _disposeOnSerialEndExecution = false;
        }

        public RetrieverType Type
        {
            get
            {
                return _retrieverType;
            }
            set
            {
                _retrieverType = value;
            }
        }

        public SortedList<string, List<string>> SynchronizedListIDs
        {
            get
            {
                return _listsSynchronized;
            }
        }

        public SortedList<string, O365Comm.Connectors.Site> SPSites
        {
            get
            {
                return _sitesSynchronized;
            }
        }

        public SortedList<string, SPSiteSearchResults> SearchResults
        {
            get
            {
                return _searchResults;
            }
        }

        #endregion

        #region Protected methods

        protected override bool startExecution()
        {
            bool isBusy = base.startExecution();
            if (!isBusy) { return isBusy; }

            try
            {
                isBusy = addSiteSyncOperations();
            }
            catch (Exception exc)
            {
                handleError(CommandErrors.ErrorCode.Unknown, exc.Message, null);
                return false;
            }
            return isBusy;
        }

        protected override void childCommandCompleted(string key)
        {
            // key is the completed child's key, which for these children is the site URI string.
            // Children of any other type only get the base handling.
            SPCommand command = _commands[key] as SPCommand;
            if (command != null && command is SPSiteSynchronizer)
            {
                SPSiteSynchronizer spSynchronizer = command as SPSiteSynchronizer;
                // Failed synchronizers record nothing, and a key that is already present is not
                // overwritten, so the first success for a site is the one kept.
                if (spSynchronizer.Success && !_listsSynchronized.ContainsKey(key))
                {
                    _listsSynchronized.Add(key, spSynchronizer.ListsSynchronized);
                }
            }
            else if (command != null && command is SPSiteSearcher)
            {
                SPSiteSearcher spSiteSearcher = command as SPSiteSearcher;
                if (spSiteSearcher.Success)
                {
                    SPSiteSearchResults results = new SPSiteSearchResults(spSiteSearcher.SPSite, spSiteSearcher.SearchResults);
                    // Stored under the searcher's Key, which is the same URI string used in
                    // SPSites.
                    _searchResults.Add(spSiteSearcher.Key, results);
                }
            }
            // This child's output is stored before the base queue's completion handling runs.
            base.childCommandCompleted(key);
        }
        #endregion Protected methods

        #region Private methods

        private RetrieverType getRetrieverType(SyncDefinition syncDef)
        {
            // Only SharePointSearch maps to Search. Every other definition type becomes List, so
            // the constructor never yields Unknown.
            if (syncDef.SyncDefType == SyncDefinitionType.SharePointSearch)
            {
                return RetrieverType.Search;
            }
            else
            {
                return RetrieverType.List;
            }
        }

        private bool addSiteSyncOperations()
        {
            // Starts true and is cleared only when an exception escapes. A site that cannot be
            // fetched is reported as CantGetSite with its URL and skipped without ending the run.
            // Example: with three connections, where one site comes back null and two resolve to
            // the same URI, exactly one child is queued.
            bool isBusy = true;
            try
            {
                SiteConnections.SPSiteConnections spSiteConnections = _refreshContext.SyncDef.SiteConnections;

                reportMessage("Creating Site Synchronizers.");
                foreach (SiteConnections.SPSiteConnection spSiteConnection in spSiteConnections.Items)
                {
                    reportMessage("Creating Site Synchronizer for URL " + spSiteConnection.SiteUrl);
                    O365Comm.Connectors.Site spSite = SPUtils.GetTWSSSite(TWSSLogReporter.SubReporter, spSiteConnection);
                    if (spSite == null)
                    {
                        handleError(CommandErrors.ErrorCode.CantGetSite, "", new object[] { spSiteConnection.SiteUrl });
                        continue;
                    }

                    // The URI string is the dedup key, the child's Key and later the results key,
                    // so all three stay aligned.
                    if (!_sitesSynchronized.ContainsKey(SPUtils.GetSiteUriString(spSite)))
                    {
                        _sitesSynchronized.Add(SPUtils.GetSiteUriString(spSite), spSite);

                        // All children share one reporter path, made from the parent path plus
                        // this queue's reporter key, so their progress nests under this command.
                        string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
                        if (_refreshContext.SyncDef.SyncDefType == SyncDefinitionType.SharePointSearch)
                        {
                            SPSiteSearcher spSiteSearcher = new SPSiteSearcher(spSite,
                                                                               _refreshContext,
                                                                               reporterKeyPath,
                                                                               ref _errors);
                            spSiteSearcher.Key = SPUtils.GetSiteUriString(spSite);
                            reportMessage("Adding Site Searcher to queue", ReporterMessageType.Standard);
                            addToCommandQueue(spSiteSearcher);
                        }
                        else
                        {
                            SPSiteSynchronizer spSiteSynchronizer = new SPSiteSynchronizer(spSite,
                                                                                           _refreshContext,
                                                                                           reporterKeyPath,
                                                                                           ref _errors);
                            spSiteSynchronizer.Key = SPUtils.GetSiteUriString(spSite);
                            reportMessage("Adding Site Synchronizer to queue", ReporterMessageType.Standard);
                            addToCommandQueue(spSiteSynchronizer);
                        }
                    }
                }

                reportMessage("Executing Site Synchronizers");
                // Children are all queued inside the loop and run only after it, in the serial
                // order set in the constructor.
                executeQueueCommands();
            }
            catch (Exception exc)
            {
                handleError(CommandErrors.ErrorCode.Unknown, exc.Message, null);
                isBusy = false;
            }
            return isBusy;
        }

        protected override void dispose()
        {
            // Base disposal runs before the site and search-result lists are dropped, so SPSites
            // and SearchResults return null afterwards.
            base.dispose();
            _sitesSynchronized = null;
            _searchResults = null;
        }

        #endregion
    }
}
