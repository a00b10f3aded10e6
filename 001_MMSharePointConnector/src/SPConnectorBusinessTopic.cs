/*
 * Registers a custom business type for map part topics with the host application, with a site
 * connections property, four status variations (waiting, busy, cancelled, error) and three
 * commands, and removes them all again on disconnect. Connect must run before any of its events or
 * commands can fire, and Disconnect releases the same COM objects that Connect created. When a map
 * part topic is added, or the host asks for a refresh, FireTopicRefresh raises TopicRefresh with a
 * handler that sends a feedback event once the sync command finishes. CreateMapPart builds a new
 * map part inside a map transaction and turns off added-topic handling while it does, so the new
 * topic is refreshed by its own explicit call instead.
 */
using MMSharePointConnector.Commands;
using MMSharePointConnector.MMHelpers;
using Elnerex.MindManager.Interop;
using System.Drawing;
using System.Runtime.InteropServices;
using Elnerex;
using System;
using MMSharePointConnector.Properties;
using MMSharePointConnector.Data;

namespace MMSharePointConnector
{
    #region Comment
    //Register the Add-In's business objects and custom properties. Responds to toolbar buttons.
    #endregion
    public class SPConnectorBusinessTopic
    {
        #region Attribute

        /// <summary>
        /// The business type URI is the add-in base URI plus a fixed suffix.
        /// GetSPAIBusinessTopicUri returns it, and every variation URI is built from it.
        /// </summary>
        public static readonly string SPAIBusinessTopicUri = MMUtils.BaseAddInUri + @"//BusinessTopics//SyncDef";
        private const string BusTopicUriQualifier = @"//BusinessTopics//SyncDef";

        /// <summary>
        /// Stays null until Connect registers the type. While it is null, Connect stops early and
        /// Disconnect skips the event, variation and unregister steps.
        /// </summary>
        private BusinessType _spaiConnectorBizType = null;
        private BusinessTypeRegistry _busTypeRegistry = null;
        private CustomPropertiesDefinition _custPropsDefinition = null;
        private DataContainerDefinition _dataContainerDefinition = null;

        /// <summary>
        /// Set by Connect and kept only so that Disconnect can release these COM references and
        /// clear them.
        /// </summary>
        private BusinessTypeVariation _waitingVariation;
        private BusinessTypeVariation _busyVariation;
        private BusinessTypeVariation _cancelVariation;
        private BusinessTypeVariation _errorVariation;

        /// <summary>
        /// Created in Connect. deleteCommand sets each field to null after deleting the command, so
        /// a second Disconnect skips them.
        /// </summary>
        private Command _commandGetErrorDetails = null;
        private Command _commandCancel = null;
        private Command _commandDisconnectFromSP = null;

        private Control _cancelButton = null;
        private Control _disconnectButton = null;

        // Feature which permits to bypass event handling for newly created map part types
        internal bool HandleNewBusinessTopicEvent { get; set; } = true;

        #endregion

        #region Event handling

        /// <summary>
        /// The optional handler removes itself from an SPCommand's ExecutionFinished event, so a
        /// listener is expected to subscribe it to the sync command it starts for the topic.
        /// </summary>
        public delegate void TopicRefreshEventHandler(string mapIdentifier, string topicGuid, string topicTitle, ExecutionFinishedEventHandler syncFinishedHandler = null);
        public event TopicRefreshEventHandler TopicRefresh;

        #endregion

        #region Member functions

        /// <summary>
        /// Adds a variation under a URI built from the type URI and the variation, using the cached
        /// icon path and the given tooltip. When the uncached path differs from the cached one, an
        /// extra icon named SPDocuments is added with the uncached path. The icons collection and
        /// the new icon are both wrapped, so their COM references are released as soon as the using
        /// blocks end.
        /// </summary>
        private BusinessTypeVariation createVariation(MMUtils.SPMapPartVariation variation, string tooltip)
        {
            string path = TopicVariation.GetSPAIMapPartIconPath(variation, true /* useCache */, true /* worker */);
            // Create variation
            var btValiation = _spaiConnectorBizType.Variations.AddVariation(TopicVariation.GetVariationUri(GetSPAIBusinessTopicUri(), variation), path);

            // Set the tooltip of the custom icon for business topic
            btValiation.ToolTip = tooltip;
            // adding custom icon with the same path didn't work, so we needed dummy icon group to workaround the issue
            string dummyPath = TopicVariation.GetSPAIMapPartIconPath(variation, false /* useCache */, true /* worker */);
            if (dummyPath != path)
            {
                using (var dummyIconsWrap = ComUtilities.CreateComObjectWrapper(btValiation.BusinessIcons))
                using (ComUtilities.CreateComObjectWrapper(dummyIconsWrap.Item.AddIcon("SPDocuments", dummyPath, tooltip))) { }
            }

            return btValiation;
        }

        /// <summary>
        /// Handles the host's refresh event for an existing part, so isNewQuery is false. Both COM
        /// arguments are released even if raising the event throws.
        /// </summary>
        private void SPConnectorTypeRefresh(Document pDocument, Topic pTopic)
        {
            try
            {
                FireTopicRefresh(pTopic, false);
            }
            finally
            {
                ComUtilities.Release(pDocument);
                ComUtilities.Release(pTopic);
            }
        }

        /// <summary>
        /// Always enabled. The click handler itself checks whether the selected topic is in the
        /// Error variation.
        /// </summary>
        private void _command_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            pEnabled = true;
        }

        private void _command_UpdateCommand()
        {
        }

        /// <summary>
        /// Shows the stored error details only when the selected topic is in the Error variation
        /// and the details are not blank. In any other case the click does nothing visible.
        /// </summary>
        private void _command_Click()
        {
            Topic topic = null;

            try
            {
                topic = MMUtils.GetSelectedTopic();
                
                if (TopicVariation.GetVariation(topic) == MMUtils.SPMapPartVariation.Error)
                {
                    string errorDetails = MMUtils.GetErrorDetailsForSelectedTopic();
                    if (!Utils.IsBlank(errorDetails))
                        UIMessaging.ShowErrorMsg(errorDetails);
                }
            }
            finally
            {
                ComUtilities.Release(topic);
            }
        }

        private void _disconnectFromSP_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            Topic topic = MMUtils.GetSelectedTopic();

            try
            {
                // Enabled only when a topic is selected, its map is editable and the topic is not
                // locked. The topic is released in every case, including null.
                pEnabled = topic != null && MMUtils.IsMapEditable(topic) && !topic.IsLocked;
            }
            finally
            {
                ComUtilities.Release(topic);
            }
        }

        private void _disconnectFromSP_Click()
        {
            Topic topic = MMUtils.GetSelectedTopic();

            try
            {
                MMTopic.DisconnectFromSP(topic);
            }
            finally
            {
                ComUtilities.Release(topic);
            }
        }

        private void _commandCancel_UpdateCommand()
        {
        }

        /// <summary>
        /// Passes the selected topic to SyncManager.RemoveFromSync. UpdateState enables this
        /// command only while the topic is Busy or Waiting.
        /// </summary>
        private void _commandCancel_Click()
        {
            Topic topic = null;

            try
            {
                topic = MMUtils.GetSelectedTopic();
                SyncManager.Instance.RemoveFromSync(topic);
            }
            finally
            {
                ComUtilities.Release(topic);
            }
        }

        private void _commandCancel_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            Topic topic = null;
            try
            {
                topic = MMUtils.GetSelectedTopic();
                MMUtils.SPMapPartVariation variation = TopicVariation.GetVariation(topic);

                // Cancelling applies only to a topic that is queued (Waiting) or syncing (Busy).
                // Any other variation, such as Error or None, disables the command.
                if (variation == MMUtils.SPMapPartVariation.Busy || variation == MMUtils.SPMapPartVariation.Waiting)
                    pEnabled = true;
                else
                    pEnabled = false;
            }
            finally
            {
                ComUtilities.Release(topic);
            }
        }

        /// <summary>
        /// Refreshes a newly added map part topic as a new query. The event is ignored when the
        /// add-in is disabled, while SPAICreate has switched HandleNewBusinessTopicEvent off, when
        /// the topic is invalid, and when the topic has no stored sync definition. Any exception is
        /// shown to the user instead of being passed back to the host.
        /// </summary>
        private void _spConnectorType_BusinessTopicAdded(Document pDocument, Topic pTopic)
        {
            try
            {
                if (MMAppContext.Instance.AddInEnabled
                   && HandleNewBusinessTopicEvent
                   && ((ITopic)pTopic).IsValid == true
                   && !string.IsNullOrEmpty(MMHelpers.MMTopic.GetTopicAttrVal(pTopic, MMHelpers.MMTopic.TopicAttrs.SyncDefinition)) // Important to ignore temporary new topic for the update dialog
                )
                {
                    Logging.Log("Calling refresh");
                    FireTopicRefresh(pTopic, true);
                }
            }
            catch (Exception e)
            {
                UIMessaging.ShowErrorMsg(e.Message);
            }

        }

        /// <summary>
        /// Raises TopicRefresh unless the map's refresh is delayed or the map is recovering; in
        /// those cases nothing is raised and the handler is dropped. The handler chooses the
        /// feedback action: a failed command gives QueryFailed, and a successful one gives
        /// QuerySucceded for a new query or QueryRefreshed otherwise. For example, the first
        /// successful sync of a part built by SPAICreate sends QuerySucceded together with its sync
        /// definition.
        /// </summary>
        internal void FireTopicRefresh(Topic aTopic, bool isNewQuery)
        {
            ExecutionFinishedEventHandler syncFinishedHandler = null;
            // Declared on its own line first so that the lambda can refer to itself when it
            // unsubscribes.
            syncFinishedHandler = (sender) =>
            {
                SPCommand command = sender as SPCommand;
                if (command != null)
                {
                    command.ExecutionFinished -= syncFinishedHandler;
                    EmjFeedbackAction action = !command.Success
                        ? EmjFeedbackAction.QueryFailed
                        : (isNewQuery ? EmjFeedbackAction.QuerySucceded : EmjFeedbackAction.QueryRefreshed);
                    // A sync definition is sent only for new queries, and only when the sender is
                    // a MapPartSynchronizer with a refresh context. Otherwise null is sent.
                    SyncDefinition syncDef = isNewQuery ? (sender as MapPartSynchronizer)?.RefreshContext?.SyncDef : null;
                    // The document reference is wrapped so that it is released once the event has
                    // been sent.
                    using (var docWrap = ComUtilities.CreateComObjectWrapper(aTopic.Document))
                    {
                        FeedbackManagerWrapper.SendEvent(docWrap.Item, action, syncDef);
                    }
                }
            };

            string mapIdentifier = MMUtils.GetMapIdentifierFromTopic(aTopic);
            if (!SyncManager.Instance.IsMapRefreshDelayed(mapIdentifier) && !MMAppContext.Instance.IsMapRecovering(mapIdentifier))
            {
                TopicRefresh?.Invoke(mapIdentifier, aTopic.Guid, MMTopic.GetTopicTitle(aTopic), syncFinishedHandler);
            }
        }

        /// <summary>
        /// Failures here and in unregisterBusinessType are only logged, so the rest of the teardown
        /// in Disconnect still runs.
        /// </summary>
        private void removeAllVariations()
        {
            try
            {
                _spaiConnectorBizType.Variations.RemoveAll();
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Unregistering business topic");
            }
        }

        private void unregisterBusinessType(Application app)
        {
            try
            {
                app.BusinessTypeRegistry.UnRegisterBusinessType(GetSPAIBusinessTopicUri());
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Unregistering business topic");
            }
        }

        /// <summary>
        /// If the host reports that the type is already registered (detected by the message text),
        /// it is unregistered and registered again. Any other failure leaves _spaiConnectorBizType
        /// null, which makes Connect return without setting anything up.
        /// </summary>
        private void registerSPAIBusinessType()
        {
            try
            {
                _spaiConnectorBizType = _busTypeRegistry.RegisterBusinessType(GetSPAIBusinessTopicUri(), string.Empty);
            }
            catch (Exception e)
            {
                if (e.Message.IndexOf("Business type already registered") >= 0)
                {
                    _busTypeRegistry.UnRegisterBusinessType(GetSPAIBusinessTopicUri());
                    _spaiConnectorBizType = _busTypeRegistry.RegisterBusinessType(GetSPAIBusinessTopicUri(), string.Empty);
                }
            }
        }

        /// <summary>
        /// Adds a site connections custom property to the type's data container: multi-line text,
        /// editable, and marked basic. The properties definition is released in the finally block
        /// whether or not adding it succeeds.
        /// </summary>
        private void addCustomProperties()
        {
            CustomPropertiesDefinition custPropsDefinition = null;
            try
            {
                custPropsDefinition = _spaiConnectorBizType.DataContainerDefinition.CustomPropertiesDefinition;
                CustomPropertyDefinition siteConnectionsProperty = custPropsDefinition.CustomPropertyDefinitionCollection.AddCustomPropertyDefinition("SPSiteConnections", Resources.MapPart_PropertyNameSC);
                siteConnectionsProperty.Format.FormatType = MmCustomPropertyFormatType.mmCustomPropertyFormatTypeMultiLineText;
                siteConnectionsProperty.ReadOnly = false;
                siteConnectionsProperty.Basic = true;
            }
            finally
            {
                ComUtilities.Release(custPropsDefinition);
                custPropsDefinition = null;
            }
        }

        #endregion

        #region Connection

        /// <summary>
        /// Registers the map part business type with its site connections property and variations,
        /// and hooks its events: a map part topic added to a map, and the host's refresh of one.
        /// </summary>
        public void Connect(Application app)
        {
            // The order matters because properties, variations, events and commands all hang off
            // the registered type.
            _busTypeRegistry = app.BusinessTypeRegistry;
            registerSPAIBusinessType();
            // Registration failed, so no property, variation, event hook or command is created.
            if (_spaiConnectorBizType == null)
                return;
            addCustomProperties();
            _waitingVariation = createVariation(MMUtils.SPMapPartVariation.Waiting, Resources.VariationToolTip_Waiting);
            _busyVariation = createVariation(MMUtils.SPMapPartVariation.Busy, Resources.VariationToolTip_Busy);
            _cancelVariation = createVariation(MMUtils.SPMapPartVariation.Cancel, Resources.VariationToolTip_Cancelled);
            _errorVariation = createVariation(MMUtils.SPMapPartVariation.Error, Resources.VariationToolTip_Error);
            var events = (IBusinessTypeEvents_Event)_spaiConnectorBizType;
            events.BusinessTopicAdded += _spConnectorType_BusinessTopicAdded;
            events.Refresh += SPConnectorTypeRefresh;
            // The error details and disconnect commands share the empty update-command handler,
            // while cancel has its own. Disconnect must pass the same pairs when it deletes them.
            _commandGetErrorDetails = CreateCommand(app, Resources.Cmd_GetErrorDetails_Title, _command_Click, _command_UpdateState, _command_UpdateCommand);
            _commandCancel = CreateCommand(app, Resources.Cmd_Cancel_Refresh, _commandCancel_Click, _commandCancel_UpdateState, _commandCancel_UpdateCommand);
            _commandDisconnectFromSP = CreateCommand(app, Resources.LinkedTopicContext_Disconnect, _disconnectFromSP_Click, _disconnectFromSP_UpdateState, _command_UpdateCommand);
        }

        /// <summary>A command of the map part topics (error details, cancel sync, disconnect) or of the control strip
        /// (its internal name prefixed), with its events hooked.</summary>
        internal static Command CreateCommand(Application app, string caption, ICommandEvents_ClickEventHandler click,
            ICommandEvents_UpdateStateEventHandler updateState, ICommandEvents_UpdateCommandEventHandler updateCommand, string namePrefix = "")
        {
            // The internal name is derived from the prefix plus the caption, while only the
            // caption is displayed.
            Command command = app.Commands.Add(SPConnectorAddIn.AddInProgId, MMUtils.GetInternalCommandName(namePrefix + caption));
            command.Caption = caption;
            var events = (ICommandEvents_Event)command;
            events.Click += click;
            events.UpdateState += updateState;
            events.UpdateCommand += updateCommand;
            return command;
        }

        /// <summary>
        /// Unhooks the same handlers that CreateCommand attached, deletes and releases the command,
        /// and clears the caller's field through ref. A null field is skipped.
        /// </summary>
        private void deleteCommand(ref Command command, ICommandEvents_ClickEventHandler click,
            ICommandEvents_UpdateStateEventHandler updateState, ICommandEvents_UpdateCommandEventHandler updateCommand)
        {
            if (command == null)
                return;
            var events = (ICommandEvents_Event)command;
            events.Click -= click;
            events.UpdateState -= updateState;
            events.UpdateCommand -= updateCommand;
            command.Delete();
            ComUtilities.Release(command);
            command = null;
        }

        /// <summary>
        /// Deletes the commands first, then unhooks the type's events, removes its variations and
        /// unregisters it. The finally block releases the variation and type references and clears
        /// the fields even if an earlier step throws.
        /// </summary>
        public void Disconnect(Application app)
        {
            try
            {
                deleteCommand(ref _commandGetErrorDetails, _command_Click, _command_UpdateState, _command_UpdateCommand);
                deleteCommand(ref _commandCancel, _commandCancel_Click, _commandCancel_UpdateState, _commandCancel_UpdateCommand);
                deleteCommand(ref _commandDisconnectFromSP, _disconnectFromSP_Click, _disconnectFromSP_UpdateState, _command_UpdateCommand);
                if (_spaiConnectorBizType != null)
                {
                    var events = (IBusinessTypeEvents_Event)_spaiConnectorBizType;
                    events.BusinessTopicAdded -= _spConnectorType_BusinessTopicAdded;
                    events.Refresh -= SPConnectorTypeRefresh;
                    removeAllVariations();
                    unregisterBusinessType(app);
                }
            }
            finally
            {
                ComUtilities.Release(_waitingVariation);
                ComUtilities.Release(_busyVariation);
                ComUtilities.Release(_cancelVariation);
                ComUtilities.Release(_errorVariation);
                _waitingVariation = _busyVariation = _cancelVariation = _errorVariation = null;
                ComUtilities.Release(_spaiConnectorBizType);
                _spaiConnectorBizType = null;
                _busTypeRegistry = null;
            }
        }

        /// <summary>
        /// Asks for the query of a new map part (lists or document libraries) and creates the map
        /// part topic with it in one undoable map transaction; the new part then refreshes.
        /// </summary>
        public void CreateMapPart(Document doc, UI_Components.View_Models.QueryFilterType filterType)
        {
            CreateMapPart(doc, MMUtils.CreateQuery(filterType));
        }

        /// <summary>The map part of a query the window made (none when it was cancelled).</summary>
        internal void CreateMapPart(Document doc, SyncDefinition syncDef)
        {
            if (syncDef != null)
            {
                // With checkForDashboard set to true, a part created under the dashboard takes the
                // dashboard's site connections. Execute runs inside a transaction on this map,
                // labelled with the map part resource name.
                var create = new SPAICreate(syncDef, true);
                TransactionManager.Instance.PerformTransaction(MMUtils.GetMapIdentifier(doc), create.Execute,
                    Resources.SharePointMapPart, true);
            }
        }

        #endregion

        #region Class functions

        /// <summary>
        /// Reads the variation from the business topic's type URI and variation URI. Any failure is
        /// logged and None is returned.
        /// </summary>
        internal static MMUtils.SPMapPartVariation GetTopicVariation(Topic aBusinessTopic)
        {
            MMUtils.SPMapPartVariation variation = MMUtils.SPMapPartVariation.None;

            try
            {
                using (var topicWrap = ComUtilities.CreateComObjectWrapper(aBusinessTopic.BusinessTopic))
                {
                    variation = TopicVariation.GetVariationFromUri(topicWrap.Item.BusinessTypeUri, topicWrap.Item.BusinessTypeVariationUri);
                }
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Error getting topic variation");
            }

            return variation;
        }

        public static string GetSPAIBusinessTopicUri()
        {
            return SPAIBusinessTopicUri;
        }

        #endregion

        #region Action classes

        /// <summary>
        /// Turns the topic with the given GUID, searched among all topics of the map, into a map
        /// part by setting its business type URI. An unknown GUID does nothing, and exceptions go
        /// to the error handler along with the initialization message.
        /// </summary>
        private class SetConnector
        {
            private string _guid;

            public SetConnector(string guid)
            {
                _guid = guid;
            }

            public void Execute(IDocument doc)
            {
                Topic topic = null;
                try
                {
                    topic = (Topic)doc.Range(MmRange.mmRangeAllTopics).FindByGuid(_guid);

                    if (topic != null)
                    {
                        // let the business topic handle the define the icons, so the dashboard won't require these icons
                        topic.BusinessTopic.BusinessTypeUri = SPConnectorBusinessTopic.GetSPAIBusinessTopicUri();
                    }
                }
                catch (Exception e)
                {
                    ErrorHandling.HandleException(e, Utils.StringFormat(Resources.ErrMsg_Initialization,
                        Resources.SharePointMapPart, e.Message), true);
                }
                finally
                {
                    ComUtilities.Release(topic);
                    topic = null;
                }
            }
        }

        /// <summary>
        /// Runs inside a map transaction. It creates the map part topic for a sync definition,
        /// stores the definition on that topic and refreshes it.
        /// </summary>
        private class SPAICreate
        {
            private SyncDefinition m_syncDef;
            private bool m_checkForDashboard;

            public SPAICreate(SyncDefinition syncDef, bool checkForDashboard)
            {
                m_syncDef = syncDef;
                m_checkForDashboard = checkForDashboard;
            }

            public void Execute(Document doc)
            {
                string mapPartText = string.Empty;
                try
                {
                    // Switch off handling of new business topic events, then restore the previous value on exiting this block.
                    using (var raiiWrapper = new RAIIGuard<bool>(
                       () =>
                       {
                           // The previous value is saved and restored, not forced back to true, so
                           // a create running while handling is already off leaves it off.
                           bool prevValue = MMAppContext.Instance.SPAIBusinessTopic.HandleNewBusinessTopicEvent;
                           MMAppContext.Instance.SPAIBusinessTopic.HandleNewBusinessTopicEvent = false;
                           return prevValue;
                       },
                       (prevValue) => MMAppContext.Instance.SPAIBusinessTopic.HandleNewBusinessTopicEvent = prevValue))
                    {

                        // If creation does not give a valid topic, nothing is stored and no
                        // refresh is fired.
                        using (var map = ComUtilities.CreateComObjectWrapper(MMUtils.CreateSPAIMapPart(doc, m_syncDef.SyncDefType, true)))
                        {
                            if (map.IsValid)
                            {
                                // Kept so the error message can name the part if a later step
                                // throws.
                                mapPartText = map.Item.Text;
                                //hack - fix up map def if config dashboard is the parent
                                if (m_checkForDashboard && MMHelpers.MMTopic.IsDashboardChild(map.Item))
                                {
                                    // The dashboard's own sync definition is read from the central
                                    // topic. Its site connections and sub-site setting replace
                                    // this query's, and editing of the connections is then turned
                                    // off.
                                    using (var root = ComUtilities.CreateComObjectWrapper(doc.CentralTopic))
                                    {
                                        SyncDefinition dashSyncDef = MMUtils.GetSyncDefinition(root.Item, true);
                                        m_syncDef.SiteConnections = dashSyncDef.SiteConnections;
                                        m_syncDef.IncludeSubSites = dashSyncDef.IncludeSubSites;
                                        m_syncDef.AllowEditSiteConnections = false;
                                    }

                                }

                                // The connections property, the list of part GUIDs and the
                                // QuerySelected feedback are updated only when storing the
                                // definition succeeds. The refresh below runs either way.
                                if (SyncDefinition.StoreWithTopic(map.Item, m_syncDef, false))
                                {
                                    // always store to correct site connection
                                    MMUtils.SetSiteConnectionsProperty(m_syncDef, map.Item);

                                    MMUtils.AddSPAIMapPartGuid(doc, map.Item.Guid);
                                    // always happens for new topics
                                    FeedbackManagerWrapper.SendEvent(doc, EmjFeedbackAction.QuerySelected, m_syncDef);
                                }

                                // Called directly because added-topic handling is switched off for
                                // the duration of this block, so the added event does not refresh
                                // this topic.
                                MMAppContext.Instance.SPAIBusinessTopic.FireTopicRefresh(map.Item, true);
                            }
                        }


                    }

                }
                catch (Exception e)
                {
                    // The part's text in this message stays empty if the failure happened before
                    // the topic was created.
                    UIMessaging.ShowErrorMsg(Utils.StringFormat(Resources.ErrMsg_EditMapPart,
                       mapPartText, e.Message));
                }

            }

        }

        /// <summary>
        /// Deletes the topic with the given GUID from the document and releases the topic reference
        /// afterwards.
        /// </summary>
        private class TopicDelete
        {
            private string _topicGuid = string.Empty;

            public TopicDelete(string topicGuid)
            {
                _topicGuid = topicGuid;
            }

            public void Execute(IDocument doc)
            {
                Topic topic = null;

                try
                {
                    topic = MMUtils.FindTopicByGuid(doc, _topicGuid);
                    topic.Delete();
                }
                finally
                {
                    ComUtilities.Release(topic);
                }
            }
        }

        #endregion
    }
}
