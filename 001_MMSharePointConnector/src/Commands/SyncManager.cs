using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.MMHelpers;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Documents;
using System.Windows.Forms;

namespace MMSharePointConnector.Commands
{
    class SyncManager : SPCommandQueue
    {
        /// <summary>
        /// Delay in milliseconds before a map refresh requested through RefreshMapDelayed runs;
        /// each new request for the same map restarts this count.
        /// </summary>
        private const int c_delayedRefreshInterval = 600;

        private static SyncManager _singleInstance;

        #region private members

        private SortedList<string, Timer> _periodicRefreshTimers;
        private Timer _isBusyTimer;
        private Timer _waitingListTimer;
        private bool _refreshEnabled;
        private SortedList<string, ItemToUpdate> _updateWaitingList = new SortedList<string, ItemToUpdate>();
        private struct ItemToUpdate
        {
            public ItemToUpdate(string mapIdentifier, string topicGuid, string topicName, BidirectionalTopicData trackingData)
            {
                MapIdentifier = mapIdentifier;
                TopicGuid = topicGuid;
                TopicName = topicName;
                TrackingData = trackingData;
            }
            public string MapIdentifier { get; }
            public string TopicGuid { get; }
            public string TopicName { get; }
            public BidirectionalTopicData TrackingData { get; }
        }
        private object _waitingListLocker = new object();
        private SortedList<string, DateTime> _busySPAIMapParts = new SortedList<string, DateTime>();
        private List<string> _refreshWaitingList = new List<string>();
        private ConcurrentDictionary<string, Timer> _delayedRefreshTimers = new ConcurrentDictionary<string, Timer>();
        #endregion // private members

        #region construct/destruct
        private SyncManager()
        {
            _logCmdNamd = "SYNCMAN";
            _reportStartAndCompletion = false;
            _serialExecution = true;
            _disposeOnSerialEndExecution = true;
            _endOnChildCancel = false;
        }
        protected override void dispose()
        {
            try
            {
                base.dispose();
                disposeTimers();
                _singleInstance = null;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error disposing central sync manager.");
            }
        }
        private void disposeTimers()
        {
            try
            {
                if (_periodicRefreshTimers != null &&
                    _periodicRefreshTimers.Count > 0)
                {
                    foreach (Timer timer in _periodicRefreshTimers.Values)
                    {
                        timer.Dispose();
                    }
                }

                _waitingListTimer?.Dispose();
                _isBusyTimer?.Dispose();
                _delayedRefreshTimers.Values.ForEach(timer =>
                {
                    timer.Dispose();
                    timer.Tag = null;
                });
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error disposing timers.");
            }
        }
        private protected override bool performTransaction(string mapIdentifier, ITransactionEvents_ExecuteEventHandler action, string caption)
        {
            return MMHelpers.TransactionManager.Instance
                .PerformTransaction(mapIdentifier, action, caption, true)
                .Item2;
        }
        #endregion // construct/destruct

        #region public properties

        public static SyncManager Instance
        {
            get
            {
                return getInstance();
            }
        }

        public ConcurrentDictionary<string, byte> SpListsToRefreshSchema { get; } = new();

        #endregion // public properties

        #region public methods

        // Adding to sync queue (called externally after we determine an update has happened))
        // Called for MAP BUMP updates and mapbumprefresh.
        public void AddSyncToQueue(string mapIdentifier, string topicGuid, string topicTitle, ExecutionFinishedEventHandler syncFinishedHandler = null)
        {
            try
            {
                if (!MMAppContext.Instance.AddInEnabled)
                {
                    Logging.Log("SPAI is disabled.  The map part refresh will not be added to the sync queue.");
                    return;
                }

                // Called from the menu item or the sync update timer.
                string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, topicGuid, CommandErrors.SPOperation.RefreshMapPart);

                // Only one refresh per topic can be queued at a time; the qualified key holds the
                // map, the topic and the operation, so an update command for the same topic does
                // not block a refresh.
                if (ContainsKey(qualifiedKey))
                {
                    Logging.Log("Topic " + topicTitle + " is already in the sync queue.");
                    return;
                }

                Logging.Log("Creating bump sync");
                string parentReporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
                MapPartSynchronizer synchronizer = new MapPartSynchronizer(mapIdentifier, topicGuid, qualifiedKey, topicTitle, 
                    parentReporterKeyPath, ref _errors);

                if (syncFinishedHandler != null)
                {
                    // The addtional handler for the refresh of chronometric topics.
                    synchronizer.ExecutionFinished += syncFinishedHandler;
                }

                Logging.Log("Adding " + synchronizer.Key + " to command queue");

                // Map synchronization states:
                //  1.  Map is transacting.  Refresh calls just update the variation.  The reason is to save the user time (fwiw, the map part refresh does not happen since the spli view control doesn't exist.
                //      item update is in the transaction and checks to see if the guid is null before processing the update.
                //  2.  The map is not transacting but the refresh is still finishing up the last refresh - this is on lables Waiting for the time being.
                //  3.  The map is not transacting and the map has not refreshed or is in the process of refreshing - the variation is Refreshing or Error.

                // Add to the refresh queue so we can update variation map - updating not transacting refreshing might be a problem.
                if (TransactionManager.Instance.HasStartedTransaction(mapIdentifier))
                {
                    // Refresh and var update as part of the transaction.
                    TopicVariation.SetVariation(mapIdentifier, topicGuid, MMUtils.SPMapPartVariation.Waiting, true);
                }

                // Reset the children executing flag prior to adding this to the queue - it's supposed to be one or zero children executing at a time.
                // The reason for this is because the transaction manager sends queued commanmds as a group.  This should be (and is) one transaction manager update per synchronizer.
                // Because the transaction manager recordset is fed from the synchronizer, and there could be non-synchronizer updates in the record set, there could be
                // multiple synchronizers in the queue.  This creates the problem of commands not executing - however serially executing the synchronizers will make this
                // manageable.
                if (_commands.Count == 0)
                {
                    _childrenExecuting = false;
                }

                if (addToCommandQueue(synchronizer))
                {
                    executeQueueCommands();
                }
            }
            catch (Exception ex)
            {
                // Any failure while queuing is shown to the user and the topic is marked Error, so
                // the variation does not stay at Waiting.
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_RefreshingMapPart, topicTitle) + "  " + ex.Message);
                TopicVariation.SetVariation(mapIdentifier, topicGuid, MMUtils.SPMapPartVariation.Error, true);
            }
        }
        // Adding to Update queue (called by logging manager when it sees a sp topic updated
        public void AddUpdateToQueue(Topic aTopic, BidirectionalTopicData trackingData)
        {
            AddUpdateToQueue(
                MMUtils.GetMapIdentifierFromTopic(aTopic), 
                aTopic.Guid,
                MMTopic.GetTopicTitle(aTopic), 
                trackingData);
        }
        public void AddUpdateToQueue(string mapIdentifier, string topicGuid, string topicName, BidirectionalTopicData trackingData)
        {
            string queueTopicKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, topicGuid, CommandErrors.SPOperation.UpdateItem);
            Utils.DebugWriteLine("Adding topic " + queueTopicKey + " to updatequeue");

            // A second update for an item already queued is not added again; at most one waiting
            // entry per item is kept, and it is queued when the current command is removed.
            if (ContainsKey(queueTopicKey))
            {
                // Someone could have changed the item again while we were updating - put it on
                // the waiting list to update immediately after the initial update finishes.
                // That way if there a lot of consecutive changes only one extra update will be done.
                addToUpdateWaitingList(mapIdentifier, topicGuid, topicName, trackingData);
                return;
            }

            SPItemUpdater itemUpdater = new SPItemUpdater(
                mapIdentifier, topicGuid, queueTopicKey, topicName, null, SPItemUpdater.ExecutionMode.Update, null, trackingData);

            if (addToCommandQueue(itemUpdater))
            {
                executeQueueCommands();
            }
        }
        public void AddRefreshToQueue(Topic aTopic)
        {
            // When you get here the command is as unique as it can be.

            string queueTopicKey = MMTopic.CreateQualifiedTopicKey(
                MMUtils.GetMapIdentifierFromTopic(aTopic), aTopic.Guid, CommandErrors
                    .SPOperation.RefreshMapPart);
            Utils.DebugWriteLine("Adding topic " + queueTopicKey + " to refreshqueue");

            Logging.Log("Creating topic updater");
            // Topics that are not synchronized are skipped without queuing anything and without an
            // error.
            if (MMTopic.IsSynchronizedTopic(aTopic))
            {
                // Call this to do the initial add to the singleton pattern list.
                // Logging Manager will manage the list adds after the topic is synchronized.  This only happens once.
                MMUtils.AddSpListsToRefreshSchemaList(aTopic);

                TopicUpdater tUpdater = new TopicUpdater(aTopic, ref _errors);
                if (addToCommandQueue(tUpdater))
                {
                    executeQueueCommands();
                }
            }
            else
            {
                Utils.DebugWriteLine("aTopic is not a synchronized topic");
            }
        }
        public void Start()
        {
            if (_isExecuting)
            {
                return;
            }
            executeQueueCommands();
        }
        public void RemoveFromSync(Topic aTopic)
        {
            // Both the refresh and the update command for the topic are removed, because they use
            // different qualified keys.
            string prefix = MMTopic.CreateQualifiedTopicKey(aTopic, CommandErrors.SPOperation.RefreshMapPart);
            RemoveFromSync(prefix);
            prefix = MMTopic.CreateQualifiedTopicKey(aTopic, CommandErrors.SPOperation.UpdateItem);
            RemoveFromSync(prefix);
        }
        public void RemoveFromSync(string topicKey)
        {
            try
            {
                if (ContainsKey(topicKey))
                {
                    // Cancel and dispose are each wrapped so that a throwing command still gets
                    // removed from the queue.
                    cancelCommand(_commands[topicKey]);
                    disposeCommand(_commands[topicKey]);
                    removeCommand(topicKey);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error removing BUMP from sync list.");
            }
        }
        // Stops the queue executing by cancelling and removing the queued commands.
        public void CancelAll()
        {
            try
            {
                // Always takes the first key because removeCommand shrinks the collection each
                // pass; the counter only bounds the loop to the starting count, so removeCommand
                // must remove exactly one entry per call.
                for (int i = _commands.Count; i > 0; --i)
                {
                    string key = _commands.Keys.ElementAt(0);
                    ISPCommand command = _commands[key];

                    command?.Cancel();
                    command?.Dispose();
                    // removeCommand also runs checkWaitinglist, which can add waiting updates back
                    // to the queue while this loop is cancelling; the counter stops the loop after
                    // the original number of passes even if new commands arrive.
                    removeCommand(key);
                }

                MMUtils.SaveXMLLog();
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error cancelling all sync commands.");
            }
        }
        private void cancelCommand(ISPCommand spCommand)
        {
            try
            {
                spCommand?.Cancel();
            }
            catch
            {
            }
        }
        private void disposeCommand(ISPCommand spCommand)
        {
            try
            {
                spCommand?.Dispose();
            }
            catch
            {
            }
        }
        public void CancelMapCommands(string mapIdentifier)
        {
            // If we do cancel map syncjob commands, we MUST also cancel the busy item command for the map and
            // any waiting list commands since the periodic refresh will no longer check the map for updates.
            try
            {
                // The update waiting list is cleared and periodic refresh stopped before the
                // queued commands are dropped; otherwise a waiting item or a timer tick could
                // queue new commands for the map again.
                removeMapPartsFromWaitingList(mapIdentifier);
                RemoveFromPeriodicRefresh(mapIdentifier);

                if (_commands != null &&
                    _commands.Count > 0)
                {
                    // The keys are gathered first and removed afterwards, because removing from
                    // the collection while enumerating it would throw.
                    List<string> qualifiedKeys = new List<string>();         // don't modify command queue while enumerating it.

                    foreach (string qualifiedKey in _commands.Keys)
                    {
                        string guidOfMap = string.Empty;
                        string topicGuid = string.Empty;
                        CommandErrors.SPOperation operation = CommandErrors.SPOperation.Unknown;
                        MMHelpers.MMTopic.ParseQualifiedTopicKey(qualifiedKey, out guidOfMap, out topicGuid, out operation);
                        // Both sides are trimmed, so identifiers that differ only by surrounding
                        // whitespace count as the same map.
                        if (guidOfMap.Trim() == mapIdentifier.Trim())
                        {
                            qualifiedKeys.Add(qualifiedKey);
                        }
                    }

                    foreach (string qKey in qualifiedKeys)
                    {
                        // Unlike RemoveFromSync, this disposes without cancelling, and an
                        // exception here ends the loop with the remaining commands left in the
                        // queue.
                        _commands[qKey].Dispose();
                        removeCommand(qKey);
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error cancelling map refresh for " + mapIdentifier);
            }
        }
        // Schedules a delayed refresh of an open map; a repeated call restarts the delay.
        public void RefreshMapDelayed(string mapIdentifier)
        {
            _delayedRefreshTimers.AddOrUpdate(mapIdentifier,
                (key) => // adder for no key
                {
                    // New timers start with their Tag set to the map identifier; the updater below
                    // restarts only while the Tag is still set, so a timer already fired or
                    // removed is never revived.
                    var timer = new Timer { Interval = c_delayedRefreshInterval, Tag = key };
                    timer.Tick += (obj, args) =>
                    {
                        var t = obj as Timer;
                        var mapId = t?.Tag.ToString();

                        if (!string.IsNullOrEmpty(mapId))
                        {
                            // TryRemove guards against a timer that RemoveDelayedMapRefresh or a
                            // second tick has already taken out of the dictionary, so the map is
                            // refreshed at most once per scheduled delay.
                            if (_delayedRefreshTimers.TryRemove(mapId, out t))
                            {
                                // The Tag is cleared before disposal so that an AddOrUpdate racing
                                // with this tick sees a null Tag and does not restart a disposed
                                // timer.
                                t.Tag = null;
                                t.Dispose();
                                // skipBusy is false here, so map parts on the busy list are
                                // refreshed anyway rather than parked on the waiting list.
                                RefreshMap(mapId, skipBusy: false);
                                Start(); // run the command queue manager manually, just in case
                            }
                        }
                    };
                    timer.Start();
                    return timer;
                },
                (key, value) => // updater for existing key
                {
                    // A repeated call stops and restarts the same timer, which pushes the refresh
                    // back a full interval; a steady stream of calls keeps the refresh from
                    // running until they pause.
                    value.Stop();
                    if (value.Tag != null)
                    {
                        value.Start();
                    }
                    return value;
                });
        }
        public void RemoveDelayedMapRefresh(string mapIdentifier)
        {
            // The timer is removed from the dictionary before it is disposed, so a tick that is
            // already pending finds nothing in TryRemove and does not refresh.
            if (!string.IsNullOrEmpty(mapIdentifier) && _delayedRefreshTimers.TryRemove(mapIdentifier, out var timer))
            {
                timer.Dispose();
                timer.Tag = null;
            }
        }
        public bool IsMapRefreshDelayed(string mapIdentifier)
        {
            return !string.IsNullOrEmpty(mapIdentifier) && _delayedRefreshTimers.ContainsKey(mapIdentifier);
        }

        public void RefreshMap(string mapIdentifier, bool skipBusy,
            List<string> siteUrls = null, bool includeStandaloneMapParts = true)
        {
            Document map = null;
            try
            {
                reportRefreshActivity("Getting map for guid '" + mapIdentifier + "'.");
                map = MMUtils.GetMap(mapIdentifier);
                // A null map is treated as closed, and its periodic refresh state is removed so
                // the timer stops firing for it.
                if (map == null)
                {
                    // Map is closed.
                    RemoveFromPeriodicRefresh(mapIdentifier);
                    return;
                }
                RefreshMap(map, skipBusy, siteUrls, includeStandaloneMapParts);
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_PeriodicMapRefresh, ex.Message));
            }
            finally
            {
                // The COM reference is released in finally, on both the success path and the error
                // path.
                ComUtilities.Release(map);
            }
        }
        public void RefreshMap(Document map, bool skipBusy,
            List<string> siteUrls = null, bool includeStandaloneMapParts = true)
        {
            if (map != null)
            {
                try
                {
                    string mapIdentifier = MMUtils.GetMapIdentifier(map);
                    reportRefreshActivity("Getting SPAI Map Part guids for map: '" + mapIdentifier + "'.");
                    List<Topic> mapPartTopics = MMUtils.GetSPTopics(map, MMUtils.MapSpTopicType.MapPart);
                    reportRefreshActivity(string.Format("SPAI map part count for the map is {0}", mapPartTopics.Count));

                    // Standalone topics are handled before the map parts, so their busy and
                    // waiting-list choices are made first.
                    if (includeStandaloneMapParts)
                    {
                        // Call the refresh function that controls busy and waiting list manage functions.
                        refreshStandAloneTopics(map, skipBusy, siteUrls);
                    }
                    refreshMapParts(map, mapPartTopics, skipBusy, siteUrls);
                }
                catch (Exception ex)
                {
                    UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_PeriodicMapRefresh, ex.Message));
                }
            }
        }
        private void refreshMapParts(Document map, List<Topic> mapPartTopics, bool skipBusy,
            List<string> siteUrls)
        {
            // The refresh manager has already run a check for busy/nonbusy topics - busy topics are already on the wating list, so we can just
            // run refreshmappart function - either the topic will be added to the waiting list or it will be refreshed.
            try
            {
                bool doOperation = false;
                foreach (Topic mapPartTopic in mapPartTopics)
                {
                    // A null siteUrls means refresh everything; a list limits the refresh to map
                    // parts that use one of those sites.
                    if (siteUrls == null)
                    {
                        doOperation = true;
                    }
                    else
                    {
                        doOperation = MMTopic.MapPartUsesSiteUrls(mapPartTopic, siteUrls);
                    }

                    if (doOperation)
                    {
                        RefreshMapPart(mapPartTopic, skipBusy);
                    }
                    // Each topic is released whether or not it was refreshed; the list holds COM
                    // references that only this loop frees.
                    ComUtilities.Release(mapPartTopic);
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_PeriodicMapRefresh, ex.Message));
            }
        }
        private void refreshStandAloneTopics(Document map, bool skipBusy, List<string> siteUrls)
        {
            try
            {
                string mapIdentifier = MMUtils.GetMapIdentifier(map);
                List<Topic> notBusyTopics = new List<Topic>();
                List<Topic> busyTopics = new List<Topic>();

                bool proceedWithRefresh;
                foreach (Topic topic in MMUtils.GetSPTopics(map, MMUtils.MapSpTopicType.Standalone))
                {
                    proceedWithRefresh = false;
                    if (siteUrls == null)
                    {
                        proceedWithRefresh = true;
                    }
                    else
                    {
                        proceedWithRefresh = MMTopic.MapPartUsesSiteUrls(topic, siteUrls);
                    }

                    if (proceedWithRefresh)
                    {
                        string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, topic.Guid, CommandErrors.SPOperation.RefreshMapPart);
                        // A topic counts as busy only when periodic refresh is on and the caller
                        // asked to skip busy parts; in every other case it is refreshed now.
                        if (Properties.Settings.Default.PeriodicRefreshEnabled &&
                            skipBusy && isMapPartBusy(qualifiedKey))
                        {
                            busyTopics.Add(topic);
                        }
                        else
                        {
                            notBusyTopics.Add(topic);
                        }

                        // Call this to do the initial add to the singleton pattern list.
                        // Logging Manager will manage the list adds after the topic is synchronized.  This only happens once.
                        MMUtils.AddSpListsToRefreshSchemaList(topic);
                    }
                }
                // The refresh manager has already run a check for busy/nonbusy topics - queue the busy topics before the notbusy topic refresh is added to the refresh queue.
                // To avoid conflicts, make sure the topics are in proper heirarchy order.
                foreach (Topic busyTopic in MMUtils.SortTopicsForRefreshing(busyTopics))
                {
                    try
                    {
                        // busytopic will be in sortorder for execution.  therefore, the queue will be in the right order.
                        string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, busyTopic.Guid, CommandErrors.SPOperation.RefreshMapPart);
                        reportRefreshActivity("Map Part is busy.  Adding to waiting list Qualified key = '" + qualifiedKey + "'.");
                        addToRefreshWaitingList(qualifiedKey);
                    }
                    finally
                    {
                        ComUtilities.Release(busyTopic);
                    }
                }

                // Moved but it should function the same - hits map part updates after waitinglist updates.
                foreach (Topic notBusyTopic in MMUtils.SortTopicsForRefreshing(notBusyTopics))
                {
                    try
                    {
                        string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, notBusyTopic.Guid, CommandErrors.SPOperation.RefreshMapPart);
                        reportRefreshActivity("Map Part is NOT busy.  Adding to sync queue.  Qualified key = '" + qualifiedKey + "'.");
                        Instance.RefreshTopic(notBusyTopic);
                    }
                    finally
                    {
                        ComUtilities.Release(notBusyTopic);
                    }
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_PeriodicMapRefresh, ex.Message));
            }
        }
        public void RefreshStandAloneTopics(Document map, bool skipBusy, string editUrl)
        {
            try
            {
                string mapIdentifier = MMUtils.GetMapIdentifier(map);
                List<Topic> notBusyTopics = new List<Topic>();
                List<Topic> busyTopics = new List<Topic>();

                foreach (Topic topic in MMUtils.GetSPTopics(map, MMUtils.MapSpTopicType.Standalone))
                {
                    string editUrlTopic = MMTopic.GetTopicAttrVal(topic, MMTopic.TopicAttrs.ItemEditUrl);
                    // Matches on prefix: a topic is picked when the given edit URL starts with
                    // that topic's stored edit URL. Topics that do not match are released right
                    // away, and the matching ones are released in the loops below.
                    if (editUrl.StartsWith(editUrlTopic))
                    {
                        string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, topic.Guid, CommandErrors.SPOperation.RefreshMapPart);
                        if (Properties.Settings.Default.PeriodicRefreshEnabled &&
                            skipBusy && isMapPartBusy(qualifiedKey))
                        {
                            busyTopics.Add(topic);
                        }
                        else
                        {
                            notBusyTopics.Add(topic);
                        }
                    }
                    else
                    {
                        ComUtilities.Release(topic);
                    }
                }
                // The refresh manager has already run a check for busy/nonbusy topics - queue the busy topics before the notbusy topic refresh is added to the refresh queue.
                // To avoid conflicts, make sure the topics are in proper heirarchy order.
                foreach (Topic busyTopic in MMUtils.SortTopicsForRefreshing(busyTopics))
                {
                    try
                    {
                        // busytopic will be in sortorder for execution.  therefore, the queue will be in the right order.
                        string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, busyTopic.Guid, CommandErrors.SPOperation.RefreshMapPart);
                        reportRefreshActivity("Map Part is busy.  Adding to waiting list Qualified key = '" + qualifiedKey + "'.");
                        addToRefreshWaitingList(qualifiedKey);
                    }
                    finally
                    {
                        ComUtilities.Release(busyTopic);
                    }
                }

                // Moved but it should function the same - hits map part updates after waitinglist updates.
                foreach (Topic notBusyTopic in MMUtils.SortTopicsForRefreshing(notBusyTopics))
                {
                    try
                    {
                        string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, notBusyTopic.Guid, CommandErrors.SPOperation.RefreshMapPart);
                        reportRefreshActivity("Map Part is NOT busy.  Adding to sync queue.  Qualified key = '" + qualifiedKey + "'.");
                        Instance.RefreshTopic(notBusyTopic);
                    }
                    finally
                    {
                        ComUtilities.Release(notBusyTopic);
                    }
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_PeriodicMapRefresh, ex.Message));
            }
        }

        /// <summary>
        /// This method assumes the refresh schedule is enabled.  Other parts of the add-in should check to see if the
        /// periodic refresh schedule is enabled before calling this method.  Manual refreshes of SPAI map parts should always call that method -
        /// refreshing this map part irrespective of the isbusy state is the intent (vs. the periodic refresh?  yes.
        /// </summary>
        /// <param name="aMapPart"></param>
        /// <param name="skipBusy"></param>
        public void RefreshMapPart(Topic aMapPart, bool skipBusy)
        {
            Document map = aMapPart.Document;
            try
            {
                string topicGuid = aMapPart.Guid;
                refreshMapPart(map, topicGuid, skipBusy);
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_RefreshingMapPart, ex.Message));
            }
            finally
            {
                ComUtilities.Release(map);
            }
        }
        private void refreshMapPart(Document map, string topicGuid, bool skipBusy)
        {
            // This is a forced refresh - the only time periodic refresh is disabled.  So there is no need to check for that.
            string mapIdentifier = MMUtils.GetMapIdentifier(map);
            string qualifiedKey = MMTopic.CreateQualifiedTopicKey(mapIdentifier, topicGuid,
                CommandErrors.SPOperation.RefreshMapPart);
            // Busy parts are parked on the waiting list only while periodic refresh is enabled;
            // with it disabled, the refresh is always queued right away.
            if (Properties.Settings.Default.PeriodicRefreshEnabled && skipBusy && isMapPartBusy(qualifiedKey))
            {
                reportRefreshActivity("Map Part is busy.  Adding to waiting list Qualified key = '" + qualifiedKey + "'.");
                addToRefreshWaitingList(qualifiedKey);
            }
            else
            {
                reportRefreshActivity("Map Part is NOT busy.  Adding to sync queue.  Qualified key = '" + qualifiedKey + "'.");
                string topicTitle = MMTopic.GetTopicTitle(mapIdentifier, topicGuid);
                AddSyncToQueue(mapIdentifier, topicGuid, topicTitle);
            }
        }
        public void RefreshTopic(Topic spLinkedTopic)
        {
            // This might not work since the spItemURL could still be here.
            AddRefreshToQueue(spLinkedTopic);
        }
        #endregion // public methods

        #region private methods

        // Command queue events
        protected override bool startExecution()
        {
            return true;
        }
        /// <summary>
        /// Every command left in the queue is disposed and the queue cleared at the end of a run,
        /// so commands must not be reused after this point.
        /// </summary>
        protected override void endExecution(CommandResult result)
        {
            // For each command, reset the topic variation if it completed without errors, then dispose it.
            foreach (ISPCommand spCommand in _commands.Values)
            {
                // Only commands with no errors that were neither cancelled nor failed get their
                // topic variation set back to Normal; the others keep the Waiting or Error
                // variation.
                if ((spCommand.Errors == null || spCommand.Errors.Count == 0))
                {
                    if (!spCommand.Cancelled && !spCommand.Failed)
                    {
                        resetTopic(spCommand.Key);
                    }
                }
                spCommand.Dispose();
            }
            // The base end-of-run handling runs before the queue is cleared, so it still sees the
            // finished commands.
            base.endExecution(result);

            _commands.Clear();
        }
        private void resetTopic(string qualifiedID)
        {
            Topic topic = null;
            try
            {
                string mapGuid = string.Empty;
                string topicGuid = string.Empty;
                CommandErrors.SPOperation operation = CommandErrors.SPOperation.Unknown;
                MMTopic.ParseQualifiedTopicKey(qualifiedID, out mapGuid, out topicGuid, out operation);

                topic = MMUtils.FindTopicByGuid(mapGuid, topicGuid);
                TopicVariation.SetVariation(topic, MMUtils.SPMapPartVariation.Normal);
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error resetting topic");
            }
            finally
            {
                ComUtilities.Release(topic);
            }
        }
        /// <summary>
        /// Every removal also re-checks the update waiting list, so an update deferred while the
        /// same item was being updated is queued as soon as the earlier command leaves.
        /// </summary>
        protected override void removeCommand(string commandKey)
        {
            Utils.DebugWriteLine("ITUP : Remove Command " + commandKey);
            base.removeCommand(commandKey);
            checkWaitinglist();
        }

        /// <summary>
        /// The instance is created lazily on first use and is not locked; dispose sets it back to
        /// null, so the next Instance call builds a new manager.
        /// </summary>
        private static SyncManager getInstance()
        {
            if (_singleInstance == null)
            {
                _singleInstance = new SyncManager();
            }
            return _singleInstance;
        }

        /// <summary>
        /// Adds the command to the command waiting list.
        /// </summary>
        /// <param name="mapIdentifier"></param>
        /// <param name="topicGuid"></param>
        /// <param name="topicName"></param>
        /// <param name="trackingData"></param>
        private void addToUpdateWaitingList(string mapIdentifier, string topicGuid, string topicName, BidirectionalTopicData trackingData)
        {
            lock (_waitingListLocker)
            {
                string qualifiedID = MMHelpers.MMTopic.CreateQualifiedTopicKey(mapIdentifier, topicGuid, CommandErrors.SPOperation.UpdateItem);
                ItemToUpdate itemToUpdate;
                // If the item is already waiting, the first tracking data stays and the newer data
                // is dropped.
                if (!_updateWaitingList.TryGetValue(qualifiedID, out itemToUpdate))
                {
                    Utils.DebugWriteLine("Adding " + qualifiedID + " to Waiting List");
                    var itemToWait = new ItemToUpdate(mapIdentifier, topicGuid, topicName, trackingData);
                    _updateWaitingList.Add(qualifiedID, itemToWait);
                }
                else
                {
                    Utils.DebugWriteLine("Item is already on Waiting List.");
                }
            }
        }
        private void removeMapPartsFromWaitingList(string mapIdentifier)
        {
            if (_updateWaitingList != null &&
                _updateWaitingList.Count > 0)
            {
                // Loops backward so that RemoveAt does not shift entries that have not been
                // checked yet.
                for (int i = _updateWaitingList.Count - 1; i >= 0; i--)
                {
                    if (_updateWaitingList.Values[i].MapIdentifier == mapIdentifier)
                    {
                        _updateWaitingList.RemoveAt(i);
                    }
                }
            }
        }
        /// <summary>
        /// Returns true if there were items in the waitinglist and commands where possibly added to the command queue.
        /// It doesn't actually tell if commands were added nor does it start to execute the queue.
        /// This should only get called when the queue is not executing. (_commands.Count = 0 ??)
        /// </summary>
        /// <returns></returns>
        private bool checkWaitinglist()
        {
            bool executeQueue = false;
            lock (_waitingListLocker)
            {
                Utils.DebugWriteLine("CHECKING Waiting List.");
                List<string> ids = new List<string>();
                // AddUpdateToQueue can call ContainsKey again inside this loop. The IDs that were
                // queued are removed only after the loop, because the list cannot be changed while
                // it is being enumerated.
                foreach (string id in _updateWaitingList.Keys)
                {
                    // If the waiting item is not already in the queue, add it.
                    if (!ContainsKey(id))
                    {
                        Utils.DebugWriteLine("ITUP Existing command queue does not contain '" + id + "'.  Adding Item.");
                        ItemToUpdate waitingItemToUpdate = _updateWaitingList[id];
                        // Key value is always null when updating from the restore/open code.  Just call the update method.
                        Utils.DebugWriteLine("ITUP Adding " + id + " to update queue.");
                        AddUpdateToQueue(waitingItemToUpdate.MapIdentifier, waitingItemToUpdate.TopicGuid, waitingItemToUpdate.TopicName,
                            waitingItemToUpdate.TrackingData);
                        ids.Add(id);
                        executeQueue = true;
                    }
                    else
                    {
                        Utils.DebugWriteLine("Existing command queue contains '" + id + "'.  Not adding it.");
                    }
                }
                foreach (string qualifiedID in ids)
                {
                    _updateWaitingList.Remove(qualifiedID);
                }
            }
            return executeQueue;
        }

        private void createBusyCheckTimer()
        {
            reportRefreshActivity("Creating BusyCheck Timer");
            _isBusyTimer = new Timer();
            _isBusyTimer.Interval = Properties.Settings.Default.PeriodicRefreshIsBusyInterval;
            _isBusyTimer.Tick += new EventHandler(_busyCheckTimer_Tick);
            _isBusyTimer.Enabled = false;
            reportRefreshActivity("BusyCheck Timer created.");
        }
        private void createWaitingListTimer()
        {
            reportRefreshActivity("Creating Refresh WaitingList Timer");
            _waitingListTimer = new Timer();
            _waitingListTimer.Interval = Properties.Settings.Default.PeriodicRefreshWaitingListInterval;
            _waitingListTimer.Tick += new EventHandler(_refreshWaitingListTimer_Tick);
            _waitingListTimer.Enabled = false;
            reportRefreshActivity("Refresh WaitingList Timer Created.");
        }
        #endregion // private methods

        #region Periodic Refresh Public Methods
        /// <summary>
        /// dispose also clears the singleton. The lists are set to null after that, so every public
        /// periodic-refresh method must check _refreshEnabled before touching them.
        /// </summary>
        public void DisablePeriodicRefresh()
        {
            dispose();

            _periodicRefreshTimers = null;
            _isBusyTimer = null;
            _waitingListTimer = null;
            _busySPAIMapParts = null;
            _refreshWaitingList = null;

            _refreshEnabled = false;
        }
        public bool InitializePeriodicRefresh()
        {
            bool success = true;
            try
            {
                // The timers and lists are built only when the setting is on. When it is off,
                // _refreshEnabled stays false, and every periodic method returns early.
                _refreshEnabled = Properties.Settings.Default.PeriodicRefreshEnabled;
                if (_refreshEnabled)
                {
                    _periodicRefreshTimers = new SortedList<string, Timer>();
                    _busySPAIMapParts = new SortedList<string, DateTime>();
                    _refreshWaitingList = new List<string>();
                    createBusyCheckTimer();
                    createWaitingListTimer();
                    AddOpenMapsToPeriodicRefresh();
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logging.LogException(ex, "Error initializing periodic refresh.");
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_Initialization, Utils.GetAppName(), string.Empty));
            }
            return success;
        }

        public void AddToPeriodicRefresh(string mapIdentifier)
        {
            createRefreshTimer(mapIdentifier);
        }
        public void RemoveFromWaitingList(string topicKey)
        {
            if (!_refreshEnabled)
            {
                return;
            }
            reportRefreshActivity("Removing item from Waiting list.  Key = " + topicKey);
            if (_refreshWaitingList.Contains(topicKey))
            {
                _refreshWaitingList.Remove(topicKey);
            }

            updateWaitingListTimerState();
        }
        public void RemoveFromPeriodicRefresh(string mapIdentifier)
        {
            if (!_refreshEnabled)
            {
                return;
            }
            RemoveMapItemsFromBusyList(mapIdentifier);
            RemoveMapItemsFromWaitingList(mapIdentifier);
            RemoveRefreshTimer(mapIdentifier);
        }
        public void RemoveMapItemsFromBusyList(string mapIdentifier)
        {
            try
            {
                if (!_refreshEnabled)
                {
                    return;
                }
                // Remove the id from the busy list.  The isbuy timer could still be running when we remove this, so we have to 
                // iterate the timer list and locate items with the marked map - there shouldn't be too many of these in the busy queue.
                reportRefreshActivity("Removing all map items from from Busy list for map = " + mapIdentifier);
                // The keys are copied because the busy timer can change the list while this runs,
                // and removing entries while enumerating the live collection would throw.
                List<string> busyItemIds = new List<string>(_busySPAIMapParts.Keys);
                string guidOfMap = string.Empty;
                string topicGuid = string.Empty;
                CommandErrors.SPOperation operation = CommandErrors.SPOperation.Unknown;

                if (busyItemIds != null)
                {
                    foreach (string qualifiedKey in busyItemIds)
                    {
                        MMHelpers.MMTopic.ParseQualifiedTopicKey(qualifiedKey, out guidOfMap, out topicGuid, out operation);
                        if (mapIdentifier == guidOfMap)
                        {
                            _busySPAIMapParts.Remove(qualifiedKey);
                        }
                    }
                }

                updateIsBusyTimerState();
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error removing map items from busy list for map guid - '" + mapIdentifier + "'.");
            }
        }
        public void RemoveMapItemsFromWaitingList(string mapIdentifier)
        {
            try
            {
                if (!_refreshEnabled)
                {
                    return;
                }
                reportRefreshActivity("Removing all map items from from Waiting list for map Guid = " + mapIdentifier);
                // Loops backward so removals do not skip entries. Remove(value) takes out the
                // first match, and that is this entry because the list holds no duplicates.
                for (int i = _refreshWaitingList.Count - 1; i > -1; i--)
                {
                    string guidOfMap = string.Empty;
                    string topicGuid = string.Empty;
                    CommandErrors.SPOperation operation = CommandErrors.SPOperation.Unknown;
                    MMHelpers.MMTopic.ParseQualifiedTopicKey(_refreshWaitingList[i], out guidOfMap, out topicGuid, out operation);
                    if (mapIdentifier == guidOfMap)
                    {
                        _refreshWaitingList.Remove(_refreshWaitingList[i]);
                    }
                }

                updateWaitingListTimerState();
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error removing map items from waiting list for map guid - '" + mapIdentifier + "'.");
            }
        }
        public void RemoveRefreshTimer(string mapIdentifier)
        {
            if (!_refreshEnabled)
            {
                return;
            }
            if (_periodicRefreshTimers.ContainsKey(mapIdentifier))
            {
                _periodicRefreshTimers[mapIdentifier].Stop();
                _periodicRefreshTimers[mapIdentifier].Enabled = false;
                _periodicRefreshTimers.Remove(mapIdentifier);
            }
        }
        public void RemoveFromBusyList(string topicKey)
        {
            if (!_refreshEnabled)
            {
                return;
            }
            reportRefreshActivity("Removing item from busy list.  Key = '" + topicKey + "',");
            if (_busySPAIMapParts.ContainsKey(topicKey))
            {
                _busySPAIMapParts.Remove(topicKey);
            }

            updateIsBusyTimerState();
        }
        public void AddParentToBusyList(Topic aTopic)
        {
            if (!_refreshEnabled)
            {
                return;
            }
            Topic mapPartTopic = null;
            try
            {
                // Topics whose event handling is disabled do not mark their map part busy.
                if (!MMAppContext.Instance.EventHandlers.IsTopicEnabled(aTopic.Guid))
                {
                    return;
                }

                // Get the SPAI Map Part parent.

                mapPartTopic = MMUtils.GetParentSPAIMapPart(aTopic);

                if (mapPartTopic != null)
                {
                    reportRefreshActivity("Adding SPAI map part to busy list .  Map Part name = '" + mapPartTopic + "'.");
                    // The busy key uses the RefreshMapPart operation, the same operation that
                    // isMapPartBusy is checked with.
                    addToBusyList(MMTopic.CreateQualifiedTopicKey(mapPartTopic, CommandErrors.SPOperation.RefreshMapPart));
                }
            }
            finally
            {
                ComUtilities.Release(mapPartTopic);
            }
        }
        public void AddOpenMapsToPeriodicRefresh()
        {
            if (!_refreshEnabled)
            {
                return;
            }
            // Add to the periodic Refresh Timer Dictionary.
            foreach (Document map in MMAppContext.Instance.MMApp.AllDocuments)
            {
                try
                {
                    AddToPeriodicRefresh(MMUtils.GetMapIdentifier(map));
                }
                finally
                {
                    ComUtilities.Release(map);
                }
            }
        }
        #endregion // Periodic Refresh Public Methods

        #region Periodic Refresh Event Handlers
        private void refreshTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                reportRefreshActivity("MAP REFRESH TIMER TICK.");
                // The Tag holds the map identifier that createRefreshTimer set when it built this
                // timer.
                string mapIdentifier = (sender as Timer).Tag.ToString();

                // Remove items from the waiting list - they will get refreshed (if needed) when refreshmap is called since they will become unbusy when removed from the list.
                RemoveMapItemsFromWaitingList(mapIdentifier);
                reportRefreshActivity("Refresh Timer tick for map GUID '" + mapIdentifier + ",.  Calling map refresh.");
                RefreshMap(mapIdentifier, true);
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_PeriodicMapRefresh, ex.Message));
            }
        }
        private void addToRefreshWaitingList(string qualifiedTopicGuid)
        {
            reportRefreshActivity("Adding topic to refresh waiting list.  qualifiedKey = '" + qualifiedTopicGuid + "'.");
            if (!_refreshWaitingList.Contains(qualifiedTopicGuid))
            {
                _refreshWaitingList.Add(qualifiedTopicGuid);
            }

            updateWaitingListTimerState();
        }
        private void _busyCheckTimer_Tick(object sender, EventArgs e)
        {
            reportRefreshActivity("BUSY TIMER TICK");
            removeIdleTopics();
        }
        private bool isMapPartBusy(string qualifiedTopicKey)
        {
            return _busySPAIMapParts != null && _busySPAIMapParts.ContainsKey(qualifiedTopicKey);
        }
        private void removeIdleTopics()
        {
            reportRefreshActivity("Updating Busy List - Seeing which items are no longer busy.");
            // Check the times to see if busy types are idle.
            if (_busySPAIMapParts != null &&
                _busySPAIMapParts.Count > 0)
            {
                for (int i = _busySPAIMapParts.Count - 1; i > -1; i--)
                {
                    string id = _busySPAIMapParts.Keys[i];
                    DateTime lastUpdate = _busySPAIMapParts[id];
                    // A part is idle once more than PeriodicRefreshNotBusyIdleTime milliseconds
                    // have passed since its last edit; for example, with a setting of 5000 an edit
                    // made 6 seconds ago drops the part.
                    if (DateTime.Now.Subtract(lastUpdate).TotalMilliseconds > Convert.ToDouble(Properties.Settings.Default.PeriodicRefreshNotBusyIdleTime))
                    {
                        reportRefreshActivity("Item no longer busy.  Key = " + id);
                        _busySPAIMapParts.Remove(id);
                    }
                }
            }
            updateIsBusyTimerState();
        }
        /// <summary>
        /// The busy timer runs only while some part is marked busy, so no ticks fire while the list
        /// is empty.
        /// </summary>
        private void updateIsBusyTimerState()
        {
            if (_busySPAIMapParts.Count > 0)
            {
                if (_isBusyTimer.Enabled == false)
                {
                    reportRefreshActivity("Starting busy timer");
                    _isBusyTimer.Enabled = true;
                    _isBusyTimer.Start();
                }
            }
            else
            {
                reportRefreshActivity("Stopping busy timer");
                _isBusyTimer.Stop();
                _isBusyTimer.Enabled = false;
            }
        }
        private void updateWaitingListTimerState()
        {
            if (_refreshWaitingList.Count > 0)
            {
                if (_waitingListTimer.Enabled == false)
                {
                    reportRefreshActivity("Starting waiting list timer");
                    _waitingListTimer.Enabled = true;
                    _waitingListTimer.Start();
                }
            }
            else
            {
                reportRefreshActivity("Stopping waiting list timer");
                _waitingListTimer.Stop();
                _waitingListTimer.Enabled = false;
            }
        }
        private void addToBusyList(string qualifiedKey)
        {
            // Remove the topic if it already exists on the list.
            if (_busySPAIMapParts.ContainsKey(qualifiedKey))
            {
                _busySPAIMapParts.Remove(qualifiedKey);
            }
            DateTime busyDate = DateTime.Now;
            _busySPAIMapParts.Add(qualifiedKey, busyDate);

            updateIsBusyTimerState();
        }
        private void _refreshWaitingListTimer_Tick(object sender, EventArgs e)
        {
            reportRefreshActivity("WAITING LIST TIMER TICK");

            // Process any SPAI refreshes that we are waiting for with the waiting list timer.
            List<string> removeItems = new List<string>();
            foreach (string qualifiedKey in _refreshWaitingList)
            {
                reportRefreshActivity("Checking to see if ID '" + qualifiedKey + "' is busy.");
                // Is item busy?
                if (isMapPartBusy(qualifiedKey))
                {
                    // Skip this id.  Don't remove from waiting list.
                    reportRefreshActivity("It is busy.");
                }
                else
                {
                    reportRefreshActivity("It is not busy.");
                    // Refresh the map part.
                    string mapGuid = string.Empty;
                    string topicGuid = string.Empty;
                    CommandErrors.SPOperation operation = CommandErrors.SPOperation.Unknown;
                    MMHelpers.MMTopic.ParseQualifiedTopicKey(qualifiedKey, out mapGuid, out topicGuid, out operation);

                    reportRefreshActivity("Adding to Sync Queue.");
                    string topicTitle = MMTopic.GetTopicTitle(mapGuid, topicGuid);
                    AddSyncToQueue(mapGuid, topicGuid, topicTitle, null);
                    // Parts that are still busy stay on the list and are checked again on the next
                    // tick. Idle parts are collected and removed after the loop, since the list
                    // cannot change while it is being enumerated.
                    removeItems.Add(qualifiedKey);
                }
            }
            // Remove the topics being refreshed (or canceled).
            foreach (string id in removeItems)
            {
                reportRefreshActivity("Removing '" + id + "' from waiting list.");
                if (_refreshWaitingList.Contains(id))
                {
                    _refreshWaitingList.Remove(id);
                }
            }
            updateWaitingListTimerState();
        }
        private void createRefreshTimer(string mapIdentifier)
        {
            reportRefreshActivity("Creating refresh timer for map '" + mapIdentifier + "'.");

            // Create a refresher object and add that to the list, passing in whether the screen updating is enabled so the open map for each can avoid updating the
            // screen if it doesn't need to.
            if (_periodicRefreshTimers.ContainsKey(mapIdentifier))
            {
                reportRefreshActivity("RefreshTimer already exists for '" + mapIdentifier + "'.  Removing the existing timer.");
                // RemoveFromPeriodicRefresh stops the old timer and removes it from the list but
                // does not dispose it.
                RemoveFromPeriodicRefresh(mapIdentifier);
            }

            var mapRefreshTimer = new Timer();
            mapRefreshTimer.Interval = Properties.Settings.Default.PeriodicRefreshInterval;
            reportRefreshActivity("Map Refresh timer interval is '" + mapRefreshTimer.Interval.ToString() + "'.");
            mapRefreshTimer.Tag = mapIdentifier;
            mapRefreshTimer.Tick += new EventHandler(refreshTimer_Tick);
            reportRefreshActivity("Enabling timer for map '" + mapIdentifier + "'.");
            mapRefreshTimer.Enabled = true;
            mapRefreshTimer.Start();

            _periodicRefreshTimers.Add(mapRefreshTimer.Tag.ToString(), mapRefreshTimer);
        }
        private void reportRefreshActivity(string message)
        {
            Utils.DebugWriteLine ("REFRESH:   " + message);
        }
        #endregion // Periodic Refresh Methods
    }
}
