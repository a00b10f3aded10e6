/*
 * Writes the author of one comment per row into a spreadsheet column. The column's numeric Id
 * picks which comment of the topic is read, counting from zero, so several such columns can show
 * first, second and later authors side by side. Visibility is taken from the comment-text column,
 * so authors appear only next to expanded comment text.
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
    /// Contains a Comment Author data column source mind map and builds a view representation
    /// that include such column
    /// </summary>
    class CommentAuthorColumnView : DataColumnView
    {
        internal CommentAuthorColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
        : base(column, reader, writer, settings)
        {
        }

        internal override string BuildTitle()
        {
            // Skip(1) leaves something only when the parent holds two or more comment-author
            // columns. With a single one the plain title is used; otherwise each title gets a
            // number.
            var nonEmptyColumns = m_column.Parent.Where(c => c.Type == ExportColumnType.CommentAuthor).Skip(1);
            if (!nonEmptyColumns.Any())
            {
                return Resources.ColumnTitle_CommentAuthor;
            }
            // Id is the zero-based comment index, so Id "0" yields the number 1 in the title.
            return string.Format(Resources.ColumnTitle_CommentAuthor_Format, Convert.ToInt32(m_column.Id) + 1);
        }

        /// <returns>true if success or false if any error</returns>
        internal override bool Render()
        {
            bool isSuccess = true;
            int commentColumnIndex = m_column.ColumnIndex;
            int commentId = Convert.ToInt32(m_column.Id);
            foreach(var row in m_column.NodesByRows)
            {
                // Only the first node in the row that has at least one comment is read; other
                // nodes in the same row are ignored.
                var topic = row.Value.FirstOrDefault(n => n.Data?.Comments?.Any() == true);
                if(topic != null)
                {
                    // A topic with fewer than Id + 1 comments gives null here and its cell is left
                    // unwritten, e.g. Id 2 against a topic with two comments.
                    var comment = topic.Data.Comments.ElementAtOrDefault(commentId);
                    if(comment != null)
                    {
                        var author = comment.Author;
                        isSuccess = m_writer.SetCellTextValue(row.Key, commentColumnIndex, author);
                        // The first failed write stops the loop, and false is returned.
                        if(!isSuccess) { break; }
                    }
                }
            }
            return isSuccess;
        }

        internal static bool IsColumnVisible(ExportSettings settings)
        {
            return CommentTextColumnView.IsColumnVisible(settings);
        }
    }
}
