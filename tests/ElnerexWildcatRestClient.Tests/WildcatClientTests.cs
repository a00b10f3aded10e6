/*
 * Runs WildcatClient and MftClient end to end against the WildcatApiServer held by WildcatFixture.
 * The tests cover sessions, files, folders, versions, check-out, sharing, gallery downloads, and
 * how errors reach request callbacks. Every request goes through the client from
 * WildcatClient.GetRestClient, and Run awaits ExecuteRequest and casts the result to what the
 * request yields. Most tests start with Connect, which adds a fresh account and signs in. A
 * Recorder passed to a request collects the failures its callbacks receive; Reports formats them
 * and Fails runs a request that must throw.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Elnerex.Wildcat.RestClient;
using Elnerex.Wildcat.RestClient.Mft;
using Elnerex.Wildcat.RestClient.Wildcat;
using WildcatServer;
using Xunit;
using static CloudPlaceFixture;

public class WildcatClientTests : IClassFixture<WildcatFixture>
{
    private readonly WildcatFixture f;

    public WildcatClientTests(WildcatFixture fixture)
    {
        f = fixture;
    }

    /// <summary>
    /// Read on every use; because the session opened by Connect carries over to later requests, the
    /// tests rely on this returning the same client each time.
    /// </summary>
    private static WildcatClient Client => WildcatClient.GetRestClient();

    /// <summary>
    /// The cast is unchecked, so T must match what the request yields or an InvalidCastException is
    /// thrown.
    /// </summary>
    private async Task<T> Run<T>(RestRequest request) => (T)await Within(Client.ExecuteRequest(request));

    /// <summary>What a request's callbacks were told, as "HTTP status:service code:retrying".</summary>
    private static string[] Reports(Recorder r) => r.Failures.Select(x => $"{(int)x.Item1.HttpStatusCode}:{x.Item1.RestErrorCode}:{x.Item2}").ToArray();

    /// <summary>
    /// Awaiting recorder.Done after the exception means the reports are read only once the recorder
    /// signals completion, not while callbacks may still be arriving.
    /// </summary>
    private async Task<string[]> Fails(Func<Recorder, RestRequest> request)
    {
        var recorder = new Recorder();
        // Any exception type is accepted; only the reports the callbacks received are compared.
        await Assert.ThrowsAnyAsync<Exception>(() => Run<object>(request(recorder)));
        await Within(recorder.Done.Task);
        return Reports(recorder);
    }

    /// <summary>
    /// A new account of the test user (so each test has its own root folder), then a connection.
    /// </summary>
    private async Task<WildcatApiServer.Account> Connect(int mapLimit = int.MaxValue)
    {
        // The default mapLimit of int.MaxValue keeps the limit out of the way; only the sharing
        // test passes 1 to reach it.
        var account = f.Server.AddAccount("Team", f.User, mapLimit);
        await Within(Client.Connect(f.User.Email, WildcatFixture.Password, f.Settings));
        return account;
    }

    [Fact]
    public async Task Session_ConnectsReconnectsAfterSessionTimeoutAndDisconnects()
    {
        // The notifications record whether the client announced a reconnect and the new session
        // id; they are detached again before disconnecting so later tests run without them.
        var notifications = new Notifications();
        Client.WildcatClientNotifications = notifications;
        var account = f.Server.AddAccount("Team", f.User);
        var data = (WildcatConnectResponseData)await Within(Client.Connect(f.User.Email, WildcatFixture.Password, f.Settings));
        Assert.True(Client.Connected);
        Assert.Equal("Ann", data.User.FirstName);
        Assert.Contains(data.Accounts, a => a.Key.AccountRefId == account.AccountRefId && a.Value == "ADMINISTRATOR");

        // With sessions expired, the folder request first gets 401 with SessionTimedOut, reported
        // with retrying True; the client reconnects and the same request still returns the Team
        // folder.
        f.Server.ExpireSessions();
        var recorder = new Recorder();
        var folder = await Run<WildcatFolder>(new WildcatGetFolderRequest(account.RootFolderId, false, recorder));
        Assert.Equal("Team", folder.Name);
        await Within(recorder.Done.Task);
        Assert.Equal(new[] { $"401:{(int)WildcatStatusCode.SessionTimedOut}:True" }, Reports(recorder));
        Assert.True(notifications.Reconnecting);
        Assert.NotNull(notifications.SessionId);
        Client.WildcatClientNotifications = null;

        // After Disconnect, QueueRequest refuses new work with false, and Connect with settings
        // that carry only the Url returns null instead of a task.
        await Within(Client.Disconnect());
        Assert.False(Client.Connected);
        Assert.False(Client.QueueRequest(new WildcatGetFolderRequest(account.RootFolderId)));
        Assert.Null(Client.Connect(f.User.Email, WildcatFixture.Password, new WildcatConnectionSettings { Url = f.Settings.Url }));
    }

    [Fact]
    public async Task Files_UploadListSearchGetDownloadUpdateRenameCopyMoveDelete()
    {
        var root = (await Connect()).RootFolderId;
        var docs = await Run<WildcatFolder>(new WildcatCreateFolderRequest(root, "Docs"));
        var archive = await Run<WildcatFolder>(new WildcatCreateFolderRequest(root, "Archive"));
        // The stored name comes from the third argument, not the local file name, and Path is the
        // folder path under the account, here /Team/Docs/.
        var file = await Run<WildcatFile>(new WildcatUploadFileRequest(docs.Id, f.WriteFile("local.mmap", "one"), "R&D Plan.mmap"));
        Assert.Equal(new[] { "R&D Plan.mmap", "/Team/Docs/" }, new[] { file.Name, file.Path });

        Assert.Equal(file.Id, Assert.Single(await Run<List<WildcatFile>>(new WildcatGetFileListRequest(docs.Id))).Id);
        // The search matches regardless of case: lower-case r&d plan finds R&D Plan.mmap.
        Assert.Equal(file.Id, Assert.Single(await Run<List<WildcatFile>>(new WildcatSearchFilesRequest(file.AccountRefId, "r&d plan"))).Id);
        var got = await Run<WildcatFile>(new WildcatGetFileRequest(file.Id));
        // The update passes the SyncVersion just read, and the server answers with it raised by
        // one, for example 1 becomes 2.
        var updated = await Run<WildcatFile>(new WildcatUpdateContentRequest(file.Id, f.WriteFile("new.mmap", "two"), got.SyncVersion));
        Assert.Equal(got.SyncVersion + 1, updated.SyncVersion);
        var downloaded = Path.Combine(f.Dir, "downloaded.mmap");
        await Run<object>(new WildcatDownloadFileRequest(file.Id, downloaded));
        Assert.Equal("two", File.ReadAllText(downloaded));

        Assert.Equal("Budget.mmap", (await Run<WildcatFile>(new WildcatRenameFileRequest(file.Id, "Budget.mmap"))).Name);
        var copy = await Run<WildcatFile>(new WildcatCopyFileRequest(file.Id, "Copy.mmap", archive.Id));
        Assert.Equal(new[] { archive.Id, "Copy.mmap" }, new[] { copy.ParentId, copy.Name });
        // A null name keeps the current name, so once the copy is deleted Archive lists only
        // Budget.mmap and Docs is empty.
        Assert.Equal(archive.Id, (await Run<WildcatFile>(new WildcatMoveFileRequest(file.Id, null, archive.Id))).ParentId);
        await Run<object>(new WildcatDeleteFileRequest(copy.Id));
        Assert.Equal(new[] { "Budget.mmap" }, (await Run<List<WildcatFile>>(new WildcatGetFileListRequest(archive.Id))).Select(x => x.Name));
        Assert.Empty(await Run<List<WildcatFile>>(new WildcatGetFileListRequest(docs.Id)));
    }

    [Fact]
    public async Task Folders_CreateRenameMoveCopyListDeleteUndeleteDestroy()
    {
        var root = (await Connect()).RootFolderId;
        var a = await Run<WildcatFolder>(new WildcatCreateFolderRequest(root, "A"));
        var b = await Run<WildcatFolder>(new WildcatCreateFolderRequest(root, "B"));
        Assert.Equal("Projects", (await Run<WildcatFolder>(new WildcatRenameFolderRequest(a.Id, "Projects"))).Name);
        // B moves under A with its name kept, so A holds one subfolder and its copy, Projects 2,
        // reports SubFolderCount 1.
        Assert.Equal(a.Id, (await Run<WildcatFolder>(new WildcatMoveFolderRequest(b.Id, null, a.Id))).ParentId);
        var copy = await Run<WildcatFolder>(new WildcatCopyFolderRequest(a.Id, "Projects 2", root));
        Assert.Equal(1, copy.SubFolderCount);
        Assert.Equal(new[] { "Projects", "Projects 2" }, (await Run<List<WildcatFolder>>(new WildcatGetFolderListRequest(root))).Select(x => x.Name));
        // A null parent lists the top-level folders, which include this account's root.
        Assert.Contains(await Run<List<WildcatFolder>>(new WildcatGetFolderListRequest(null)), x => x.Id == root);

        // Deleting a record is soft: B leaves normal listings but appears with SoftDeleted when
        // the list request's second argument is true, and A's SubFolderCount reads 0 or 1 by the
        // same flag.
        var deleted = await Run<DeleteWildcatRecordsResults>(new WildcatDeleteRecordRequest(b.Id));
        Assert.Equal(new[] { b.Id }, deleted.SuccessfulItems);
        Assert.Empty(await Run<List<WildcatFolder>>(new WildcatGetFolderListRequest(a.Id)));
        Assert.True(Assert.Single(await Run<List<WildcatFolder>>(new WildcatGetFolderListRequest(a.Id, true))).SoftDeleted);
        Assert.Equal(new[] { 0, 1 }, new[] {
            (await Run<WildcatFolder>(new WildcatGetFolderRequest(a.Id))).SubFolderCount,
            (await Run<WildcatFolder>(new WildcatGetFolderRequest(a.Id, true))).SubFolderCount });

        // Undelete restores B; the folder delete then removes it again, the first destroy erases
        // it from the server, and a second destroy of the same id lands in FailedItems.
        await Run<DeleteWildcatRecordsResults>(new WildcatUndeleteRecordRequest(b.Id));
        Assert.Single(await Run<List<WildcatFolder>>(new WildcatGetFolderListRequest(a.Id)));
        await Run<object>(new WildcatDeleteFolderRequest(b.Id));
        Assert.Equal(new[] { b.Id }, (await Run<DeleteWildcatRecordsResults>(new WildcatDestroyRecordRequest(b.Id))).SuccessfulItems);
        Assert.Null(f.Server.GetItem(b.Id));
        Assert.Equal(new[] { b.Id }, (await Run<DeleteWildcatRecordsResults>(new WildcatDestroyRecordRequest(b.Id))).FailedItems);
    }

    [Fact]
    public async Task Versions_And_CheckOut()
    {
        var root = (await Connect()).RootFolderId;
        var file = await Run<WildcatFile>(new WildcatUploadFileRequest(root, f.WriteFile("v.mmap", "one"), null));
        // The description holds quotes and a backslash to check they come back unchanged; the
        // first version is numbered 1.
        var version = await Run<WildcatFileVersion>(new WildcatCreateFileVersionRequest(file.Id, "first \"draft\" C:\\maps"));
        Assert.Equal(new[] { "1", "first \"draft\" C:\\maps" }, new[] { version.VersionNumber, version.VersionDescription });
        Assert.Equal("first", (await Run<WildcatFileVersion>(new WildcatChangeVersionDescriptionRequest(file.Id, version.VersionId, "first"))).VersionDescription);
        // After the content update the version list still holds only the named version, which
        // keeps the original content one.
        await Run<WildcatFile>(new WildcatUpdateContentRequest(file.Id, f.WriteFile("v2.mmap", "two"), file.SyncVersion));
        Assert.Equal("first", Assert.Single(await Run<List<WildcatFileVersion>>(new WildcatGetFileVersionListRequest(file.Id))).VersionDescription);
        var path = Path.Combine(f.Dir, "version.mmap");
        await Run<object>(new WildcatDownloadFileVersionRequest(version.VersionId, path));
        Assert.Equal("one", File.ReadAllText(path));
        // Promotion makes the old content current again and raises SyncVersion once more: 1 after
        // upload, 2 after the update, 3 after promoting.
        Assert.Equal(3, (await Run<WildcatFile>(new WildcatPromoteFileVersionRequest(file.Id, version.VersionId))).SyncVersion);
        await Run<object>(new WildcatDownloadFileRequest(file.Id, path));
        Assert.Equal("one", File.ReadAllText(path));
        await Run<object>(new WildcatDeleteFileVersionRequest(version.VersionId));
        Assert.Empty(await Run<List<WildcatFileVersion>>(new WildcatGetFileVersionListRequest(file.Id)));

        // The checked-out file records the caller's user agent, which begins with
        // WildcatTests/1.0.
        var checkedOut = await Run<WildcatFile>(new WildcatCheckOutFileRequest(file.Id, false));
        Assert.True(checkedOut.CheckedOut);
        Assert.StartsWith("WildcatTests/1.0", checkedOut.CheckoutUserAgent);
        // A stale token gets 409 with the server's check-out conflict code and is not retried; the
        // real CheckoutToken then checks in, and with true a version is added, so the list holds
        // one again.
        Assert.Equal(new[] { $"409:{WildcatApiServer.CheckOutConflict}:False" }, await Fails(r => new WildcatCheckInFileRequest(file.Id, "stale", true, r)));
        Assert.False((await Run<WildcatFile>(new WildcatCheckInFileRequest(file.Id, checkedOut.CheckoutToken, true))).CheckedOut);
        Assert.Single(await Run<List<WildcatFileVersion>>(new WildcatGetFileVersionListRequest(file.Id)));
        await Run<WildcatFile>(new WildcatCheckOutFileRequest(file.Id, false));
        // A second check-out is released by UndoCheckOut, which takes no token.
        Assert.False((await Run<WildcatFile>(new WildcatUndoCheckOutRequest(file.Id))).CheckedOut);
    }

    [Fact]
    public async Task Sharing_AclsContactsUsersAccountSubscriptionAndMapLimit()
    {
        // A limit of 1 lets the last step show the flag turn from false to true after a single
        // upload.
        var account = await Connect(mapLimit: 1);
        f.Server.AddAccountUser(account, f.Other, "CONTRIBUTOR");
        var root = account.RootFolderId;
        var readers = new List<WildcatUserAcl> { new WildcatUserAcl(f.Other.UserRefId, "CONTRIBUTOR", new List<string> { "READ" }) };
        var groups = new List<WildcatGroupAcl> { new WildcatGroupAcl(new Newtonsoft.Json.Linq.JObject { ["aclType"] = "GROUP", ["aclGroupName"] = "All", ["permissions"] = new Newtonsoft.Json.Linq.JArray("READ") }) };
        await Run<object>(new WildcatUpdateAclRequest(root, groups, readers));
        var invitee = new List<WildcatUserAcl> { new WildcatUserAcl("carol@example.com", "READER", "Carol", "Day", new List<string> { "READ" }) };
        // Inviting an address with no user sends mail with the given subject and leaves a PENDING
        // ACL with an empty user id, which the ordered list below expects after the group and the
        // accepted user.
        await Run<object>(new WildcatAddContactAclRequest(root, null, invitee, "Shared map", "Have a look"));
        Assert.Contains(f.Server.SentMails, m => m.To == "carol@example.com" && m.Subject == "Shared map");
        var acls = await Run<WildcatAclListsResponseData>(new WildcatGetAclListsRequest(root));
        Assert.Equal(new[] { "All", "ACCEPTED:" + f.Other.UserRefId, "PENDING:" }, acls.GroupAcls.Select(g => g.AclGroupName).Concat(acls.UserAcls.Select(u => u.InvitationStatus + ":" + u.UserRefId)));

        var contributor = Assert.Single(await Run<List<WildcatAccountUser>>(new WildcatGetAccountUsersRequest(account.AccountRefId, "CONTRIBUTOR")));
        var got = await Run<WildcatAccount>(new WildcatGetAccountRequest(account.AccountRefId));
        var subscription = await Run<GetSubscriptionInfoResults>(new GetSubscriptionInfoRequest("product-guid"));
        // One array keeps a single assertion over the contact, the other user's name, the
        // contributor role, the account with an empty expiry date, and a trial subscription that
        // has expired with status EXPIRED and no grace period.
        Assert.Equal(new object[] { "bob@example.com", "Bob", f.Other.UserRefId + ":CONTRIBUTOR", "Team:ADMINISTRATOR:", true, true, "EXPIRED", 0 }, new object[] {
            Assert.Single(await Run<List<WildcatContact>>(new WildcatGetContactsRequest(null))).PrimaryEmailAddress, (await Run<WildcatUser>(new WildcatGetUserRequest(f.Other.UserRefId))).FirstName,
            contributor.UserRefId + ":" + contributor.AccountRole, $"{got.AccountName}:{got.AccountRole}:{got.ExpiryDate}",
            subscription.Trial, subscription.ExpiryDate < DateTime.UtcNow, subscription.Status, subscription.GracePeriod });

        Assert.False(await Run<bool>(new WildcatGetMapLimitReachedRequest(account.AccountRefId, root)));
        await Run<WildcatFile>(new WildcatUploadFileRequest(root, f.WriteFile("m.mmap", "m"), null));
        Assert.True(await Run<bool>(new WildcatGetMapLimitReachedRequest(account.AccountRefId, root)));
    }

    [Fact]
    public async Task Gallery_ListsItemsAndDownloadsMapAndImage()
    {
        // Gallery items are added on the server before the MftClient is pointed at the gallery
        // address; Terminate in finally runs even when an assertion fails.
        var category = f.Server.AddGalleryItem("CATEGORY", "Business", null);
        var map = f.Server.AddGalleryItem("MAP", "SWOT", (string)category.Json["itemRef"], contents: new byte[] { 1, 2, 3 });
        map.Images["thumbnail"] = new byte[] { 9, 8 };
        var mft = MftClient.GetRestClient();
        mft.Initialize(f.Server.GalleryAddress.ToString());
        try
        {
            // Without filters the listing returns the category; with MAP and the category ref it
            // returns the map, which names that category.
            var all = (GetMftItemsResuls)await Within(mft.ExecuteRequest(new GetMftItemsRequest(null, "en", null, null)));
            Assert.Equal("Business", Assert.Single(all.Categories).Name);
            var inCategory = (GetMftItemsResuls)await Within(mft.ExecuteRequest(new GetMftItemsRequest(null, "en", "MAP", (string)category.Json["itemRef"])));
            var swot = Assert.Single(inCategory.Maps);
            Assert.Equal(new[] { "SWOT", (string)category.Json["itemRef"] }, new[] { swot.Name, swot.Categories.Single() });

            var mapPath = Path.Combine(f.Dir, "swot.mmap");
            var imagePath = Path.Combine(f.Dir, "swot.png");
            // The map contents and the thumbnail are written to the given paths, then compared
            // byte for byte with what the server stored.
            await Within(mft.ExecuteRequest(new DownloadMftMapRequest(swot.ItemRef, mapPath)));
            await Within(mft.ExecuteRequest(new DownloadMftImageRequest(swot.ItemRef, "thumbnail", imagePath)));
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(mapPath));
            Assert.Equal(new byte[] { 9, 8 }, File.ReadAllBytes(imagePath));
        }
        finally
        {
            mft.Terminate();
        }
    }

    [Fact]
    public async Task Errors_ReachCallbacksAsTheirCodesMap()
    {
        var root = (await Connect()).RootFolderId;

        // A service error code: reported at once, not sent again.
        Assert.Equal(new[] { $"404:{WildcatApiServer.ItemNotFound}:False" }, await Fails(r => new WildcatGetFileRequest("no-such-file", r)));

        // An HTTP error without a service code is sent again until it passes, or until the resend
        // attempts are used up; a 403 is final.
        f.Server.InjectFault(500, null, 2);
        // Two injected 500s then a success: two reports with retrying True and no final one, and
        // the folder still arrives; -1 is the code reported when the response carries no service
        // code.
        var flaky = new Recorder();
        Assert.Equal("Team", (await Run<WildcatFolder>(new WildcatGetFolderRequest(root, false, flaky))).Name);
        await Within(flaky.Done.Task);
        Assert.Equal(new[] { "500:-1:True", "500:-1:True" }, Reports(flaky));
        f.Server.InjectFault(503, null, 100);
        // With more injected failures than resends, the callback sees MaximumResendAttempts
        // reports with True, then one with False, and the request throws.
        Assert.Equal(Enumerable.Repeat("503:-1:True", Client.MaximumResendAttempts).Append("503:-1:False"), await Fails(r => new WildcatGetFolderRequest(root, false, r)));
        f.Server.InjectFault(403, null, 1);
        Assert.Equal(new[] { "403:-1:False" }, await Fails(r => new WildcatGetFolderRequest(root, false, r)));
        // A count of zero leaves no pending injected failure for later requests.
        f.Server.InjectFault(200, null, 0);

        // A refused sign-in ends the connection.
        var refused = new Recorder();
        // QueueConnectRequest returns true once queued; the outcome comes through the recorder,
        // whose Done result is the error carrying InvalidAuthentication.
        Assert.True(Client.QueueConnectRequest(f.User.Email, "wrong", f.Settings, refused));
        Assert.Equal((int)WildcatStatusCode.InvalidAuthentication, ((IRestRequestError)await Within(refused.Done.Task)).RestErrorCode);
        Assert.False(Client.Connected);
    }
}
