/*
 * Writes per-resource cost, per-resource load and the task's overall resources cost into export
 * grid columns. Each view walks its column's NodesByRows map of row index to nodes, uses the first
 * node in a row that carries the needed task data, and writes one cell per row through the grid
 * writer. m_column.Id, read as an integer, is the zero-based position of the resource in the
 * task's resource list. Rendering stops at the first cell the writer rejects and returns that
 * failure.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Shows the cost of one resource position, the one picked by m_column.Id, for each row's task.
    /// </summary>
    internal class TaskResourceCostColumnView : DataColumnView
    {
        #region Construction 

        internal TaskResourceCostColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        internal override string BuildTitle()
        {
            // Skip(1).Any() is true only when the parent holds two or more TaskResource columns;
            // then Id is shown 1-based, so Id "0" gives number 1 in the formatted title.
            bool moreResources = m_column.Parent.Where(c => c.Type == ExportColumnType.TaskResource).Skip(1).Any();
            return moreResources ? 
                string.Format(Properties.Resources.ColumnTitle_ResourceCost_Format, Convert.ToInt32(m_column.Id) + 1) : Properties.Resources.ColumnTitle_ResourceCost;
        }

        internal override bool Render()
        {
            bool result = true;
            int column = m_column.ColumnIndex;
            // Convert.ToInt32 throws when Id is not numeric text, so Id must hold a plain integer.
            int resourceIndex = Convert.ToInt32(m_column.Id);
            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                // A row can hold several nodes; only the first one with a non-empty resource list
                // is used, and rows without one are left blank.
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.Resources?.Any() == true);
                if (mainNode != null)
                {
                    // ElementAtOrDefault returns null when the task has fewer resources than
                    // resourceIndex + 1, so that row is skipped and no exception is thrown.
                    TopicData.Resource resource = mainNode.Data.Task.Resources.ElementAtOrDefault(resourceIndex);
                    if (resource != null)
                    {
                        double cost = resource.Cost;
                        CurrencyFormat format = mainNode.Data.Task.CostFormat;
                        // The cost is written with the task's own currency format, not a
                        // column-wide one.
                        result = m_writer.SetCellCurrencyValue(rowIndex, column, cost, format);
                        if (!result)
                            break;
                    }                    
                }               
            }
            // Stays true when there are no rows or every row is skipped.
            return result;
        }
        #endregion
    }

    internal class TaskResourceLoadColumnView : DataColumnView
    {
        #region Construction 

        internal TaskResourceLoadColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        /// <summary>
        /// True unless some row's resource at this position has a load other than 100; a null load
        /// counts as 0, so it makes the column non-empty.
        /// </summary>
        internal override bool ContentEmpty
        {
            get
            {
                int resourceIndex = Convert.ToInt32(m_column.Id);
                return !m_column.NodesByRows.Any(row => 
                {
                    bool value = false;
                    int rowIndex = row.Key;
                    var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.Resources?.Any() == true);
                    if (mainNode != null)
                    {
                        TopicData.Resource resource = mainNode.Data.Task.Resources.ElementAtOrDefault(resourceIndex);
                        if (resource != null)
                        {
                            // The cast truncates, so a load of 100.7 counts as 100 and does not
                            // mark the column as used, while 99.9 becomes 99 and does.
                            value = (int)(resource.Load ?? 0) != 100;
                        }
                    }

                    return value;
                });
            }
        }

        internal override string BuildTitle()
        {
            bool moreResources = m_column.Parent.Where(c => c.Type == ExportColumnType.TaskResource).Skip(1).Any();
            return moreResources ?
                string.Format(Properties.Resources.ColumnTitle_ResourceLoad_Format, Convert.ToInt32(m_column.Id) + 1) : Properties.Resources.ColumnTitle_ResourceLoad;
        }

        internal override bool Render()
        {
            bool result = true;
            int column = m_column.ColumnIndex;
            int resourceIndex = Convert.ToInt32(m_column.Id);
            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.Resources?.Any() == true);
                if (mainNode != null)
                {
                    TopicData.Resource resource = mainNode.Data.Task.Resources.ElementAtOrDefault(resourceIndex);
                    if (resource != null)
                    {
                        // A resource with no load is exported as 0.
                        double load = resource.Load ?? 0;

                        // CSV writers get text from LegacyCSVUtils.ProgressString instead of a
                        // typed percentage cell.
                        if (m_writer is ICSVSettings)
                        {
                            string loadString = LegacyCSVUtils.ProgressString(load);
                            result = m_writer.SetCellTextValue(rowIndex, column, loadString);

                        }
                        else
                        {
                            // Load is stored on a 0–100 scale and the writer takes a fraction, so
                            // 75 is written as 0.75.
                            result = m_writer.SetCellPercentageValue(rowIndex, column, load / 100.0, TopicData.Property.PercentageFormattingOptions.DefaultDecimalPlaces);
                        }
                        if (!result)
                            break;
                    }                   
                }               
            }
            return result;
        }
        #endregion
    }

    internal class TaskResourcesCostColumnView : DataColumnView
    {
        #region Construction 

        internal TaskResourcesCostColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        internal override string BuildTitle()
        {
            return Properties.Resources.ColumnTitle_ResourcesCost;
        }

        internal override bool Render()
        {
            bool result = true;
            int column = m_column.ColumnIndex;          
            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                // Uses the task's single ResourcesCost value, so rows whose tasks have no such
                // value stay empty.
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.ResourcesCost != null);
                if (mainNode != null)
                {
                    double cost = mainNode.Data.Task.ResourcesCost.Value;
                    CurrencyFormat format = mainNode.Data.Task.CostFormat;
                    result = m_writer.SetCellCurrencyValue(rowIndex, column, cost, format);
                    if (!result)
                        break;
                }             
            }
            return result;
        }
        #endregion
    }
}
