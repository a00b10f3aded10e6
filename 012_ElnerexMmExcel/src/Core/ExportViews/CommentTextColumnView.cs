/*
 * Writes the text of one comment per row into a wrapped spreadsheet column. The column's numeric
 * Id picks which comment, counting from zero, of the row's first commented topic is used. The
 * column appears only when comments are requested in expanded style, and the matching author
 * column reuses this visibility test.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Contains a Comment Text data column source mind map and builds a view representation
    /// that include such column
    /// </summary>
    class CommentTextColumnView : DataColumnView
    {
        internal CommentTextColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
        : base(column, reader, writer, settings)
        {
        }

        internal override string BuildTitle()
        {
            // A number is added to the title only when the parent holds more than one comment-text
            // column.
            var nonEmptyColumns = m_column.Parent.Where(c => c.Type == ExportColumnType.CommentText).Skip(1);
            if (!nonEmptyColumns.Any())
            {
                return Resources.ColumnTitle_CommentText;
            }
            return string.Format(Resources.ColumnTitle_CommentText_Format, Convert.ToInt32(m_column.Id) + 1);
        }

        /// <returns>true if success or false if any error</returns>
        internal override bool Render()
        {
            bool isSuccess = true;
            int commentColumnIndex = m_column.ColumnIndex;
            // Parsed once before the loop; every row reads the comment at this same position.
            int commentId = Convert.ToInt32(m_column.Id);
            foreach(var row in m_column.NodesByRows)
            {
                var topic = row.Value.FirstOrDefault(n => n.Data?.Comments?.Any() == true);
                if(topic != null)
                {
                    var comment = topic.Data.Comments.ElementAtOrDefault(commentId);
                    if(comment != null)
                    {
                        var commentText = comment.Text;
                        // The && short-circuits, so wrapping is tried only after the text was
                        // written. Either failure ends the loop with false.
                        isSuccess = m_writer.SetCellTextValue(row.Key, commentColumnIndex, commentText) && m_writer.SetCellTextWrapped(row.Key, commentColumnIndex, true);
                        if(!isSuccess) { break; }
                    }
                }
            }
            return isSuccess;
        }

        internal static bool IsColumnVisible(ExportSettings settings)
        {
            // A null Comments setting makes the style test false and hides the column.
            return settings.IsCommentsRequied && settings.Comments?.Style == CommentsStyle.Expanded;
        }
    }
}
