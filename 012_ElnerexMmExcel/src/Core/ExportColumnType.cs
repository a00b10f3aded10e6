namespace Elnerex.MmExcel
{
    /// <summary>
    /// The kind of an export column. With no user-defined order, columns of different groups are
    /// ordered by group, and columns that share a base type by this order.
    /// </summary>
    public enum ExportColumnType
    {
        Topic,
        Icon,
        Tag,
        Property,
        TaskPriority,
        TaskProgress,
        TaskMilestone,
        TaskResource,
        TaskResourceLoad,
        TaskResourceCost,
        TaskStartDate,
        TaskDueDate,
        TaskDuration,
        TaskEffort,
        TaskDependency,
        TaskDependencyDirection,
        TaskDependencyType,
        TaskGeneralCost,
        TaskResourcesCost,
        TaskTotalCost,
        Relationship,
        RelationshipType,
        RelationshipLabel,
        Notes,
        Hyperlink,
        Comments,
        CommentAuthor,
        CommentEmail,
        CommentDateTime,
        CommentText
    }

    /// <summary>
    /// Column groups of the default column order, first to last.
    /// </summary>
    public enum ExportGroups
    {
        Topics,
        Icons,
        Tags,
        Properties,
        TaskInfo,
        MapElements
    }

    internal static class ExportDataGroup
    {
        /// <summary>
        /// The group a base column type belongs to.
        /// </summary>
        internal static ExportGroups GetColumnGroup(ExportColumnType baseType)
        {
            switch (baseType)
            {
                case ExportColumnType.Topic:
                    return ExportGroups.Topics;
                case ExportColumnType.Icon:
                    return ExportGroups.Icons;
                case ExportColumnType.Tag:
                    return ExportGroups.Tags;
                case ExportColumnType.Property:
                    return ExportGroups.Properties;
                case ExportColumnType.Relationship:
                case ExportColumnType.Notes:
                case ExportColumnType.Hyperlink:
                case ExportColumnType.Comments:
                    return ExportGroups.MapElements;
                default:
                    return ExportGroups.TaskInfo;
            }
        }
    }
}
