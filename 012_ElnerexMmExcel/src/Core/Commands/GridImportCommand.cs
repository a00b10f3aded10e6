/*
 * Reads a grid into an in-memory tree of topic nodes, then writes that tree under a parent topic
 * in one map transaction. BuildTree walks the records inside the bounds from GetBounds. For each
 * record, every layout level gives a node whose text is the level's cell and whose data ReadColumn
 * fills by column kind; equal nodes under the same parent are merged. Row and Column turn a
 * (record, field) pair into a grid row and column by orientation, and every cell read goes through
 * them. Execute builds the whole tree first, checks for cancellation, then WriteNode writes it
 * depth-first.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.IO.Grid.Excel;
using Elnerex.MmExcel.Core.ImportViews;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.Commands
{
    /// <summary>
    /// Imports a grid into a map: each record (a row, or a column for horizontal layouts) gives a
    /// path of topics, one per layout level, with the data of the level's columns; records that
    /// give the same topic (same text and data under the same parent) share it, unless the level
    /// allows duplicates. The topics are added under the parent topic in one transaction.
    /// </summary>
    internal class GridImportCommand
    {
        /// <summary>
        /// The map is written only inside Execute's transaction; the grid and settings are read on
        /// every cell access.
        /// </summary>
        private readonly IMapWriter m_map;
        private readonly IGridReader m_grid;
        private readonly ImportSettings m_settings;

        internal GridImportCommand(IMapWriter map, IGridReader grid, ImportSettings settings)
        {
            m_map = map;
            m_grid = grid;
            m_settings = settings;
        }

        /// <summary>
        /// Optional; when null, a view that fails to render goes unlogged and the import carries
        /// on.
        /// </summary>
        internal ILogger Logger { get; set; }

        /// <summary>
        /// The topic the imported topics go under; the map's central topic when not set.
        /// </summary>
        internal ITopicWriter ParentTopic { get; set; }

        internal bool Execute(CancellationToken cancellationToken)
        {
            // The grid is read before the transaction is created, so a cancellation requested
            // while reading is noticed at the next line, before the map changes.
            ImportTopicsTree tree = BuildTree();
            cancellationToken.ThrowIfCancellationRequested();

            // Set by the DoWork handler below, then combined with the result of Start.
            bool ok = false;
            using (ITransaction transaction = m_map.CreateTransaction(Resources.ImportTransactionName))
            {
                transaction.DoWork += writer =>
                {
                    // Without a ParentTopic, the visible central topic is taken from the writer,
                    // when the writer is also an IMapReader.
                    ITopicWriter parent = ParentTopic ?? ((writer as IMapReader)?.VisibleCentralTopic as ITopicWriter);
                    // All stops at the first main node that fails, so its later siblings are not
                    // written.
                    ok = tree.Root.SubNodes.All(node => WriteNode(node, parent, cancellationToken));
                };
                // Start is called before ok is read, so a value the handler sets during Start
                // counts; the result is true only when both succeeded.
                ok = transaction.Start() && ok;
            }
            return ok;
        }

        /// <summary>
        /// The records and fields of the grid that the import reads: the source range (the whole
        /// sheet when none), records after the header only.
        /// </summary>
        internal void GetBounds(out int firstRecord, out int lastRecord, out int firstField, out int lastField)
        {
            // These zero-based defaults cover the whole sheet.
            int top = 0, left = 0, bottom = m_grid.RowsCount - 1, right = m_grid.ColumnsCount - 1;
            if (!m_settings.SourceWholeRange)
            {
                // Only bottom and right are clamped, so a range that runs past the sheet stops at
                // its last row or column; a range to row 500 on a 120-row sheet gives bottom 119.
                ExcelUtils.RangeIndices(m_settings.SourceRange, out top, out left, out bottom, out right);
                bottom = Math.Min(bottom, m_grid.RowsCount - 1);
                right = Math.Min(right, m_grid.ColumnsCount - 1);
            }
            bool vertical = m_settings.Layout.Orientation == GridOrientation.Vertical;
            // The header index counts records: rows when vertical, columns when horizontal.
            // Records start after it; with top 3 and header 5, the first record is 6.
            firstRecord = Math.Max(vertical ? top : left, m_settings.HeaderGridIndex + 1);
            lastRecord = vertical ? bottom : right;
            // Fields run across the other axis.
            firstField = vertical ? left : top;
            lastField = vertical ? right : bottom;
        }

        internal ImportTopicsTree BuildTree()
        {
            var tree = new ImportTopicsTree();
            int firstRecord, lastRecord, firstField, lastField;
            GetBounds(out firstRecord, out lastRecord, out firstField, out lastField);
            var levels = m_settings.Layout.Levels;
            for (int record = firstRecord; record <= lastRecord; ++record)
            {
                // Each record starts a new path at the root and goes one node deeper per level
                // that is not skipped.
                ImportTopicsTree.Node parent = tree.Root;
                for (int levelIndex = 0; levelIndex < levels.Count; ++levelIndex)
                {
                    ImportLayout.Level level = levels[levelIndex];
                    string text = CellText(record, level.GridIndex);
                    // A skipped level does not move parent, so the next level's node goes under
                    // the previous level's node. If level 1 is skipped, level 2 lands under level
                    // 0.
                    if (string.IsNullOrEmpty(text) && level.SkipEmptyCells)
                    {
                        continue;
                    }
                    var node = new ImportTopicsTree.Node { Parent = parent };
                    // Level is the index in the layout, not the depth in the tree, since skipped
                    // levels leave gaps.
                    node.Data = new TopicData(string.Empty) { Text = text ?? string.Empty, Level = levelIndex };
                    // Cells gathers every cell the node was read from: the level's cell first,
                    // then one per data column through ReadColumn.
                    node.Cells.Add(Cell(record, level.GridIndex));
                    // ReadColumn writes into node.Data, so the data must exist first.
                    level.Data.ForEach(column => ReadColumn(node, column, record));

                    // The match is tried after the data columns are read, so two records with the
                    // same text but different column values stay separate siblings. Only siblings
                    // under the same parent are compared.
                    ImportTopicsTree.Node same = level.AllowDuplicates ? null : parent.SubNodes.FirstOrDefault(n => n.EqualsData(node.Data));
                    if (same != null)
                    {
                        // The merged node keeps the first record's data and gains the later
                        // record's cells; the path goes on under the existing node.
                        same.Cells.AddRange(node.Cells);
                        node = same;
                    }
                    else
                    {
                        parent.SubNodes.Add(node);
                    }
                    parent = node;
                }
            }
            return tree;
        }

        private bool WriteNode(ImportTopicsTree.Node node, ITopicWriter parent, CancellationToken cancellationToken)
        {
            // Checked once per node, so a cancellation stops the write between topics and surfaces
            // through the transaction's handler.
            cancellationToken.ThrowIfCancellationRequested();
            using (ITopicWriter topic = parent.CreateSubTopic(node.Data.Text))
            {
                // A topic that cannot be created fails the import and leaves this node's subtree
                // unwritten.
                if (topic == null)
                {
                    return false;
                }
                // Render is called before res is read, so every view renders even after one has
                // failed.
                bool ok = TopicViewFactory.CreateViews(node, topic, m_settings).Aggregate(true, (res, view) => view.Render() && res);
                if (!ok)
                {
                    // A view failure is only logged; it does not change this method's result.
                    Logger?.LogError("Failed to import the data of the topic \"" + node.Data.Text + "\". " + LoggerConsts.NonCritical);
                }
                // The result depends only on the subtopics, and the topic is disposed after its
                // whole subtree is written.
                return node.SubNodes.All(sub => WriteNode(sub, topic, cancellationToken));
            }
        }

        private void ReadColumn(ImportTopicsTree.Node node, ImportLayout.DataColumn column, int record)
        {
            TopicData data = node.Data;
            int field = column.GridIndex;
            string text = CellText(record, field);
            switch (column)
            {
                case ImportLayout.PropertyColumn propertyColumn:
                    // Every property column gives a property, with no value for an empty cell, so
                    // that the n-th property is the n-th property column's (see PropertyView).
                    data.Properties.Add(ReadProperty(propertyColumn, record, field));
                    break;
                case ImportLayout.NoteColumn _:
                    // An empty note cell adds no note.
                    if (!string.IsNullOrEmpty(text))
                    {
                        data.Notes.Add(new TopicData.NoteInfo { IsHTML = false, FormattedText = text, PlainText = text });
                    }
                    break;
                case ImportLayout.TaskStartDateColumn _:
                case ImportLayout.TaskDueDateColumn _:
                    // Typed date cells give their value, and text cells are parsed; text that does
                    // not parse adds nothing.
                    DateTime? date = CellDate(record, field);
                    if (date.HasValue)
                    {
                        // The task is created on first need and shared by the date and resource
                        // columns of the same node.
                        var task = data.Task ?? (data.Task = new TopicData.TaskInfo());
                        if (column is ImportLayout.TaskStartDateColumn)
                            task.StartDate = date;
                        else
                            task.DueDate = date;
                    }
                    break;
                case ImportLayout.TaskResourceColumn _:
                    // Duplicates are dropped within one cell only; two resource columns can still
                    // add the same name twice.
                    var resources = SplitList(text).Select(name => new TopicData.Resource { Name = name }).ToList();
                    if (resources.Any())
                    {
                        (data.Task ?? (data.Task = new TopicData.TaskInfo())).Resources.AddRange(resources);
                    }
                    break;
                case ImportLayout.HyperlinkColumn _:
                    // A cell's own hyperlink wins over its text. The displayed text becomes the
                    // link's name.
                    string url = m_grid.HasCellHyperlinkValue(Row(record, field), Column(record, field))
                        ? m_grid.GetCellHyperlinkValue(Row(record, field), Column(record, field))
                        : text;
                    if (!string.IsNullOrWhiteSpace(url))
                    {
                        data.Hyperlinks.Add(new TopicData.Hyperlink { Name = text, Address = url, Url = url });
                    }
                    break;
                case ImportLayout.TagColumn tagColumn:
                    string groupName = GetTagGroupName(tagColumn);
                    // An empty cell gives no tags.
                    data.Tags.AddRange(SplitList(text).Select(name => new ImportTopicsTree.TagWithGroupName { Name = name, GroupName = groupName }));
                    break;
            }
            // Every data column's cell is recorded, including columns that added nothing to the
            // data.
            node.Cells.Add(Cell(record, field));
        }

        /// <summary>
        /// The group of a tag column's tags: the column's header, the sheet's name, the map's
        /// general group (empty name) or the named group.
        /// </summary>
        private string GetTagGroupName(ImportLayout.TagColumn column)
        {
            // Any other group type gives the empty name.
            switch (column.GroupTypeOrDefault)
            {
                case ImportLayout.TagGroupType.HeaderCell:
                    return HeaderText(column.GridIndex);
                case ImportLayout.TagGroupType.SheetName:
                    return m_grid.Name ?? string.Empty;
                case ImportLayout.TagGroupType.CustomGroup:
                    return column.GroupName ?? string.Empty;
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// A property named by the column's header cell. Its format is the column's, or for Custom
        /// the one the cell's value has.
        /// </summary>
        private TopicData.Property ReadProperty(ImportLayout.PropertyColumn column, int record, int field)
        {
            int row = Row(record, field), col = Column(record, field);
            var property = new TopicData.Property { Name = HeaderText(field), Format = column.Format };
            GridValueType type = m_grid.GetCellValueType(row, col);
            // An empty or untyped cell still gives a named property with no value, and Custom
            // falls back to Text.
            if (type == GridValueType.Null || type == GridValueType.Unknown || string.IsNullOrEmpty(m_grid.GetCellValeAsString(row, col)))
            {
                if (property.Format == PropertyFormat.Custom)
                    property.Format = PropertyFormat.Text;
                return property;
            }
            if (property.Format == PropertyFormat.Custom)
            {
                // Custom takes the kind of the cell's value from FormatOf.
                property.Format = FormatOf(type);
            }
            property.DisplayValue = m_grid.GetCellValeAsString(row, col);
            switch (property.Format)
            {
                case PropertyFormat.Integer:
                    // A real value under Integer format is rounded with Math.Round's default
                    // banker's rounding: 2.5 gives 2, and 3.5 gives 4.
                    property.Value = type == GridValueType.Integer ? m_grid.GetCellIntegerValue(row, col) : (int)Math.Round(m_grid.GetCellRealValue(row, col));
                    break;
                case PropertyFormat.Decimal:
                    property.Value = m_grid.GetCellRealValue(row, col);
                    break;
                case PropertyFormat.Percentage:
                    int? decimals;
                    // When the cell reports no decimal places, the default count is used.
                    property.Value = m_grid.GetCellPercentageValue(row, col, out decimals);
                    property.FormattingOptions = new TopicData.Property.PercentageFormattingOptions
                    {
                        DecimalPlaces = decimals ?? TopicData.Property.PercentageFormattingOptions.DefaultDecimalPlaces
                    };
                    break;
                case PropertyFormat.Currency:
                    CurrencyFormat format;
                    property.Value = m_grid.GetCellCurrencyValue(row, col, out format);
                    // Without a cell currency format, the formatting options come from a new
                    // CurrencyFormat.
                    format = format ?? new CurrencyFormat();
                    property.FormattingOptions = new TopicData.Property.CurrencyFormattingOptions
                    {
                        CurrencySymbol = format.Symbol,
                        DecimalPlaces = format.DecimalPaces,
                        PositiveRepresentation = format.PositiveRepresentation,
                        NegativeRepresentation = format.NegativeRepresentation
                    };
                    break;
                case PropertyFormat.Boolean:
                    // A non-boolean cell under Boolean format keeps its text as the value.
                    property.Value = type == GridValueType.Bool ? m_grid.GetCellBooleanValue(row, col) : (object)property.DisplayValue;
                    break;
                case PropertyFormat.Date:
                case PropertyFormat.Time:
                case PropertyFormat.DateAndTime:
                    // A date that cannot be read keeps the displayed text as the value.
                    property.Value = CellDate(record, field) ?? (object)property.DisplayValue;
                    break;
                default:
                    property.Value = property.DisplayValue;
                    break;
            }
            return property;
        }

        /// <summary>
        /// Cell kinds not listed, such as text, map to Text.
        /// </summary>
        private static PropertyFormat FormatOf(GridValueType type)
        {
            switch (type)
            {
                case GridValueType.Integer: return PropertyFormat.Integer;
                case GridValueType.Real: return PropertyFormat.Decimal;
                case GridValueType.Currency: return PropertyFormat.Currency;
                case GridValueType.Percentage: return PropertyFormat.Percentage;
                case GridValueType.Bool: return PropertyFormat.Boolean;
                case GridValueType.DateTime: return PropertyFormat.DateAndTime;
                case GridValueType.Date: return PropertyFormat.Date;
                case GridValueType.Time: return PropertyFormat.Time;
                default: return PropertyFormat.Text;
            }
        }

        private DateTime? CellDate(int record, int field)
        {
            int row = Row(record, field), col = Column(record, field);
            switch (m_grid.GetCellValueType(row, col))
            {
                case GridValueType.DateTime:
                case GridValueType.Date:
                case GridValueType.Time:
                    return m_grid.GetCellDateTimeValue(row, col);
                default:
                    DateTime value;
                    // Text is parsed in the current culture, so the same text can parse
                    // differently on another machine.
                    return DateTime.TryParse(m_grid.GetCellValeAsString(row, col), CultureInfo.CurrentCulture, DateTimeStyles.None, out value)
                        ? value : (DateTime?)null;
            }
        }

        /// <summary>
        /// The items of a list cell, e.g. "a, b; c" gives a, b and c.
        /// </summary>
        private static IEnumerable<string> SplitList(string text)
        {
            // Separators are commas, semicolons and newlines. Items are trimmed, empty ones are
            // dropped, and repeats are removed case-sensitively, so "a, A; a" gives a and A.
            return (text ?? string.Empty).Split(new[] { ',', ';', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(s => s.Trim()).Where(s => s.Length > 0).Distinct();
        }

        internal string HeaderText(int field)
        {
            // The header index is a record index, so in a horizontal layout the header is a
            // column.
            return CellText(m_settings.HeaderGridIndex, field);
        }

        private string CellText(int record, int field)
        {
            int row = Row(record, field), col = Column(record, field);
            // Indices outside the grid, such as a header index below zero, read as empty text.
            if (row < 0 || col < 0 || row >= m_grid.RowsCount || col >= m_grid.ColumnsCount)
            {
                return string.Empty;
            }
            return (m_grid.GetCellValeAsString(row, col) ?? string.Empty).Trim();
        }

        /// <summary>
        /// Vertical layouts read records as rows and fields as columns; horizontal layouts swap
        /// them, so record 4 with field 2 is row 2, column 4.
        /// </summary>
        private int Row(int record, int field) => m_settings.Layout.Orientation == GridOrientation.Vertical ? record : field;

        private int Column(int record, int field) => m_settings.Layout.Orientation == GridOrientation.Vertical ? field : record;

        private GridCellIndex Cell(int record, int field) => new GridCellIndex(Row(record, field), Column(record, field));
    }
}
