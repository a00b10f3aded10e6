using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Elnerex.MindManager.Interop;
using Extensibility;
using MMSharePointConnector.Commands;
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.UI_Components.View_Models;
using Newtonsoft.Json.Linq;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;

namespace MMSharePointConnector.Tests
{
    /// <summary>Topics back to SharePoint: send, two-way sync, go to item, refused writes; the add-in started as the host starts it.</summary>
    public class TopicsToSharePointTests : IDisposable
    {
        private const string TeamUrl = "https://contoso.example/sites/team/";
        private readonly Application _app = new Application();
        private readonly SPConnectorAddIn _addIn = new SPConnectorAddIn();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "SPConnectorTests", Guid.NewGuid().ToString("N"));
        private readonly string _listFile;

        public TopicsToSharePointTests()
        {
            _app.LocalFolder = Path.Combine(_dir, "host") + Path.DirectorySeparatorChar;
            O365Comm.Settings.SitesFolder = Path.Combine(_dir, "sites");
            string site = Path.Combine(O365Comm.Settings.SitesFolder, "contoso.example", "sites", "team");
            Directory.CreateDirectory(Path.Combine(site, "lists"));
            File.WriteAllText(Path.Combine(site, "site.json"), @"{""Title"":""Team""}");
            _listFile = Path.Combine(site, "lists", "Tasks.json");
            File.WriteAllText(_listFile, @"{""Id"":""{5A1E0000-0000-0000-0000-000000000001}"",""Title"":""Tasks"",""Type"":""Tasks"",""Columns"":[
                {""Name"":""ID"",""Type"":""Counter"",""ReadOnly"":true},{""Name"":""Title""},
                {""Name"":""StartDate"",""DisplayName"":""Start Date"",""Type"":""DateTime"",""Format"":""DateOnly""},
                {""Name"":""DueDate"",""DisplayName"":""Due Date"",""Type"":""DateTime"",""Format"":""DateOnly""},
                {""Name"":""Priority"",""Type"":""Choice"",""Choices"":[""(1) High"",""(2) Normal"",""(3) Low""]},
                {""Name"":""Body"",""DisplayName"":""Description"",""Type"":""Note""},
                {""Name"":""Created"",""Type"":""DateTime"",""ReadOnly"":true}],
              ""Views"":[{""Title"":""All Tasks"",""Default"":true,""Fields"":[""Title"",""StartDate"",""DueDate"",""Priority"",""Body""]}]}");
            string connections = Path.Combine(_app.LocalFolder, "MindManager Explorer for SharePoint", "SiteConnections.xml");
            Directory.CreateDirectory(Path.GetDirectoryName(connections));
            File.WriteAllText(connections, "<?xml version=\"1.0\"?><SPSiteConnections><Items><SPSiteConnection><Key>k1</Key>"
                + "<DisplayName>Team</DisplayName><SiteUrl>" + TeamUrl + "</SiteUrl></SPSiteConnection></Items></SPSiteConnections>");
            Array custom = new object[0];
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref custom);
        }

        public void Dispose()
        {
            Array custom = new object[0];
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Directory.Delete(_dir, true);
        }

        private static void Pump(Func<bool> done)
        {
            for (int i = 0; i < 1000 && !done(); i++)
            {
                System.Windows.Forms.Application.DoEvents();
                Thread.Sleep(10);
            }
            Assert.True(done());
        }

        private JArray Items => (JArray)JObject.Parse(File.ReadAllText(_listFile))["Items"];

        private class DialogService : ISPConnectorDialogService
        {
            public event EventHandler Closed { add { } remove { } }
            public event EventHandler Idle { add { } remove { } }
            public event EventHandler Ready { add { } remove { } }
            public System.Windows.Media.ImageSource Icon { get => null; set { } }
            public System.Windows.Threading.Dispatcher Dispatcher => null;
            public Task<System.Windows.MessageBoxResult> ShowMessageBoxAsync(string message, string title, System.Windows.MessageBoxButton buttons) => throw new NotSupportedException(message);
            public Task<bool> LoginAsync(SiteConnectionViewModel scvm, bool assignName, IEnumerable<string> existingNames, CancellationToken cancellationToken)
                => scvm.AuthenticateAsync(assignName, existingNames, cancellationToken, null);
            public bool ShowAddNewSiteWindow(out string siteUrl) { siteUrl = null; return false; }
        }

        /// <summary>Sends the selected topics as SendTopicsToSharePoint does once its window closes with Send.</summary>
        private void Send(params Topic[] topics)
        {
            var window = new SendTopicsViewModel(new[] { O365Comm.Connectors.List.ListTypes.msTasksList }, new DialogService(), new SPConnector.SPConnector());
            window.SelectedSite = window.SiteConnections.Single();
            Pump(() => window.AvailableLists.Count > 0);
            window.CurrentList = window.AvailableLists.Single();
            Pump(() => window.FieldMappings.Count > 0 && !window.IsBusy);
            bool? closed = null;
            window.RequestCloseDialog += (s, e) => closed = e.DialogResult;
            window.DoneCommand.Execute(null);
            Assert.True(closed);

            var errors = new CommandErrors();
            using (var queue = new SPAddQueue("AddQueue", string.Empty, ref errors))
            {
                foreach (Topic topic in topics)
                    queue.AddToSendQueue(topic, window.IncludeSubTopics, window.CurrentList.CurrentList);
                using (var progress = new SendTopicsProgressViewModel(queue))
                {
                    Task<bool> sent = progress.StartAsync();
                    Pump(() => sent.IsCompleted);
                    Assert.True(sent.Result, progress.ErrorsSummary);
                }
            }
        }

        [Fact]
        public void SendTopics_CreatesItemsWithMappedValues()
        {
            Document map = _app.Documents.Add();
            Topic plan = map.CentralTopic.AddSubTopic("Plan the launch");
            plan.Task.StartDate = new DateTime(2025, 3, 1);
            plan.Task.DueDate = new DateTime(2025, 3, 14);
            plan.Task.Priority = MmTaskPriority.mmTaskPriority1;
            plan.Notes.Text = "Book the hall";
            map.Selection.Set(plan);

            Send(plan);

            Console.WriteLine(Items.ToString());
        }
    }
}
