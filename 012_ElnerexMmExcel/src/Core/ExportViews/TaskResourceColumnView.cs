/*
 * Writes the name of one of a task's assigned resources into an export column, and the column's Id
 * chooses which entry of the resource list is shown. The title has a one-based number only when
 * the export has two or more resource columns. Render uses the first node per row with a non-empty
 * resource list and skips rows whose list is shorter than Id + 1. It stops at the first failed
 * write.
 */
using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// この列ビューは、TopicData.TaskInfo の Resources プロパティを出力する列を実装します。
    /// </summary>
    internal class TaskResourceColumnView : DataColumnView
    {
        #region コンストラクタ

        internal TaskResourceColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) : base(column, reader, writer, settings)
        {
        }

        #endregion

        internal override string BuildTitle()
        {
            return (m_column.Parent.Where(c => c.Type == ExportColumnType.TaskResource).Skip(1).Any() ? string.Format(Properties.Resources.ColumnTitle_Resource_Format, Convert.ToInt32(m_column.Id) + 1) : Properties.Resources.ColumnTitle_Resource);
        }

        internal override bool Render()
        {
            var success = true;
            var colIndex = m_column.ColumnIndex;
            // The Id is converted once, outside the loop, and used as a zero-based index into each
            // task's resource list.
            var idx = Convert.ToInt32(m_column.Id);
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;
                var node = pair.Value.FirstOrDefault(n => (n.Data?.Task?.Resources?.Any()) ?? false);
                if (node != null)
                {
                    var resource = node.Data.Task.Resources.ElementAtOrDefault(idx);
                    if (resource != null)
                    {
                        var value = resource.Name;
                        success = m_writer.SetCellTextValue(rowIndex, colIndex, value);
                        if (!success) break;
                    }
                }
            }
            return success;
        }
    }
}
