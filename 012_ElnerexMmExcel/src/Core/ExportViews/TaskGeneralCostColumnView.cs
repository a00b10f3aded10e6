/*
 * Writes each task's general cost as a currency cell in one export column. Render takes the first
 * node per row whose task has a cost and passes its value, with that task's own cost format, to
 * the writer. Rows without a cost stay empty, and the first failed write stops the loop and
 * returns false.
 */
using Elnerex.AddInLibrary;
using Elnerex.IO.Grid;
using System.Linq;

namespace Elnerex.MmExcel.Core.ExportViews
{
    /// <summary>
    /// この列ビューは、TopicData.TaskInfo の GeneralCost プロパティを出力する列を実装します。
    /// </summary>
    internal class TaskGeneralCostColumnView : DataColumnView
    {
        #region コンストラクタ

        /// <summary>
        /// 汎用原価情報列[TaskGeneralCostColumnView]オブジェクトを初期化します。
        /// </summary>
        /// <param name="column">ビューの表示するデータ列。</param>
        /// <param name="reader">データ列ビューの生成元のイメージの読み込みフォーマッタ。</param>
        /// <param name="writer">データ列ビューの出力先の文書への書き込みフォーマッタ。</param>
        /// <param name="settings">出力処理の設定。</param>
        internal TaskGeneralCostColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer, ExportSettings settings) : base(column, reader, writer, settings)
        {
        }

        #endregion

        #region メソッド

        internal override string BuildTitle()
        {
            return Properties.Resources.ColumnTitle_GeneralCost;
        }

        internal override bool Render()
        {
            var success = true;
            var colIndex = m_column.ColumnIndex;
            foreach (var pair in m_column.NodesByRows)
            {
                var rowIndex = pair.Key;
                // GeneralCost is nullable; null counts as no cost, and the row is skipped.
                var node = pair.Value.FirstOrDefault(n => n.Data?.Task?.GeneralCost != null);
                if (node != null)
                {
                    var value = node.Data.Task.GeneralCost.Value;
                    // The format comes from the same node as the value, so rows from different
                    // tasks can use different currency formats.
                    var format = node.Data.Task.CostFormat;
                    success = m_writer.SetCellCurrencyValue(rowIndex, colIndex, value, format);
                    if (!success) break;
                }
            }
            return success;
        }

        #endregion
    }
}
