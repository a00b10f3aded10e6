// Stand-in for the host's document object model: a map (central topic, floating topics, relationships,
// background objects), its selection, attributes, marker groups, calendar and undo transactions, held in
// memory. Saved and opened as the stand-in's own XML (MapXml).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    /// <summary>
    /// Keeps a map's objects in plain lists: AllObjects walks the central topic, then the floating
    /// topics (each with its boundary, summary topic, callouts and subtopics, depth first), then
    /// each relationship with its callouts, then the background objects; FindByGuid and Range both
    /// search that walk, matching GUIDs without regard to case. SaveAs writes the map through
    /// MapXml, sets Name and Path from the file name, clears IsModified and raises DocumentSaved;
    /// Close raises DocumentClosed before the map turns invalid and leaves the application's
    /// documents. Selection.Add raises SelectionChanged even when nothing is added, and
    /// Transaction.End marks the map modified.
    /// </summary>
    public class DocumentProperties
    {
        public string CurrentHyperlinkBase { get; set; } = string.Empty;
        public string Author { get; set; } = string.Empty;
    }

    public class ExternalDocument
    {
        public bool IsLoading { get; internal set; }
    }

    public class DocumentWindow
    {
        private readonly Application _application;
        internal DocumentWindow(Application application) { _application = application; }
        /// <summary>The map's window lives in the host's main window.</summary>
        public int hWnd { get { return _application.hWnd; } }
    }

    public class Document : IDocument
    {
        internal readonly List<Topic> FloatingTopicList = new List<Topic>();
        internal readonly List<Relationship> RelationshipList = new List<Relationship>();
        internal readonly AttributeStore AttributeStore = new AttributeStore();
        internal readonly List<Transaction> TransactionLog = new List<Transaction>();
        private bool _closed;

        internal Document(Application application, string name)
        {
            Application = application;
            Name = name;
            CentralTopic = new Topic(this, null, System.IO.Path.GetFileNameWithoutExtension(name));
            Selection = new Selection(this);
            MapMarkerGroups = new MapMarkerGroups(this);
            Window = new DocumentWindow(application);
        }

        public Application Application { get; }
        /// <summary>The file name with its extension ("Map1" while unsaved).</summary>
        public string Name { get; internal set; }
        /// <summary>The folder the map is saved in, with a trailing separator; empty while unsaved.</summary>
        public string Path { get; internal set; } = string.Empty;
        public string FullName { get { return System.IO.Path.Combine(Path, Name); } }
        public string Guid { get; internal set; } = System.Guid.NewGuid().ToString("D").ToUpperInvariant();
        public string InstanceId { get; } = System.Guid.NewGuid().ToString("D");
        public MmDocumentType Type { get; set; } = MmDocumentType.mmDocumentTypeMap;
        public Topic CentralTopic { get; internal set; }
        public Topics AllFloatingTopics { get { return new Topics(FloatingTopicList, AddFloatingTopic); } }
        public Topics UnfilteredFloatingTopics { get { return AllFloatingTopics; } }
        public BackgroundObjects UnfilteredBackgroundObjects { get; } = new BackgroundObjects();
        public Relationships Relationships { get { return new Relationships(RelationshipList); } }
        public Selection Selection { get; }
        public MapMarkerGroups MapMarkerGroups { get; }
        public Calendar Calendar { get; } = new Calendar();
        public DocumentProperties Properties { get; } = new DocumentProperties();
        /// <summary>Whether the map shows task costs (a map setting, saved with it).</summary>
        public bool TaskCostsVisible { get; set; }
        public ExternalDocument ExternalDocument { get; } = new ExternalDocument();
        public DocumentWindow Window { get; }
        public bool IsBrowsable { get { return true; } }
        public bool IsEditable { get; set; } = true;
        public bool IsFlowchart { get { return false; } }
        public bool IsValid { get { return !_closed; } }
        public bool IsModified { get; internal set; }
        public string MjServiceID { get; set; } = string.Empty;
        /// <summary>The 1-based index of the link title under the mouse (0: none).</summary>
        public int HoveredLinkTitleIndex { get; set; }
        public string Xml { get { return MapXml.DocumentXml(this); } }

        public CustomAttributes this[string attributesNamespace]
        {
            get
            {
                return AttributeStore.Get(attributesNamespace);
            }
        }

        public bool HasAttributesNamespace(string attributesNamespace) { return AttributeStore.Has(attributesNamespace); }

        public bool IsEditableFor(MmContributorPermissions permissions) { return IsEditable; }

        public Topic AddFloatingTopic(string text)
        {
            Topic topic = new Topic(this, null, text);
            FloatingTopicList.Add(topic);
            return topic;
        }

        public Relationship AddRelationship(DocumentObject from, DocumentObject to)
        {
            Relationship relationship = new Relationship(this, from, to);
            RelationshipList.Add(relationship);
            return relationship;
        }

        /// <summary>Every object of the map: topics (with callouts and summaries), relationships, boundaries.</summary>
        internal IEnumerable<DocumentObject> AllObjects()
        {
            List<DocumentObject> result = new List<DocumentObject>();
            Action<Topic> walk = null;
            walk = t =>
            {
                result.Add(t);
                if (t.HasBoundary)
                {
                    result.Add(t.Boundary);
                    if (t.Boundary.HasSummaryTopic) walk(t.Boundary.SummaryTopic);
                }
                t.CalloutList.ForEach(walk);
                t.SubTopicList.ForEach(walk);
            };
            walk(CentralTopic);
            FloatingTopicList.ForEach(walk);
            foreach (Relationship r in RelationshipList)
            {
                result.Add(r);
                r.CalloutList.ForEach(walk);
            }
            result.AddRange(UnfilteredBackgroundObjects.Items);
            return result;
        }

        public DocumentObject FindByGuid(string guid)
        {
            return AllObjects().FirstOrDefault(o => string.Equals(o.Guid, guid, StringComparison.OrdinalIgnoreCase));
        }

        public Range Range(MmRange range, bool unfiltered = false)
        {
            IEnumerable<DocumentObject> objects = AllObjects();
            switch (range)
            {
                case MmRange.mmRangeAllTopics: objects = objects.OfType<Topic>(); break;
                case MmRange.mmRangeAllBoundaries: objects = objects.OfType<Boundary>(); break;
                case MmRange.mmRangeAllRelationships: objects = objects.OfType<Relationship>(); break;
                case MmRange.mmRangeAllBackgroundObjects: objects = objects.OfType<BackgroundObject>(); break;
            }
            return new Range(objects);
        }

        public Transaction NewTransaction(string caption)
        {
            Transaction transaction = new Transaction(this, caption);
            TransactionLog.Add(transaction);
            return transaction;
        }

        public void Activate()
        {
            Application.SetActiveDocument(this);
        }

        /// <summary>Saves the map as the stand-in's XML at its current place.</summary>
        public void Save()
        {
            if (Path.Length == 0) throw new InvalidOperationException("The map has no file yet: use SaveAs.");
            SaveAs(FullName);
        }

        public void SaveAs(string fileName)
        {
            MapXml.Save(this, fileName);
            Name = System.IO.Path.GetFileName(fileName);
            Path = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fileName)) + System.IO.Path.DirectorySeparatorChar;
            IsModified = false;
            Application?.Events.Raise(MmDocumentEventFlags.mmEventFlagDocumentSaved, this);
        }

        public void Close()
        {
            Application?.Events.Raise(MmDocumentEventFlags.mmEventFlagDocumentClosed, this);
            _closed = true;
            Application?.Documents.Remove(this);
        }
    }

    public class Selection : IEnumerable
    {
        private readonly Document _document;
        private readonly List<DocumentObject> _items = new List<DocumentObject>();
        internal Selection(Document document) { _document = document; }

        public int Count { get { return _items.Count; } }
        public DocumentObject this[int index] { get { return _items[index - 1]; } }
        public Topic PrimaryTopic { get { return _items.OfType<Topic>().LastOrDefault(); } }
        internal bool Contains(DocumentObject o) { return _items.Contains(o); }
        internal void Remove(DocumentObject o) { _items.Remove(o); }

        /// <summary>Selects only the given object.</summary>
        public void Set(DocumentObject o)
        {
            _items.Clear();
            Add(o);
        }

        public void Add(DocumentObject o)
        {
            if (o != null && !_items.Contains(o)) _items.Add(o);
            _document.Application?.Events.Raise(MmDocumentEventFlags.mmEventFlagSelectionChanged, _document);
        }

        public void RemoveAll() { _items.Clear(); }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
    }

    public class Range : IEnumerable
    {
        private readonly List<DocumentObject> _items;
        internal Range(IEnumerable<DocumentObject> items) { _items = items.ToList(); }
        public int Count { get { return _items.Count; } }
        public DocumentObject this[int index] { get { return _items[index - 1]; } }

        public DocumentObject FindByGuid(string guid)
        {
            return _items.FirstOrDefault(o => string.Equals(o.Guid, guid, StringComparison.OrdinalIgnoreCase));
        }

        public IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
    }

    /// <summary>An undoable step: its Begin/End calls are recorded in the document's log.</summary>
    public class Transaction
    {
        private readonly Document _document;
        internal Transaction(Document document, string caption) { _document = document; UndoCaption = caption; }
        public string UndoCaption { get; set; }
        public bool IsExecuting { get; private set; }
        public bool IsUndoable { get; set; }
        public void Begin() { IsExecuting = true; }
        public void End() { IsExecuting = false; _document.IsModified = true; }
    }

    public class Calendar
    {
        public bool IsValid { get { return true; } }
        public string CurrencySymbol { get; set; } = "$";
        public int DecimalPlaces { get; set; } = 2;
        public MmNegativeCurrencyRepresentation NegativeCurrencyRepresentation { get; set; } = MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber;
        public MmPositiveCurrencyRepresentation PositiveCurrencyRepresentation { get; set; } = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;

        /// <summary>Task dates fall on working days: a weekend date moves to the next Monday.</summary>
        public DateTime ConvertToValidStartDate(DateTime date) { return ToWorkingDay(date); }
        public DateTime ConvertToValidDueDate(DateTime date) { return ToWorkingDay(date); }

        private static DateTime ToWorkingDay(DateTime date)
        {
            while (date.DayOfWeek == DayOfWeek.Saturday || date.DayOfWeek == DayOfWeek.Sunday) date = date.AddDays(1);
            return date;
        }
    }

    /// <summary>The host's Map type (named by an alias only).</summary>
    public class Map { }
}
