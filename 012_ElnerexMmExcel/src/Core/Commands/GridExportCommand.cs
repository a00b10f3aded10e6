/*
 * Turns a map, or only its selected topics, into one grid sheet. ExecuteAsync first builds the
 * topic tree and, from it, the columns; each column collects the row numbers and nodes that have
 * data for it. It then initializes the writer, has the column views write headers and cells one
 * column at a time, and finalizes the file only if every column succeeded. Cancellation is checked
 * between steps and comes out as an exception, not as a false result.
 */
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Core.ExportViews;

namespace Elnerex.MmExcel.Core.Commands
{
    /// <summary>
    /// Exports a map to a grid: one row per topic (parents before their subtopics), one column per
    /// topic level and one per kind of data the topics hold, written by the column views.
    /// </summary>
    internal class GridExportCommand
    {
        private readonly IMapReader m_reader;
        private readonly IGridWriter m_writer;
        private readonly ExportSettings m_settings;
        private readonly bool m_selectedTopicsOnly;

        /// <param name="selectedTopicsOnly">Export the selected topics (with their subtopics) instead of the whole map.</param>
        internal GridExportCommand(IMapReader reader, IGridWriter writer, ExportSettings settings, bool selectedTopicsOnly)
        {
            m_reader = reader;
            m_writer = writer;
            m_settings = settings;
            m_selectedTopicsOnly = selectedTopicsOnly;
        }

        internal ILogger Logger { get; set; }

        /// <summary>
        /// False when a cell could not be written or the file not saved.
        /// </summary>
        internal async Task<bool> ExecuteAsync(CancellationToken cancellationToken)
        {
            ExportTopicsTree tree = m_selectedTopicsOnly
                ? ExportTopicsTree.BuildFromTopics(m_reader.SelectedTopics, m_settings)
                : ExportTopicsTree.Build(m_reader, m_settings);
            ExportDataColumns columns = BuildColumns(tree);
            // Checked before anything is handed to the writer.
            cancellationToken.ThrowIfCancellationRequested();

            // The sheet takes the map's name without its extension, or an empty name when that is
            // null; with no Header settings, no header row is built.
            m_writer.Initialize(Path.GetFileNameWithoutExtension(m_reader.Name ?? string.Empty), m_settings.Header?.Build == true);
            bool ok = true;
            foreach (DataColumnView view in DataColumnViewFactory.CreateViews(columns, m_reader, m_writer, Logger, m_settings))
            {
                // Render runs only if RenderHeader succeeded, and the first failing column ends
                // the loop, so the later columns are not written.
                ok = view.RenderHeader() && view.Render();
                if (!ok)
                {
                    Logger?.LogError("Failed to write the column \"" + view.Title + "\".");
                    break;
                }
                // A cancel between columns throws OperationCanceledException instead of returning
                // false.
                cancellationToken.ThrowIfCancellationRequested();
            }
            // FinalizeAsync is awaited only when every column was written; a failure returns false
            // without finalizing.
            return ok && await m_writer.FinalizeAsync(cancellationToken);
        }

        /// <summary>
        /// The topic columns come first, one per level from 0, so that a level's column index is its
        /// level; the data columns follow in the order their data is met.
        /// </summary>
        internal ExportDataColumns BuildColumns(ExportTopicsTree tree)
        {
            var columns = new ExportDataColumns();
            // The tree is listed once, so a node's position in this list is its row number in
            // every column.
            var nodes = tree.Nodes.ToList();
            // An empty tree gives min 0 and max -1, so no level column is requested.
            int minLevel = nodes.Any() ? nodes.Min(n => n.Data.Level) : 0;
            int maxLevel = nodes.Any() ? nodes.Max(n => n.Data.Level) : -1;
            for (int level = minLevel; level <= maxLevel; ++level)
            {
                // Ids count from the shallowest level: topics at levels 2 to 4 get topic columns
                // "0", "1" and "2", and a level-3 topic goes to "1".
                columns.GetColumn(ExportColumnType.Topic, (level - minLevel).ToString(CultureInfo.InvariantCulture));
            }

            for (int row = 0; row < nodes.Count; ++row)
            {
                ExportTopicsTree.Node node = nodes[row];
                var data = node.Data;
                columns.GetColumn(ExportColumnType.Topic, (data.Level - minLevel).ToString(CultureInfo.InvariantCulture)).AddNode(row, node);

                // Distinct keeps a topic with two icons of one group from being added twice to
                // that group's column; tags and properties work the same way.
                data.Icons.Select(i => i.GroupId).Distinct().ForEach(id => columns.GetColumn(ExportColumnType.Icon, id).AddNode(row, node));
                data.Tags.Select(t => t.GroupId).Distinct().ForEach(id => columns.GetColumn(ExportColumnType.Tag, id).AddNode(row, node));
                data.Properties.Select(DataUtils.GetPropertyGroupId).Distinct().ForEach(id => columns.GetColumn(ExportColumnType.Property, id).AddNode(row, node));

                var task = data.Task;
                if (task != null)
                {
                    AddIf(columns, task.Priority != null, ExportColumnType.TaskPriority, row, node);
                    AddIf(columns, task.Progress != null, ExportColumnType.TaskProgress, row, node);
                    AddIf(columns, task.Milestone != null, ExportColumnType.TaskMilestone, row, node);
                    AddIf(columns, task.StartDate != null, ExportColumnType.TaskStartDate, row, node);
                    AddIf(columns, task.DueDate != null, ExportColumnType.TaskDueDate, row, node);
                    AddIf(columns, task.DurationUnit != null, ExportColumnType.TaskDuration, row, node);
                    AddIf(columns, task.EffortUnit != null, ExportColumnType.TaskEffort, row, node);
                    AddIf(columns, task.GeneralCost != null, ExportColumnType.TaskGeneralCost, row, node);
                    AddIf(columns, task.ResourcesCost != null, ExportColumnType.TaskResourcesCost, row, node);
                    AddIf(columns, task.TotalCost != null, ExportColumnType.TaskTotalCost, row, node);
                    // A topic with three resources adds its row to resource and load columns "0",
                    // "1" and "2", so the number of such columns equals the largest resource count
                    // of any topic.
                    AddIndexed(columns, task.Resources.Count, row, node, ExportColumnType.TaskResource, ExportColumnType.TaskResourceLoad);
                    // Resource cost columns appear only when the map shows task costs.
                    if (m_reader.TasksCostsVisible)
                    {
                        AddIndexed(columns, task.Resources.Count, row, node, ExportColumnType.TaskResourceCost);
                    }
                    AddIndexed(columns, task.Dependencies.Count, row, node,
                        ExportColumnType.TaskDependency, ExportColumnType.TaskDependencyDirection, ExportColumnType.TaskDependencyType);
                }

                AddIndexed(columns, data.Relationships.Count, row, node,
                    ExportColumnType.Relationship, ExportColumnType.RelationshipType, ExportColumnType.RelationshipLabel);
                AddIf(columns, data.Notes.Any(), ExportColumnType.Notes, row, node);
                AddIndexed(columns, data.Hyperlinks.Count, row, node, ExportColumnType.Hyperlink);
                // Comments need both the setting and at least one comment. The expanded style
                // gives four columns per comment index; any other style, or null Comments
                // settings, gives one shared Comments column.
                if (m_settings.IsCommentsRequied && data.Comments.Any())
                {
                    if (m_settings.Comments?.Style == CommentsStyle.Expanded)
                    {
                        AddIndexed(columns, data.Comments.Count, row, node, ExportColumnType.CommentAuthor,
                            ExportColumnType.CommentEmail, ExportColumnType.CommentDateTime, ExportColumnType.CommentText);
                    }
                    else
                    {
                        columns.GetColumn(ExportColumnType.Comments).AddNode(row, node);
                    }
                }
            }
            return columns;
        }

        private static void AddIf(ExportDataColumns columns, bool hasData, ExportColumnType type, int row, ExportTopicsTree.Node node)
        {
            if (hasData)
            {
                columns.GetColumn(type).AddNode(row, node);
            }
        }

        /// <summary>
        /// One column of each type per item index: the n-th resource, dependency, link, ... of the
        /// topics goes to the columns with id n.
        /// </summary>
        private static void AddIndexed(ExportDataColumns columns, int count, int row, ExportTopicsTree.Node node, params ExportColumnType[] types)
        {
            // A count of zero adds nothing. For each index the types are requested in the given
            // order, so two types with a count of 2 go type1 "0", type2 "0", type1 "1", type2 "1".
            for (int index = 0; index < count; ++index)
            {
                foreach (var type in types)
                {
                    columns.GetColumn(type, index.ToString(CultureInfo.InvariantCulture)).AddNode(row, node);
                }
            }
        }
    }
}
