/*
 * Writes a task's duration or effort as a number in one export column, with every cell in one
 * shared unit. GetCommonDurationUnit picks that unit from the export settings, or from the units
 * the column's tasks carry when the setting is Default. Both BuildTitle and Render call it, so the
 * title and the values agree. Render writes integers when every value in that unit is whole, and
 * otherwise reals with at most three decimals. Rows without a value stay empty, and so does the
 * whole column when no unit is found.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.IO.Grid.Excel;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// この列ビューは、TopicData.TaskInfo の Duration または Effort プロパティを出力する列を実装します。
    /// どちらのプロパティで初期化されるかは DateType の値で決定されます。
    /// </summary>
    internal class TaskDurationColumnView : DataColumnView
    {
        #region メンバ変数

        internal enum DateType
        {
            Duration,
            Effort
        }

        /// <summary>
        /// Set once in the constructor. It switches every lookup between the Duration/DurationUnit
        /// pair and the Effort/EffortUnit pair.
        /// </summary>
        private DateType m_type;

        #endregion

        #region プロパティ

        internal bool IsDurationColumn => (m_type == DateType.Duration);

        internal bool IsEffortColumn => (m_type == DateType.Effort);

        #endregion

        #region コンストラクタ

        internal TaskDurationColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings, DateType type) : base(column, reader, writer, settings)
        {
            m_type = type;
        }

        #endregion

        internal override string BuildTitle()
        {
            // With no common unit, meaning variable units and no task in the column carrying one,
            // the title names workdays, but Render then writes no values.
            var unit = GetCommonDurationUnit(m_column, m_type) ?? TaskDurationUnit.Workdays;
            var unitTitle = GetTaskDurationUnitTitle(unit);
            var format = IsDurationColumn ? Properties.Resources.ColumnTitle_Duration_Format : Properties.Resources.ColumnTitle_Effort_Format;
            return string.Format(format, unitTitle);
        }

        internal override bool Render()
        {
            var success = true;
            var colIndex = m_column.ColumnIndex;
            var durationUnit = GetCommonDurationUnit(m_column, m_type);
            if (durationUnit.HasValue)
            {
                var isInteger = IsCommonDurationValueInteger(m_column, durationUnit.Value, m_type);
                // This count is only computed when some value is fractional, so the sequence
                // GetMaxDecimalCount takes Max over is never empty here. A widest value with five
                // decimals is written with three.
                var decimalCount = !isInteger ? Math.Min(GetMaxDecimalCount(m_column, durationUnit.Value, m_type), 3) : 0;
                foreach (var pair in m_column.NodesByRows)
                {
                    var rowIndex = pair.Key;
                    // Uses the first node per row that has a unit set. Its value is requested in
                    // the common unit through GetValueOrDefault, not in the node's own unit.
                    var node = pair.Value.FirstOrDefault(n => IsDurationColumn ? (n.Data?.Task?.DurationUnit != null) : (n.Data?.Task?.EffortUnit != null));
                    if (node != null)
                    {
                        var value = IsDurationColumn ? node.Data.Task.Duration.GetValueOrDefault(durationUnit.Value) : node.Data.Task.Effort.GetValueOrDefault(durationUnit.Value);
                        // Math.Round comes before the int cast, because the cast alone would
                        // truncate toward zero.
                        success = isInteger ? m_writer.SetCellIntegerValue(rowIndex, colIndex, (int)Math.Round(value)) : m_writer.SetCellRealValue(rowIndex, colIndex, value, decimalCount);
                        if (!success) break;
                    }
                }
            }
            return success;
        }

        internal TaskDurationUnit? GetCommonDurationUnit(ExportDataColumn column, DateType type)
        {
            TaskDurationUnit? commonUnit = null;

            if (m_settings.Task.DurationUnit == TaskDurationUnit.Default)
            {
                // 可変単位が有効な場合は、列で定められている単位を検索
                var durationUnits = column.NodesByRows.Select(r => r.Value.Select(n => ((type == DateType.Duration) ? n.Data?.Task?.DurationUnit : n.Data?.Task?.EffortUnit)).FirstOrDefault(u => u.HasValue)).Where(u => u.HasValue).Select(u => u.Value).ToList();
                if (durationUnits.Any())
                {
                    // 常に最も細かい単位を使用
                    commonUnit = durationUnits.Min();
                }
            }
            else
            {
                // 可変単位が無効な場合は、全てのセルで固定された単位を使用
                commonUnit = m_settings.Task.DurationUnit;
            }
            return commonUnit;
        }

        internal static bool IsCommonDurationValueInteger(ExportDataColumn column, TaskDurationUnit durationUnit, DateType type)
        {
            // All returns true for a column with no values, so Render then takes the integer path.
            return column.NodesByRows.Select(r => r.Value.FirstOrDefault(n => ((type == DateType.Duration) ? n.Data?.Task?.Duration != null : n.Data?.Task?.Effort != null))).Where(n => n != null).Select(n => ((type == DateType.Duration) ? n.Data.Task.Duration[durationUnit] : n.Data.Task.Effort[durationUnit])).All(d => ExcelUtils.IsInteger(d));
        }

        internal static int GetMaxDecimalCount(ExportDataColumn column, TaskDurationUnit durationUnit, DateType type)
        {
            return column.NodesByRows.Select(r => r.Value.FirstOrDefault(n => ((type == DateType.Duration) ? n.Data?.Task?.Duration != null : n.Data?.Task?.Effort != null))).Where(n => n != null).Select(n => ((type == DateType.Duration) ? n.Data.Task.Duration[durationUnit] : n.Data.Task.Effort[durationUnit])).Max(d => ExcelUtils.CalcDecimalCount(d));
        }

        internal static string GetTaskDurationUnitTitle(TaskDurationUnit unit)
        {
            // A unit with no case below, such as Default, gives an empty title string.
            var result = string.Empty;
            switch (unit)
            {
                case TaskDurationUnit.Minutes:
                    result = Properties.Resources.TaskDurationUnit_Minutes;
                    break;
                case TaskDurationUnit.Hours:
                    result = Properties.Resources.TaskDurationUnit_Hours;
                    break;
                case TaskDurationUnit.Workdays:
                    result = Properties.Resources.TaskDurationUnit_Workdays;
                    break;
                case TaskDurationUnit.Week:
                    result = Properties.Resources.TaskDurationUnit_Weeks;
                    break;
                case TaskDurationUnit.Month:
                    result = Properties.Resources.TaskDurationUnit_Months;
                    break;
            }
            return result;
        }
    }
}
