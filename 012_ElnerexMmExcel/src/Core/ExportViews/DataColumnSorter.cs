/*
 * Orders export columns for the sheet by reducing a column, a view or a sort record to one sort
 * record and ranking those with a single comparison. Topic columns come first, by numeric Id.
 * Other columns follow the user-defined Order list when it matches them. Otherwise they fall back
 * to a built-in ranking by column group, with fixed positions inside the task-info and map-element
 * groups. Ties within one base type are broken by Id or title using a natural string comparison.
 * Changing Order in the middle of a sort would make the comparisons inconsistent.
 */
using Elnerex.Shell;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Compare two objects that could be ExportDataColumn or DataColumnView
    /// </summary>
    class DataColumnSorter : IComparer, IComparer<ExportDataColumn>, IComparer<DataColumnView>, IComparer<DataColumnSortInfo>
    {
        /// <summary>
        /// Resource list that define order of columns
        /// </summary>
        public List<ExportSettings.ColumnSortingInfo> Order { get; set; } = new List<ExportSettings.ColumnSortingInfo>();

        /// <summary>
        /// IComparer interface methods
        /// </summary>
        public int Compare(object o1, object o2)
        {
            // Build returns null for any object that is not a column, view or sort record, and
            // such values then sort after all real columns.
            DataColumnSortInfo c1 = DataColumnSortInfo.Build(o1);
            DataColumnSortInfo c2 = DataColumnSortInfo.Build(o2);

            return Compare(c1, c2);
        }

        /// <summary>
        /// IComparer<ExportDataColumn> interface methods
        /// </summary>
        public int Compare(ExportDataColumn c1, ExportDataColumn c2)
        {
            // Both typed overloads convert to sort records, so every entry point ranks by the same
            // rules.
            DataColumnSortInfo dc1 = DataColumnSortInfo.Build(c1);
            DataColumnSortInfo dc2 = DataColumnSortInfo.Build(c2);

            return Compare(dc1, dc2);
        }

        /// <summary>
        /// IComparer<DataColumnView> interface methods
        /// </summary>
        public int Compare(DataColumnView v1, DataColumnView v2)
        {
            DataColumnSortInfo dc1 = DataColumnSortInfo.Build(v1);
            DataColumnSortInfo dc2 = DataColumnSortInfo.Build(v2);

            return Compare(dc1, dc2);
        }

        /// <summary>
        /// IComparer<DataColumnSortInfo> interface methods
        /// </summary>
        public int Compare(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // Only the sign of the result matters to callers, so magnitudes such as the 2 below
            // carry no meaning.
            int res = 0;
            bool c1NotNull = c1 != null;
            bool c2NotNull = c2 != null;

            if(c1NotNull && c2NotNull)
            {
                // BaseType folds a derived column type into its family, so related columns are
                // first ranked as one kind.
                var c1BaseType = c1.BaseType;
                var c2BaseType = c2.BaseType;

                bool c1IsTopic = c1BaseType == ExportColumnType.Topic;
                bool c2IsTopic = c2BaseType == ExportColumnType.Topic;
                
                // Topic ids must be integer text in invariant format, or int.Parse throws. Ids "2"
                // and "10" give -8, so topic 2 comes first.
                if (c1IsTopic && c2IsTopic)
                {
                    // both are topics, sort in them in increasing order by id
                    res = int.Parse(c1.Id, NumberStyles.Integer, CultureInfo.InvariantCulture.NumberFormat) - int.Parse(c2.Id, NumberStyles.Integer, CultureInfo.InvariantCulture.NumberFormat);
                }
                else if(c1IsTopic && !c2IsTopic)
                {
                    // topics have top priority
                    res = -1;
                }
                else if(!c1IsTopic && c2IsTopic)
                {
                    // topics have top priority
                    res = 2;
                }
                else
                {
                    // look for user defined sorting first
                    int c1SortOrder = Order.FindIndex((ExportSettings.ColumnSortingInfo o) => { return c1.Equals(o); });
                    // FindIndex gives -1 when no entry matches. A match needs equal base types,
                    // plus an equal Id for relationship, task resource and task dependency
                    // columns, so one Order entry can cover every column of any other base type.
                    int c2SortOrder = Order.FindIndex((ExportSettings.ColumnSortingInfo o) => { return c2.Equals(o); });

                    // Example: Order positions 1 and 4 give -3, so the first column is placed
                    // earlier.
                    if (c1SortOrder >= 0 && c2SortOrder >= 0)
                    {
                        // both found in user defined sorting
                        res = c1SortOrder - c2SortOrder;
                        // Zero means both columns matched the same Order entry, so the per-type
                        // tie-breaks below decide; base types not listed there keep zero.
                        if (res == 0)
                        {
                            // compare based on type
                            switch (c1BaseType)
                            {
                                case ExportColumnType.Hyperlink:
                                    res = CompareHyperlinkBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.TaskDependency:
                                    res = CompareTaskDependencyBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.Relationship:
                                    res = CompareRelationshipBaseTypedColumns(c1, c2);
                                    break;
                                // Comment-family columns are tie-broken by Id and then by exact
                                // Type.
                                case ExportColumnType.Comments:
                                    res = CompareCommentsBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.TaskResource:
                                    res = CompareTaskResourceBaseTypedColumns(c1, c2);
                                    break;
                                // Task fields, properties, tags, icons and notes are tie-broken by
                                // title.
                                case ExportColumnType.TaskPriority:
                                case ExportColumnType.TaskProgress:
                                case ExportColumnType.TaskStartDate:
                                case ExportColumnType.TaskDueDate:
                                case ExportColumnType.TaskDuration:
                                case ExportColumnType.TaskEffort:
                                case ExportColumnType.TaskMilestone:
                                case ExportColumnType.TaskGeneralCost:
                                case ExportColumnType.TaskResourcesCost:
                                case ExportColumnType.TaskTotalCost:
                                case ExportColumnType.Property:
                                case ExportColumnType.Tag:
                                case ExportColumnType.Icon:
                                case ExportColumnType.Notes:
                                    res = CompareGeneralBaseTypedColumns(c1, c2);
                                    break;
                            }
                        }
                    }
                    else if((c1SortOrder >= 0 && c2SortOrder < 0) || (c1SortOrder < 0 && c2SortOrder >= 0))
                    {
                        // one of them in user defined secondary sorting, another not
                        // sort user defined first
                        res = c1SortOrder >= 0 ? -1 : 1;
                    }
                    else
                    {
                        // use default sort
                        // cpmpare group
                        res = (int)c1BaseType - (int)c2BaseType;

                        // This base-type difference only decides whether the columns share a base
                        // type. When they differ it is replaced by the group comparison below, so
                        // the enum order of base types never sets the final position.
                        if (res == 0)
                        {
                            // compare based on type
                            switch (c1BaseType)
                            {
                                case ExportColumnType.Hyperlink:
                                    res = CompareHyperlinkBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.TaskDependency:
                                    res = CompareTaskDependencyBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.Relationship:
                                    res = CompareRelationshipBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.Comments:
                                    res = CompareCommentsBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.TaskResource:
                                    res = CompareTaskResourceBaseTypedColumns(c1, c2);
                                    break;
                                case ExportColumnType.TaskPriority:
                                case ExportColumnType.TaskProgress:
                                case ExportColumnType.TaskStartDate:
                                case ExportColumnType.TaskDueDate:
                                case ExportColumnType.TaskDuration:
                                case ExportColumnType.TaskEffort:
                                case ExportColumnType.TaskMilestone:
                                case ExportColumnType.TaskGeneralCost:
                                case ExportColumnType.TaskResourcesCost:
                                case ExportColumnType.TaskTotalCost:
                                case ExportColumnType.Property:
                                case ExportColumnType.Tag:
                                case ExportColumnType.Icon:
                                case ExportColumnType.Notes:
                                    res = CompareGeneralBaseTypedColumns(c1, c2);
                                    break;
                            }
                        }
                        else
                        {
                            // compare groups
                            ExportGroups g1 = ExportDataGroup.GetColumnGroup(c1BaseType);
                            ExportGroups g2 = ExportDataGroup.GetColumnGroup(c2BaseType);
                            // Groups rank by their enum values. Columns of different base types in
                            // the same group are then ranked within that group.
                            res = (int)g1 - (int)g2;
                            if (res == 0)
                            {
                                // compare columns within same group
                                switch (g1)
                                {
                                    // Icon, tag and property columns in one group are ranked by
                                    // title alone.
                                    case ExportGroups.Icons:
                                    case ExportGroups.Tags:
                                    case ExportGroups.Properties:
                                        res = CompareGeneralGroupColumns(c1, c2);
                                        break;
                                    case ExportGroups.TaskInfo:
                                        // Task-info columns follow the fixed position list rather
                                        // than their titles.
                                        res = CompareTaskInfoGroupColumns(c1, c2);
                                        break;
                                    case ExportGroups.MapElements:
                                        res = CompareMapElemnetsGroupColumns(c1, c2);
                                        break;
                                }
                            }
                        }
                    }
                }
            }
            else if(c1NotNull && !c2NotNull)
            {
                // Nulls sort last; two nulls compare equal and leave res at 0.
                res = -1;
            }
            else if(!c1NotNull && c2NotNull)
            {
                res = 1;
            }
            return res;
        }

        /// <summary>
        /// Define order of each columns in TaskInfo group
        /// </summary>
        readonly ExportColumnType[] c_taskInfoColumnsDefaultOrder = new ExportColumnType[]
        {
            ExportColumnType.TaskPriority,
            ExportColumnType.TaskProgress,
            ExportColumnType.TaskMilestone,
            ExportColumnType.TaskResource,
            ExportColumnType.TaskStartDate,
            ExportColumnType.TaskDueDate,
            ExportColumnType.TaskDuration,
            ExportColumnType.TaskEffort,
            ExportColumnType.TaskDependency,
            ExportColumnType.TaskGeneralCost,
            ExportColumnType.TaskResourcesCost,
            ExportColumnType.TaskTotalCost,
        };

        /// <summary>
        /// Define order of each columns in MapElements group
        /// </summary>
        readonly ExportColumnType[] c_mapElementsColumnsDefaultOrder = new ExportColumnType[]
        {
            ExportColumnType.Relationship,
            ExportColumnType.Notes,
            ExportColumnType.Hyperlink,
            ExportColumnType.Comments
        };

        /// <summary>
        /// Helper method for compare of xGeneral xGroup columns
        /// </summary>
        private int CompareGeneralGroupColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // StrCmpLogicalW compares runs of digits as numbers, so a title ending in 2 precedes
            // one ending in 10.
            return WinShellApi.StrCmpLogicalW(c1.Title, c2.Title);
        }

        /// <summary>
        /// Helper method for compare of TaskInfoGroup xGroup columns
        /// </summary>
        private int CompareTaskInfoGroupColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // Ranks by position in c_taskInfoColumnsDefaultOrder: TaskPriority at 0 against
            // TaskDueDate at 5 gives -5.
            int res = c_taskInfoColumnsDefaultOrder.FindIndex((t) => { return t == c1.BaseType; }) - c_taskInfoColumnsDefaultOrder.FindIndex((t) => { return t == c2.BaseType; });
            return res;
        }

        /// <summary>
        /// Helper method for compare of MapElements xGroup xGroup columns
        /// </summary>
        private int CompareMapElemnetsGroupColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // Same scheme for map elements: Relationship (0) before Notes (1), Hyperlink (2) and
            // Comments (3).
            int res = c_mapElementsColumnsDefaultOrder.FindIndex((t) => { return t == c1.BaseType; }) - c_mapElementsColumnsDefaultOrder.FindIndex((t) => { return t == c2.BaseType; });
            return res;
        }

        /// <summary>
        /// Helper method for compare Hyperlink xBaseType columns
        /// </summary>
        private int CompareHyperlinkBaseTypedColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // Hyperlink columns are tie-broken on Id alone, without the Type step used for
            // dependencies.
            return WinShellApi.StrCmpLogicalW(c1.Id, c2.Id);
        }

        /// <summary>
        /// Helper method for compare TaskDependency xBaseType columns
        /// </summary>
        private int CompareTaskDependencyBaseTypedColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // Ids are compared first, so all columns for one Id stay together. Columns sharing an
            // Id but of different derived Type then follow the enum order of Type.
            int res = WinShellApi.StrCmpLogicalW(c1.Id, c2.Id);
            if (res == 0)
            {
                // order by type of column
                res = (int)c1.Type - (int)c2.Type;
            }
            return res;
        }

        /// <summary>
        /// Helper method for compare TaskResource xBaseType columns
        /// </summary>
        private int CompareTaskResourceBaseTypedColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // Task resource, relationship and comments columns all reuse this Id-then-Type rule.
            return CompareTaskDependencyBaseTypedColumns(c1, c2);
        }

        /// <summary>
        /// Helper method for compare Relationship xBaseType columns
        /// </summary>
        private int CompareRelationshipBaseTypedColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            return CompareTaskDependencyBaseTypedColumns(c1, c2);
        }

        /// <summary>
        /// Helper method for compare Comments xBaseType columns
        /// </summary>
        private int CompareCommentsBaseTypedColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            return CompareTaskDependencyBaseTypedColumns(c1, c2);
        }

        /// <summary>
        /// Helper method for compare xGeneral xBaseType columns
        /// </summary>
        private int CompareGeneralBaseTypedColumns(DataColumnSortInfo c1, DataColumnSortInfo c2)
        {
            // General base types are tie-broken on Title, which is the view's title for views and
            // the type name for bare data columns.
            return CompareGeneralGroupColumns(c1, c2);
        }
    }
}
