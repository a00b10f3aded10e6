using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Contains a Comment Email data column source mind map and builds a view representation
    /// that include such column
    /// </summary>
    class CommentEmailColumnView : DataColumnView
    {
        internal CommentEmailColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
        : base(column, reader, writer, settings)
        {
        }

        internal override string BuildTitle()
        {
            // A numbered title is used only when there are two or more CommentEmail columns.
            var nonEmptyColumns = m_column.Parent.Where(c => c.Type == ExportColumnType.CommentEmail).Skip(1);
            if (!nonEmptyColumns.Any())
            {
                return Resources.ColumnTitle_CommentEmail;
            }
            return string.Format(Resources.ColumnTitle_CommentEmail_Format, Convert.ToInt32(m_column.Id) + 1);
        }

        /// <returns>true if success or false if any error</returns>
        internal override bool Render()
        {
            bool isSuccess = true;
            int commentColumnIndex = m_column.ColumnIndex;
            int commentId = Convert.ToInt32(m_column.Id);
            foreach (var row in m_column.NodesByRows)
            {
                var topic = row.Value.FirstOrDefault(n => n.Data?.Comments?.Any() == true);
                var comment = topic?.Data.Comments.ElementAtOrDefault(commentId);
                if (comment != null)
                {
                    isSuccess = m_writer.SetCellTextValue(row.Key, commentColumnIndex, comment.Email);
                    if (!isSuccess) { break; }
                }
            }
            return isSuccess;
        }

        /// <summary>
        /// Shown with the author and text columns.
        /// </summary>
        internal static bool IsColumnVisible(ExportSettings settings)
        {
            return CommentTextColumnView.IsColumnVisible(settings);
        }
    }
}
