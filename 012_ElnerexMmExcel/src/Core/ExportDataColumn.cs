using System.Collections.Generic;

namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// One column of the export: its kind, its id among the columns of that kind (a level, a group
    /// id, a property id or an item index) and the topics it shows, by grid row.
    /// </summary>
    internal class ExportDataColumn
    {
        internal ExportDataColumn(ExportDataColumns parent, ExportColumnType type, string id)
        {
            Parent = parent;
            Type = type;
            Id = id ?? string.Empty;
        }

        internal ExportDataColumns Parent { get; }

        internal ExportColumnType Type { get; }

        internal string Id { get; }

        /// <summary>
        /// The grid column; set when the columns are sorted.
        /// </summary>
        internal int ColumnIndex { get; set; }

        internal IDictionary<int, List<ExportTopicsTree.Node>> NodesByRows { get; } = new SortedDictionary<int, List<ExportTopicsTree.Node>>();

        /// <summary>
        /// A column of a kind that has no id: there is at most one of it.
        /// </summary>
        internal bool SingleInstance => IsSingleInstance(Type);

        internal void AddNode(int row, ExportTopicsTree.Node node)
        {
            List<ExportTopicsTree.Node> nodes;
            if (!NodesByRows.TryGetValue(row, out nodes))
            {
                nodes = new List<ExportTopicsTree.Node>();
                NodesByRows.Add(row, nodes);
            }
            nodes.Add(node);
        }

        /// <summary>
        /// The kind a column belongs with: a resource's load and cost go with the resource, a
        /// dependency's direction and type with the dependency, a relationship's type and label
        /// with the relationship, and each part of a comment with the comments.
        /// </summary>
        internal static ExportColumnType GetBaseColumnType(ExportColumnType type)
        {
            switch (type)
            {
                case ExportColumnType.TaskResourceLoad:
                case ExportColumnType.TaskResourceCost:
                    return ExportColumnType.TaskResource;
                case ExportColumnType.TaskDependencyDirection:
                case ExportColumnType.TaskDependencyType:
                    return ExportColumnType.TaskDependency;
                case ExportColumnType.RelationshipType:
                case ExportColumnType.RelationshipLabel:
                    return ExportColumnType.Relationship;
                case ExportColumnType.CommentAuthor:
                case ExportColumnType.CommentEmail:
                case ExportColumnType.CommentDateTime:
                case ExportColumnType.CommentText:
                    return ExportColumnType.Comments;
                default:
                    return type;
            }
        }

        private static bool IsSingleInstance(ExportColumnType type)
        {
            switch (type)
            {
                case ExportColumnType.TaskPriority:
                case ExportColumnType.TaskProgress:
                case ExportColumnType.TaskMilestone:
                case ExportColumnType.TaskStartDate:
                case ExportColumnType.TaskDueDate:
                case ExportColumnType.TaskDuration:
                case ExportColumnType.TaskEffort:
                case ExportColumnType.TaskGeneralCost:
                case ExportColumnType.TaskResourcesCost:
                case ExportColumnType.TaskTotalCost:
                case ExportColumnType.Notes:
                case ExportColumnType.Comments:
                    return true;
                default:
                    return false;
            }
        }
    }
}
