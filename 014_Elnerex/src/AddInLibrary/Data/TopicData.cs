using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// A plain copy of one topic's data: what a map reader hands out and what an import writes.
    /// Collections start empty; Task and Format stay null until the topic has them.
    /// </summary>
    public class TopicData
    {
        public TopicData(string id)
        {
            Id = id;
        }

        public string Id { get; }
        public string Text { get; set; } = string.Empty;
        public string NumberingPrefix { get; set; } = string.Empty;
        public TopicType Type { get; set; }
        public int Level { get; set; }
        public FormatSettings Format { get; set; }
        public TaskInfo Task { get; set; }
        public List<Comment> Comments { get; set; } = new List<Comment>();
        public List<NoteInfo> Notes { get; set; } = new List<NoteInfo>();
        public List<Property> Properties { get; set; } = new List<Property>();
        public List<Icon> Icons { get; set; } = new List<Icon>();
        public List<Tag> Tags { get; set; } = new List<Tag>();
        public List<Hyperlink> Hyperlinks { get; set; } = new List<Hyperlink>();
        public List<Relationship> Relationships { get; set; } = new List<Relationship>();

        public class FormatSettings
        {
            public Color? FillColor { get; set; }
            public Color? LineColor { get; set; }
            public Color? TextColor { get; set; }
            public bool? NoBorderShape { get; set; }
            public FontSettings Font { get; set; }
        }

        public class FontSettings
        {
            public string Name { get; set; }
            public float? Size { get; set; }
            public bool? Bold { get; set; }
            public bool? Italic { get; set; }
            public bool? Strikethrough { get; set; }
            public bool? Underline { get; set; }
            public Color? TextColor { get; set; }
            public List<FontRange> Ranges { get; set; } = new List<FontRange>();

            /// <summary>
            /// True when any of the typeface values is set.
            /// </summary>
            public bool HasSettings => Name != null || Size != null || Bold != null || Italic != null
                || Strikethrough != null || Underline != null || TextColor != null;
        }

        /// <summary>
        /// Font settings that apply to the characters From..To of the topic text.
        /// </summary>
        public class FontRange : FontSettings
        {
            public int From { get; set; }
            public int To { get; set; }
        }

        public class Comment
        {
            public string Author { get; set; } = string.Empty;
            public string Email { get; set; } = string.Empty;
            public DateTime? Date { get; set; }
            public string Text { get; set; } = string.Empty;
        }

        public class NoteInfo : IEquatable<NoteInfo>
        {
            public bool IsHTML { get; set; }
            /// <summary>
            /// The HTML (or, for a plain note, the text) of the note.
            /// </summary>
            public string FormattedText { get; set; }
            /// <summary>
            /// A file that holds the HTML, used in place of FormattedText when set.
            /// </summary>
            public string FormattedTextPath { get; set; }
            public string PlainText { get; set; }

            /// <summary>
            /// Sets the note from text or from a file: Html makes it an HTML note, Txt a plain one.
            /// </summary>
            public void SetText(FormattedTextType type, string text, string path)
            {
                IsHTML = type == FormattedTextType.Html;
                FormattedText = text;
                FormattedTextPath = path;
                if (!IsHTML)
                {
                    PlainText = text;
                }
            }

            public override bool Equals(object obj) => Equals(obj as NoteInfo);
            public bool Equals(NoteInfo other) => other != null && IsHTML == other.IsHTML
                && FormattedText == other.FormattedText && FormattedTextPath == other.FormattedTextPath && PlainText == other.PlainText;
            public override int GetHashCode() => HashUtilities.CombineOrderedHashes(IsHTML.GetHashCode(),
                FormattedText?.GetHashCode() ?? 0, FormattedTextPath?.GetHashCode() ?? 0, PlainText?.GetHashCode() ?? 0);
        }

        public class Property : IEquatable<Property>
        {
            public string Name { get; set; } = string.Empty;
            public PropertyFormat Format { get; set; }
            public object Value { get; set; }
            public string DisplayValue { get; set; } = string.Empty;
            public bool HasValue => Value != null;
            public bool ReadOnly { get; set; }
            /// <summary>
            /// PercentageFormattingOptions or CurrencyFormattingOptions, or null.
            /// </summary>
            public object FormattingOptions { get; set; }

            public class PercentageFormattingOptions
            {
                public const int DefaultDecimalPlaces = 0;
                public int DecimalPlaces { get; set; } = DefaultDecimalPlaces;
            }

            public class CurrencyFormattingOptions
            {
                public string CurrencySymbol { get; set; } = string.Empty;
                public int DecimalPlaces { get; set; }
                public PositiveCurrencyRepresentation PositiveRepresentation { get; set; }
                public NegativeCurrencyRepresentation NegativeRepresentation { get; set; }
            }

            public override bool Equals(object obj) => Equals(obj as Property);
            public bool Equals(Property other) => other != null && Name == other.Name && Format == other.Format
                && Equals(Value, other.Value) && DisplayValue == other.DisplayValue;
            public override int GetHashCode() => HashUtilities.CombineOrderedHashes(Name?.GetHashCode() ?? 0,
                Format.GetHashCode(), Value?.GetHashCode() ?? 0);
        }

        public class Icon
        {
            public string GroupId { get; set; } = string.Empty;
            public string Name { get; set; } = string.Empty;
            public string Signature { get; set; } = string.Empty;
        }

        public class Tag : IEquatable<Tag>
        {
            public string GroupId { get; set; } = string.Empty;
            public string Name { get; set; } = string.Empty;

            public override bool Equals(object obj) => Equals(obj as Tag);
            public bool Equals(Tag other) => other != null && GroupId == other.GroupId && Name == other.Name;
            public override int GetHashCode() => HashUtilities.CombineOrderedHashes(GroupId?.GetHashCode() ?? 0, Name?.GetHashCode() ?? 0);
        }

        public class Hyperlink : IEquatable<Hyperlink>
        {
            public string Name { get; set; } = string.Empty;
            /// <summary>
            /// The link as the host holds it: a web or file address, or a map path for topic links.
            /// </summary>
            public string Address { get; set; } = string.Empty;
            /// <summary>
            /// The address to open: Address, or for a link to a topic, empty.
            /// </summary>
            public string Url { get; set; } = string.Empty;
            /// <summary>
            /// The id of the topic the link points to; empty for links to files and web pages.
            /// </summary>
            public string TargetTopicId { get; set; } = string.Empty;

            public override bool Equals(object obj) => Equals(obj as Hyperlink);
            public bool Equals(Hyperlink other) => other != null && Name == other.Name && Address == other.Address
                && Url == other.Url && TargetTopicId == other.TargetTopicId;
            public override int GetHashCode() => HashUtilities.CombineOrderedHashes(Name?.GetHashCode() ?? 0,
                Address?.GetHashCode() ?? 0, Url?.GetHashCode() ?? 0, TargetTopicId?.GetHashCode() ?? 0);
        }

        public class FormulaInfo
        {
            public string Text { get; set; } = string.Empty;
            /// <summary>
            /// The property the formula fills.
            /// </summary>
            public Property Property { get; set; }
        }

        public class Resource : IEquatable<Resource>
        {
            public string Name { get; set; } = string.Empty;
            public double Cost { get; set; }
            /// <summary>
            /// Load in whole percent (100 is full time); null when the host holds none.
            /// </summary>
            public double? Load { get; set; }

            public override bool Equals(object obj) => Equals(obj as Resource);
            public bool Equals(Resource other) => other != null && Name == other.Name && Cost == other.Cost && Load == other.Load;
            public override int GetHashCode() => HashUtilities.CombineOrderedHashes(Name?.GetHashCode() ?? 0, Cost.GetHashCode(), Load.GetHashCode());
        }

        public class TaskInfo
        {
            public Priority? Priority { get; set; }
            public int? Progress { get; set; }
            public bool? Milestone { get; set; }
            public DateTime? StartDate { get; set; }
            public DateTime? DueDate { get; set; }
            /// <summary>
            /// The duration in each unit (the same span converted), or null.
            /// </summary>
            public IDictionary<TaskDurationUnit, double> Duration { get; set; }
            public TaskDurationUnit? DurationUnit { get; set; }
            public IDictionary<TaskDurationUnit, double> Effort { get; set; }
            public TaskDurationUnit? EffortUnit { get; set; }
            public List<Resource> Resources { get; set; } = new List<Resource>();
            public List<Dependency> Dependencies { get; set; } = new List<Dependency>();
            public double? GeneralCost { get; set; }
            public double? ResourcesCost { get; set; }
            public double? TotalCost { get; set; }
            public CurrencyFormat CostFormat { get; set; }

            /// <summary>
            /// A dependency between two tasks: Object2Id depends on Object1Id as Type says.
            /// </summary>
            public class Dependency : RelationshipInfo, IEquatable<Dependency>
            {
                public string Object1Text { get; set; } = string.Empty;
                public string Object2Text { get; set; } = string.Empty;
                public TaskDependency Type { get; set; }

                public override bool Equals(object obj) => Equals(obj as Dependency);
                public bool Equals(Dependency other) => other != null && Object1Id == other.Object1Id && Object2Id == other.Object2Id && Type == other.Type;
                public override int GetHashCode() => HashUtilities.CombineOrderedHashes(Object1Id?.GetHashCode() ?? 0, Object2Id?.GetHashCode() ?? 0, Type.GetHashCode());
            }

            /// <summary>
            /// Equal when every value matches; resources and dependencies in any order.
            /// </summary>
            public bool UnorderedEquals(TaskInfo other)
            {
                return other != null && Priority == other.Priority && Progress == other.Progress && Milestone == other.Milestone
                    && StartDate == other.StartDate && DueDate == other.DueDate
                    && DurationUnit == other.DurationUnit && EffortUnit == other.EffortUnit
                    && EnumerableEqualityUtilities.UnorderedEquals(Duration, other.Duration, null, true)
                    && EnumerableEqualityUtilities.UnorderedEquals(Effort, other.Effort, null, true)
                    && EnumerableEqualityUtilities.UnorderedEquals(Resources, other.Resources, null, false)
                    && EnumerableEqualityUtilities.UnorderedEquals(Dependencies, other.Dependencies, null, false)
                    && GeneralCost == other.GeneralCost && ResourcesCost == other.ResourcesCost && TotalCost == other.TotalCost;
            }
        }
    }
}
