// Stand-in for the host program's Application object and its services (documents, paths, add-ins,
// feedback, links, document events, task panes, notifications), held in memory. The host runner and the
// tests create it with `new Application()` and hand it to an add-in's OnConnection.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    public class Application
    {
        private readonly Dictionary<string, object> _addIns = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public Application()
        {
            Documents = new Documents(this);
            Commands = new Commands(this);
            string assemblyFolder = System.IO.Path.GetDirectoryName(typeof(Application).Assembly.Location);
            ApplicationFolder = assemblyFolder + System.IO.Path.DirectorySeparatorChar;
            LocalFolder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ElnerexHost") + System.IO.Path.DirectorySeparatorChar;
        }

        public string Name { get; set; } = "Map Host";
        public string Version { get; set; } = "26.0.0";
        public string MindManagerLanguage { get; set; } = "en-US";
        public string MindManagerLanguageShort { get { return MindManagerLanguage.Split('-')[0]; } }
        /// <summary>The handle of the host's main window (a hidden window here), created when first asked for.</summary>
        public int hWnd
        {
            get
            {
                if (_mainWindow == null) _mainWindow = new System.Windows.Forms.Form { Text = Name, ShowInTaskbar = false };
                return _mainWindow.Handle.ToInt32();
            }
        }
        private System.Windows.Forms.Form _mainWindow;
        public MmArchitectureType Architecture
        {
            get { return Environment.Is64BitProcess ? MmArchitectureType.mmArchitectureTypeAmd64 : MmArchitectureType.mmArchitectureTypeX86; }
        }
        /// <summary>The 1-based entry last picked from a link sub-menu (0: none); the runner or a test sets it.</summary>
        public int LastSubMenu { get; set; }
        public int Left { get; set; }
        public int Top { get; set; }
        public int Width { get; set; } = 1024;
        public int Height { get; set; } = 768;

        public Documents Documents { get; }
        public Documents AllDocuments { get { return Documents; } }
        public Document ActiveDocument { get; private set; }
        public Commands Commands { get; }
        public Ribbon Ribbon { get; } = new Ribbon();
        public TaskPanes TaskPanes { get; } = new TaskPanes();
        public Events Events { get; } = new Events();
        public LinkManager LinkManager { get; } = new LinkManager();
        public FeedbackManager FeedbackManager { get; } = new FeedbackManager();
        public NotificationsDialog NotificationsDialog { get; } = new NotificationsDialog();
        public HostUtilities Utilities { get; } = new HostUtilities();
        public RemotePlacesManager RemotePlacesManager { get; } = new RemotePlacesManager();
        public BusinessTypeRegistry BusinessTypeRegistry { get; } = new BusinessTypeRegistry();
        public ControlStripTypeRegistry ControlStripTypeRegistry { get; } = new ControlStripTypeRegistry();
        public CustomResourcesManager CustomResourcesManager { get; } = new CustomResourcesManager();
        public OptionPanes OptionPanes { get; } = new OptionPanes();
        public HostOptions Options { get; } = new HostOptions();

        /// <summary>The host's install folder (GetPath(mmDirectoryApplication)), ending with a separator.</summary>
        public string ApplicationFolder { get; set; }
        /// <summary>The host's per-user data folder (GetPath(mmDirectoryLocal)), ending with a separator.</summary>
        public string LocalFolder { get; set; }

        /// <summary>
        /// Answers the host's file dialogs (the runner's or a test's part): gets the dialog, returns the chosen
        /// path, or null to cancel. With no handler every dialog is cancelled.
        /// </summary>
        public Func<FileDialog, string> FileDialogHandler { get; set; }

        /// <summary>The product's expiry state. Expired, unless a test's own call sets it.</summary>
        internal bool ProductExpired { get; set; } = true;

        public bool GetProductExpired()
        {
            return ProductExpired;
        }

        public string GetPath(MmDirectory directory)
        {
            string path = directory == MmDirectory.mmDirectoryApplication ? ApplicationFolder : LocalFolder;
            System.IO.Directory.CreateDirectory(path);
            return path;
        }

        public FileDialog GetFileDialog(MmFileDialogType type)
        {
            return new FileDialog(this, type);
        }

        /// <summary>Makes a connected add-in object reachable by its ProgId (the host does it on connect).</summary>
        public void RegisterAddIn(string progId, object addIn)
        {
            _addIns[progId] = addIn;
        }

        public object GetAddInByProgramId(string progId)
        {
            object addIn;
            return _addIns.TryGetValue(progId, out addIn) ? addIn : null;
        }

        public Document FindDocumentByInstanceId(string instanceId)
        {
            return Documents.Cast<Document>().FirstOrDefault(d => d.InstanceId == instanceId);
        }

        internal void SetActiveDocument(Document document)
        {
            if (ActiveDocument == document) return;
            if (ActiveDocument != null) Events.Raise(MmDocumentEventFlags.mmEventFlagDocumentDeactivated, ActiveDocument);
            ActiveDocument = document;
            if (document != null) Events.Raise(MmDocumentEventFlags.mmEventFlagDocumentActivated, document);
        }
    }

    public class Documents : IEnumerable
    {
        private readonly Application _application;
        private readonly List<Document> _items = new List<Document>();
        private int _newCount;

        internal Documents(Application application) { _application = application; }

        public int Count { get { return _items.Count; } }
        public Document this[int index] { get { return _items[index - 1]; } }

        /// <summary>Creates a new map ("Map1", ...) with its central topic selected, and activates it.</summary>
        public Document Add(string centralTopicText = "Central Topic")
        {
            Document document = new Document(_application, "Map" + (++_newCount));
            document.CentralTopic.Text = centralTopicText;
            return Attach(document, MmDocumentEventFlags.mmEventFlagDocumentAdded);
        }

        /// <summary>Opens a map saved as the stand-in's XML and activates it.</summary>
        public Document Open(string fileName)
        {
            Document document = new Document(_application, System.IO.Path.GetFileName(fileName));
            document.ExternalDocument.IsLoading = true;
            MapXml.Load(document, fileName);
            document.Path = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fileName)) + System.IO.Path.DirectorySeparatorChar;
            document.ExternalDocument.IsLoading = false;
            return Attach(document, MmDocumentEventFlags.mmEventFlagDocumentOpened);
        }

        /// <summary>The host's OPML import filter: the outline becomes a new, unsaved map.</summary>
        public Document ImportOpml(string fileName)
        {
            Document document = new Document(_application, System.IO.Path.GetFileNameWithoutExtension(fileName));
            MapXml.LoadOpml(document, fileName);
            return Attach(document, MmDocumentEventFlags.mmEventFlagDocumentAdded);
        }

        private Document Attach(Document document, MmDocumentEventFlags flag)
        {
            _items.Add(document);
            document.Selection.Set(document.CentralTopic);
            _application.Events.Raise(flag, document);
            _application.SetActiveDocument(document);
            return document;
        }

        internal bool Contains(Document document) { return _items.Contains(document); }

        internal void Remove(Document document)
        {
            _items.Remove(document);
            if (_application.ActiveDocument == document) _application.SetActiveDocument(_items.LastOrDefault());
        }

        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
    }

    /// <summary>Records every feedback (usage statistics) event that add-ins send.</summary>
    public class FeedbackManager : IFeedbackManager
    {
        public List<string> Log { get; } = new List<string>();

        public string this[MmFeedbackActions action]
        {
            get { return action.ToString().Replace("MmFeedbackAction", string.Empty); }
        }

        public void SendCustomEvent(MmFeedbackCategories category, string action, string label, int value)
        {
            Log.Add(category.ToString().Replace("MmFeedbackCategory", string.Empty) + "|" + action + "|" + label + "|" + value);
        }

        public IDocumentFeedbackManager GetDocumentManager(Document document)
        {
            return new DocumentFeedbackManager(this, document);
        }
    }

    public class DocumentFeedbackManager : IDocumentFeedbackManager
    {
        private readonly FeedbackManager _manager;
        private readonly Document _document;
        internal DocumentFeedbackManager(FeedbackManager manager, Document document) { _manager = manager; _document = document; }

        public void SendCustomEvent(MmFeedbackCategories category, string action, string label, int value)
        {
            _manager.SendCustomEvent(category, action, label + "|" + (_document != null ? _document.Name : string.Empty), value);
        }
    }

    /// <summary>Lets add-ins see (and cancel) the opening of hyperlinks, URLs and attachments.</summary>
    public class LinkManager
    {
        public event ILinkManagerEvents_BeforeHyperlinkOpenedEventHandler BeforeHyperlinkOpened;
        public event ILinkManagerEvents_BeforeUrlOpenedEventHandler BeforeUrlOpened;
        public event ILinkManagerEvents_BeforeAttachmentOpenedEventHandler BeforeAttachmentOpened;

        public void RaiseBeforeHyperlinkOpened(Document document, Topic topic, Hyperlink hyperlink, ref bool cancel)
        {
            BeforeHyperlinkOpened?.Invoke(document, topic, hyperlink, ref cancel);
        }

        public void RaiseBeforeUrlOpened(string url, ref bool cancel)
        {
            BeforeUrlOpened?.Invoke(url, ref cancel);
        }

        public void RaiseBeforeAttachmentOpened(Document document, Topic topic, Attachment attachment, ref bool cancel)
        {
            BeforeAttachmentOpened?.Invoke(document, topic, attachment, ref cancel);
        }
    }

    /// <summary>A document event registration: fires for the flags and times it was made for.</summary>
    public class Event : IEventEvents_Event
    {
        private readonly Events _owner;
        internal Event(Events owner, MmDocumentEventFlags flags, MmEventTime time, object source)
        {
            _owner = owner;
            Flags = flags;
            Time = time;
            Source = source;
        }

        public MmDocumentEventFlags Flags { get; }
        public MmEventTime Time { get; }
        public object Source { get; }
        public event IEventEvents_FireEventHandler Fire;

        internal void Raise(MmDocumentEventFlags flag, MmEventTime time, object source)
        {
            object extra = null;
            Fire?.Invoke((int)flag, time, source, ref extra);
        }

        public void Delete() { _owner.Items.Remove(this); }
    }

    public class Events : IEnumerable
    {
        internal readonly List<Event> Items = new List<Event>();

        public Event Add(MmDocumentEventFlags flags, MmEventTime time, object source = null)
        {
            Event e = new Event(this, flags, time, source);
            Items.Add(e);
            return e;
        }

        /// <summary>The host's side: a document event happens (before, then after).</summary>
        public void Raise(MmDocumentEventFlags flag, object source)
        {
            Raise(flag, MmEventTime.mmEventTimeBefore, source);
            Raise(flag, MmEventTime.mmEventTimeAfter, source);
        }

        /// <summary>The event fires at one time (before or after what happens) to the registrations for it.</summary>
        internal void Raise(MmDocumentEventFlags flag, MmEventTime time, object source)
        {
            foreach (Event e in Items.ToList())
            {
                if ((e.Flags & flag) != 0 && (e.Time & time) != 0) e.Raise(flag, time, source);
            }
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class TaskPane
    {
        private readonly TaskPanes _owner;
        internal TaskPane(TaskPanes owner, int hWnd, string iconPath, string longCaption, string shortCaption)
        {
            _owner = owner;
            this.hWnd = hWnd;
            IconPath = iconPath;
            LongCaption = longCaption;
            ShortCaption = shortCaption;
        }

        public int hWnd { get; }
        public string IconPath { get; }
        public string LongCaption { get; }
        public string ShortCaption { get; }
        public bool IsActivated { get; private set; }
        public bool TabVisible { get; set; } = true;
        public bool Visible { get; set; } = true;
        public int Width { get; set; } = 300;

        public void Activate()
        {
            foreach (TaskPane pane in _owner.Items) pane.IsActivated = false;
            IsActivated = true;
            Visible = true;
        }

        public void Delete() { _owner.Items.Remove(this); }
    }

    public class TaskPanes : IEnumerable
    {
        internal readonly List<TaskPane> Items = new List<TaskPane>();
        public int Count { get { return Items.Count; } }

        public TaskPane Add(int hWnd, string iconPath, string longCaption, string shortCaption)
        {
            TaskPane pane = new TaskPane(this, hWnd, iconPath, longCaption, shortCaption);
            Items.Add(pane);
            return pane;
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    /// <summary>The host's notification area: shown notifications are kept and written to the console.</summary>
    public class NotificationsDialog
    {
        public List<string> Shown { get; } = new List<string>();

        public void ShowNotification(string caption, string message, MmNotificationsDialogOptions options)
        {
            Shown.Add(caption + ": " + message);
            Console.WriteLine("[notification] " + caption + ": " + message);
        }
    }

    public class HostUtilities
    {
        /// <summary>Share links of the host's own cloud start with this address.</summary>
        public string CloudShareAddress { get; set; } = "https://share.localhost/";

        public bool IsCloudShareLink(string url)
        {
            return url != null && url.StartsWith(CloudShareAddress, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class RemotePlacesManager
    {
        /// <summary>A remote map is a web address of a file in the host's map format.</summary>
        public bool IsRemoteMapUrl(string url)
        {
            Uri uri;
            return Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
                && uri.AbsolutePath.EndsWith(MapXml.MapExtension, StringComparison.OrdinalIgnoreCase);
        }
    }
}
