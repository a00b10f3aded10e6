/*
 * Keeps one mind-map topic and one SharePoint list item in step, either reading the item, writing
 * the topic's changed values to it, or creating it. StartAsyncExecution runs synchronously and
 * reads the site URL, list ID and item ID stored on the topic. Only then does the base start
 * CommandExecutionAsync, which finds the list (from the constructor, the cache, or an
 * SPListsRetriever subcommand) and refreshes a dirty schema and views. It then creates, reads or
 * writes the item, and after a write runs a TopicUpdater subcommand that copies the item back into
 * the topic. endExecution turns the recorded error codes into the topic's visual variation, with
 * map events switched off under _key while it does so.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using MMSharePointConnector.Data;
using MMSharePointConnector.ErrorsAndReporting;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;
using MMSharePointConnector.Utilities;
using Elnerex;
using Elnerex.MindManager.Interop;
using O365Comm;
using O365Comm.Connectors;
using O365Comm.REST;

namespace MMSharePointConnector.Commands
{
    /// <summary>
    /// Each instance works on a single topic and always runs asynchronously, because the
    /// constructor sets m_asyncExecution; SPMapCommand supplies the subcommand list, the error
    /// collection and the end-of-command plumbing used below.
    /// </summary>
    internal class SPItemUpdater : SPMapCommand
    {
        /// <summary>
        /// Chooses the SharePoint operation. The constructor also maps it onto _operation, which is
        /// the default operation named in error messages.
        /// </summary>
        internal enum ExecutionMode
        {
            Retreive,
            Update,
            Create
        }

        /// <summary>
        /// Guid of the topic on the map identified by MapIdentifier; getTopicSPProperties uses it
        /// to find the topic and its map.
        /// </summary>
        private string _topicGuid = string.Empty;
        /// <summary>
        /// The item ID taken from the text after the last '}' of the topic's qualified server ID;
        /// it stays empty for topics that are not synchronized.
        /// </summary>
        private string _itemID = string.Empty;
        /// <summary>
        /// Folder path stored on the topic. A blank value is accepted, and the path is only passed
        /// on to TopicUpdater.
        /// </summary>
        private string _folderPath = string.Empty;
        /// <summary>
        /// The item that was read, written or created. It is null until retrieveSPItemAsync or the
        /// write path sets it, and disconnectTwss clears it.
        /// </summary>
        private Item _spItem;
        private ExecutionMode _executionMode;

        // ReSharper disable once SuggestBaseTypeForParameter
        internal SPItemUpdater(
            string mapIdentifier,
            string topicGuid,
            string key,
            string topicName,
            List parentList,
            ExecutionMode executionMode,
            CommandErrors errors,
            BidirectionalTopicData trackingProperties = null)
            : base(mapIdentifier, string.Empty, ref errors)
        {
            _topicGuid = topicGuid;
            _key = key;
            // Site is null when no list is given or when the list's container is not a Site;
            // retrieveListAsync then fetches the site by URL.
            Site = parentList?.Container as Site;
            SPList = parentList;
            _commandName = Utils.StringFormat(Resources.Operation_ItemUpdate, topicName);
            _trackingData = trackingProperties;
            _executionMode = executionMode;
            // With async execution on, endExecution is called before the async part is done and
            // must only record the result at that point.
            m_asyncExecution = true;
            // _operation is the operation reported by the string and BaseConnector overloads of
            // handleAndSaveTopicErrorMessage. The default branch only matters for values cast into
            // the enum that are not among the three named ones.
            switch (_executionMode)
            {
                case ExecutionMode.Retreive:
                    _operation = CommandErrors.SPOperation.RetrieveItem;
                    break;

                case ExecutionMode.Update:
                    _operation = CommandErrors.SPOperation.UpdateItem;
                    break;

                case ExecutionMode.Create:
                    _operation = CommandErrors.SPOperation.CreateItem;
                    break;

                default:
                    _operation = CommandErrors.SPOperation.RetrieveItem;
                    break;
            }
        }

        // list site URL
        internal string SiteUrl { get; private protected set; }

        /// <summary>
        /// Set from the constructor's list, from the cached list's container, or by
        /// retrieveListAsync; disconnectTwss clears it.
        /// </summary>
        internal Site Site { get; private protected set; }


        // link properties
        internal string SPListID { get; private protected set; }

        /// <summary>
        /// When the constructor supplies the list, CommandExecutionAsync skips the cache lookup and
        /// the list retrieval.
        /// </summary>
        internal List SPList { get; private protected set; }

        // the fields chosen in the send window, for a created item; null sends the list's default mapping
        internal List<SPFieldMapping> FieldMappings { get; set; }


        //Item
        internal Item SPItem => _spItem;
        /// <summary>
        /// Exposes the COM topic that dispose releases and nulls, so callers should not hold it
        /// past disposal.
        /// </summary>
        internal Topic ItemTopic => _itemTopic;

        // members
        //Item
        private Topic _itemTopic;
        /// <summary>
        /// Map document returned together with the topic by GetMapAndTopic. It is a COM reference
        /// released in dispose and is also used to build default mappings.
        /// </summary>
        private IDocument _topicMap;
        /// <summary>
        /// A new instance is created on each updateTopicAsync call, only to time the topic update.
        /// </summary>
        Metrics _metrics;

        /// <summary>
        /// Optional snapshot from the constructor. GetChangedData compares the topic against it so
        /// that only changed values are written.
        /// </summary>
        private BidirectionalTopicData _trackingData;

        /// <summary>
        /// Can be called while the async work is still running, for example from updateItemAsync.
        /// In that case only _result is stored. Once the async execution has finished, the topic's
        /// variation is chosen. For example, errors containing ItemDoesNotExist mark the topic
        /// Deleted, and a failure with no error collection marks it Error.
        /// </summary>
        protected override void endExecution(CommandResult result)
        {
            if (IsAsyncExecutionFinished)
            {
                // Turn off events so that we aren't saving the edits.
                MMAppContext.Instance.EventHandlers.ChangeAllEventsEnabledState(false, _key);
                // The finally block restores events and calls the base even if setting a variation
                // throws, so events are never left disabled for _key.
                try
                {
                    if (result == CommandResult.Failed)
                    {
                        if (_errors != null)
                        {
                            // Order matters: ItemDoesNotExist is tested first, so it wins over
                            // validation or query errors that are recorded at the same time.
                            if (_errors.ContainsError(CommandErrors.ErrorCode.ItemDoesNotExist))
                            {
                                TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Deleted);
                            }
                            else if (_errors.ContainsError(CommandErrors.ErrorCode.ListDataValidationException) ||
                                _errors.ContainsError(CommandErrors.ErrorCode.InvalidClientQueryException))
                            {
                                // Validation and query errors leave the topic Normal; their text
                                // is already saved on the topic and shown in a modeless message by
                                // handleAndSaveTopicErrorMessage.
                                TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Normal);
                            }
                            else
                            {
                                TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Error);
                            }
                        }
                        else
                        {
                            TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Error);
                        }
                    }
                    else
                    {
                        TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Normal);
                    }
                }
                finally
                {
                    MMAppContext.Instance.EventHandlers.RestoreAllEventsEnabledState(_key);
                    base.endExecution(result);
                }
            }
            else
            {
                // The result is kept so the finished async path can use it later.
                _result = result;
                // _finished will be set in ExecutionFinished
            }
        }

        /// <summary>
        /// The base is disposed first, then the two COM references are released and nulled. Nulling
        /// makes updateTopicAsync's null check fail instead of touching a released topic.
        /// Exceptions are logged and not rethrown.
        /// </summary>
        protected override void dispose()
        {
            try
            {
                base.dispose();

                ComUtilities.Release(_itemTopic);
                _itemTopic = null;

                ComUtilities.Release(_topicMap);
                _topicMap = null;
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Error disposing Item Updater");
            }
        }

        /// <summary>
        /// Drops the SharePoint objects only; the topic and map are left for dispose.
        /// </summary>
        protected override void disconnectTwss()
        {
            SPList = null;
            _spItem = null;
            Site = null;
        }

        /// <summary>
        /// Returns true only when the topic's properties were read and the base actually started. A
        /// missing property, a blank title in Create mode, or any exception returns false after
        /// recording an error, and the network is never touched.
        /// </summary>
        protected override bool StartAsyncExecution()
        {
            bool res = false;
            try
            {
                if (getTopicSPProperties())
                {
                    // The title check happens before any network call, so the error is reported
                    // against the topic straight away.
                    if (_executionMode == ExecutionMode.Create && Utils.IsBlank(MMTopic.GetTopicTitle(_itemTopic)))
                    {
                        // SharePoint requires a Title for all Items so prevent the create and display an error
                        handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.CreateItem, CommandErrors.ErrorCode.BlankTitle, string.Empty);
                    }
                    else
                    {
                        res = base.StartAsyncExecution();
                    }
                }
                else
                {
                    // getTopicSPProperties has already reported the specific reason through
                    // reportError, so no details are passed here.
                    handleError(string.Empty);
                }
            }
            catch (Exception e)
            {
                handleAndSaveTopicErrorMessage(e.Message);
            }

            return res;
        }

        /// <summary>
        /// Runs in order: clear old topic error text, resolve the list, refresh schema then views
        /// if dirty, then create or read and optionally write the item. A failed step leaves res
        /// false and skips the later steps.
        /// </summary>
        protected override async Task<bool> CommandExecutionAsync()
        {
            Logging.Log("Beginning Item Update");

            bool res = false;
            try
            {
                this.CancellationToken.ThrowIfCancellationRequested();

                // Clearing first means a run that succeeds leaves no stale error text on the
                // topic.
                MMTopic.ClearErrorDetails(_itemTopic);
                // SPList may have been initialized and assigned SiteUrl in StartAsyncExecution
                if (SPList == null)
                {
                    // SiteUrl and SPListID are only set for synchronized topics, so for other
                    // topics this lookup uses empty values.
                    SPList = MMAppContext.Instance.SPCache.GetSPList(SiteUrl, SPListID);
                    if (SPList != null)
                    {
                        Site = SPList.Container as Site;
                    }
                }

                if (SPList == null)
                {
                    // Can't find the list in cache. Will need to read it.
                    await retrieveListAsync();
                }

                if (SPList != null)
                {
                    res = true;

                    // TryRemove takes the list's flag out of the shared set, so each refresh
                    // request marks only one command's list dirty.
                    if (SyncManager.Instance.SpListsToRefreshSchema.TryRemove(SPList.ID, out byte _))
                    {
                        // MarkThis list as needing a refresh.  This happens after the user has saved new choices in the Column Dialog.
                        SPList.MakeSchemaAndViewsDirty();
                    }

                    // Schema is read before views, and views are skipped when the schema read
                    // fails.
                    if (SPList.IsSchemaDirty)
                    {
                        res = await readSchemaAsync();
                    }

                    if (res && SPList.IsViewsDirty)
                    {
                        res = await readViewsAsync();
                    }

                    if (res)
                    {
                        // Create builds a new item and ignores any _spItem.
                        if (_executionMode == ExecutionMode.Create)
                        {
                            res = await createSPListItemAsync();
                        }
                        else
                        {
                            // The item is read only when none is loaded yet.
                            bool itemExists = _spItem != null;
                            if (!itemExists)
                            {
                                itemExists = await retrieveSPItemAsync();
                            }

                            // In Retreive mode the work ends after the read. res keeps the
                            // list-stage value, and a missing item is recorded through handleError
                            // with ItemDoesNotExist instead.
                            if (itemExists && _executionMode == ExecutionMode.Update)
                            {
                                res = await updateItemAsync();
                            }
                        }
                    }
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown so the base sees a cancelled command rather than a
                // failure.
                throw;
            }
            catch (Exception e)
            {
                // Any other exception is saved on the topic under _operation and the run reports
                // failure.
                handleAndSaveTopicErrorMessage(e.Message);
                res = false;
            }

            return res;
        }

        /// <summary>
        /// Bridges the event-based SPListsRetriever to a Task through a TaskCompletionSource. The
        /// task gives false only when the completion handler throws. A cancelled retrieval, or a
        /// list ID not found in the site, still gives true with SPList left null, so the caller
        /// checks SPList again.
        /// </summary>
        private async Task<bool> retrieveListAsync()
        {
            this.CancellationToken.ThrowIfCancellationRequested();

            if (Site == null)
            {
                // The site is looked up by the URL read from the topic.
                Site = SPUtils.GetTWSSSite(TWSSLogReporter.SubReporter, SiteUrl, true);
            }

            var retrieverTcs = new TaskCompletionSource<bool>();
            // Runs when the retriever finishes. It unsubscribes itself and fetches the list by ID
            // from the site only when the retriever was not cancelled.
            void retrieverFinished(object sender)
            {
                try
                {
                    SPCommand sPCommand = (SPCommand)sender;
                    sPCommand.ExecutionFinished -= retrieverFinished;
                    if (!sPCommand.Cancelled)
                    {
                        SPList = SPUtils.GetListByID(Site, SPListID);
                    }

                    retrieverTcs.SetResult(true);
                }
                catch (Exception e)
                {
                    // The context is built only when a list exists, so the error report can carry
                    // list details.
                    if (SPList != null)
                    {
                        _spContext = new SharePointContext(SPList);
                    }
                    handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.GetLists, e.Message);
                    retrieverTcs.SetResult(false);
                }
            }

            var sitesRetriever = new SPListsRetriever(Site) { IsSilent = false };
            sitesRetriever.ExecutionFinished += retrieverFinished;
            // Registered in _subCommands with a value that is not read here.
            _subCommands.TryAdd(sitesRetriever, 0);
            sitesRetriever.Execute(false);

            // Execution pauses here until retrieverFinished sets the task's result.
            var res = await retrieverTcs.Task;
            Logging.Log("Done");
            return res;

        }

        /// <summary>
        /// Returns false after reporting, on the first missing piece: map or topic, site URL, list
        /// ID, qualified item ID, or a '}' in that ID. A topic that is not synchronized returns
        /// true without setting SiteUrl, SPListID or _itemID.
        /// </summary>
        private bool getTopicSPProperties()
        {
            // Get the topic on the map
            if (!MMTopic.GetMapAndTopic(MapIdentifier, _topicGuid, out _topicMap, out _itemTopic, out string errorMessage) ||
                (_topicMap == null) ||
                (_itemTopic == null))
            {
                // The message comes from GetMapAndTopic; it may be empty when only the out values
                // were null.
                reportError(errorMessage, string.Empty);
                return false;
            }

            // get the link properties
            if (MMTopic.IsSynchronizedTopic(_itemTopic))
            {
                // get the SharePoint Site URL
                Logging.Log("Getting Stored SP Site URL");
                SiteUrl = MMTopic.GetTopicAttrVal(_itemTopic, MMTopic.TopicAttrs.SiteURL);
                if (Utils.IsBlank(SiteUrl))
                {
                    reportError("No valid SharePoint Site URL stored with the topic.", string.Empty);
                    return false;
                }
                Logging.Log("SP Site URL is " + SiteUrl);

                // get the SharePoint List id
                Logging.Log("Getting Stored SP List ID");
                SPListID = MMTopic.GetTopicAttrVal(_itemTopic, MMTopic.TopicAttrs.ListID);
                if (Utils.IsBlank(SPListID))
                {
                    reportError("No valid SharePoint List ID stored with the topic.", string.Empty);
                    return false;
                }
                Logging.Log("SP List ID is " + SPListID);

                // get the SharePoint Item id
                Logging.Log("Getting Stored SP Item ID");
                var qualifiedItemId = MMTopic.GetTopicAttrVal(_itemTopic, MMTopic.TopicAttrs.QualifiedServerID);
                // The folder path is read before the ID check, and a blank path does not stop the
                // command.
                _folderPath = MMTopic.GetTopicAttrVal(_itemTopic, MMTopic.TopicAttrs.FolderPath);
                if (Utils.IsBlank(qualifiedItemId))
                {
                    reportError("No valid SharePoint Qualified Item ID stored with the topic.", string.Empty);
                    return false;
                }
                Logging.Log("SP Qualified Item ID is " + qualifiedItemId);
                // The last '}' is used. For example, "{list-guid}12" gives an index at the closing
                // brace, and the item ID becomes "12". An ID ending in '}' yields an empty item
                // ID.
                int index = qualifiedItemId.LastIndexOf('}');
                if (index == -1)
                {
                    reportError("No valid SharePoint Item ID stored with the topic.", string.Empty);
                    return false;
                }
                _itemID = qualifiedItemId.Substring(index + 1);
                Logging.Log("Sp Item ID is " + _itemID);
            }
            return true;
        }


        /////////////////////
        //// Schema and Views
        private async Task<bool> readSchemaAsync()
        {
            this.CancellationToken.ThrowIfCancellationRequested();

            bool res = true;
            try
            {
                reportMessage(nameof(readSchemaAsync), "Reading list schema", false);
                await SPList.ReadSchemaAsync(CancellationToken);
                reportDetailsMsg($"{nameof(readSchemaAsync)} completed");
            }
            catch (OperationCanceledException)
            {
                updateMessage(nameof(readSchemaAsync), "Read List Schema Cancelled", true);
                reportMessage("_cancelled  is true.");
                throw;
            }
            catch (Exception e)
            {
                res = false;
                _spContext = new SharePointContext(SPList);
                updateMessage(nameof(readSchemaAsync), "Read List Schema Unsuccessful", ReporterMessageType.Error, true, false);
                reportMessage(NestedActivityReporter.AppendKey(_fullReporterKey, nameof(readSchemaAsync)), "error", SPList.Message, ReporterMessageType.Error, false);
                handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.ReadSchema, e.Message);
            }

            return res;
        }

        /// <summary>
        /// Follows the same pattern as readSchemaAsync but for views, and reports ReadView on
        /// failure; it sends no start message.
        /// </summary>
        private async Task<bool> readViewsAsync()
        {
            this.CancellationToken.ThrowIfCancellationRequested();

            bool res = true;
            try
            {
                await SPList.ReadViewsAsync(CancellationToken);
            }
            catch (OperationCanceledException)
            {
                updateMessage(nameof(readViewsAsync), "Read List views cancelled", true);
                reportMessage("_cancelled  is true.");
                throw;
            }
            catch (Exception e)
            {
                res = false;
                _spContext = new SharePointContext(SPList);
                updateMessage(nameof(readViewsAsync), "Read List Views Unsuccessful", ReporterMessageType.Error, true, false);
                reportMessage(NestedActivityReporter.AppendKey(_fullReporterKey, nameof(readViewsAsync)), "error", SPList.Message, ReporterMessageType.Error, false);
                handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.ReadView, e.Message);
            }

            return res;
        }

        ////////////////////
        //// Retrieve Item
        private async Task<bool> retrieveSPItemAsync()
        {
            this.CancellationToken.ThrowIfCancellationRequested();

            bool res = false;
            try
            {
                var viewIDValue = MMTopic.GetTopicAttrVal(_itemTopic, MMTopic.TopicAttrs.SPViewID);

                // create Mappings based on MM Topic Mapped Properties
                var requiredFields = SPMappingUtilities.MappingToViewFields(MMUtils.GetOrCreateMappings(SPList, _itemTopic, _topicMap));

                _spItem = await SPList.ReadItemAsync(CancellationToken, _itemID, viewIDValue, requiredFields);
                res = _spItem != null;
                if (!res)
                {
                    handleError(CommandErrors.ErrorCode.ItemDoesNotExist, string.Empty);
                }
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                if (SPList != null)
                {
                    _spContext = new SharePointContext(SPList);
                }
                // Read failures are reported under the UpdateItem operation.
                handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.UpdateItem, e.Message);
            }

            return res;
        }

        ////////////////////
        //// Create Item
        private async Task<bool> createSPListItemAsync()
        {
            this.CancellationToken.ThrowIfCancellationRequested();

            bool res = false;
            try
            {
                var spItem = new Item(_twssSubReporter, SPList);
                res = await updateItemAsync(SPList, spItem);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                if (SPList != null)
                {
                    _spContext = new SharePointContext(SPList);
                }
                handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.CreateItem, e.Message);
            }

            return res;
        }

        ////////////////////
        //// Update Item
        private async Task<bool> updateItemAsync()
        {
            bool res = true;
            // don't need to update a calendar
            if (SPUtils.GetListType(SPList) != List.ListTypes.Calendar)
            {
                res = await updateItemAsync(SPList, _spItem);
            }
            else
            {
                endExecution(CommandResult.Successful);
            }

            return res;
        }

        /// <summary>
        /// Shared by update and create. It converts the topic's changed values, writes or creates
        /// the item, and refreshes the topic from the result. It then calls endExecution with the
        /// outcome, which is still pending while the async part runs. It returns false on any
        /// write, refusal or topic-update failure.
        /// </summary>
        private async Task<bool> updateItemAsync(List spList, Item spItem)
        {
            this.CancellationToken.ThrowIfCancellationRequested();

            bool res = true;
            bool createRefused = false;
            // Create always needs the topic refreshed from the new item; the conversion may also
            // set this flag through ref.
            bool updateRequired = _executionMode == ExecutionMode.Create;
            SortedList<O365Comm.Columns.BaseColumn, object> values = TopicDataToItemData(spList, spItem, ref updateRequired);
            // No changed values means nothing is sent to SharePoint, and the command later ends as
            // successful.
            bool assigned = (values != null) && values.Any();
            this.CancellationToken.ThrowIfCancellationRequested();

            if (assigned)
            {
                // Clearing old exceptions makes Success and Message below describe only this
                // write.
                spItem.LastException = null;
                spList.LastException = null;

                try
                {
                    if (_executionMode == ExecutionMode.Create)
                    {
                        _spItem = await spItem.CreateAsync(values, CancellationToken);
                    }
                    else
                    {
                        _spItem = await spItem.WriteAsync(values, CancellationToken);
                    }
                    res = _spItem != null;
                }
                catch (OperationCanceledException)
                {
                    throw;
                }
                catch
                {
                    res = false;
                }
                if (res && _executionMode == ExecutionMode.Create)
                {
                    // A created item with no ID is treated as a refused create and reported as
                    // InsufficientAccess.
                    if (Utils.IsBlank(_spItem.ID))
                    {
                        res = false;
                        createRefused = true;
                        handleAndSaveTopicErrorMessage(CommandErrors.SPOperation.CreateItem, CommandErrors.ErrorCode.InsufficientAccess, string.Empty);
                    }
                }
            }

            this.CancellationToken.ThrowIfCancellationRequested();

            // Update paragraphs even if item values are not assigned because folder path may need to be updated
            if (updateRequired || assigned || (_errors != null && _errors.Count > 0))
            {
                if (_spItem != null)
                {
                    // A refused create forces false even when the topic update succeeds.
                    res = await updateTopicAsync() && !createRefused;
                }
            }

            // Checked in order: cancellation, then item failure, then list failure. A refused
            // create calls no endExecution here because its error is already recorded.
            if (assigned)
            {
                if (spItem.Cancelled)
                {
                    res = false;
                    endExecution(CommandResult.Cancelled);
                }
                else if (!spItem.Success)
                {
                    res = false;
                    handleAndSaveTopicErrorMessage(spItem);
                }
                else if (!spList.Success)
                {
                    res = false;
                    handleAndSaveTopicErrorMessage(spList);
                }
                else if (!createRefused)
                {
                    endExecution(CommandResult.Successful);
                }
            }
            else
            {
                endExecution(CommandResult.Successful);
            }

            return res;
        }

        /// <summary>
        /// Create uses the fields chosen in the send window or, if there are none, the list's
        /// default mapping. Other modes use the mappings stored with the topic. Only data changed
        /// since _trackingData is converted into column values.
        /// </summary>
        private SortedList<O365Comm.Columns.BaseColumn, object> TopicDataToItemData(List spList, Item spItem, ref bool updateRequired)
        {
            // create Mappings based on MM Topic Mapped Properties
            // use spMapping if there is one on the map
            List<SPFieldMapping> mappings = _executionMode == ExecutionMode.Create
                ? FieldMappings ?? MMSPTranslator.CreateDefaultMapping(spList, _topicMap, true)
                : MMUtils.GetOrCreateMappings(spList, _itemTopic, _topicMap);

            // The item's required fields follow the same mapping that chooses the values.
            spItem.RequiredFields = SPMappingUtilities.MappingToViewFields(mappings);

            var updatedData = BidirectionalTopicData.GetChangedData(spList, _itemTopic, mappings, _trackingData);

            return SPUtils.MmValuesToSpValues(Site, spList, spItem, _itemTopic, updatedData, true, ref updateRequired);
        }

        /// <summary>
        /// Runs a TopicUpdater subcommand that copies the item into the topic and awaits its
        /// ExecutionFinished through a TaskCompletionSource. A cancelled updater cancels the task,
        /// so the await throws TaskCanceledException, which callers rethrow as cancellation. An
        /// updater that will not start throws instead of returning false.
        /// </summary>
        private async Task<bool> updateTopicAsync()
        {
            this.CancellationToken.ThrowIfCancellationRequested();
            if (_itemTopic == null)
            {
                Logging.LogError(nameof(SPItemUpdater) + ".updateTopic called but _itemTopic is null");
                return false;
            }

            // A fresh Metrics instance per call times only this topic update.
            _metrics = new Metrics();

            // create Mappings based on MM Topic Mapped Properties
            List<SPFieldMapping> mappings =
                    MMUtils.GetOrCreateMappings(SPList, _itemTopic, _topicMap);
            string mapPartGuid = MMTopic.GetTopicAttrVal(_itemTopic, MMTopic.TopicAttrs.SpaiMapPartGuid);
            var topicUpdater = new TopicUpdater(_itemTopic, SPList, _spItem, _folderPath, mappings, mapPartGuid,
                _spContext, ref _errors)
            { CollapseDataContainer = false };

            reportMessage("Starting search results topic set updater transaction.");
            bool res = true;

            var tcs = new TaskCompletionSource<bool>();
            // Unsubscribes itself, then completes the task with the updater's Success, or cancels
            // it. An exception in the handler faults the task instead.
            void onTaskSetFinished(object sender)
            {
                try
                {
                    topicUpdater.ExecutionFinished -= onTaskSetFinished;
                    if (!topicUpdater.Cancelled)
                    {
                        tcs.SetResult(topicUpdater.Success);
                    }
                    else
                    {
                        tcs.SetCanceled();
                    }
                }
                catch (Exception e)
                {
                    tcs.SetException(e);
                }
            }

            // The handler is attached before Execute, so a finish that happens during Execute is
            // still seen.
            _subCommands.TryAdd(topicUpdater, 0);
            topicUpdater.ExecutionFinished += onTaskSetFinished;
            res = topicUpdater.Execute();

            if (res)
            {
                reportDetailsMsg("Transaction. Start successfully called for topic set updater.");
                res = await tcs.Task;
            }
            else
            {
                // Remove the event handler because the transaction never started.
                topicUpdater.ExecutionFinished -= onTaskSetFinished;
                reportDetailsMsg("Transaction cannot be started.");
                // This exception reaches the caller's general catch and is saved on the topic as
                // an error.
                throw new Exception("Cannot update topic.");
            }

            _metrics.reportElapsed("Perform Topic Update");

            return res;
        }

        /// <summary>
        /// The title is the item's display name, else the topic title, else empty. Operations that
        /// need a title get it as the first argument before the details.
        /// </summary>
        private string getErrorMessage(CommandErrors.SPOperation operation, string details)
        {
            var objectTitle = _spItem?.DisplayName ?? (_itemTopic != null ? MMTopic.GetTopicTitle(_itemTopic) : string.Empty);
            object[] messageArgs = (ErrorHandling.IsObjectTitleRequiredByOperationCode(operation))
                ? new object[] { objectTitle, details }
                : new object[] { details };
            return ErrorHandling.GetErrorOperationMessage(operation, messageArgs);
        }

        /// <summary>
        /// When a topic exists and the message is not empty, the message is saved on the topic.
        /// Validation and query errors are also shown in a modeless message. handleError always
        /// runs, even without a topic.
        /// </summary>
        private void handleAndSaveTopicErrorMessage(CommandErrors.SPOperation operation, CommandErrors.ErrorCode errorCode, string details)
        {
            if (_itemTopic != null)
            {
                // save error message in the topic
                var errorMessage = getErrorMessage(operation, details);
                if (!string.IsNullOrEmpty(errorMessage))
                {
                    MMTopic.SetErrorDetails(_itemTopic, errorMessage);
                    switch (errorCode)
                    {
                        case CommandErrors.ErrorCode.ListDataValidationException:
                        case CommandErrors.ErrorCode.InvalidClientQueryException:
                            UIMessaging.ShowInModelessMessage(errorMessage);
                            break;
                    }
                }
            }
            handleError(operation, errorCode, details, _spContext);
        }

        /// <summary>
        /// Overload that reports the Unknown error code.
        /// </summary>
        private void handleAndSaveTopicErrorMessage(CommandErrors.SPOperation operation, string details) => handleAndSaveTopicErrorMessage(operation, CommandErrors.ErrorCode.Unknown, details);

        /// <summary>
        /// Overload that reports under the operation chosen by the constructor.
        /// </summary>
        private void handleAndSaveTopicErrorMessage(string details) => handleAndSaveTopicErrorMessage(_operation, details);

        private void handleAndSaveTopicErrorMessage(BaseConnector baseConnector)
        {
            // The connector's last exception is mapped to a command error code, and its message
            // becomes the details.
            var errorCode = CommandErrors.SpErrorToCommandError(baseConnector.LastException as SPException);
            handleAndSaveTopicErrorMessage(_operation, errorCode, baseConnector.Message);
        }
    }
}
