/*
 * Writes, for one dependency slot, whether the row's task is the successor or the predecessor. The
 * column's Id picks the slot: Id 0 reads each task's first dependency, Id 1 its second, and so on,
 * so several of these columns show a task's dependencies side by side. Render uses the first node
 * per row with any dependency and skips rows where the slot is out of range. It stops at the first
 * failed write.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// この列ビューは、TopicData.TaskInfoの依存関係の方向を出力する列を実装します。
    /// </summary>
    internal class TaskDependencyDirectionColumnView : DataColumnView
    {
        #region コンストラクタ

        /// <summary>
        /// タスク依存関係情報列[TaskDependencyDirectionColumnView]オブジェクトを初期化します。
        /// </summary>
        /// <param name="column">ビューの表示するデータ列。</param>
        /// <param name="reader">データ列ビューの生成元のイメージの読み込みフォーマッタ。</param>
        /// <param name="writer">データ列ビューの出力先の文書への書き込みフォーマッタ。</param>
        /// <param name="settings">出力処理の設定。</param>
        internal TaskDependencyDirectionColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) : base(column, reader, writer, settings)
        {
        }

        #endregion

        #region メソッド

        internal override string BuildTitle()
        {
            // The title is numbered only when two or more dependency-direction columns exist,
            // which is what Skip(1).Any() tests. A column with Id 0 is titled with 1.
            return (m_column.Parent.Where(c => c.Type == ExportColumnType.TaskDependencyDirection).Skip(1).Any() ? string.Format(Properties.Resources.ColumnTitle_DependencyDirection_Format, Convert.ToInt32(m_column.Id) + 1) : Properties.Resources.ColumnTitle_DependencyDirection);
        }

        internal override bool Render()
        {
            var success = true;
            var colIndex = m_column.ColumnIndex;
            var idx = Convert.ToInt32(m_column.Id);
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;
                var node = pair.Value.FirstOrDefault(n => (n.Data?.Task?.Dependencies?.Any()) ?? false);
                if (node != null)
                {
                    var dependency = node.Data.Task.Dependencies.ElementAtOrDefault(idx);
                    if (dependency != null)
                    {
                        // If the row's task id equals Object1Id, the cell says successor; any
                        // other id gives predecessor.
                        var value = (node.Data.Id == dependency.Object1Id) ? Properties.Resources.DependencyDirection_Successor : Properties.Resources.DependencyDirection_Predecessor;
                        success = m_writer.SetCellTextValue(rowIndex, colIndex, value);
                        if (!success) break;
                    }
                }
            }
            return success;
        }

        #endregion
    }
}
