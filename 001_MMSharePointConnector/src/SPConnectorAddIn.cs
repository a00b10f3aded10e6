using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using Extensibility;
using Elnerex.IO.Utilities;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Commands;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.UI_Components;
using MMSharePointConnector.Utilities;
using Application = Elnerex.MindManager.Interop.Application;

namespace MMSharePointConnector
{
    /// <summary>
    /// The add-in class the host loads (by its ProgId): on connection it starts logging, loads the site
    /// connections, registers the business types, control strips, document events, ribbon commands and
    /// option pane, and fills MMAppContext; on disconnection it saves the logs and disposes the context.
    /// </summary>
    [ComVisible(true),
    Guid("5C1D2A0E-7B7F-4C52-9C1B-3E2D5A6F8B41"),
    ProgId(AddInProgId)]
    public class SPConnectorAddIn : IDTExtensibility2
    {
        /// <summary>The add-in's registration name (Utils.SPConnectorRegistryName) with the host's major version.</summary>
        public const string AddInProgId = Utils.SPConnectorRegistryName + ".26";

        private MMUICommands _uiCommands;
        private frmOptionPane _optionPaneControl;
        private NestedReporterUIController _reporterUIController;

        public void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
        {
            // MMAppContext keeps the context of the thread it is first used on as the UI thread's, so the
            // host's UI thread gets its WinForms context before connect uses MMAppContext.
            if (SynchronizationContext.Current == null)
                SynchronizationContext.SetSynchronizationContext(new System.Windows.Forms.WindowsFormsSynchronizationContext());
            connect((Application)Application, ConnectMode);
        }

        private void connect(Application app, ext_ConnectMode ConnectMode)
        {
            MMAppContext context = MMAppContext.Instance;
            context.MMApp = app;
            Logging.Initialize();
            Logging.Log("Connecting " + Utils.GetAppName() + " (" + ConnectMode + ")");
            Utils.ParentWindow = new DraraVan.Utilities.Win32Window(new IntPtr(app.hWnd));
            RestSyncronizationContext.SetSynchronizationContext();

            initializeReporters(context);
            initialize(Resources.General_SiteConnections, () =>
            {
                MMUtils.InstallSiteConnectionsFile();
                AppSiteConnections.Load();
            });
            initialize(Resources.SharePointMapPart, () =>
            {
                context.SPAIBusinessTopic = new SPConnectorBusinessTopic();
                context.SPAIBusinessTopic.TopicRefresh += SyncManager.Instance.AddSyncToQueue;
                context.SPAIBusinessTopic.Connect(app);
                context.DashboardBusinessTopic = new SPDashboardBusinessTopic();
                context.DashboardBusinessTopic.Connect(app);
                context.LinkedBusinessTopic = new SPLinkedBusinessTopic();
                context.LinkedBusinessTopic.Connect(app);
            });
            initialize(Resources.ControlStripIcon_ToolTip, () =>
            {
                context.SPControlStrips = new SPAIControlStrips();
                context.SPControlStrips.Connect(app);
            });
            initialize(Utils.GetAppName(), () =>
            {
                context.EmbeddedBrowser = new MMEmbeddedBrowser();
                context.EmbeddedBrowser.Initialize(app);
            });
            initialize(Utils.GetAppName(), () => registerEvents(context));
            initialize(Utils.GetAppName(), () =>
            {
                _uiCommands = new MMUICommands { DoWorkInBackground = false };
                _uiCommands.StartWork();
                if (!_uiCommands.Success)
                    Logging.LogError(Resources.ErrMsg_AddingRibbonCommands);
            });
            initialize(Resources.OptionPane_TabTitle, () => createOptionPane(app, context));
            initialize(Utils.GetAppName(), () =>
            {
                SyncManager.Instance.InitializePeriodicRefresh();
                new SPHiveWorker { DoWorkInBackground = false }.StartWork();
            });
        }

        public void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
        {
            try
            {
                Logging.Log("Disconnecting " + Utils.GetAppName() + " (" + RemoveMode + ")");
                SyncManager.Instance.CancelAll();
                _uiCommands?.CleanUp();
                _uiCommands = null;
                MMAppContext.Instance.OptionPane?.Delete();
                _optionPaneControl?.Dispose();
                _optionPaneControl = null;
                _reporterUIController?.ReporterUI?.Close();
                _reporterUIController = null;

                MMUtils.SaveXMLLog();
                MMAppContext.Instance.TWSSLogReporter?.Dispose();
                MMAppContext.Instance.TWSSLogReporter = null;
                MMAppContext.Instance.XmlReporter = null;
                MMAppContext.Instance.Dispose();
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, Resources.ErrMsg_ClosingAddIn);
            }
            finally
            {
                Logging.Shutdown();
            }
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        public void OnStartupComplete(ref Array custom)
        {
        }

        public void OnBeginShutdown(ref Array custom)
        {
        }

        /// <summary>
        /// The activity reporter every command reports to, the XML activity log and the standard log
        /// behind it, and the activity window when the settings ask for it.
        /// </summary>
        private void initializeReporters(MMAppContext context)
        {
            context.AddInReporter = new NestedActivityReporter();
            context.TWSSLogReporter = new NestedLogReporter(context.AddInReporter);
            initialize(Utils.GetAppName(), () =>
            {
                string xmlLogPath = Path.Combine(MMUtils.GetPath(MMUtils.SPAIDirectory.Logging, true), "SyncActivity");
                context.XmlReporter = new XmlActivityReporter(context.AddInReporter, xmlLogPath)
                {
                    SaveOnEveryUpdate = Settings.Default.SaveXmlFileOnEveryUpdate
                };
                if (Settings.Default.ShowSyncActivityWindow)
                {
                    var reporterWindow = new frmAddInReporter();
                    _reporterUIController = new NestedReporterUIController(context.AddInReporter, reporterWindow);
                    reporterWindow.Show(Utils.ParentWindow);
                }
            });
        }

        /// <summary>
        /// Keeps track of the open maps (for the periodic refresh): a map opened or created joins it,
        /// a closed map leaves it and its running refreshes are cancelled.
        /// </summary>
        private static void registerEvents(MMAppContext context)
        {
            context.EventHandlers = new MMEventHandlers();
            context.EventHandlers.RegisterMMEvent(MmDocumentEventFlags.mmEventFlagDocumentOpened, false, true, null, onDocumentOpened);
            context.EventHandlers.RegisterMMEvent(MmDocumentEventFlags.mmEventFlagDocumentAdded, false, true, null, onDocumentOpened);
            context.EventHandlers.RegisterMMEvent(MmDocumentEventFlags.mmEventFlagDocumentClosed, true, false, null, onDocumentClosed);
            context.EventHandlers.RegisterMMEvent(MmDocumentEventFlags.mmEventFlagTopicChanged, true, true, null, onTopicChanged);
        }

        /// <summary>What a synchronised topic held before the change that is under way, by topic guid.</summary>
        private static readonly Dictionary<string, BidirectionalTopicData> s_topicsBeforeChange = new Dictionary<string, BidirectionalTopicData>();

        /// <summary>
        /// Two-way sync: before a synchronised topic of an editable map changes its data is kept (BeforeChanges counts
        /// nested changes); after the last change, a topic whose data differs is queued to update its list item.
        /// </summary>
        private static void onTopicChanged(int eventFlag, MmEventTime time, object pSource, ref object pExtra)
        {
            if (!(pSource is Topic topic) || !MMAppContext.Instance.EventHandlers.IsTopicEnabled(topic.Guid))
                return;
            s_topicsBeforeChange.TryGetValue(topic.Guid, out BidirectionalTopicData before);
            if (time == MmEventTime.mmEventTimeBefore)
            {
                if (before != null)
                    before.BeforeChanges++;
                else if (MMTopic.IsBidirectionalTopicType(topic) && MMUtils.IsMapEditable(topic))
                    s_topicsBeforeChange[topic.Guid] = new BidirectionalTopicData(topic) { BeforeChanges = 1 };
            }
            else if (before != null && --before.BeforeChanges == 0)
            {
                s_topicsBeforeChange.Remove(topic.Guid);
                if (before.IsChanged(topic))
                {
                    SyncManager.Instance.AddParentToBusyList(topic);
                    SyncManager.Instance.AddUpdateToQueue(topic, before);
                }
            }
        }

        private static void onDocumentOpened(int eventFlag, MmEventTime time, object pSource, ref object pExtra)
        {
            if (!(pSource is Document document))
                return;
            string mapIdentifier = MMUtils.GetMapIdentifier(document);
            MMAppContext.Instance.AddOpenMap(mapIdentifier, false);
            if (Settings.Default.PeriodicRefreshEnabled)
                SyncManager.Instance.AddToPeriodicRefresh(mapIdentifier);
        }

        private static void onDocumentClosed(int eventFlag, MmEventTime time, object pSource, ref object pExtra)
        {
            if (!(pSource is Document document))
                return;
            string mapIdentifier = MMUtils.GetMapIdentifier(document);
            SyncManager.Instance.CancelMapCommands(mapIdentifier);
            SyncManager.Instance.RemoveDelayedMapRefresh(mapIdentifier);
            SyncManager.Instance.RemoveFromPeriodicRefresh(mapIdentifier);
            MMAppContext.Instance.RemoveOpenMap(mapIdentifier);
        }

        /// <summary>The add-in's page in the host's options: the site connection manager.</summary>
        private void createOptionPane(Application app, MMAppContext context)
        {
            var creator = new MMOptionPaneCreator { DoWorkInBackground = false };
            creator.StartWork();
            _optionPaneControl = creator.OptionPaneControl;
            OptionPane optionPane = app.OptionPanes.Add(_optionPaneControl.Handle.ToInt32(), Resources.OptionPane_TabTitle);
            optionPane.Initialize += _optionPaneControl.InitializeOptions;
            optionPane.Submit += _optionPaneControl.SubmitOptions;
            context.OptionPane = optionPane;
        }

        /// <summary>A part that fails to start is logged; the others still start.</summary>
        private static void initialize(string part, Action start)
        {
            try
            {
                start();
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex, Utils.StringFormat(Resources.ErrMsg_Initialization, part, ex.Message), false);
            }
        }
    }
}
