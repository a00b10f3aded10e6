/*
 * Runs the socket client against a local SocketIoServer, and the Auth0, Crowdcast and Intercom
 * clients against a local InnovationCloudServer, each on a port from CloudPlaceFixture.FreePort.
 * The socket test depends on order: the server starts, the event handler is attached, the client
 * connects, emits, receives a push and disconnects last. The services test writes the Auth0 and
 * Intercom hosts into Settings.Default before building those clients, because they are expected to
 * use those hosts. Crowdcast is given its URL directly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CloudStorageServer;
using Elnerex.Wildcat.RestClient.InnovationCloud;
using Elnerex.Wildcat.RestClient.RemoteSocket;
using Newtonsoft.Json.Linq;
using Xunit;
using static CloudPlaceFixture;
using Settings = Elnerex.Wildcat.RestClient.Properties.Settings;

public class SocketAndInnovationCloudTests
{
    [Fact]
    public async Task Socket_ConnectsEmitsWithAcknowledgementReceivesAnEventAndDisconnects()
    {
        using (var server = new SocketIoServer(CloudPlaceFixture.FreePort()))
        using (var client = new RemoteSocketClient(new Uri(server.Address, "/")))
        {
            server.Start();
            // The TaskCompletionSource lets the test await the first event the server pushes;
            // TrySetResult, unlike SetResult, does not throw inside the handler if a second event
            // arrives.
            var received = new TaskCompletionSource<Response>();
            client.OnReceivedEvent += (s, e) => received.TrySetResult(((ResponseEventArgs)e).Response);

            await Within(client.ConnectAsync());
            Assert.True(client.Connected);

            // Passing true asks for an acknowledgement, so the returned response carries the
            // server's reply: Value holds UTF-8 JSON bytes echoing the map field, and the server
            // records the same payload as the first argument of its single received event.
            var ack = await Within(client.EmitAsync("save", "{\"map\":\"plan\"}", true, CancellationToken.None));
            Assert.Equal("save", ack.EventName);
            Assert.Equal("plan", (string)JObject.Parse(Encoding.UTF8.GetString(ack.Value.ToArray()))["map"]);
            Assert.Equal("plan", (string)server.ReceivedEvents.Single().Item2[0]["map"]);

            // A server push reaches the test only through OnReceivedEvent, which completes the
            // received task set up above.
            server.Emit("changed", new JObject { ["id"] = 7 });
            var pushed = await Within(received.Task);
            Assert.Equal("changed", pushed.EventName);
            Assert.Equal(7, (int)JObject.Parse(Encoding.UTF8.GetString(pushed.Value.ToArray()))["id"]);

            await Within(client.DisconnectAsync());
            Assert.False(client.Connected);
        }
    }

    [Fact]
    public async Task Socket_ConnectToNoServerFails()
    {
        // Nothing listens on a fresh free port, and the two-second ConnectionTimeout makes the
        // attempt end in RemoteSocketClientException rather than wait indefinitely.
        using (var client = new RemoteSocketClient(new Uri($"http://127.0.0.1:{CloudPlaceFixture.FreePort()}/")) { ConnectionTimeout = TimeSpan.FromSeconds(2) })
        {
            await Assert.ThrowsAsync<RemoteSocketClientException>(() => Within(client.ConnectAsync()));
            Assert.False(client.Connected);
        }
    }

    [Fact]
    public void IntercomHelper_HashesWithTheKey()
    {
        // The expected value is a fixed digest of the user id, so any change in how IntercomHelper
        // builds the hash breaks this test.
        Assert.Equal("a0d39ebede50b8a41ac50a986a3b78c3d4d30edb2cb0760cc903dd84daa74f14", IntercomHelper.HMACSHA256HashString("user-42"));
    }

    [Fact]
    public async Task Services_Auth0CrowdcastAndIntercomAnswerFromTheSettingsHosts()
    {
        using (var server = new InnovationCloudServer(CloudPlaceFixture.FreePort()))
        {
            server.Start();
            // Settings.Default is a static instance, so these host values stay set for any later
            // test in the same run.
            Settings.Default["Auth0Url"] = new Uri(server.Address, "auth0").ToString();
            Settings.Default["IntercomUrl"] = new Uri(server.Address, "intercom/").ToString();
            // Two conversations for u1, one read and one unread: Crowdcast returns both, while the
            // Intercom call with true returns only the unread one, whose body is New.
            server.Conversations.Add(new InnovationCloudServer.Conversation { UserId = "u1", Text = "Hello", Read = true });
            server.Conversations.Add(new InnovationCloudServer.Conversation { UserId = "u1", Text = "New" });

            var token = server.SignIn("ann@example.com", "Ann Lee");
            Assert.Equal("ann@example.com", (string)(await Within(new Auth0Client().GetUserInfo(token)))["email"]);
            // A token the server never issued makes GetUserInfo fail with HttpRequestException.
            await Assert.ThrowsAsync<HttpRequestException>(() => new Auth0Client().GetUserInfo("forged"));

            var crowdcast = new CrowdcastClient();
            var url = new Uri(server.Address, "crowdcast/").ToString();
            Assert.Equal(2, (await Within(crowdcast.GetConversations(url, "u1"))).Count());
            // A user with no conversations yields null rather than an empty sequence.
            Assert.Null(await Within(crowdcast.GetConversations(url, "u2")));

            var intercom = new IntercomClient();
            Assert.Equal("New", (string)(await Within(intercom.GetConversations(true, "u1"))).Single()["body"]);
            // SendEvent and SetUserCustomData are not awaited, so the loop below polls up to 100
            // times at 50 ms, about five seconds, until the server holds exactly one event and one
            // user.
            intercom.SendEvent("opened-map", "u1", new Dictionary<string, string> { ["map"] = "plan" });
            intercom.SetUserCustomData("u1", new Dictionary<string, string> { ["plan"] = "pro" });
            for (int i = 0; i < 100 && !(server.IntercomEvents.Count == 1 && server.IntercomUsers.Count == 1); i++)
            {
                await Task.Delay(50);
            }
            Assert.Equal("plan", (string)server.IntercomEvents.Single()["metadata"]["map"]);
            Assert.Equal("pro", (string)server.IntercomUsers["u1"]["custom_attributes"]["plan"]);
        }
    }
}
