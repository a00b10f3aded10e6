/*
 * Starts a storage server on a free local port, creates users on it, and builds a cloud place
 * signed in as a given user through a minimal host. It also provides helpers for tests:
 * time-limited awaits, and Ui, which runs a job on one shared STA thread with a message loop while
 * a timer works any dialogs through a list of steps. That thread and its hidden main form are
 * created once, on first use, and reused by all tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Elnerex.Wildcat.RestClient;
using Elnerex.Wildcat.RestClient.InnovationCloud;
using Elnerex.Wildcat.RestClient.RemoteFiles;
using Storage = CloudStorageServer.CloudStorageServer;

/// <summary>
/// The storage stand-in with two users, and the host that hands the signed-in client to a place.
/// </summary>
public sealed class CloudPlaceFixture : IDisposable
{
    public CloudPlaceFixture()
    {
        // The server is started once per fixture, on a port chosen by FreePort.
        Server = new Storage(FreePort());
        Server.Start();
    }

    public Storage Server { get; }

    /// <summary>A new user (each test has its own storage), e.g. "ann": ann@example.com, Ann Lee.</summary>
    public Storage.User User(string name)
    {
        // The user name is reused as the local part of the email, and as the first name with its
        // first letter upper-cased; an empty name throws on name[0].
        return Server.AddUser(name, name + "@example.com", char.ToUpper(name[0]) + name.Substring(1), "Lee");
    }

    public static async Task<T> Within<T>(Task<T> task)
    {
        // The timeout check runs first, then the awaited task yields its result.
        await Within((Task)task);
        return await task;
    }

    public static async Task Within(Task task)
    {
        // The limit is 20 seconds; on timeout only an exception is thrown, and the task itself is
        // not cancelled.
        if (await Task.WhenAny(task, Task.Delay(20000)) != task)
        {
            throw new TimeoutException();
        }
        // Awaiting again rethrows the task's own exception if it failed.
        await task;
    }

    public static int FreePort()
    {
        // Port 0 asks the system for any free loopback port, which is read back and released for
        // the server to use.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    /// <summary>A place of the signed-in user, as the host add-in sets it up.</summary>
    public MindManagerCloudPlace Place(Storage.User user)
    {
        // SignIn yields the tokens the desktop client is built with.
        var tokens = Server.SignIn(user);
        // The place is built with null constructor arguments and gets its host through the Host
        // property.
        return new MindManagerCloudPlace(null, null) { Host = new Host(new DesktopServerClient(Server.Address.ToString(), tokens.IdToken, tokens.RefreshToken)) };
    }

    public void Dispose()
    {
        Server.Dispose();
    }

    public class Host : IRemoteFileClientHost, IApplicationLocale
    {
        public Host(IDesktopServerClient client) { DesktopServerClient = client; }
        /// <summary>
        /// A zero handle means dialogs get no owner window.
        /// </summary>
        public IntPtr HostHWND => IntPtr.Zero;
        public IApplicationLocale Locale => this;
        public string UiLanguage => "en";
        public IDesktopServerClient DesktopServerClient { get; }
    }

    /// <summary>
    /// This form is shared by all tests and is set on the UI thread by MainForm.
    /// </summary>
    private static Form s_main;

    /// <summary>
    /// Runs the job on the UI thread (one for all tests, with a message loop, as in the host); while
    /// the job's dialogs are open, a timer carries out the steps in turn (a step returns false to be
    /// tried again).
    /// </summary>
    public static T Ui<T>(Func<T> job, params Func<bool>[] steps)
    {
        T result = default;
        Exception error = null;
        using (var done = new ManualResetEventSlim())
        {
            // BeginInvoke queues the job onto the UI thread; the calling thread waits on done
            // until the job has finished.
            MainForm().BeginInvoke((Action)(() =>
            {
                var next = 0;
                var deadline = DateTime.UtcNow.AddSeconds(30);
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (s, e) =>
                {
                    // Past the 30-second deadline, the error lists every open form with its
                    // controls' texts, and the modal forms are closed so that the job can return.
                    if (DateTime.UtcNow > deadline)
                    {
                        var open = Application.OpenForms.Cast<Form>().Select(f => f.Text + ": " + string.Join("|", Descendants(f).Select(c => c.Text)));
                        // The first error is kept, so later ticks or a job exception do not
                        // replace it.
                        error = error ?? new TimeoutException($"UI step {next} was not done; open: {string.Join(" / ", open)}");
                        Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList().ForEach(f => f.Close());
                    }
                    else if (next < steps.Length && steps[next]())
                    {
                        next++;
                    }
                };
                timer.Start();
                // Dialogs the job opens run nested message loops on this thread, which keep the
                // timer ticking until the job returns.
                try { result = job(); }
                catch (Exception ex) { error = ex; }
                timer.Dispose();
                done.Set();
            }));
            done.Wait();
        }
        if (error != null)
        {
            // Errors from the job or from a timeout reach the test on the calling thread.
            throw error;
        }
        return result;
    }

    private static Form MainForm()
    {
        // The lock makes sure only one UI thread and form are ever created, even when tests call
        // this at the same time.
        lock (typeof(CloudPlaceFixture))
        {
            if (s_main == null)
            {
                using (var ready = new ManualResetEventSlim())
                {
                    var thread = new Thread(() =>
                    {
                        // The form is transparent and kept out of the taskbar, so it never shows,
                        // yet it gives the thread a message loop.
                        s_main = new Form { ShowInTaskbar = false, Opacity = 0 };
                        // The wait ends only when the form is shown, by which point its handle
                        // exists and BeginInvoke can be used.
                        s_main.Shown += (s, e) => ready.Set();
                        Application.Run(s_main);
                    }) { IsBackground = true };
                    // WinForms requires a single-threaded apartment thread.
                    thread.SetApartmentState(ApartmentState.STA);
                    thread.Start();
                    ready.Wait();
                }
            }
            return s_main;
        }
    }

    /// <summary>
    /// Returns the first visible open form of the type, or null, so a step can return false until
    /// the form appears.
    /// </summary>
    public static T OpenForm<T>() where T : Form => Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);

    /// <summary>
    /// Searches all nested controls by name; First throws when none matches.
    /// </summary>
    public static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true).First();

    /// <summary>
    /// Yields every nested control depth-first, each parent before its children.
    /// </summary>
    public static IEnumerable<Control> Descendants(Control control) => control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Descendants(c)));
}
