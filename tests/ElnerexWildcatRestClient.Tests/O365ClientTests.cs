using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Controllers;
using Elnerex.Wildcat.RestClient;
using Elnerex.Wildcat.RestClient.RemoteData;
using Elnerex.Wildcat.RestClient.RemoteData.O365Int;
using GraphServer;
using Newtonsoft.Json.Linq;
using Xunit;
using Interop = Elnerex.MindManager.Interop;
using TF = Elnerex.RemoteData.TopicField;

/// <summary>
/// The To Do and Planner clients driven as the remote-data host drives them, against the Graph
/// stand-in; the sign-in stand-in hands out the server's token in place of MSAL.
/// </summary>
public sealed class O365ClientTests : IDisposable
{
    /// <summary>
    /// Token provider for the clients: it takes one token from the given function on the first
    /// request and returns that same token on every later request, whatever refreshTokenIfExpiredIn
    /// is.
    /// </summary>
    private sealed class SignIn : IGraphClientTokenProvider
    {
        private readonly Func<string> m_issue;
        private string m_token;
        public SignIn(Func<string> issue) => m_issue = issue;
        public Task<string> GetTokenForUserAsync(CancellationToken cancellationToken, int refreshTokenIfExpiredIn = 5) => Task.FromResult(m_token ??= m_issue());
    }

    private readonly GraphApiServer m_server;
    private readonly RemoteDataHost m_host = new RemoteDataHost();
    /// <summary>
    /// Interop application used only by Topic to create the maps that send-to reads.
    /// </summary>
    private readonly Interop.Application m_app = new Interop.Application();

    public O365ClientTests()
    {
        m_server = new GraphApiServer(CloudPlaceFixture.FreePort());
        m_server.Start();
        // The first user added, whom later assertions see as the signed-in user: first among a
        // group's users and an assignee through MeId.
        m_server.AddUser("Ann Lee", "ann@example.com");
        // The base URL is a static setting, so every client made afterwards talks to this test's
        // server.
        BaseDataClientSettings.GraphBaseUrl = m_server.BaseUrl;
    }

    public void Dispose() => m_server.Dispose();

    /// <summary>The client the host makes from the source type, signed in through the stand-in.</summary>
    private TClient Connect<TClient>(IRemoteDataSourceType sourceType, EmjRemoteConnectionType connectionType) where TClient : class
    {
        // To Do is checked with SendTo and Planner with OnRoad; the host reports both features as
        // enabled.
        Assert.True(sourceType.IsEnabled(connectionType));
        // The client is created from the source type's ClientType with an empty settings object,
        // then registered with the host.
        var client = (IRemoteDataClient)Activator.CreateInstance(sourceType.ClientType, new JObject());
        client.Host = m_host;
        m_host.ClientList.Add(client);
        if (client is TodoDataClient todo)
            todo.TokenProvider = new SignIn(m_server.IssueToken);
        if (client is PlannerDataClient planner)
            planner.TokenProvider = new SignIn(m_server.IssueToken);
        return (TClient)client;
    }

    /// <summary>
    /// Pairs of Graph field id and topic field, in the collection type the query mappings use.
    /// </summary>
    private static Elnerex.UI.WPF.ViewModels.ObservableCollectionImpl<BaseFieldMapping> Mappings(params (string, TF)[] mappings) =>
        new Elnerex.UI.WPF.ViewModels.ObservableCollectionImpl<BaseFieldMapping>(mappings.Select(m => new BaseFieldMapping { FieldId = m.Item1, TopicField = m.Item2 }));

    /// <summary>Graph's JSON, its date strings kept as they are.</summary>
    private static JObject Json(string json) =>
        Newtonsoft.Json.JsonConvert.DeserializeObject<JObject>(json, new Newtonsoft.Json.JsonSerializerSettings { DateParseHandling = Newtonsoft.Json.DateParseHandling.None });

    /// <summary>
    /// Finds the field in one section whose id ends with fieldId and returns its values array. It
    /// gives null when the section or the field is missing.
    /// </summary>
    private static JArray Values(JToken topic, string section, string fieldId) =>
        (JArray)topic[section]?.FirstOrDefault(f => ((string)f["id"]).EndsWith(fieldId))?["values"];

    /// <summary>The values of a topic's fields past its text, section by section: a date as its UTC day, a note as its text, a user as its name.</summary>
    private static IEnumerable<object> Fields(JObject topic) => topic.Properties().Where(p => p.Name != "text" && p.Name != "subtopics" && p.Value is JArray)
        .SelectMany(p => p.Value.SelectMany(f => f["values"]))
        .Select(v => v.Type == JTokenType.Date ? ((DateTime)v).ToUniversalTime().Date : v is JObject o ? (string)(o["text"] ?? o["name"]) : ((JValue)v).Value);

    /// <summary>The selected topics of a map in the host stand-in, as the host reads them.</summary>
    private ITopicReader Topic(string text, Action<Interop.Topic> fill)
    {
        // Each call adds a new map, fills one subtopic of its central topic, and reads it back
        // through MapController as the single visible subtopic.
        var doc = m_app.Documents.Add("Map");
        fill(doc.CentralTopic.AddSubTopic(text));
        return new MapController(doc, false).VisibleCentralTopic.SubTopics.Single();
    }

    [Fact]
    public async Task ToDo_ImportsAListAsTopics_RefreshesAndWritesEditsBack()
    {
        var list = m_server.AddTodoList("Work");
        var taskId = m_server.AddTodoTask(list, Json(@"{ title: 'Write report', body: { content: 'Two pages', contentType: 'text' },
            importance: 'high', status: 'inProgress', categories: [ 'Blue' ],
            startDateTime: { dateTime: '2025-05-05T00:00:00.0000000', timeZone: 'UTC' }, dueDateTime: { dateTime: '2025-05-09T00:00:00.0000000', timeZone: 'UTC' } }"));
        m_server.AddTodoTask(list, new JObject { ["title"] = "Call Bob" });
        m_server.AddTodoTask(list, new JObject { ["title"] = "Book room" });
        var client = Connect<TodoDataClient>(new TodoDataSourceType(m_host), EmjRemoteConnectionType.SendTo);

        // The query the import dialog saves: the list, and its fields mapped as the dialog maps them.
        var query = JObject.FromObject(new TodoQuery { Name = "Work", TaskListId = list, Mappings = Mappings(("title", TF.Default), ("body", TF.Notes),
            ("categories", TF.Tag), ("importance", TF.Priority), ("status", TF.Tag), ("startDateTime", TF.StartDate), ("dueDateTime", TF.DueDate)) });

        var tree = await client.RefreshQueryAsync(query, CancellationToken.None);
        // The root's first property holds the list's name, and its subtopics are the tasks in the
        // order they were added.
        Assert.Equal("Work", (string)tree["properties"][0]["values"][0]);
        var tasks = (JArray)tree["subtopics"];
        Assert.Equal(new[] { "Write report", "Call Bob", "Book room" }, tasks.Select(t => (string)Values(t, "text", "title")[0]));
        var topic = (JObject)tasks[0];
        // importance "high" becomes priority 1, and status "inProgress" becomes the tag "In
        // progress".
        Assert.Equal(new object[] { "Blue", "In progress", 1, new DateTime(2025, 5, 5), new DateTime(2025, 5, 9), "Two pages" }, Fields(topic));

        var refreshed = await client.RefreshItemAsync((string)topic["id"], query, CancellationToken.None);
        // Refreshing one task by the topic's id yields the same JSON as the query did.
        Assert.True(JToken.DeepEquals(topic, refreshed));

        Values(topic, "text", "title")[0] = "Write final report";
        // Priority 9 is written back as importance "low"; the returned topic already carries the
        // new title.
        Values(topic, "priority", "importance")[0] = 9;
        var edited = await client.EditItemAsync(topic, query, CancellationToken.None);
        var stored = m_server.Find("tasks", taskId);
        Assert.Equal(("Write final report", "low"), ((string)stored["title"], (string)stored["importance"]));
        Assert.Equal("Write final report", (string)Values(edited, "text", "title")[0]);
    }

    [Fact]
    public async Task ToDo_SendsTopicsToAListAsNewTasks()
    {
        var list = m_server.AddTodoList("Inbox");
        var client = Connect<TodoDataClient>(new TodoDataSourceType(m_host), EmjRemoteConnectionType.SendTo);
        // The default send-to query for a list, made by the To Do utilities.
        var query = JObject.FromObject(TodoTaskUtilities.BuildDefaultSendToQuery(list));
        var topic = Topic("Buy milk", t =>
        {
            t.Notes.Text = "Two litres";
            // Priority 1 on the map topic is sent as importance "high", and the due date keeps its
            // day.
            t.Task.Priority = Interop.MmTaskPriority.mmTaskPriority1;
            t.Task.DueDate = new DateTime(2025, 6, 2);
        });

        var linked = await client.RefreshSendToQueryAsync(topic, query, CancellationToken.None);

        var sent = m_server.All("tasks").Single();
        Assert.Equal(("Buy milk", "Two litres", "high"), ((string)sent["title"], (string)sent["body"]["content"], (string)sent["importance"]));
        Assert.StartsWith("2025-06-02", (string)sent["dueDateTime"]["dateTime"]);
        // The linked topic's id is the list id and the new task id joined by a dot.
        Assert.Equal(list + "." + sent["id"], (string)linked["id"]);
    }

    [Fact]
    public async Task ToDo_FiltersSwitchedOnByTheImportWindowsCheckBoxes_KeepTheMatchingTasksWithAllAndWithAny()
    {
        var list = m_server.AddTodoList("Shop");
        foreach (var (title, due) in new[] { ("Buy milk", "2025-05-09"), ("Buy bread", "2025-07-01"), ("Call Bob", "2025-05-10") })
            m_server.AddTodoTask(list, Json(@"{ title: '" + title + "', dueDateTime: { dateTime: '" + due + "T00:00:00.0000000', timeZone: 'UTC' } }"));
        var client = Connect<TodoDataClient>(new TodoDataSourceType(m_host), EmjRemoteConnectionType.SendTo);

        // The query as the import window leaves it: a title and a due range typed, and their check boxes ticked.
        var query = new TodoQuery { Name = "Shop", TaskListId = list, Mappings = Mappings(("title", TF.Default)) };
        query.Options.TitleContains = "buy";
        query.Options.DueDateTimeCriteria = new BaseDateTimeRangeCriteria { Criteria = EmjDateTimeCriteria.Custom, From = new DateTime(2025, 5, 1), To = new DateTime(2025, 5, 31) };
        query.TitleContainsEnabled = true;
        query.DueDateEnabled = true;

        // Sets the match mode on the shared query, serializes it again, and returns the titles of
        // the topics that come back.
        async Task<IEnumerable<string>> Titles(EmjMatchCriteria match)
        {
            query.Options.MatchCriteria = match;
            var tree = await client.RefreshQueryAsync(JObject.FromObject(query), CancellationToken.None);
            return tree["subtopics"].Select(t => (string)Values(t, "text", "title")[0]);
        }
        // All needs both conditions: only "Buy milk" has "buy" in its title and a May due date.
        // Any needs one: "Buy bread" matches the title and "Call Bob" is due 10 May.
        Assert.Equal(new[] { "Buy milk" }, await Titles(EmjMatchCriteria.All));
        Assert.Equal(new[] { "Buy milk", "Buy bread", "Call Bob" }, await Titles(EmjMatchCriteria.Any));
    }

    [Fact]
    public async Task Planner_ImportsAPlanByBucket_RefreshesAndWritesEditsBack()
    {
        var bob = m_server.AddUser("Bob Stone", "bob@example.com");
        var plan = m_server.AddPlan(m_server.AddGroup("Team", bob), "Launch");
        var todo = m_server.AddBucket(plan, "To do");
        var done = m_server.AddBucket(plan, "Done");
        // The task is assigned to the signed-in user and Bob. Its details carry the description
        // "For the fair" and two checklist items, one checked and one not.
        var taskId = m_server.AddPlannerTask(plan, todo, Json($@"{{ title: 'Press kit', percentComplete: 50,
            startDateTime: '2025-05-05T00:00:00Z', dueDateTime: '2025-05-09T00:00:00Z', appliedCategories: {{ category1: true }},
            assignments: {{ '{m_server.MeId}': {{ orderHint: ' !' }}, '{bob}': {{ orderHint: ' !' }} }} }}"),
            "For the fair", new KeyValuePair<string, bool>("Photos", true), new KeyValuePair<string, bool>("Texts", false));
        m_server.AddPlannerTask(plan, done, new JObject { ["title"] = "Venue", ["percentComplete"] = 100 });
        var client = Connect<PlannerDataClient>(new PlannerDataSourceType(m_host), EmjRemoteConnectionType.OnRoad);
        var query = JObject.FromObject(new PlannerQuery
        {
            Name = "Launch tasks", PlanId = plan, GroupByEnabled = true, GroupByFieldId = "bucketId",
            Mappings = Mappings(("title", TF.Text), ("bucketId", TF.Tags), ("assignments", TF.Resource), ("percentComplete", TF.Progress),
                ("startDateTime", TF.StartDate), ("dueDateTime", TF.DueDate), ("checkListItems", TF.AttributeBoolean1), ("categories", TF.Tags)),
        });

        // Grouped by bucket, the tree holds one subtopic per bucket, each with that bucket's
        // tasks.
        var tree = await client.RefreshQueryAsync(query, CancellationToken.None);
        var buckets = (JArray)tree["subtopics"];
        // Bucket topics read "Bucket: " plus the name; Done comes first although it was added
        // second.
        Assert.Equal(new[] { "Bucket: Done", "Bucket: To do" }, buckets.Select(b => (string)b["text"][0]["values"][0]));
        var topic = (JObject)buckets[1]["subtopics"].Single();
        Assert.Equal("Press kit", (string)Values(topic, "text", "title")[0]);
        // category1 shows as "Red label", the checklist items as true and false, and the assignees
        // as the names of the signed-in user and Bob.
        Assert.Equal(new object[] { "To do", "Red label", true, false, 50, new DateTime(2025, 5, 5), new DateTime(2025, 5, 9), "Ann Lee", "Bob Stone" }, Fields(topic));

        var refreshed = await client.RefreshItemAsync((string)topic["id"], query, CancellationToken.None);
        Assert.True(JToken.DeepEquals(topic, refreshed));

        // Changing the bucket tag to the name "Done" moves the task to that bucket. Setting the
        // second properties entry, the checklist item Fields showed as false, to true leaves every
        // checklist item checked on the server.
        topic["tags"].First(f => ((string)f["id"]).EndsWith("bucketId"))["values"][0] = "Done";
        topic["properties"][1]["values"][0] = true;
        await client.EditItemAsync(topic, query, CancellationToken.None);
        Assert.Equal(done, (string)m_server.Find("ptasks", taskId)["bucketId"]);
        Assert.All(m_server.Find("ptaskdetails", taskId)["checklist"].Values(), item => Assert.True((bool)item["isChecked"]));
    }

    [Fact]
    public async Task Planner_GroupsTheTasksOfAllMyPlansByTheBucketsOfTheirOwnPlan()
    {
        var team = m_server.AddGroup("Team");
        foreach (var (planTitle, bucket, title) in new[] { ("Launch", "Press", "Press kit"), ("Fair", "Stand", "Booth") })
        {
            var plan = m_server.AddPlan(team, planTitle);
            m_server.AddPlannerTask(plan, m_server.AddBucket(plan, bucket), Json($@"{{ title: '{title}', assignments: {{ '{m_server.MeId}': {{ orderHint: ' !' }} }} }}"));
        }
        var client = Connect<PlannerDataClient>(new PlannerDataSourceType(m_host), EmjRemoteConnectionType.OnRoad);
        var query = JObject.FromObject(new PlannerQuery
        {
            Name = "My tasks", PlanId = PlannerPlanUtilities.c_dynamicPlanMyTasksId, GroupByEnabled = true, GroupByFieldId = "bucketId",
            Mappings = Mappings(("title", TF.Text)),
        });

        var tree = await client.RefreshQueryAsync(query, CancellationToken.None);
        Assert.Equal(new[] { "Bucket: Press: Press kit", "Bucket: Stand: Booth" },
            tree["subtopics"].Select(b => (string)b["text"][0]["values"][0] + ": " + string.Join(", ", b["subtopics"].Select(t => (string)Values(t, "text", "title")[0]))));
    }

    [Fact]
    public async Task Planner_SendsTopicsToAPlan()
    {
        var plan = m_server.AddPlan(m_server.AddGroup("Team"), "Launch");
        var client = Connect<PlannerDataClient>(new PlannerDataSourceType(m_host), EmjRemoteConnectionType.OnRoad);
        var query = JObject.FromObject(PlannerTaskUtilities.BuildDefaultSendToQuery(plan));
        var topic = Topic("Print flyers", t =>
        {
            t.Notes.Text = "500 copies";
            t.Task.Priority = Interop.MmTaskPriority.mmTaskPriority1;
            // Priority 1 on the topic is sent as Planner priority 0, and 25 percent complete is
            // sent unchanged.
            t.Task.Complete = 25;
            t.Task.StartDate = new DateTime(2025, 6, 2);
        });

        var linked = await client.RefreshSendToQueryAsync(topic, query, CancellationToken.None);

        var sent = m_server.All("ptasks").Single();
        Assert.Equal((plan, "Print flyers", 25, 0), ((string)sent["planId"], (string)sent["title"], (int)sent["percentComplete"], (int)sent["priority"]));
        // The topic's notes go into the task's details as its description.
        Assert.Equal("500 copies", (string)m_server.Find("ptaskdetails", (string)sent["id"])["description"]);
        Assert.Equal(plan + "." + sent["id"], (string)linked["id"]);
    }

    [Fact]
    public async Task Planner_LoadsTheGroupsOfTheUserAndTheUsersOfAGroup()
    {
        var bob = m_server.AddUser("Bob Stone", "bob@example.com");
        var team = m_server.AddGroup("Team", bob, m_server.AddUser("Cleo Hart", "cleo@example.com"));
        m_server.AddGroup("Board", m_server.AddUser("Dan Roe", "dan@example.com"));
        var client = Connect<PlannerDataClient>(new PlannerDataSourceType(m_host), EmjRemoteConnectionType.OnRoad);

        // With a null argument, the signed-in user's groups are loaded in the order they were
        // added.
        var groups = await client.LoadGroupsMemberOf(null, CancellationToken.None);
        Assert.Equal(new[] { "Team", "Board" }, groups.Select(g => g.DisplayName));

        // The users of the first group, in order, with the ids AddUser returned.
        var users = await client.LoadUsersAsync(groups.First().Id, null, CancellationToken.None);
        Assert.Equal(new[] { ("Ann Lee", "ann@example.com"), ("Bob Stone", "bob@example.com"), ("Cleo Hart", "cleo@example.com") },
            users.Select(u => (u.DisplayName, u.Mail)));
        Assert.Equal(bob, users.ElementAt(1).Id);
    }

    [Fact]
    public async Task GraphErrors_EndInTheClientsErrorPath()
    {
        var client = Connect<TodoDataClient>(new TodoDataSourceType(m_host), EmjRemoteConnectionType.SendTo);
        var missing = JObject.FromObject(new TodoQuery { Name = "Gone", TaskListId = "L404" });
        // An unknown list id makes the To Do client throw Graph's OData error with status 404.
        var error = await Assert.ThrowsAsync<Microsoft.Graph.Models.ODataErrors.ODataError>(() => client.RefreshQueryAsync(missing, CancellationToken.None));
        Assert.Equal(404, error.ResponseStatusCode);

        var signedOut = Connect<PlannerDataClient>(new PlannerDataSourceType(m_host), EmjRemoteConnectionType.OnRoad);
        // A token the server refuses makes the Planner refresh return null rather than throw, and
        // leaves the client signed out.
        signedOut.TokenProvider = new SignIn(() => "expired");
        Assert.Null(await signedOut.RefreshQueryAsync(missing, CancellationToken.None));
        Assert.False(signedOut.IsLoggedIn);
    }
}
