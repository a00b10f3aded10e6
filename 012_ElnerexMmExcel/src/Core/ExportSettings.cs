using System;
using System.Collections.Generic;
using System.Drawing;

using Elnerex.AddInLibrary.Data;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// How values with a picture form are written: as the picture (icons, filled colour cells) or
    /// as text only.
    /// </summary>
    public enum ExportType
    {
        Graphic,
        Text
    }

    /// <summary>
    /// Compact puts all comments of a topic in one place (a cell comment, or one column where the
    /// writer has no cell comments); Expanded gives author, email, date and text columns per comment.
    /// </summary>
    public enum CommentsStyle
    {
        Compact,
        Expanded
    }

    /// <summary>
    /// The export settings, stored as JSON in the map (MapSettingsSerializer). Enums are written by
    /// name. A colour of Transparent means the map's default colour.
    /// </summary>
    [Serializable]
    public class ExportSettings
    {
        public HeaderSettings Header { get; set; } = new HeaderSettings();

        public bool IsColumnsSortingRequied { get; set; }

        public ColumnsSortingSettings ColumnsSorting { get; set; } = new ColumnsSortingSettings();

        public bool IsFormattingRequied { get; set; } = true;

        public TopicsSettings Topics { get; set; } = new TopicsSettings();

        public TaskSettings Task { get; set; } = new TaskSettings();

        public RepresentationSettings Properties { get; set; } = new RepresentationSettings();

        public RepresentationSettings IconsGroups { get; set; } = new RepresentationSettings();

        public bool IsCommentsRequied { get; set; } = true;

        public CommentsSettings Comments { get; set; } = new CommentsSettings();

        [Serializable]
        public class HeaderSettings
        {
            public bool Build { get; set; } = true;
            public Color? FillColor { get; set; } = Color.Transparent;
            public Color? LineColor { get; set; } = Color.Transparent;
            public Color? TextColor { get; set; } = Color.Transparent;
            public string FontName { get; set; }
            public float? FontSize { get; set; }
            [JsonConverter(typeof(StringEnumConverter))]
            public FontStyle? FontStyleAttributes { get; set; } = FontStyle.Bold;
        }

        [Serializable]
        public class ColumnSortingInfo
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public ExportColumnType BaseType { get; set; }
            public string Id { get; set; } = string.Empty;
        }

        [Serializable]
        public class ColumnsSortingSettings
        {
            public List<ColumnSortingInfo> Order { get; set; } = new List<ColumnSortingInfo>();
        }

        [Serializable]
        public class TopicsSettings
        {
            public HelperTextSettings HelperText { get; set; } = new HelperTextSettings();
        }

        /// <summary>
        /// Which topic types get their helper text (e.g. "Floating: ...") before the topic text.
        /// </summary>
        [Serializable]
        public class HelperTextSettings
        {
            public bool UnknownPrefix { get; set; }
            public bool CentralTopicPrefix { get; set; }
            public bool FloatingTopicPrefix { get; set; } = true;
            public bool MainTopicPrefix { get; set; }
            public bool SubtopicPrefix { get; set; }
            public bool CalloutPrefix { get; set; } = true;
        }

        [Serializable]
        public class TaskSettings
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public ExportType RepresentationType { get; set; } = ExportType.Graphic;
            /// <summary>
            /// Default: each duration or effort column in the finest unit its tasks use.
            /// </summary>
            [JsonConverter(typeof(StringEnumConverter))]
            public TaskDurationUnit DurationUnit { get; set; } = TaskDurationUnit.Default;
        }

        [Serializable]
        public class RepresentationSettings
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public ExportType RepresentationType { get; set; } = ExportType.Graphic;
        }

        [Serializable]
        public class CommentsSettings
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public CommentsStyle Style { get; set; } = CommentsStyle.Compact;
        }
    }
}
