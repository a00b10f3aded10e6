/*
 * Runs a two-page import dialog over one shared ImportSettings object. The source page writes the
 * sheet, range, orientation and header into it, and the data page edits the levels in its Layout.
 * GoNext validates and saves the source page, lists the fields the chosen grid offers, builds a
 * default layout when the settings hold no valid one, and hands settings, grid and fields to the
 * data page. Finish validates and saves the data page and sets DialogResult to OK. Presets save or
 * replace the whole Layout, and the options menu writes its three flags straight into the
 * settings' Options.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Grid;
using Elnerex.IO.Grid.Excel;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Core.Commands;
using Elnerex.MmExcel.Properties;
using Elnerex.MmExcel.UI.Wizard.ImportPages;

namespace Elnerex.MmExcel.UI.Wizard
{
    /// <summary>
    /// The import wizard: the source page (sheet, header cell, range, orientation), then the data
    /// page (the levels and their data columns). Finish saves the pages into the settings and
    /// closes with OK; the layout can be saved to and loaded from a JSON preset.
    /// </summary>
    public class ImportWizard : Form
    {
        /// <summary>
        /// Both pages and the preset code change this object in place, so the caller sees the
        /// result through the object it passed in.
        /// </summary>
        private readonly ImportSettings m_settings;
        private readonly IWorkbookReader m_workbook;
        /// <summary>
        /// May be null; GetMapTagGroups then yields no groups.
        /// </summary>
        private readonly IMapReader m_map;

        private SourcePageControl m_sourcePage;
        private DataPageControl m_dataPage;
        private Button m_backButton;
        private Button m_nextButton;
        private Button m_finishButton;
        private Button m_cancelButton;
        private Elnerex.UI.Controls.MenuButton m_presetButton;
        private Elnerex.UI.Controls.MenuButton m_optionsButton;
        private ToolStripMenuItem m_advancedOptionsItem;
        private ToolStripMenuItem m_autoSumItem;
        private ToolStripMenuItem m_autoAddItem;

        /// <param name="map">The map the import goes to; its tag groups are offered for tags.</param>
        internal ImportWizard(ImportSettings settings, IWorkbookReader workbook, IMapReader map)
        {
            // m_settings must be assigned before InitializeComponent, which reads its Options to
            // set the menu check marks.
            m_settings = settings;
            m_workbook = workbook;
            m_map = map;
            InitializeComponent();
            Text = string.Format(Resources.Wizard_Title_Format, settings.SourceName);
            m_sourcePage.Settings = settings;
            m_sourcePage.Workbook = workbook;
            m_sourcePage.UpdateData(false);
            ShowPage(m_sourcePage);
        }

        /// <summary>
        /// A grid column (or row, for horizontal layouts) that the layout can read.
        /// </summary>
        internal class DataColumnInfo
        {
            /// <summary>
            /// The field's index in the grid: a column index for vertical records, a row index for
            /// horizontal ones.
            /// </summary>
            internal int GridIndex { get; set; }
            /// <summary>
            /// The column's name in the grid and its header, e.g. "B: Price".
            /// </summary>
            internal string Description { get; set; } = string.Empty;
            internal string HeaderTitle { get; set; } = string.Empty;
            /// <summary>
            /// The first record's cell holds a number.
            /// </summary>
            internal bool IsNumeric { get; set; }

            public override string ToString() => Description;
        }

        internal SourcePageControl SourcePage => m_sourcePage;
        internal DataPageControl DataPage => m_dataPage;
        internal Button NextButton => m_nextButton;
        internal Button FinishButton => m_finishButton;

        /// <summary>
        /// A new layout column of the type for the grid column; a property of a number column sums
        /// up on its parents when the options say so.
        /// </summary>
        internal static ImportLayout.DataColumn BuildDefaultDataColumn(ImportColumnType type, DataColumnInfo dataColumnInfo, ImportOptions options)
        {
            ImportLayout.DataColumn column = ImportLayout.BuildDataColumn(type);
            // A null info, as when the grid offers no fields, puts the column at index 0.
            column.GridIndex = dataColumnInfo?.GridIndex ?? 0;
            // Only levels and property columns take option values; any other type is returned as
            // BuildDataColumn made it.
            switch (column)
            {
                case ImportLayout.Level level:
                    level.CopyOptions(options.Level);
                    break;
                case ImportLayout.PropertyColumn property:
                    // Sum requires both the option and a numeric first record; a null info counts
                    // as not numeric.
                    property.AutoCalc = (options.AutoSumOnProperties && (dataColumnInfo?.IsNumeric ?? false)) ? AutoCalcFunction.Sum : AutoCalcFunction.Off;
                    break;
            }
            return column;
        }

        /// <summary>
        /// The tag groups of the map (the general group has an empty id).
        /// </summary>
        internal IEnumerable<MarkersGroup> GetMapTagGroups()
        {
            return m_map?.TagsGroups ?? Enumerable.Empty<MarkersGroup>();
        }

        internal void SavePreset(string path)
        {
            // The data page is saved into the settings first, so the file holds the edits on
            // screen rather than the last saved layout. The preset button is enabled only on the
            // data page, so that page has already been loaded.
            m_dataPage.UpdateData(true);
            ImportPresetSerializer.Save(m_settings.Layout, path);
        }

        /// <summary>
        /// Takes the layout of the preset; its header and orientation go to the source page.
        /// </summary>
        internal void LoadPreset(string path)
        {
            // If Load throws, the assignment never happens and the old layout stays. Otherwise the
            // whole layout is replaced, and the source page is reloaded because its orientation
            // and header cell come from the layout. Returning to that page makes GoNext rebuild
            // the field list before the data page shows the new layout.
            m_settings.Layout = ImportPresetSerializer.Load(path);
            m_sourcePage.UpdateData(false);
            ShowPage(m_sourcePage);
        }

        /// <summary>
        /// From the source page to the data page; a layout with no level gets the default one.
        /// </summary>
        internal bool GoNext()
        {
            // Validation comes before the save because UpdateData(true) parses the header cell
            // without checking it.
            if (!m_sourcePage.ValidateData())
            {
                return false;
            }
            // The settings must hold the new sheet, range, header and orientation before
            // BuildDataColumnInfos, whose GridImportCommand is built from them.
            m_sourcePage.UpdateData(true);
            IGridReader grid = m_sourcePage.GridReader;
            List<DataColumnInfo> columns = BuildDataColumnInfos(grid);
            // A layout that is still valid, from a preset or an earlier pass, is kept; only an
            // invalid one is replaced.
            if (!m_settings.IsLayoutValid)
            {
                BuildDefaultLayout(columns);
            }
            m_dataPage.Settings = m_settings;
            m_dataPage.GridReader = grid;
            m_dataPage.AccessibleColumns = columns;
            m_dataPage.UpdateData(false);
            ShowPage(m_dataPage);
            return true;
        }

        internal bool Finish()
        {
            if (!m_dataPage.ValidateData())
            {
                return false;
            }
            m_dataPage.UpdateData(true);
            // Setting DialogResult closes a form shown with ShowDialog; the caller then sees OK
            // along with the saved settings.
            DialogResult = DialogResult.OK;
            return true;
        }

        private List<DataColumnInfo> BuildDataColumnInfos(IGridReader grid)
        {
            // The command is used here only for its bounds and header texts, so it gets null as
            // its first argument.
            var command = new GridImportCommand(null, grid, m_settings);
            int firstRecord, lastRecord, firstField, lastField;
            command.GetBounds(out firstRecord, out lastRecord, out firstField, out lastField);
            bool vertical = m_settings.Layout.Orientation == GridOrientation.Vertical;
            var columns = new List<DataColumnInfo>();
            // Runs from firstField to lastField inclusive; when lastField is below firstField, the
            // list stays empty.
            for (int field = firstField; field <= lastField; ++field)
            {
                string name = vertical ? ExcelUtils.ColumnName(field) : ExcelUtils.RowName(field);
                string header = command.HeaderText(field);
                // Whether a field counts as numeric is decided by the first record alone: the cell
                // at (record, field) for vertical records, or (field, record) for horizontal ones.
                // A first cell of any other type marks the field non-numeric, even if later cells
                // hold numbers.
                GridValueType type = vertical ? grid.GetCellValueType(firstRecord, field) : grid.GetCellValueType(field, firstRecord);
                columns.Add(new DataColumnInfo
                {
                    GridIndex = field,
                    HeaderTitle = header,
                    Description = string.IsNullOrEmpty(header) ? name : string.Format(Resources.Wizard_Column_Format, name, header),
                    IsNumeric = type == GridValueType.Integer || type == GridValueType.Real || type == GridValueType.Currency || type == GridValueType.Percentage
                });
            }
            return columns;
        }

        /// <summary>
        /// The first column gives the topics; with the option set, each number column becomes a
        /// property of them.
        /// </summary>
        private void BuildDefaultLayout(List<DataColumnInfo> columns)
        {
            // Take fields A (text), B (number), C (text) and D (number) with the auto-add option
            // on. The level reads topics from A and gets properties for B and D; Skip(1) stops the
            // topic field from also becoming a property.
            var level = (ImportLayout.Level)BuildDefaultDataColumn(ImportColumnType.Topic, columns.FirstOrDefault(), m_settings.Options);
            if (m_settings.Options.AutoAddNumericalProperties)
            {
                level.Data.AddRange(columns.Skip(1).Where(c => c.IsNumeric)
                    .Select(c => BuildDefaultDataColumn(ImportColumnType.Property, c, m_settings.Options)));
            }
            // The new single-level list replaces any levels already in the layout.
            m_settings.Layout.Levels = new List<ImportLayout.Level> { level };
        }

        private void ShowPage(Control page)
        {
            // Only the given page is shown. Back, Finish and the preset button work only on the
            // data page, and Next only on the source page.
            m_sourcePage.Visible = page == m_sourcePage;
            m_dataPage.Visible = page == m_dataPage;
            m_backButton.Enabled = page == m_dataPage;
            m_nextButton.Enabled = page == m_sourcePage;
            m_finishButton.Enabled = page == m_dataPage;
            m_presetButton.Enabled = page == m_dataPage;
            // Enter goes on: Next on the source page, Finish on the data page.
            AcceptButton = page == m_sourcePage ? m_nextButton : m_finishButton;
        }

        private void OnOptionsChanged(object sender, EventArgs e)
        {
            // All three flags are copied on any change, so the settings match the menu after each
            // toggle; the data page then refreshes its controls.
            m_settings.Options.ShowAdvancedOptions = m_advancedOptionsItem.Checked;
            m_settings.Options.AutoSumOnProperties = m_autoSumItem.Checked;
            m_settings.Options.AutoAddNumericalProperties = m_autoAddItem.Checked;
            m_dataPage.UpdateControls();
        }

        private void OnSavePresetClick(object sender, EventArgs e)
        {
            using (var dialog = new SaveFileDialog { Filter = Resources.PresetFilter, DefaultExt = "json" })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    SavePreset(dialog.FileName);
                }
            }
        }

        private void OnLoadPresetClick(object sender, EventArgs e)
        {
            using (var dialog = new OpenFileDialog { Filter = Resources.PresetFilter })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    try
                    {
                        LoadPreset(dialog.FileName);
                    }
                    catch (Exception ex)
                    {
                        // Any failure while loading is shown in an error box owned by the wizard,
                        // which stays open.
                        Notifications.ErrorBox(ex.Message, null, this);
                    }
                }
            }
        }

        /// <summary>
        /// The buttons panel flows right to left, so Cancel sits at the right edge and Options at
        /// the left. The pages are added before the bottom-docked panel; WinForms docks the
        /// last-added control first, so the panel takes its strip and the pages fill what is left.
        /// </summary>
        private void InitializeComponent()
        {
            m_sourcePage = new SourcePageControl { Dock = DockStyle.Fill };
            m_dataPage = new DataPageControl { Dock = DockStyle.Fill };
            m_backButton = new Button { AutoSize = true, Name = "m_backButton", Text = Resources.Wizard_Back };
            m_nextButton = new Button { AutoSize = true, Name = "m_nextButton", Text = Resources.Wizard_Next };
            m_finishButton = new Button { AutoSize = true, Name = "m_finishButton", Text = Resources.Wizard_Finish };
            m_cancelButton = new Button { AutoSize = true, DialogResult = DialogResult.Cancel, Name = "m_cancelButton", Text = Resources.Button_Cancel };
            m_backButton.Click += (s, e) => ShowPage(m_sourcePage);
            m_nextButton.Click += (s, e) => GoNext();
            m_finishButton.Click += (s, e) => Finish();

            var presetMenu = new ContextMenuStrip();
            presetMenu.Items.Add(Resources.Wizard_PresetSave, null, OnSavePresetClick);
            presetMenu.Items.Add(Resources.Wizard_PresetLoad, null, OnLoadPresetClick);
            m_presetButton = new Elnerex.UI.Controls.MenuButton { AutoSize = true, Menu = presetMenu, ShowMenuArrow = true, Name = "m_presetButton", Text = Resources.Wizard_Presets };

            m_advancedOptionsItem = new ToolStripMenuItem(Resources.Wizard_ShowAdvancedOptions) { CheckOnClick = true, Checked = m_settings.Options.ShowAdvancedOptions };
            m_autoSumItem = new ToolStripMenuItem(Resources.Wizard_AutoSumOnProperties) { CheckOnClick = true, Checked = m_settings.Options.AutoSumOnProperties };
            m_autoAddItem = new ToolStripMenuItem(Resources.Wizard_AutoAddNumericalProperties) { CheckOnClick = true, Checked = m_settings.Options.AutoAddNumericalProperties };
            var optionsMenu = new ContextMenuStrip();
            optionsMenu.Items.AddRange(new ToolStripItem[] { m_advancedOptionsItem, m_autoSumItem, m_autoAddItem });
            foreach (ToolStripMenuItem item in optionsMenu.Items)
            {
                item.CheckedChanged += OnOptionsChanged;
            }
            m_optionsButton = new Elnerex.UI.Controls.MenuButton { AutoSize = true, Menu = optionsMenu, ShowMenuArrow = true, Name = "m_optionsButton", Text = Resources.Wizard_Options };

            var buttons = new FlowLayoutPanel { AutoSize = true, Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Padding = new Padding(4) };
            buttons.Controls.AddRange(new Control[] { m_cancelButton, m_finishButton, m_nextButton, m_backButton, m_presetButton, m_optionsButton });
            Controls.Add(m_dataPage);
            Controls.Add(m_sourcePage);
            Controls.Add(buttons);
            CancelButton = m_cancelButton;
            ClientSize = new System.Drawing.Size(560, 420);
            MinimizeBox = false;
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Name = "ImportWizard";
        }
    }
}
