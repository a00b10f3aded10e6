using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Elnerex.MindManager.Interop;
using Extensibility;
using MMSharePointConnector.Commands;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.UI_Components.View_Models;
using Newtonsoft.Json.Linq;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;
using Resources = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Tests
{
    /// <summary>Topics back to SharePoint: send, two-way sync, go to item, a refused write.</summary>
    public class TopicsToSharePointTests : IDisposable
    {
        // A site of its own for each test: the add-in keeps the sites and lists it has read for the whole process.
        private readonly string _teamUrl;
        private readonly Application _app = new Application();
        private readonly SPConnectorAddIn _addIn = new SPConnectorAddIn();
        private readonly MindManagerViewer.AddIn _viewer = new MindManagerViewer.AddIn();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "SPConnectorTests", Guid.NewGuid().ToString("N"));
        private readonly string _site;
        private readonly Document _map;

        /// <summary>A site with a list (a read-only column among them) and its connection; the viewer and the connector started.</summary>
        public TopicsToSharePointTests()
        {
            string host = "team" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".example";
            _teamUrl = "https://" + host + "/sites/team/";
            _app.LocalFolder = Path.Combine(_dir, "host") + Path.DirectorySeparatorChar;
            O365Comm.Settings.SitesFolder = Path.Combine(_dir, "sites");
            _site = Path.Combine(O365Comm.Settings.SitesFolder, host, "sites", "team");
            Directory.CreateDirectory(Path.Combine(_site, "lists"));
            File.WriteAllText(Path.Combine(_site, "site.json"), @"{""Title"":""Team""}");
            File.WriteAllText(Path.Combine(_site, "lists", "Plans.json"), @"{""Id"":""5a1e0000-0000-4000-8000-000000000001"",""Title"":""Plans"",""Columns"":[
                {""Name"":""ID"",""Type"":""Counter"",""ReadOnly"":true},{""Name"":""Title""},
                {""Name"":""StartDate"",""Type"":""DateTime"",""Format"":""DateOnly""},{""Name"":""DueDate"",""Type"":""DateTime"",""Format"":""DateOnly""},
                {""Name"":""Priority"",""Type"":""Choice"",""Choices"":[""(1) High"",""(2) Normal"",""(3) Low""]},
                {""Name"":""Created"",""Type"":""DateTime"",""ReadOnly"":true}],
              ""Views"":[{""Title"":""All Items"",""Default"":true,""Fields"":[""Title"",""StartDate"",""DueDate"",""Priority"",""Created""]}]}");
            string connections = Path.Combine(_app.LocalFolder, "MindManager Explorer for SharePoint", "SiteConnections.xml");
            Directory.CreateDirectory(Path.GetDirectoryName(connections));
            File.WriteAllText(connections, "<?xml version=\"1.0\"?><SPSiteConnections><Items><SPSiteConnection><Key>k1</Key>"
                + "<DisplayName>Team</DisplayName><SiteUrl>" + _teamUrl + "</SiteUrl></SPSiteConnection></Items></SPSiteConnections>");
            Array custom = new object[0];
            _viewer.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _viewer, ref custom);
            _app.RegisterAddIn("Elnerex.Mm8Browser.AddIn", _viewer);
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref custom);
            _map = _app.Documents.Add();
            // Mono's WinForms context hands its posts only to the first thread that made one, which an earlier test may
            // have ended: the commands' steps run on the thread pool here, as the code does where no context is set.
            SynchronizationContext.SetSynchronizationContext(null);
        }

        public void Dispose()
        {
            Array custom = new object[0];
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            _viewer.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Directory.Delete(_dir, true);
        }

        /// <summary>Runs the host's message loop until the condition holds (or 10 s have passed).</summary>
        private static void Pump(Func<bool> done)
        {
            for (int i = 0; i < 1000 && !done(); i++)
            {
                System.Windows.Forms.Application.DoEvents();
                Thread.Sleep(10);
            }
            Assert.True(done());
        }

        /// <summary>The list's items as the site folder holds them (dates as their text); read again while the stand-in writes the file.</summary>
        private JArray Items
        {
            get
            {
                var reader = new Newtonsoft.Json.JsonTextReader(new StringReader(File.ReadAllText(Path.Combine(_site, "lists", "Plans.json"))))
                    { DateParseHandling = Newtonsoft.Json.DateParseHandling.None };
                try { return (JArray)JToken.ReadFrom(reader)["Items"] ?? new JArray(); }
                catch (Newtonsoft.Json.JsonException) { Thread.Sleep(10); return Items; }
            }
        }

        /// <summary>
        /// Sends the topics as SendTopicsToSharePoint does once its window (WPF) closes with Send: the window signs in to
        /// the site and reads its lists through SiteConnectionViewModel, the list picked goes to the send queue, and the
        /// progress window runs the queue through its view model. Answers the view model's result and its error summary.
        /// </summary>
        private Tuple<bool, string> Send(params Topic[] topics) => Send(null, topics);

        /// <summary>As above, with the field mapping chosen in the window (null: the window's choice left out).</summary>
        private Tuple<bool, string> Send(List<Data.SPFieldMapping> fieldMappings, params Topic[] topics)
        {
            var site = new SiteConnectionViewModel(AppSiteConnections.Connections.Items.Single(), new SPConnector.SPConnector());
            Task<List<O365Comm.Connectors.List>> lists = site.AuthenticateAsync(false, new string[0], CancellationToken.None, null)
                .ContinueWith(t => site.ReadSiteInfoAsync(true, CancellationToken.None)).Unwrap()
                .ContinueWith(t => site.GetListsInfoAsync(site.SiteConnection.GetSite().Lists, CancellationToken.None)).Unwrap();
            Pump(() => lists.IsCompleted);
            var errors = new CommandErrors();
            using (var queue = new SPAddQueue("AddQueue", string.Empty, ref errors))
            using (var progress = new SendTopicsProgressViewModel(queue))
            {
                foreach (Topic topic in topics)
                    queue.AddToSendQueue(topic, false, lists.Result.Single(), fieldMappings);
                Task<bool> sent = progress.StartAsync();
                Pump(() => sent.IsCompleted && progress.IsCompleted);
                return Tuple.Create(sent.Result, progress.ErrorsSummary);
            }
        }

        private Topic AddTopic(string text)
        {
            Topic topic = _map.CentralTopic.AddSubTopic(text);
            _map.Selection.Set(topic);
            return topic;
        }

        [Fact]
        public void SendTopics_CreatesItemsWithMappedValues_AndLinksTheTopics()
        {
            Topic plan = AddTopic("Plan the launch");
            plan.Task.StartDate = new DateTime(2025, 3, 1);
            plan.Task.DueDate = new DateTime(2025, 3, 14);
            plan.Task.Priority = MmTaskPriority.mmTaskPriority1;
            Topic book = AddTopic("Book the hall");

            Assert.True(Send(plan, book).Item1);

            Assert.Equal(new[] { "1|Plan the launch|2025-03-01T00:00:00Z|2025-03-14T00:00:00Z|(1) High", "2|Book the hall|||" },
                Items.Select(i => string.Join("|", new[] { "ID", "Title", "StartDate", "DueDate", "Priority" }.Select(c => (string)i[c]))));
            Assert.Equal(SPLinkedBusinessTopic.GetSPAIResultBusinessTopicUri(), plan.BusinessTopic.BusinessTypeUri);
            Assert.Equal(_teamUrl + "Lists/Plans/DispForm.aspx?ID=2", MMTopic.GetTopicAttrVal(book, MMTopic.TopicAttrs.ItemViewUrl));
        }

        [Fact]
        public void SendTopics_WithTheChosenFieldMapping_WritesOnlyTheChosenFields()
        {
            Topic plan = AddTopic("Plan the launch");
            plan.Task.StartDate = new DateTime(2025, 3, 1);
            plan.Task.DueDate = new DateTime(2025, 3, 14);

            var chosen = new List<Data.SPFieldMapping> {
                new Data.SPFieldMapping { InternalName = "Title", DisplayName = "Title", TopicField = Elnerex.RemoteData.TopicField.Text },
                new Data.SPFieldMapping { InternalName = "DueDate", DisplayName = "DueDate", TopicField = Elnerex.RemoteData.TopicField.DueDate } };
            Assert.True(Send(chosen, plan).Item1);

            JToken item = Items.Single();
            Assert.Equal(new[] { "Plan the launch", null, "2025-03-14T00:00:00Z" }, new[] { "Title", "StartDate", "DueDate" }.Select(c => (string)item[c]));
        }

        [Fact]
        public void ChangedSynchronisedTopic_UpdatesItsItem_ReadOnlyPropertyLeftAlone()
        {
            Topic plan = AddTopic("Plan the launch");
            Assert.True(Send(plan).Item1);
            CustomProperty created = plan.DataContainer.CustomProperties.CustomPropertyCollection.Cast<CustomProperty>().Single(p => p.DisplayName == "Created");
            Assert.True(created.ReadOnly);

            // One edit in the host that changes several fields (the topic-changed event fires around each and around all).
            plan.Change(() =>
            {
                created.Value = new DateTime(2020, 1, 1);
                plan.Text = "Plan the big launch";
                plan.Task.DueDate = new DateTime(2025, 4, 1);
                plan.Task.Priority = MmTaskPriority.mmTaskPriority3;
            });
            Pump(() => (string)Items[0]["Title"] == "Plan the big launch");

            JToken item = Items.Single();
            Assert.Equal(new[] { "2025-04-01T00:00:00Z", "(3) Low" }, new[] { (string)item["DueDate"], (string)item["Priority"] });
            Assert.NotEqual("2020-01-01T00:00:00Z", (string)item["Created"]);
            Assert.Equal(MMUtils.SPMapPartVariation.Normal, TopicVariation.GetVariation(plan));
        }

        [Fact]
        public void ClearedDueDate_ClearsTheItemsColumn()
        {
            Topic plan = AddTopic("Plan the launch");
            plan.Task.DueDate = new DateTime(2025, 3, 14);
            Assert.True(Send(plan).Item1);

            // The host's "no date" clears the due date.
            plan.Task.DueDate = new DateTime(1899, 12, 30);
            Pump(() => (string)Items[0]["DueDate"] != "2025-03-14T00:00:00Z");

            Assert.Equal(string.Empty, (string)Items.Single()["DueDate"]);
        }

        [Fact]
        public void GoToItem_OpensItsViewOrEditFormInTheViewer()
        {
            Topic item = AddTopic("Plan the launch");
            MMTopic.SetTopicAttrVal(item, MMTopic.TopicAttrs.ItemViewUrl, _teamUrl + "Lists/Plans/DispForm.aspx?ID=7");
            MMTopic.SetTopicAttrVal(item, MMTopic.TopicAttrs.ItemEditUrl, _teamUrl + "Lists/Plans/EditForm.aspx?ID=7");

            _app.Commands.FindByCaption(Resources.OptionPane_OpenModeView).FireClick();
            Assert.Equal(_teamUrl + "Lists/Plans/DispForm.aspx?ID=7", _viewer.BrowserURL);
            _app.Commands.FindByCaption(Resources.OptionPane_OpenModeEdit).FireClick();
            Assert.Equal(_teamUrl + "Lists/Plans/EditForm.aspx?ID=7", _viewer.BrowserURL);
        }

        [Fact]
        public void RefusedWrite_EndsInTheTopicsErrorAndTheSendSummary()
        {
            File.WriteAllText(Path.Combine(_site, "site.json"), @"{""Title"":""Team"",""RefuseWrites"":true}");
            Topic plan = AddTopic("Plan the launch");

            Tuple<bool, string> sent = Send(plan);

            Assert.False(sent.Item1);
            Assert.Contains("403 Forbidden", sent.Item2);
            Assert.Contains("403 Forbidden", MMTopic.GetErrorDetails(plan));
            Assert.Empty(Items);
        }
    }
}
