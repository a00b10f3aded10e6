/*
 * Registers the add-in's SharePoint ribbon commands and implements their click and enable-state
 * handlers. Add either reuses an MMUICommand that already has the same caption, by adding its host
 * command as another button, or creates a new one and keeps it in _uiCommands. addButtonToRibbon
 * puts the main SharePoint button into a ribbon group and fills its submenu with send, map-part,
 * site-management and refresh entries, each tied to one of the click handlers below. The handlers
 * work on the active document and selection through MMUtils, SyncManager and the shared
 * SPAIBusinessTopic, and refresh results are reported through FeedbackManagerWrapper.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using MMSharePointConnector.Commands;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;
using MMSharePointConnector.UI_Components.View_Models;
using MMSharePointConnector.Utilities;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector
{
    internal partial class MMUICommands : SPAIBackGroundWorker
    {
        private Control _mainSPDocumentListsDropdown = null;

        private Control _taskSPDocumentListsDropdown = null;

        /// <summary>
        /// Host command behind the main SharePoint button; addButtonToRibbon adds it to a group, so
        /// it must be set before that call, and _SPDocumentCommand_UpdateState switches its ribbon
        /// visibility.
        /// </summary>
        private Command _mainSPDocumentListsCommand;
        /// <summary>
        /// Holds one MMUICommand per distinct caption; Add searches it by CommandName before
        /// creating anything.
        /// </summary>
        private List<MMUICommand> _uiCommands;

        private const string ribbonSendToGroupUri = "http://www.elnerex.com/MindManager/Ribbon/2007/SendTasksToGroup";
        private const string ribbonQueriesGroupUri = "http://www.elnerex.com/MindManager/Ribbon/2007/QueriesGroup";

        public MMUICommands()
        {
            _uiCommands = new List<MMUICommand>();
            // Sets the inherited description of the operation this worker performs.
            _logOperationDescription = "Adding Ribbon Commands";
        }

        /// <summary>
        /// Convenience overload with no dynamic menu and enable state judged from the single
        /// selected topic only.
        /// </summary>
        public void Add(string cmdName, string cmdToolTipShort, string cmdToolTipLong, string accelerator,
                        MMUICommand.CommandScope location, MMUICommand.commandCallback commandMethod,
                        Controls ctrlCollection)
        {
            Add(cmdName, cmdToolTipShort, cmdToolTipLong, accelerator, location, commandMethod, ctrlCollection,
                MmDynamicMenu.mmDynamicMenuNone, false);
        }

        public void Add(string cmdName, string cmdToolTipShort, string cmdToolTipLong, string accelerator,
                        MMUICommand.CommandScope location, MMUICommand.commandCallback commandMethod,
                        Controls ctrlCollection, MmDynamicMenu dynamicMenu, bool checkAllSelectedForState)
        {
            // Matching is by caption, not internal name, so a second registration with the same
            // caption ignores its own scope, callback, tooltips and dynamic menu and only adds
            // another button for the existing host command.
            MMUICommand ui = _uiCommands.Find(uiCommand => uiCommand.CommandName == cmdName);

            if (ui != null)
            {
                // In this reuse path ctrlCollection must not be null, unlike the create path where
                // MMUICommand skips a null collection.
                ctrlCollection.AddButton(ui.MmCommand);
                return;
            }

            MMUICommand cmd = new MMUICommand(MMUtils.GetInternalCommandName(cmdName), cmdName,
                                              cmdToolTipShort, cmdToolTipLong, accelerator, location,
                                              commandMethod, ctrlCollection, dynamicMenu);

            // Set after construction; cmd_UpdateState reads this flag on each state update to
            // choose between any-selected and single-selected checks.
            cmd.UseAllSelectedToDetermineState = checkAllSelectedForState;
            _uiCommands.Add(cmd);
        }

        protected override void doWork(BackgroundWorker worker = null, DoWorkEventArgs e = null)
        {
            initializeUICommands();
        }

        private void removeSpRibbonCommands(RibbonGroup cmdRibbonGroup)
        {
            // Deletes every control in the group whose caption equals the main SharePoint button
            // title.
            foreach (Control c in cmdRibbonGroup.GroupControls)
            {
                if (
                    c.Caption.Equals(Resources.Cmd_Sharepoint_Documents_MainButton_Title))
                {
                    c.Delete();
                }
            }
        }

        private Control addButtonToRibbon(RibbonGroup ribbonGroup)
        {
            // The main button's own Controls collection becomes its submenu; the order of the Add
            // and AddSeparator calls below is the menu order: send, separator, list and document
            // map parts, separator, manage sites, refresh selected, refresh all.
            Control spCommandsBtn = ribbonGroup.GroupControls.AddButton(_mainSPDocumentListsCommand);
            MMUICommand.commandCallback _sendCB = sendTopicToSP_Click;
            
            string cmdSendToStr = Resources.SendToSPRibbon_SendBtnTitle;
            // AllNonBusinessTopics with the all-selected check enables Send when at least one
            // selected topic lacks business topic metadata; the command also appears in the Send
            // To dynamic menu.
            Add(cmdSendToStr,
                string.Empty,
                string.Empty, 
                Resources.SendToSPRibbon_SendHotKey,
                MMUICommand.CommandScope.AllNonBusinessTopics, _sendCB, spCommandsBtn.Controls, MmDynamicMenu.mmDynamicMenuSendTo, true);
            
            spCommandsBtn.Controls.AddSeparator();

            //sharepoint map parts
            Add(Resources.Cmd_Ms_List_Title_UnderSPLib,
                Resources.Cmd_SP_List_ToolTipShort,
                Resources.Cmd_SP_List_ToolTip,
                string.Empty,
                MMUICommand.CommandScope.None,
                addSPMsListMapPart_Click, spCommandsBtn.Controls);

            //document library map parts
            Add(Resources.Cmd_Document_List_Title,
                Resources.Cmd_Document_List_ToolTipShort,
                Resources.Cmd_Document_List_ToolTip,
                Resources.Cmd_List_Accelerator,
                MMUICommand.CommandScope.None,
                addDocumentListMapPart_Click, spCommandsBtn.Controls);

            spCommandsBtn.Controls.AddSeparator();
            
            Add(Resources.ManageSPSites, Resources.ManageSpSitesTooltip,
                Resources.ManageSpSitesTooltip, Resources.ManageSpSitesHotKey, MMUICommand.CommandScope.None,
                manageSpSites_Click, spCommandsBtn.Controls, MmDynamicMenu.mmDynamicMenuNone, true);

            string cmdRefreshSelectedStr = Resources.SendToSPRibbon_RefreshSelectedBtnTitle;
            string cmdRefreshAllStr = Resources.SendToSPRibbon_RefreshAllBtnTitle;

            MMUICommand.commandCallback _selRefreshCB = refreshSelected_Click;
            // AllSPCTopics with the all-selected check enables this when any selected topic is
            // synced or is a map part.
            Add(cmdRefreshSelectedStr,
                string.Empty,
                string.Empty,
                Resources.SendToSPRibbon_RefreshSelectedBtnHotkey, MMUICommand.CommandScope.AllSPCTopics,
                _selRefreshCB, spCommandsBtn.Controls, MmDynamicMenu.mmDynamicMenuNone, true);

            MMUICommand.commandCallback _allRefreshCB = refreshAll_Click;
            // Universal scope skips the document and selection checks, so this is enabled whenever
            // the add-in is enabled and the product is not expired.
            Add(cmdRefreshAllStr,
                string.Empty,
                string.Empty,
                Resources.SendToSPRibbon_RefreshAllBtnHotkey,
                MMUICommand.CommandScope.Universal, _allRefreshCB, spCommandsBtn.Controls,
                MmDynamicMenu.mmDynamicMenuNone, true);

            return spCommandsBtn;
        }

        private void _SPCommand_UpdateCommand()
        {
            //Dynamic menu will cause this to get called multiple times when user hovers over it
        }

        /// <summary>
        /// Enabled only when the add-in is enabled and the active document wrapper is valid and not
        /// a slide deck; ribbon visibility is recomputed from the edition on every call.
        /// </summary>
        private void _SPDocumentCommand_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            if (MMAppContext.Instance.AddInEnabled)
            {
                using (var acDoc = MMAppContext.Instance.MMApp.ActiveDocument.CreateComObjectWrapper())
                {
                    pEnabled = acDoc.IsValid &&
                               acDoc.Item.Type != MmDocumentType.mmDocumentTypeSlideDeck; //disable commands in decks
                }
            }
            else
                pEnabled = false;
            //Disable the button in non-Enterprise editions of MindManager
            _mainSPDocumentListsCommand.VisibleInRibbon =
                MMUtils.IsSPEnabledByEdition(MMAppContext.Instance.MMApp);
        }

        /// <summary>
        /// Creates the map part only when the active document is valid and MMUtils allows a map
        /// part there; any exception is reported with the add-map-part message rather than thrown.
        /// </summary>
        private void addMapPart(QueryFilterType filterType)
        {
            try
            {
                using (var acDoc = MMAppContext.Instance.MMApp.ActiveDocument.CreateComObjectWrapper())
                {
                    if (acDoc.IsValid && MMUtils.CanAddMapPart(acDoc.Item))
                    {
                        MMAppContext.Instance.SPAIBusinessTopic.CreateMapPart(acDoc.Item, filterType);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Resources.ErrMsg_AddingNewMapPart);
            }
        }

        /// <summary>
        /// Used to send selected topics to SharePoint from ribbon commands
        /// </summary>
        private void sendSelectedToSharePoint(bool useMsListsIcon)
        {
            // sendTopicToSP_Click always passes false here.
            MMUtils.SendTopicsToSharePoint(useMsListsIcon);
        }

        /// <summary>
        /// Called when the user clicks on the OBM button to add a new OBM/document list part.
        /// </summary>
        private void addDocumentListMapPart_Click()
        {
            addMapPart(QueryFilterType.Documents);
        }

        /// <summary>
        /// Called when the user clicks on the OBM button to add a new OBM/static list part.
        /// </summary>
        private void addSPMsListMapPart_Click()
        {
            addMapPart(QueryFilterType.MsLists);
        }

        private void sendTopicToSP_Click()
        {
            sendSelectedToSharePoint(false);
        }

        private void manageSpSites_Click()
        {
            // Does nothing when no option pane is available.
            MMAppContext.Instance.OptionPane?.Show();
        }

        private void refreshSelected_Click()
        {
            // Every selected topic, including those passed to the refresh calls, is released in
            // the finally block.
            List<Topic> selectedTopics = MMUtils.GetSelectedTopics();

            try
            {
                Document activeDoc = MMAppContext.Instance.MMApp.ActiveDocument;
                Dictionary<string, Topic> topics = new Dictionary<string, Topic>();
                // Map parts are collected first, keyed by Guid, and their lists are queued for a
                // schema refresh.
                foreach (var spaiMapPart in selectedTopics.Where(t => t.IsSPAIMapPart()))
                {
                    topics.Add(spaiMapPart.Guid, spaiMapPart);
                    MMUtils.AddSpListsToRefreshSchemaList(spaiMapPart);
                }
                // A synced topic is skipped when its owning map part is already collected, so
                // selecting map part M and topic T whose SpaiMapPartGuid equals M's Guid gives one
                // refresh, of M.
                foreach (var t in selectedTopics.Where(t => t.IsSynchronizedTopic()))
                {
                    string associatedMapPartGuid =
                        t.GetTopicAttrVal(MMTopic.TopicAttrs.SpaiMapPartGuid);
                    if (!topics.ContainsKey(associatedMapPartGuid) &&
                        !topics.ContainsKey(t.Guid))
                    {
                        topics.Add(t.Guid, t);
                        MMUtils.AddSpListsToRefreshSchemaList(t);
                    }
                }

                // Map parts are refreshed with RefreshMapPart, other topics with RefreshTopic, in
                // the order MMUtils gives; the feedback event is sent once after the loop.
                foreach (Topic t in MMUtils.SortTopicsForRefreshing(topics.Values))
                {
                    if (t.IsSPAIMapPart())
                    {
                        SyncManager.Instance.RefreshMapPart(t, true);
                    }
                    else
                    {
                        SyncManager.Instance.RefreshTopic(t);
                    }
                }
                FeedbackManagerWrapper.SendEvent(activeDoc, EmjFeedbackAction.QueryRefreshed);
            }
            catch (Exception ex)
            {
                // An exception stops the loop, so topics after the failing one are not refreshed.
                UIMessaging.ShowEx(ex, Resources.ErrMsg_RefreshingSelected);
            }
            finally
            {
                selectedTopics.ForEach(t => t.Release());
            }
        }

        private void refreshAll_Click()
        {
            Document activeDoc = MMAppContext.Instance.MMApp.ActiveDocument;
            if (activeDoc != null)
            {
                // The map is identified through MMUtils and its refresh is queued with
                // RefreshMapDelayed rather than run here.
                string mapIdentifier = MMUtils.GetMapIdentifier(activeDoc);
                SyncManager.Instance.RefreshMapDelayed(mapIdentifier);
            }


            // The refresh feedback event is sent only when the map contains SharePoint topics.
            if (activeDoc.HasSPTopics())
            {
                FeedbackManagerWrapper.SendEvent(activeDoc, EmjFeedbackAction.QueryRefreshed);
            }
        }
    }
}
