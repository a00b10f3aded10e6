using System;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Contain Type and Id for ExportDataColumn or DataColumnView
    /// </summary>
    class DataColumnSortInfo: IEquatable<ExportSettings.ColumnSortingInfo>
    {
        /// <summary>
        /// Column Type
        /// </summary>
        internal ExportColumnType Type { get; set; }

        /// <summary>
        /// Base Column Type
        /// </summary>
        internal ExportColumnType BaseType { get { return ExportDataColumn.GetBaseColumnType(Type); } }

        /// <summary>
        /// Column unique Id if exist
        /// It should be emty in case of column types withou unique Id
        /// </summary>
        internal string Id { get; set; } = string.Empty;

        /// <summary>
        /// Column Title
        /// </summary>
        internal string Title { get; set; } = string.Empty;

        /// <summary>
        /// Helper method to create DataColumInfo with given ExportDataColumn or DataColumnView
        /// </summary>
        internal static DataColumnSortInfo Build(object obj)
        {
            // When obj is of none of the handled types, the result stays null, and the sorter then
            // places it after every non-null entry.
            DataColumnSortInfo newObj = null;
            if (obj is ExportDataColumn)
            {
                newObj = DataColumnSortInfo.Build(obj as ExportDataColumn);
            }
            else if (obj is DataColumnView)
            {
                newObj = DataColumnSortInfo.Build(obj as DataColumnView);
            }
            else if (obj is DataColumnSortInfo)
            {
                // An existing sort info is returned as is, not copied.
                newObj = obj as DataColumnSortInfo;
            }
            return newObj;
        }

        /// <summary>
        /// Helper method to create DataColumInfo with given ExportDataColumn
        /// </summary>
        internal static DataColumnSortInfo Build(ExportDataColumn column)
        {
            return new DataColumnSortInfo()
            {
                Type = column.Type,
                Id = column.Id,
                Title = column.Type.ToString()
            };
        }

        /// <summary>
        /// Helper method to create DataColumInfo with given DataColumnView
        /// </summary>
        internal static DataColumnSortInfo Build(DataColumnView view)
        {
            return new DataColumnSortInfo()
            {
                Type = view.Column.Type,
                Id = view.Column.Id,
                Title = view.Title
            };
        }

        public bool Equals(ExportSettings.ColumnSortingInfo sortingInfo)
        {
            // Matching is done by base type, so every variant of a base type shares one
            // user-defined position.
            bool isEqual = this.BaseType == sortingInfo.BaseType;
            if (isEqual)
            {
                switch (BaseType)
                {
                    case ExportColumnType.Relationship:
                    case ExportColumnType.TaskResource:
                    case ExportColumnType.TaskDependency:
                        // Only these base types are also matched by Id; all others match on base
                        // type alone.
                        isEqual = this.Id == sortingInfo.Id;
                        break;
                }
            }
            return isEqual;
        }
    }
}
