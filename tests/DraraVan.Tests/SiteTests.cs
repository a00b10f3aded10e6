/*
 * Runs the site connector's asynchronous calls against a local SOAP server that each test starts
 * on its own. The server holds three users, a root web, a team web with two lists and a group, and
 * four nested sub-webs below the team web. Each test builds a Site for the team URL, usually logs
 * in through Connect, then drives one call with Run, which subscribes to the call's completion
 * event and blocks until it fires. Results are read from the connector's properties afterwards, so
 * the order is always subscribe, start, wait, assert. Dispose calls SaveCredentialsToSystem(false)
 * for the team URL that Connect stores credentials under, then stops the server.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using DraraVan.Connectors;
using DraraVan.Utilities;
using SharePointSoapServer;
using Xunit;
using Field = SharePointSoapServer.SharePointServer.Field;

public class SiteTests : IDisposable
{
    readonly SharePointServer m_server;
    readonly Uri m_team;

    public SiteTests()
    {
        // Binding to port 0 lets the OS pick a free loopback port; the listener is stopped at once
        // so the server can bind that same port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        m_server = new SharePointServer(port);
        m_server.Start();
        m_team = new Uri(m_server.Address, "sites/team/");

        // Only the first user gets a password, and Connect stores that password; the other two
        // users exist to be found as members.
        var ann = m_server.AddUser(@"CONTOSO\ann", "Ann Archer", "ann@contoso.example", "secret");
        var bob = m_server.AddUser(@"CONTOSO\bob", "Bob Baker", "bob@contoso.example");
        m_server.AddUser(@"CONTOSO\cat", "Cat Cole", "cat@contoso.example");
        m_server.AddWeb("/", "Portal", "");
        // GetInformation must return this title and description, while TestConnection reports
        // "team" as DisplayName.
        var team = m_server.AddWeb("/sites/team/", "Team", "Where the team works");
        team.Users.Add(ann);
        // The second user reaches the team web only through this group, yet GetMembers lists that
        // user.
        m_server.AddGroup(team, "Team Members", "Those who work here", bob);
        // The Tasks list gets a second view, "Late", which ReadViews must return after "All
        // Items".
        m_server.AddList(team, "Documents", 101, new Field { Name = "FileLeafRef", Type = "File" });
        m_server.AddList(team, "Tasks", 107, new Field { Name = "Title", Type = "Text" }, new Field { Name = "DueDate", Type = "DateTime" }).Views.Add("Late");
        foreach (string web in new[] { "projects/", "projects/alpha/", "projects/alpha/beta/", "wiki/" })
        {
            // The title is the last path segment in upper case: "projects/alpha/beta/" trims to
            // "projects/alpha/beta", its last part is "beta", and the title becomes "BETA".
            m_server.AddWeb("/sites/team/" + web, web.TrimEnd('/').Split('/').Last().ToUpperInvariant(), "");
        }
    }

    public void Dispose()
    {
        // Uses the same team URL as Connect, but passes false, before the server stops.
        new WindowsLogin(null, m_team).SaveCredentialsToSystem(false);
        m_server.Dispose();
    }

    /// <summary>
    /// Starts a call and waits for the event that ends it. The call starts outside the test's own context,
    /// which would otherwise wait for the operations the site leaves open.
    /// </summary>
    static void Run(Action<BaseConnector.DraraVanSharePointCallback> hook, Func<bool> start)
    {
        // Each Run adds a fresh handler and never removes it, so later events also set the events
        // of earlier Runs, which nobody waits on any more.
        var done = new ManualResetEventSlim();
        hook(s => done.Set());
        Assert.True(Task.Run(() =>
        {
            // A false return from the start call fails the test before any waiting.
            SynchronizationContext.SetSynchronizationContext(null);
            return start();
        }).Result);
        // Twenty seconds bound a hung call; the outcome comes from the connector's properties once
        // the event has fired.
        Assert.True(done.Wait(TimeSpan.FromSeconds(20)), "no completion event");
    }

    /// <summary>Ann's Windows credentials are stored; the site connects with them.</summary>
    Site Connect()
    {
        // The credentials go to the system store for the team URL before the Site is built, so
        // that TestConnection can log in with them.
        new WindowsLogin(null, m_team) { Domain = "CONTOSO", Name = "ann", Password = "secret" }.SaveCredentialsToSystem(true);
        var site = new Site(null, m_team);
        Run(h => site.TestConnectionCompleted += h, () => site.TestConnection());
        return site;
    }

    [Fact]
    public void TestConnection_WithStoredWindowsCredentials_LogsIn()
    {
        Site site = Connect();
        Assert.True(site.Success && site.IsLoggedIn && site.IsAuthorized, site.Message);
        Assert.Equal(BaseConnector.LoginTypes.WindowsAuthentication, site.LoginType);
        Assert.Equal("team", site.DisplayName);
    }

    [Fact]
    public void TestConnection_WrongPasswordInTheDialog_EndsAtMaximumAttempts()
    {
        // No credentials are stored here, so the login falls back to its dialog, which the timer
        // below fills with a wrong password.
        var site = new Site(null, m_team);
        int completions = 0;
        site.TestConnectionCompleted += s => completions++;
        var dialogs = new HashSet<Form>();
        // answers each credentials dialog the login shows
        using (new System.Threading.Timer(_ =>
        {
            // After a first 300 ms delay, and then every 300 ms, the timer scans the open forms
            // for one with a "password" control whose window exists and fills it on that form's UI
            // thread through BeginInvoke.
            foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
                if (f.Controls["password"] != null && f.IsHandleCreated)
                    lock (dialogs)
                        if (dialogs.Add(f)) // once a dialog: a second click could reach it after it has closed
                            f.BeginInvoke((Action)(() =>
                            {
                                f.Controls["user"].Text = @"CONTOSO\ann";
                                f.Controls["password"].Text = "wrong";
                                ((Button)f.Controls["ok"]).PerformClick();
                            }));
        }, null, 300, 300))
        {
            Run(h => site.TestConnectionCompleted += h, () => site.TestConnection());
            // The timer keeps running through this sleep, so a further dialog or a second
            // completion would still be counted.
            Thread.Sleep(1000); // a second login path would still report
        }
        Assert.Equal(1, completions);
        // Two dialogs are each answered wrongly, followed by a single completion that reports
        // MaximumLoginAttempts.
        Assert.Equal(2, dialogs.Count);
        Assert.False(site.Success || site.IsLoggedIn || site.IsAuthorized);
        Assert.Equal(BaseConnector.ErrorCodes.MaximumLoginAttempts, site.ErrorCode);
    }

    [Fact]
    public void Call_WithoutCredentials_Gets401AndReportsIt()
    {
        // Nothing is stored for the server's root URL, so the list call meets the server's 401.
        var site = new Site(null, m_server.Address);
        Run(h => site.GetListsCompleted += h, site.GetLists);
        Assert.False(site.Success || site.IsAuthorized);
        Assert.Empty(site.Lists);
    }

    [Fact]
    public void GetInformation_GivesTitleAndDescription()
    {
        Site site = Connect();
        Run(h => site.GetInformationCompleted += h, site.GetInformation);
        Assert.True(site.Success, site.Message);
        Assert.Equal(new[] { "Team", "Where the team works" }, new[] { site.DisplayName, site.Description });
    }

    [Fact]
    public void GetLists_ThenReadSchemasOfTheTaskLists()
    {
        Site site = Connect();
        Run(h => site.GetListsCompleted += h, site.GetLists);
        Assert.Equal(new[] { "Documents", "Tasks" }, site.Lists.Select(l => l.DisplayName));
        // Template 101 comes back as DocumentLibrary and 107 as Tasks.
        Assert.Equal("DocumentLibrary,Tasks", string.Join(",", site.Lists.Select(l => l.ListType)));

        var read = new List<string>();
        site.ReadSchemaCompleted += l => read.Add(((List)l).DisplayName);
        // Only lists of type Tasks have their schema read, giving one per-list event for "Tasks"
        // and then the overall event that Run waits on.
        Run(h => site.ReadSchemasCompleted += h, () => site.ReadSchemas(List.ListTypes.Tasks));
        Assert.Equal(new[] { "Tasks" }, read);
        Assert.Equal(new[] { "Title:Text", "DueDate:DateTime" }, site.Lists[1].Columns.Select(c => c.Name + ":" + c.Type));
        // The Documents list was skipped, so its columns stay empty.
        Assert.Empty(site.Lists[0].Columns);
    }

    [Fact]
    public void ReadViews_OfAList()
    {
        Site site = Connect();
        Run(h => site.GetListsCompleted += h, site.GetLists);
        List tasks = site.Lists[1];
        Run(h => tasks.ReadViewsCompleted += h, tasks.ReadViews);
        Assert.True(tasks.Success, tasks.Message);
        Assert.Equal(new[] { "All Items", "Late" }, tasks.Views);
    }

    [Fact]
    public void ConvertDescriptionToDescriptionRtf_ReportsTheRichText()
    {
        Site site = Connect();
        Run(h => site.GetListsCompleted += h, site.GetLists);
        var row = new System.Xml.XmlDocument();
        // After XML parsing, ows_Body holds the HTML "<p>Do <b>{it}</b> &amp; café</p>Then";
        // braces are RTF control characters, so the converted text must escape them as \{it\}
        // inside the bold run.
        row.LoadXml("<row ows_ID='4' ows_Title='Plan' ows_Body='&lt;p&gt;Do &lt;b&gt;{it}&lt;/b&gt; &amp;amp; café&lt;/p&gt;Then' />");
        var item = new Item(null, site.Lists[1], row.DocumentElement);
        object updated = null;
        item.DescriptionRtfUpdated += s => updated = s;
        Assert.True(item.ConvertDescriptionToDescriptionRtf() && item.Success);
        Assert.Same(item, updated);
        Assert.StartsWith(@"{\rtf1", item.DescriptionRtf);
        Assert.Contains(@"\b \{it\}", item.DescriptionRtf);
    }

    [Fact]
    public void GetSubSites_RecursiveDownToTheLimit()
    {
        Site site = Connect();
        var found = new ConcurrentQueue<string>();
        // A ConcurrentQueue takes names from whatever thread raises each sub-site event.
        site.GetSubSiteCompleted += s => found.Enqueue(((Site)s).DisplayName);
        Run(h => site.GetSubSitesCompleted += h, () => site.GetSubSites(true, 2));
        // With depth 2, PROJECTS and WIKI at depth 1 and ALPHA at depth 2 are found, but BETA at
        // depth 3 is not; sorting removes any dependence on arrival order, and SubSites keeps only
        // the direct children.
        Assert.Equal(new[] { "ALPHA", "PROJECTS", "WIKI" }, found.OrderBy(n => n));
        Assert.Equal(new[] { "PROJECTS", "WIKI" }, site.SubSites.Select(s => s.DisplayName));
    }

    [Fact]
    public void GetMembers_OfTheWebAndOfTheSiteCollection_AndGroups()
    {
        Site site = Connect();
        Run(h => site.GetMembersCompleted += h, site.GetMembers);
        // The web's members are the first user directly and the second through the group; the
        // third user appears only when the site collection is asked.
        Assert.Equal(new[] { @"CONTOSO\ann", @"CONTOSO\bob" }, site.Members.Select(m => m.LoginName));
        Run(h => site.GetMembersCompleted += h, site.GetMembersFromSiteCollection);
        Assert.Equal(new[] { "Ann Archer", "Bob Baker", "Cat Cole" }, site.Members.Select(m => m.DisplayName));
        Run(h => site.GetGroupsCompleted += h, site.GetGroups);
        Assert.Equal("Team Members: Those who work here", string.Join(",", site.Groups.Select(g => g.DisplayName + ": " + g.Description)));
    }

    [Fact]
    public void GetMembers_FromEmails_KeepsTheKnownOnes()
    {
        Site site = Connect();
        // The first address differs from the third user's e-mail only in case and still matches;
        // the unknown address yields no member.
        Run(h => site.GetMembersCompleted += h, () => site.GetMembers(new List<string> { "CAT@contoso.example", "nobody@contoso.example" }));
        Member cat = Assert.Single(site.Members);
        Assert.Equal(new[] { @"CONTOSO\cat", "Cat Cole" }, new[] { cat.LoginName, cat.DisplayName });
    }
}
