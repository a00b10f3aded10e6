using System.Collections.Generic;
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Provides various functionality related to the export of a mind map tag columns
    /// </summary>
    internal class TagColumnView : DataColumnView
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <c>TagColumnView</c> class.
        /// </summary>
        /// <param name="column">The column used for data export.</param>
        /// <param name="reader">An object used to read data from a mind map.</param>
        /// <param name="writer">An object used to export data to a table view.</param>
        /// <param name="settings">The data export settings.</param>
        internal TagColumnView(ExportDataColumn column, IMapReader reader,
                               IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings) { }

        #endregion

        #region Implementation of the DataColumnView abstract class

        /// <summary>
        /// Builds a title for the column.
        /// </summary>
        internal override string BuildTitle()
        {
            var title = string.Empty;

            // The title comes from the first topic of the first row. With no rows, node is null
            // and the next line dereferences it.
            var node = m_column.NodesByRows
                .FirstOrDefault().Value?.FirstOrDefault();

            var tag = node.Data.Tags?
                .FirstOrDefault(t => t.GroupId == m_column.Id);
            if (tag != null)
            {
                using (var groupReader = (m_reader.GetTagsGroup(tag.GroupId)))
                {
                    // The group name is preferred. When the group cannot be read or has no name,
                    // the tag's own name is used instead.
                    var title1 = groupReader?.Group.Name;
                    if (title1 == null)
                    {
                        title1 = tag.Name;
                    }
                    title = GetTagsTitle(title1);
                }
            }
            return title;
        }

        /// <summary>
        /// Renders the column data.
        /// </summary>
        internal override bool Render()
        {
            var success = true;

            // Process all map topic tags
            var columnIndex = m_column.ColumnIndex;
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;

                // The row's first topic holding a tag of this group is used, unlike the other
                // columns, which accept any data of their kind.
                var node = pair.Value.FirstOrDefault((n) => (n.Data?.Tags?.Any(t => t.GroupId==m_column.Id)==true));
                if (node != null)
                {
                    var tags = node.Data.Tags
                        .Where(t => t.GroupId == m_column.Id);
                    if (tags.Any())
                    {
                        var data = JoinTags(tags);

                        success = m_writer.SetCellTextValue(rowIndex, columnIndex, data);

                        if (!success)
                        {
                            break;
                        }
                    }
                }
            }
            return success;
        }

        #endregion

        #region Additional methods

        internal static string GetTagsTitle(string tag)
        {
            return string.Format(Resources.ColumnTitle_Tags_Format, tag);
        }

        internal static string JoinTags(IEnumerable<TopicData.Tag> tags)
        {
            // All tags of the group in one topic share a single cell, e.g. "High, Urgent".
            return string.Join(", ", tags.Select(t => t.Name));
        }

        #endregion
    }
}
