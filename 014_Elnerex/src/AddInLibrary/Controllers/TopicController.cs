/*
 * Adapts one host topic to the library's reader and writer interfaces. Reads turn host properties
 * into TopicData values, and writes push such values back into the topic, its notes, task, custom
 * properties, icons, tags and links. The MapController passed in supplies the host document, icon
 * group lookup, temporary files and creation of dependencies, and every topic returned is wrapped
 * with that same controller. Collections are copied into lists when read, so later map edits don't
 * alter a result already handed out.
 */
using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace Elnerex.AddInLibrary.Controllers
{
    /// <summary>
    /// One topic of a map: reads its data into the library's data model and writes data into it.
    /// Dispose releases the host topic only; Delete removes the topic from the map.
    /// </summary>
    class TopicController : ITopicReader, ITopicWriter, INotes, ITopicImage, IMapObject
    {
        // Task durations are kept by the host in working days; these convert them to the other
        // units of TaskDurationUnit.
        private const double c_hoursPerDay = 8;
        /// <summary>
        /// Worked example: 2 days read back as 960 minutes, 16 hours, 0.4 weeks or 0.1 months.
        /// </summary>
        private const double c_daysPerWeek = 5;
        private const double c_daysPerMonth = 20;

        /// <summary>
        /// Not readonly because Dispose clears it; IsValid then reads false.
        /// </summary>
        private Topic m_topic;
        private readonly MapController m_map;

        internal TopicController(Topic topic, MapController map)
        {
            m_topic = topic;
            m_map = map;
        }

        internal Topic Topic => m_topic;
        private Document Document => m_map.Document;

        public void Dispose()
        {
            ComUtilities.Release(m_topic);
            m_topic = null;
        }

        #region IMapObject

        public string Id => m_topic.Guid;
        public bool IsValid => m_topic != null && m_topic.IsValid;
        public MapObjectType MapObjectType => MapObjectType.Topic;

        public bool Delete()
        {
            m_topic.Delete();
            return true;
        }

        #endregion

        #region ITopicReader

        public string Text
        {
            get { return m_topic.Text; }
            // Null is stored as an empty string.
            set { m_topic.Text = value ?? string.Empty; }
        }

        public string NumberingPrefix => m_topic.NumberingPrefix;

        public TopicType Type
        {
            get
            {
                if (m_topic.IsCentralTopic)
                    return TopicType.Central;
                if (m_topic.IsFloatingTopic)
                    return TopicType.Floating;
                // A topic that is neither central nor floating and has no parent counts as a
                // callout, so the main/subtopic test below always has a parent to inspect.
                if (m_topic.IsCalloutTopic || m_topic.ParentTopic == null)
                    return TopicType.Callout;
                // A topic whose parent is the central topic is a main topic; any deeper topic is a
                // subtopic.
                return m_topic.ParentTopic.IsCentralTopic ? TopicType.Main : TopicType.Subtopic;
            }
        }

        /// <summary>
        /// 0 for central and floating topics, their subtopics 1, and so on; a callout is one level
        /// below the topic it belongs to.
        /// </summary>
        public int Level
        {
            get
            {
                // Counts the steps up through ParentOf, which follows callout parents as well.
                // Example: a subtopic of a main topic reaches the main topic, then the central
                // topic, then null, so its level is 2.
                int level = 0;
                for (Topic t = ParentOf(m_topic); t != null; t = ParentOf(t))
                    ++level;
                return level;
            }
        }

        public string BusinessTypeUri
        {
            get { return m_topic.BusinessTopic?.BusinessTypeUri ?? string.Empty; }
            set
            {
                // Empty resets to a standard topic, null leaves the type as it is.
                if (value == string.Empty)
                    m_topic.BusinessTopic?.ConvertToRegular();
                else if (value != null && m_topic.BusinessTopic != null)
                    m_topic.BusinessTopic.BusinessTypeUri = value;
            }
        }

        public string BusinessTypeVariationUri
        {
            get { return m_topic.BusinessTopic?.BusinessTypeVariationUri ?? string.Empty; }
            set
            {
                // Neither null nor empty resets the variation; any non-null value is written only
                // when the topic has a business type.
                if (value != null && m_topic.BusinessTopic != null)
                    m_topic.BusinessTopic.BusinessTypeVariationUri = value;
            }
        }

        public TopicData.TaskInfo Task
        {
            get { return ReadTask(); }
            set { WriteTask(value); }
        }

        /// <summary>
        /// The note as HTML, or as plain text when it holds nothing but text.
        /// </summary>
        public TopicData.NoteInfo Note
        {
            // A note that is plain text is read as Txt; any other note is read as XHTML. GetNote
            // returns null for an empty note.
            get { return GetNote(m_topic.Notes.IsPlainText ? FormattedTextType.Txt : FormattedTextType.Html); }
            set { SetNotes(value); }
        }

        public IEnumerable<TopicData.NoteInfo> Notes
        {
            // Only the first note of the sequence is used (see SetNotes).
            set { SetNotes(value); }
        }

        /// <summary>
        /// A colour the topic does not set (automatic) reads as the map's default.
        /// </summary>
        public ColorWithDefault FillColor => ReadColor(m_topic.FillColor);
        public ColorWithDefault LineColor => ReadColor(m_topic.LineColor);
        public ColorWithDefault TextColor => ReadColor(m_topic.TextColor);

        public FontWithDefault Font => new FontWithDefault
        {
            Bold = m_topic.Font.Bold,
            Italic = m_topic.Font.Italic,
            IsDefault = !m_topic.Font.Bold && !m_topic.Font.Italic
        };

        /// <summary>
        /// A topic without a shape, or only a line under its text, has no border.
        /// </summary>
        public bool NoBorderShape => m_topic.Shape == MmTopicShape.mmTopicShapeNone || m_topic.Shape == MmTopicShape.mmTopicShapeLine;

        public ITopicReader ParentTopic => Wrap(ParentOf(m_topic));

        /// <summary>
        /// Same parent as ParentTopic, which for a callout is the topic it belongs to, exposed as a
        /// map object.
        /// </summary>
        public IMapObject Parent => Wrap(ParentOf(m_topic));

        public IEnumerable<ITopicReader> AllSubTopics => Wrap(m_topic.AllSubTopics);
        public IEnumerable<ITopicReader> SubTopics => Wrap(m_topic.SubTopics);
        public IEnumerable<ITopicReader> AllCalloutTopics => Wrap(m_topic.UnfilteredCalloutTopics);
        public IEnumerable<ITopicReader> CalloutTopics => Wrap(m_topic.CalloutTopics);

        public IMapReader Map => m_map;

        public IEnumerable<TopicData.Tag> Tags =>
            m_topic.TextLabels.Cast<TextLabel>().Select(l => new TopicData.Tag { GroupId = l.GroupId, Name = l.Name }).ToList();

        public IEnumerable<TopicData.Icon> Icons =>
            m_topic.Icons.Select(i => new TopicData.Icon
            {
                GroupId = m_map.FindIconGroupId(i),
                Name = MmUtils.GetIconMapMarkerLabel(Document, i),
                Signature = MmUtils.GetIconUniversalSignature(i)
            }).ToList();

        public IEnumerable<TopicData.Property> Properties =>
            m_topic.DataContainer.CustomProperties.CustomPropertyCollection.Cast<CustomProperty>().Select(ReadProperty).ToList();

        /// <summary>
        /// A link to a topic keeps the target's id as its bookmark and the map's path (empty for
        /// this map) as its address; any other link is its address.
        /// </summary>
        public IEnumerable<TopicData.Hyperlink> Hyperlinks =>
            m_topic.Hyperlinks.Cast<MindManager.Interop.Hyperlink>().Select(h => string.IsNullOrEmpty(h.Bookmark)
                ? new TopicData.Hyperlink { Name = h.Address, Address = h.Address, Url = h.Address }
                : new TopicData.Hyperlink
                {
                    Name = (string.IsNullOrEmpty(h.Address) ? (Document.FindByGuid(h.Bookmark) as Topic)?.Text : null) ?? h.Address,
                    Address = h.Address,
                    TargetTopicId = h.Bookmark
                }).ToList();

        public IEnumerable<TopicData.Comment> Comments =>
            m_topic.Comments.Cast<Comment>().Select(c => new TopicData.Comment { Author = c.Author, Email = c.Email, Date = c.Date, Text = c.Text }).ToList();

        public IEnumerable<Data.Relationship> Relationships =>
            m_topic.UnfilteredRelationships.Cast<MindManager.Interop.Relationship>().Where(r => !r.IsDependency).Select(r => new Data.Relationship(r.Guid)
            {
                Name = MmUtils.GetRelationshipLabel(r),
                Object1Id = r.ConnectedObject1.Guid,
                Object2Id = r.ConnectedObject2.Guid,
                Object1Text = MapController.ObjectText(r.ConnectedObject1),
                Object2Text = MapController.ObjectText(r.ConnectedObject2),
                Connection1Type = MmUtils.ToRelationshipConnectionType(r.Shape1),
                Connection2Type = MmUtils.ToRelationshipConnectionType(r.Shape2)
            }).ToList();

        public IEnumerable<TopicData.FormulaInfo> Formulas => m_topic.Formulas.Cast<Formula>().Select(ReadFormula).ToList();

        public TopicData.Property FindProperty(string propertyName)
        {
            CustomProperty property = MmUtils.FindCustomProperty(m_topic.DataContainer.CustomProperties.CustomPropertyCollection, propertyName);
            // Null when no property of that name exists.
            return property == null ? null : ReadProperty(property);
        }

        public TopicData.FormulaInfo FindFormula(string formulaText)
        {
            Formula formula = MmUtils.FindFormula(m_topic.Formulas, formulaText);
            return formula == null ? null : ReadFormula(formula);
        }

        #endregion

        #region ITopicWriter

        public ITopicWriter CreateSubTopic(string text) => Wrap(m_topic.AddSubTopic(text));

        public ITopicWriter CreateCallout(string text) => Wrap(m_topic.AddCalloutTopic(text));

        public bool RemoveSubTopics()
        {
            // The subtopics are copied into a list before any delete, so the loop does not walk a
            // collection that shrinks under it.
            m_topic.SubTopics.Cast<Topic>().ToList().ForEach(t => t.Delete());
            return true;
        }

        /// <summary>
        /// Adds the property, or sets the value and format of the one of that name (any case).
        /// </summary>
        public bool AddProperty(TopicData.Property property)
        {
            CustomPropertyCollection collection = m_topic.DataContainer.CustomProperties.CustomPropertyCollection;
            // A new property gets the name as both of its first two arguments and the requested
            // format, then WriteFormat sets the format options as for an existing one.
            CustomProperty target = MmUtils.FindCustomProperty(collection, property.Name)
                ?? collection.AddCustomProperty(property.Name, property.Name, MmUtils.ToPropertyFormat(property.Format));
            WriteFormat(target.CustomPropertyFormat, property.Format, property.FormattingOptions);
            target.Value = property.Value;
            target.ReadOnly = property.ReadOnly;
            return true;
        }

        public bool UpdatePropertyFormat(string propertName, PropertyFormat format, object formattingOptions = null)
        {
            CustomProperty target = MmUtils.FindCustomProperty(m_topic.DataContainer.CustomProperties.CustomPropertyCollection, propertName);
            // Returns false rather than creating the property when no property has that name.
            if (target == null)
                return false;
            WriteFormat(target.CustomPropertyFormat, format, formattingOptions);
            return true;
        }

        public bool RemoveProperties()
        {
            CustomPropertyCollection collection = m_topic.DataContainer.CustomProperties.CustomPropertyCollection;
            // Snapshot first, then remove each by its Uri, so the removal does not disturb the
            // enumeration.
            collection.Cast<CustomProperty>().ToList().ForEach(p => collection.RemoveCustomProperty(p.Uri));
            return true;
        }

        /// <summary>
        /// The new formula is read back at once, so its property is resolved if it names one.
        /// </summary>
        public TopicData.FormulaInfo AddFormula(string formula) => ReadFormula(m_topic.Formulas.Add(formula));

        public bool RemoveFormulas()
        {
            // The formulas are copied into a list first so removal does not disturb the
            // enumeration.
            m_topic.Formulas.Cast<Formula>().ToList().ForEach(f => m_topic.Formulas.Remove(f));
            return true;
        }

        public bool AddHyperlink(TopicData.Hyperlink hyperlink)
        {
            if (string.IsNullOrEmpty(hyperlink.TargetTopicId))
            {
                // Without a target topic the Url is preferred over the Address; when both are
                // empty there is nothing to link to and the result is false.
                string address = string.IsNullOrEmpty(hyperlink.Url) ? hyperlink.Address : hyperlink.Url;
                if (string.IsNullOrEmpty(address))
                    return false;
                m_topic.CreateHyperlink(address);
            }
            else
            {
                // A topic link keeps the target id in the bookmark; a null address becomes empty,
                // which Hyperlinks reads back as a link within this map.
                m_topic.CreateHyperlink(hyperlink.Address ?? string.Empty).Bookmark = hyperlink.TargetTopicId;
            }
            return true;
        }

        /// <summary>
        /// Sets the tag from its group (the map's default tags for an empty GroupId); a name the
        /// group does not hold yet is added to the group.
        /// </summary>
        public bool AddTag(TopicData.Tag tag)
        {
            // A tag without a name is rejected before the marker group is looked up.
            if (string.IsNullOrEmpty(tag?.Name))
                return false;
            MapMarkerGroup group = MmUtils.GetMapMarkerTagsGroup(Document, tag.GroupId);
            try
            {
                if (group == null)
                    return false;
                // The name is put into the group first, so the topic's label can then be taken
                // from that group; a null GroupId is passed to the host as an empty string.
                group.AddTextLabelMarker(tag.Name);
                m_topic.TextLabels.AddTextLabelFromGroup(tag.Name, tag.GroupId ?? string.Empty);
            }
            finally
            {
                // The group is released on every path out once it has been looked up, including
                // the early return for a missing group.
                ComUtilities.Release(group);
            }
            return true;
        }

        public bool AddComment(TopicData.Comment comment)
        {
            // A comment without a date is stamped with the local time at which it is added.
            m_topic.Comments.Add(comment.Author, comment.Email, comment.Date ?? DateTime.Now, comment.Text);
            return true;
        }

        /// <summary>
        /// Sets the icon of a map marker by its universal signature: any stock icon, or a custom
        /// icon that a markers group of the map holds. Null when the signature names neither.
        /// </summary>
        public TopicData.Icon AddIcon(string signature)
        {
            MmUtils.IconUniversalSignature parsed;
            try
            {
                // A signature that fails to parse gives null instead of an exception to the
                // caller.
                parsed = MmUtils.IconUniversalSignature.Parse(signature);
            }
            catch (ArgumentException)
            {
                return null;
            }

            MindManager.Interop.Icon icon = null;
            if (parsed.StockIcon.HasValue)
            {
                icon = MindManager.Interop.Icon.Stock(parsed.StockIcon.Value);
            }
            else
            {
                // A custom icon counts only when a marker of this map holds it; the icon is built
                // from that marker's signature and label, and the marker is released once read.
                MapMarker marker = Document.MapMarkerGroups.FindCustomIconMarker(parsed.CustomIcon);
                if (marker != null)
                    icon = MindManager.Interop.Icon.Custom(marker.Icon.CustomIconSignature, marker.Label);
                ComUtilities.Release(marker);
            }
            return icon == null ? null : AddIcon(icon);
        }

        /// <summary>
        /// Sets a custom icon made from the image.
        /// </summary>
        public TopicData.Icon AddIcon(Stream image)
        {
            // A custom icon made from an image has an empty label.
            return AddIcon(MindManager.Interop.Icon.Custom(CustomIcon.Signature(image), string.Empty));
        }

        #endregion

        #region INotes

        public TopicData.NoteInfo GetNote(FormattedTextType type)
        {
            Notes notes = m_topic.Notes;
            // An empty note yields null rather than an empty NoteInfo.
            if (notes.IsEmpty)
                return null;
            var note = new TopicData.NoteInfo();
            // The requested form goes into the text, and PlainText always holds the host's plain
            // text whichever form was asked for.
            note.SetText(type, type == FormattedTextType.Html ? notes.TextXHTML : notes.Text, null);
            note.PlainText = notes.Text;
            return note;
        }

        /// <summary>
        /// Null clears the note; an HTML note is set from its file when FormattedTextPath is given
        /// (its images' relative addresses then lead to the files beside it).
        /// </summary>
        public bool SetNotes(TopicData.NoteInfo note)
        {
            Notes notes = m_topic.Notes;
            // A read-only note is left untouched and the caller gets false.
            if (notes.ReadOnly)
                return false;
            if (note == null)
            {
                notes.Text = string.Empty;
            }
            else if (note.IsHTML)
            {
                // Without a file path the HTML is taken as given. From a file it is read as UTF-8,
                // and each relative image source is joined to the folder of that file; other
                // sources stay as they are.
                notes.TextXHTML = string.IsNullOrEmpty(note.FormattedTextPath)
                    ? note.FormattedText
                    : RewriteImageSources(File.ReadAllText(note.FormattedTextPath, Encoding.UTF8),
                        source => IsRelative(source) ? Path.Combine(Path.GetDirectoryName(Path.GetFullPath(note.FormattedTextPath)), source) : null);
            }
            else
            {
                // A plain note uses PlainText and falls back to FormattedText when that is null.
                notes.Text = note.PlainText ?? note.FormattedText;
            }
            // Changes become part of the note only after Commit, on every path that writes.
            notes.Commit();
            return true;
        }

        /// <summary>
        /// Only the first note is written; a null or empty sequence gives a null note, which clears
        /// the topic's note.
        /// </summary>
        public bool SetNotes(IEnumerable<TopicData.NoteInfo> notes) => SetNotes(notes?.FirstOrDefault());

        /// <summary>
        /// The fragment goes to the end of the note (the host reads the RTF).
        /// </summary>
        public bool AppendRtf(string rtf)
        {
            Notes notes = m_topic.Notes;
            if (notes.ReadOnly || rtf == null)
                return false;
            // The cursor is placed after the last character of the plain text, so the RTF lands at
            // the end.
            notes.CursorPosition = notes.Text.Length;
            notes.InsertRTF(rtf);
            notes.Commit();
            return true;
        }

        /// <summary>
        /// Each image of the note that refers to a local file is kept in the note itself.
        /// </summary>
        public bool InternalizeImages()
        {
            Notes notes = m_topic.Notes;
            if (notes.ReadOnly)
                return false;
            string html = notes.TextXHTML;
            // Each source that names an existing local file is replaced by the address AddImage
            // returns; web addresses, missing files and relative sources stay as they are.
            string internalized = RewriteImageSources(html, source =>
            {
                string path = LocalPath(source);
                return path != null && File.Exists(path) ? notes.AddImage(path) : null;
            });
            // The note is written and committed only when at least one source changed.
            if (internalized != html)
            {
                notes.TextXHTML = internalized;
                notes.Commit();
            }
            return true;
        }

        #endregion

        #region ITopicImage

        /// <summary>
        /// The image is copied into a file of the map's temporary files, which the topic shows.
        /// </summary>
        public bool CreateImage(Stream image)
        {
            // Without the map's temporary collection the system temporary folder is used, and the
            // file is then not registered for the map's cleanup.
            string directory = m_map.TempCollection?.TempDir ?? Path.GetTempPath();
            // The file is named after the topic id, so a second image for the same topic writes
            // over the first file.
            string path = Path.Combine(directory, "TopicImages", Id + ".img");
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (var file = File.Create(path))
                image.CopyTo(file);
            m_map.TempCollection?.AddFile(path);
            m_topic.CreateImage(path);
            return true;
        }

        #endregion

        #region Implementation

        /// <summary>
        /// A callout has no ParentTopic, so its CalloutParent is used; this is what puts callouts
        /// one level below their topic.
        /// </summary>
        private static Topic ParentOf(Topic topic) => topic.ParentTopic ?? topic.CalloutParent;

        private static ColorWithDefault ReadColor(ObjectColor color) =>
            new ColorWithDefault { IsDefault = color.IsAutomatic, Color = color.IsAutomatic ? System.Drawing.Color.Empty : System.Drawing.Color.FromArgb(color.Value) };

        private TopicController Wrap(Topic topic) => topic == null ? null : new TopicController(topic, m_map);

        /// <summary>
        /// Copied into a list so the result is fixed when it is read.
        /// </summary>
        private IEnumerable<ITopicReader> Wrap(Topics topics) => topics.Cast<Topic>().Select(t => (ITopicReader)Wrap(t)).ToList();

        private TopicData.Icon AddIcon(MindManager.Interop.Icon icon)
        {
            string signature = MmUtils.GetIconUniversalSignature(icon);
            // The icon is added only when no icon of the topic has the same universal signature,
            // yet the description is returned either way, so repeated calls don't duplicate icons.
            if (!m_topic.Icons.Any(i => MmUtils.GetIconUniversalSignature(i) == signature))
                m_topic.Icons.Add(icon);
            return new TopicData.Icon
            {
                GroupId = m_map.FindIconGroupId(icon),
                Name = MmUtils.GetIconMapMarkerLabel(Document, icon),
                Signature = signature
            };
        }

        private TopicData.TaskInfo ReadTask()
        {
            Task task = m_topic.Task;
            // Dependencies are found among all relationships of the document, taking those that
            // touch this topic at either end.
            var dependencies = Document.Relationships.Cast<MindManager.Interop.Relationship>()
                .Where(r => r.IsDependency && (r.ConnectedObject1 == m_topic || r.ConnectedObject2 == m_topic))
                .Select(r => new TopicData.TaskInfo.Dependency
                {
                    Id = r.Guid,
                    Object1Id = r.ConnectedObject1.Guid,
                    Object2Id = r.ConnectedObject2.Guid,
                    Object1Text = MapController.ObjectText(r.ConnectedObject1),
                    Object2Text = MapController.ObjectText(r.ConnectedObject2),
                    Type = MmUtils.ToTaskDependency(r.DependencyType)
                }).ToList();
            var resources = MmUtils.SplitTaskResources(task.Resources ?? string.Empty).ToList();

            // A task counts as present when any value differs from the host's empty state:
            // Complete below 0 means no progress, and a zero duration or effort means none.
            bool hasTask = task.Complete >= 0 || task.HasStartDate || task.HasDueDate || task.Priority != MmTaskPriority.mmTaskPriorityNone
                || resources.Any() || task.Milestone || task.Duration > 0 || task.Effort > 0 || dependencies.Any();
            if (!hasTask)
                return null;

            return new TopicData.TaskInfo
            {
                Priority = task.Priority != MmTaskPriority.mmTaskPriorityNone ? task.Priority.ToPriority() : (Priority?)null,
                Progress = task.Complete >= 0 ? task.Complete : (int?)null,
                Milestone = task.Milestone ? true : (bool?)null,
                StartDate = task.HasStartDate ? task.StartDate : (DateTime?)null,
                DueDate = task.HasDueDate ? task.DueDate : (DateTime?)null,
                Duration = task.Duration > 0 ? FromDays(task.Duration) : null,
                DurationUnit = task.Duration > 0 ? TaskDurationUnit.Day : (TaskDurationUnit?)null,
                Effort = task.Effort > 0 ? FromDays(task.Effort) : null,
                EffortUnit = task.Effort > 0 ? TaskDurationUnit.Day : (TaskDurationUnit?)null,
                Resources = resources.Select(r => new TopicData.Resource { Name = r }).ToList(),
                Dependencies = dependencies,
                CostFormat = MmUtils.GetCostFormat(Document)
            };
        }

        /// <summary>
        /// Sets each value the task info holds and leaves the others; dependencies are added as
        /// dependency relationships of the map.
        /// </summary>
        private void WriteTask(TopicData.TaskInfo info)
        {
            // Null changes nothing; the same holds for each value the info leaves null or empty.
            if (info == null)
                return;
            Task task = m_topic.Task;
            if (info.Priority.HasValue)
                task.Priority = MmUtils.ToPriority(info.Priority.Value);
            if (info.Progress.HasValue)
                task.Complete = info.Progress.Value;
            if (info.Milestone.HasValue)
                task.Milestone = info.Milestone.Value;
            if (info.StartDate.HasValue)
                task.StartDate = info.StartDate.Value;
            if (info.DueDate.HasValue)
                task.DueDate = info.DueDate.Value;
            // Only a non-empty duration dictionary is written, which keeps ToDays from calling
            // First on an empty one.
            if (info.Duration != null && info.Duration.Any())
                task.Duration = ToDays(info.Duration, info.DurationUnit);
            if (info.Effort != null && info.Effort.Any())
                task.Effort = ToDays(info.Effort, info.EffortUnit);
            if (info.Resources != null && info.Resources.Any())
                task.Resources = MmUtils.JoinTaskResources(info.Resources.Select(r => r.Name));
            // Dependencies are created through the map, as relationships between two map objects
            // rather than data of this topic.
            info.Dependencies?.ForEach(d => m_map.AddDependency(d));
        }

        private static IDictionary<TaskDurationUnit, double> FromDays(double days)
        {
            return new Dictionary<TaskDurationUnit, double>
            {
                { TaskDurationUnit.Minute, days * c_hoursPerDay * 60 },
                { TaskDurationUnit.Hour, days * c_hoursPerDay },
                { TaskDurationUnit.Day, days },
                { TaskDurationUnit.Week, days / c_daysPerWeek },
                { TaskDurationUnit.Month, days / c_daysPerMonth }
            };
        }

        /// <summary>
        /// The value in the given unit (or the first one held), in days.
        /// </summary>
        private static double ToDays(IDictionary<TaskDurationUnit, double> duration, TaskDurationUnit? unit)
        {
            // The requested unit is used when the dictionary holds it; otherwise the first entry
            // is taken. Example: {Hour: 12} with no unit gives 12 / 8 = 1.5 days.
            var pair = unit.HasValue && duration.ContainsKey(unit.Value)
                ? new KeyValuePair<TaskDurationUnit, double>(unit.Value, duration[unit.Value])
                : duration.First();
            switch (pair.Key)
            {
                // Minutes convert through hours: 960 / 60 / 8 = 2 days.
                case TaskDurationUnit.Minute: return pair.Value / 60 / c_hoursPerDay;
                case TaskDurationUnit.Hour: return pair.Value / c_hoursPerDay;
                case TaskDurationUnit.Week: return pair.Value * c_daysPerWeek;
                case TaskDurationUnit.Month: return pair.Value * c_daysPerMonth;
                // Day, and any other unit not listed, is taken as days already.
                default: return pair.Value;
            }
        }

        private static TopicData.Property ReadProperty(CustomProperty property)
        {
            CustomPropertyFormat format = property.CustomPropertyFormat;
            var result = new TopicData.Property
            {
                Name = property.CustomPropertyName,
                Format = MmUtils.ToPropertyFormat(format.FormatType),
                Value = property.HasValue ? property.Value : null,
                ReadOnly = property.ReadOnly
            };
            // Only percentage and currency formats carry formatting options; other formats leave
            // them unset.
            switch (result.Format)
            {
                case PropertyFormat.Percentage:
                    result.FormattingOptions = new TopicData.Property.PercentageFormattingOptions { DecimalPlaces = format.DecimalPlaces };
                    break;
                case PropertyFormat.Currency:
                    // The four host currency settings are combined into one CurrencyFormat, whose
                    // parts then fill the options.
                    CurrencyFormat currency = MmUtils.GetCostFormat(format.CurrencySymbol, format.DecimalPlaces,
                        format.PositiveCurrencyRepresentation, format.NegativeCurrencyRepresentation);
                    result.FormattingOptions = new TopicData.Property.CurrencyFormattingOptions
                    {
                        CurrencySymbol = currency.Symbol,
                        DecimalPlaces = currency.DecimalPaces,
                        PositiveRepresentation = currency.PositiveRepresentation,
                        NegativeRepresentation = currency.NegativeRepresentation
                    };
                    break;
            }
            // The display value uses the current culture's formatting; a property without a value
            // displays as an empty string.
            result.DisplayValue = result.HasValue ? Convert.ToString(result.Value, CultureInfo.CurrentCulture) : string.Empty;
            return result;
        }

        private static void WriteFormat(CustomPropertyFormat target, PropertyFormat format, object options)
        {
            // The format type is always set; options of a type other than percentage or currency
            // are ignored.
            target.FormatType = MmUtils.ToPropertyFormat(format);
            if (options is TopicData.Property.PercentageFormattingOptions percentage)
            {
                target.DecimalPlaces = percentage.DecimalPlaces;
            }
            else if (options is TopicData.Property.CurrencyFormattingOptions currency)
            {
                target.CurrencySymbol = currency.CurrencySymbol;
                target.DecimalPlaces = currency.DecimalPlaces;
                target.PositiveCurrencyRepresentation = MmUtils.ToPositiveCurrencyRepresentation(currency.PositiveRepresentation);
                target.NegativeCurrencyRepresentation = MmUtils.ToNegativeCurrencyRepresentation(currency.NegativeRepresentation);
            }
        }

        /// <summary>
        /// The formula's property is the one its result names: "[SUM Price] = ..." fills "SUM Price".
        /// </summary>
        private TopicData.FormulaInfo ReadFormula(Formula formula)
        {
            // Leading white space is allowed before the bracket; text without a leading bracketed
            // name gives a formula with no property.
            Match name = Regex.Match(formula.Text ?? string.Empty, @"^\s*\[([^\]]*)\]");
            return new TopicData.FormulaInfo
            {
                Text = formula.Text,
                Property = name.Success ? FindProperty(name.Groups[1].Value) : null
            };
        }

        /// <summary>
        /// Matches a src attribute of an img tag, quoted with double or single quotes; the first
        /// group keeps everything up to the value, the second the quoted value. An unquoted src is
        /// not matched and stays as it is.
        /// </summary>
        private static readonly Regex s_imageSource = new Regex(@"(<img\b[^>]*?\bsrc\s*=\s*)(""[^""]*""|'[^']*')", RegexOptions.IgnoreCase);

        /// <summary>
        /// Each image address of the HTML that the map gives a new address for (not null) gets it.
        /// </summary>
        private static string RewriteImageSources(string html, Func<string, string> map) =>
            s_imageSource.Replace(html, m =>
            {
                // The quotes are stripped and HTML entities decoded before the map sees the
                // address, so a source written as a&amp;b.png reaches it as a&b.png.
                string source = WebUtility.HtmlDecode(m.Groups[2].Value.Substring(1, m.Groups[2].Value.Length - 2));
                string mapped = map(source);
                // When mapped, the new address is entity-encoded again and always written in
                // double quotes after the untouched attribute prefix.
                return mapped == null ? m.Value : m.Groups[1].Value + "\"" + WebUtility.HtmlEncode(mapped) + "\"";
            });

        private static bool IsRelative(string source) =>
            source.Length > 0 && !Uri.TryCreate(source, UriKind.Absolute, out _) && !Path.IsPathRooted(source);

        /// <summary>
        /// The file an image address leads to on this machine (a path or a file: URI), or null.
        /// </summary>
        private static string LocalPath(string source)
        {
            if (Uri.TryCreate(source, UriKind.Absolute, out Uri uri))
                return uri.IsFile ? uri.LocalPath : null;
            return Path.IsPathRooted(source) ? source : null;
        }

        #endregion
    }
}
