/*
 * Runs the add-in end to end against a folder of JSON files that the connector reads as SharePoint
 * sites. The constructor writes a team site with a tasks list and a document library, plus one
 * saved site connection. Connect starts the add-in on a WinForms synchronization context and opens
 * a map. Each test then builds a query, makes a map part with NewPart, edits the list file, fires
 * ribbon commands and pumps the message loop until the sync manager is idle. Tree flattens a
 * topic's subtree into one string, so a whole refresh result is checked by a single assertion.
 * Dispose disconnects the add-in, reloads the settings and deletes the temporary folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Elnerex.MindManager.Interop;
using Elnerex.RemoteData;
using Extensibility;
using MMSharePointConnector.Commands;
using MMSharePointConnector.Data;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.UI_Components.View_Models;
using Newtonsoft.Json.Linq;
using O365Comm.Connectors;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;
using Settings = MMSharePointConnector.Properties.Settings;
using Variation = MMSharePointConnector.MMUtils.SPMapPartVariation;
using WinForms = System.Windows.Forms;

// The add-in's context, sync manager and the stand-in's site folder are one per process: the classes run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MMSharePointConnector.Tests
{
    /// <summary>Map parts: made from a query, refreshed from the stand-in's site folder into topics.</summary>
    public class MapPartTests : IDisposable
    {
        /// <summary>
        /// Matches the SiteUrl of the saved connection; Tree replaces this prefix in hyperlinks
        /// with "~/" so expected links stay short.
        /// </summary>
        private const string TeamUrl = "https://fabrikam.example/sites/team/";
        /// <summary>
        /// Written as the Id of tasks.json; TasksQuery and the stored-query assertion both refer to
        /// this list through it.
        /// </summary>
        private const string TasksId = "6a1e1c0d-0001-4000-8000-000000000001";
        private const string DocsId = "6a1e1c0d-0003-4000-8000-000000000001";
        /// <summary>
        /// Left unexpired so the add-in's commands report enabled; with an expired product every
        /// command is disabled.
        /// </summary>
        private readonly Application _app = new Application { ProductExpired = false };
        private readonly SPConnectorAddIn _addIn = new SPConnectorAddIn();
        /// <summary>
        /// A fresh folder per test instance holds both the host's local folder and the sites
        /// folder, so no test sees another's files; Dispose deletes it recursively.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "SPMapPartTests", Guid.NewGuid().ToString("N"));
        private readonly string _tasksFile;
        private readonly List<string> _messages = new List<string>();
        /// <summary>
        /// Created only by Connect, so it and _doc stay null in a test that never connects, hence
        /// the null-conditional calls in Dispose.
        /// </summary>
        private WinForms.Timer _messageBoxes;
        private Document _doc;

        public MapPartTests()
        {
            // The add-in looks for its SiteConnections.xml below this folder (see the connections
            // path built further down).
            _app.LocalFolder = Path.Combine(_dir, "host") + Path.DirectorySeparatorChar;
            // A process-wide static setting, reassigned by every test; a site's folder is its
            // URL's host followed by its path segments, as the team folder below shows.
            O365Comm.Settings.SitesFolder = Path.Combine(_dir, "sites");
            string team = Path.Combine(O365Comm.Settings.SitesFolder, "fabrikam.example", "sites", "team");
            Directory.CreateDirectory(Path.Combine(team, "lists"));
            // The site's title and its one member.
            File.WriteAllText(Path.Combine(team, "site.json"), @"{""Title"":""Team Site"",""Members"":[{""Id"":""11"",""Name"":""Ann Lee"",""Email"":""ann@fabrikam.example""}]}");
            _tasksFile = Path.Combine(team, "lists", "tasks.json");
            // Nine columns with one default view showing all of them, and three items. Item ID 1
            // fills every column, while items 2 and 3 carry only a title and a priority, so a
            // filter on "(1) High" takes items 1 and 3. Categories uses the ";#"-separated
            // multi-choice form and yields two tags.
            File.WriteAllText(_tasksFile, @"{""Id"":""" + TasksId + @""",""Title"":""Tasks"",""Type"":""Tasks"",""NextId"":4,
  ""Columns"":[{""Name"":""Title"",""Type"":""Text""},{""Name"":""Body"",""DisplayName"":""Description"",""Type"":""Note""},
    {""Name"":""StartDate"",""Type"":""DateTime"",""Format"":""DateOnly""},{""Name"":""DueDate"",""Type"":""DateTime"",""Format"":""DateOnly""},
    {""Name"":""Priority"",""Type"":""Choice"",""Choices"":[""(1) High"",""(2) Normal"",""(3) Low""]},
    {""Name"":""AssignedTo"",""DisplayName"":""Assigned To"",""Type"":""UserMulti""},
    {""Name"":""PercentComplete"",""Type"":""Number"",""Percentage"":true},{""Name"":""Categories"",""Type"":""MultiChoice"",""Choices"":[""Red"",""Blue""]},
    {""Name"":""Cost"",""Type"":""Currency"",""Decimals"":2}],
  ""Views"":[{""Id"":""6a1e1c0d-0002-4000-8000-000000000001"",""Title"":""All Tasks"",""Default"":true,
    ""Fields"":[""Title"",""Body"",""StartDate"",""DueDate"",""Priority"",""AssignedTo"",""PercentComplete"",""Categories"",""Cost""]}],
  ""Items"":[{""ID"":""1"",""Title"":""Write report"",""Body"":""Two pages"",""StartDate"":""2025-05-05T00:00:00Z"",""DueDate"":""2025-05-09T00:00:00Z"",
      ""Priority"":""(1) High"",""AssignedTo"":""Ann Lee"",""PercentComplete"":""0.5"",""Categories"":"";#Red;#Blue;#"",""Cost"":""12.5""},
    {""ID"":""2"",""Title"":""Book room"",""Priority"":""(3) Low""},{""ID"":""3"",""Title"":""Call Bob"",""Priority"":""(1) High""}]}");
            // A library holding a folder (FSObjType 1) named Specs, which contains spec.docx
            // through its FileDirRef, and report.pdf at the library's root; a refresh nests
            // spec.docx under the Specs topic.
            File.WriteAllText(Path.Combine(team, "lists", "docs.json"), @"{""Id"":""" + DocsId + @""",""Title"":""Shared Documents"",""Type"":""DocumentLibrary"",
  ""Columns"":[{""Name"":""FileLeafRef"",""DisplayName"":""Name"",""Type"":""File""}],
  ""Views"":[{""Title"":""All Documents"",""Default"":true,""Fields"":[""FileLeafRef""]}],
  ""Items"":[{""ID"":""1"",""FileLeafRef"":""Specs"",""FSObjType"":""1"",""FileRef"":""/sites/team/Shared Documents/Specs""},
    {""ID"":""2"",""FileLeafRef"":""spec.docx"",""FileRef"":""/sites/team/Shared Documents/Specs/spec.docx"",""FileDirRef"":""/sites/team/Shared Documents/Specs""},
    {""ID"":""3"",""FileLeafRef"":""report.pdf"",""FileRef"":""/sites/team/Shared Documents/report.pdf""}]}");
            // One saved connection, display name Team, read by the add-in on OnConnection; tests
            // that sign in rely on it being the only one (Items.Single()).
            string connections = Path.Combine(_app.LocalFolder, "MindManager Explorer for SharePoint", "SiteConnections.xml");
            Directory.CreateDirectory(Path.GetDirectoryName(connections));
            File.WriteAllText(connections, "<?xml version=\"1.0\"?><SPSiteConnections><Items><SPSiteConnection><Key>k1</Key>"
                + "<DisplayName>Team</DisplayName><SiteUrl>" + TeamUrl + "</SiteUrl></SPSiteConnection></Items></SPSiteConnections>");
        }

        public void Dispose()
        {
            // Stop the message-box timer and close the map before the add-in is disconnected, then
            // reload the settings so that values a test assigned without saving are dropped for
            // the next test.
            _messageBoxes?.Dispose();
            _doc?.Close();
            Array custom = new object[0];
            // The add-in's disconnect signature takes this custom array by reference; an empty one
            // is passed.
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Settings.Default.Reload();
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// The host (its UI thread's message loop, which Pump runs) starts the add-in and opens a new map; the add-in's
        /// message boxes are read and closed.
        /// </summary>
        private void Connect()
        {
            // The add-in's continuations are posted to this context, so they run on this thread
            // whenever Pump calls DoEvents.
            SynchronizationContext.SetSynchronizationContext(new WinForms.WindowsFormsSynchronizationContext());
            Array custom = new object[0];
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref custom);
            _doc = _app.Documents.Add();
            // A WinForms timer ticks only through the message loop, so these boxes are handled
            // during Pump or inside a modal box's own loop; every 100 ms each open modal form is
            // closed.
            _messageBoxes = new WinForms.Timer { Interval = 100 };
            _messageBoxes.Tick += (sender, e) =>
            {
                // Copied with ToList first because closing a form changes OpenForms while it is
                // being enumerated.
                foreach (WinForms.Form box in WinForms.Application.OpenForms.Cast<WinForms.Form>().Where(f => f.Modal).ToList())
                {
                    // Keeps the text of labels that are children of the form's child controls
                    // (labels placed directly on the form are not read), joined by spaces, for
                    // tests that check a shown message.
                    _messages.Add(string.Join(" ", box.Controls.Cast<WinForms.Control>().SelectMany(c => c.Controls.Cast<WinForms.Control>()).OfType<WinForms.Label>().Select(l => l.Text)));
                    box.Close();
                }
            };
            _messageBoxes.Start();
        }

        /// <summary>Runs the host's message loop (the refresh's steps come back through it) until the condition holds.</summary>
        private static void Pump(Func<bool> done)
        {
            // At most 1000 rounds of DoEvents and a 10 ms sleep, so at least ten seconds; the
            // closing assertion then fails a test whose condition never held instead of leaving it
            // hanging.
            for (int i = 0; i < 1000 && !done(); i++)
            {
                WinForms.Application.DoEvents();
                Thread.Sleep(10);
            }
            Assert.True(done());
        }

        /// <summary>
        /// Idle means the sync manager has no commands queued and this map has no refresh waiting
        /// out its delay; Refresh All sets such a delay, so both checks are needed.
        /// </summary>
        private bool Idle() => SyncManager.Instance.CommandCount == 0 && !SyncManager.Instance.IsMapRefreshDelayed(MMUtils.GetMapIdentifier(_doc));

        /// <summary>
        /// Reads tasks.json, lets the caller change its Items array and writes it back, so the next
        /// refresh reads the change. Indexes follow file order: items[0] is ID 1 and items[2] is ID
        /// 3.
        /// </summary>
        private void EditItems(Action<JArray> edit)
        {
            JObject list = JObject.Parse(File.ReadAllText(_tasksFile));
            edit((JArray)list["Items"]);
            File.WriteAllText(_tasksFile, list.ToString());
        }

        /// <summary>
        /// The command acts on the current selection, so the topic is selected before the click.
        /// </summary>
        private void Click(string caption, Topic selected)
        {
            _doc.Selection.Set(selected);
            _app.Commands.FindByCaption(caption).FireClick();
        }

        /// <summary>A map part as SPAICreate makes it from a query the window built, below the central topic; its first refresh has run.</summary>
        private Topic NewPart(SyncDefinition query)
        {
            // CreateMapPart puts the new part below the selected topic, so the central topic is
            // selected first.
            _doc.Selection.Set(_doc.CentralTopic);
            MMAppContext.Instance.SPAIBusinessTopic.CreateMapPart(_doc, query);
            Pump(Idle);
            // Earlier parts come first among the central topic's subtopics, so the last one is the
            // part just made.
            return _doc.CentralTopic.SubTopics.Cast<Topic>().Last();
        }

        /// <summary>
        /// Maps eight fields; PercentComplete is left unmapped. A priority adds a single Eq
        /// predicate on the Priority choice column, and a siteUrl with no folder behind it makes
        /// the refresh fail with 404.
        /// </summary>
        private static SyncDefinition TasksQuery(string name, string priority = null, string siteUrl = TeamUrl)
        {
            var listView = new SPSiteListView(new SPSiteConnection("Team", siteUrl), TasksId, "6a1e1c0d-0002-4000-8000-000000000001")
            {
                FieldMappings = new List<SPFieldMapping>
                {
                    new SPFieldMapping { InternalName = "Title", TopicField = TopicField.Text }, new SPFieldMapping { InternalName = "Body", TopicField = TopicField.Notes },
                    new SPFieldMapping { InternalName = "StartDate", TopicField = TopicField.StartDate }, new SPFieldMapping { InternalName = "DueDate", TopicField = TopicField.DueDate },
                    new SPFieldMapping { InternalName = "Priority", TopicField = TopicField.Priority }, new SPFieldMapping { InternalName = "AssignedTo", TopicField = TopicField.Resource },
                    new SPFieldMapping { InternalName = "Categories", TopicField = TopicField.Tag }, new SPFieldMapping { InternalName = "Cost", TopicField = TopicField.PropertyCurrency },
                }
            };
            var query = new Query();
            if (priority != null)
                query.AddPredicate(Query.Conjunctions.And, new Predicate("Priority", "Choice", Predicate.Comparisons.Eq, priority, false));
            // The QueryViewModel marks the definition as a lists query and hands back its
            // SyncDefinition.
            return new QueryViewModel(name, new[] { listView }, query, QueryFilterType.MsLists).SyncDefinition;
        }

        /// <summary>A topic and those below it, with what a refresh writes into them.</summary>
        private static string Tree(Topic topic, string indent = "")
        {
            // One piece per set value, joined by " | "; each subtopic follows on its own line,
            // indented two more spaces. For example, item ID 3 under the tasks query gives "Call
            // Bob | priority=1 | Cost= | link=~/Lists/Tasks/DispForm.aspx?ID=3".
            var parts = new List<string> { indent + topic.Text };
            Elnerex.MindManager.Interop.Task task = topic.Task;
            if (!topic.Notes.IsEmpty) parts.Add("notes=" + topic.Notes.Text);
            if (task.HasStartDate) parts.Add("start=" + task.StartDate.ToString("MM-dd"));
            if (task.HasDueDate) parts.Add("due=" + task.DueDate.ToString("MM-dd"));
            // A priority of 0 means none is set; the choice "(1) High" shows as priority=1.
            if (task.Priority != 0) parts.Add("priority=" + (int)task.Priority);
            if (task.Resources.Length > 0) parts.Add("resources=" + task.Resources);
            parts.AddRange(topic.TextLabels.Cast<TextLabel>().Select(l => "tag=" + l.Name));
            // Custom property names are paths; only the segment after the last '/' is kept, so a
            // mapped Cost column prints as "Cost=…".
            parts.AddRange(topic.DataContainer.CustomProperties.CustomPropertyCollection.Cast<CustomProperty>()
                .Select(p => p.CustomPropertyName.Split('/').Last() + "=" + p.Value));
            parts.AddRange(topic.Hyperlinks.Cast<Hyperlink>().Select(l => "link=" + l.Address.Replace(TeamUrl, "~/")));
            // Only variations ordered after Normal are appended, such as Deleted, Error or Cancel.
            if (TopicVariation.GetVariation(topic) > Variation.Normal) parts.Add(TopicVariation.GetVariation(topic).ToString());
            return string.Join(" | ", parts) + string.Concat(topic.SubTopics.Cast<Topic>().Select(t => "\n" + Tree(t, indent + "  ")));
        }

        /// <summary>The window's part: sign in to the chosen site, read its lists of the query's kind, add one.</summary>
        private static ImportViewModel QueryWindow(QueryFilterType filterType, params string[] offered)
        {
            // Single() requires exactly one saved site connection.
            var window = new ImportViewModel(filterType, null, new SPConnector.SPConnector());
            window.SelectedSite = window.SiteConnections.Single();
            // Choosing a site starts loading its lists; the message loop runs until that task
            // completes.
            Pump(() => window.SiteLoading.IsCompleted);
            // The offered list names must match exactly and in order, so lists of the other kind,
            // or lists that failed to read, must not appear.
            Assert.Equal(offered, window.AvailableLists.Select(l => l.ListName));
            window.AddListCommand.Execute(null);
            return window;
        }

        [Fact]
        public void AddListAndLibraryMapParts_StoreTheQueryWithTheNewMapPart()
        {
            // The window reads lists from an already signed-in site, so sign-in is awaited by
            // pumping first.
            Connect();
            var signIn = AppSiteConnections.Connections.Items.Single().AuthenticateAsync(false, new string[0], CancellationToken.None, null);
            Pump(() => signIn.IsCompleted);
            ImportViewModel window = QueryWindow(QueryFilterType.MsLists, "Tasks");
            window.AddFilterCommand.Execute(null);
            FilterViewModel filter = window.Filters.Single();
            filter.CurrentColumnInfo = filter.AvailableColumnsInfo.Single(c => c.InternalName == "Priority");
            filter.CurrentComparison = Predicate.Comparisons.Eq;
            filter.FilterValue = "(1) High";
            window.SelectedQuery.Name = "Urgent";
            window.OkCommand.Execute(null);
            Topic tasks = NewPart(window.SelectedQuery.SyncDefinition);
            window = QueryWindow(QueryFilterType.Documents, "Shared Documents");
            window.OkCommand.Execute(null);
            Topic docs = NewPart(window.SelectedQuery.SyncDefinition);

            // Reading the part's stored definition back checks that the window's query was saved
            // with the map part.
            SyncDefinition stored = MMUtils.GetSyncDefinition(tasks, false);
            SPSiteListView listView = stored.SiteListViews.Single();
            Assert.Equal(new[] { TeamUrl, TasksId, "6a1e1c0d-0002-4000-8000-000000000001", "Priority=(1) High" },
                new[] { listView.SiteUrl, listView.ListID, listView.ViewID, string.Join(",", stored.GetQuery().Predicates.Select(p => p.Name + "=" + p.Value)) });
            // The window's default mappings differ from TasksQuery: Body and AssignedTo become
            // custom properties and PercentComplete maps to Progress, which Tree does not print.
            Assert.Equal("Title:Text Body:PropertyMultilineText StartDate:StartDate DueDate:DueDate Priority:Priority AssignedTo:PropertyText PercentComplete:Progress Categories:Tag Cost:PropertyCurrency",
                string.Join(" ", listView.FieldMappings.Select(m => m.InternalName + ":" + m.TopicField)));
            Assert.Equal(QueryFilterType.Documents, MMUtils.GetSyncDefinition(docs, false).QueryFilterType);
            // Because Body and AssignedTo are properties here, they print as "Body=…" rather than
            // notes or resources, and item ID 3 gets them with empty values. The library part
            // keeps its default name, "SharePoint List".
            Assert.Equal("Urgent | SPSiteConnections=Team"
                + "\n  Write report | start=05-05 | due=05-09 | priority=1 | tag=Red | tag=Blue | Body=Two pages | AssignedTo=Ann Lee | Cost=12.5 | link=~/Lists/Tasks/DispForm.aspx?ID=1"
                + "\n  Call Bob | priority=1 | Body= | AssignedTo= | Cost= | link=~/Lists/Tasks/DispForm.aspx?ID=3", Tree(tasks));
            Assert.Equal("SharePoint List | SPSiteConnections=Team\n  Specs | link=~/Shared%20Documents/Specs\n    spec.docx | link=~/Shared%20Documents/Specs/spec.docx"
                + "\n  report.pdf | link=~/Shared%20Documents/report.pdf", Tree(docs));
        }
        [Fact]
        public void NumberColumns_GiveTheirValueAndDecimalPlacesToTheProperties()
        {
            // Adds an Integer and a one-decimal Number column to the list, with values for item ID
            // 1 only.
            JObject list = JObject.Parse(File.ReadAllText(_tasksFile));
            ((JArray)list["Columns"]).Add(JObject.Parse(@"{""Name"":""Visitors"",""Type"":""Integer""}"));
            ((JArray)list["Columns"]).Add(JObject.Parse(@"{""Name"":""Weight"",""Type"":""Number"",""Decimals"":1}"));
            list["Items"][0]["Visitors"] = "40000";
            list["Items"][0]["Weight"] = "2.5";
            File.WriteAllText(_tasksFile, list.ToString());
            Connect();
            SyncDefinition query = TasksQuery("Urgent", "(1) High");
            query.SiteListViews.Single().FieldMappings = new List<SPFieldMapping> { new SPFieldMapping { InternalName = "Title", TopicField = TopicField.Text },
                new SPFieldMapping { InternalName = "Visitors", TopicField = TopicField.PropertyInteger }, new SPFieldMapping { InternalName = "Weight", TopicField = TopicField.PropertyNumber } };

            // Subtopic indexes start at 1, so [1] is the first item topic, Write report.
            Topic report = NewPart(query).SubTopics[1];
            Assert.StartsWith("Write report | Visitors=40000 | Weight=2.5 |", Tree(report));
            CustomProperty weight = report.DataContainer.CustomProperties.CustomPropertyCollection.Cast<CustomProperty>().Single(p => p.CustomPropertyName.EndsWith("/Weight"));
            // The column's Decimals value of 1 becomes the property's decimal places.
            Assert.Equal(1, weight.CustomPropertyFormat.DecimalPlaces);
        }

        [Fact]
        public void QueryWindow_AListWhoseSchemaReadFails_LeavesTheOtherListsOffered()
        {
            // Two columns of one name: reading this list's schema throws.
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(_tasksFile), "broken.json"), @"{""Title"":""Broken"",""Type"":""Tasks"",
  ""Columns"":[{""Name"":""Title"",""Type"":""Text""},{""Name"":""Title"",""Type"":""Text""}],""Views"":[{""Title"":""All"",""Default"":true,""Fields"":[""Title""]}]}");
            // Only the offered-list assertion inside QueryWindow checks the outcome: the broken
            // list is left out while Tasks is still offered, and the library is not offered to a
            // lists query.
            Connect();
            var signIn = AppSiteConnections.Connections.Items.Single().AuthenticateAsync(false, new string[0], CancellationToken.None, null);
            Pump(() => signIn.IsCompleted);
            QueryWindow(QueryFilterType.MsLists, "Tasks");
        }

        [Fact]
        public void RefreshSelected_UpdatesChangedItemsAndRemovesOrMarksGoneOnesAsTopicDeletorDoes()
        {
            Connect();
            // With TasksQuery's mappings Body goes into the notes and AssignedTo into the
            // resources.
            Topic part = NewPart(TasksQuery("Urgent", "(1) High"));
            Topic report = part.SubTopics[1];
            Assert.Equal("Urgent | SPSiteConnections=Team"
                + "\n  Write report | notes=Two pages | start=05-05 | due=05-09 | priority=1 | resources=Ann Lee | tag=Red | tag=Blue | Cost=12.5 | link=~/Lists/Tasks/DispForm.aspx?ID=1"
                + "\n  Call Bob | priority=1 | Cost= | link=~/Lists/Tasks/DispForm.aspx?ID=3", Tree(part));

            // A changed item updates its topic; a deleted one marks its topic deleted.
            EditItems(items => { items[0]["Title"] = "Write long report"; items[0]["DueDate"] = "2025-05-16T00:00:00Z"; items[2].Remove(); });
            // items[2] (ID 3) was removed, while its topic stays and is marked Deleted.
            Click("Refresh Selected", part);
            Pump(Idle);
            // Same instance: a changed item is updated in place rather than replaced by a new
            // topic.
            Assert.Same(report, part.SubTopics[1]);
            Assert.Equal("Urgent | SPSiteConnections=Team"
                + "\n  Write long report | notes=Two pages | start=05-05 | due=05-16 | priority=1 | resources=Ann Lee | tag=Red | tag=Blue | Cost=12.5 | link=~/Lists/Tasks/DispForm.aspx?ID=1"
                + "\n  Call Bob | priority=1 | Cost= | link=~/Lists/Tasks/DispForm.aspx?ID=3 | Deleted", Tree(part));

            // An item the query no longer takes loses its topic; with no topics left the summary says so.
            EditItems(items => items[0]["Priority"] = "(3) Low");
            Click("Refresh Selected", part);
            Pump(Idle);
            // The topic already marked Deleted stays, and a "No matches" topic is added below it.
            Assert.Equal("Urgent | SPSiteConnections=Team\n  Call Bob | priority=1 | Cost= | link=~/Lists/Tasks/DispForm.aspx?ID=3 | Deleted\n  No matches", Tree(part));
            // A refresh records when it ran on the part.
            Assert.NotEmpty(MMTopic.GetTopicAttrVal(part, MMTopic.TopicAttrs.LastRefreshed));
        }

        [Fact]
        public void RichNotesWithARelativeImage_StillFillTheWholeTopic()
        {
            JObject list = JObject.Parse(File.ReadAllText(_tasksFile));
            // Column 1 is Body; switching it to rich text lets the item's HTML, with an image at a
            // relative path, reach the notes.
            list["Columns"][1]["TextType"] = "RichText";
            list["Items"][0]["Body"] = "<div>Two pages <img src=\"chart.png\" /></div>";
            File.WriteAllText(_tasksFile, list.ToString());
            Connect();
            // The expected tree equals the plain-text case: the notes keep only "Two pages" and
            // the other fields are still filled.
            Assert.Equal("Urgent | SPSiteConnections=Team"
                + "\n  Write report | notes=Two pages | start=05-05 | due=05-09 | priority=1 | resources=Ann Lee | tag=Red | tag=Blue | Cost=12.5 | link=~/Lists/Tasks/DispForm.aspx?ID=1"
                + "\n  Call Bob | priority=1 | Cost= | link=~/Lists/Tasks/DispForm.aspx?ID=3", Tree(NewPart(TasksQuery("Urgent", "(1) High"))));
        }

        [Fact]
        public void SearchMapPart_FillsFromTheSearchResults()
        {
            Connect();
            // A search part has no list: it carries one site connection and a list view with empty
            // list and view IDs, and its query holds only keywords.
            var search = new SyncDefinition(SyncDefinitionType.SharePointSearch) { DisplayName = "Reports" };
            var site = new SPSiteConnection("Team", TeamUrl);
            search.SiteConnections.AddSiteConnection(site, false);
            search.SiteListViews.Add(new SPSiteListView(site, string.Empty, string.Empty));
            search.SetQuery(new Query { Keywords = "report" });
            // Hits come from both the library and the list: report.pdf first, then Write report.
            Assert.Equal("Reports | SPSiteConnections=Team\n  report.pdf | link=~/Shared%20Documents/report.pdf\n  Write report | link=~/Lists/Tasks/DispForm.aspx?ID=1",
                Tree(NewPart(search)));
        }

        [Fact]
        public void RefreshAll_RefreshesTheMapAfterItsDelay()
        {
            Connect();
            Topic part = NewPart(TasksQuery("Urgent", "(1) High"));
            EditItems(items => items[2]["Title"] = "Call Bob now");
            // Refresh All does not refresh at once: it marks the map's refresh as delayed, so
            // right after the click the old text is still shown.
            _app.Commands.FindByCaption("Refresh All").FireClick();
            Assert.True(SyncManager.Instance.IsMapRefreshDelayed(MMUtils.GetMapIdentifier(_doc)));
            Assert.Equal("Call Bob", part.SubTopics[2].Text);
            // Pumping until Idle lets the delay run out and the refresh finish.
            Pump(Idle);
            Assert.Equal("Call Bob now", part.SubTopics[2].Text);
        }

        [Fact]
        public void PeriodicRefresh_RefreshesOpenMapsAtTheIntervalSet()
        {
            Settings.Default.PeriodicRefreshEnabled = true;
            // Assigned without saving; Dispose's Reload discards them for later tests.
            Settings.Default.PeriodicRefreshInterval = 300;
            Connect();
            Topic part = NewPart(TasksQuery("Urgent", "(1) High"));
            EditItems(items => items[2]["Title"] = "Call Bob now");
            // The only check is Pump's: the text must change within its roughly ten-second limit.
            Pump(() => part.SubTopics[2].Text == "Call Bob now");
        }

        [Fact]
        public void PeriodicRefresh_WaitsWhileATopicOfTheMapPartIsEdited()
        {
            Settings.Default.PeriodicRefreshEnabled = true;
            Settings.Default.PeriodicRefreshInterval = 300;
            Connect();
            Topic part = NewPart(TasksQuery("Urgent", "(1) High"));
            EditItems(items => items[2]["Title"] = "Call Bob now");
            // Editing a topic of the part must hold off the periodic refresh.
            part.SubTopics[1].Text = "Write long report";
            DateTime end = DateTime.Now.AddSeconds(2);
            // Two seconds of pumping, long enough for the periodic refresh to have run if nothing
            // held it back.
            Pump(() => DateTime.Now > end);
            Assert.Equal("Call Bob", part.SubTopics[2].Text);
        }

        [Fact]
        public void MapPartCommands_CancelSyncShowErrorDetailsAndDisconnect()
        {
            Connect();
            _doc.Selection.Set(_doc.CentralTopic);
            // Created without pumping, so the first refresh's steps, which arrive through the
            // message loop, have not yet run when Cancel Refresh is clicked.
            MMAppContext.Instance.SPAIBusinessTopic.CreateMapPart(_doc, TasksQuery("Urgent", "(1) High"));
            // Subtopic indexes start at 1, so this is the part just created.
            Topic part = _doc.CentralTopic.SubTopics[1];
            Click("Cancel Refresh", part);
            Pump(Idle);
            // A cancelled part is marked Cancel and gets no item topics.
            Assert.Equal(new object[] { Variation.Cancel, 0 }, new object[] { TopicVariation.GetVariation(part), part.SubTopics.Count });

            Topic gone = NewPart(TasksQuery("Gone", null, "https://fabrikam.example/sites/gone/"));
            Click("Get Error Details", gone);
            // The error details open as a modal box, which the Connect timer closes after keeping
            // its text.
            Pump(() => _messages.Count == 1);
            Assert.Contains("404 Not Found", _messages[0]);

            // Refreshing again fills the cancelled part with its two matching items.
            Click("Refresh Selected", part);
            Pump(Idle);
            Click("Disconnect from SharePoint", part);
            // Disconnecting turns the part into plain topics but keeps its two children.
            Assert.Equal(new object[] { false, 2 }, new object[] { MMTopic.IsSPAIMapPart(part), part.SubTopics.Count });
        }

        [Fact]
        public void UnreachableSiteAndMissingList_EndInTheCodesErrorReporting()
        {
            Connect();
            Topic gone = NewPart(TasksQuery("Gone", null, "https://fabrikam.example/sites/gone/"));
            Assert.Equal(Variation.Error, TopicVariation.GetVariation(gone));
            // The error details keep the 404 text for the missing site.
            Assert.Contains("404 Not Found: there is no site at https://fabrikam.example/sites/gone/.", MMTopic.GetErrorDetails(gone));

            // A synchronised topic whose list is gone: refreshing it marks it deleted.
            Topic report = NewPart(TasksQuery("Urgent", "(1) High")).SubTopics[1];
            // With its list file gone, the list itself can no longer be read on the next refresh.
            File.Delete(_tasksFile);
            Click("Refresh Selected", report);
            Pump(Idle);
            Assert.Equal(Variation.Deleted, TopicVariation.GetVariation(report));
        }
    }
}
