/*
 * Writes task milestone, priority, progress and total cost into export grid columns. Each view
 * walks its column's NodesByRows map of row index to nodes and takes the first node in a row that
 * has the needed task value. Rows without such a node are left blank. Priority and progress can be
 * shown either as text with an icon image or as numbers. The icon form is used when the task
 * settings ask for graphic output and the writer supports images; marker names are looked up once
 * per render, before the row loop. Rendering stops at the first cell the writer rejects.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// Marks milestone tasks with a text cell.
    /// </summary>
    internal class TaskMilestoneColumnView : DataColumnView
    {
        #region Construction 

        internal TaskMilestoneColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        internal override string BuildTitle()
        {
            return Properties.Resources.ColumnTitle_Milestone;
        }

        internal override bool Render()
        {
            bool result = true;
            int column = m_column.ColumnIndex;
            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                // A Milestone of false still counts as set, so that row gets a cell written.
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.Milestone != null);
                if (mainNode != null)
                {
                    // A false milestone yields an empty string, which is written as an empty text
                    // cell rather than skipped.
                    string milestone = GetMilestoneTitle(mainNode.Data.Task.Milestone.Value);
                    result = m_writer.SetCellTextValue(rowIndex, column, milestone);
                    if (!result)
                        break;
                }             
            }
            return result;
        }
        #endregion

        #region Static

        /// <summary>
        /// Returns the localized yes text for true and an empty string for false.
        /// </summary>
        internal static string GetMilestoneTitle(bool milestone)
        {
            string title = string.Empty;
            if (milestone)
            {
                title = Properties.Resources.Milestone_Yes;
            }
            return title;
        }
        #endregion
    }

    internal class TaskPriorityColumnView : DataColumnView
    {
        #region Construction 

        internal TaskPriorityColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        internal override string BuildTitle()
        {
            return Properties.Resources.ColumnTitle_Priority;
        }

        internal override bool Render()
        {       
            bool result = true;
            int column = m_column.ColumnIndex;
            // Stays empty when icons are off; it is read only in the icon branch.
            Dictionary<Priority, string> iconNameLookup = new Dictionary<Priority, string>();

            // A null Task setting gives false here, so the numeric form is used.
            bool hasIcons = m_settings.Task?.RepresentationType == ExportType.Graphic && m_writer.SupportsImages;
            if (hasIcons)
            {
                using (IGroupReader group = m_reader.GetPrioritiesGroup())
                {
                    // ToDictionary throws if two markers in the group share the same Priority.
                    iconNameLookup = group.Markers.ToDictionary(p => (p as PriorityMarker).Priority, p => p.Name);
                }
            }

            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.Priority != null);
                if (mainNode != null)
                {
                    Priority value = mainNode.Data.Task.Priority.Value;
                    // Tasks with Priority.NONE get no cell at all.
                    if (value != Priority.NONE)
                    {
                        if(hasIcons)
                        {
                            // The icon stream is disposed after the cell is written, so the writer
                            // must finish reading it inside SetCellImageValue.
                            using (Stream icon = m_reader.GetPriorityIconImage(value))
                            {
                                // The marker name from the group is preferred; without one, the
                                // built-in localized priority title is used.
                                string text = iconNameLookup.GetValueOrDefault(value) ?? TaskPriorityColumnView.GetPriorityTitle(value);                                         
                                result = m_writer.SetCellTextValue(rowIndex, column, text);
                                // The image is added only after the text was written successfully,
                                // and only if the reader returned a stream.
                                if(result && icon != null)
                                {
                                    result = m_writer.SetCellImageValue(rowIndex, column, icon, GraphicsUtils.m_iconSize_mm);
                                }
                            }
                        }
                        else
                        {                       
                            // Without icons, the cell holds the enum's underlying integer.
                            int number = (int)value;
                            result = m_writer.SetCellIntegerValue(rowIndex, column, number);
                        }
                        
                        if (!result)
                            break;
                    }
                }     
            }
            return result;
        }
        #endregion

        #region Static

        /// <summary>
        /// Maps each priority to its localized title; NONE has its own title.
        /// </summary>
        internal static string GetPriorityTitle(Priority priority)
        {
            string title = string.Empty;
            switch (priority)
            {
                case Priority.NONE:
                    title = Properties.Resources.PriorityNone;
                    break;
                case Priority.PRIORITY_1:
                    title = Properties.Resources.Priority1;
                    break;
                case Priority.PRIORITY_2:
                    title = Properties.Resources.Priority2;
                    break;
                case Priority.PRIORITY_3:
                    title = Properties.Resources.Priority3;
                    break;
                case Priority.PRIORITY_4:
                    title = Properties.Resources.Priority4;
                    break;
                case Priority.PRIORITY_5:
                    title = Properties.Resources.Priority5;
                    break;
                case Priority.PRIORITY_6:
                    title = Properties.Resources.Priority6;
                    break;
                case Priority.PRIORITY_7:
                    title = Properties.Resources.Priority7;
                    break;
                case Priority.PRIORITY_8:
                    title = Properties.Resources.Priority8;
                    break;
                case Priority.PRIORITY_9:
                    title = Properties.Resources.Priority9;
                    break;      
                // Values outside the listed cases return an empty string.
                default:
                    break;
            }
            return title;
        }
        #endregion
    }

    internal class TaskProgressColumnView : DataColumnView
    {
        #region Construction 

        internal TaskProgressColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        internal override string BuildTitle()
        {
            return Properties.Resources.ColumnTitle_Progress;
        }

        internal override bool Render()
        {
            bool result = true;
            int column = m_column.ColumnIndex;         
            // Keyed by progress value, so a marker is found only when a task's progress exactly
            // matches a marker's Progress.
            Dictionary<int, string> iconNameLookup = new Dictionary<int, string>();
            bool hasIcons = m_settings.Task?.RepresentationType == ExportType.Graphic && m_writer.SupportsImages;
            if (hasIcons)
            {
                using (IGroupReader group = m_reader.GetProgressGroup())
                {
                    // As with priorities, duplicate Progress values among the markers make
                    // ToDictionary throw.
                    iconNameLookup = group.Markers.ToDictionary(p => (p as ProgressMarker).Progress, p => p.Name);
                }
            }

            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.Progress != null);
                if (mainNode != null)
                {
                    int progress = mainNode.Data.Task.Progress.Value;
                    // Negative progress values are skipped, leaving the cell blank.
                    if (progress >= 0)
                    {
                        if (hasIcons)
                        {
                            using (Stream icon = m_reader.GetProgressIconImage(progress))
                            {
                                // When no marker matches and progress is above 100,
                                // GetProgressTitle returns an empty string, so the text cell is
                                // empty.
                                string text = iconNameLookup.GetValueOrDefault(progress) ?? TaskProgressColumnView.GetProgressTitle(progress);
                                
                                result = m_writer.SetCellTextValue(rowIndex, column, text);
                                if (result && icon != null)
                                {
                                    result = m_writer.SetCellImageValue(rowIndex, column, icon, GraphicsUtils.m_iconSize_mm);
                                }
                            }
                        }
                        else
                        {                               
                            // CSV writers get the text form from LegacyCSVUtils.ProgressString.
                            if (m_writer is ICSVSettings)
                            {
                                string progressString = LegacyCSVUtils.ProgressString(progress);
                                result = m_writer.SetCellTextValue(rowIndex, column, progressString);

                            }
                            else
                            {
                                // Progress is passed as stored, with no division.
                                result = m_writer.SetCellPercentageValue(rowIndex, column, progress, TopicData.Property.PercentageFormattingOptions.DefaultDecimalPlaces);
                            }                           
                        }                       
                        
                        if (!result)
                            break;
                    }                   
                }             
            }
            return result;
        }
        #endregion

        /// <summary>
        /// Formats only values from 0 to 100, so 40 goes through Progress_Format and 150 or -1
        /// returns an empty string.
        /// </summary>
        internal static string GetProgressTitle(int progress)
        {
            string title = string.Empty;
            if (progress >= 0 && progress <= 100)
            {
                title = string.Format(Properties.Resources.Progress_Format, progress);
            }
            return title;
        }
    }

    internal class TaskTotalCostColumnView : DataColumnView
    {
        #region Construction 

        internal TaskTotalCostColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings)
            : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region Overrides

        internal override string BuildTitle()
        {
            return Properties.Resources.ColumnTitle_TotalCost;
        }

        internal override bool Render()
        {
            bool result = true;
            int column = m_column.ColumnIndex;
            foreach (var row in m_column.NodesByRows)
            {
                int rowIndex = row.Key;
                // Only tasks with a TotalCost value get a cell; it is written with that task's
                // currency format.
                var mainNode = row.Value.FirstOrDefault(n => n.Data?.Task?.TotalCost != null);
                if (mainNode != null)
                {
                    double cost = mainNode.Data.Task.TotalCost.Value;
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
