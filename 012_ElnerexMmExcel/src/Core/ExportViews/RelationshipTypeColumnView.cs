using System;
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Provides various functionality related to the export of a mind map relationship type columns
    /// </summary>
    internal class RelationshipTypeColumnView : DataColumnView
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <c>RelationshipTypeColumnView</c> class.
        /// </summary>
        /// <param name="column">The column used for data export.</param>
        /// <param name="reader">An object used to read data from a mind map.</param>
        /// <param name="writer">An object used to export data to a table view.</param>
        /// <param name="settings">The data export settings.</param>
        internal RelationshipTypeColumnView(ExportDataColumn column, IMapReader reader,
                                            IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings) { }

        #endregion

        #region Implementation of the DataColumnView abstract class

        /// <summary>
        /// Builds a title for the column.
        /// </summary>
        internal override string BuildTitle()
        {
            // The title is numbered only when several relationship type columns exist. The number
            // is the one-based form of the zero-based id.
            var isDuplicate = m_column.Parent.Where(c => c.Type == Elnerex.MmExcel.ExportColumnType.RelationshipType)
                .Skip(1).Any();
            if (isDuplicate)
            {
                var columnNumber = (Convert.ToInt32(m_column.Id) + 1);
                return string.Format(Resources.ColumnTitle_RelationshipType_Format, columnNumber);
            }
            return Resources.ColumnTitle_RelationshipType;
        }

        /// <summary>
        /// Renders the column data.
        /// </summary>
        internal override bool Render()
        {
            var success = true;

            // Process all map relationships
            var columnIndex = m_column.ColumnIndex;
            // The column id is the zero-based position of the relationship within each topic's
            // relationship list.
            var relationshipIndex = Convert.ToInt32(m_column.Id);
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;

                var node = pair.Value.FirstOrDefault((n) => (n.Data?.Relationships?.Any()==true));
                if (node != null)
                {
                    var relationship = node.Data.Relationships.ElementAtOrDefault(relationshipIndex);
                    if (relationship != null)
                    {
                        // Bidirectional relationships are labelled the same from both ends, so the
                        // topic's own side need not be checked.
                        if (DataUtils.IsBidirectionalRelationship(relationship.Connection1Type, relationship.Connection2Type))
                        {
                            var data = Resources.RelationshipType_Bidirectional;

                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, data);
                        }
                        else
                        {
                            // The direction is read from the connection end belonging to this
                            // topic. When the topic is Object1, its end is Connection1; otherwise
                            // it is Connection2.
                            var data = DataUtils.IsInputRelationship(
                                                (node.Data.Id == relationship.Object1Id)
                                                    ? relationship.Connection1Type
                                                    : relationship.Connection2Type) ? Resources.RelationshipType_Input
                                                    : Resources.RelationshipType_Output;

                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, data);
                        }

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
