/*
 * Puts all comments of a row's first commented topic into one wrapped cell as plain text. This is
 * used for the compact comment style when the writer cannot attach real cell comments. Render
 * checks that condition again itself and writes nothing when it fails. Two static formatters turn
 * a comment list into either plain text or an HTML fragment.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Contains a Comments data column source mind map and builds a view representation
    /// that include such column
    /// </summary>
    class CommentsColumnView : DataColumnView
    {
        internal CommentsColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
        : base(column, reader, writer, settings)
        {
        }

        internal override string BuildTitle()
        {
            return Resources.ColumnTitle_Comments;
        }

        /// <returns>true if success or false if any error</returns>
        internal override bool Render()
        {
            bool isSuccess = true;
            // When the column is hidden, Render returns true without touching any cell, so the
            // caller sees no error.
            if (IsColumnVisible(m_settings, m_writer.SupportsCellComment))
            {
                var commentColIndex = m_column.ColumnIndex;
                foreach(var mapping in m_column.NodesByRows)
                {
                    var topic = mapping.Value.FirstOrDefault(n => n.Data?.Comments?.Any() == true);
                    if(topic != null)
                    {
                        var commentsText = FormatPlainComments(topic.Data.Comments);
                        // Text is written before wrapping, and the first failure ends the loop.
                        isSuccess = m_writer.SetCellTextValue(mapping.Key, commentColIndex, commentsText) && m_writer.SetCellTextWrapped(mapping.Key, commentColIndex, true);
                        if(!isSuccess) { break; }
                    }
                }
            }
            return isSuccess;
        }

        internal static bool IsColumnVisible(ExportSettings settings, bool supportsCellComment)
        {
            // With the compact style and a writer that supports cell comments, no column is
            // produced here.
            return settings.IsCommentsRequied && settings.Comments?.Style == CommentsStyle.Compact && !supportsCellComment;
        }

        internal static string FormatPlainComments(IEnumerable<TopicData.Comment> comments)
        {
            // Each comment becomes author, a space, the date in the current culture's general
            // short form (or nothing when Date is null), a space and a newline, then the text.
            // Author "Ann" with no date and text "Hi" gives "Ann  \nHi".
            var plainComments = comments.Select(c => $"{c.Author} {c.Date?.ToString("g", CultureInfo.CurrentCulture) ?? string.Empty} \n{c.Text}").ToList();
            // Entries are separated by a blank line; an empty list yields an empty string.
            return string.Join(" \n\n", plainComments);
        }

        internal static string FormatHtmlComments(IEnumerable<TopicData.Comment> comments)
        {
            // Author and text are HTML-escaped before they are inserted.
            var htmlComments = comments.Select(c => $"<b>{WebUtility.HtmlEncode(c.Author)} {c.Date?.ToString("g", CultureInfo.CurrentCulture) ?? string.Empty}</b><br/>{WebUtility.HtmlEncode(c.Text)}").ToList();
            // The date part is inserted without encoding. Entries are joined by two line breaks
            // and wrapped in a body element.
            return $"<body>{string.Join("<br/><br/>", htmlComments)}</body>";
        }
    }
}
