/*
 * Writes a task's start or due date into one export column, picked by the DateType given to the
 * constructor. Render walks the column's rows and takes the first node in each row whose task has
 * that date. It writes only the date part as a short date. Rows with no such node stay empty, and
 * the first failed write stops the loop and returns false.
 */
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// この列ビューは、TopicData.TaskInfo の StartDate または DueDate プロパティを出力する列を実装します。
    /// </summary>
    internal class TaskDateColumnView : DataColumnView
    {
        internal enum DateType
        {
            StartDate,
            DueDate
        }

        /// <summary>
        /// Set once in the constructor; it decides both the title and which date property Render
        /// reads.
        /// </summary>
        private readonly DateType m_type;

        #region コンストラクタ

        internal TaskDateColumnView(ExportDataColumn column, AddInLibrary.IMapReader reader, IO.Grid.IGridWriter writer, ExportSettings settings, DateType type) : base(column, reader, writer, settings)
        {
            m_type = type;
        }

        #endregion

        internal override string BuildTitle()
        {
            switch (m_type)
            {
                case DateType.StartDate:
                    return Properties.Resources.ColumnTitle_StartDate;
                // Any value other than StartDate gets the due-date title.
                default:
                    return Properties.Resources.ColumnTitle_DueDate;
            }
        }

        internal override bool Render()
        {
            var success = true;
            var colIndex = m_column.ColumnIndex;
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;
                var node = pair.Value.FirstOrDefault(n => (m_type == DateType.StartDate) ? n.Data?.Task?.StartDate.HasValue ?? false : n.Data?.Task?.DueDate.HasValue ?? false);
                if (node != null)
                {
                    var date = ((m_type == DateType.StartDate) ? node.Data.Task.StartDate.Value : node.Data.Task.DueDate.Value).Date;
                    success = m_writer.SetCellDateValue(rowIndex, colIndex, date, IO.Grid.GridDateTimeFormat.ShortDate);
                    if (!success) break;
                }
            }
            return success;
        }
    }
}
