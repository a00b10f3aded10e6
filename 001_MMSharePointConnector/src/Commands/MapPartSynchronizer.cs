/*
 * Refreshes one map part topic, found by map identifier and topic GUID, through a chain of steps
 * that share one MMRefreshContext. startExecution first runs initializeSynchronizer, which fills
 * the context with the sync definition, groupings and a snapshot of the map part's current topics,
 * and then runs createSPSynchronizer. When the SP synchronizer raises ExecutionFinished,
 * finishRefresh chooses between handleTopicDeletions and summarizeRefresh, based on recorded
 * errors, cancellation and that snapshot. The map part topic is looked up again by GUID wherever
 * it is needed. Failures go through handleException or handleError, which put the map part title
 * into the message.
 */
using System;
using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;
namespace MMSharePointConnector.Commands
{
    /// <summary>
    /// This is the core class that refreshes a Synchronized Part in the currently active map.
    /// </summary>
    internal partial class MapPartSynchronizer : SPMapCommand
    {
        #region private variable declarations

        /// <summary>
        /// Together with _spaiMapPartGuid, this is passed to FindTopicByGuid to locate the map part
        /// topic in the map.
        /// </summary>
        private string _mapIdentifier = string.Empty;
        /// <summary>
        /// This is cleared once a failed start has been written into the map part. From then on,
        /// getMapPart looks up with a null GUID.
        /// </summary>
        private string _spaiMapPartGuid;
        private SPSynchronizer _spSynchronizer;
        private bool _firstRefresh;
        /// <summary>
        /// This holds the refresh state used across the steps: target topic, sync definition,
        /// groupings and the original topic set. Other code can reach it through RefreshContext.
        /// </summary>
        private MMRefreshContext _refreshContext;

        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        public MapPartSynchronizer(string mapIdentifier, string mapPartGuid, string key, string mapPartTitle, string reporterKeyPath, ref CommandErrors errors)
            : base(mapIdentifier, reporterKeyPath, ref errors)
        {
            _logCmdNamd = "MPSYNC";
            _key = key;
            _spaiMapPartGuid = mapPartGuid;
            _mapIdentifier = mapIdentifier;
            _commandName = Utils.StringFormat(Resources.Operation_RefreshMapPart, "'" + mapPartTitle + "'");
            _operation = CommandErrors.SPOperation.RefreshMapPart;
            // The refresh's commands share one collection of errors; the summary writes them into the map part.
            if (_errors == null)
                _errors = new CommandErrors();
            // The context and its TargetTopic are created here so that both exist before
            // startExecution; dispose releases that topic.
            _refreshContext = new MMRefreshContext();
            _refreshContext.TargetTopic = getMapPart();
        }

        public MMRefreshContext RefreshContext { get { return _refreshContext; } set { _refreshContext = value; } }

        /// <summary>
        /// The base is disposed first, then the TargetTopic COM reference is released and nulled,
        /// so a second call does nothing. Exceptions are logged and not rethrown.
        /// </summary>
        protected override void dispose()
        {
            try
            {
                base.dispose();
                if (_refreshContext?.TargetTopic != null)
                {
                    ComUtilities.Release(_refreshContext.TargetTopic);
                    _refreshContext.TargetTopic = null;
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error disposing Bump Synchronizer");
            }
        }

        /// <summary>
        /// This returns true only when both initialization and createSPSynchronizer succeed. The
        /// &amp;&amp; style chaining at 69–72 skips createSPSynchronizer after a failed
        /// initialization.
        /// </summary>
        protected override bool startExecution()
        {
            bool retVal = false;
            base.startExecution();
            try
            {
                retVal = initializeSynchronizer();
                if (retVal)
                {
                    retVal = createSPSynchronizer();
                }
                if (retVal == false)
                {
                    // even though the initialize was not successful,
                    // we still need to update the map part (with the info)
                    reportMessage("Synchronizer initialization unsuccessful.    Skipping item retrieval.  Updating map part with failure details.", ReporterMessageType.Error);
                    // With a GUID there is a map part to record the failure in, so finishRefresh
                    // summarizes it. Without one, only an error is raised.
                    if (_spaiMapPartGuid != null)
                    {
                        finishRefresh();
                        _spaiMapPartGuid = null;
                    }
                    else
                        handleError(string.Empty);
                }
            }
            catch (Exception ex)
            {
                retVal = false;
                handleException(ex, string.Empty);
            }
            return retVal;
        }

        /// <summary>
        /// The order matters: groupings and the SiteExplorer check read SyncDef, so
        /// getSyncDefinition must come first. For example, a SiteExplorer definition sets
        /// _cancelled and returns false. startExecution then calls finishRefresh, which, with no
        /// errors and _cancelled true, goes straight to summarizeRefresh.
        /// </summary>
        private bool initializeSynchronizer()
        {
            try
            {
                if (!getSyncDefinition())
                {
                    return false;
                }
                if (_refreshContext.SyncDef.SyncDefType == SyncDefinitionType.SiteExplorer)
                {
                    _cancelled = true;
                    return false;
                }

                if (!validateSiteConnections(_refreshContext.SyncDef, getMapPart()))
                {
                    return false;
                }

                if (!getGroupings())
                {
                    return false;
                }
                if (!prepareMapPart())
                {
                    return false;
                }
                if (!getOriginalTopicSet())
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                handleException(ex, string.Empty);
                return false;
            }
        }

        /// <summary>
        /// This snapshots the topics now under the map part. finishRefresh uses the snapshot's
        /// count to decide whether deletions are needed. Exceptions here are only logged and never
        /// reach handleException.
        /// </summary>
        private bool getOriginalTopicSet()
        {
            bool retVal = true;
            try
            {
                _refreshContext.TargetTopic = getMapPart();
                _refreshContext.OriginalTopicSet = MMUtils.CreateSPTopicLists(getMapPart());
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// The synchronizer's cancel state is copied before finishRefresh runs, because
        /// finishRefresh branches on _cancelled. The handler then detaches itself.
        /// </summary>
        private void spSynchronizer_ExecutionFinished(object sender)
        {
            _cancelled = _spSynchronizer.Cancelled;
            _spSynchronizer.ExecutionFinished -= spSynchronizer_ExecutionFinished;
            finishRefresh();
        }

        /// <summary>
        /// Performs topic deletions and summarizes the refresh.
        /// </summary>
        private void finishRefresh()
        {
            try
            {
                // Deletions run only when no errors were recorded, the refresh was not cancelled,
                // and the snapshot holds at least one topic. For example, zero errors, not
                // cancelled and three original topics lead to handleTopicDeletions. Every other
                // case goes straight to summarizeRefresh.
                if (_errors == null || _errors.Items.Count == 0)
                {
                    if (!_cancelled)
                    {
                        if ((_refreshContext.OriginalTopicSet != null && _refreshContext.OriginalTopicSet.Count > 0))
                        {
                            // The flag is false only for SharePointSearch definitions.
                            handleTopicDeletions(_refreshContext.SyncDef.SyncDefType != SyncDefinitionType.SharePointSearch);
                        }
                        else
                        {
                            summarizeRefresh();
                        }
                    }
                    else
                    {
                        summarizeRefresh();
                    }
                }
                else
                {
                    summarizeRefresh();
                }
            }
            catch (Exception ex)
            {
                handleException(ex, string.Empty);
            }
        }

        /// <summary>
        /// A cancelled deletion command ends this command as Cancelled with no summary; otherwise
        /// the refresh is summarized.
        /// </summary>
        private void topicDeletions_ExecutionFinished(object sender)
        {
            try
            {
                var topicDeletions = (SPCommand)sender;
                topicDeletions.ExecutionFinished -= topicDeletions_ExecutionFinished;
                if (topicDeletions.Cancelled)
                {
                    endExecution(CommandResult.Cancelled);
                }
                else
                {
                    summarizeRefresh();
                }
            }
            catch (Exception ex)
            {
                handleError(ex.Message);
            }
        }

        /// <summary>
        /// The topic is looked up afresh on each call, and the result can be null; handleException
        /// checks for that case.
        /// </summary>
        private Topic getMapPart()
        {
            return _mapIdentifier.FindTopicByGuid(_spaiMapPartGuid);
        }

        /// <summary>
        /// A null definition is reported as an error and returns false. The looked-up topic is
        /// released in finally on every path.
        /// </summary>
        private bool getSyncDefinition()
        {
            Topic spaiMapPartTopic = null;
            bool retVal = true;
            try
            {
                spaiMapPartTopic = getMapPart();
                reportMessage("Getting Map Part Definition");
                _refreshContext.SyncDef = MMUtils.GetSyncDefinition(spaiMapPartTopic, true);
                if (_refreshContext.SyncDef == null)
                {
                    reportError(Utils.GetAppName() + " settings could not be loaded for the selected topic.", string.Empty);
                    retVal = false;
                }
            }
            catch (Exception ex)
            {
                retVal = false;
                handleException(ex, Resources.ErrMsgDetails_CantGetMapPartDefinition);
            }
            finally
            {
                ComUtilities.Release(spaiMapPartTopic);
                spaiMapPartTopic = null;
            }
            return retVal;
        }

        private bool getGroupings()
        {
            var retVal = true;
            try
            {
                reportMessage("Getting applicable topic groupings.");
                // Groupings are predefined per sync definition type, so SyncDef must already be
                // loaded.
                _refreshContext.SyncGroupings = GroupingManager.GetPreDefinedGroupingSet(_refreshContext.SyncDef.SyncDefType);
            }
            catch (Exception ex)
            {
                retVal = false;
                handleException(ex, Resources.ErrMsgDetails_CantGetGroupings);
            }
            return retVal;
        }

        /// <summary>
        /// When validation fails, the error names the map part by its title. If an exception
        /// occurs, retVal stays false.
        /// </summary>
        private bool validateSiteConnections(SyncDefinition syncDef, Topic spaiMapPartTopic)
        {
            var retVal = false;
            try
            {
                bool shouldLoginWss = false;
                retVal = syncDef.ValidateSiteConnections(out shouldLoginWss);
                if (retVal == false)
                {
                    handleError(Utils.StringFormat(Resources.ErrMsg_NoSiteConnections, MMTopic.GetTopicTitle(spaiMapPartTopic)), _spContext,
                        true, false);
                }
            }
            catch (Exception ex)
            {
                handleException(ex, string.Empty);
            }
            return retVal;
        }

        private void handleException(Exception ex, string details)
        {
            string mapPartName = string.Empty;
            // When the map part topic cannot be found, the exception goes to the general message box
            // and the map-part-specific message below is not reached.
            Topic spaiMapPartTopic = getMapPart();
            if (spaiMapPartTopic == null)
            {
                UIMessaging.ShowEx(ex, Resources.ErrMsg_RefreshingMapPartGeneral);
                return;
            }
            mapPartName = spaiMapPartTopic.Title.Text;

            // Title, details and exception message are joined with no separator, so details
            // strings must carry their own spacing.
            var s = Utils.StringFormat(Resources.ErrMsg_RefreshingMapPart, mapPartName) + details + ex.Message;
            handleError(s, _spContext, true, false);
            ComUtilities.Release(spaiMapPartTopic);
            spaiMapPartTopic = null;
        }

        private void executeSpSynchronizer(Document document)
        {
            _spSynchronizer.Execute();
        }
    }
}
