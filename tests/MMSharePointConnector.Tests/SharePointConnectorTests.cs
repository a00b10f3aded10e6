/*
 * Runs the add-in as its host does: OnConnection first, then its ribbon commands, option pane and
 * dialogs, then OnDisconnection. The constructor writes two sites into the sites folder, the team
 * site with one member, and each with an Owners group. WithDialogs answers modal forms from a
 * timer with a queue of scripted actions, so a test can drive a chain of dialogs and message
 * boxes; All and Find search control trees by name or caption. Dispose disconnects only if the
 * test left the add-in connected, then deletes the temporary folder.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Elnerex.MindManager.Interop;
using Extensibility;
using MMSharePointConnector;
using MMSharePointConnector.SiteConnections;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;
using Resources = MMSharePointConnector.Properties.Resources;
using Control = System.Windows.Forms.Control;
using HostControl = Elnerex.MindManager.Interop.Control;

namespace MMSharePointConnector.Tests
{
    /// <summary>The connector's jobs, run as the host runs them: OnConnection, then its commands and panes.</summary>
    public class SharePointConnectorTests : IDisposable
    {
        /// <summary>
        /// Each URL's host and path match a folder made in the constructor, which is how the add-in
        /// finds the site.
        /// </summary>
        private const string TeamUrl = "https://contoso.example/sites/team/";
        private const string SalesUrl = "https://contoso.example/sites/sales/";
        private readonly Application _app = new Application();
        private readonly SPConnectorAddIn _addIn = new SPConnectorAddIn();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "SPConnectorTests", Guid.NewGuid().ToString("N"));
        private readonly List<string> _messages = new List<string>();
        /// <summary>
        /// Tracks whether the add-in is connected, because some tests disconnect it themselves
        /// before Dispose runs.
        /// </summary>
        private bool _connected;

        public SharePointConnectorTests()
        {
            _app.LocalFolder = Path.Combine(_dir, "host") + Path.DirectorySeparatorChar;
            O365Comm.Settings.SitesFolder = Path.Combine(_dir, "sites");
            // The team site gets one member; the sales site gets none.
            AddSite("contoso.example/sites/team", "Team Site", @"{""Id"":""11"",""Name"":""Ann Lee"",""Email"":""ann@contoso.example""}");
            AddSite("contoso.example/sites/sales", "Sales");
        }

        public void Dispose()
        {
            if (_connected)
                Disconnect();
            Directory.Delete(_dir, true);
        }

        private void AddSite(string folder, string title, params string[] members)
        {
            string path = Path.Combine(O365Comm.Settings.SitesFolder, folder);
            Directory.CreateDirectory(path);
            // The members are joined into a JSON array (an empty one when none are given); every
            // site also gets an Owners group, which later shows up among the team site's custom
            // resources.
            File.WriteAllText(Path.Combine(path, "site.json"), @"{""Title"":""" + title + @""",""Members"":[" + string.Join(",", members)
                + @"],""Groups"":[{""Id"":""5"",""Name"":""Owners""}]}");
        }

        private string ConnectionsFile => Path.Combine(_app.LocalFolder, "MindManager Explorer for SharePoint", "SiteConnections.xml");

        private void Connect()
        {
            Array custom = new object[0];
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref custom);
            _connected = true;
        }

        private void Disconnect()
        {
            Array custom = new object[0];
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            _connected = false;
        }

        private static IEnumerable<Control> All(Control control)
        {
            // Depth-first: each child, then all of its descendants; the control itself is not
            // included.
            return control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        private static T Find<T>(Control form, string name) where T : Control
        {
            // Matches a control's Name or its Text with '&' mnemonic markers removed, so a button
            // can be found by its caption; First throws when nothing matches.
            return All(form).OfType<T>().First(c => c.Name == name || c.Text.Replace("&", string.Empty) == name);
        }

        /// <summary>
        /// Runs the action while each modal form that opens (a dialog or message box) gets the next answer;
        /// message box texts are kept in _messages.
        /// </summary>
        private void WithDialogs(Action action, params Action<Form>[] answers)
        {
            // Answers are used in the order given, one for each modal form as it comes to the top.
            var pending = new Queue<Action<Form>>(answers);
            // Keeps a form that is still open from being answered again on a later tick.
            var answered = new HashSet<Form>();
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    // The last visible, enabled modal form is the topmost one; a dialog disabled
                    // behind a message box it opened is skipped.
                    Form form = System.Windows.Forms.Application.OpenForms.Cast<Form>()
                        .LastOrDefault(f => f.Modal && f.Visible && f.Enabled && !answered.Contains(f));
                    if (form == null || pending.Count == 0)
                        return;
                    answered.Add(form);
                    // Answered from the message loop, not inside Tick, so a dialog the answer opens gets its own tick.
                    Action<Form> answer = pending.Dequeue();
                    form.BeginInvoke((Action)(() => answer(form)));
                };
                timer.Start();
                // The action runs on this thread; a modal form it opens runs its own message loop,
                // in which the timer keeps ticking.
                action();
            }
            // Every answer must have been used; an unused one means a dialog the test expected
            // never opened.
            Assert.Empty(pending);
        }

        /// <summary>An answer for a message box: keeps its text and presses the button.</summary>
        private Action<Form> Message(DialogResult button)
        {
            // Keeps the text of every label on the form, then presses the button whose
            // DialogResult matches, or closes the form when it has none.
            return form =>
            {
                _messages.Add(string.Join(" ", All(form).Where(c => c is Label).Select(c => c.Text)));
                Button pressed = All(form).OfType<Button>().FirstOrDefault(b => b.DialogResult == button);
                if (pressed != null) pressed.PerformClick(); else form.Close();
            };
        }

        /// <summary>
        /// Fills the site dialog's name and URL and presses OK; when the URL is rejected the dialog
        /// shows a message box and stays open.
        /// </summary>
        private static Action<Form> EditSite(string name, string url)
        {
            return form =>
            {
                Find<TextBox>(form, "txtSiteName").Text = name;
                Find<TextBox>(form, "txtSiteURL").Text = url;
                Find<Button>(form, "btnOK").PerformClick();
            };
        }

        private static string[] Rows(ListView list)
        {
            // Display name and first subitem, sorted so the checks do not depend on the list's
            // order.
            return list.Items.Cast<ListViewItem>().Select(i => i.Text + " | " + i.SubItems[1].Text).OrderBy(r => r).ToArray();
        }

        [Fact]
        public void AddInLoads_RegistersItsPartsAndUnloadsCleanly()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(ConnectionsFile));
            // One saved connection for the add-in to read on startup.
            File.WriteAllText(ConnectionsFile, "<?xml version=\"1.0\"?><SPSiteConnections><Items><SPSiteConnection><Key>k1</Key>"
                + "<DisplayName>Team</DisplayName><SiteUrl>" + TeamUrl + "</SiteUrl></SPSiteConnection></Items></SPSiteConnections>");
            // An earlier session's log: the new entries follow it.
            string logs = Path.Combine(Path.GetDirectoryName(ConnectionsFile), "logs"), earlier = "An earlier session's entry" + Environment.NewLine;
            Directory.CreateDirectory(logs);
            // The log file sits in a logs folder next to the connections file; writing it first
            // lets the test check that the new session appends to it.
            File.WriteAllText(logs + "\\MMSharepointConnector.log", earlier);

            Connect();

            Assert.Equal(new[] { "Team | " + TeamUrl }, AppSiteConnections.Connections.Items.Select(c => c.DisplayName + " | " + c.SiteUrl));
            RibbonGroup group = _app.Ribbon.FindGroup("http://www.elnerex.com/MindManager/Ribbon/2007/QueriesGroup");
            HostControl button = group.GroupControls.Cast<HostControl>().Single();
            // One menu button in the group, with "-" entries as separators between the command
            // groups.
            Assert.Equal(new[] { "Send To SharePoint", "-", "Add List Map Part", "Add Document Library Map Part", "-", "Manage SharePoint Sites", "Refresh Selected", "Refresh All" },
                button.Controls.Cast<HostControl>().Select(c => c.Caption));
            Assert.Equal(MmDynamicMenu.mmDynamicMenuSendTo, _app.Commands.FindByCaption("Send To SharePoint").DynamicMenu);
            Assert.Equal(4, _app.Events.Cast<Event>().Count());
            Assert.Equal(1, _app.OptionPanes.Count);
            // The map part business type is already registered by the add-in, so registering it
            // again throws.
            Assert.Throws<InvalidOperationException>(() => _app.BusinessTypeRegistry.RegisterBusinessType(SPConnectorBusinessTopic.GetSPAIBusinessTopicUri(), string.Empty));

            // The expiry check stays: with the product expired every command is disabled.
            _app.Documents.Add();
            // This Application is created without ProductExpired = false, so Refresh All reports
            // disabled until it is cleared.
            _app.Commands.FindByCaption("Refresh All").FireUpdateState(out bool enabled, out _);
            Assert.False(enabled);
            _app.ProductExpired = false;
            _app.Commands.FindByCaption("Refresh All").FireUpdateState(out enabled, out _);
            Assert.True(enabled);

            // The log path is read while the add-in is still connected.
            string log = Logging.Path;
            Disconnect();

            // After disconnecting, the commands, events and option pane it added are all removed,
            // and the add-in context no longer holds the host.
            Assert.Equal(0, _app.Commands.Count);
            Assert.Empty(_app.Events.Cast<Event>());
            Assert.Equal(0, _app.OptionPanes.Count);
            Assert.Null(MMAppContext.Instance.MMApp);
            // The earlier entry is still at the start and the file has grown: the session appended
            // to the log.
            Assert.StartsWith(earlier, File.ReadAllText(log));
            Assert.True(new FileInfo(log).Length > earlier.Length);
        }

        [Fact]
        public void ManageSites_AddEditRemoveImport_AreStoredAndReadBack()
        {
            string importFile = Path.Combine(_dir, "shared.xml");
            string sharedFile = Path.Combine(_dir, "mine.xml");
            File.WriteAllText(importFile, "<?xml version=\"1.0\"?><SPSiteConnections><Items><SPSiteConnection><Key>k9</Key>"
                + "<DisplayName>Sales</DisplayName><SiteUrl>" + SalesUrl + "</SiteUrl></SPSiteConnection></Items></SPSiteConnections>");
            Connect();
            string[] shown = null;
            // Showing the option pane calls this handler, which hosts the pane's control in a form
            // of its own and drives it.
            _app.OptionPanes.ShowHandler = pane =>
            {
                var optionPane = (UI_Components.frmOptionPane)Control.FromHandle(new IntPtr(pane.hWnd));
                using (var host = new Form { Text = pane.Caption })
                {
                    host.Controls.Add(optionPane);
                    host.Show();
                    ListView list = Find<ListView>(optionPane, "listView1");
                    Button add = Find<Button>(optionPane, "btnAddSiteConnection");

                    // An empty and a bad URL get the dialog's own message; the dialog stays open until cancelled.
                    WithDialogs(add.PerformClick, form =>
                    {
                        // Each EditSite presses OK, which opens a message box inside the click;
                        // that box runs its own loop, where the next Message answer closes it,
                        // which is why answers are posted with BeginInvoke.
                        EditSite("Bad", "")(form);
                        EditSite("Bad", "not a url")(form);
                        Find<Button>(form, "btnCancel").PerformClick();
                    }, Message(DialogResult.OK), Message(DialogResult.OK));
                    Assert.Equal(new[] { Resources.Msg_EnterAValidUrl, Resources.Msg_EnterAValidUrl }, _messages);

                    // Added sites are signed in to (the stand-in's sites) before the dialog closes.
                    WithDialogs(add.PerformClick, EditSite("Team", "https://Contoso.example/sites/team/SitePages/Home.aspx"));
                    WithDialogs(add.PerformClick, EditSite("Old", SalesUrl));
                    Assert.Equal(new[] { "Old | " + SalesUrl, "Team | " + TeamUrl }, Rows(list));

                    list.Items.Cast<ListViewItem>().Single(i => i.Text == "Team").Selected = true;
                    WithDialogs(Find<Button>(optionPane, "btnEditSiteConnection").PerformClick, EditSite("Team A", TeamUrl));
                    list.SelectedItems.Clear();
                    list.Items.Cast<ListViewItem>().Single(i => i.Text == "Old").Selected = true;
                    // Removing a site asks for confirmation, answered Yes.
                    WithDialogs(Find<Button>(optionPane, "btnRemoveSiteConnection").PerformClick, Message(DialogResult.Yes));

                    WithDialogs(Find<Button>(optionPane, "btnImportSites").PerformClick, form =>
                    {
                        // The file dialog's editable combo box takes the file name before Open is
                        // pressed; importing adds Sales from shared.xml.
                        All(form).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = importFile;
                        Find<Button>(form, "Open").PerformClick();
                    });
                    // Sharing writes a copy without the user's own data, and the user's file keeps it.
                    WithDialogs(Find<Button>(optionPane, "btnShareSites").PerformClick, form =>
                    {
                        All(form).OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = sharedFile;
                        Find<Button>(form, "Save").PerformClick();
                    });
                    shown = Rows(list);
                    // Taken out before the host form is disposed, so the pane is not disposed with
                    // it.
                    host.Controls.Remove(optionPane);
                }
                return true;
            };

            // Show goes through ShowHandler, so all the steps above run inside this call.
            _app.OptionPanes.Cast<OptionPane>().Single().Show();

            Assert.Equal(new[] { "Sales | " + SalesUrl, "Team A | " + TeamUrl }, shown);
            SPSiteConnection team = AppSiteConnections.Connections.GetSiteConnectionByName("Team A");
            Assert.True(team.IsAuthenticated && team.WasLastConnectionSuccessful);
            // The team site's custom resources come from its members and groups.
            CustomResources people = _app.CustomResourcesManager.GetResourceList(TeamUrl);
            Assert.Equal(new[] { "Ann Lee", "Owners" }, people.Cast<CustomResource>().Select(r => r.DisplayName).OrderBy(n => n));
            Assert.Equal(new[] { "Sales | " + SalesUrl, "Team A | " + TeamUrl },
                SPSiteConnections.LoadConnections(ConnectionsFile).Items.Select(c => c.DisplayName + " | " + c.SiteUrl).OrderBy(r => r));
            // A year after 2000 means a connection time was recorded: the user's file keeps it and
            // the shared copy does not.
            Assert.Equal(new[] { true, false }, new[] { ConnectionsFile, sharedFile }
                .Select(f => SPSiteConnections.LoadConnections(f).GetSiteConnectionByName("Team A").LastSuccessfulConnection.Year > 2000));
        }

        [Fact]
        public void AdvancedSettings_AreSavedAndReadBack()
        {
            Connect();
            // Read through reflection from the add-in's assembly; Reset in the finally block
            // restores the defaults for later tests.
            var settings = (ApplicationSettingsBase)typeof(SPConnectorAddIn).Assembly.GetType("MMSharePointConnector.Properties.Settings")
                .GetProperty("Default").GetValue(null);
            string logFolder = Path.Combine(_dir, "logs");
            try
            {
                WithDialogs(Utils.ShowAdvancedOptions, form =>
                {
                    Find<CheckBox>(form, "chkShowSyncActivityPane").Checked = true;
                    Find<CheckBox>(form, "chkCreateXMLFile").Checked = true;
                    Find<TextBox>(form, "txtLogFile").Text = logFolder;
                    Find<Button>(form, "cmdOK").PerformClick();
                });
                // Reload reads back the stored values, so the assertions check what was saved
                // rather than what is only held in memory.
                settings.Reload();

                Assert.Equal(true, settings["ShowSyncActivityWindow"]);
                Assert.Equal(true, settings["LogActivityToXmlFile"]);
                Assert.Equal(logFolder, settings["LogFileDirectory"]);
            }
            finally
            {
                settings.Reset();
            }
        }

        [Fact]
        public void XmlActivityLog_EachRunKeepsOneFileOfItsOwn()
        {
            var settings = (ApplicationSettingsBase)typeof(SPConnectorAddIn).Assembly.GetType("MMSharePointConnector.Properties.Settings")
                .GetProperty("Default").GetValue(null);
            // Set in memory only, before Connect, so both runs log to XML; Reset in finally
            // restores the default.
            settings["LogActivityToXmlFile"] = true;
            try
            {
                string logFolder = null;
                foreach (string run in new[] { "First", "Second" })
                {
                    Connect();
                    // Both runs resolve to the same logging folder, so reading it once after the
                    // loop covers both runs.
                    logFolder = MMUtils.GetPath(MMUtils.SPAIDirectory.Logging);
                    // Each sync saves the log as SyncManager does when it ends; disconnecting saves it once more.
                    foreach (string sync in new[] { "sync 1", "sync 2" })
                    {
                        // The message text is the run and the sync joined by ", ", for example
                        // "First run, sync 1".
                        MMAppContext.Instance.AddInReporter.AddMessage(string.Empty, run + sync, run + " run, " + sync, ReporterMessageType.Standard, false);
                        MMUtils.SaveXMLLog();
                    }
                    Disconnect();
                }

                // Exactly two files, each holding its own run's two messages: repeated saves
                // within a run rewrite that run's file, and a new run starts another. Sorting by
                // text keeps the check independent of file names.
                Assert.Equal(new[] { "First run, sync 1 First run, sync 2", "Second run, sync 1 Second run, sync 2" },
                    Directory.GetFiles(logFolder, "SyncActivity*.xml").Select(f => string.Join(" ",
                        System.Xml.Linq.XDocument.Load(f).Root.Elements().Select(m => m.Value))).OrderBy(t => t));
            }
            finally
            {
                settings.Reset();
            }
        }
    }
}
