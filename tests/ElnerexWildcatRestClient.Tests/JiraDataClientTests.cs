using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient;
using Elnerex.Wildcat.RestClient.RemoteData;
using JiraServer;
using Newtonsoft.Json.Linq;
using Xunit;

/// <summary>
/// The remote-data host add-in as the clients see it: unlicensed unless a test's own call sets it to
/// an offline Gold licence.
/// </summary>
internal sealed class RemoteDataHost : IRemoteDataClientHost, IApplicationLicense
{
    /// <summary>
    /// Drives both IsOffline and IsOfflineGoldEdition; it is false until a test sets it, and the
    /// last test shows a client refusing without it.
    /// </summary>
    public bool Licensed;
    /// <summary>
    /// Tests add each signed-in client here; Clients exposes the same list to the clients.
    /// </summary>
    public List<IRemoteDataClient> ClientList = new List<IRemoteDataClient>();
    public IEnumerable<IRemoteDataClient> Clients => ClientList;
    public IntPtr HostHWND => IntPtr.Zero;
    public bool IsReader => false;
    public IApplicationLicense License => this;
    public IApplicationLocale Locale => null;
    public IApplicationFeedback Feedback => null;
    public Elnerex.Wildcat.RestClient.InnovationCloud.IDesktopServerClient DesktopServerClient => null;
    public Elnerex.AddInLibrary.IApplication Application => null;
    public Elnerex.UI.IApplicationUIHost ApplicationUIHost => null;
    public bool IsToDoEnabled => true;
    public bool IsPlannerEnabled => true;
    /// <summary>
    /// The accessors drop every handler, so no licence change is ever reported.
    /// </summary>
    public event EventHandler LicenseChanged { add { } remove { } }
        public bool IsCloud => false;
        public bool IsCloudPerpetual => false;
        public bool IsCloudEnterpriseEdition => false;
        public bool IsTrial => false;
        public bool IsEligibleForTrial => false;
        public bool IsOffline => Licensed;
        public bool IsOfflineEnterpriseEdition => false;
        public bool IsOfflineGoldEdition => Licensed;
        /// <summary>
        /// The cloud and trial members throw NotSupportedException, so any call to them fails the
        /// test outright.
        /// </summary>
        public Task<Dictionary<string, CloudProductLicense>> GetCloudProductLicenseAsync(params string[] product) => throw new NotSupportedException();
        public Task StartTrialLicenseAsync() => throw new NotSupportedException();
        public void ShowUpgradeLicense(string purchaseUrl) => throw new NotSupportedException();
}

/// <summary>
/// JiraDataClient driven as the remote-data host drives it, against the Jira stand-in.
/// </summary>
public sealed class JiraDataClientTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for every test, so each test gets its own server, request log
    /// and host.
    /// </summary>
    private readonly JiraApiServer m_server;
    private readonly RemoteDataHost m_host = new RemoteDataHost();

    public JiraDataClientTests()
    {
        // The port comes from the cloud fixture's FreePort helper.
        m_server = new JiraApiServer(CloudPlaceFixture.FreePort());
        m_server.Start();
    }

    public void Dispose() => m_server.Dispose();

    /// <summary>
    /// What the Data Center sign-in window does: its view model with the site and application,
    /// the site's authorization page (which redirects with a code), then the code exchange, which
    /// hands the tokens to the client.
    /// </summary>
    private async Task<JiraDataClient> SignInAsync()
    {
        var client = new JiraDataClient(new RemoteDataSiteInformation { ConnectionType = EmjRemoteConnectionType.OnPremises, SiteUri = m_server.Address }) { Host = m_host };
        var model = new JiraDataCenterSignInModel();
        model.Initialize(client, null);
        model.BaseUri = m_server.Address.AbsoluteUri;
        model.ClientId = "mm-client";
        model.ClientSecret = "mm-secret";
        // CompleteSignInAsync is non-public, so it is bound to this client through reflection and
        // becomes the model's finish step. Without it, the code exchange would have no client to
        // give the tokens to.
        model.FinishSignInAsync = (JiraDataCenterSignInModel.FinishSignInDelegate)typeof(JiraDataClient)
            .GetMethod("CompleteSignInAsync", BindingFlags.Instance | BindingFlags.NonPublic)
            .CreateDelegate(typeof(JiraDataCenterSignInModel.FinishSignInDelegate), client);
        // Completes with the dialog result the model raises when it asks to close; TrySetResult
        // ignores any later request.
        var closed = new TaskCompletionSource<bool?>();
        model.RequestCloseDialog += (s, e) => closed.TrySetResult(e.DialogResult);
        // Redirects are not followed, so the authorization page's Location header, which carries
        // the code, can be read directly.
        using (var browser = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }))
        using (var page = await browser.GetAsync(JiraSignInUtilities.BuildAuthorizeUri(model.AuthorizationUri + "authorize", model.ClientId, model.Scopes, model.NewStateCode)))
        {
            // The state must come back as the model issued it; on failure, error holds the reason
            // and becomes the assertion message.
            Assert.True(JiraSignInUtilities.TryReadRedirect(page.Headers.Location, model.CurrentStateCode, out var code, out var error), error);
            // Executing the command with the code starts the token exchange, which ends by closing
            // the model.
            model.TokenCodeCommand.Execute(code);
        }
        // A true dialog result means the exchange finished; otherwise the model's error message is
        // reported.
        Assert.True(await closed.Task, model.ErrorMessage);
        m_host.ClientList.Add(client);
        return client;
    }

    /// <summary>
    /// Builds the saved query the client reads. filterId picks the filter, groupBy is an optional
    /// grouping field id, and resources chooses which users GetUsersAsync returns. Each pair in
    /// mappings maps an issue field id to a topic field.
    /// </summary>
    private static JObject Query(string filterId, string groupBy = "", string resources = "")
    {
        var mappings = new[] { ("issuekey", "Hyperlink"), ("summary", "Text"), ("status", "Tag"), ("priority", "Priority"), ("assignee", "Resource"), ("duedate", "DueDate"), ("comment", "Comments") };
        return new JObject
        {
            { "id", "q1" }, { "name", "Demo" },
            { "filter", new JObject { { "type", "starred" }, { "filterId", filterId } } },
            { "options", new JObject { { "listStyle", "hierarchical" }, { "groupByFieldId", groupBy }, { "resources", resources }, { "resourceGroupId", "jira-developers" } } },
            { "mappings", new JArray(mappings.Select(m => new JObject { { "fieldId", m.Item1 }, { "topicField", m.Item2 } })) },
        };
    }

    /// <summary>
    /// Flattens topics to the text of their first link, the issue key, with any subtopics nested in
    /// parentheses: for example "DEMO-1(DEMO-2(DEMO-3)) DEMO-4".
    /// </summary>
    private static string Keys(JToken topics) =>
        string.Join(" ", topics.Select(t => (string)t["links"]?[0]["values"][0]["text"] + (t["subtopics"] == null ? "" : "(" + Keys(t["subtopics"]) + ")")));

    [Fact]
    public async Task SignInRefreshesTheTokenFromStoredSettingsAndSignsOut()
    {
        m_host.Licensed = true;
        var client = await SignInAsync();
        Assert.True(client.IsLoggedIn);
        Assert.Equal("ada@example.test", client.AccountName);

        // The host stores the settings (tokens encrypted) and creates the client from them later,
        // when the access token has run out: the first call exchanges the refresh token.
        var settings = client.Settings;
        // An expiry one minute in the past makes the restored client exchange its refresh token on
        // its first call; RefreshCount checks that exactly one exchange happened.
        settings["tokens"]["expiresAt"] = DateTime.UtcNow.AddMinutes(-1);
        var restored = new JiraDataClient(settings) { Host = m_host };
        Assert.NotNull(await restored.RefreshItemAsync("10001", Query("10000"), CancellationToken.None));
        Assert.Equal(1, m_server.RefreshCount);

        var events = new List<string>();
        restored.SessionChanged += (s, e) => events.Add("session");
        restored.UiLoggedOut += (s, e) => events.Add("out");
        restored.Logout();
        Assert.False(restored.IsLoggedIn);
        // Logout raises SessionChanged before UiLoggedOut.
        Assert.Equal(new[] { "session", "out" }, events);
    }

    [Fact]
    public async Task QueriesRefreshIntoTopicTrees()
    {
        m_host.Licensed = true;
        var client = await SignInAsync();
        Assert.Equal(new[] { "All demo issues", "Open work of mine" }, (await client.LoadStarredFiltersAsync()).Select(f => f.Name));

        // Starred filter "project = DEMO": the epic hierarchy (epic link, then parent), with counts.
        var tree = (JObject)await client.RefreshQueryAsync(Query("10000"), CancellationToken.None);
        // The issues of this filter nest under their epic and parent; the root's first property
        // holds the count, 4 here.
        Assert.Equal("DEMO-1(DEMO-2(DEMO-3)) DEMO-4", Keys(tree["subtopics"]));
        Assert.Equal(4, (int)tree["properties"][0]["values"][0]);
        // The first child of the first epic, DEMO-2.
        var story = tree["subtopics"][0]["subtopics"][0];
        // The story's mapped fields in order: summary, status, the statuses it may move to,
        // assignee, due date, comment text and the browse link built from the site address.
        Assert.Equal(new object[] { "Design the start page", "To Do", "In Progress,Done", "bob", new DateTime(2031, 3, 15), "Use the new colours.", m_server.Address + "browse/DEMO-2" }, new object[] {
            (string)story["text"][0]["values"][0], (string)story["tags"][0]["values"][0], string.Join(",", story["tags"][0]["allowedValues"]), (string)story["resources"][0]["values"][0]["name"],
            (DateTime)story["dueDate"][0]["values"][0], (string)story["comments"][0]["values"][0]["text"], (string)story["links"][0]["values"][0]["url"] });

        // Grouped by assignee: the unassigned issue in the "None" group first.
        tree = (JObject)await client.RefreshQueryAsync(Query("10000", "assignee"), CancellationToken.None);
        // Grouping by assignee gives one group per assignee name, with the unassigned issue in
        // "None".
        Assert.Equal(new[] { "None:DEMO-3", "admin:DEMO-1", "bob:DEMO-2 DEMO-4" }, tree["subtopics"].Select(g => (string)g["group"] + ":" + Keys(g["subtopics"])));

        // JQL with currentUser() and !=, and a project's filter.
        Assert.Equal("DEMO-1", Keys((await client.RefreshQueryAsync(Query("10001"), CancellationToken.None))["subtopics"]));
        var projectQuery = Query("10002");
        projectQuery["filter"] = new JObject { { "type", "projectFilter" }, { "projectId", "10000" }, { "filterId", "10002" } };
        Assert.Equal("DEMO-4", Keys((await client.RefreshQueryAsync(projectQuery, CancellationToken.None))["subtopics"]));

        // Issue id 10002 refreshes to the topic for key DEMO-2.
        var item = await client.RefreshItemAsync("10002", Query("10000"), CancellationToken.None);
        Assert.Equal("DEMO-2", (string)item["links"][0]["values"][0]["text"]);
    }

    [Fact]
    public async Task EditingTheMappedFieldsWritesTheIssueBack()
    {
        m_host.Licensed = true;
        var client = await SignInAsync();
        var topic = (JObject)await client.RefreshItemAsync("10002", Query("10000"), CancellationToken.None);
        // Four mapped values change: status to Done, priority 1, a due date with a time of day,
        // and the assignee.
        topic["tags"][0]["values"] = new JArray("Done");
        topic["priority"][0]["values"] = new JArray(1);
        topic["dueDate"][0]["values"] = new JArray(new DateTime(2031, 4, 1, 15, 30, 0));
        topic["resources"][0]["values"] = new JArray(new JObject { { "id", "admin" }, { "name", "admin" } });

        Assert.True((bool)await client.EditItemAsync(topic, Query("10000"), CancellationToken.None));
        var issue = m_server.FindIssue("DEMO-2").Fields;
        // Priority 1 is stored as Highest, and the due date is stored as the day only, dropping
        // 15:30.
        Assert.Equal(new[] { "Done", "Highest", "2031-04-01", "admin" }, new[] { issue["status"]["name"], issue["priority"]["name"], issue["duedate"], issue["assignee"]["name"] }.Select(v => (string)v));
        // The status change goes through the issue's transitions endpoint.
        Assert.Contains("POST /rest/api/2/issue/10002/transitions", m_server.RequestLog);

        // Unchanged, nothing is sent.
        topic = (JObject)await client.RefreshItemAsync("10002", Query("10000"), CancellationToken.None);
        // A freshly refreshed topic has nothing to write, so the edit returns false.
        Assert.False((bool)await client.EditItemAsync(topic, Query("10000"), CancellationToken.None));

        // An issue without a due date gets one.
        var undated = (JObject)await client.RefreshItemAsync("10001", Query("10000"), CancellationToken.None);
        // DEMO-1 has no due date, so its whole dueDate section is replaced with a copy of the
        // dated topic's entry.
        undated["dueDate"] = new JArray(topic["dueDate"][0]);
        Assert.True((bool)await client.EditItemAsync(undated, Query("10000"), CancellationToken.None));
        Assert.Equal("2031-04-01", (string)m_server.FindIssue("DEMO-1").Fields["duedate"]);
    }

    [Fact]
    public async Task UsersOfAQueryAndIcons()
    {
        m_host.Licensed = true;
        var client = await SignInAsync();
        // Names of the users returned for the query's resources option, joined with spaces.
        async Task<string> Users(string resources) =>
            string.Join(" ", ((JArray)await client.GetUsersAsync(Query("10000", resources: resources), CancellationToken.None)).Select(u => (string)u["name"]));
        // "all" returns every site user; "group" the members of the query's jira-developers group;
        // "issuesOnly" the users on the filter's issues; an empty option returns none.
        Assert.Equal("admin bob carol", await Users("all"));
        Assert.Equal("admin bob", await Users("group"));
        Assert.Equal("admin bob", await Users("issuesOnly"));
        Assert.Equal("", await Users(""));

        // An SVG icon arrives as PNG; an attachment link naming another host is fetched from the
        // site as its thumbnail.
        var path = Path.GetTempFileName();
        // The call answers with a JSON true, and the file written starts with the PNG signature.
        Assert.Equal(true, (await client.DownloadIconAsync(m_server.Address + "images/icons/priorities/high.svg", path, CancellationToken.None)).ToObject<object>());
        Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, File.ReadAllBytes(path).Take(4));
        // The attachment content link is not fetched as given: the request log shows the
        // attachment's thumbnail being requested with redirect=false.
        Assert.Equal(true, (await client.DownloadIconAsync($"http://localhost:{m_server.Address.Port}/rest/api/2/attachment/content/10100", path, CancellationToken.None)).ToObject<object>());
        Assert.Contains("GET /rest/api/2/attachment/thumbnail/10100?redirect=false", m_server.RequestLog);
        File.Delete(path);
    }

    [Fact]
    public async Task RefusalsEndInTheClientsErrorPath()
    {
        m_host.Licensed = true;
        var client = await SignInAsync();

        // A 4xx from the site, with its message.
        var e = await Assert.ThrowsAsync<HttpRequestException>(() => client.RefreshQueryAsync(Query("99999"), CancellationToken.None));
        Assert.Contains("'99999' does not exist", e.Message);

        // A status no transition reaches.
        var topic = (JObject)await client.RefreshItemAsync("10001", Query("10000"), CancellationToken.None);
        // Blocked is not among the topic's allowed statuses, and the edit throws
        // InvalidOperationException.
        topic["tags"][0]["values"] = new JArray("Blocked");
        await Assert.ThrowsAsync<InvalidOperationException>(() => client.EditItemAsync(topic, Query("10000"), CancellationToken.None));

        // A refused refresh token ends the session; the client then offers its sign-in window
        // (WPF, which cannot open here).
        var settings = client.Settings;
        settings["tokens"]["expiresAt"] = DateTime.UtcNow.AddMinutes(-1);
        var restored = new JiraDataClient(settings) { Host = m_host };
        // With the tokens revoked before the restored client's first call, the refresh-token
        // exchange is refused and the client ends up signed out.
        m_server.RevokeTokens();
        await Assert.ThrowsAnyAsync<Exception>(() => restored.RefreshQueryAsync(Query("10000"), CancellationToken.None));
        Assert.False(restored.IsLoggedIn);

        // No licence: a refresh refuses before any request.
        m_host.Licensed = false;
        // The request count is unchanged after the refused refresh, which shows the licence check
        // comes before any request.
        var requests = m_server.RequestLog.Count;
        await Assert.ThrowsAsync<InvalidOperationException>(() => client.RefreshQueryAsync(Query("10000"), CancellationToken.None));
        Assert.Equal(requests, m_server.RequestLog.Count);
    }
}
