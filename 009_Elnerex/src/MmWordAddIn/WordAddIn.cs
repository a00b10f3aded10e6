/*
 * Registers the add-in's commands with a COM host and removes them again. On connection it casts
 * the host, sets the thread's UI culture to the host's language, builds the temp-file collection
 * and the library controller, then adds three commands, each as a button in one shared ribbon
 * group. Every command is kept in m_commands, and its click runs inside a handler that logs and
 * shows any exception. On disconnection the commands are deleted, groups left empty are removed
 * and the temp files are disposed. m_host must be set before any AddCommand call, because
 * AddCommand uses it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;

using Extensibility;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Controllers;
using Elnerex.MindManager.Interop;
using Elnerex.MmWordAddIn.Core;
using Elnerex.MmWordAddIn.Properties;
using Elnerex.UI.Controls;
using HostApplication = Elnerex.MindManager.Interop.Application;

namespace Elnerex.MmWordAddIn
{
    /// <summary>
    /// The add-in class of the Word add-in: on connection it adds its commands (create a map from
    /// a Word document, print notes, print outline) to the host and its ribbon, on disconnection it
    /// removes them.
    /// </summary>
    [CLSCompliant(false)]
    [ComVisible(true),
    Guid("6F3B2E71-0C4D-4A8B-9E25-D1A7C3B54F08"),
    ProgId(ProgId)]
    public class WordAddIn : IDTExtensibility2
    {
        /// <summary>
        /// Used three ways: as the COM ProgId, as the owner key in Commands.Add and as the name of
        /// the temp-file collection.
        /// </summary>
        internal const string ProgId = "Elnerex.MmWordAddIn.26";
        /// <summary>
        /// The same group URI is used on every tab, so OnDisconnection can find the add-in's group
        /// on each tab with one Find.
        /// </summary>
        private const string c_ribbonGroupUri = "urn:elnerex:mmword";

        private HostApplication m_host;
        private ApplicationController m_application;
        /// <summary>
        /// Holds every command created so far, including those made before a failure partway
        /// through OnConnection, so disconnection still deletes them.
        /// </summary>
        private readonly List<Command> m_commands = new List<Command>();

        /// <summary>
        /// The host as the add-in library shows it.
        /// </summary>
        internal IApplication Application => m_application;

        /// <summary>
        /// Created with the object rather than in OnConnection, so the catch blocks can log even
        /// when connection fails at its first step.
        /// </summary>
        internal Elnerex.AddInLibrary.ILogger Logger { get; } = new AddInLogger();

        /// <summary>
        /// The host's language, for threads the add-in starts.
        /// </summary>
        internal CultureInfo UiCulture { get; private set; }

        /// <summary>
        /// The add-in's temporary files; removed on disconnection.
        /// </summary>
        internal ITempFileCollection TempCollection { get; private set; }

        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            try
            {
                m_host = (HostApplication)application;
                UiCulture = new CultureInfo(m_host.MindManagerLanguage);
                // Must run before the AddCommand calls: Resources.Culture is null, so the captions
                // resolve through this thread's UI culture.
                Thread.CurrentThread.CurrentUICulture = UiCulture;
                TempCollection = new TempFileCollection(ProgId);
                m_application = new ApplicationController(m_host) { Logger = Logger, TempCollection = TempCollection };

                AddCommand(MmRibbonTab.mmRibbonTabExport, "CreateMapFromWord", Resources.CreateMapCommandCaption, OnCreateMap, false);
                // Passes true when there is no active map or it has no selected topics; both print
                // commands need a document, so their buttons are enabled only while one is open.
                AddCommand(MmRibbonTab.mmRibbonTabPrintPreview, "PrintNotes", Resources.PrintNotesCommandCaption, () => PrintUtils.PrintNotes(this, !HasSelection(), false), true);
                AddCommand(MmRibbonTab.mmRibbonTabPrintPreview, "PrintOutline", Resources.PrintOutlineCommandCaption, () => PrintUtils.PrintOutline(this, false), true);
            }
            catch (Exception e)
            {
                Logger.LogException(e);
                Utils.HandleError(e.Message, Resources.ImportDisplayName);
            }
        }

        public void OnDisconnection(ext_DisconnectMode disconnectMode, ref Array custom)
        {
            try
            {
                // Commands go first, so that a group's count can reach zero before the loop below
                // checks it; a group that still holds other controls is left in place.
                m_commands.ForEach(command => command.Delete());
                m_commands.Clear();
                foreach (RibbonTab tab in m_host.Ribbon.Tabs)
                {
                    RibbonGroup group = tab.Groups.Find(c_ribbonGroupUri);
                    if (group != null && group.GroupControls.Count == 0)
                        tab.Groups.Remove(group);
                }
                // Null-conditional because OnConnection may have failed before the collection was
                // created.
                TempCollection?.Dispose();
                TempCollection = null;
                m_application = null;
                m_host = null;
            }
            catch (Exception e)
            {
                // Disconnection errors are only logged; no message box is shown here.
                Logger.LogException(e);
            }
        }

        public void OnAddInsUpdate(ref Array custom)
        {
            // Not used.
        }

        public void OnStartupComplete(ref Array custom)
        {
            // Not used.
        }

        public void OnBeginShutdown(ref Array custom)
        {
            // Not used.
        }

        private void AddCommand(MmRibbonTab tab, string name, string caption, Action click, bool needsMap)
        {
            Command command = m_host.Commands.Add(ProgId, name);
            command.Caption = caption;
            command.ToolTip = caption;
            ((ICommandEvents_Event)command).Click += () =>
            {
                try
                {
                    click();
                }
                catch (Exception e)
                {
                    Logger.LogException(e);
                    Utils.HandleError(e.Message, caption);
                }
            };
            ((ICommandEvents_Event)command).UpdateState += (ref bool enabled, ref bool isChecked) => enabled = !needsMap || m_host.ActiveDocument != null;
            m_host.Ribbon.Tabs[tab].Groups.Add(c_ribbonGroupUri, Resources.RibbonGroupCaption).GroupControls.AddButton(command);
            m_commands.Add(command);
        }

        private bool HasSelection()
        {
            using (IMapReader map = Application.ActiveMap)
            {
                // A null map makes the comparison null == true, which is false.
                return map?.SelectedTopics.Any() == true;
            }
        }

        /// <summary>
        /// Asks for a Word document and makes a new map of it, while a progress window stays open.
        /// </summary>
        private void OnCreateMap()
        {
            FileDialog dialog = m_host.GetFileDialog(MmFileDialogType.mmFileDialogOpen);
            // Filters are indexed from 1, so deleting index 1 until the count is zero empties the
            // list.
            while (dialog.Filters.Count > 0)
                dialog.Filters.Delete(1);
            dialog.Filters.Add(Resources.WordDocumentFilter, "*.docx");
            dialog.Title = Resources.ImportDisplayName;
            // Any result other than 1 returns without importing.
            if (dialog.Show() != 1)
                return;

            using (var command = new CreateMapCommand(this, dialog.Item))
            using (var progress = new ProgressForm(Resources.ImportStatus_Start, 500) { Text = Resources.ImportDisplayName })
            {
                Task<bool> import = null;
                // The import starts in Shown, when the modal loop is already running; the
                // continuation is then posted to this form's synchronization context, where it
                // closes the form.
                progress.Shown += (sender, e) =>
                {
                    import = command.ExecuteAsync(CancellationToken.None);
                    import.ContinueWith(task => progress.Close(), TaskScheduler.FromCurrentSynchronizationContext());
                };
                // The window has no close box: it closes when the import ends.
                progress.FormClosing += (sender, e) => e.Cancel = import?.IsCompleted == false;
                // Owner is the host's main window when Application implements IApplicationWindows,
                // otherwise null.
                progress.ShowDialog((Application as IApplicationWindows)?.MainWindow);
            }
        }
    }

    /// <summary>
    /// The add-in's logger: one object for both logger interfaces (the library's and Elnerex.IO's).
    /// </summary>
    internal class AddInLogger : Elnerex.IO.Log.ClientLogger, Elnerex.AddInLibrary.ILogger
    {
        internal AddInLogger()
            : base("Elnerex.MmWordAddIn")
        {
        }
    }
}
