// Stand-in for the host's map file format and its OPML import/export filters: a map is written and read
// as the stand-in's own plain XML (ap:Map / ap:OneTopic / ap:Topic / ap:SubTopics / ap:FloatingTopics in the
// host's application namespace), which is also what Document.Xml and Topic.Xml return.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;

namespace Elnerex.MindManager.Interop
{
    internal static class MapXml
    {
        internal const string Namespace = "http://schemas.elnerex.com/MindManager/Application/2003";
        internal const string MapExtension = ".xml";
        private static readonly CultureInfo Invariant = CultureInfo.InvariantCulture;

        internal static string DocumentXml(Document document)
        {
            return Write(w => WriteMap(w, document));
        }

        internal static string TopicXml(Topic topic)
        {
            return Write(w => WriteTopic(w, topic));
        }

        internal static void Save(Document document, string fileName)
        {
            File.WriteAllText(fileName, DocumentXml(document), Encoding.UTF8);
        }

        private static string Write(Action<XmlWriter> write)
        {
            StringBuilder text = new StringBuilder();
            using (XmlWriter w = XmlWriter.Create(text, new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true }))
            {
                write(w);
            }
            return text.ToString();
        }

        private static void WriteMap(XmlWriter w, Document document)
        {
            w.WriteStartElement("ap", "Map", Namespace);
            w.WriteAttributeString("Guid", document.Guid);
            if (document.TaskCostsVisible) w.WriteAttributeString("TaskCostsVisible", "true");
            w.WriteStartElement("DocumentGroup", Namespace);
            w.WriteAttributeString("Name", document.Name);
            WriteAttributes(w, document.AttributeStore);
            // The text label groups added to the map keep their id, labels and attributes (the tags' groups).
            foreach (MapMarkerGroup group in document.MapMarkerGroups.Items.Where(g => g.Type == MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel))
            {
                w.WriteStartElement("MarkerGroup", Namespace);
                w.WriteAttributeString("Name", group.Name);
                w.WriteAttributeString("GroupId", group.GroupId);
                foreach (MapMarker marker in group.Items) WriteItem(w, "Marker", "Label", marker.Label);
                WriteAttributes(w, group.AttributeStore);
                w.WriteEndElement();
            }
            w.WriteEndElement();
            w.WriteStartElement("OneTopic", Namespace);
            WriteTopic(w, document.CentralTopic);
            w.WriteEndElement();
            if (document.RelationshipList.Count > 0)
            {
                w.WriteStartElement("Relationships", Namespace);
                foreach (Relationship r in document.RelationshipList)
                {
                    w.WriteStartElement("Relationship", Namespace);
                    w.WriteAttributeString("From", r.ConnectedObject1.Guid);
                    w.WriteAttributeString("To", r.ConnectedObject2.Guid);
                    if (r.IsDependency) w.WriteAttributeString("Dependency", r.DependencyType.ToString());
                    WriteTopics(w, "Callouts", r.CalloutList);
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();
        }

        private static void WriteTopic(XmlWriter w, Topic topic)
        {
            w.WriteStartElement("ap", "Topic", Namespace);
            w.WriteAttributeString("OId", topic.Guid);
            w.WriteStartElement("Text", Namespace);
            w.WriteAttributeString("PlainText", topic.Text);
            w.WriteEndElement();
            WriteLook(w, topic);
            if (!topic.Notes.IsEmpty)
            {
                // The plain text is the element's text; a rich note keeps its XHTML, and its images, too.
                w.WriteStartElement("Notes", Namespace);
                if (!topic.Notes.IsPlainText) w.WriteAttributeString("XHTML", topic.Notes.TextXHTML);
                w.WriteString(topic.Notes.Text);
                foreach (var image in topic.Notes.Images) WriteItem(w, "Image", "Name", image.Key, "Data", Convert.ToBase64String(image.Value));
                w.WriteEndElement();
            }
            Task task = topic.Task;
            if (!task.IsEmpty)
            {
                w.WriteStartElement("Task", Namespace);
                if (task.Complete >= 0) w.WriteAttributeString("Complete", task.Complete.ToString(Invariant));
                if (task.Priority != 0) w.WriteAttributeString("Priority", ((int)task.Priority).ToString(Invariant));
                if (task.HasStartDate) w.WriteAttributeString("StartDate", task.StartDate.ToString("o", Invariant));
                if (task.HasDueDate) w.WriteAttributeString("DueDate", task.DueDate.ToString("o", Invariant));
                if (task.Resources.Length > 0) w.WriteAttributeString("Resources", task.Resources);
                if (task.Duration > 0) w.WriteAttributeString("Duration", task.Duration.ToString("R", Invariant));
                w.WriteEndElement();
            }
            foreach (TextLabel label in topic.TextLabels.Items) WriteItem(w, "TextLabel", "Name", label.Name, "GroupId", label.GroupId);
            foreach (Hyperlink link in topic.Hyperlinks.Items) WriteItem(w, "Hyperlink", "Address", link.Address, "Arguments", link.Arguments, "Bookmark", link.Bookmark);
            foreach (Comment c in topic.Comments.Items) WriteItem(w, "Comment", "Author", c.Author, "Email", c.Email, "Date", c.Date.ToString("o", Invariant), "Text", c.Text);
            foreach (Attachment attachment in topic.Attachments.Items) WriteItem(w, "Attachment", "Path", attachment.SourcePath, "Name", attachment.FileName);
            foreach (Icon icon in topic.Icons)
            {
                if (icon.Type == MmIconType.mmStockIcon) WriteItem(w, "Icon", "Stock", icon.StockIcon.ToString(), "Name", icon.Name);
                else WriteItem(w, "Icon", "Custom", icon.CustomIconSignature, "Name", icon.Name);
            }
            foreach (CustomProperty p in topic.DataContainer.CustomProperties.CustomPropertyCollection.Items)
            {
                WriteItem(w, "Property", "Name", p.CustomPropertyName, "Value", Convert.ToString(p.Value, Invariant) ?? string.Empty,
                    "Format", p.CustomPropertyFormat.FormatType.ToString());
            }
            foreach (Formula f in topic.Formulas.Items) WriteItem(w, "Formula", "Text", f.Text);
            if (!string.IsNullOrEmpty(topic.BusinessTopic.BusinessTypeUri))
                WriteItem(w, "BusinessTopic", "Type", topic.BusinessTopic.BusinessTypeUri, "Variation", topic.BusinessTopic.BusinessTypeVariationUri);
            WriteAttributes(w, topic.AttributeStore);
            if (topic.HasBoundary) w.WriteElementString("Boundary", Namespace, string.Empty);
            WriteTopics(w, "Callouts", topic.CalloutList);
            WriteTopics(w, "SubTopics", topic.SubTopicList);
            if (topic.IsCentralTopic) WriteTopics(w, "FloatingTopics", topic.Document.FloatingTopicList);
            w.WriteEndElement();
        }

        private static void WriteLook(XmlWriter w, Topic topic)
        {
            if (topic.FillColor.IsAutomatic && topic.LineColor.IsAutomatic && topic.TextColor.IsAutomatic && topic.Shape == 0 && !topic.NumberSubTopics) return;
            w.WriteStartElement("Look", Namespace);
            foreach (var color in new[] { ("Fill", topic.FillColor), ("Line", topic.LineColor), ("TextColor", topic.TextColor) })
            {
                if (!color.Item2.IsAutomatic) w.WriteAttributeString(color.Item1, color.Item2.Value.ToString("X8", Invariant));
            }
            if (topic.Shape != 0) w.WriteAttributeString("Shape", topic.Shape.ToString());
            if (topic.NumberSubTopics) w.WriteAttributeString("NumberSubTopics", "true");
            w.WriteEndElement();
        }

        private static void WriteTopics(XmlWriter w, string name, System.Collections.Generic.List<Topic> topics)
        {
            if (topics.Count == 0) return;
            w.WriteStartElement(name, Namespace);
            foreach (Topic t in topics) WriteTopic(w, t);
            w.WriteEndElement();
        }

        private static void WriteItem(XmlWriter w, string element, params string[] nameValues)
        {
            w.WriteStartElement(element, Namespace);
            for (int i = 0; i < nameValues.Length; i += 2) w.WriteAttributeString(nameValues[i], nameValues[i + 1] ?? string.Empty);
            w.WriteEndElement();
        }

        private static void WriteAttributes(XmlWriter w, System.Collections.Generic.Dictionary<string, CustomAttributes> store)
        {
            foreach (var pair in store.Where(p => p.Value.Count > 0))
            {
                w.WriteStartElement("Attributes", Namespace);
                w.WriteAttributeString("Namespace", pair.Key);
                foreach (var value in pair.Value.Values) WriteItem(w, "Attribute", "Name", value.Key, "Value", value.Value);
                w.WriteEndElement();
            }
        }

        internal static void Load(Document document, string fileName)
        {
            XmlDocument xml = new XmlDocument();
            xml.Load(fileName);
            XmlNamespaceManager ns = new XmlNamespaceManager(xml.NameTable);
            ns.AddNamespace("ap", Namespace);
            XmlElement map = (XmlElement)xml.SelectSingleNode("/ap:Map", ns);
            if (map == null) throw new InvalidDataException("Not a map file: " + fileName);
            document.Guid = map.GetAttribute("Guid");
            document.TaskCostsVisible = map.GetAttribute("TaskCostsVisible") == "true";
            ReadAttributes(map.SelectSingleNode("ap:DocumentGroup", ns), ns, document.AttributeStore);
            foreach (XmlElement g in map.SelectNodes("ap:DocumentGroup/ap:MarkerGroup", ns))
            {
                MapMarkerGroup group = document.MapMarkerGroups.AddTextLabelMarkerGroup(g.GetAttribute("Name"));
                group.GroupId = g.GetAttribute("GroupId");
                foreach (XmlElement m in g.SelectNodes("ap:Marker", ns)) group.AddTextLabelMarker(m.GetAttribute("Label"));
                ReadAttributes(g, ns, group.AttributeStore);
            }
            XmlElement central = (XmlElement)map.SelectSingleNode("ap:OneTopic/ap:Topic", ns);
            ReadTopic(central, ns, document.CentralTopic);
            foreach (XmlElement f in central.SelectNodes("ap:FloatingTopics/ap:Topic", ns))
            {
                ReadTopic(f, ns, document.AddFloatingTopic(string.Empty));
            }
            foreach (XmlElement r in map.SelectNodes("ap:Relationships/ap:Relationship", ns))
            {
                DocumentObject from = document.FindByGuid(r.GetAttribute("From")), to = document.FindByGuid(r.GetAttribute("To"));
                if (from == null || to == null) continue;
                Relationship relationship = document.AddRelationship(from, to);
                if (r.HasAttribute("Dependency"))
                {
                    relationship.IsDependency = true;
                    relationship.DependencyType = (MmDependencyType)Enum.Parse(typeof(MmDependencyType), r.GetAttribute("Dependency"));
                }
                foreach (XmlElement c in r.SelectNodes("ap:Callouts/ap:Topic", ns)) ReadTopic(c, ns, relationship.UnfilteredCalloutTopics.Add(string.Empty));
            }
        }

        private static void ReadTopic(XmlElement e, XmlNamespaceManager ns, Topic topic)
        {
            if (e.HasAttribute("OId")) topic.Guid = e.GetAttribute("OId");
            topic.Text = ((XmlElement)e.SelectSingleNode("ap:Text", ns))?.GetAttribute("PlainText") ?? string.Empty;
            XmlElement look = (XmlElement)e.SelectSingleNode("ap:Look", ns);
            if (look != null)
            {
                if (look.HasAttribute("Fill")) topic.FillColor.Value = int.Parse(look.GetAttribute("Fill"), NumberStyles.HexNumber, Invariant);
                if (look.HasAttribute("Line")) topic.LineColor.Value = int.Parse(look.GetAttribute("Line"), NumberStyles.HexNumber, Invariant);
                if (look.HasAttribute("TextColor")) topic.TextColor.Value = int.Parse(look.GetAttribute("TextColor"), NumberStyles.HexNumber, Invariant);
                if (look.HasAttribute("Shape")) topic.Shape = (MmTopicShape)Enum.Parse(typeof(MmTopicShape), look.GetAttribute("Shape"));
                topic.NumberSubTopics = look.GetAttribute("NumberSubTopics") == "true";
            }
            XmlElement notes = (XmlElement)e.SelectSingleNode("ap:Notes", ns);
            if (notes != null)
            {
                foreach (XmlElement i in notes.SelectNodes("ap:Image", ns)) topic.Notes.Images[i.GetAttribute("Name")] = Convert.FromBase64String(i.GetAttribute("Data"));
                if (notes.HasAttribute("XHTML")) topic.Notes.TextXHTML = notes.GetAttribute("XHTML");
                else topic.Notes.Text = notes.InnerText;
            }
            XmlElement task = (XmlElement)e.SelectSingleNode("ap:Task", ns);
            if (task != null)
            {
                if (task.HasAttribute("Complete")) topic.Task.Complete = int.Parse(task.GetAttribute("Complete"), Invariant);
                if (task.HasAttribute("Priority")) topic.Task.Priority = (MmTaskPriority)int.Parse(task.GetAttribute("Priority"), Invariant);
                if (task.HasAttribute("StartDate")) topic.Task.StartDate = DateTime.Parse(task.GetAttribute("StartDate"), Invariant, DateTimeStyles.RoundtripKind);
                if (task.HasAttribute("DueDate")) topic.Task.DueDate = DateTime.Parse(task.GetAttribute("DueDate"), Invariant, DateTimeStyles.RoundtripKind);
                topic.Task.Resources = task.GetAttribute("Resources");
                if (task.HasAttribute("Duration")) topic.Task.Duration = double.Parse(task.GetAttribute("Duration"), Invariant);
            }
            foreach (XmlElement l in e.SelectNodes("ap:TextLabel", ns)) topic.TextLabels.AddTextLabelFromGroup(l.GetAttribute("Name"), l.GetAttribute("GroupId"));
            foreach (XmlElement h in e.SelectNodes("ap:Hyperlink", ns))
            {
                Hyperlink link = topic.Hyperlinks.AddHyperlink(h.GetAttribute("Address"));
                link.Arguments = h.GetAttribute("Arguments");
                link.Bookmark = h.GetAttribute("Bookmark");
            }
            foreach (XmlElement c in e.SelectNodes("ap:Comment", ns))
            {
                topic.Comments.Add(c.GetAttribute("Author"), c.GetAttribute("Email"), DateTime.Parse(c.GetAttribute("Date"), Invariant, DateTimeStyles.RoundtripKind), c.GetAttribute("Text"));
            }
            foreach (XmlElement a in e.SelectNodes("ap:Attachment", ns)) topic.Attachments.Add(a.GetAttribute("Path"));
            foreach (XmlElement i in e.SelectNodes("ap:Icon", ns))
            {
                topic.Icons.Add(i.HasAttribute("Stock") ? Icon.Stock((MmStockIcon)Enum.Parse(typeof(MmStockIcon), i.GetAttribute("Stock")))
                                                        : Icon.Custom(i.GetAttribute("Custom"), i.GetAttribute("Name")));
            }
            foreach (XmlElement p in e.SelectNodes("ap:Property", ns))
            {
                MmCustomPropertyFormatType format = (MmCustomPropertyFormatType)Enum.Parse(typeof(MmCustomPropertyFormatType), p.GetAttribute("Format"));
                topic.DataContainer.CustomProperties.CustomPropertyCollection.AddCustomProperty(p.GetAttribute("Name"), p.GetAttribute("Name"), format).Value = p.GetAttribute("Value");
            }
            foreach (XmlElement f in e.SelectNodes("ap:Formula", ns)) topic.Formulas.Add(f.GetAttribute("Text"));
            XmlElement business = (XmlElement)e.SelectSingleNode("ap:BusinessTopic", ns);
            if (business != null) topic.BusinessTopic.Load(business.GetAttribute("Type"), business.GetAttribute("Variation"));
            ReadAttributes(e, ns, topic.AttributeStore);
            if (e.SelectSingleNode("ap:Boundary", ns) != null) topic.CreateBoundary();
            foreach (XmlElement c in e.SelectNodes("ap:Callouts/ap:Topic", ns)) ReadTopic(c, ns, topic.AddCalloutTopic(string.Empty));
            foreach (XmlElement s in e.SelectNodes("ap:SubTopics/ap:Topic", ns)) ReadTopic(s, ns, topic.AddSubTopic(string.Empty));
        }

        private static void ReadAttributes(XmlNode owner, XmlNamespaceManager ns, System.Collections.Generic.Dictionary<string, CustomAttributes> store)
        {
            if (owner == null) return;
            foreach (XmlElement group in owner.SelectNodes("ap:Attributes", ns))
            {
                CustomAttributes attributes = new CustomAttributes();
                foreach (XmlElement a in group.SelectNodes("ap:Attribute", ns)) attributes.SetAttributeValue(a.GetAttribute("Name"), a.GetAttribute("Value"));
                store[group.GetAttribute("Namespace")] = attributes;
            }
        }

        /// <summary>The host's OPML export: the central topic is the title, its subtopics the outline.</summary>
        internal static void SaveOpml(Document document, string fileName)
        {
            XmlWriterSettings settings = new XmlWriterSettings { Indent = true, Encoding = new UTF8Encoding(false) };
            using (XmlWriter w = XmlWriter.Create(fileName, settings))
            {
                w.WriteStartElement("opml");
                w.WriteAttributeString("version", "2.0");
                w.WriteStartElement("head");
                w.WriteElementString("title", document.CentralTopic.Text);
                w.WriteEndElement();
                w.WriteStartElement("body");
                foreach (Topic t in document.CentralTopic.SubTopicList) WriteOutline(w, t);
                w.WriteEndElement();
                w.WriteEndElement();
            }
        }

        private static void WriteOutline(XmlWriter w, Topic topic)
        {
            w.WriteStartElement("outline");
            w.WriteAttributeString("text", topic.Text);
            if (!topic.Notes.IsEmpty) w.WriteAttributeString("_note", topic.Notes.Text);
            foreach (Topic t in topic.SubTopicList) WriteOutline(w, t);
            w.WriteEndElement();
        }

        /// <summary>The host's OPML import: the title becomes the central topic, the outline its subtopics.</summary>
        internal static void LoadOpml(Document document, string fileName)
        {
            XmlDocument xml = new XmlDocument();
            xml.Load(fileName);
            XmlElement body = (XmlElement)xml.SelectSingleNode("/opml/body");
            if (body == null) throw new InvalidDataException("Not an OPML file: " + fileName);
            string title = xml.SelectSingleNode("/opml/head/title")?.InnerText;
            document.CentralTopic.Text = string.IsNullOrEmpty(title) ? Path.GetFileNameWithoutExtension(fileName) : title;
            ReadOutlines(body, document.CentralTopic);
        }

        private static void ReadOutlines(XmlElement parent, Topic topic)
        {
            foreach (XmlElement outline in parent.SelectNodes("outline"))
            {
                Topic sub = topic.AddSubTopic(outline.GetAttribute("text"));
                sub.Notes.Text = outline.GetAttribute("_note");
                ReadOutlines(outline, sub);
            }
        }
    }
}
