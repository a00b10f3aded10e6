/*
 * Keeps the export columns in one ordered list, finds or creates them by type and id, and sets
 * each column's ColumnIndex to match the list after every sort. Topic lookups walk each topic
 * column's NodesByRows entries, whose key is the row index and whose value holds the topic nodes
 * in that row, so FindTopicColumn reports column positions only as current as the last sort.
 */
using Elnerex.AddInLibrary.Data;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MmExcel.Core
{
    internal class ExportDataColumns : IEnumerable<ExportDataColumn>
    {
        internal bool HasCentralOrFloatingTopics
        {
            get
            {
                var result = false;
                // Only the topic column with id "0" is checked, and passing false keeps this
                // read-only query from adding an empty column; with no such column the result
                // stays false.
                var topicsColumn = GetColumn(ExportColumnType.Topic, "0", false);
                if (topicsColumn != null)
                {
                    result = topicsColumn.NodesByRows
                                         .SelectMany(r => r.Value)
                                         .Any(n => n.Data.Type == TopicType.Floating ||
                                                   n.Data.Type == TopicType.Central);
                }

                return result;
            }
        }

        public IEnumerator<ExportDataColumn> GetEnumerator()
        {
            return m_columns.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        internal ExportDataColumn GetColumn(ExportColumnType type, string id = "", bool autoCreate = true)
        {
            // A single-instance column matches on type alone, whatever id is passed, while other
            // columns need both type and id to match. A miss with autoCreate appends a new column
            // that refers back to this collection.
            ExportDataColumn column = m_columns.FirstOrDefault(c => c.Type == type && (c.SingleInstance || c.Id == id));
            if (column == null && autoCreate)
            {
                column = new ExportDataColumn(this, type, id);
                m_columns.Add(column);
            }

            return column;
        }

        internal void Sort(Comparison<ExportDataColumn> comparison)
        {
            m_columns.Sort(comparison);
            // ColumnIndex is rewritten here because sorting moves columns without updating the
            // index each one stores.
            m_columns.ForEach((c, columnIndex) => { c.ColumnIndex = columnIndex++; });
        }

        internal void Sort(IComparer<ExportDataColumn> comparison)
        {
            m_columns.Sort(comparison);
            m_columns.ForEach((c, columnIndex) => { c.ColumnIndex = columnIndex++; });
        }

        internal bool FindTopicColumn(string topicId, out ExportDataColumn column, out int rowIndex, out int columnIndex)
        {
            var result = false;
            column = null;
            rowIndex = -1;
            columnIndex = -1;

            // Topic columns are searched in list order and the first row holding a node with this
            // id wins; with no match the column is null and both indexes stay -1.
            foreach (var topicColumn in m_columns.Where(c => c.Type == ExportColumnType.Topic))
            {
                foreach (var pair in topicColumn.NodesByRows)
                {
                    var topicNode = pair.Value.FirstOrDefault(n => n.Data.Id == topicId);
                    result = (topicNode != null);
                    if (result)
                    {
                        column = topicColumn;
                        columnIndex = topicColumn.ColumnIndex;
                        rowIndex = pair.Key;
                        break;
                    }
                }
                if (result)
                {
                    break;
                }
            }

            return result;
        }

        private List<ExportDataColumn> m_columns = new List<ExportDataColumn>();
    }
}
