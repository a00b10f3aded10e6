using System;
using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;

namespace MMSharePointConnector.Commands
{
    /// <summary>
    /// The refresh steps of a map part: preparing its topic, running the SharePoint synchronizer in a
    /// map transaction, removing the topics whose items went away, and the summary.
    /// </summary>
    internal partial class MapPartSynchronizer
    {
        /// <summary>
        /// Shows the map part as busy; on its first refresh the new item topics come in collapsed.
        /// </summary>
        private bool prepareMapPart()
        {
            Topic mapPart = null;
            try
            {
                mapPart = getMapPart();
                if (mapPart == null)
                {
                    handleError(Resources.ErrMsgDetails_CantGetMapPart);
                    return false;
                }
                _firstRefresh = !MMTopic.IsNotFirstRefresh(mapPart);
                _refreshContext.CollapseTopics = _firstRefresh;
                return TopicVariation.SetVariation(mapPart, MMUtils.SPMapPartVariation.Busy, Resources.ActivityText_RefreshText, true, false);
            }
            catch (Exception ex)
            {
                handleException(ex, Resources.ErrMsgDetails_CantGetMapPart);
                return false;
            }
            finally
            {
                ComUtilities.Release(mapPart);
            }
        }

        /// <summary>
        /// Creates the synchronizer of the map part's sites and lists; it runs inside a map
        /// transaction that ends with this command, and spSynchronizer_ExecutionFinished finishes the
        /// refresh.
        /// </summary>
        private bool createSPSynchronizer()
        {
            string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
            _spSynchronizer = new SPSynchronizer(_refreshContext, _key, MMTopic.GetTopicTitle(_refreshContext.TargetTopic),
                reporterKeyPath, ref _errors);
            _spSynchronizer.ExecutionFinished += spSynchronizer_ExecutionFinished;
            _subCommands.TryAdd(_spSynchronizer, 0);
            return PerformMapTransaction(executeSpSynchronizer, Resources.UndoCaption_RefreshMapPart);
        }

        /// <summary>
        /// Cancelling (the map part's Cancel command, through SyncManager.RemoveFromSync, which then drops this
        /// command) stops the sites' synchronizers and shows the map part as cancelled.
        /// </summary>
        protected override bool cancelOperation()
        {
            bool cancelled = base.cancelOperation();
            TopicVariation.SetVariation(MapIdentifier, _spaiMapPartGuid, MMUtils.SPMapPartVariation.Cancel, true);
            return cancelled;
        }

        /// <summary>
        /// Deletes (or marks as deleted) the topics of the map part that no item of the refresh came
        /// back for; with checkListSuccess only those of lists that synchronized without error.
        /// </summary>
        private void handleTopicDeletions(bool checkListSuccess)
        {
            string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
            var topicDeletions = new TopicDeleteQueue(_refreshContext.SyncDef, _refreshContext.TargetTopic.Guid,
                _refreshContext.OriginalTopicSet, _spSynchronizer?.SynchronizedListIDs, checkListSuccess, reporterKeyPath, ref _errors);
            _subCommands.TryAdd(topicDeletions, 0);
            topicDeletions.ExecutionFinished += topicDeletions_ExecutionFinished;
            if (!PerformMapTransaction(topicDeletions.Execute, Resources.UndoCaption_TopicDelete))
            {
                topicDeletions.ExecutionFinished -= topicDeletions_ExecutionFinished;
                summarizeRefresh();
            }
        }

        /// <summary>
        /// Writes the outcome into the map part (variation, error details, "no matches", refresh
        /// time) and ends this command with it.
        /// </summary>
        private void summarizeRefresh()
        {
            string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
            MapPartFinisher finisher = _spSynchronizer != null
                ? new MapPartFinisher(_spSynchronizer, _refreshContext, reporterKeyPath, ref _errors)
                : new MapPartFinisher(_cancelled ? CommandResult.Cancelled : CommandResult.Failed, _refreshContext, reporterKeyPath, ref _errors);
            _subCommands.TryAdd(finisher, 0);
            PerformMapTransaction(doc => finisher.Execute(), Resources.UndoCaption_RefreshMapPart);

            endExecution(_cancelled ? CommandResult.Cancelled
                : finisher.Success && (_errors == null || _errors.Count == 0) ? CommandResult.Successful : CommandResult.Failed);
        }
    }
}
