/*
 * Searches one SharePoint site for a content-search refresh as a chain of event-driven steps.
 * startExecution starts an SPConnectorCommand registered in _subCommands. On success, its finish
 * handler requests search metadata, and the metadata completion runs executeQuery with the sync
 * definition's query. Query completion wraps the results with the site in SPSiteSearchResults for
 * processSearchResults. A failure or cancellation at any step ends execution with the matching
 * result or goes through handleError. disconnectTwss detaches both search handlers and drops the
 * search and site references.
 */
using MMSharePointConnector.Data;
using System;
using System.Collections.Generic;
using MMSharePointConnector.Properties;
using O365Comm.Connectors;


namespace MMSharePointConnector.Commands
{
    public partial class SPSiteSearcher : SPCommand
    {
        private Search _search;
        private Site _spSite;
        private MMRefreshContext _refreshContext;

        public SPSiteSearcher(Site spSite, MMRefreshContext mmRefreshContext, string reporterKeyPath, ref CommandErrors errors) : 
            base (reporterKeyPath, ref errors)
        {
            _logCmdNamd = "SITESRCH";
            _refreshContext = mmRefreshContext;
            _spSite = spSite;
            _spContext = new SharePointContext(_spSite);
            // The search is built once from the site's login type and URI. Replacing SPSite later
            // does not rebuild it or _spContext.
            _search = new Search(_twssSubReporter, _spSite.LoginType, _spSite.Uri);
            _operation = CommandErrors.SPOperation.SearchSite;
            _commandName = Resources.Operation_SearchingSPSites;
        }

        /// <summary>
        /// This returns null once disconnectTwss has cleared _search, or while the search has no
        /// results.
        /// </summary>
        public List<QueryResultItem> SearchResults
        {
            get
            {
                List<QueryResultItem> retVal = null;
                if (_search?.QueryResultItems != null)
                {
                    retVal = _search.QueryResultItems;
                }
                return retVal;
            }
        }

        public Site SPSite
        {
            get { return _spSite; }
            set { _spSite = value; }
        }

        protected override bool startExecution()
        {
            try
            {
                reportDetailsMsg("Calling base.startExecution");
                base.startExecution();
                reportDetailsMsg("Setting the reporterKeyPath for the SPSiteSynchronizer.");
                // The connector's reporter key is nested under this command's key, so its messages
                // appear as children of this command's activity.
                string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
                reportDetailsMsg("reporterKeyPath set to " + reporterKeyPath);
                reportMessage("Instantiating SPConnector.");
                SPConnectorCommand spConnector = new SPConnectorCommand(_spSite, reporterKeyPath, ref _errors);
                _subCommands.TryAdd(spConnector, 0);
                spConnector.ExecutionFinished += onSspConnectorExecutionFinished;
                reportMessage("Calling SPConnector execute.");
                return spConnector.Execute();
            }
            catch (Exception ex)
            {
                // Exceptions while starting are recorded under the TestConnection operation.
                handleError(CommandErrors.SPOperation.TestConnection, CommandErrors.ErrorCode.Unknown, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Handlers are detached before the references are dropped, so later search events no
        /// longer reach this command.
        /// </summary>
        protected override void disconnectTwss()
        {
            try
            {
                if (_search != null)
                {
                    _search.GetSearchMetaDataCompleted -= _search_GetSearchMetaDataCompleted;
                    _search.QueryCompleted -= _search_QueryCompleted;
                }
                _search = null;
                _spSite = null;
            }
            catch (Exception ex)
            {
                reportMessage("Error disconnecting site event handlers for SPSiteSearcher.  " + ex.Message, ReporterMessageType.Error);
            }
        }

        /// <summary>
        /// There are three outcomes: cancelled, failed, or success, which moves on to search
        /// metadata.
        /// </summary>
        private void onSspConnectorExecutionFinished(object sender)
        {
            try
            {
                SPConnectorCommand spConnector = (SPConnectorCommand)sender;
                if (spConnector.Cancelled)
                {
                    reportMessage("SPConnector cancelled", ReporterMessageType.Cancelled);
                    endExecution(CommandResult.Cancelled);
                }
                else
                {
                    if (spConnector.Success == false)
                    {
                        reportMessage("SPConnector failed", ReporterMessageType.Error);
                        endExecution(CommandResult.Failed);
                    }
                    else
                    {
                        reportMessage("SPConnector successful.  Hooking eventhandlers to _search.");
                        // The handler is attached before GetSearchMetaData is called, so a
                        // completion raised during that call is still received.
                        _search.GetSearchMetaDataCompleted += _search_GetSearchMetaDataCompleted;
                        reportMessage("Calling GetSearchMetaData.");
                        if (_search.GetSearchMetaData() == false)
                        {
                            reportMessage("_search.GetSearchMetaData returned false.  Ending execution.", ReporterMessageType.Error);
                            endExecution(CommandResult.Failed);
                        }
                    }                                                            
                }
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
            }
        }

        private void _search_GetSearchMetaDataCompleted(object sender)
        {
            try
            {
                // The sender is only type-checked here; success is read from _search, while the
                // error text comes from the sender.
                if(sender is Search)
                {
                    if (!_search.Success)
                    {
                        handleError(CommandErrors.ErrorCode.Unknown, (sender as Search).Message);
                    }
                    else
                    {
                        executeQuery();
                    }
                }               
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
            }
        }

        private void executeQuery()
        {
            try
            {
                Query query = _refreshContext.SyncDef.GetQuery();
                // The query runs only when it exists and has at least one predicate or a non-empty
                // keyword string. For example, zero predicates and empty keywords end the command
                // as Successful without searching.
                if (query != null && (query.Predicates.Count > 0 || query.Keywords.Length > 0))
                {
                    reportMessage("sharepointsearch", "Calling search.Query", true);
                    // A new QueryCompleted subscription is added on each call to executeQuery.
                    _search.QueryCompleted += _search_QueryCompleted;
                    if (_search.Query(query) == false)
                    {
                        // The shared "sharepointsearch" key makes updateMessage replace the
                        // message that was started before the call.
                        updateMessage("sharepointsearch", "Search.Query returned false.", true);
                        endExecution(CommandResult.Failed);
                    }
                }
                else
                {
                    reportMessage("There are no criteria associated with this content search.");
                    endExecution(CommandResult.Successful);
                }
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
            }
        }

        private void _search_QueryCompleted(object sender)
        {
            try
            {
                this.reportDetailsMsg("_search_QueryCompleted");
                if (sender is Search)
                {
                    Search search = sender as Search;
                    if (search.Success == true)
                    {
                        updateMessage("sharepointsearch", "SharePoint Search Successful", ReporterMessageType.Standard, true, false);
                        // The results are paired with the site they came from before
                        // processSearchResults handles them.
                        SPSiteSearchResults ssr = new SPSiteSearchResults(_spSite, search.QueryResultItems);
                        processSearchResults(ssr);
                    }
                    else
                    {
                        // On failure, the progress message is updated to an error, and the
                        // search's own message is recorded with handleError.
                        updateMessage("sharepointsearch", "SharePoint Search Unsuccessful", ReporterMessageType.Error, true, false);
                        handleError(CommandErrors.ErrorCode.Unknown, search.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
            }
        }
    }
}
