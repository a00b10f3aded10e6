/*
 * Refreshes one map topic from the SharePoint list item it is linked to. When the item and list
 * are supplied, startExecution writes them into the topic at once inside an undoable map
 * transaction. Otherwise CommandExecutionAsync first runs an SPItemRetriever sub-command, waits
 * for its ExecutionFinished event and then runs the same transaction. The static UpdateTopicFromSP
 * does the writing: topic type and hyperlink, field translation, SharePoint attributes, read state
 * and, for picture libraries, a thumbnail. endExecution turns the outcome into the topic's
 * variation, and the string _key ties together the event suspensions around these steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using MMSharePointConnector.Data;
using O365 = O365Comm.Connectors;
using Elnerex;
using System.IO;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.Commands
{
    class TopicUpdater : SPMapCommand
    {
        #region Private


        O365.Item _spItem = null;
        O365.List _spList = null;
        Elnerex.MindManager.Interop.Topic _itemTopic = null;
        string _itemTopicGuid = null;
        Document _itemTopicDocument = null;
        string _spFolderPath = "";
        /// <summary>
        /// Guid of the map part topic that owns this item topic. The first constructor reads it
        /// from the topic's attributes, and SetTopicSPProperties writes it back.
        /// </summary>
        string _spaiMapPartGuid = "";
        List<SPFieldMapping> _fieldMapping = null;


       #endregion Private

        /// <summary>
        /// Builds everything except the list, item and mapping from the topic itself: map
        /// identifier, SharePoint context, folder path and map part guid.
        /// </summary>
        public TopicUpdater(Topic itemTopic, ref CommandErrors errors) : base(MMUtils.GetMapIdentifierFromTopic(itemTopic))
        {
            _itemTopic = itemTopic;
            _itemTopicGuid = _itemTopic.Guid;
            _itemTopicDocument = itemTopic.Document;

            _spContext = MMUtils.GetSPContext(itemTopic);
            _spFolderPath = _spContext.FolderPath;
            _spaiMapPartGuid = MMHelpers.MMTopic.GetTopicAttrVal(itemTopic, MMHelpers.MMTopic.TopicAttrs.SpaiMapPartGuid);

            // Topic guid with the current tick count appended, so two updaters for the same topic
            // get different keys for suspending and restoring events.
            _key = (itemTopic.Guid + DateTime.Now.Ticks);
            // The update and its item retriever share one collection of errors (a missing item marks the topic deleted).
            _errors = errors ?? new CommandErrors();
            // The item is fetched when the command runs (CommandExecutionAsync).
            m_asyncExecution = true;
        }

        /// <summary>
        /// Used when the caller already holds the list, item and field mapping. startExecution then
        /// updates the topic without a retrieval step.
        /// </summary>
        internal TopicUpdater(Topic itemTopic, O365.List spList, O365.Item spItem, string spFolderPath, List<SPFieldMapping> mapping, string spaiMapPartGuid, SharePointContext spContext, ref CommandErrors errors) 
            : base(MMUtils.GetMapIdentifierFromTopic(itemTopic))
        {
            _spItem = spItem;
            _spList = spList;
            _itemTopic = itemTopic;
            _itemTopicGuid = _itemTopic.Guid;
            _itemTopicDocument = itemTopic.Document;
            _spFolderPath = spFolderPath;
            _spaiMapPartGuid = spaiMapPartGuid;
            _spContext = spContext;
            _fieldMapping = mapping;

            _key = (itemTopic.Guid + DateTime.Now.Ticks);
            // Unlike the other constructor, a null collection stays null here; endExecution tests
            // it with ?. before use.
            _errors = errors;
        }

        public O365.Item SPItem
        {
            get { return _spItem; }
        }

        /// <summary>
        /// When set, the topic's data container is hidden after the type update, even if that
        /// update fails.
        /// </summary>
        internal bool CollapseDataContainer { get; set; }
        private void performUpdate(IDocument doc)
        {
            // If MMUtils.IsMapEditableFor rejects the document at view-permission level, the
            // command ends as Successful without touching the topic.
            if (!MMUtils.IsMapEditableFor(doc, MmContributorPermissions.mmContributorPermissionsView))
            {
                endExecution(CommandResult.Successful);
                return;
            }

            MMAppContext.Instance.EventHandlers.DisableTopicEvents(_itemTopic.Guid);
            Topic currTopic = null;
            try
            {
                // The topic is looked up again by guid in the document handed to the transaction,
                // and that instance is the one updated. A topic no longer in the map ends the
                // command as Failed.
                currTopic = doc.FindByGuid(_itemTopic.Guid) as Topic;
                if (currTopic == null)
                    endExecution(CommandResult.Failed);
                else
                {
                    UpdateTopicFromSP(currTopic, _spList, _spItem, _spFolderPath, _fieldMapping, _spaiMapPartGuid, _spContext, reportMessage, handleItemError, CollapseDataContainer, ref _errors);
                    endExecution(CommandResult.Successful);
                }

            }
            catch (Exception ex)
            {
                string msg = Properties.Resources.ErrMsg_UpdatingTopicFromSP;
                handleItemError(_spItem, msg + " " + ex.Message);
            }
            finally
            {
                // Done in finally, so an exception from the update still releases the topic and
                // restores its events.
                ComUtilities.Release(currTopic);
                MMAppContext.Instance.EventHandlers.EnableTopicEvents(_itemTopic.Guid);
            }
        }

        /// <summary>
        /// Order matters: type, hyperlink and image are set before the fields are translated, and
        /// attributes are written afterwards. The return value is the translator's result, or false
        /// if a step throws. UpdateSPItemTopicType reports its own failures through
        /// handleItemError.
        /// </summary>
        internal static bool UpdateTopicFromSP(
            Topic             itemTopic, 
            O365.List         spList, 
            O365.Item         spItem,
            string            spFolderPath,
            IEnumerable<SPFieldMapping>  mapping,
            string            spaiMapPartGuid,
            SharePointContext spContext,
            ReportMessageCallback reportMessage,
            HandleItemErrorCallback handleItemError,
            bool collapseDataContainer,
            ref CommandErrors errors)
        {
            var result = true;

            DataContainer itemTopicData = null;

            // The list ID and item combine into the value stored as the topic's QualifiedServerID
            // attribute.
            string spItemServerID = SPUtils.CreateQualifiedServerID(spList.ID, spItem);

            string activityText = Properties.Resources.ErrMsg_UpdatingTopicFromSP;

            try
            {
                Utilities.Metrics updateTopicFromSPMetrics = new();

                updateTopicFromSPMetrics.reportElapsed("SPItem topic type updating");

                reportMessage("Starting item translate  for topic '" + MMHelpers.MMTopic.GetTopicTitle(itemTopic) + "'.");

                UpdateSPItemTopicType(itemTopic, spList, spItem, reportMessage, handleItemError, collapseDataContainer);

                updateTopicFromSPMetrics.reportElapsed("UpdateItemTopics");

                result = MMSPTranslator.TranslateFromSP(itemTopic, spList, spItem, mapping, spContext, ref errors);

                updateTopicFromSPMetrics.reportElapsed("TranslateFromSP");

                SetTopicSPProperties(itemTopic, spList, spItem, spaiMapPartGuid, spItemServerID, spFolderPath, false);

                updateTopicFromSPMetrics.reportElapsed("SetTopicProperties");

                if (IsListItemUnread(spItem))
                {
                    updateTopicFromSPMetrics.reportElapsed("MarkUnread");
                    MMHelpers.MMTopic.MarkUnread(itemTopic);
                }
                else
                {
                    updateTopicFromSPMetrics.reportElapsed("MarkRead");
                    MMHelpers.MMTopic.MarkRead(itemTopic);
                }

                // Only picture library items get a thumbnail image.
                if (SPUtils.GetListType(spList) is O365.List.ListTypes.PictureLibrary)
                    AssignThumbnailToTopic(spList, spItem, itemTopic, handleItemError);
            }
            catch (Exception ex)
            {
                handleItemError(spItem, activityText + "  " + ex.Message);
                result = false;
            }
            finally
            {
                ComUtilities.Release(itemTopicData);
            }

            return result;
        }

        // Determine if the list item has been made within the last 24 hours
        public static bool IsListItemUnread(O365.BaseConnector spListItem)
        {
            // Age is CreatedOn measured against DateTime.Now. Example: an item created 23.5 hours
            // ago is unread, one created exactly 24 hours ago is read.
            TimeSpan timeDiff = DateTime.Now.Subtract(spListItem.CreatedOn);
            return (timeDiff.TotalHours < 24);
        }

        public static void AssignThumbnailToTopic(O365.List spList, O365.Item spItem, Topic aTopic, HandleItemErrorCallback handleItemError)
        {
            string imgFilePath = "";
            try
            {
                // Takes the part of FileReference after the list folder URL. Example:
                // FileReference '/sites/a/Pics/sub/img.png' with FolderRelativeUrl '/sites/a/Pics'
                // gives index 0, plus length 13. That yields '/sub/img.png', which becomes
                // '\sub\img.png'.
                int listFldrNamePos = spItem.FileReference.IndexOf(spList.FolderRelativeUrl);
                listFldrNamePos += spList.FolderRelativeUrl.Length;
                string itemFilePath = spItem.FileReference.Substring(listFldrNamePos);
                itemFilePath = itemFilePath.Replace("/", @"\");

                // The local path is the thumbnail directory, a backslash, the list display name,
                // then the item path. For a list named Pics this ends in 'Pics\sub\img.png'.
                StringBuilder sbImgPath = new();
                sbImgPath.Append(SPUtils.GetThumbnailDir(spList));
                sbImgPath.Append(@"\");
                sbImgPath.Append(spList.DisplayName);
                sbImgPath.Append(itemFilePath);
                imgFilePath = sbImgPath.ToString();
                
                // A blank path or a missing thumbnail file is skipped without any report.
                if (!Utils.IsBlank(imgFilePath) && File.Exists(imgFilePath))
                {
                    aTopic.CreateImage(imgFilePath);
                }
            }
            catch (Exception ex)
            {
                // There are many image formats we don't want to handle. Only handle the ones MM supports
                bool isMindMSupportedImageFormat = MMUtils.GetSupportedImageExtensions().Contains(Path.GetExtension(imgFilePath));
                // A failure before imgFilePath was built leaves it empty, so the check sees an
                // empty extension.
                if (isMindMSupportedImageFormat)
                    handleItemError(spItem, Properties.Resources.ErrMsg_AssigningTopicImage + "  " + ex.Message);
            }

        }

        public static void SetTopicSPProperties(Topic aTopic, O365.List spList, O365.Item spItem, string spaiMapPartGuid, string qualifiedServerID, string folderPath, bool IsFolder)
        {
            // Writes nine attributes linking the topic to its site, list, item, folder and map
            // part. The folder flag is stored through bool.ToString(), as 'True' or 'False'.
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.SiteURL, SPUtils.GetSiteUriString(spList.Container as O365.Site));
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ListID, spList.ID);
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ListType, SPUtils.GetListType(spList).ToString());
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.QualifiedServerID, qualifiedServerID);
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ServerID, spItem.ID);
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ItemURL, SPUtils.GetIdentityUri(spItem));
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.FolderPath, folderPath);
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.SpaiMapPartGuid, spaiMapPartGuid);
            MMHelpers.MMTopic.SetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.IsSPFolder, IsFolder.ToString());
        }

        public static bool UpdateSPItemTopicType(Topic aTopic, O365.List spList, O365.Item spItem, ReportMessageCallback reportMessage, HandleItemErrorCallback handleItemError, bool collapseDataContainer)
        {
            // A null topic returns false without reporting an error or touching the data
            // container.
            if (aTopic == null)
            {
                return false;
            }
            bool result = true;
            // activityText advances before each stage so the error message names the stage that
            // failed. The first text covers the read-only step; the hyperlink text covers the
            // hyperlink, business type and location steps; the image text covers the image step.
            string activityText = Properties.Resources.ErrMsg_UpdatingTopicFromSP;
            BusinessTopic businessTopic = null;
            try
            {
                O365.List.ListTypes listType = SPUtils.GetListType(spList);
                reportMessage("Setting topic field enabled states");
                MMUtils.SetItemTopicReadOnlyState(aTopic, true, listType);

                activityText = Properties.Resources.ErrMsg_CreatingTopicHyperlink;
                reportMessage("Setting topic SharePoint hyperlinks.");
                MMHelpers.MMTopic.SetTopicHyperlink(aTopic, spItem, listType);

                reportMessage("Setting topic business type.");
                businessTopic = aTopic.BusinessTopic;
                businessTopic.BusinessTypeUri = SPLinkedBusinessTopic.GetSPAIResultBusinessTopicUri();

                reportMessage("Updating topic SharePoint location information.");

                activityText = Properties.Resources.ErrMsg_AssigningTopicImage + "  ";
                MMHelpers.MMTopic.SetTopicImage(spList, spItem, aTopic);
            }
            catch (Exception ex)
            {
                handleItemError(spItem, activityText + "  " + ex.Message);
                result = false;
            }
            finally
            {
                // Runs in finally, so the data container is hidden even when a stage above threw.
                // The wrapper is disposed once Visible is set.
                if (collapseDataContainer)
                {
                    using (var dataContainerWrapper = ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
                        dataContainerWrapper.Item.Visible = false;
                }

                ComUtilities.Release(businessTopic);
            }

            return result;
        }

        protected override void endExecution(CommandResult result)
        {
            // A repeated end with the same result after execution has stopped is ignored, so the
            // variation is not rewritten.
            if (!IsExecuting && Result == result)
            {
                return;
            }

            // All events are suspended under this command's key while the variation is set. They
            // are restored in finally before the base end runs.
            MMAppContext.Instance.EventHandlers.ChangeAllEventsEnabledState(false, _key);
            try
            {
                if (_itemTopic != null)
                {
                    if (result == CommandResult.Failed)
                    {
                        // Failed splits by cause: an ItemDoesNotExist error in the shared
                        // collection marks the topic Deleted, and any other failure marks it
                        // Error. A null collection counts as no such error.
                        if (_errors?.ContainsError(CommandErrors.ErrorCode.ItemDoesNotExist) ?? false)
                            MMHelpers.TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Deleted);
                        else
                            MMHelpers.TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Error);
                    }
                    else if (result == CommandResult.Cancelled)
                        MMHelpers.TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Cancel);
                    else if (result == CommandResult.Successful)
                        MMHelpers.TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Normal);
                }
            }
            finally
            {
                MMAppContext.Instance.EventHandlers.RestoreAllEventsEnabledState(_key);
                base.endExecution(result);
            }
        }

        /// <summary>
        /// With the list item at hand (the second constructor) the topic is updated at once; otherwise the item is
        /// read first (CommandExecutionAsync).
        /// </summary>
        protected override bool startExecution()
        {
            // The mode is chosen on each run from whether the item is known, whichever constructor
            // was used.
            m_asyncExecution = _spItem == null;
            // Short-circuits: if the base start fails no update runs, and in asynchronous mode the
            // update is left to CommandExecutionAsync.
            return base.startExecution() && (m_asyncExecution || TransactionPerformUpdate());
        }

        /// <summary>Writes the SharePoint item into the topic in one undoable map transaction.</summary>
        private bool TransactionPerformUpdate()
        {
            return PerformMapTransaction(performUpdate, Properties.Resources.UndoCaption_RefreshList);
        }

        private void setBusyVariation(Document doc)
        {
            MMHelpers.TopicVariation.SetVariation(_itemTopic, MMUtils.SPMapPartVariation.Busy, Properties.Resources.ActivityText_RefreshLinkedText);
        }

        protected override async Task<bool> CommandExecutionAsync()
        {
            bool result = false;
            try
            {
                // The retriever gets this command's key and the shared error collection, so an
                // ItemDoesNotExist it records reaches endExecution.
                SPItemRetriever itemRetriever = new(MMUtils.GetMapIdentifier(_itemTopicDocument), _itemTopic.Guid, _key, MMHelpers.MMTopic.GetTopicTitle(_itemTopic), null, this._errors);

                var tcs = new TaskCompletionSource<bool>();

                // Completes the task when the retriever finishes, so the finish can be awaited.
                void itemRetrieverExecutionFinished(object sender) => tcs.SetResult(true);

                _subCommands.TryAdd(itemRetriever, 0);

                // Subscribed before Execute, so a finish raised during Execute still completes the
                // task.
                itemRetriever.ExecutionFinished += itemRetrieverExecutionFinished;

                result = itemRetriever.Execute();

                // The task is awaited only when Execute reports success; otherwise it might never
                // complete, and false is returned.
                if (result)
                {
                    await tcs.Task;

                    try
                    {
                        itemRetriever.ExecutionFinished -= itemRetrieverExecutionFinished;

                        // A cancelled or failed retrieval ends the command with the matching
                        // result before any topic change.
                        if (itemRetriever.Cancelled)
                        {
                            endExecution(CommandResult.Cancelled);
                            return result;
                        }
                        else if (!itemRetriever.Success)
                        {
                            endExecution(CommandResult.Failed);
                            return result;
                        }

                        _spItem = itemRetriever.SPItem;
                        _spList = itemRetriever.SPList;
                        if (_spItem == null)
                        {
                            // A successful retrieval with no item records ItemDoesNotExist in the
                            // shared errors, which endExecution maps to the Deleted variation on
                            // failure.
                            handleError(CommandErrors.ErrorCode.ItemDoesNotExist, string.Empty);
                            return result;
                        }

                        // A mapping passed in is reused; otherwise the list's mapping is fetched
                        // or created for this topic.
                        if (_fieldMapping == null || !_fieldMapping.Any())
                            _fieldMapping = MMUtils.GetOrCreateMappings(_spList, _itemTopic, _itemTopicDocument);

                        // Last cancellation check before the map is modified. The
                        // OperationCanceledException is rethrown below rather than recorded as an
                        // error.
                        CancellationToken.ThrowIfCancellationRequested();

                        TransactionPerformUpdate();
                    }
                    catch (OperationCanceledException)
                    {
                        throw;
                    }
                    catch (Exception ex)
                    {
                        result = false;
                        handleError(CommandErrors.SPOperation.UpdateItem, CommandErrors.ErrorCode.Unknown, ex.Message, _spContext);
                    }
                }
            }
            finally
            {
                // Restores any events suspended under _key, also after an exception or an early
                // return.
                MMAppContext.Instance.EventHandlers.RestoreAllEventsEnabledState(_key);
            }

            return result;
        }
    }
}
