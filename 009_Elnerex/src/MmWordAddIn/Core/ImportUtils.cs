using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Elnerex.AddInLibrary.Data;
using Elnerex.MmWordAddIn.Data;

namespace Elnerex.MmWordAddIn.Core
{
    /// <summary>
    /// What a paragraph of the Word document becomes in the map.
    /// </summary>
    internal enum ImportType
    {
        Unknown,
        Empty,
        CentralTopic,
        Topic,
        Callout,
        CalloutSubtopic,
        Floating,
        Notes,
        Misc,
        Relationship,
        Hyperlink,
        Attachments,
        Property,
        Tag,
        Comment,
        CommentHeader,
        CommentContent,
        TopicImage,
        Icon,
        Dependency,
        StartDate,
        EndDate,
        Priority,
        Progress,
        Duration,
        Effort,
        Resource,
        Milestone,
        GeneralCost,
        ResourceCost,
        TotalCost
    }

    /// <summary>
    /// The add-in's own paragraph styles, named "Mm" + the member name (e.g. "MmProperty"). A
    /// PropertyName or GroupName paragraph names the property or group of the paragraphs after it.
    /// </summary>
    internal enum CustomStyle
    {
        None,
        CentralTopic,
        Callout,
        CalloutSubtopic,
        Floating,
        Notes,
        Relationship,
        Hyperlink,
        Attachments,
        Property,
        PropertyName,
        Tag,
        GroupName,
        Comment,
        CommentHeader,
        CommentContent,
        TopicImage,
        Icon,
        Dependency,
        StartDate,
        EndDate,
        Priority,
        Progress,
        Duration,
        Effort,
        Resource,
        Milestone,
        GeneralCost,
        ResourceCost,
        TotalCost
    }

    /// <summary>
    /// Reads the Word document's layout: Title is the central topic, "Heading N" a topic of level N,
    /// other text notes; the add-in's own styles mark the other map data, hidden PRIVATE fields hold
    /// export info (JSON) and bookmarks the ids of exported topics.
    /// </summary>
    internal static class ImportUtils
    {
        private const string c_customStylePrefix = "Mm";
        private const int c_bodyTextLevel = 10;

        internal static CustomStyle GetMmCustomStyle(Paragraph paragraph)
        {
            string styleName = paragraph.StyleName ?? string.Empty;
            return styleName.StartsWith(c_customStylePrefix, StringComparison.Ordinal)
                && Enum.TryParse(styleName.Substring(c_customStylePrefix.Length), out CustomStyle style) ? style : CustomStyle.None;
        }

        /// <summary>
        /// A generated table of contents is left out: it repeats the headings.
        /// </summary>
        internal static bool IsParagraphShouldBeImported(Paragraph paragraph, CustomStyle mmStyle)
        {
            return mmStyle != CustomStyle.None || !(paragraph.StyleName ?? string.Empty).StartsWith("toc", StringComparison.OrdinalIgnoreCase);
        }

        internal static ImportType GetImportType(Paragraph paragraph, CustomStyle? mmStyle)
        {
            CustomStyle style = mmStyle ?? GetMmCustomStyle(paragraph);
            if (style == CustomStyle.PropertyName || style == CustomStyle.GroupName)
                return ImportType.Empty;
            if (style != CustomStyle.None)
                return (ImportType)Enum.Parse(typeof(ImportType), style.ToString());
            if (IsEmptyParagraph(paragraph))
                return ImportType.Empty;

            int headingLevel = GetHeadingLevel(paragraph);
            return headingLevel == 0 ? ImportType.CentralTopic : headingLevel > 0 ? ImportType.Topic : ImportType.Misc;
        }

        /// <summary>
        /// How deep in tables the paragraph stands: 0 in the body.
        /// </summary>
        internal static int GetScopeLevel(Paragraph paragraph)
        {
            int level = 0;
            for (BaseDocumentNode node = paragraph.Parent; node != null; node = node.Parent)
            {
                if (node is Cell)
                    ++level;
            }
            return level;
        }

        /// <summary>
        /// 0 for the title, N for "Heading N", and below every heading for other text.
        /// </summary>
        internal static int GetLevel(Paragraph paragraph, CustomStyle mmStyle)
        {
            int headingLevel = GetHeadingLevel(paragraph);
            return headingLevel >= 0 ? headingLevel : c_bodyTextLevel;
        }

        internal static string GetText(Paragraph paragraph, bool includeHidden = false)
        {
            return paragraph.GetText(includeHidden).Trim();
        }

        /// <summary>
        /// The export info in the paragraph's PRIVATE fields ("PRIVATE {json}"); fields that do not
        /// hold it are passed over.
        /// </summary>
        internal static IEnumerable<ExportInfo> ReadExportInfo(Paragraph paragraph)
        {
            return paragraph.GetFields(FieldType.Private).Select(field =>
            {
                try
                {
                    string json = Regex.Replace(field.Code, @"^\s*PRIVATE\s*", string.Empty, RegexOptions.IgnoreCase);
                    return JsonConvert.DeserializeObject<ExportInfo>(json);
                }
                catch (JsonException)
                {
                    return null;
                }
            }).Where(info => info != null).ToList();
        }

        internal static bool IsNotesSeparatorParagraph(Paragraph paragraph)
        {
            return IsEmptyParagraph(paragraph);
        }

        internal static bool IsNonEmptyNotesParagraph(Paragraph paragraph)
        {
            return !IsEmptyParagraph(paragraph);
        }

        /// <summary>
        /// The notes block from startParagraphIndex on: the text paragraphs up to the next paragraph
        /// of another kind, a table standing for all its paragraphs.
        /// </summary>
        internal static List<BaseDocumentNode> ReadNotes(IEnumerable<Paragraph> paragraphs, Paragraph topicParagraph, int startParagraphIndex)
        {
            var notes = new List<BaseDocumentNode>();
            foreach (Paragraph paragraph in paragraphs.Skip(startParagraphIndex))
            {
                Table table = null;
                for (BaseDocumentNode node = paragraph.Parent; node != null; node = node.Parent)
                {
                    table = node as Table ?? table;
                }

                if (table != null)
                {
                    if (!notes.Contains(table))
                        notes.Add(table);
                    continue;
                }

                ImportType importType = GetImportType(paragraph, null);
                if (importType != ImportType.Notes && importType != ImportType.Misc && importType != ImportType.Empty)
                    break;
                notes.Add(paragraph);
            }
            return notes;
        }

        /// <summary>
        /// A dependency is a relationship export info: Parent and PointTo are its ends, SubType its
        /// kind (e.g. FinishToStart).
        /// </summary>
        internal static TopicData.TaskInfo.Dependency ReadDependency(Paragraph paragraph)
        {
            ExportInfo info = ReadExportInfo(paragraph).FirstOrDefault(item => item.MapObjectType == MapObjectType.Relationship);
            if (info == null)
                return null;
            Enum.TryParse(info.SubType, out TaskDependency type);
            return new TopicData.TaskInfo.Dependency { Id = info.Id ?? string.Empty, Object1Id = info.Parent ?? string.Empty, Object2Id = info.PointTo ?? string.Empty, Type = type };
        }

        internal static RelationshipInfo ReadRelationship(Paragraph paragraph)
        {
            ExportInfo info = ReadExportInfo(paragraph).FirstOrDefault(item => item.MapObjectType == MapObjectType.Relationship);
            if (info == null)
                return null;
            return new RelationshipInfo { Id = info.Id ?? string.Empty, Name = GetText(paragraph), Object1Id = info.Parent ?? string.Empty, Object2Id = info.PointTo ?? string.Empty };
        }

        internal static DateTime? ReadDate(Paragraph paragraph)
        {
            return DateTime.TryParse(ReadValue(paragraph), CultureInfo.CurrentCulture, DateTimeStyles.None, out DateTime date) ? date : (DateTime?)null;
        }

        internal static Priority? ReadPriority(Paragraph paragraph)
        {
            return int.TryParse(Regex.Match(ReadValue(paragraph), @"[1-9]").Value, out int priority) ? (Priority)priority : (Priority?)null;
        }

        internal static int? ReadProgress(Paragraph paragraph)
        {
            return int.TryParse(Regex.Match(ReadValue(paragraph), @"\d+").Value, out int progress) ? progress : (int?)null;
        }

        /// <summary>
        /// A number and its unit (minutes, hours, days, weeks, months; days when none is named).
        /// </summary>
        internal static IDictionary<TaskDurationUnit, double> ReadDuration(Paragraph paragraph)
        {
            Match match = Regex.Match(ReadValue(paragraph), @"([\d.,]+)\s*(\w*)");
            if (!double.TryParse(match.Groups[1].Value, NumberStyles.Float, CultureInfo.CurrentCulture, out double value))
                return null;
            TaskDurationUnit unit = new[] { TaskDurationUnit.Minute, TaskDurationUnit.Hour, TaskDurationUnit.Week, TaskDurationUnit.Month }.
                FirstOrDefault(item => match.Groups[2].Value.StartsWith(item.ToString(), StringComparison.OrdinalIgnoreCase));
            return new Dictionary<TaskDurationUnit, double> { { unit == TaskDurationUnit.Auto ? TaskDurationUnit.Day : unit, value } };
        }

        internal static List<TopicData.Resource> ReadResources(Paragraph paragraph)
        {
            return ReadValue(paragraph).Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries).
                Select(name => new TopicData.Resource { Name = name.Trim() }).ToList();
        }

        internal static double? ReadCost(Paragraph paragraph)
        {
            return double.TryParse(Regex.Match(ReadValue(paragraph), @"[\d.,]+").Value, NumberStyles.Number, CultureInfo.CurrentCulture, out double cost) ? cost : (double?)null;
        }

        /// <summary>
        /// "Author, date"; without a date the whole text is the author.
        /// </summary>
        internal static TopicData.Comment ParseCommentHeader(Paragraph paragraph)
        {
            string text = GetText(paragraph);
            int separator = text.LastIndexOf(", ", StringComparison.Ordinal);
            if (separator > 0 && DateTime.TryParse(text.Substring(separator + 2), CultureInfo.CurrentCulture, DateTimeStyles.None, out DateTime date))
                return new TopicData.Comment { Author = text.Substring(0, separator), Date = date };
            return new TopicData.Comment { Author = text };
        }

        /// <summary>
        /// The text after a "Label: ", or the whole text.
        /// </summary>
        private static string ReadValue(Paragraph paragraph)
        {
            string text = GetText(paragraph);
            int separator = text.IndexOf(": ", StringComparison.Ordinal);
            return separator >= 0 ? text.Substring(separator + 2).Trim() : text;
        }

        private static bool IsEmptyParagraph(Paragraph paragraph)
        {
            return string.IsNullOrWhiteSpace(paragraph.GetText(false)) && !paragraph.GetChildNodes(NodeType.Shape, true).Any();
        }

        /// <summary>
        /// 0 for the title, N for "Heading N", -1 for other styles.
        /// </summary>
        private static int GetHeadingLevel(Paragraph paragraph)
        {
            string styleName = paragraph.StyleName ?? string.Empty;
            if (styleName.Equals("Title", StringComparison.OrdinalIgnoreCase))
                return 0;
            Match match = Regex.Match(styleName, @"^heading ([1-9])$", RegexOptions.IgnoreCase);
            return match.Success ? int.Parse(match.Groups[1].Value) : -1;
        }
    }
}
