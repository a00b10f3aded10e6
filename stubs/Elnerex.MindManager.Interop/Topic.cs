// Stand-in for the host's topic object model: topics and their parts (notes, task, text labels,
// hyperlinks, attachments, custom attributes, custom properties, callouts, relationships, boundaries),
// kept in memory. Collections count from 1, as the host's do.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    /// <summary>
    /// Keeps a map's topic tree as plain lists in memory, where each collection wraps a List and
    /// turns the 1-based index it is given into a 0-based one. Setting a topic's text, or its notes
    /// or task values, goes through Topic.Change, which raises before and after topic-changed
    /// events only while the owning document is among the application's open documents.
    /// Relationships are held in the document's list, and each object's view of them is a filtered
    /// copy taken when read. Deleting a topic, boundary or background object unlinks it from its
    /// owners and its relationships and sets the Deleted flag that IsValid reads.
    /// </summary>
    public class DocumentObject : IDocumentObject
    {
        internal bool Deleted;

        internal DocumentObject(Document document)
        {
            Document = document;
        }

        public string Guid { get; internal set; } = System.Guid.NewGuid().ToString("D").ToUpperInvariant();
        public virtual MmDocumentObjectType Type { get { return MmDocumentObjectType.mmDocumentObjectTypeTopic; } }
        public Document Document { get; internal set; }
        public bool IsValid { get { return !Deleted && Document != null; } }
        public bool IsSelected { get { return Document != null && Document.Selection.Contains(this); } }
    }

    /// <summary>A list of topics with the host's 1-based access; adding goes through the owner.</summary>
    public class Topics : ITopics
    {
        private readonly List<Topic> _items;
        private readonly Func<string, Topic> _add;

        internal Topics(List<Topic> items, Func<string, Topic> add)
        {
            _items = items;
            _add = add;
        }

        public int Count { get { return _items.Count; } }
        public bool IsValid { get { return true; } }
        public Topic this[int index] { get { return _items[index - 1]; } }
        /// <summary>The indexed property form SubTopics[unfiltered]: the stand-in has no filter.</summary>
        public Topics this[bool unfiltered] { get { return this; } }

        public Topic Add(string text)
        {
            return _add(text);
        }

        public void Insert(Topic topic, int index)
        {
            Topic added = _add(topic.Text);
            _items.Remove(added);
            _items.Insert(Math.Max(0, Math.Min(index - 1, _items.Count)), added);
            topic.CopyTo(added);
        }

        public IEnumerator GetEnumerator()
        {
            return _items.ToList().GetEnumerator();
        }
    }

    public class TopicTitle
    {
        private readonly Topic _topic;
        internal TopicTitle(Topic topic) { _topic = topic; }
        public string Text { get { return _topic.Text; } set { _topic.Text = value; } }
        public string TextRTF { get { return @"{\rtf1 " + _topic.Text + "}"; } set { _topic.Text = value; } }
        public bool ReadOnly { get; set; }
    }

    public class TopicFont
    {
        public bool Bold { get; set; }
        public bool Italic { get; set; }
    }

    public class SubTopicsLayout
    {
        public MmFloatingTopicGrowthDirection FloatingTopicGrowthDirection { get; set; }
    }

    public partial class Topic : DocumentObject, ITopic
    {
        internal readonly List<Topic> SubTopicList = new List<Topic>();
        internal readonly List<Topic> CalloutList = new List<Topic>();
        internal readonly AttributeStore AttributeStore = new AttributeStore();
        internal readonly List<string> ControlStripTypes = new List<string>();
        internal string ImagePath;
        private Notes _notes;
        private Task _task;
        private string _text;

        internal Topic(Document document, Topic parent, string text) : base(document)
        {
            ParentTopic = parent;
            _text = text ?? string.Empty;
            Title = new TopicTitle(this);
            TextLabels = new TextLabels(this);
            Hyperlinks = new Hyperlinks(this);
            Attachments = new Attachments(this);
            DataContainer = new DataContainer();
            Icons = new List<Icon>();
        }

        public string Text { get { return _text; } set { Change(() => _text = value); } }
        public TopicTitle Title { get; }
        public TopicFont Font { get; } = new TopicFont();
        public SubTopicsLayout SubTopicsLayout { get; } = new SubTopicsLayout();
        public Topic ParentTopic { get; internal set; }
        /// <summary>The topic a callout belongs to (callouts have no parent topic).</summary>
        public Topic CalloutParent { get; internal set; }
        public bool IsCentralTopic { get { return Document != null && Document.CentralTopic == this; } }
        public bool IsFloatingTopic { get { return Document != null && Document.FloatingTopicList.Contains(this); } }
        public bool IsCalloutTopic { get { return CalloutParent != null; } }
        public bool IsFlowchart { get { return false; } }
        public bool IsLocked { get; set; }
        public bool IsSubtopiclessGrowth { get { return SubTopicList.Count == 0; } }
        public bool Collapsed { get; set; }
        public Topics SubTopics { get { return new Topics(SubTopicList, AddSubTopic); } }
        public Topics AllSubTopics { get { return SubTopics; } }
        public Topics UnfilteredCalloutTopics { get { return new Topics(CalloutList, AddCalloutTopic); } }
        public Topics CalloutTopics { get { return UnfilteredCalloutTopics; } }
        public Notes Notes { get { return _notes ?? (_notes = new Notes { Owner = this }); } }
        public Task Task { get { return _task ?? (_task = new Task { Owner = this }); } }
        public TextLabels TextLabels { get; }
        public Hyperlinks Hyperlinks { get; }
        public Hyperlink Hyperlink { get { return Hyperlinks.Count > 0 ? Hyperlinks[1] : null; } }
        public Attachments Attachments { get; }
        public DataContainer DataContainer { get; }
        /// <summary>Icon markers set on the topic.</summary>
        public List<Icon> Icons { get; }
        private BusinessTopic _businessTopic;
        /// <summary>Every topic has one; a regular topic's has no business type URI.</summary>
        public BusinessTopic BusinessTopic
        {
            get { return _businessTopic ?? (_businessTopic = new BusinessTopic(this, string.Empty)); }
            internal set { _businessTopic = value; }
        }
        /// <summary>The topic's formulas (auto-calculated properties).</summary>
        public Formulas Formulas { get; } = new Formulas();
        public Comments Comments { get; } = new Comments();
        public Boundary Boundary { get; internal set; }
        public bool HasBoundary { get { return Boundary != null; } }

        public Relationships UnfilteredRelationships
        {
            get { return new Relationships(Document.RelationshipList.Where(r => r.ConnectedObject1 == this || r.ConnectedObject2 == this)); }
        }

        public Topics OutgoingDependencies
        {
            get
            {
                List<Topic> list = Document.RelationshipList.Where(r => r.IsDependency && r.ConnectedObject1 == this)
                    .Select(r => r.ConnectedObject2).OfType<Topic>().ToList();
                return new Topics(list, t => { throw new NotSupportedException(); });
            }
        }

        public CustomAttributes this[string attributesNamespace]
        {
            get
            {
                return AttributeStore.Get(attributesNamespace);
            }
        }

        public bool HasAttributesNamespace(string attributesNamespace) { return AttributeStore.Has(attributesNamespace); }

        public string Xml { get { return MapXml.TopicXml(this); } }

        public Topic AddSubTopic(string text)
        {
            Topic topic = new Topic(Document, this, text);
            SubTopicList.Add(topic);
            return topic;
        }

        public Topic AddCalloutTopic(string text)
        {
            Topic topic = new Topic(Document, null, text) { CalloutParent = this };
            CalloutList.Add(topic);
            return topic;
        }

        public Boundary CreateBoundary()
        {
            return Boundary ?? (Boundary = new Boundary(Document, this));
        }

        public Hyperlink CreateHyperlink(string url)
        {
            return Hyperlinks.AddHyperlink(url);
        }

        public void CreateImage(string path)
        {
            ImagePath = path;
        }

        public void AddControlStripType(string uri)
        {
            if (!ControlStripTypes.Contains(uri)) ControlStripTypes.Add(uri);
        }

        public void RemoveControlStripType(string uri)
        {
            ControlStripTypes.Remove(uri);
        }

        public void Delete()
        {
            if (ParentTopic != null) ParentTopic.SubTopicList.Remove(this);
            if (CalloutParent != null) CalloutParent.CalloutList.Remove(this);
            if (Document != null)
            {
                Document.FloatingTopicList.Remove(this);
                Document.RelationshipList.RemoveAll(r => r.ConnectedObject1 == this || r.ConnectedObject2 == this);
                Document.Selection.Remove(this);
            }
            Deleted = true;
        }

        /// <summary>
        /// A change of the topic's text, notes or task: in an open map the host fires its topic-changed event
        /// before and after it (to the add-ins registered for it).
        /// </summary>
        internal void Change(Action change)
        {
            Application application = Document?.Application;
            bool open = application != null && application.Documents.Contains(Document);
            if (open) application.Events.Raise(MmDocumentEventFlags.mmEventFlagTopicChanged, MmEventTime.mmEventTimeBefore, this);
            change();
            if (open) application.Events.Raise(MmDocumentEventFlags.mmEventFlagTopicChanged, MmEventTime.mmEventTimeAfter, this);
        }

        /// <summary>Copies this topic's content and branch onto another topic (used by Topics.Insert).</summary>
        internal void CopyTo(Topic target)
        {
            target.Text = Text;
            if (_notes != null) target.Notes.TextXHTML = _notes.TextXHTML;
            foreach (Topic sub in SubTopicList) sub.CopyTo(target.AddSubTopic(sub.Text));
        }
    }

    public class Task
    {
        private int _complete = -1;
        private DateTime _startDate, _dueDate;
        private MmTaskPriority _priority;
        private string _resources = string.Empty;
        internal Topic Owner;

        public int Complete { get { return _complete; } set { Owner.Change(() => _complete = value); } }
        public bool IsComplete { get { return Complete == 100; } }
        public DateTime StartDate { get { return _startDate; } set { Owner.Change(() => _startDate = value); } }
        public DateTime DueDate { get { return _dueDate; } set { Owner.Change(() => _dueDate = value); } }
        public bool HasStartDate { get { return StartDate != default(DateTime) && StartDate != NoDate; } }
        public bool HasDueDate { get { return DueDate != default(DateTime) && DueDate != NoDate; } }
        /// <summary>The date the host's API gives and takes for "no date" (day 0 of an OLE date).</summary>
        internal static readonly DateTime NoDate = new DateTime(1899, 12, 30);
        public MmTaskPriority Priority { get { return _priority; } set { Owner.Change(() => _priority = value); } }
        public string Resources { get { return _resources; } set { Owner.Change(() => _resources = value); } }
        public bool Milestone { get; set; }
        public double Duration { get; set; }
        public double Effort { get; set; }
        public bool CompleteReadOnly { get; set; }
        public bool DueDateReadOnly { get; set; }
        public bool StartDateReadOnly { get; set; }
        public bool PriorityReadOnly { get; set; }
        public bool DurationReadOnly { get; set; }
        public bool EffortReadOnly { get; set; }
        public bool MilestoneReadOnly { get; set; }
        public bool ResourcesReadOnly { get; set; }
        public bool IsPriorityLockedByConditionalFormatting { get { return false; } }
        public bool IsCompleteLockedByConditionalFormatting { get { return false; } }
        public bool IsResourceRemovingLockedByConditionalFormatting(string resource) { return false; }
        internal bool IsEmpty { get { return Complete < 0 && !HasStartDate && !HasDueDate && Priority == 0 && Resources.Length == 0 && Duration == 0; } }
    }

    /// <summary>A comment on a topic.</summary>
    public class Comment
    {
        internal Comment(string author, string email, DateTime date, string text) { Author = author; Email = email; Date = date; Text = text; }
        public string Author { get; }
        public string Email { get; }
        public DateTime Date { get; }
        public string Text { get; }
    }

    public class Comments : IEnumerable
    {
        internal readonly List<Comment> Items = new List<Comment>();
        public int Count { get { return Items.Count; } }
        public Comment this[int index] { get { return Items[index - 1]; } }

        public Comment Add(string author, string email, DateTime date, string text)
        {
            Comment comment = new Comment(author ?? string.Empty, email ?? string.Empty, date, text ?? string.Empty);
            Items.Add(comment);
            return comment;
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class TextLabel
    {
        internal TextLabel(string name, string groupId) { Name = name; GroupId = groupId ?? string.Empty; }
        public string Name { get; }
        public string GroupId { get; }
    }

    public class TextLabels : ITextLabels
    {
        private readonly Topic _topic;
        internal readonly List<TextLabel> Items = new List<TextLabel>();
        internal TextLabels(Topic topic) { _topic = topic; }

        public int Count { get { return Items.Count; } }
        public TextLabel this[int index] { get { return Items[index - 1]; } }

        public void AddTextLabel(string label, bool addToMap)
        {
            AddTextLabelFromGroup(label, string.Empty);
        }

        public void AddTextLabelFromGroup(string label, string groupId)
        {
            if (!ContainsTextLabelFromGroup(label, groupId)) Items.Add(new TextLabel(label, groupId));
        }

        public bool ContainsTextLabel(string label) { return Items.Any(l => l.Name == label); }

        public bool ContainsTextLabelFromGroup(string label, string groupId)
        {
            return Items.Any(l => l.Name == label && l.GroupId == (groupId ?? string.Empty));
        }

        public void RemoveTextLabel(string label) { Items.RemoveAll(l => l.Name == label); }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class Hyperlink
    {
        private readonly Topic _topic;
        internal Hyperlink(Topic topic, string address) { _topic = topic; Address = address; }
        public string Address { get; set; }
        public string Arguments { get; set; } = string.Empty;
        public string Bookmark { get; set; } = string.Empty;
        public bool Absolute { get; set; } = true;
        /// <summary>Opening is recorded (the stand-in opens nothing), unless an add-in's BeforeHyperlinkOpened cancels it.</summary>
        public int OpenCount { get; private set; }
        public void Open(bool external)
        {
            bool cancel = false;
            Document document = _topic?.Document;
            document?.Application?.LinkManager.RaiseBeforeHyperlinkOpened(document, _topic, this, ref cancel);
            if (!cancel) OpenCount++;
        }
    }

    public class Hyperlinks : IEnumerable
    {
        private readonly Topic _topic;
        internal Hyperlinks(Topic topic) { _topic = topic; }
        internal readonly List<Hyperlink> Items = new List<Hyperlink>();
        public int Count { get { return Items.Count; } }
        public Hyperlink this[int index] { get { return Items[index - 1]; } }

        public Hyperlink AddHyperlink(string url)
        {
            Hyperlink link = new Hyperlink(_topic, url);
            Items.Add(link);
            return link;
        }

        public void Remove(int index) { Items.RemoveAt(index - 1); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class Attachment : IAttachment
    {
        private readonly Topic _topic;
        internal Attachment(Topic topic, string fileName, string sourcePath)
        {
            _topic = topic;
            FileName = fileName;
            SourcePath = sourcePath;
        }

        public string Guid { get; } = System.Guid.NewGuid().ToString("D").ToUpperInvariant();
        public string FileName { get; }
        /// <summary>Where the attached file's content is kept on this machine.</summary>
        public string SourcePath { get; }
        public int OpenCount { get; private set; }

        /// <summary>Copies the attachment into the local temp folder and answers the copy's path.</summary>
        public string Download()
        {
            string target = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid, FileName);
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target));
            if (SourcePath != null && System.IO.File.Exists(SourcePath)) System.IO.File.Copy(SourcePath, target, true);
            return target;
        }

        public void OpenAttachment(bool external)
        {
            bool cancel = false;
            Document document = _topic.Document;
            document?.Application?.LinkManager.RaiseBeforeAttachmentOpened(document, _topic, this, ref cancel);
            if (!cancel) OpenCount++;
        }
    }

    public class Attachments : IEnumerable
    {
        private readonly Topic _topic;
        internal readonly List<Attachment> Items = new List<Attachment>();
        internal Attachments(Topic topic) { _topic = topic; }

        public int Count { get { return Items.Count; } }
        public Attachment this[int index] { get { return Items[index - 1]; } }

        public Attachment Add(string path)
        {
            Attachment attachment = new Attachment(_topic, System.IO.Path.GetFileName(path), path);
            Items.Add(attachment);
            return attachment;
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    /// <summary>The attribute namespaces of a topic, a document or a marker group; a namespace is made on first use.</summary>
    internal class AttributeStore : Dictionary<string, CustomAttributes>
    {
        internal CustomAttributes Get(string attributesNamespace)
        {
            CustomAttributes attributes;
            if (!TryGetValue(attributesNamespace, out attributes))
            {
                attributes = new CustomAttributes();
                this[attributesNamespace] = attributes;
            }
            return attributes;
        }

        internal bool Has(string attributesNamespace)
        {
            CustomAttributes attributes;
            return TryGetValue(attributesNamespace, out attributes) && attributes.Count > 0;
        }
    }

    /// <summary>Name/value attributes of one namespace on a topic, a document or a marker group.</summary>
    public class CustomAttributes
    {
        internal readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public int Count { get { return Values.Count; } }
        public bool HasAttribute(string name) { return Values.ContainsKey(name); }

        public string GetAttributeValue(string name)
        {
            string value;
            return Values.TryGetValue(name, out value) ? value : string.Empty;
        }

        public void SetAttributeValue(string name, string value) { Values[name] = value; }
        public void DeleteAttribute(string name) { Values.Remove(name); }
        public void DeleteAll() { Values.Clear(); }
    }

    public class DataContainer
    {
        public CustomProperties CustomProperties { get; } = new CustomProperties();
        public MmDataContainerType DataContainerType
        {
            get { return CustomProperties.CustomPropertyCollection.Count > 0 ? MmDataContainerType.mmDataContainerTypeCustomProperties : MmDataContainerType.mmDataContainerTypeNone; }
        }
        public bool Visible { get; set; } = true;
        public void InsertCustomProperties() { }
    }

    public class CustomProperties
    {
        public CustomPropertyCollection CustomPropertyCollection { get; } = new CustomPropertyCollection();

        public void SetCustomPropertyValue(string name, object value)
        {
            CustomProperty property = CustomPropertyCollection.Find(name)
                ?? CustomPropertyCollection.AddCustomProperty(name, name, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText);
            property.Value = value;
        }
    }

    public class CustomPropertyCollection : IEnumerable
    {
        internal readonly List<CustomProperty> Items = new List<CustomProperty>();
        public int Count { get { return Items.Count; } }
        public CustomProperty this[int index] { get { return Items[index - 1]; } }

        internal CustomProperty Find(string name)
        {
            return Items.FirstOrDefault(p => string.Equals(p.CustomPropertyName, name, StringComparison.OrdinalIgnoreCase));
        }

        public CustomProperty AddCustomProperty(string name, string displayName, MmCustomPropertyFormatType format)
        {
            CustomProperty property = Find(name);
            if (property == null)
            {
                property = new CustomProperty(name, displayName, format);
                Items.Add(property);
            }
            return property;
        }

        public void RemoveCustomProperty(string uri) { Items.RemoveAll(p => p.Uri == uri || p.CustomPropertyName == uri); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class CustomProperty
    {
        internal CustomProperty(string name, string displayName, MmCustomPropertyFormatType format)
        {
            CustomPropertyName = name;
            DisplayName = displayName;
            CustomPropertyFormat = new CustomPropertyFormat { FormatType = format };
            Uri = "urn:property:" + name;
        }

        public string CustomPropertyName { get; }
        public string DisplayName { get; set; }
        public string Uri { get; }
        public CustomPropertyFormat CustomPropertyFormat { get; }
        private object _value;
        public object Value { get { return _value; } set { _value = value; } }
        public bool HasValue { get { return _value != null && !(_value is string s && s.Length == 0); } }
        public bool ReadOnly { get; set; }
        public bool Basic { get; set; }
    }

    public class CustomPropertyFormat
    {
        private readonly List<string> _listOptions = new List<string>();
        public MmCustomPropertyFormatType FormatType { get; set; }
        public string CurrencySymbol { get; set; } = "$";
        public int DecimalPlaces { get; set; } = 2;
        public bool EnableEdit { get; set; } = true;
        public int MaximumTextLength { get; set; }
        public MmNegativeCurrencyRepresentation NegativeCurrencyRepresentation { get; set; } = MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber;
        public MmPositiveCurrencyRepresentation PositiveCurrencyRepresentation { get; set; } = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
        public void AddListOption(string option) { _listOptions.Add(option); }
        public string GetListOption(int index) { return _listOptions[index - 1]; }
        public int GetListOptionCount() { return _listOptions.Count; }
    }

    public class Relationship : DocumentObject
    {
        internal readonly List<Topic> CalloutList = new List<Topic>();
        internal Relationship(Document document, DocumentObject from, DocumentObject to) : base(document)
        {
            ConnectedObject1 = from;
            ConnectedObject2 = to;
        }

        public override MmDocumentObjectType Type { get { return MmDocumentObjectType.mmDocumentObjectTypeRelationship; } }
        public DocumentObject ConnectedObject1 { get; }
        public DocumentObject ConnectedObject2 { get; }
        public bool IsDependency { get; set; }
        public MmDependencyType DependencyType { get; set; }
        public MmConnectionShape Shape1 { get; set; }
        public MmConnectionShape Shape2 { get; set; } = MmConnectionShape.mmConShapeArrow;

        public Topics UnfilteredCalloutTopics
        {
            get { return new Topics(CalloutList, text => { Topic t = new Topic(Document, null, text); CalloutList.Add(t); return t; }); }
        }

        public void Delete() { Document.RelationshipList.Remove(this); Deleted = true; }
    }

    public class Relationships : IEnumerable
    {
        private readonly List<Relationship> _items;
        internal Relationships(IEnumerable<Relationship> items) { _items = items.ToList(); }
        public int Count { get { return _items.Count; } }
        public Relationship this[int index] { get { return _items[index - 1]; } }
        public IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
    }

    public class Boundary : DocumentObject
    {
        internal Boundary(Document document, Topic topic) : base(document) { Topic = topic; }
        public override MmDocumentObjectType Type { get { return MmDocumentObjectType.mmDocumentObjectTypeBoundary; } }
        public Topic Topic { get; }
        public Topic SummaryTopic { get; private set; }
        public bool HasSummaryTopic { get { return SummaryTopic != null; } }
        public Topic CreateSummaryTopic(string text) { return SummaryTopic = new Topic(Document, null, text); }

        /// <summary>Removes the boundary (and its relationships) from its topic.</summary>
        public void Delete()
        {
            Topic.Boundary = null;
            Document.RelationshipList.RemoveAll(r => r.ConnectedObject1 == this || r.ConnectedObject2 == this);
            Deleted = true;
        }

        public Relationships UnfilteredRelationships
        {
            get { return new Relationships(Document.RelationshipList.Where(r => r.ConnectedObject1 == this || r.ConnectedObject2 == this)); }
        }
    }

    public class BackgroundObject : DocumentObject
    {
        internal BackgroundObject(Document document) : base(document) { }
        public override MmDocumentObjectType Type { get { return MmDocumentObjectType.mmDocumentObjectTypeBackgroundObject; } }

        public void Delete()
        {
            Document.UnfilteredBackgroundObjects.Items.Remove(this);
            Document.RelationshipList.RemoveAll(r => r.ConnectedObject1 == this || r.ConnectedObject2 == this);
            Deleted = true;
        }

        public Relationships UnfilteredRelationships
        {
            get { return new Relationships(Document.RelationshipList.Where(r => r.ConnectedObject1 == this || r.ConnectedObject2 == this)); }
        }
    }

    public class BackgroundObjects : IEnumerable
    {
        internal readonly List<BackgroundObject> Items = new List<BackgroundObject>();
        public int Count { get { return Items.Count; } }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }
}
