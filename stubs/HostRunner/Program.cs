// Stand-in for the host program itself: creates the host's Application (the stand-in), finds an add-in
// class by ProgId or full type name in the given or neighbouring assemblies (as CreateObject would),
// connects it, then carries out the arguments in order and disconnects.
//   HostRunner.exe [--load PATH.dll]... [--addin PROGID|TYPENAME] [--new | --open MAP] [--select TOPICTEXT]...
//                  [--dialog-file PATH | --dialog-cancel] [--click CAPTION] [--save MAP] [--print]
//                  [--open-link N | --open-attachment N] (of the first selected topic) [--open-url URL]
//                  [--pane-button NAME] (clicks a button, by name or text, in an add-in's task pane)
//                  [--accept-dialogs] (from then on an add-in's modal form is answered with its AcceptButton,
//                  pressed again while the form stays open, e.g. a wizard's Next then Finish; at most
//                  MaxAccepts presses a click, then the form is closed as without the option)
//                  [--wait MS] (the host's message loop runs for MS milliseconds: an add-in's background work,
//                  timers and delayed refreshes come back through it)
//                  [--edit FIELD=VALUE] (the user edits the selected topics: text, notes, start, due (yyyy-MM-dd),
//                  priority (0-9) or complete (0-100))
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Elnerex.MindManager.Interop;
using Extensibility;
using Forms = System.Windows.Forms;

internal static class Program
{
    private const int MaxAccepts = 10;
    private static bool s_acceptDialogs;

    [STAThread]
    private static int Main(string[] args)
    {
        List<string> assemblyPaths = new List<string>();
        string addInName = null;
        for (int i = 0; i < args.Length - 1; i++)
        {
            if (args[i] == "--load") assemblyPaths.Add(Path.GetFullPath(args[++i]));
            else if (args[i] == "--addin") addInName = args[++i];
        }
        string here = Path.GetDirectoryName(typeof(Program).Assembly.Location);
        AppDomain.CurrentDomain.AssemblyResolve += (s, e) => ResolveBeside(e.Name, assemblyPaths);

        Application app = new Application();
        HostInstall.Register(app);
        string pendingAnswer = null;
        bool answerPending = false;
        // No dialog window is shown: each --dialog-file or --dialog-cancel answers only the next
        // file dialog, and a dialog with no answer pending is cancelled. A real host's file dialog
        // waits for the user to choose instead.
        app.FileDialogHandler = dialog =>
        {
            string answer = answerPending ? pendingAnswer : null;
            answerPending = false;
            Console.WriteLine("[file dialog] " + dialog.Title + " (" + string.Join(", ", dialog.Filters.Cast<FileDialogFilter>().Select(f => f.Description))
                + ") -> " + (answer ?? "cancelled"));
            return answer;
        };

        // An add-in's options page: the host shows it in its options dialog; the runner prints the lists it shows, and confirms.
        app.OptionPanes.ShowHandler = pane =>
        {
            Forms.Control window = Forms.Control.FromHandle(new IntPtr(pane.hWnd));
            Func<Forms.Control, IEnumerable<Forms.Control>> all = null;
            all = c => c.Controls.Cast<Forms.Control>().SelectMany(child => new[] { child }.Concat(all(child)));
            IEnumerable<string> rows = window == null ? Enumerable.Empty<string>() : all(window).OfType<Forms.ListView>()
                .SelectMany(v => v.Items.Cast<Forms.ListViewItem>()).Select(i => string.Join(" | ", i.SubItems.Cast<Forms.ListViewItem.ListViewSubItem>().Select(si => si.Text)));
            Console.WriteLine("[option pane] " + pane.Caption + ": " + string.Join("; ", rows));
            return true;
        };

        IDTExtensibility2 addIn = null;
        Array custom = new object[0];
        if (addInName != null)
        {
            Type type = FindAddInType(addInName, assemblyPaths.Concat(Directory.GetFiles(here, "*.dll")));
            if (type == null)
            {
                Console.Error.WriteLine("Add-in not found: " + addInName);
                return 2;
            }
            addIn = (IDTExtensibility2)Activator.CreateInstance(type);
            ProgIdAttribute progId = type.GetCustomAttribute<ProgIdAttribute>();
            app.RegisterAddIn(progId != null ? progId.Value : type.FullName, addIn);
            addIn.OnConnection(app, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            addIn.OnStartupComplete(ref custom);
            Console.WriteLine("Connected " + type.FullName);
            PrintRibbon(app);
        }

        bool selectionFresh = true;
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--load":
                case "--addin": i++; break;
                case "--new": app.Documents.Add(); selectionFresh = true; break;
                case "--open": app.Documents.Open(args[++i]); selectionFresh = true; break;
                case "--select":
                    Topic topic = FindTopic(app.ActiveDocument, args[++i]);
                    if (topic == null) throw new ArgumentException("No topic with the text: " + args[i]);
                    if (selectionFresh) app.ActiveDocument.Selection.Set(topic); else app.ActiveDocument.Selection.Add(topic);
                    selectionFresh = false;
                    break;
                case "--dialog-file": pendingAnswer = Path.GetFullPath(args[++i]); answerPending = true; break;
                case "--dialog-cancel": pendingAnswer = null; answerPending = true; break;
                case "--click": Click(app, args[++i]); break;
                case "--save": app.ActiveDocument.SaveAs(args[++i]); Console.WriteLine("Saved " + app.ActiveDocument.FullName); break;
                case "--print": PrintMap(app.ActiveDocument); break;
                case "--open-link":
                case "--open-attachment":
                case "--open-url": OpenLink(app, args[i], args[++i]); break;
                case "--pane-button": ClickPaneButton(app, args[++i]); break;
                case "--accept-dialogs": s_acceptDialogs = true; break;
                case "--wait": Wait(int.Parse(args[++i])); break;
                case "--edit": Edit(app, args[++i]); break;
                default: throw new ArgumentException("Unknown argument: " + args[i]);
            }
        }

        if (addIn != null)
        {
            addIn.OnBeginShutdown(ref custom);
            addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Console.WriteLine("Disconnected");
        }
        return 0;
    }

    private static Assembly ResolveBeside(string name, List<string> assemblyPaths)
    {
        string file = new AssemblyName(name).Name + ".dll";
        string path = assemblyPaths.Select(p => Path.Combine(Path.GetDirectoryName(p), file)).FirstOrDefault(File.Exists);
        return path != null ? Assembly.LoadFrom(path) : null;
    }

    private static Type FindAddInType(string name, IEnumerable<string> files)
    {
        foreach (string file in files.Distinct())
        {
            Type[] types;
            try { types = Assembly.LoadFrom(file).GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            catch (BadImageFormatException) { continue; }
            Type found = types.FirstOrDefault(t => typeof(IDTExtensibility2).IsAssignableFrom(t) && !t.IsAbstract
                && (t.FullName == name || t.GetCustomAttribute<ProgIdAttribute>()?.Value == name));
            if (found != null) return found;
        }
        return null;
    }

    /// <summary>Asks the command's state as the host does, prints it, then clicks it regardless.</summary>
    private static void Click(Application app, string caption)
    {
        Command command = app.Commands.FindByCaption(caption);
        if (command == null) throw new ArgumentException("No command shown with the caption: " + caption);
        bool enabled, isChecked;
        command.FireUpdateState(out enabled, out isChecked);
        Console.WriteLine("[command] " + command.Caption + ": enabled=" + enabled + " checked=" + isChecked);
        using (WatchDialogs())
        {
            command.FireClick();
        }
    }

    /// <summary>While the timer runs, the add-in's own message boxes are printed and answered, so a run needs nobody at the display.</summary>
    private static Forms.Timer WatchDialogs()
    {
        Forms.Timer watcher = new Forms.Timer { Interval = 200 };
        int accepts = 0;
        watcher.Tick += (s, e) =>
        {
            foreach (Forms.Form form in Forms.Application.OpenForms.Cast<Forms.Form>().Where(f => f.Modal).ToList())
            {
                Forms.IButtonControl accept = form.AcceptButton;
                if (s_acceptDialogs && accept != null && accepts < MaxAccepts)
                {
                    accepts++;
                    bool messageBox = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic) != null;
                    Console.WriteLine("[dialog] " + form.Text + (messageBox ? ": " + ModalText(form) : string.Empty) + " -> " + ((Forms.Control)accept).Text);
                    accept.PerformClick();
                    continue;
                }
                Console.WriteLine("[message box] " + form.Text + ": " + ModalText(form));
                form.Close();
            }
        };
        watcher.Start();
        return watcher;
    }

    /// <summary>The user edits a field of each selected topic (the host raises its topic-changed event around each edit).</summary>
    private static void Edit(Application app, string edit)
    {
        string field = edit.Substring(0, edit.IndexOf('=')), value = edit.Substring(field.Length + 1);
        foreach (Topic topic in app.ActiveDocument.Selection.Cast<object>().OfType<Topic>().ToList())
        {
            switch (field)
            {
                case "text": topic.Text = value; break;
                case "notes": topic.Notes.Text = value; break;
                case "start": topic.Task.StartDate = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture); break;
                case "due": topic.Task.DueDate = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture); break;
                case "priority": topic.Task.Priority = (MmTaskPriority)int.Parse(value); break;
                case "complete": topic.Task.Complete = int.Parse(value); break;
                default: throw new ArgumentException("Unknown field: " + field);
            }
            Console.WriteLine("[edit] " + topic.Text + ": " + edit);
        }
    }

    /// <summary>The host idles: its message loop runs for the time given, then the next argument is carried out.</summary>
    private static void Wait(int milliseconds)
    {
        DateTime end = DateTime.Now.AddMilliseconds(milliseconds);
        using (WatchDialogs())
        {
            while (DateTime.Now < end)
            {
                Forms.Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
        }
    }

    /// <summary>
    /// The user opens a link: the add-ins' LinkManager handlers may take it, else the host opens it.
    /// Then the task panes are printed with the addresses their windows show.
    /// </summary>
    private static void OpenLink(Application app, string kind, string target)
    {
        bool taken = false;
        if (kind == "--open-url")
        {
            app.LinkManager.RaiseBeforeUrlOpened(target, ref taken);
        }
        else if (kind == "--open-link")
        {
            Hyperlink link = app.ActiveDocument.Selection.PrimaryTopic.Hyperlinks[int.Parse(target)];
            int opened = link.OpenCount;
            link.Open(false);
            taken = link.OpenCount == opened;
            target = link.Address;
        }
        else
        {
            Attachment attachment = app.ActiveDocument.Selection.PrimaryTopic.Attachments[int.Parse(target)];
            int opened = attachment.OpenCount;
            attachment.OpenAttachment(false);
            taken = attachment.OpenCount == opened;
            target = attachment.FileName;
        }
        Console.WriteLine("[open] " + target + ": " + (taken ? "taken by an add-in" : "opened by the host"));
        foreach (TaskPane pane in app.TaskPanes)
        {
            Forms.Control window = Forms.Control.FromHandle(new IntPtr(pane.hWnd));
            Func<Forms.Control, IEnumerable<Forms.Control>> all = null;
            all = c => c.Controls.Cast<Forms.Control>().SelectMany(child => new[] { child }.Concat(all(child)));
            string shown = window == null ? string.Empty : string.Join(" ", all(window).OfType<Forms.ComboBox>().Select(c => c.Text));
            Console.WriteLine("[task pane] " + pane.LongCaption + ": visible=" + pane.Visible + " " + shown);
        }
    }

    /// <summary>The user clicks a button in a task pane's window, which the host shows docked.</summary>
    private static void ClickPaneButton(Application app, string name)
    {
        Func<Forms.Control, IEnumerable<Forms.Control>> all = null;
        all = c => c.Controls.Cast<Forms.Control>().SelectMany(child => new[] { child }.Concat(all(child)));
        foreach (TaskPane pane in app.TaskPanes)
        {
            Forms.Control window = Forms.Control.FromHandle(new IntPtr(pane.hWnd));
            Forms.Button button = window == null ? null : all(window).OfType<Forms.Button>().FirstOrDefault(b => b.Name == name || b.Text == name);
            if (button == null) continue;
            window.Show();
            Console.WriteLine("[pane button] " + pane.LongCaption + " / " + name);
            button.PerformClick();
            return;
        }
        throw new ArgumentException("No task pane button: " + name);
    }

    private static string ModalText(Forms.Form form)
    {
        FieldInfo field = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
        return field != null ? Convert.ToString(field.GetValue(form)) : string.Join(" ", form.Controls.Cast<Forms.Control>().Select(c => c.Text));
    }

    private static Topic FindTopic(Document document, string text)
    {
        Func<Topic, Topic> find = null;
        find = t => t.Text == text ? t : t.SubTopics.Cast<Topic>().Concat(t.UnfilteredCalloutTopics.Cast<Topic>()).Select(find).FirstOrDefault(f => f != null);
        return new[] { document.CentralTopic }.Concat(document.AllFloatingTopics.Cast<Topic>()).Select(find).FirstOrDefault(f => f != null);
    }

    private static void PrintRibbon(Application app)
    {
        Console.WriteLine("Ribbon:");
        foreach (RibbonTab tab in app.Ribbon.Tabs)
            foreach (RibbonGroup group in tab.Groups)
            {
                Console.WriteLine("  " + tab.Caption + " / " + group.Caption);
                PrintControls(group.GroupControls, "    ");
            }
        foreach (Command command in app.Commands.Cast<Command>().Where(c => c.DynamicMenu != MmDynamicMenu.mmDynamicMenuNone))
        {
            Console.WriteLine("  menu " + command.DynamicMenu.ToString().Replace("mmDynamicMenu", string.Empty) + ": " + command.Caption);
        }
    }

    private static void PrintControls(Controls controls, string indent)
    {
        foreach (Control control in controls)
        {
            Console.WriteLine(indent + control.Caption);
            PrintControls(control.Controls, indent + "  ");
        }
    }

    private static void PrintMap(Document document)
    {
        Console.WriteLine("Map: " + document.Name);
        PrintTopic(document.CentralTopic, "  ");
        foreach (Topic floating in document.AllFloatingTopics) PrintTopic(floating, "  (floating) ");
        foreach (Relationship r in document.Relationships)
            Console.WriteLine("  relationship: " + Text(r.ConnectedObject1) + " -> " + Text(r.ConnectedObject2)
                + string.Concat(r.UnfilteredCalloutTopics.Cast<Topic>().Select(c => " (" + c.Text + ")")));
    }

    private static string Text(DocumentObject o) { return (o as Topic)?.Text ?? o.Type.ToString(); }

    private static void PrintTopic(Topic topic, string indent)
    {
        string pad = new string(' ', indent.Length);
        Console.WriteLine(indent + topic.Text + (topic.IsSelected ? "  [selected]" : string.Empty));
        if (!topic.Notes.IsEmpty) Console.WriteLine(pad + "  note: " + topic.Notes.Text);
        Task task = topic.Task;
        List<string> taskData = new List<string>();
        if (task.Complete >= 0) taskData.Add("complete=" + task.Complete + "%");
        if (task.Priority != 0) taskData.Add("priority=" + (int)task.Priority);
        if (task.HasStartDate) taskData.Add("start=" + task.StartDate.ToString("yyyy-MM-dd"));
        if (task.HasDueDate) taskData.Add("due=" + task.DueDate.ToString("yyyy-MM-dd"));
        if (task.Resources.Length > 0) taskData.Add("resources=" + task.Resources);
        if (taskData.Count > 0) Console.WriteLine(pad + "  task: " + string.Join(" ", taskData));
        foreach (CustomProperty p in topic.DataContainer.CustomProperties.CustomPropertyCollection)
            Console.WriteLine(pad + "  property: " + p.CustomPropertyName + " = " + p.Value);
        List<string> markers = topic.Icons.Select(i => "icon " + i.Name).Concat(topic.TextLabels.Cast<TextLabel>().Select(l => "label " + l.Name)).ToList();
        if (markers.Count > 0) Console.WriteLine(pad + "  markers: " + string.Join(", ", markers));
        foreach (Hyperlink link in topic.Hyperlinks) Console.WriteLine(pad + "  link: " + link.Address);
        foreach (Attachment attachment in topic.Attachments) Console.WriteLine(pad + "  attachment: " + attachment.FileName);
        foreach (Topic callout in topic.UnfilteredCalloutTopics) PrintTopic(callout, pad + "  (callout) ");
        foreach (Topic sub in topic.SubTopics) PrintTopic(sub, pad + "  ");
    }
}
