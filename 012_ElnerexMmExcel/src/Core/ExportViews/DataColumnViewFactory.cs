/*
 * Builds one export view per data column, drops the views with no content, orders the rest by the
 * configured column sorting, and then reorders the caller's column list to match. CreateViews
 * drives the process and Create maps each column type to its view class. Each view gets its logger
 * and title as soon as it is built. CreateViews changes the passed-in columns collection as a side
 * effect, and callers get back the sorted views.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using Elnerex.AddInLibrary.Extensions;

namespace Elnerex.MmExcel.Core.ExportViews
{
    internal static class DataColumnViewFactory
    {
        /// <summary>
        /// Returns the non-empty views in sorted order and also sorts columns in place, so after
        /// the call both sequences share the same order for the columns that kept a view.
        /// </summary>
        internal static IEnumerable<DataColumnView> CreateViews(
            ExportDataColumns columns, IMapReader reader, IGridWriter writer, ILogger logger, ExportSettings settings)
        {
            // Create runs for every column before the filter, so BuildTitle is called even for
            // views that are dropped afterwards. ToList fixes the result so the sort and the index
            // lookups below all work on one list.
            var views = columns.Select(c => Create(c, reader, writer, logger, settings))
                .Where(v => !v.ContentEmpty)
                .ToList();
            
            // When sorting is not required, the sorter gets an empty order list instead of the
            // settings' list.
            var sorting = settings.IsColumnsSortingRequied
                ? settings.ColumnsSorting.Order
                : new List<ExportSettings.ColumnSortingInfo>();
            // DataColumnSorter is given the order list through its Order property before List.Sort
            // uses it as the comparer.
            var comparer = new DataColumnSorter {Order = sorting};
            views.Sort(comparer);
            
            // Each column's position comes from where its view ended up. For example, views sorted
            // as [B, A] with columns [A, B, C], where C was dropped as empty, gives A=1, B=0, C=2,
            // so columns become [B, A, C].
            columns.Sort((c1, c2) =>
            {
                // The match is by reference, so a view's Column must be the very same instance
                // held in columns, not an equal copy.
                int index1 = views.FindIndex(v => ReferenceEquals(v.Column, c1));
                int index2 = views.FindIndex(v => ReferenceEquals(v.Column, c2));
                
                // A column without a view gets views.Count, which places every dropped column
                // after all the kept ones.
                if(index1 < 0)
                    index1 = views.Count;
                if(index2 < 0)
                    index2 = views.Count;

                return index1 - index2;
            });
            
            return views;
        }

        /// <summary>
        /// Maps the column's Type to its view class. For an unlisted type, res stays null and null
        /// is returned.
        /// </summary>
        private static DataColumnView Create(ExportDataColumn column, IMapReader reader, IGridWriter writer, ILogger logger, ExportSettings settings)
        {
            DataColumnView res = null;
            switch(column.Type)
            {
                case ExportColumnType.Topic:
                    res = new TopicColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskPriority:
                    res = new TaskPriorityColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskProgress:
                    res = new TaskProgressColumnView(column, reader, writer, settings);
                    break;
                // Start and due dates share one view class, and the DateType argument picks which
                // date it shows. Duration and effort below are handled the same way.
                case ExportColumnType.TaskStartDate:
                case ExportColumnType.TaskDueDate:
                    res = new TaskDateColumnView(column, reader, writer, settings,
                        column.Type == ExportColumnType.TaskStartDate ? TaskDateColumnView.DateType.StartDate : TaskDateColumnView.DateType.DueDate);
                    break;
                case ExportColumnType.TaskDuration:
                case ExportColumnType.TaskEffort:
                    res = new TaskDurationColumnView(column, reader, writer, settings,
                        column.Type == ExportColumnType.TaskDuration
                            ? TaskDurationColumnView.DateType.Duration
                            : TaskDurationColumnView.DateType.Effort);
                    break;
                case ExportColumnType.TaskMilestone:
                    res = new TaskMilestoneColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskResource:
                    res = new TaskResourceColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskResourceLoad:
                    res = new TaskResourceLoadColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskResourceCost:
                    res = new TaskResourceCostColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskDependency:
                    res = new TaskDependencyColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskDependencyDirection:
                    res = new TaskDependencyDirectionColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskDependencyType:
                    res = new TaskDependencyTypeColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskGeneralCost:
                    res = new TaskGeneralCostColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskResourcesCost:
                    res = new TaskResourcesCostColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.TaskTotalCost:
                    res = new TaskTotalCostColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Property:
                    res = new PropertyColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Tag:
                    res = new TagColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Icon:
                    res = new IconColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Hyperlink:
                    res = new HyperlinkColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Relationship:
                    res = new RelationshipColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.RelationshipType:
                    res = new RelationshipTypeColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.RelationshipLabel:
                    res = new RelationshipLabelColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Notes:
                    res = new NotesColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.Comments:
                    res = new CommentsColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.CommentAuthor:
                    res = new CommentAuthorColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.CommentEmail:
                    res = new CommentEmailColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.CommentDateTime:
                    res = new CommentDateTimeColumnView(column, reader, writer, settings);
                    break;
                case ExportColumnType.CommentText:
                    res = new CommentTextColumnView(column, reader, writer, settings);
                    break;
                default:
                    break;
            }
            // Logger and Title are set only after construction, so BuildTitle runs on a fully
            // built view.
            if(res != null)
            {
                res.Logger = logger;
                res.Title = res.BuildTitle();
            }

            return res;
        }
    }
}
