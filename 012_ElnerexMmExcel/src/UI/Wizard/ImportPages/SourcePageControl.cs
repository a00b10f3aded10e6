/*
 * Edits where the import reads from: a sheet of the workbook, the header cell, an optional range,
 * and whether records run down rows or across columns. UpdateData(false) fills the boxes from
 * Settings and Workbook, so both must be set first. UpdateData(true) writes the boxes back into
 * Settings. ValidateData should run before a save, because the save parses the header cell without
 * checking it. ValidateData stops at the first wrong entry and puts its message on the error
 * provider, where GetError reads it; GridReader is the sheet currently picked in the combo box.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Elnerex.IO.Grid;
using Elnerex.IO.Grid.Excel;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages
{
    /// <summary>
    /// The wizard's page of the source: the sheet, the header cell, the range (empty: the whole
    /// sheet) and whether records are rows or columns. Wrong entries are shown beside their box.
    /// </summary>
    public class SourcePageControl : UserControl
    {
        private readonly ComboBox m_sheetComboBox;
        private readonly TextBox m_headerCellTextBox;
        private readonly TextBox m_rangeTextBox;
        private readonly Elnerex.UI.Controls.RadioButton m_verticalRadioButton;
        private readonly Elnerex.UI.Controls.RadioButton m_horizontalRadioButton;
        /// <summary>
        /// Holds at most one message after ValidateData, since that method clears all messages
        /// first and returns at the first failure.
        /// </summary>
        private readonly ErrorProvider m_errorProvider;

        public SourcePageControl()
        {
            m_sheetComboBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill, Name = "m_sheetComboBox" };
            m_headerCellTextBox = new TextBox { Dock = DockStyle.Fill, Name = "m_headerCellTextBox" };
            m_rangeTextBox = new TextBox { Dock = DockStyle.Fill, Name = "m_rangeTextBox" };
            m_verticalRadioButton = new Elnerex.UI.Controls.RadioButton { AutoSize = true, Name = "m_verticalRadioButton", Text = Resources.Wizard_OrientationVertical };
            m_horizontalRadioButton = new Elnerex.UI.Controls.RadioButton { AutoSize = true, Name = "m_horizontalRadioButton", Text = Resources.Wizard_OrientationHorizontal };
            m_errorProvider = new ErrorProvider { BlinkStyle = ErrorBlinkStyle.NeverBlink };

            // Labels go in an auto-sized first column and controls take the rest; AddRow adds a
            // label and then its control, so each call fills exactly one row.
            var layout = new TableLayoutPanel { ColumnCount = 2, Dock = DockStyle.Fill, Padding = new Padding(8), Name = "m_layoutPanel" };
            layout.ColumnStyles.Add(new ColumnStyle());
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            AddRow(layout, Resources.Wizard_Sheet, m_sheetComboBox);
            AddRow(layout, Resources.Wizard_HeaderCell, m_headerCellTextBox);
            AddRow(layout, Resources.Wizard_Range, m_rangeTextBox);
            AddRow(layout, Resources.Wizard_Orientation, m_verticalRadioButton);
            // The horizontal choice gets its own row under an empty label, so both choices line up
            // in the control column.
            AddRow(layout, string.Empty, m_horizontalRadioButton);
            Controls.Add(layout);
            Name = "SourcePageControl";
        }

        /// <summary>
        /// Settings and Workbook must both be assigned before UpdateData(false), which reads them
        /// without null checks.
        /// </summary>
        internal ImportSettings Settings { get; set; }
        internal IWorkbookReader Workbook { get; set; }

        /// <summary>
        /// ElementAtOrDefault gives null when nothing is selected (index -1) or the index is past
        /// the last sheet; the whole expression is also null when there is no workbook.
        /// </summary>
        internal IGridReader GridReader => Workbook?.Sheets.ElementAtOrDefault(m_sheetComboBox.SelectedIndex);

        internal void UpdateData(bool save)
        {
            if (save)
            {
                Settings.Source.SheetIndex = m_sheetComboBox.SelectedIndex;
                Settings.Source.Range.Range = m_rangeTextBox.Text.Trim().ToUpperInvariant();
                // Orientation is stored before the header index because that index is read as a
                // row for vertical records and as a column for horizontal ones. For a header cell
                // C5 it keeps the row index of 5 in the vertical case and the column index of C
                // otherwise.
                Settings.Layout.Orientation = m_horizontalRadioButton.Checked ? GridOrientation.Horizontal : GridOrientation.Vertical;
                int row, column;
                ExcelUtils.CellIndex(m_headerCellTextBox.Text.Trim().ToUpperInvariant(), out row, out column);
                Settings.Layout.Header.GridIndex = Settings.Layout.Orientation == GridOrientation.Vertical ? row : column;
            }
            else
            {
                m_sheetComboBox.Items.Clear();
                m_sheetComboBox.Items.AddRange(Workbook.Sheets.Select(s => (object)s.Name).ToArray());
                // The stored index is capped at the last sheet, so a setting from a longer
                // workbook still selects a sheet. With no sheets the cap is -1, which leaves the
                // combo box with no selection.
                m_sheetComboBox.SelectedIndex = System.Math.Min(Settings.SourceSheetIndex, m_sheetComboBox.Items.Count - 1);
                m_rangeTextBox.Text = Settings.SourceRange;
                bool vertical = Settings.Layout.Orientation == GridOrientation.Vertical;
                m_verticalRadioButton.Checked = vertical;
                m_horizontalRadioButton.Checked = !vertical;
                // The header address is rebuilt from one stored index plus one edge of the range.
                // For vertical records the index is the row and the range's left column completes
                // the address; for horizontal records it is the column and the range's top row. A
                // whole-sheet setting leaves both edges at 0, and right and bottom are filled only
                // because RangeIndices requires them.
                int left = 0, top = 0, right, bottom;
                if (!Settings.SourceWholeRange)
                {
                    ExcelUtils.RangeIndices(Settings.SourceRange, out top, out left, out bottom, out right);
                }
                int header = Settings.HeaderGridIndex;
                m_headerCellTextBox.Text = vertical ? ExcelUtils.CellName(header, left) : ExcelUtils.CellName(top, header);
            }
        }

        /// <summary>
        /// The header cell must be a cell address, the range empty or a range address, and the
        /// selection must hold at least one record after the header.
        /// </summary>
        internal bool ValidateData()
        {
            m_errorProvider.Clear();
            string headerCell = m_headerCellTextBox.Text.Trim().ToUpperInvariant();
            if (ExcelUtils.IsCellName(headerCell) != CellNameValidation.Valid)
            {
                m_errorProvider.SetError(m_headerCellTextBox, string.Format(Resources.Error_InvalidCellAddress, headerCell));
                return false;
            }
            string range = m_rangeTextBox.Text.Trim().ToUpperInvariant();
            // An empty range is allowed and means the whole sheet, so only a non-empty one is
            // parsed.
            if (range.Length > 0 && ExcelUtils.IsRangeNameValid(range) != RangeNameValidation.Valid)
            {
                m_errorProvider.SetError(m_rangeTextBox, string.Format(Resources.Error_InvalidRangeAddress, range));
                return false;
            }
            if (!HasRecords(headerCell, range))
            {
                // With no range, the emptiness comes from the sheet itself, so the message goes on
                // the sheet box rather than the range box.
                m_errorProvider.SetError(range.Length > 0 ? (Control)m_rangeTextBox : m_sheetComboBox, Resources.Error_EmptySelection);
                return false;
            }
            return true;
        }

        /// <summary>
        /// The message shown beside a box; empty when there is none.
        /// </summary>
        internal string GetError(Control control) => m_errorProvider.GetError(control);

        /// <summary>
        /// Checks that at least one record index lies after the header and inside both the
        /// selection and the grid, using mirrored logic for the two orientations.
        /// </summary>
        private bool HasRecords(string headerCell, string range)
        {
            var grid = GridReader;
            // A missing sheet, or one with no rows or no columns, has no records at all.
            if (grid == null || grid.RowsCount == 0 || grid.ColumnsCount == 0)
            {
                return false;
            }
            // Without a range, the bounds span the whole grid, from index 0 to count - 1.
            int top = 0, left = 0, bottom = grid.RowsCount - 1, right = grid.ColumnsCount - 1, headerRow, headerColumn;
            if (range.Length > 0)
            {
                ExcelUtils.RangeIndices(range, out top, out left, out bottom, out right);
            }
            ExcelUtils.CellIndex(headerCell, out headerRow, out headerColumn);
            // Records start one past the header and end at the selection's edge, capped at the
            // grid's last index. With vertical records, 10 grid rows and no range, a header row
            // index of 3 gives max(0, 4) = 4 <= min(9, 9) = 9, which is true. A header row index
            // of 9 gives 10 <= 9, which is false. The second test rejects a selection that starts
            // outside the grid.
            return m_horizontalRadioButton.Checked
                ? System.Math.Max(left, headerColumn + 1) <= System.Math.Min(right, grid.ColumnsCount - 1) && top < grid.RowsCount
                : System.Math.Max(top, headerRow + 1) <= System.Math.Min(bottom, grid.RowsCount - 1) && left < grid.ColumnsCount;
        }

        private static void AddRow(TableLayoutPanel layout, string label, Control control)
        {
            layout.Controls.Add(new Label { AutoSize = true, Anchor = AnchorStyles.Left, Text = label });
            layout.Controls.Add(control);
        }
    }
}
