/*
 * Drives the cloud place end to end against the shared fixture's server. The tests cover signing
 * in with kept tokens, folder and file operations, error reporting, and the open, save and folder
 * browse dialogs. For a dialog, a test hands Ui the blocking call plus steps built by Pick and
 * Answer. A step returns false while its window or list item is not there yet, and true once it
 * has acted on the browse form or message box that the call opened. Each test signs in its own
 * user names, so the class fixture's server can be shared.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using Elnerex.Wildcat.RestClient.InnovationCloud;
using Elnerex.Wildcat.RestClient.RemoteFiles;
using Xunit;
using static CloudPlaceFixture;
using R = Elnerex.Wildcat.RestClient.Properties.Resources;

public class CloudPlaceTests : IClassFixture<CloudPlaceFixture>
{
    /// <summary>
    /// The extension filter passed to open and save; the open test shows a shared .txt file left
    /// out of the list because of it.
    /// </summary>
    private static readonly List<string> Maps = new List<string> { ".mmap" };
    /// <summary>
    /// The display name of the user's own drive, built from resources; paths are expected to read
    /// AllFilesLabel, then this name, then any folders.
    /// </summary>
    private static readonly string MyFiles = string.Format(R.MyFilesDrive, R.MindManagerCloudServiceName);
    private readonly CloudPlaceFixture f;

    public CloudPlaceTests(CloudPlaceFixture fixture)
    {
        f = fixture;
    }

    /// <summary>
    /// Writes the text to a fresh temp file and returns its path, for use as the local source of a
    /// create or upload.
    /// </summary>
    private static string LocalFile(string text)
    {
        var path = Path.GetTempFileName();
        File.WriteAllText(path, text);
        return path;
    }

    /// <summary>
    /// The browse dialog's item list, found by its control name.
    /// </summary>
    private static ListView List(Form form) => Find<ListView>(form, "ItemList");

    /// <summary>A step: once the browse dialog lists the item, select it, then open it or press the dialog's button.</summary>
    private static Func<bool> Pick(string name, bool open, Action<Form> before = null) => () =>
    {
        var form = OpenForm<BrowseRemoteFileForm>();
        // No item yet while the form is not open, its list is disabled, or no entry's text equals
        // the name exactly; the step then reports not done.
        var item = form == null || !List(form).Enabled ? null : List(form).Items.Cast<ListViewItem>().FirstOrDefault(i => i.Text == name);
        if (item == null)
        {
            return false;
        }
        // Runs before anything is selected, so a caller can read the list as the dialog shows it,
        // as the open test does to record the listed names.
        before?.Invoke(form);
        // With open true, ListView's protected OnItemActivate is raised through reflection, the
        // event a double click raises. With open false, the form's OkButton is pressed instead.
        item.Selected = true;
        // Posted, as a click is: a message box that it opens must not hold up the steps' timer.
        form.BeginInvoke(open
            ? (Action)(() => typeof(ListView).GetMethod("OnItemActivate", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(List(form), new object[] { EventArgs.Empty }))
            : () => Find<Button>(form, "OkButton").PerformClick());
        return true;
    };

    /// <summary>A step: answer the open message box, keeping its text.</summary>
    private static Func<bool> Answer(DialogResult result, Action<string> text) => () =>
    {
        // The box is matched by its title and visibility, so the step keeps reporting not done
        // until the message box is actually shown.
        var box = Application.OpenForms.Cast<Form>().FirstOrDefault(b => b.Visible && b.Text == R.MessageBoxTitle);
        if (box == null)
        {
            return false;
        }
        // All label texts are joined with '|' into one string, so a test can check any part of the
        // message with Contains.
        text(string.Join("|", Descendants(box).OfType<Label>().Select(l => l.Text)));
        // Setting DialogResult on a modal form closes it with that result, so the blocked call
        // returns.
        box.DialogResult = result;
        return true;
    };

    [Fact]
    public void SignIn_WithTheStoredTokensFetchesTheUserThenInitsAndSignsOut()
    {
        // The first place only supplies tokens; the second is built from them with a new host
        // client, as a later session would be.
        var first = f.Place(f.User("ann"));
        // A later session: the host created the place with the tokens it kept, and the id token has expired since.
        var place = new MindManagerCloudPlace(first.AccessToken, first.RefreshToken) { Host = new Host(new DesktopServerClient(f.Server.Address.ToString(), null, null)) };
        // With the id tokens expired, the user's login and name asserted below must come from the
        // server, which also records the init for that email.
        f.Server.ExpireIdTokens();
        var changes = 0;
        place.SessionChanged += (s, e) => changes++;

        Assert.True(Ui(() => place.Login(RemoteRequestHost.Empty)));
        Assert.Equal("ann@example.com", place.CurrentUser.Login);
        Assert.Equal("ann", place.CurrentUser.Name);
        Assert.Contains("ann@example.com", f.Server.InitializedEmails);

        place.Logout(RemoteRequestHost.Empty);
        Assert.Null(place.CurrentUser);
        // One SessionChanged for the sign-in and one for the sign-out.
        Assert.Equal(2, changes);
    }

    [Fact]
    public async Task Files_CreateUploadDownloadRenameMoveDuplicateShareAndDelete()
    {
        var ann = f.User("amy");
        var bob = f.User("ben");
        var place = f.Place(ann);
        var host = RemoteRequestHost.Empty;
        // "2" is the id of the user's own top level: the new file's path reads all files, the
        // drive name, then Projects.
        var folder = await place.CreateFolderAsync("Projects", "2", host);
        var file = await place.CreateFileAsync(LocalFile("v1"), folder.Id, "plan.mmap", host);
        Assert.Equal(new[] { R.AllFilesLabel, MyFiles, "Projects" }, file.PathCollection.Select(p => p.Name));
        Assert.Equal("v1", Encoding.UTF8.GetString(f.Server.Find(ann, "/Projects/", "plan.mmap").Content));

        // The upload goes to the existing file id, so the content becomes "v2" and the name stays
        // plan.mmap.
        Assert.Equal("plan.mmap", (await place.UploadFileAsync(LocalFile("v2"), file.Id, host)).Name);
        var target = Path.GetTempFileName();
        Assert.True(await place.DownloadFileAsync(target, file.Id, host));
        Assert.Equal("v2", File.ReadAllText(target));

        // Rename and delete take the current name as well as the new one or the id.
        Assert.True(await place.RenameFileAsync(file.Id, "plan2.mmap", "plan.mmap", host));
        Assert.True(await place.RenameFolderAsync(folder.Id, "Work", "Projects", host));
        var archive = await place.CreateFolderAsync("Archive", "2", host);
        Assert.True(await place.MoveToFolderAsync(file.Id, "plan2.mmap", archive.Id, host));
        Assert.Equal("plan2.mmap", (await place.GetFolderItemsAsync(archive.Id, RemoteItem.EmjFields.All, host)).Single().Name);
        // The copy gets "_Copy" inserted before the extension: plan2.mmap becomes plan2_Copy.mmap.
        var copy = await place.DuplicateFileAsync(file.Id, host);
        Assert.Equal("plan2_Copy.mmap", copy.Name);
        Assert.Equal("", (await place.DuplicateFileAsync(file.Id, host)).Id);

        // The server shares the moved file with ben, with write access. The share info read
        // through the place shows him, and ben's place sees the file under "1" with its owner's
        // name and edit rights.
        f.Server.Share(f.Server.Find(ann, "/Archive/", "plan2.mmap"), bob, true);
        var share = await place.GetFileShareInfoAsync(file.Id, host);
        Assert.Equal("ben@example.com", share.Emails.Single().Email);
        Assert.True(share.Emails.Single().Permissions.CanWrite);
        var shared = (await f.Place(bob).GetFolderItemsAsync("1", RemoteItem.EmjFields.All, host)).Single();
        Assert.Equal(new object[] { "plan2.mmap", "Amy Lee", true }, new object[] { shared.Name, shared.Owner.Name, shared.Permissions.CanEdit });

        // Deleting the copy and then the Archive folder with its contents leaves only Work at the
        // top level.
        Assert.True(await place.DeleteFileAsync(copy.Id, copy.Name, host));
        Assert.True(await place.DeleteFolderAsync(archive.Id, "Archive", host));
        Assert.Equal(new[] { "Work" }, (await place.GetFolderItemsAsync("2", RemoteItem.EmjFields.Base, host)).Select(i => i.Name));

        // Surrounding spaces are trimmed and '/' and '?' become '-': " plan/v2?.mmap " turns into
        // "plan-v2-.mmap".
        var name = " plan/v2?.mmap ";
        Assert.True(place.ValidatePathName(ref name));
        Assert.Equal("plan-v2-.mmap", name);
        // A 200-character stem is cut to 100 characters, and the extension is kept.
        name = new string('a', 200) + ".mmap";
        place.ValidatePathName(ref name);
        Assert.Equal(new string('a', 100) + ".mmap", name);
    }

    [Fact]
    public async Task Errors_ReachGetErrorInfoAndTheMessageBoxes()
    {
        var bob = f.User("bob");
        var place = f.Place(bob);
        var host = RemoteRequestHost.Empty;
        await place.CreateFolderAsync("Twice", "2", host);
        // A second folder with the same name in the same parent raises a name conflict, which
        // GetErrorInfo turns into the resource's conflict text.
        var conflict = await Assert.ThrowsAsync<RemoteNameConflictException>(() => place.CreateFolderAsync("Twice", "2", host));
        Assert.Equal(R.ErrorConflict, place.GetErrorInfo(conflict).Description);

        // cat's file is shared read-only with bob, so his rename is refused. GetErrorInfo passes
        // the server's error code and description through.
        var readOnly = f.Server.AddFile(f.User("cat"), "/", "read-only.mmap", new byte[1]);
        f.Server.Share(readOnly, bob, false);
        var shared = (await place.GetFolderItemsAsync("1", RemoteItem.EmjFields.All, host)).Single(i => i.Name == "read-only.mmap");
        var denied = await Assert.ThrowsAnyAsync<Exception>(() => place.RenameFileAsync(shared.Id, "mine.mmap", shared.Name, host));
        Assert.Equal("access_denied", place.GetErrorInfo(denied).Code);
        Assert.Equal("You may only read this item.", place.GetErrorInfo(denied).Description);

        // Refused tokens: the sign-in fails, and says so in a message box.
        var signedOut = new MindManagerCloudPlace(null, null) { Host = new Host(new DesktopServerClient(f.Server.Address.ToString(), "old", "revoked")) };
        string shown = null;
        // Login returns false after showing a message box; Answer dismisses it with OK and keeps
        // its text.
        Assert.False(Ui(() => signedOut.Login(host), Answer(DialogResult.OK, t => shown = t)));
        Assert.Contains(R.LogInFailed, shown);
        // The refused request's status follows the unauthenticated text, as "(Unauthorized): ".
        Assert.Contains(R.ErrorUnauthenticated + "(Unauthorized): ", shown);
    }

    [Fact]
    public async Task Open_ThroughTheDialogFromSharedWithMe()
    {
        var dan = f.User("dan");
        var eve = f.User("eve");
        var place = f.Place(dan);
        // Both files are shared with dan, but only team.mmap matches the .mmap filter.
        var team = f.Server.AddFile(eve, "/", "team.mmap", Encoding.UTF8.GetBytes("<map/>"));
        f.Server.Share(f.Server.AddFile(eve, "/", "notes.txt", new byte[1]), dan, false);
        f.Server.Share(team, dan, false);
        string[] listed = null;

        // First the shared-with-me entry is activated to enter it, then team.mmap is chosen with
        // OK after the listed names are recorded.
        var file = Ui(() => place.OpenFile(null, EmjOpenFileMode.Open, Maps),
            Pick(R.SharedWithMe, true),
            Pick("team.mmap", false, form => listed = List(form).Items.Cast<ListViewItem>().Select(i => i.Text).ToArray()));

        Assert.Equal(new[] { "team.mmap" }, listed);
        var target = Path.GetTempFileName();
        Assert.True(await place.DownloadFileAsync(target, file.Id, RemoteRequestHost.Empty));
        Assert.Equal("<map/>", File.ReadAllText(target));
    }

    [Fact]
    public async Task Save_ANewNameThenReplaceTheExistingFile()
    {
        var fay = f.User("fay");
        var place = f.Place(fay);
        var host = RemoteRequestHost.Empty;

        // SaveFile is called on the UI with the name by ref and an out flag. The steps enter the
        // user's drive, type "Budget" and press OK. The result is the folder with id "2", the name
        // "Budget.mmap" with the extension added, and existing false.
        var saved = Ui(() => { var name = "Map1.mmap"; var item = place.SaveFile(ref name, out var existing, null, Maps); return Tuple.Create(item, name, existing); },
            Pick(MyFiles, true),
            () => { var form = OpenForm<BrowseRemoteFileForm>(); Find<TextBox>(form, "FilenameBox").Text = "Budget"; Find<Button>(form, "OkButton").PerformClick(); return true; });
        Assert.Equal(Tuple.Create("2", "Budget.mmap", false), Tuple.Create(saved.Item1.Id, saved.Item2, saved.Item3));
        await place.CreateFileAsync(LocalFile("first"), saved.Item1.Id, saved.Item2, host);

        string question = null;
        // The dialog starts where the last save ended.
        var replaced = Ui(() => { var name = "Map1.mmap"; var item = place.SaveFile(ref name, out var existing, null, Maps); return Tuple.Create(item, name, existing); },
            Pick("Budget.mmap", false),
            Answer(DialogResult.Yes, t => question = t));
        Assert.Contains(R.ErrorNameAlreadyExists, question);
        Assert.True(replaced.Item3);
        await place.UploadFileAsync(LocalFile("second"), replaced.Item1.Id, host);
        Assert.Equal("second", Encoding.UTF8.GetString(f.Server.Find(fay, "/", "Budget.mmap").Content));
    }

    [Fact]
    public async Task PickFolder_ThroughTheDialog()
    {
        var place = f.Place(f.User("gus"));
        var reports = await place.CreateFolderAsync("Reports", "2", RemoteRequestHost.Empty);

        // Entering the user's drive and then choosing Reports with OK returns that folder, whose
        // path stops at its parent drive.
        var folder = Ui(() => place.OpenFolder(), Pick(MyFiles, true), Pick("Reports", false));

        Assert.Equal(reports.Id, folder.Id);
        Assert.Equal(new[] { R.AllFilesLabel, MyFiles }, folder.PathCollection.Select(p => p.Name));
    }
}
