/*
 * Renders one task-dependency column. Each such column stands for one position in a topic's
 * dependency list, taken from the column Id. For every grid row it takes the first topic that has
 * dependencies and reads the dependency at that position. It writes the text of the topic at the
 * dependency's other end. If that topic also appears in the export, the cell is linked to its
 * cell.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;

namespace Elnerex.MmExcel.Core.ExportViews
{
    internal class TaskDependencyColumnView : DataColumnView
    {
        internal TaskDependencyColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) 
            : base(column, reader, writer, settings)
        {
        }
        
        internal override string BuildTitle()
        {
            // Skip(1).Any() checks for a second dependency column in the parent. With only one,
            // the plain title is used. Otherwise the title is numbered from one, so Id "0" gives 1
            // and Id "1" gives 2.
            bool isSingle = !m_column.Parent.Where(c => c.Type == ExportColumnType.TaskDependency).Skip(1).Any();
            if(isSingle)
                return global::Elnerex.MmExcel.Properties.Resources.ColumnTitle_Dependency;
            
            return string.Format(global::Elnerex.MmExcel.Properties.Resources.ColumnTitle_Dependency_Format, Convert.ToInt32(m_column.Id) + 1);
        }
        
        internal override bool Render()
        {
            bool ok = true;
            
            int gridColumnIndex = m_column.ColumnIndex;
            // The column Id must convert to an integer. It is used as a zero-based index into each
            // topic's dependencies.
            int dependencyIndex = Convert.ToInt32(m_column.Id);
            foreach(KeyValuePair<int, List<ExportTopicsTree.Node>> rowToNodes in m_column.NodesByRows)
            {
                int gridRowIndex = rowToNodes.Key;
                
                // Only one topic, because column is grouped by type (task) and tag (empty for task column)
                ExportTopicsTree.Node node = rowToNodes.Value.FirstOrDefault(n => n.Data?.Task?.Dependencies?.Any() ?? false);
                if(node == null)
                    continue;  // End of data for this column

                TopicData.TaskInfo.Dependency dependency = node.Data.Task.Dependencies.ElementAtOrDefault(dependencyIndex);
                if(dependency == null)
                    continue;  // No dependency at the index
                
                // Value is a link to the target topic.
                // No need to store in-link to other topic's dependency in that case (like e.g. for Relationships).
                bool fromObject1 = node.Data.Id == dependency.Object1Id;
                // A dependency has two ends. If this topic is Object1 the target is Object2, and
                // in every other case Object1 is taken as the target, so both endpoint topics show
                // each other.
                string dependTargetTopicId = fromObject1 ? dependency.Object2Id : dependency.Object1Id;
                string dependTargetTopicText = fromObject1 ? dependency.Object2Text : dependency.Object1Text;
                
                ExportDataColumn targetColumn;
                int targetGridRowIndex, targetGridColumnIndex;
                // If the target topic is not in any export column, the cell gets the target's text
                // only, with no link.
                if(m_column.Parent.FindTopicColumn(dependTargetTopicId, out targetColumn, out targetGridRowIndex, out targetGridColumnIndex))
                {
                    ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, dependTargetTopicText) 
                        && m_writer.SetCellHyperlinkToCellValue(gridRowIndex, gridColumnIndex, targetGridRowIndex, 
                            targetGridColumnIndex, null);
                }            
                else
                {
                    ok = m_writer.SetCellTextValue(gridRowIndex, gridColumnIndex, dependTargetTopicText);
                }

                if(!ok)
                    break;  // Negative result: fatal error of cell writing
            }
            
            return ok;
        }
    }
}
