/*
 * Exercises the cloud client against a local API server, started for each test on a free loopback
 * port with two users. SignIn asks the server directly for a token pair and builds a CloudService
 * from its refresh and id tokens. The tests call the profile, status, capture, collaboration, team
 * and licence endpoints and check both the client's answers and what the server stored. Forced
 * expiry on the server tests that the client renews its id token and resends the request with its
 * body. One variant swaps in an HttpClient that disposes request content after sending. Dispose
 * stops the server.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CloudServer;
using Elnerex.Cloud;
using Xunit;

public class CloudServiceTests : IDisposable
{
    readonly CloudApiServer m_server;
    readonly CloudApiServer.User m_ann, m_bob;

    public CloudServiceTests()
    {
        // The OS picks a free port for the listener, which then releases it for the server.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        m_server = new CloudApiServer(port);
        m_server.Start();
        m_ann = m_server.AddUser("ann", "Ann", "ann@example.com");
        m_bob = m_server.AddUser("bob", "Bob", "bob@example.com");
    }

    public void Dispose() => m_server.Dispose();

    CloudService SignIn(CloudApiServer.User user)
    {
        // The server issues the tokens directly, so no sign-in request goes through the client.
        var tokens = m_server.SignIn(user);
        return new CloudService(m_server.Address, tokens.RefreshToken, tokens.IdToken);
    }

    [Fact]
    public async Task SignIn_ProfileStatusAndLogout()
    {
        var cloud = SignIn(m_ann);
        CloudUser me = await cloud.Me();
        Assert.Equal(new[] { m_ann.Id, "ann", "Ann", "ann@example.com" }, new[] { me.Id, me.Login, me.Name, me.Email });
        Assert.Equal(HttpStatusCode.OK, await cloud.Status());

        int changed = 0;
        cloud.IdTokenChanged += (s, e) => changed++;
        // Logout raises IdTokenChanged exactly once and leaves an empty id token.
        await cloud.Logout();
        Assert.Equal(1, changed);
        Assert.Equal("", cloud.IdToken);
        // The server revoked the refresh token too, so the renewal attempt fails.
        Assert.Equal(HttpStatusCode.Unauthorized, await cloud.Status());
        // Me surfaces the failed call as an HttpRequestException, while Status returns the code.
        await Assert.ThrowsAsync<HttpRequestException>(() => cloud.Me());
    }

    [Fact]
    public async Task Captures_SendWithAndWithoutFile_ToRecipient_GetById()
    {
        // The second user must be a share partner before the first can pick them as a recipient.
        m_server.AddSharePartner(m_ann, m_bob);
        var ann = SignIn(m_ann).CaptureManager;

        // This capture has neither recipient nor file, and it is read back with every field intact
        // and no attachment.
        CaptureItem sent = await ann.SendItemAsync(new CaptureItem("text", "web", "Hello", "a note", "http://example.com/", null));
        CaptureItem got = await ann.GetItemAsync(sent.Id);
        Assert.Equal(new[] { "text", "web", "Hello", "a note", "http://example.com/", null }, new[] { got.Type, got.Source, got.Text, got.Note, got.Link, got.Attachment });
        Assert.NotNull(got.Created);

        CollaborateUser bob = (await ann.GetCollaborateUsersAsync(CollaborateUserType.Recipients)).Single();
        var file = new MemoryStream(Encoding.UTF8.GetBytes("file body"));
        sent = await ann.SendItemAsync(new CaptureItem("file", null, "Résumé", null, null, "Résumé.txt"), bob, file);
        Assert.Equal("Résumé.txt", sent.Attachment);
        // The server holds the uploaded bytes, which must match the stream that was sent.
        Assert.Equal("file body", Encoding.UTF8.GetString(m_server.Captures[sent.Id].File));
        Assert.Equal("Résumé", (await SignIn(m_bob).CaptureManager.GetItemAsync(sent.Id)).Text);

        // Nobody else can read it, and an unknown id is an error.
        var carl = SignIn(m_server.AddUser("carl", "Carl", "carl@example.com")).CaptureManager;
        // A user who is neither sender nor recipient gets an error, and so does an unknown id.
        await Assert.ThrowsAsync<HttpRequestException>(() => carl.GetItemAsync(sent.Id));
        await Assert.ThrowsAsync<HttpRequestException>(() => ann.GetItemAsync("nope"));
    }

    [Fact]
    public async Task CollaborateUsersByType_AndTeams()
    {
        var carl = m_server.AddUser("carl", "Carl", "carl@example.com");
        m_server.AddSharePartner(m_ann, m_bob);
        // This pending partnership runs from the third user to the first, so the third user shows
        // as a sender with Accepted false.
        m_server.AddSharePartner(carl, m_ann, "pending");
        // The third user's membership of the first user's team is pending, and so is the first
        // user's membership of the second user's team.
        m_server.AddTeam("Owned", m_ann).Members[carl.Id] = "pending";
        m_server.AddTeam("Invited", m_bob).Members[m_ann.Id] = "pending";
        m_server.AddTeam("Others", carl);
        var ann = SignIn(m_ann).CaptureManager;

        Assert.Equal("bob", string.Join(",", (await ann.GetCollaborateUsersAsync(CollaborateUserType.Recipients)).Select(u => u.Name.ToLower())));
        CollaborateUser sender = (await ann.GetCollaborateUsersAsync(CollaborateUserType.Senders)).Single();
        Assert.Equal(new object[] { carl.Id, "carl@example.com", false }, new object[] { sender.Id, sender.Email, sender.Accepted });
        // SendersAndRecipients joins both lists, sender first and then recipient.
        Assert.Equal(new[] { carl.Id, m_bob.Id }, (await ann.GetCollaborateUsersAsync(CollaborateUserType.SendersAndRecipients)).Select(u => u.Id));
        Assert.Empty(await ann.GetCollaborateUsersAsync(CollaborateUserType.None));

        // Only the owned team is accepted; without the filter the invited team follows, and
        // "Others" has no link to the first user and never appears.
        CollaborateTeam owned = (await ann.GetTeamsAsync(getAcceptedTeamsOnly: true)).Single();
        Assert.Equal(new object[] { "Owned", m_ann.Id, "Ann", true }, new object[] { owned.Name, owned.OwnerId, owned.OwnerName, owned.Accepted });
        Assert.Equal(new[] { "Owned", "Invited" }, (await ann.GetTeamsAsync()).Select(t => t.Name));

        // A capture sent to a team goes out as "team_id"; a member who has not accepted cannot read it.
        CaptureItem sent = await ann.SendItemAsync(new CaptureItem("text", null, "to the team", null, null, null), owned);
        // The server records the team's id on the capture.
        Assert.Equal(owned.Id, m_server.Captures[sent.Id].TeamId);
        await Assert.ThrowsAsync<HttpRequestException>(() => SignIn(carl).CaptureManager.GetItemAsync(sent.Id));
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public async Task ExpiredToken_IsRenewedAndTheRequestResentWithItsBody(bool frameworkRules)
    {
        m_server.AddSharePartner(m_ann, m_bob);
        var tokens = m_server.SignIn(m_ann);
        var cloud = new CloudService(m_server.Address, tokens.RefreshToken, tokens.IdToken);
        if (frameworkRules)
        {
            // The request content is then disposed after each send, so the resent request cannot
            // reuse the content of the first attempt.
            UseFrameworkRules(cloud);
        }
        CollaborateUser bob = (await cloud.CaptureManager.GetCollaborateUsersAsync(CollaborateUserType.Recipients)).Single();

        // Expiring the id token on the server makes the next request fail, which has the client
        // renew the token with the refresh token.
        m_server.Expire(cloud.IdToken);
        CaptureItem sent = await cloud.CaptureManager.SendItemAsync(new CaptureItem("file", null, "retried", null, null, "a.txt"), bob, new MemoryStream(Encoding.UTF8.GetBytes("payload")));
        // A new id token proves the renewal; the stored text and file prove that the resent
        // request carried the full body.
        Assert.NotEqual(tokens.IdToken, cloud.IdToken);
        Assert.Equal("retried", sent.Text);
        Assert.Equal("payload", Encoding.UTF8.GetString(m_server.Captures[sent.Id].File));
        // The capture's user id is the recipient's.
        Assert.Equal(m_bob.Id, m_server.Captures[sent.Id].UserId);

        m_server.Expire(cloud.IdToken);
        // The licence check sends a JSON body, so this covers resending a second kind of content.
        Assert.False(await cloud.GetIsLicenseValidAsync()); // a JSON body, resent
        // Signing in as the second user still works after the renewals.
        Assert.Equal("bob", (await SignIn(m_bob).Me()).Login);
    }

    [Fact]
    public async Task ExpiredToken_WithRefusedRenewal_FailsWithoutLooping()
    {
        // The server does not know this refresh token and refuses renewal, so the client reports
        // 401 and does not retry again.
        var cloud = new CloudService(m_server.Address, "unknown refresh token", m_server.SignIn(m_ann).IdToken);
        m_server.Expire(cloud.IdToken);
        Assert.Equal(HttpStatusCode.Unauthorized, await cloud.Status());
        await Assert.ThrowsAsync<HttpRequestException>(() => cloud.Me());
    }

    [Fact]
    public async Task LicenceCheck_AnswersNotLicensed()
    {
        var cloud = SignIn(m_ann);
        Assert.False(await cloud.GetIsLicenseValidAsync());
        // Without a valid token the check throws rather than answering.
        await cloud.Logout();
        // After logout, the check throws rather than answering false.
        await Assert.ThrowsAsync<HttpRequestException>(() => cloud.GetIsLicenseValidAsync());
    }

    /// <summary>
    /// .NET Framework's HttpClient disposes a request's content once it is sent (Mono's does not): this handler
    /// does the same, so the test sees what the code meets on .NET Framework.
    /// </summary>
    class FrameworkRulesHandler : DelegatingHandler
    {
        /// <summary>
        /// The inner HttpClientHandler does the actual sending.
        /// </summary>
        public FrameworkRulesHandler() : base(new HttpClientHandler()) { }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // The content is disposed whether sending succeeded or threw.
            try { return await base.SendAsync(request, cancellationToken); }
            finally { request.Content?.Dispose(); }
        }
    }

    static void UseFrameworkRules(CloudService cloud)
    {
        // The replacement keeps the client's REST address as its base and asks for JSON;
        // m_httpClient is set by reflection, so a renamed field makes GetField return null and the
        // call fail.
        var client = new HttpClient(new FrameworkRulesHandler()) { BaseAddress = cloud.RestApiAddress };
        client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        typeof(CloudService).GetField("m_httpClient", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(cloud, client);
    }
}
