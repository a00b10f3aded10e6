using System;
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Provides various functionality related to the export of a mind map relationship columns
    /// </summary>
    internal class RelationshipColumnView : DataColumnView
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <c>RelationshipColumnView</c> class.
        /// </summary>
        /// <param name="column">The column used for data export.</param>
        /// <param name="reader">An object used to read data from a mind map.</param>
        /// <param name="writer">An object used to export data to a table view.</param>
        /// <param name="settings">The data export settings.</param>
        internal RelationshipColumnView(ExportDataColumn column, IMapReader reader,
                                        IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings) { }

        #endregion

        #region Implementation of the DataColumnView abstract class

        /// <summary>
        /// Builds a title for the column.
        /// </summary>
        internal override string BuildTitle()
        {
            // The title is numbered only when several relationship columns exist. For example, id
            // "1" gives number 2.
            var isDuplicate = m_column.Parent.Where(c => c.Type == Elnerex.MmExcel.ExportColumnType.Relationship)
                .Skip(1).Any();
            if (isDuplicate)
            {
                var columnNumber = (Convert.ToInt32(m_column.Id) + 1);
                return string.Format(Resources.ColumnTitle_Relationship_Format, columnNumber);
            }
            return Resources.ColumnTitle_Relationship;
        }

        /// <summary>
        /// Renders the column data.
        /// </summary>
        internal override bool Render()
        {
            var success = true;

            // Process all map relationships
            var columnIndex = m_column.ColumnIndex;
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
                        // The partner is whichever relationship end is not this topic.
                        var relationPointId = (node.Data.Id == relationship.Object1Id)
                                                    ? relationship.Object2Id : relationship.Object1Id;
                        // Get relationship point info
                        var relationInfo = RelationshipColumnView.GetRelationshipPointInfo(m_reader, relationPointId);

                        ExportDataColumn column = null;
                        int rowIndex2 = 0, columnIndex2 = 0;
                        // If the partner topic also appears somewhere in the exported grid, the
                        // cell links to that partner's cell. Otherwise only its text is written.
                        if (m_column.Parent.FindTopicColumn(relationPointId,
                            out column, out rowIndex2, out columnIndex2))
                        {
                            // Update Excel cell hyperlink for the relation info
                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, relationInfo)
                                && m_writer.SetCellHyperlinkToCellValue(rowIndex, columnIndex, rowIndex2, columnIndex2, null);
                        }
                        else
                        {
                            // Update Excel cell text info for the relation info
                            success = m_writer.SetCellTextValue(rowIndex, columnIndex, relationInfo);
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

        #region Other methods

        /// <summary>
        /// Gets a relationship point information.
        /// </summary>
        /// <param name="mapReader">An object used to read data from a mind map.</param>
        /// <param name="pointId">The id of the relationship point.</param>
        private static string GetRelationshipPointInfo(IMapReader mapReader, string pointId)
        {
            var relationPointInfo = string.Empty;
            // The map object is disposed after reading. An unknown id or an unlisted object type
            // yields an empty string.
            using (var mapObject = mapReader.FindMapObject(pointId))
            {
                if (mapObject != null)
                {
                    switch (mapObject.MapObjectType)
                    {
                        case MapObjectType.Topic:
                            {
                                relationPointInfo = (mapObject as ITopicReader).Text;
                                break;
                            }
                        case MapObjectType.Background:
                            {
                                relationPointInfo = (mapObject as IBackgroundObject).Name;
                                break;
                            }
                        case MapObjectType.Boundary:
                            {
                                // A boundary has no text of its own, so it is described through
                                // its parent topic, which is disposed after use.
                                using (var topicReader = (mapObject as IBoundary).ParentTopic)
                                {
                                    relationPointInfo = string.Format(
                                        Resources.BoundaryInfo_Format, topicReader.Text);
                                }
                                break;
                            }
                    }
                }
            }
            return relationPointInfo;
        }
        
        #endregion
    }
}
