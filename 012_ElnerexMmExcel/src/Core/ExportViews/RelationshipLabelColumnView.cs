using System;
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Provides various functionality related to the export of a mind map relationship label columns
    /// </summary>
    internal class RelationshipLabelColumnView : DataColumnView
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <c>RelationshipLabelColumnView</c> class.
        /// </summary>
        /// <param name="column">The column used for data export.</param>
        /// <param name="reader">An object used to read data from a mind map.</param>
        /// <param name="writer">An object used to export data to a table view.</param>
        /// <param name="settings">The data export settings.</param>
        internal RelationshipLabelColumnView(ExportDataColumn column, IMapReader reader,
                                             IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings) { }

        #endregion

        #region Implementation of the DataColumnView abstract class

        /// <summary>
        /// Builds a title for the column.
        /// </summary>
        internal override string BuildTitle()
        {
            // The title is numbered only when more than one relationship label column exists.
            // Otherwise the plain caption is used.
            var isDuplicate = m_column.Parent.Where(c => (c.Type == Elnerex.MmExcel.ExportColumnType.RelationshipLabel))
                .Skip(1).Any();
            if (isDuplicate)
            {
                // The column id holds a zero-based relationship index, so the title shows it
                // one-based, e.g. id "0" gives 1. A non-numeric id throws here.
                var columnNumber = (Convert.ToInt32(m_column.Id) + 1);
                return string.Format(Resources.ColumnTitle_RelationshipLabel_Format, columnNumber);
            }
            return Resources.ColumnTitle_RelationshipLabel;
        }
        
        /// <summary>
        /// Renders the column data.
        /// </summary>
        internal override bool Render()
        {
            var success = true;

            // Process all map relationships
            var columnIndex = m_column.ColumnIndex;
            // The column id selects which relationship of each topic this column shows. Column "2"
            // shows each topic's third relationship.
            var relationshipIndex = Convert.ToInt32(m_column.Id);
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;

                // Only the first topic in the row with any relationships is used.
                var node = pair.Value.FirstOrDefault((n) => (n.Data?.Relationships?.Any()==true));
                if (node != null)
                {
                    // Topics with fewer relationships than the index leave this cell empty.
                    var relationship = node.Data.Relationships.ElementAtOrDefault(relationshipIndex);
                    if (relationship != null)
                    {
                        var data = relationship.Name;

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
    }
}
