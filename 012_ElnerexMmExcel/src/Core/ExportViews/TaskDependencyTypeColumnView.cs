/*
 * Writes, for one dependency slot, the localized name of that dependency's type. As in the
 * direction column, the column's Id picks which entry of a task's dependency list is shown. The
 * title gets a number only when two or more such columns exist. Render reads the first node in
 * each row that has any dependency and leaves the cell empty when the slot is past the end of the
 * list. It returns false at the first write the writer reports as failed.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using System;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// この列ビューは、TopicData.TaskInfoの依存関係の種類を出力する列を実装します。
    /// </summary>
    internal class TaskDependencyTypeColumnView : DataColumnView
    {
        #region コンストラクタ

        /// <summary>
        /// タスク依存関係情報列[TaskDependencyTypeColumnView]オブジェクトを初期化します。
        /// </summary>
        /// <param name="column">ビューの表示するデータ列。</param>
        /// <param name="reader">データ列ビューの生成元のイメージの読み込みフォーマッタ。</param>
        /// <param name="writer">データ列ビューの出力先の文書への書き込みフォーマッタ。</param>
        /// <param name="settings">出力処理の設定。</param>
        internal TaskDependencyTypeColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) : base(column, reader, writer, settings)
        {
        }
        #endregion

        #region メソッド

        internal override string BuildTitle()
        {
            // Skip(1).Any() is true only with at least two dependency-type columns. The Id is
            // shifted by one, so Id 0 is shown as 1.
            return (m_column.Parent.Where(c => c.Type == ExportColumnType.TaskDependencyType).Skip(1).Any() ? string.Format(Properties.Resources.ColumnTitle_DependencyType_Format, Convert.ToInt32(m_column.Id) + 1) : Properties.Resources.ColumnTitle_DependencyType);
        }

        internal override bool Render()
        {
            var success = true;
            var colIndex = m_column.ColumnIndex;
            var idx = Convert.ToInt32(m_column.Id);
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;
                // Only the first node in the row with a non-empty dependency list is read. Later
                // nodes in the same row are ignored, even if they have more dependencies.
                var node = pair.Value.FirstOrDefault(n => (n.Data?.Task?.Dependencies?.Any()) ?? false);
                if (node != null)
                {
                    // ElementAtOrDefault returns null when the index is past the end of the list,
                    // for example Id 2 with a two-entry list, so that row is left blank.
                    var dependency = node.Data.Task.Dependencies.ElementAtOrDefault(idx);
                    if (dependency != null)
                    {
                        var value = GetTaskDependencyTypeTitle(dependency.Type);
                        success = m_writer.SetCellTextValue(rowIndex, colIndex, value);
                        if (!success) break;
                    }
                }
            }
            return success;
        }

        /// <summary>
        /// タスク依存関係の文字列表記を表す文字列を取得します。
        /// </summary>
        /// <param name="dependency">タスク依存関係。</param>
        /// <returns>タスク依存関係の文字列表記を表す文字列。値が未知または未サポートだった場合は空文字列が返却されます。</returns>
        internal static string GetTaskDependencyTypeTitle(TaskDependency dependency)
        {
            // Because of this starting value, a type with no case below is written by Render as an
            // empty text cell.
            var result = string.Empty;
            switch (dependency)
            {
                case TaskDependency.None:
                    result = Properties.Resources.TaskDependency_None;
                    break;
                case TaskDependency.FinishToStart:
                    result = Properties.Resources.TaskDependency_FinishToStart;
                    break;
                case TaskDependency.StartToFinish:
                    result = Properties.Resources.TaskDependency_StartToFinish;
                    break;
                case TaskDependency.StartToStart:
                    result = Properties.Resources.TaskDependency_StartToStart;
                    break;
                case TaskDependency.FinishToFinish:
                    result = Properties.Resources.TaskDependency_FinishToFinish;
                    break;
            }
            return result;
        }

        #endregion
    }
}
