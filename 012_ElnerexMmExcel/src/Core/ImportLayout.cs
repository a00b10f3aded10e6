/*
 * Describes how a grid is read into topics: a header position, an orientation, and a list of
 * levels, where each level is a topic column that owns its own data columns. Every column kind
 * derives from DataColumn and reports its kind through a read-only Type, and BuildDataColumn
 * creates an empty column for a given kind. The model is written with Newtonsoft.Json, with enums
 * as their names and derived helpers excluded by JsonIgnore. A layout is valid only when it has at
 * least one level.
 */
using Elnerex.AddInLibrary.Data;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MmExcel.Core
{
    [Serializable]
    public class ImportLayout
    {
        public ColumnsHeader Header { get; set; } = new ColumnsHeader();

        [JsonConverter(typeof(StringEnumConverter))]
        public GridOrientation Orientation { get; set; }

        public List<Level> Levels { get; set; } = new List<Level>();

        [JsonIgnore]
        internal bool IsValid
        {
            get
            {
                // The layout is valid only when it has at least one level (a null Levels is not).
                var levels = this.Levels;
                if (levels == null)
                {
                    return false;
                }

                return levels.Any();
            }
        }

        internal static DataColumn BuildDataColumn(ImportColumnType type)
        {
            DataColumn column = null;
            // Any type without a case returns null, so callers must check the result before use.
            switch (type)
            {
                // The topic kind becomes a Level, the same class the Levels list holds.
                case ImportColumnType.Topic:
                    column = new Level();
                    break;
                case ImportColumnType.Property:
                    column = new PropertyColumn();
                    break;
                case ImportColumnType.Note:
                    column = new NoteColumn();
                    break;
                case ImportColumnType.TaskStartDate:
                    column = new TaskStartDateColumn();
                    break;
                case ImportColumnType.TaskDueDate:
                    column = new TaskDueDateColumn();
                    break;
                case ImportColumnType.Link:
                    column = new HyperlinkColumn();
                    break;
                case ImportColumnType.Tag:
                    column = new TagColumn();
                    break;
                case ImportColumnType.TaskResource:
                    column = new TaskResourceColumn();
                    break;
            }

            return column;
        }

        [Serializable]
        public class ColumnsHeader
        {
            public int GridIndex { get; set; }
        }

        [Serializable]
        public abstract class DataColumn
        {
            public int GridIndex { get; set; }
            public bool AllowDuplicates { get; set; }

            [JsonConverter(typeof(StringEnumConverter))]
            public abstract ImportColumnType Type { get; }
        }

        [Serializable]
        [CLSCompliant(false)]
        public class PropertyColumn : DataColumn
        {
            /// <summary>
            /// These initializers give new property columns their defaults, and Json.NET keeps them
            /// when a document omits the field, since it only sets members it finds.
            /// </summary>
            public bool AutoRenameNameDuplicates { get; set; } = true;

            [JsonConverter(typeof(StringEnumConverter))]
            public PropertyFormat Format { get; set; } = PropertyFormat.Custom;

            [JsonConverter(typeof(StringEnumConverter))]
            public AutoCalcFunction AutoCalc { get; set; }

            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.Property; } }
        }

        [Serializable]
        [CLSCompliant(false)]
        public class NoteColumn : DataColumn
        {
            /// <summary>
            /// Always PlainText. It is written out but never read back.
            /// </summary>
            [JsonConverter(typeof(StringEnumConverter))]
            public NoteContentType ContentType { get { return NoteContentType.PlainText; } }

            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.Note; } }
        }

        [Serializable]
        public class HyperlinkColumn : DataColumn
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.Link; } }
        }

        [Serializable]
        public class TagColumn : DataColumn
        {
            private const TagGroupType DefaultGroupType = TagGroupType.HeaderCell;

            [JsonConverter(typeof(StringEnumConverter))]
            public TagGroupType? GroupType { get; set; } = TagGroupType.HeaderCell;

            /// <summary>
            /// Reads a null GroupType as default(TagGroupType), which is HeaderCell because it is
            /// the first member with value 0, so null and the initial value behave the same.
            /// </summary>
            [JsonIgnore]
            public TagGroupType GroupTypeOrDefault => GroupType.GetValueOrDefault();

            public string GroupName { get; set; } = string.Empty;

            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.Tag; } }
        }

        [Serializable]
        public abstract class TaskColumn : DataColumn
        {
        }

        [Serializable]
        public abstract class TaskDateColumn : TaskColumn
        {
        }

        [Serializable]
        public class TaskStartDateColumn : TaskDateColumn
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.TaskStartDate; } }
        }

        [Serializable]
        public class TaskDueDateColumn : TaskDateColumn
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.TaskDueDate; } }
        }

        [Serializable]
        public class TaskResourceColumn : TaskColumn
        {
            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.TaskResource; } }
        }

        [Serializable]
        public class Level : DataColumn
        {
            public bool SkipEmptyCells { get; set; }

            [JsonConverter(typeof(StringEnumConverter))]
            public override ImportColumnType Type { get { return ImportColumnType.Topic; } }

            /// <summary>
            /// Data columns attached to this level; the list starts empty rather than null.
            /// </summary>
            public List<DataColumn> Data { get; set; } = new List<DataColumn>();

            /// <summary>
            /// Copies only the two flags, leaving GridIndex and Data as they are; a null argument
            /// throws NullReferenceException.
            /// </summary>
            public void CopyOptions(ImportOptions.LevelOptions levelOptions)
            {
                this.AllowDuplicates = levelOptions.AllowDuplicates;
                this.SkipEmptyCells = levelOptions.SkipEmptyCells;
            }
        }

        /// <summary>
        /// HeaderCell must stay first: as value 0 it is what GroupTypeOrDefault returns for a null
        /// group type.
        /// </summary>
        public enum TagGroupType
        {
            HeaderCell,
            SheetName,
            General,
            CustomGroup
        }
    }
}
