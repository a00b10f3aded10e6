using System;

namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// The kinds of import columns, in the order the column type menu lists them. Saved by name in
    /// presets.
    /// </summary>
    public enum ImportColumnType
    {
        Topic,
        Property,
        Note,
        TaskStartDate,
        TaskDueDate,
        Link,
        Tag,
        TaskResource
    }

    /// <summary>
    /// Vertical: each row of the grid is a record and its columns are the fields; Horizontal: the
    /// other way round.
    /// </summary>
    public enum GridOrientation
    {
        Vertical,
        Horizontal
    }

    /// <summary>
    /// The file, sheet and range an import reads.
    /// </summary>
    [Serializable]
    public class ImportSource
    {
        public string SourcePath { get; set; } = string.Empty;
        public string SourcePlaceId { get; set; } = string.Empty;
        public string SourceName { get; set; } = string.Empty;
        public int SheetIndex { get; set; }
        public SourceRange Range { get; set; } = new SourceRange();

        /// <summary>
        /// A range such as "A1:D20"; empty for the whole sheet.
        /// </summary>
        [Serializable]
        public class SourceRange
        {
            public string Range { get; set; } = string.Empty;
        }
    }

    /// <summary>
    /// A cell of the grid, by its zero-based row and column.
    /// </summary>
    internal struct GridCellIndex : IEquatable<GridCellIndex>
    {
        internal GridCellIndex(int row, int column)
        {
            Row = row;
            Column = column;
        }

        internal int Row { get; }
        internal int Column { get; }

        public bool Equals(GridCellIndex other) => Row == other.Row && Column == other.Column;
        public override bool Equals(object obj) => obj is GridCellIndex other && Equals(other);
        public override int GetHashCode() => HashCode.Combine(Row, Column);
        public static bool operator ==(GridCellIndex a, GridCellIndex b) => a.Equals(b);
        public static bool operator !=(GridCellIndex a, GridCellIndex b) => !a.Equals(b);
    }

    internal enum BusinessVariations
    {
        None,
        Error
    }

    /// <summary>
    /// The business type that marks imported topics, and its variation for topics whose import
    /// failed.
    /// </summary>
    internal static class ImportBusinessTypeManager
    {
        internal const string BusinessTopicUri = "http://schemas.elnerex.com/MindManager/MmExcel/2020/ImportTopic";
        internal const string BusinessTopicErrorStateUri = "http://schemas.elnerex.com/MindManager/MmExcel/2020/ImportTopic/Error";
    }

    interface IExcelBusinessTopic : IBusinessTopic
    {
        /// <summary>
        /// True when the topic has the import business type.
        /// </summary>
        bool BusinessType { get; }

        /// <summary>
        /// True when the topic has a business type other than the import one.
        /// </summary>
        bool HasOtherBusinessType { get; }
    }
}
